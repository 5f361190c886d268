''' <summary>
''' The library's example: lists the products, adds the next one through UpdateData and prints
''' what came back.
''' </summary>
Module Program

    Sub Main()
        Dim oProduct As New Product
        Dim ds As DataSet = oProduct.CreateDataSet()
        For Each row As DataRow In ds.Tables("Product").Rows
            Console.WriteLine("{0}  {1}  {2}", row("ProductID"), row("ProductName"), row("Price"))
        Next

        Dim strID As String = oProduct.AddProductID("")(0)
        Dim newRow As DataRow = ds.Tables("Product").NewRow()
        newRow("ProductID") = strID
        newRow("ProductName") = "範例品名 " & strID
        newRow("Unit") = "個"
        newRow("Price") = 12.5D
        ds.Tables("Product").Rows.Add(newRow)
        If oProduct.UpdateData(ds) Then
            Console.WriteLine("saved {0}: {1}", strID, String.Join(", ", New GetData().GetProductName(strID)))
        Else
            Console.WriteLine("not saved: " & oProduct.GetMessage(True))
        End If
    End Sub

End Module
