''' <summary>
''' The DataSet that Product.CreateDataSet fills: one table, Product, keyed on ProductID.
''' </summary>
Public Class dsProduct
    Inherits DataSet

    Public Sub New()
        Dim tbl As DataTable = Tables.Add("Product")
        For Each strName As String In New String() {"ProductID", "ProductName", "UserNo", "ModUser", "Unit", "Notes", "HProductID", "HItemSpec"}
            tbl.Columns.Add(strName, GetType(String))
        Next
        For Each strName As String In New String() {"SafeStock", "Quantity", "Price"}
            tbl.Columns.Add(strName, GetType(Decimal))
        Next
        tbl.Columns.Add("LastPurchaseDate", GetType(Date))
        tbl.Columns.Add("LastDeliveryDate", GetType(Date))
        tbl.PrimaryKey = New DataColumn() {tbl.Columns("ProductID")}
    End Sub

End Class
