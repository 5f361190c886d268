' Collects filter settings through write-only properties: a date range, an ID range and a property
' code. It loads the matching purchase, delivery or payable-payment master rows into one shared
' DataSet, then calls a voucher stored procedure once for each loaded row. Each CreateDataSet_*
' method replaces myDataSet with a fresh set holding one table, and each RunStoreProcedure* method
' reads Tables(0), so a run processes only the rows loaded most recently. Filters must be set
' before loading, because a run does not reload a table that is already present. GetVoucID
' separately asks a stored procedure for a new voucher ID for a given date.
Imports System.Data.SqlClient

Public Class AutoVouc
    Inherits DataObject
    ''' <summary>
    ''' The defaults span every date, so leaving BegDate or EndDate unset, or setting an invalid
    ''' value, leaves that side of the range open.
    ''' </summary>
    Dim mStrBegDate As String = "1911/1/1"
    Dim mStrEndDate As String = "9999/12/31"
    ''' <summary>
    ''' An empty ID or property value means no filter, and the matching SQL clause and parameter are
    ''' both left out.
    ''' </summary>
    Dim mStrBegID As String = ""
    Dim mStrEndID As String = ""
    Dim mStrProperty As String = ""
    ''' <summary>
    ''' Read from the inherited ConnectionString when the instance is built; each method opens its
    ''' own connection with it.
    ''' </summary>
    Dim myConnectionString As String = ConnectionString
    ''' <summary>
    ''' Shared by all three loaders and all three runners; whichever loader ran last decides what
    ''' Tables(0) holds.
    ''' </summary>
    Dim myDataSet As New DataSet
    ''' <summary>
    ''' A non-Nothing adapter tells the matching runner that its load has already happened.
    ''' </summary>
    Dim sdaVouPurchase As SqlDataAdapter
    Dim sdaVouDelivery As SqlDataAdapter
    Dim sdaPayablePurchase As SqlDataAdapter
    Dim sdaPayableDelivery As SqlDataAdapter

    Public WriteOnly Property BegDate() As String
        Set(ByVal Value As String)
            ' A value that IsDate rejects falls back to the default instead of raising, which
            ' keeps the query's lower bound open.
            mStrBegDate = IIf(IsDate(Value), Value, "1911/1/1").ToString
            mStrBegDate = Format(mStrBegDate, "Short Date")
        End Set
    End Property

    Public WriteOnly Property EndDate() As String
        Set(ByVal Value As String)
            ' Same fallback as BegDate, so a bad value keeps the upper bound open.
            mStrEndDate = IIf(IsDate(Value), Value, "9999/12/31").ToString
            mStrEndDate = Format(mStrEndDate, "Short Date")
        End Set
    End Property

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            mStrEndID = Value
        End Set
    End Property

    Public WriteOnly Property PurchaseProperty() As String
        Set(ByVal value As String)
            mStrProperty = value
        End Set
    End Property

    Public Function DateToString(ByVal value As Date) As String
        Dim strY As String, strM As String, strD As String

        ' The year is not padded, so 2005 gives "94" while month and day are padded to two digits.
        strY = CStr(value.Year - 1911)
        strM = CStr(value.Month)
        If strM.Length = 1 Then strM = "0" + strM
        strD = CStr(value.Day)
        If strD.Length = 1 Then strD = "0" + strD

        Return strY + "-" + strM + "-" + strD
    End Function

    ''' <summary>
    ''' Reverses DateToString: "112-03-05" becomes 2023-03-05. The input must have three
    ''' hyphen-separated integer parts; fewer parts raise an index error and non-numeric parts raise
    ''' a cast error.
    ''' </summary>
    Public Function StringToDate(ByVal value As String) As Date
        Dim StrArr As String()
        Dim intY As Integer, intM As Integer, intD As Integer
        Dim tmpDate As Date

        StrArr = value.Split("-"c)
        intY = CInt(StrArr(0)) + 1911
        intM = CInt(StrArr(1))
        intD = CInt(StrArr(2))

        ' Starts from the default Date (January 1 of year 1) and shifts year, month and day by
        ' offsets from it. An out-of-range day rolls forward: "112-02-30" becomes 2023-02-01 plus
        ' 29 days, which is 2023-03-02.
        tmpDate = Nothing
        tmpDate = tmpDate.AddYears(intY - tmpDate.Year)
        tmpDate = tmpDate.AddMonths(intM - tmpDate.Month)
        tmpDate = tmpDate.AddDays(intD - tmpDate.Day)
        Return (tmpDate)
    End Function

    ''' <summary>
    ''' The caller's string is passed unchanged, so the procedure decides which date format it
    ''' accepts.
    ''' </summary>
    Public Function GetVoucID(ByVal dateValue As String) As String
        Dim strSQL As String
        Dim myCommand As SqlCommand
        Dim myConnection As New SqlConnection(myConnectionString)
        strSQL = "sp_GetNewAccVoucID"
        myCommand = New SqlCommand(strSQL, myConnection)
        myCommand.CommandType = CommandType.StoredProcedure

        Dim parVoucDate As SqlParameter = New SqlParameter("@VoucDate", SqlDbType.VarChar, 20)
        parVoucDate.Value = dateValue
        myCommand.Parameters.Add(parVoucDate)

        ' The connection is closed in Finally, so it is released whether the scalar call succeeds
        ' or throws.
        Try
            myConnection.Open()
            Return CStr(myCommand.ExecuteScalar())
        Finally
            myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces myDataSet, dropping any delivery or payment table loaded before.
    ''' </summary>
    Public Function CreateDataSet_Purchase() As DataSet
        myDataSet = New DataSet
        myDataSet.Clear()
        myDataSet.Tables.Clear()

        Dim strSQL As String = ""

        '使用sqlDataadapter物件取始化ds
        strSQL &= "SELECT PurchaseID,PurchaseProperty,PurchaseDate,SubTotal,ValueAddTax,Amount FROM PurchaseMaster "
        ' The dates are sent as string parameters and compared on the server, so the server's
        ' conversion of mStrBegDate and mStrEndDate decides the bounds.
        strSQL &= "WHERE PurchaseDate>=@BegDate And PurchaseDate<=@EndDate "
        If mStrBegID <> "" Then strSQL &= "And PurchaseID>=@BegID "
        If mStrEndID <> "" Then strSQL &= "And PurchaseID<=@EndID "
        If mStrProperty <> "" Then strSQL &= "And PurchaseProperty = @Property "
        ' Ordering by ID makes RunStoreProcedure issue vouchers in purchase-ID order.
        strSQL &= "ORDER BY PurchaseID"
        '新增sqlDataadapter物件
        sdaVouPurchase = New SqlDataAdapter(strSQL, myConnectionString)
        sdaVouPurchase.SelectCommand.Parameters.AddWithValue("@BegDate", mStrBegDate)
        sdaVouPurchase.SelectCommand.Parameters.AddWithValue("@EndDate", mStrEndDate)
        ' Each optional parameter is added under the same condition as its SQL clause, so the text
        ' and the parameter list always match.
        If mStrBegID <> "" Then sdaVouPurchase.SelectCommand.Parameters.AddWithValue("@BegID", mStrBegID)
        If mStrEndID <> "" Then sdaVouPurchase.SelectCommand.Parameters.AddWithValue("@EndID", mStrEndID)
        If mStrProperty <> "" Then sdaVouPurchase.SelectCommand.Parameters.AddWithValue("@Property", mStrProperty)
        '取得DataTable
        sdaVouPurchase.Fill(myDataSet, "PurchaseMaster")
        Return myDataSet
    End Function

    ''' <summary>
    ''' Same pattern as CreateDataSet_Purchase for DeliveryMaster, and it likewise replaces the
    ''' shared set.
    ''' </summary>
    Public Function CreateDataSet_Delivery() As DataSet
        myDataSet = New DataSet
        Dim strSQL As String = ""
        '使用sqlDataadapter物件取始化ds
        strSQL = ""
        strSQL &= "SELECT DeliveryID,DeliveryProperty,DeliveryDate,SubTotal,ValueAddTax,Amount FROM DeliveryMaster "
        strSQL &= "WHERE DeliveryDate>=@BegDate And DeliveryDate<=@EndDate "
        If mStrBegID <> "" Then strSQL &= "And DeliveryID>=@BegID "
        If mStrEndID <> "" Then strSQL &= "And DeliveryID<=@EndID "
        If mStrProperty <> "" Then strSQL &= "And DeliveryProperty =@Property "
        strSQL &= "ORDER BY DeliveryID"
        '新增sqlDataadapter物件
        sdaVouDelivery = New SqlDataAdapter(strSQL, myConnectionString)
        sdaVouDelivery.SelectCommand.Parameters.AddWithValue("@BegDate", mStrBegDate)
        sdaVouDelivery.SelectCommand.Parameters.AddWithValue("@EndDate", mStrEndDate)
        If mStrBegID <> "" Then sdaVouDelivery.SelectCommand.Parameters.AddWithValue("@BegID", mStrBegID)
        If mStrEndID <> "" Then sdaVouDelivery.SelectCommand.Parameters.AddWithValue("@EndID", mStrEndID)
        If mStrProperty <> "" Then sdaVouDelivery.SelectCommand.Parameters.AddWithValue("@Property", mStrProperty)
        '取得DataTable
        sdaVouDelivery.Fill(myDataSet, "DeliveryMaster")
        Return myDataSet
    End Function

    ''' <summary>
    ''' Loads payment rows; PurchaseProperty is not used here, and with no ORDER BY the row order is
    ''' left to the server.
    ''' </summary>
    Public Function CreateDataSet_PayablePurchase() As DataSet
        myDataSet = New DataSet
        Dim strSQL As String = ""

        '使用sqlDataadapter物件取始化ds
        strSQL &= "SELECT PaymentID,PayDate,AccountPayableMaster.SupplierID,SupplierAttribName,PayCash,PayCheck,Discount,Remittance,AccountPayableMaster.Prepaid,Others "
        ' The LEFT JOIN keeps payments whose SupplierID has no Supplier row; SupplierAttribName is
        ' then null.
        strSQL &= "FROM AccountPayableMaster LEFT JOIN Supplier ON AccountPayableMaster.SupplierID = Supplier.SupplierID "

        strSQL &= "WHERE PayDate>=@BegDate And PayDate<=@EndDate "
        If mStrBegID <> "" Then strSQL &= "And PaymentID >=@BegID "
        If mStrEndID <> "" Then strSQL &= "And PaymentID <=@EndID "
        '新增sqlDataadapter物件
        Try
            sdaPayablePurchase = New SqlDataAdapter(strSQL, myConnectionString)
            sdaPayablePurchase.SelectCommand.Parameters.AddWithValue("@BegDate", mStrBegDate)
            sdaPayablePurchase.SelectCommand.Parameters.AddWithValue("@EndDate", mStrEndDate)
            If mStrBegID <> "" Then sdaPayablePurchase.SelectCommand.Parameters.AddWithValue("@BegID", mStrBegID)
            If mStrEndID <> "" Then sdaPayablePurchase.SelectCommand.Parameters.AddWithValue("@EndID", mStrEndID)
            '取得DataTable
            sdaPayablePurchase.Fill(myDataSet, "AccountPayableMaster")
        Catch myException As System.Exception
            Throw
        End Try
        Return myDataSet
    End Function

    ''' <summary>
    ''' Returns True once at least one procedure call has succeeded. It returns False when no row
    ''' has a PurchaseID, or when any SqlException stops the loop.
    ''' </summary>
    Public Function RunStoreProcedure() As Boolean
        Dim Ok As Boolean
        Dim myCommand As New SqlCommand
        Ok = False

        ' All three CreateDataSet_* calls share myDataSet, so the purchase set is rebuilt when no
        ' purchase adapter exists or another set was loaded since.
        If sdaVouPurchase Is Nothing Or myDataSet.Tables("PurchaseMaster") Is Nothing Then
            CreateDataSet_Purchase()
        End If
        Dim myConnection As SqlConnection
        myConnection = New SqlConnection(myConnectionString)

        ' Opened outside the Try, so a failure to connect propagates to the caller instead of
        ' returning False.
        myConnection.Open()
        Try
            Dim tmpdttable As DataTable, tmpDataRow As DataRow
            Dim tmpstrProperty As String, tmpstrSourceID As String, tmpstrDate As String
            Dim tmpDate As Date
            ' This holds PurchaseMaster only because the check above either found that table or
            ' just reloaded it as the sole table.
            tmpdttable = myDataSet.Tables(0)
            For Each tmpDataRow In tmpdttable.Rows
                If Not TypeOf tmpDataRow("PurchaseID") Is DBNull Then
                    tmpstrSourceID = Trim(tmpDataRow("PurchaseID").ToString)
                    ' A row with no PurchaseDate is vouchered under today's date.
                    tmpDate = IIf(TypeOf tmpDataRow("PurchaseDate") Is DBNull, Today, tmpDataRow("PurchaseDate"))
                    tmpstrDate = DateToString(tmpDate)
                    ' A null PurchaseProperty makes CStr throw; that is not a SqlException, so it
                    ' propagates, though Finally still closes the connection.
                    tmpstrProperty = CStr(tmpDataRow("PurchaseProperty"))

                    With myCommand
                        .Connection = myConnection
                        ' Only the code "2" selects the return procedure; every other value, empty
                        ' included, uses the normal purchase procedure.
                        If tmpstrProperty = "2" Then
                            .CommandText = "VoucPump_PurchaseReturn2"
                        Else
                            .CommandText = "VoucPump_Purchase2"
                        End If
                        .CommandType = CommandType.StoredProcedure
                        ' The single command is reused for every row, so old parameters are
                        ' cleared before the two new ones are added.
                        .Parameters.Clear()
                        .Parameters.Add(New SqlParameter("@SourceID", SqlDbType.NVarChar, 10))
                        .Parameters.Add(New SqlParameter("@VoucDate", SqlDbType.NVarChar, 10))
                        .Parameters("@SourceID").Value = tmpstrSourceID
                        .Parameters("@VoucDate").Value = tmpstrDate
                        .ExecuteNonQuery()
                        Ok = True
                    End With
                End If
            Next
        Catch ex As System.Data.SqlClient.SqlException
            ' Procedure calls made for earlier rows are not undone here; a False result can follow
            ' partial work.
            Ok = False
        Finally
            myConnection.Close()
        End Try
        Return Ok
    End Function

    ''' <summary>
    ''' Mirrors RunStoreProcedure over DeliveryMaster, with the same rules for the result, null IDs
    ''' and dates.
    ''' </summary>
    Public Function RunStoreProcedure2() As Boolean
        Dim Ok As Boolean
        Dim myCommand As New SqlCommand
        Ok = False
        ' Same rule as RunStoreProcedure for the delivery set.
        If sdaVouDelivery Is Nothing Or myDataSet.Tables("DeliveryMaster") Is Nothing Then
            CreateDataSet_Delivery()
        End If
        Dim myConnection As SqlConnection
        myConnection = New SqlConnection(myConnectionString)

        myConnection.Open()
        Try
            Dim tmpdttable As DataTable, tmpDataRow As DataRow
            Dim tmpstrProperty As String, tmpstrSourceID As String, tmpstrDate As String
            Dim tmpDate As Date
            tmpdttable = myDataSet.Tables(0)
            For Each tmpDataRow In tmpdttable.Rows
                If Not TypeOf tmpDataRow("DeliveryID") Is DBNull Then
                    tmpstrSourceID = Trim(tmpDataRow("DeliveryID").ToString)
                    tmpDate = IIf(TypeOf tmpDataRow("DeliveryDate") Is DBNull, Today, tmpDataRow("DeliveryDate"))
                    tmpstrDate = DateToString(tmpDate)
                    tmpstrProperty = CStr(tmpDataRow("DeliveryProperty"))

                    With myCommand
                        .Connection = myConnection
                        ' A delivery code of "2" selects the sales-return procedure; any other
                        ' value selects the normal sales procedure.
                        If tmpstrProperty = "2" Then
                            .CommandText = "VoucPump_SalesReturn2"
                        Else
                            .CommandText = "VoucPump_Sales2"
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.Clear()
                        .Parameters.Add(New SqlParameter("@SourceID", SqlDbType.NVarChar, 10))
                        .Parameters.Add(New SqlParameter("@VoucDate", SqlDbType.NVarChar, 10))
                        .Parameters("@SourceID").Value = tmpstrSourceID
                        .Parameters("@VoucDate").Value = tmpstrDate
                        .ExecuteNonQuery()
                        Ok = True
                    End With
                End If
            Next
        Catch ex As System.Data.SqlClient.SqlException
            Ok = False
        Finally
            myConnection.Close()
        End Try
        Return Ok
    End Function
    ''' <summary>
    ''' Mirrors RunStoreProcedure over payment rows, but it calls one procedure for every row and
    ''' has no property branch.
    ''' </summary>
    Public Function RunStoreProcedure3() As Boolean
        Dim Ok As Boolean
        Dim myCommand As New SqlCommand
        Ok = False
        ' Same rule as RunStoreProcedure. If the payment query fails, its exception ends this.
        If sdaPayablePurchase Is Nothing Or myDataSet.Tables("AccountPayableMaster") Is Nothing Then
            CreateDataSet_PayablePurchase()
        End If
        Dim myConnection As SqlConnection
        myConnection = New SqlConnection(myConnectionString)

        myConnection.Open()
        Try
            Dim tmpdttable As DataTable, tmpDataRow As DataRow
            Dim tmpstrSourceID As String, tmpstrDate As String
            Dim tmpDate As Date
            tmpdttable = myDataSet.Tables(0)
            For Each tmpDataRow In tmpdttable.Rows
                If Not TypeOf tmpDataRow("PaymentID") Is DBNull Then
                    tmpstrSourceID = Trim(tmpDataRow("PaymentID").ToString)
                    ' A missing PayDate is replaced by today's date, which DateToString then
                    ' formats, as in the other runners.
                    tmpDate = IIf(TypeOf tmpDataRow("PayDate") Is DBNull, Today, tmpDataRow("PayDate"))
                    tmpstrDate = DateToString(tmpDate)
                    With myCommand
                        .Connection = myConnection
                        .CommandText = "VoucPump_PayablePurchase"
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.Clear()
                        .Parameters.Add(New SqlParameter("@SourceID", SqlDbType.NVarChar, 10))
                        .Parameters.Add(New SqlParameter("@VoucDate", SqlDbType.NVarChar, 10))
                        .Parameters("@SourceID").Value = tmpstrSourceID
                        .Parameters("@VoucDate").Value = tmpstrDate
                        .ExecuteNonQuery()
                        Ok = True
                    End With
                End If
            Next
        Catch ex As System.Data.SqlClient.SqlException
            Ok = False
        Finally
            myConnection.Close()
        End Try
        Return Ok
    End Function
End Class
