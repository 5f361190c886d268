''' <summary>
''' Product maintenance, through Product and the stand-in, and the failures of a save.
''' </summary>
Public Class ProductTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with empty tables. Details
    ''' are deleted first because they refer to products by ProductID.
    ''' </summary>
    Public Sub New()
        Query("DELETE FROM DeliveryDetail; DELETE FROM Product")
    End Sub

    Private Sub AddProducts(ByVal ParamArray codes As String())
        For Each strCode As String In codes
            ' Each name is 螺絲 plus the code and the unit is 個, which SuggestsTheNextCode expects
            ' back. Price and Notes are left unset.
            Query("INSERT INTO Product (ProductID, ProductName, Unit) VALUES (@p0, @p1, @p2)", strCode, "螺絲" & strCode, "個")
        Next
    End Sub

    Private Function Codes(ByVal tbl As DataTable) As String
        ' Joins the ProductID of current rows with commas, in table order.
        Return String.Join(",", tbl.Select().Select(Function(row) CStr(row("ProductID"))))
    End Function

    <Fact>
    Public Sub ListsByCodeRangeAndNamePrefix()
        AddProducts("A01", "A105", "A11", "B01")
        Dim oProduct As New Product
        oProduct.BegID = "A01"
        oProduct.EndID = "A10"
        ' A105 is listed but A11 is not, so the test expects a code that starts with EndID to fall
        ' inside the range.
        Assert.Equal("A01,A105", Codes(oProduct.CreateDataSet().Tables("Product")))
        oProduct = New Product
        oProduct.ProductName = "螺絲B"
        Assert.Equal("B01", Codes(oProduct.CreateDataSet().Tables("Product")))
    End Sub

    <Fact>
    Public Sub SavesAddedChangedAndDeletedRows()
        AddProducts("A01", "A02", "A03")
        Dim oProduct As New Product
        Dim ds As DataSet = oProduct.CreateDataSet()
        Dim tbl As DataTable = ds.Tables("Product")
        ' Find works only because the loaded table has ProductID as its primary key. Changing A02
        ' to A20 must be saved as a key change, so A02 does not remain.
        tbl.Rows.Find("A01").Delete()
        tbl.Rows.Find("A02")("ProductID") = "A20"
        tbl.Rows.Find("A03")("Price") = 9.5D
        tbl.Rows.Find("A03")("Notes") = "中文備註"
        tbl.Rows.Add("A04", "墊片")

        Assert.True(oProduct.UpdateData(ds))
        Assert.Equal("", oProduct.GetMessage(True))
        Assert.Equal("A03,A04,A20", Codes(Query("SELECT ProductID FROM Product ORDER BY ProductID")))
        Dim saved As DataRow = Query("SELECT Price, Notes FROM Product WHERE ProductID = @p0", "A03").Rows(0)
        Assert.Equal(9.5D, CDec(saved("Price")))
        Assert.Equal("中文備註", CStr(saved("Notes")))
    End Sub

    <Fact>
    Public Sub AFailedSaveGivesTheChineseMessage()
        AddProducts("A01", "A02")
        Query("INSERT INTO DeliveryDetail (DeliveryID, ProductID) VALUES (@p0, @p1)", "D001", "A01")
        Dim oProduct As New Product
        oProduct.BegID = "A02"
        Dim ds As DataSet = oProduct.CreateDataSet()
        ' Only codes from A02 up are loaded, so the new A01 reaches the database and is refused as
        ' a duplicate. The same oProduct then reports each later failure.
        ds.Tables("Product").Rows.Add("A01", "墊片")
        Assert.False(oProduct.UpdateData(ds))
        Assert.Equal("品名編號重覆！請重新輸入!", oProduct.GetMessage(True))

        oProduct.BegID = "A01"
        ds = oProduct.CreateDataSet()
        ' Delivery D001 still refers to A01, so the delete is refused and the message names the
        ' details table.
        ds.Tables("Product").Rows.Find("A01").Delete()
        Assert.False(oProduct.UpdateData(ds))
        Assert.Equal("刪除失敗！因為【銷貨單檔】裡有這個品名編號的資料！", oProduct.GetMessage(True))

        ds = oProduct.CreateDataSet()
        ' A row holding only a code leaves the name empty, and the refused NULL is reported with
        ' the field name 品名規格.
        ds.Tables("Product").Rows.Add("A03")
        Assert.False(oProduct.UpdateData(ds))
        Assert.Equal("存取失敗！因為【品名規格】輸入錯誤！", oProduct.GetMessage(True))
    End Sub

    <Fact>
    Public Sub SuggestsTheNextCode()
        Dim oProduct As New Product
        ' Each result is code, name and unit. With no products, an empty prefix gives 0001 and AB
        ' gives AB padded to ten characters. Later the matching code counts up in its own width
        ' (A0009 to A0010, A99 to A100), and a blank prefix turns CX into CX1.
        Assert.Equal(New String() {"0001", "", ""}, oProduct.AddProductID(""))
        Assert.Equal("AB00000000", oProduct.AddProductID("AB")(0))
        AddProducts("A0009", "A99", "CX")
        Assert.Equal(New String() {"A0010", "螺絲A0009", "個"}, oProduct.AddProductID("A0"))
        Assert.Equal("A100", oProduct.AddProductID("A9")(0))
        Assert.Equal("CX1", oProduct.AddProductID(" ")(0))
    End Sub

    <Fact>
    Public Sub ChecksThatACodeIsUnused()
        AddProducts("A01")
        Dim oProduct As New Product
        ' True means the code is not yet used.
        Assert.False(oProduct.CheckProductID("A01"))
        Assert.True(oProduct.CheckProductID("A02"))
    End Sub

End Class
