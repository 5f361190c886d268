''' <summary>
''' The jobs that need no database: dates, relations, the server name, error text, and the order
''' in which UpdateData saves.
''' </summary>
Public Class OfflineTests

    ''' <summary>
    ''' Dates are written in the Republic of China calendar, year minus 1911: 2026 gives 115 and
    ''' 2010 gives 99, with no padding to three digits. Parsing reverses this.
    ''' </summary>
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
        ' The relation links the two tables on DeliveryID. Deleting master D1 must also remove
        ' both D1 detail rows. Select() without arguments skips deleted rows, so only D2 is left.
        ds.Relations.Add(New Product().CreateDataRelation(master, detail, "DeliveryID", "MasterDetail"))

        master.Rows(0).Delete()

        Assert.Equal(1, detail.Select().Length)
        Assert.Equal("D2", CStr(detail.Select()(0)("DeliveryID")))
    End Sub

    ' A DALBase whose phases save nothing and note that they ran; its delete phase may throw.
    Private Class PhaseLog
        Inherits DALBase
        ''' <summary>
        ''' Each phase that runs adds one letter, so two saves in a row show the order of both.
        ''' </summary>
        Public Phases As String = ""
        Public DeleteFails As Boolean
        Public Overrides Function CreateDataSet() As DataSet
            Dim ds As New DataSet
            ds.Tables.Add("T").Columns.Add("K")
            For Each strKey As String In {"1", "2", "3"}
                ds.Tables(0).Rows.Add(strKey)
            Next
            ds.AcceptChanges()
            ' After AcceptChanges the table holds one row in each state: 1 deleted, 2 modified to
            ' 22, 3 unchanged and 4 added.
            ds.Tables(0).Rows(0).Delete()
            ds.Tables(0).Rows(1)("K") = "22"
            ds.Tables(0).Rows.Add("4")
            Return ds
        End Function
        Protected Overrides Function RunDeleteData(ByRef inDS As DataSet) As Boolean
            Phases &= "D"
            If DeleteFails Then Throw New InvalidOperationException("fails")
            Return True
        End Function
        Protected Overrides Function RunAddData(ByRef inDS As DataSet) As Boolean
            Phases &= "A"
            Return True
        End Function
        Protected Overrides Function RunModifyData(ByRef inDS As DataSet) As Boolean
            Phases &= "M"
            Return True
        End Function
        Protected Overrides Function UpdateDataSet(ByRef inDS As DataSet) As Boolean
            Return True
        End Function
    End Class

    <Fact>
    Public Sub EachPhaseSavesItsOwnRows()
        Dim oLog As New PhaseLog
        Assert.True(oLog.UpdateData(oLog.CreateDataSet()))
        ' The second save throws in its delete phase. The test expects UpdateData to return False
        ' and still run the add and modify phases. It also expects row 1 to be back in place while
        ' 22 and 4 stay.
        oLog.DeleteFails = True
        Dim ds As DataSet = oLog.CreateDataSet()
        Assert.False(oLog.UpdateData(ds))
        Assert.Equal("DAMDAM", oLog.Phases)
        Assert.Equal(New Object() {"1", "22", "3", "4"}, ds.Tables(0).Select().Select(Function(row) row("K")))
    End Sub

    <Fact>
    Public Sub ServerNameComesFromTheConnectionString()
        Assert.Equal("127.0.0.1", New DataObject().ServerName())
    End Sub

    <Fact>
    Public Sub SqlServerErrorsAreSaidInChinese()
        Dim oErr As New ErrorCatch
        ' 547, 515 and 2627 are SQL Server's foreign key, NULL and duplicate key errors. The first
        ' two turn table and column names from the text into Chinese, and 2627 gives a fixed text.
        ' Any other number, such as 208, returns the text unchanged.
        Assert.Equal("刪除失敗！因為【銷貨單檔】裡有這個品名編號的資料！", oErr(547, "衝突發生於資料表 'DeliveryDetail', column 'ProductID'。"))
        Assert.Equal("存取失敗！因為【客戶名稱】輸入錯誤！", oErr(515, "無法插入 NULL 值到資料行 'CustomerName'；資料行不允許 Null。"))
        Assert.Equal("品名編號重覆！請重新輸入!", oErr(2627, "duplicate"))
        Assert.Equal("some text", oErr(208, "some text"))
        Assert.Equal("業務員編號", oErr.GetCHFieldName("SalesManID"))
        ' Field names are matched with their case, so a lower-case name comes back as given.
        Assert.Equal("salesmanid", oErr.GetCHFieldName("salesmanid"))
    End Sub

End Class
