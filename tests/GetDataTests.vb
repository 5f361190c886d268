''' <summary>
''' The look-ups, through GetData and the stand-in, on rows the tests write.
''' </summary>
Public Class GetDataTests

    Private ReadOnly oData As New GetData

    Public Sub New()
        Query("DELETE FROM DeliveryDetail; DELETE FROM DeliveryMaster; DELETE FROM Product; DELETE FROM Customer; DELETE FROM Supplier; DELETE FROM SalesMan; DELETE FROM PurchaseMaster")
        Query("INSERT INTO Product (ProductID, ProductName, Unit, Price, Quantity) VALUES (@p0, @p1, @p2, @p3, @p4)", "A001", "螺絲", "盒", 12.5D, 30D)
        ' @p2 is used for both rows, so C001 and C002 share UnifyNo 12345678, and C002 gets a NULL
        ' delivery address.
        Query("INSERT INTO Customer (CustomerID, CustomerName, UnifyNo, DeliveryAddress) VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p2, @p6)", "C001", "大同公司", "12345678", "台北市中山路1號", "C002", "小林商行", DBNull.Value)
        Query("INSERT INTO Supplier (SupplierID, SupplierName, UnifyNo) VALUES (@p0, @p1, @p2)", "S001", "永豐五金", "87654321")
        Query("INSERT INTO SalesMan (SalesManID, ChineseName) VALUES (@p0, @p1)", "M001", "王小明")
    End Sub

    <Fact>
    Public Sub ProductNameUnitPriceAndStock()
        ' Both deliveries go to C001 (@p2 again): one in January at 11 and one in February at
        ' 10.5.
        Query("INSERT INTO DeliveryMaster (DeliveryID, DeliveryDate, CustomerID) VALUES (@p0, @p1, @p2), (@p3, @p4, @p2)", "D001", #1/5/2026#, "C001", "D002", #2/5/2026#)
        Insert("DeliveryDetail", "D001", "A001", 1D, 11D)
        Insert("DeliveryDetail", "D002", "A001", 1D, 10.5D)

        Assert.Equal(New String() {"螺絲", "盒", "12.50", "30.00"}, oData.GetProductName("A001"))
        ' The fifth entry is expected to be 10.50, the price of the later delivery, not 11 from
        ' the earlier one.
        Assert.Equal(New String() {"螺絲", "盒", "12.50", "30.00", "10.50"}, oData.GetProductName_new("A001", "C001"))
        ' C002 has no deliveries, so its fifth entry is expected to be empty.
        Assert.Equal("", oData.GetProductName_new("A001", "C002")(4))
        ' An unknown code is expected to give four Nothing entries, not empty strings.
        Assert.Equal(New String(3) {}, oData.GetProductName("Z999"))
    End Sub

    <Fact>
    Public Sub DeliveryAddressOfACustomer()
        Assert.Equal("台北市中山路1號", oData.GetDeliveryAddress("C001"))
        ' An unknown customer is expected to give Nothing here, rather than the empty string that
        ' the other look-ups give.
        Assert.Null(oData.GetDeliveryAddress("C999"))
    End Sub

    <Fact>
    Public Sub SupplierByCodeAndByUnifyNo()
        Dim strID As String = "s001"
        Assert.Equal("永豐五金", oData.GetSupplierData(strID, "SupplierName"))
        ' The code is passed by reference and is expected back in its stored form, S001, though it
        ' was looked up as s001.
        Assert.Equal("S001", strID)
        strID = "S999"
        Assert.Equal("", oData.GetSupplierData(strID, "SupplierName"))
        Assert.Equal("S999", strID)
        Assert.Equal(1, oData.GetSupplierData2("87654321").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub CustomerByCodeAndByUnifyNo()
        Dim strID As String = "C001"
        Assert.Equal("大同公司", oData.GetCustomerData(strID, "CustomerName"))
        strID = "C999"
        Assert.Equal("", oData.GetCustomerData(strID, "CustomerName"))
        Assert.Equal("C999", strID)
        Dim reader As SqlDataReader = oData.GetCustomerData("C002")
        Assert.True(reader.Read())
        Assert.Equal("小林商行", CStr(reader("CustomerName")))
        reader.Close()
        Assert.Equal(2, oData.GetCustomerData2("12345678").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub SalesManByCode()
        Dim strID As String = "M001"
        Assert.Equal("王小明", oData.GetSalesManData(strID, "ChineseName"))
        strID = "M999"
        Assert.Equal("", oData.GetSalesManData(strID, "ChineseName"))
        Assert.Equal("M999", strID)
    End Sub

    ' More look-ups than the connection pool holds (100): each must give its connection back.
    <Fact>
    Public Sub LookUpsGiveTheirConnectionsBack()
        ' 0 To 100 runs 101 times, so a look-up that kept one connection per call would use up the
        ' pool before the loop ends, and the next open would time out.
        For i As Integer = 0 To 100
            Assert.Equal("永豐五金", oData.GetSupplierData("S001", "SupplierName"))
            Assert.Equal("大同公司", oData.GetCustomerData("C001", "CustomerName"))
            Assert.Equal("王小明", oData.GetSalesManData("M001", "ChineseName"))
            Assert.Equal(1, oData.GetSupplierData2("87654321").Tables(0).Rows.Count)
            Assert.Equal(2, oData.GetCustomerData2("12345678").Tables(0).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub EarliestAndLatestDate()
        ' PurchaseMaster was emptied by the constructor, so no date exists and Nothing is
        ' expected.
        Assert.Null(oData.RunGetDate_SP("MIN", "sp_GetPurchaseDate"))
        Query("INSERT INTO PurchaseMaster (PurchaseID, PurchaseDate) VALUES (@p0, @p1), (@p2, @p3)", "P001", #3/9/2026#, "P002", #11/20/2026#)
        ' Dates are expected in the form yyyy/MM/dd.
        Assert.Equal("2026/03/09", oData.RunGetDate_SP("MIN", "sp_GetPurchaseDate"))
        Assert.Equal("2026/11/20", oData.RunGetDate_SP("MAX", "sp_GetPurchaseDate"))
    End Sub

End Class
