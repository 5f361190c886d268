''' <summary>
''' The jobs that need no database: V1, S1, S2, S3.
''' </summary>
Public Class OfflineTests

    <Fact>
    Public Sub RocDatesGoToTextAndBack()
        Dim vouc As New AutoVouc
        Assert.Equal("115-12-16", vouc.DateToString(#12/16/2026#))
        Assert.Equal("99-01-05", vouc.DateToString(#1/5/2010#))
        Assert.Equal(#12/16/2026#, vouc.StringToDate("115-12-16"))
        Assert.Equal(#1/5/2010#, vouc.StringToDate("99-01-05"))
    End Sub

    <Fact>
    Public Sub DeletingAMasterRowCascadesToItsDetails()
        Dim ds As New DataSet
        Dim master As DataTable = ds.Tables.Add("DeliveryMaster")
        Dim detail As DataTable = ds.Tables.Add("DeliveryDetail")
        master.Columns.Add("DeliveryID")
        detail.Columns.Add("DeliveryID")
        master.Rows.Add("D1")
        master.Rows.Add("D2")
        detail.Rows.Add("D1")
        detail.Rows.Add("D1")
        detail.Rows.Add("D2")
        ds.Relations.Add(New Product().CreateDataRelation(master, detail, "DeliveryID", "MasterDetail"))

        master.Rows(0).Delete()

        Assert.Equal(1, detail.Select().Length)
        Assert.Equal("D2", CStr(detail.Select()(0)("DeliveryID")))
    End Sub

    <Fact>
    Public Sub ServerNameComesFromTheConnectionString()
        Assert.Equal("127.0.0.1", New DataObject().ServerName())
    End Sub

    <Fact>
    Public Sub SqlServerErrorsAreSaidInChinese()
        Dim oErr As New ErrorCatch
        Assert.Equal("刪除失敗！因為【銷貨單檔】裡有這個品名編號的資料！", oErr(547, "衝突發生於資料表 'DeliveryDetail', column 'ProductID'。"))
        Assert.Equal("存取失敗！因為【客戶名稱】輸入錯誤！", oErr(515, "無法插入 NULL 值到資料行 'CustomerName'；資料行不允許 Null。"))
        Assert.Equal("品名編號重覆！請重新輸入!", oErr(2627, "duplicate"))
        Assert.Equal("some text", oErr(208, "some text"))
        Assert.Equal("業務員編號", oErr.GetCHFieldName("SalesManID"))
        Assert.Equal("salesmanid", oErr.GetCHFieldName("salesmanid"))
    End Sub

End Class
