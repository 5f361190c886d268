' Reads and writes the Product table through one shared SqlDataAdapter. CreateDataSet builds a
' SELECT from the ID range and name filter set through the write-only properties, fills a
' dsProduct, and then has SetSqlCommand attach INSERT, UPDATE and DELETE commands to the same
' adapter. The add, delete and modify entry points all hand the DataSet to UpdateDataSet, which
' pushes the pending row changes through that adapter and builds it first through CreateDataSet if
' it is missing. AddProductID proposes the next product ID from the current maximum, and
' CheckProductID asks a stored procedure whether an ID is taken.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Text
Partial Public Class Product
    Inherits DALBase
    ''' <summary>
    ''' Created only by CreateDataSet; UpdateDataSet relies on the write commands that SetSqlCommand
    ''' attaches to it afterwards.
    ''' </summary>
    Private sdaProducts As SqlDataAdapter
    Private mstrBegID As String = ""
    ''' <summary>
    ''' With no properties set, the range runs from "" to the single character Chr(255).
    ''' </summary>
    Private mstrEndID As String = Chr(255)
    Private mstrProductName As String = ""

    ' Chr(255) takes the ANSI code page, which .NET has only once its code pages are registered.
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mstrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Appending Chr(255) lets the bound also cover IDs that begin with the given value,
            ' wherever Chr(255) sorts after the next character. For example, EndID "A10" becomes
            ' "A10"+Chr(255), so "A105" still passes ProductID<=@EndID.
            mstrEndID = Value + Chr(255)
        End Set
    End Property

    Public WriteOnly Property ProductName() As String
        Set(ByVal Value As String)
            ' The trailing % makes the LIKE a prefix match, so "Bolt" matches "Bolt M6". Once this
            ' is set, even to "", the value is at least "%" and the LIKE clause is added, which
            ' leaves out rows whose name is NULL.
            mstrProductName = Value + "%"
        End Set
    End Property

    Public Overrides Function CreateDataSet() As System.Data.DataSet

        Dim strConnString As String
        strConnString = Me.ConnectionString
        Dim strSQL As New StringBuilder
        Dim ds As DataSet = New dsProduct()

        '----- Builds the SELECT query. -----
        '----- SQL is easier to build and read -----
        '----- as a StringBuilder object containing -----
        '----- StringBuilder statements. -----
        strSQL.Remove(0, strSQL.Length)
        strSQL.Append("SELECT ProductID, ProductName, SafeStock, ")
        strSQL.Append("Quantity, Price, UserNo, ModUser, Unit, Notes,HProductID,HItemSpec FROM Product ")
        strSQL.Append("WHERE ProductID>=@BegID And ProductID<=@EndID ")

        '----- Adds filtering by Product Name. -----
        If mstrProductName > "" Then
            ' Added only when ProductName was set, because the field's default "" skips the
            ' filter.
            strSQL.Append("And ProductName LIKE @ProductName ")
        End If

        strSQL.Append("order by Product.ProductID; ")

        '----- Creates a SqlDataAdapter object -----
        '----- with the SELECT query as the only CommandText -----
        sdaProducts = New SqlDataAdapter(strSQL.ToString, strConnString)

        '----- Adds parameters for the filters. -----
        With sdaProducts.SelectCommand
            .Parameters.Add("@BegID", SqlDbType.VarChar, 20)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 20)
            ' Declared whether or not the query text refers to it.
            .Parameters.Add("@ProductName", SqlDbType.NVarChar, 100)

            .Parameters("@BegID").Value = mstrBegID
            .Parameters("@EndID").Value = mstrEndID
            .Parameters("@ProductName").Value = mstrProductName
        End With


        ' Fill opens and closes the connection itself. The table name "Product" must match the
        ' name UpdateDataSet passes to Update.
        sdaProducts.Fill(ds, "Product")
        '----- Sets the InsertCommand, UpdateCommand, -----
        '----- and DeleteCommand properties -----
        SetSqlCommand()

        Return ds
    End Function

    ''' <summary>
    ''' All three write commands share one SqlConnection, which is left closed at the end. The
    ''' method needs sdaProducts to exist already, which is why only CreateDataSet calls it.
    ''' </summary>
    Private Sub SetSqlCommand()
        Dim strSQL As New StringBuilder
        Dim sc As SqlConnection
        Dim cmd As SqlCommand
        Dim p As SqlParameter

        sc = New Data.SqlClient.SqlConnection(Me.ConnectionString)
        sc.Open()

        '----- Insert Command -----
        strSQL.Remove(0, strSQL.Length)
        strSQL.Append("INSERT INTO Product (")
        strSQL.Append("ProductID,ProductName,SafeStock,LastPurchaseDate,LastDeliveryDate,Quantity,Price,Unit,Notes,HProductID,HItemSpec) ")
        strSQL.Append("VALUES (@ProductID,@ProductName,@SafeStock,@LastPurchaseDate,@LastDeliveryDate,@Quantity,@Price,@Unit,@Notes,@HProductID,@HItemSpec) ")

        '----- Calls the utility function to add parameters -----
        '----- to an SqlCommand object -----
        cmd = New SqlCommand(strSQL.ToString, sc)
        SetCmd(cmd)
        sdaProducts.InsertCommand = cmd

        '----- Delete Command -----
        cmd = New SqlCommand("DELETE FROM Product WHERE ProductID = @ProductID", sc)
        ' Binding to the Original version deletes the stored row even if its key was edited in the
        ' DataSet before deletion.
        p = cmd.Parameters.Add("@ProductID", SqlDbType.VarChar, 20, "ProductID")
        p.SourceVersion = DataRowVersion.Original
        sdaProducts.DeleteCommand = cmd
        '----- Update Command -----

        strSQL.Remove(0, strSQL.Length)
        strSQL.Append("UPDATE Product SET ")
        strSQL.Append("ProductID = @ProductID,ProductName = @ProductName,")
        strSQL.Append("SafeStock = @SafeStock,")
        strSQL.Append("LastPurchaseDate = @LastPurchaseDate,LastDeliveryDate = @LastDeliveryDate,")
        strSQL.Append("Quantity=@Quantity,Price=@Price,")
        strSQL.Append("HProductID=@HProductID,HItemSpec=@HItemSpec, ")
        strSQL.Append("Unit=@Unit,Notes=@Notes ")
        ' The row is found by its original key because the SET list may change ProductID itself.
        strSQL.Append("WHERE ProductID=@oldProductID ")    '----- Calls the utility function to add parameters -----
        '----- to an SqlCommand object -----
        cmd = New SqlCommand(strSQL.ToString, sc)
        SetCmd(cmd)
        ' @ProductID from SetCmd carries the Current value while this one carries the Original, so
        ' a renamed key is written over the old one.
        p = cmd.Parameters.Add("@oldProductID", SqlDbType.VarChar, 20, "ProductID")
        p.SourceVersion = DataRowVersion.Original
        sdaProducts.UpdateCommand = cmd

        ' The commands keep this closed connection, and the adapter's Update opens and closes it
        ' as needed.
        sc.Close()

    End Sub

    ''' <summary>
    ''' Each parameter is bound to the DataSet column of the same name with the default Current
    ''' version. The insert and update commands both take their values from here.
    ''' </summary>
    Private Sub SetCmd(ByRef cmd As SqlCommand)
        cmd.Parameters.Add("@ProductID", SqlDbType.VarChar, 10, "ProductID")
        cmd.Parameters.Add("@ProductName", SqlDbType.NVarChar, 100, "ProductName")
        cmd.Parameters.Add("@SafeStock", SqlDbType.Decimal, 9, "SafeStock")
        cmd.Parameters.Add("@LastPurchaseDate", SqlDbType.DateTime, 10, "LastPurchaseDate")
        cmd.Parameters.Add("@LastDeliveryDate", SqlDbType.DateTime, 10, "LastDeliveryDate")
        cmd.Parameters.Add("@Quantity", SqlDbType.Decimal, 9, "Quantity")
        cmd.Parameters.Add("@Price", SqlDbType.Real, 9, "Price")
        cmd.Parameters.Add("@Unit", SqlDbType.NVarChar, 6, "Unit")
        cmd.Parameters.Add("@Notes", SqlDbType.VarChar, 50, "Notes")
        cmd.Parameters.Add("@HProductID", SqlDbType.VarChar, 50, "HProductID")
        cmd.Parameters.Add("@HItemSpec", SqlDbType.VarChar, 30, "HItemSpec")
    End Sub
    Public Function AddProductID(ByVal strCriterial As String) As String()
        Dim util As New Utility
        Dim conn As New SqlConnection(Me.ConnectionString)
        Dim strSQL As New StringBuilder
        Dim comm As SqlCommand
        Dim drProduct As SqlDataReader
        Dim strProductID As String = ""
        Dim strName As String = ""
        Dim strUnit As String = ""
        Dim arrInfo(2) As String

        '建立SQL語法
        strSQL.Remove(0, strSQL.Length)
        strSQL.Append("SELECT ProductID, ProductName,Unit  From Product  ")
        strSQL.Append("WHERE ProductID IN (SELECT  MAX(ProductID) FROM Product ")

        strCriterial = strCriterial.Trim

        If strCriterial <> "" Then             '傳入物料項目編號
            ' The prefix length is written into the SQL text as a number, while the prefix itself
            ' goes in as a parameter.
            strSQL.Append("WHERE LEFT(ProductID," & strCriterial.Length.ToString & ")=@Criterial")
        End If
        strSQL.Append(")")

        Try
            conn.Open()

            comm = New SqlCommand(strSQL.ToString, conn)
            If strCriterial <> "" Then
                comm.Parameters.AddWithValue("@Criterial", strCriterial)
            End If
            ' CloseConnection makes closing the reader close conn as well.
            drProduct = comm.ExecuteReader(CommandBehavior.CloseConnection)
            If drProduct.Read Then
                If Not TypeOf (drProduct("ProductID")) Is System.DBNull Then
                    strProductID = (CType(drProduct("ProductID"), String)).Trim
                    ' 自動加一,由物料項目資料維護作業呼叫
                    strProductID = util.AutoIncreseNo(strProductID)
                    ' A DBNull name or unit becomes "".
                    strName = IIf(Not IsDBNull(drProduct("ProductName")), CType(drProduct("ProductName"), String), "").ToString.Trim
                    strUnit = IIf(Not IsDBNull(drProduct("Unit")), CType(drProduct("Unit"), String), "").ToString.Trim
                End If
            End If
            drProduct.Close()
            conn.Close()
        Catch myException As Exception
            ' The error is only recorded; the code falls through to the default IDs below.
            SetErrorMsg(myException.Message)
        End Try
        '提供一個開始號,代表此類別無其它編號
        If strProductID = "" Then
            ' When no ID was found, or the query failed, the result is "0001" without a prefix;
            ' with a prefix it is the prefix passed to util.FullString with 10.
            If strCriterial = "" Then
                strProductID = "0001"
            Else
                strProductID = strCriterial
                strProductID = util.FullString(strProductID, 10)
            End If
        End If

        arrInfo(0) = strProductID
        arrInfo(1) = strName
        arrInfo(2) = strUnit

        '回傳
        Return arrInfo
    End Function

    ''' <summary>
    ''' Returns True only when the stored procedure's scalar is 0. If it returns no row,
    ''' ExecuteScalar gives Nothing, which CType turns into 0, so the result is also True.
    ''' </summary>
    Public Function CheckProductID(ByVal CurrentID As String) As Boolean
        Dim conn As New SqlConnection(Me.ConnectionString)
        Dim comm As New SqlCommand("sp_INVCheckProductID", conn)
        Dim lngCount As Integer

        conn.Open()
        comm.CommandType = CommandType.StoredProcedure
        comm.Parameters.Add("@ProductID", SqlDbType.VarChar, 10)
        comm.Parameters("@ProductID").Value = CurrentID

        lngCount = CType(comm.ExecuteScalar(), Integer)

        conn.Close()

        '回傳
        Return (lngCount = 0)
    End Function

    ''' <summary>
    ''' The add, delete and modify entry points are identical. The adapter applies every inserted,
    ''' modified and deleted row by its RowState, so the entry point used does not limit which kinds
    ''' of change are saved.
    ''' </summary>
    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch myException As Exception
            SetErrorMsg(myException.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch myException As Exception
            SetErrorMsg(myException.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch myException As Exception
            SetErrorMsg(myException.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Nothing DataSet leaves the function's default False. If the adapter is missing,
    ''' CreateDataSet runs a full SELECT with the current filters only to build the commands, and
    ''' its DataSet is thrown away. A SqlException also passes its error number.
    ''' </summary>
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        If Not inDS Is Nothing Then
            Const strTableName As String = "Product"
            UpdateDataSet = False
            Try
                If sdaProducts Is Nothing Then
                    CreateDataSet()
                End If
                ' A failing row raises an exception here, which leaves the result False.
                sdaProducts.Update(inDS, strTableName)
                UpdateDataSet = True
            Catch e As SqlException
                SetErrorMsg(e.Message, e.Number)
            Catch e As Exception
                SetErrorMsg(e.Message)
            End Try
        End If
    End Function
End Class
