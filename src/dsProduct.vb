''' <summary>
''' The DataSet that Product.CreateDataSet fills: one table, Product, keyed on ProductID.
''' </summary>
Public Class dsProduct
    Inherits DataSet

    ''' <summary>
    ''' Builds the schema in code, so a new dsProduct has these thirteen columns and no rows until
    ''' it is filled.
    ''' </summary>
    Public Sub New()
        Dim tbl As DataTable = Tables.Add("Product")
        tbl.Columns.Add("ProductID", GetType(String))
        tbl.Columns.Add("ProductName", GetType(String))
        tbl.Columns.Add("SafeStock", GetType(Decimal))
        tbl.Columns.Add("Quantity", GetType(Decimal))
        tbl.Columns.Add("Price", GetType(Decimal))
        tbl.Columns.Add("UserNo", GetType(String))
        tbl.Columns.Add("ModUser", GetType(String))
        tbl.Columns.Add("Unit", GetType(String))
        tbl.Columns.Add("Notes", GetType(String))
        tbl.Columns.Add("HProductID", GetType(String))
        tbl.Columns.Add("HItemSpec", GetType(String))
        tbl.Columns.Add("LastPurchaseDate", GetType(Date))
        tbl.Columns.Add("LastDeliveryDate", GetType(Date))
        ' With ProductID as the key, Rows.Find and Merge match rows by code, and adding a second
        ' row with an existing code throws a ConstraintException.
        tbl.PrimaryKey = New DataColumn() {tbl.Columns("ProductID")}
    End Sub

End Class
