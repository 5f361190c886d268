' Looks up master records (products, customers, suppliers and salesmen) and runs a date-returning
' stored procedure against SQL Server. Each call opens its own SqlConnection from the inherited
' ConnectionString and calls a stored procedure by name. The reader overloads return a
' SqlDataReader opened with CommandBehavior.CloseConnection. The string overloads call them, read
' one row, take one field and close the reader, which closes the connection. The product lookups
' copy a single row into a string array, and the unify-number lookups fill a new DataSet through a
' SqlDataAdapter.
Option Explicit On 

Imports System
Imports System.Data

Imports System.Data.SqlClient
Imports System.Text

Public Class GetData

    Inherits DataObject

#Region "Get Master Data"

    ''' <summary>
    ''' Returns a four-element array filled from the first row. With no row, every element stays
    ''' Nothing, and elements past the column count also stay Nothing rather than empty. The
    ''' procedure must return at most four columns.
    ''' </summary>
    Function GetProductName(ByVal strID As String) As String()
        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_INVGetProductData", sqlCon)
        Dim sqlDR As SqlDataReader
        Dim strName(3) As String

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add("@ProductID", SqlDbType.NVarChar, 20)
        sqlCmd.Parameters("@ProductID").Value = strID

        sqlDR = sqlCmd.ExecuteReader()
        If sqlDR.Read() Then
            For i As Integer = 0 To sqlDR.FieldCount - 1
                strName(i) = ""
                ' Decimal, Double and Single values become text by implicit conversion. Every
                ' other column must be a string column, since GetString is called on it and fails
                ' on other types. A null column leaves its element as "".
                Select Case sqlDR.GetFieldType(i).Name
                    Case "Decimal", "Double", "Single"
                        If Not sqlDR.IsDBNull(i) Then
                            If Not IsNothing(sqlDR.GetValue(i)) Then
                                strName(i) = sqlDR.Item(i)
                            End If
                        End If
                    Case Else
                        If Not sqlDR.IsDBNull(i) Then
                            If Not IsNothing(sqlDR.GetString(i)) Then
                                strName(i) = sqlDR.Item(i)
                            End If
                        End If
                End Select
            Next
        End If

        ' Close data connection  
        sqlCon.Close()
        ' Closing the connection also closes the reader still open on it.
        Return strName

    End Function

    ''' <summary>
    ''' Works like GetProductName, but the procedure also takes a customer ID and the array holds
    ''' five elements, so up to five columns.
    ''' </summary>
    Function GetProductName_new(ByVal strID As String, ByVal strCID As String) As String()
        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_INVGetProductData_new", sqlCon)
        Dim sqlDR As SqlDataReader
        Dim strName(4) As String

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add("@ProductID", SqlDbType.NVarChar, 20)
        sqlCmd.Parameters.Add("@CustomerID", SqlDbType.NVarChar, 10)
        sqlCmd.Parameters("@ProductID").Value = strID
        sqlCmd.Parameters("@CustomerID").Value = strCID

        sqlDR = sqlCmd.ExecuteReader()
        If sqlDR.Read() Then
            For i As Integer = 0 To sqlDR.FieldCount - 1
                strName(i) = ""
                Select Case sqlDR.GetFieldType(i).Name
                    Case "Decimal", "Double", "Single"
                        If Not sqlDR.IsDBNull(i) Then
                            If Not IsNothing(sqlDR.GetValue(i)) Then
                                strName(i) = sqlDR.Item(i)
                            End If
                        End If
                    Case Else
                        If Not sqlDR.IsDBNull(i) Then
                            If Not IsNothing(sqlDR.GetString(i)) Then
                                strName(i) = sqlDR.Item(i)
                            End If
                        End If
                End Select
            Next
        End If

        ' Close data connection  
        sqlCon.Close()
        Return strName

    End Function

    Function GetDeliveryAddress(ByVal strCustomerID As String) As String

        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_GetDeliveryAddress", sqlCon)
        Dim strAddress As String = ""
        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        With sqlCmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@CustomerID", SqlDbType.NChar, 8)
            .Parameters("@CustomerID").Value = strCustomerID

            ' ExecuteScalar yields the first column of the first row; with no row it gives
            ' Nothing, which is returned. The ID is sent as a fixed-length NChar(8), unlike the
            ' NVarChar lookups.
            strAddress = .ExecuteScalar()
        End With

        ' Close data connection  
        sqlCon.Close()
        Return strAddress

    End Function


    ''' <summary>
    ''' Returns "" and leaves strID unchanged when no row is found or the field is null. Otherwise
    ''' strID is replaced by the row's trimmed SupplierID. A field name not in the result raises an
    ''' error from the reader.
    ''' </summary>
    Function GetSupplierData(ByRef strID As String, ByVal strFieldName As String) As String

        Dim SDR As SqlDataReader = GetSupplierData(strID)

        Dim strFieldData As String = ""
        If SDR.Read Then
            If Not IsDBNull(SDR(strFieldName)) Then
                strID = CStr(SDR("SupplierID")).Trim
                strFieldData = CStr(SDR(strFieldName)).Trim
            End If
        End If
        ' Because of CloseConnection, closing the reader here also closes the connection the
        ' reader overload opened.
        SDR.Close()
        Return strFieldData

    End Function

    ''' <summary>
    ''' The reader is returned while its connection is still open, because a SqlDataReader reads
    ''' over its open connection. The caller reads the rows from it, and closing it closes the
    ''' connection.
    ''' </summary>
    Function GetSupplierData(ByVal strID As String) As SqlDataReader
        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_INVGetSupplierData", sqlCon)

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add("@SupplierID", SqlDbType.NVarChar, 8)
        sqlCmd.Parameters("@SupplierID").Value = strID

        ' Execute command and retrieve results   
        Dim myReader As SqlDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        Return myReader

    End Function

    Function GetSupplierData2(ByVal strUnifyNo As String) As DataSet
        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_INVGetSupplierData_2", sqlCon)
        ' The adapter shares sqlCmd, so the parameters added below are in place when Fill runs.
        ' Fill keeps a connection it finds open, which is why Close follows it. The filled table
        ' gets the default name "Table".
        Dim sqlDA As New SqlDataAdapter(sqlCmd)
        Dim sqlDS As New DataSet

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add("@UnifyNo", SqlDbType.NVarChar, 8)
        sqlCmd.Parameters("@UnifyNo").Value = strUnifyNo

        ' Execute command and retrieve results   
        sqlDA.Fill(sqlDS)

        ' Close data connection  
        sqlCon.Close()
        GetSupplierData2 = sqlDS
    End Function

    ''' <summary>
    ''' Works like the supplier version: "" and an unchanged strID when there is no row or the field
    ''' is null, otherwise strID becomes the trimmed CustomerID.
    ''' </summary>
    Function GetCustomerData(ByRef strID As String, ByVal strFieldName As String) As String
        ' Create  objects

        Dim CDR As SqlDataReader = GetCustomerData(strID)

        Dim strFieldData As String = ""
        If CDR.Read Then
            If Not IsDBNull(CDR(strFieldName)) Then
                strID = CStr(CDR("CustomerID")).Trim

                strFieldData = CStr(CDR(strFieldName)).Trim

            End If
        End If
        CDR.Close()
        Return strFieldData

    End Function

    ''' <summary>
    ''' Like the supplier reader, this one is returned open; the caller must close it to release the
    ''' connection.
    ''' </summary>
    Function GetCustomerData(ByVal strID As String) As SqlDataReader
        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_INVGetCustomerData", sqlCon)

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add("@CustomerID", SqlDbType.NVarChar, 8)
        sqlCmd.Parameters("@CustomerID").Value = strID

        ' Execute command and retrieve results   
        Dim myReader As SqlDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        Return myReader

    End Function
    ''' <summary>
    ''' The customer counterpart of GetSupplierData2, filling a new DataSet by unify number.
    ''' </summary>
    Function GetCustomerData2(ByVal strUnifyNo As String) As DataSet
        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_INVGetCustomerData_2", sqlCon)
        Dim sqlDA As New SqlDataAdapter(sqlCmd)
        Dim sqlDS As New DataSet

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add("@UnifyNo", SqlDbType.NVarChar, 8)
        sqlCmd.Parameters("@UnifyNo").Value = strUnifyNo

        ' Execute command and retrieve results   
        sqlDA.Fill(sqlDS)

        ' Close data connection  
        sqlCon.Close()
        GetCustomerData2 = sqlDS
    End Function

    Function GetSalesManData(ByRef strID As String, ByVal strFieldName As String) As String
        ' Create  objects
        Dim SMDR As SqlDataReader
        Dim strFieldData As String = ""

        SMDR = GetSalesManData(strID) 'read data and return sqldatareader

        If SMDR.Read Then
            If Not IsDBNull(SMDR(strFieldName)) Then
                ' The ID is set only when the requested field is not null, so a null field leaves
                ' the caller's ID as it was even if the row exists.
                strID = CStr(SMDR("SalesManID")).Trim
                strFieldData = CStr(SMDR(strFieldName)).Trim
            End If
        End If

        ' Closes the reader, and with it the connection, once the single row has been read.
        SMDR.Close()

        Return strFieldData
    End Function

    Function GetSalesManData(ByVal strID As String) As SqlDataReader
        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand("sp_INVGetSalesManData", sqlCon)

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add("@SalesManID", SqlDbType.NVarChar, 8)
        sqlCmd.Parameters("@SalesManID").Value = strID

        ' Execute command and retrieve results   
        Dim myReader As SqlDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        Return myReader

    End Function

#End Region

#Region "Run stored procedure"

    Function RunGetDate_SP(ByVal strMinMax As String, ByVal strStoreProcedureName As String) As String

        ' Create  objects
        Dim conString As String = ConnectionString
        Dim sqlCon As New SqlConnection(conString)
        Dim sqlCmd As New SqlCommand(strStoreProcedureName, sqlCon)

        ' Open Connection  
        sqlCon.Open()

        ' Set command type to Stored Procedure  
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.Parameters.Add(New SqlParameter("@MinMax", SqlDbType.NVarChar, 10))
        sqlCmd.Parameters("@MinMax").Value = strMinMax


        ' Execute command and retrieve results   
        Dim str As String
        ' Any exception from the call is caught and dropped, leaving str as Nothing, which is
        ' returned; with no row ExecuteScalar also gives Nothing.
        Try
            str = sqlCmd.ExecuteScalar()
        Catch ex As Exception

        End Try


        ' Close data connection  
        sqlCon.Close()
        Return str

    End Function

#End Region

End Class
