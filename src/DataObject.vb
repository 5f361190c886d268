' Holds the configured database connection string for derived data classes and pulls the server
' name out of it.
Imports System.Configuration
Imports System.Text

Public Class DataObject

    Private _ProgramVersion As String = "N"
    Private _ConnectionString As String = ConfigurationSettings.AppSettings("ConnectSQLString")
    Private _HyperWebconnectionString As String
    Private _MessageList As StringBuilder

    Public ReadOnly Property ConnectionString() As String
        Get
            If _ProgramVersion <> "N" Then
                _ConnectionString = "Server=(local);" & Mid(_ConnectionString, _ConnectionString.ToLower.IndexOf("database"))
            End If
            Return _ConnectionString
        End Get
    End Property

    Public ReadOnly Property ProgramVersion() As String
        Get
            Return _ProgramVersion
        End Get
    End Property

    '--------------------------------------------------------------------------------
    ' 由連線字串取得伺服器名稱
    '--------------------------------------------------------------------------------
    Public Function ServerName() As String
        Dim strServer As String = ""
        ' Reads the raw configured string and takes the text between the first "=" and the next
        ' ";". Example: "Server=db1;Database=Inv" has "=" at 6 and ";" at 10, so Mid(s, 8, 3)
        ' gives "db1". With no ";" after the "=", the length is negative and Mid raises an error.
        Dim iStart As Integer = _ConnectionString.ToLower.IndexOf("=")
        If iStart >= 0 Then
            Dim iEnd As Integer = _ConnectionString.ToLower.IndexOf(";", iStart)
            strServer = Mid(_ConnectionString, iStart + 2, iEnd - iStart - 1)
        End If
        Return strServer
    End Function

End Class
