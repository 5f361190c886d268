''' <summary>
''' Voucher numbers, lists and accounting vouchers, through AutoVouc and the stand-in, under Taiwan's culture.
''' </summary>
Public Class AutoVoucTests

    Private ReadOnly oVouc As AutoVouc

    ''' <summary>
    ''' xUnit creates a new instance for each test, so the culture and the emptied tables below are
    ''' set up again before every test.
    ''' </summary>
    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("zh-TW")
        oVouc = New AutoVouc
        Query("DELETE FROM AccVoucMaster; DELETE FROM PurchaseMaster; DELETE FROM DeliveryMaster; DELETE FROM AccountPayableMaster")
        ' Insert names no columns, so these values must follow PurchaseMaster's column order; P002
        ' is the only purchase of type 2.
        Insert("PurchaseMaster", "P001", "1", #12/1/2026#, "S001", 100D, 5D, 105D)
        Insert("PurchaseMaster", "P002", "2", #12/16/2026#, "S001", 20D, 1D, 21D)
        Insert("PurchaseMaster", "P003", "1", #12/20/2026#, "S001", 7D, 0D, 7D)
    End Sub

    ' Each voucher as "number date source: account debit/credit; ...", by number, lines by amount.
    Private Function Vouchers() As String
        ' Lines are sorted by debit, then credit, both descending, so the expected strings do not
        ' depend on insertion order.
        Return String.Join(" | ", Query("SELECT CONCAT(m.AccVoucID, ' ', DATE_FORMAT(m.VoucDate, '%Y-%m-%d'), ' ', m.SourceID, ':', " &
            "GROUP_CONCAT(CONCAT(' ', d.AccountName, ' ', d.Debit, '/', d.Credit) ORDER BY d.Debit DESC, d.Credit DESC SEPARATOR ';')) FROM AccVoucMaster m " &
            "JOIN AccVoucDetail d ON d.AccVoucID = m.AccVoucID GROUP BY m.AccVoucID ORDER BY m.AccVoucID").Select().Select(Function(row) CStr(row(0))))
    End Function

    <Fact>
    Public Sub NewVoucherNumberForADate()
        Assert.Equal("1151216001", oVouc.GetVoucID("115-12-16"))
        oVouc.EndID = "P002"
        Assert.True(oVouc.RunStoreProcedure())
        ' The voucher made for P002, dated 2026-12-16, takes 1151216001, so the next number for
        ' that date is expected to end in 002.
        Assert.Equal("1151216002", oVouc.GetVoucID("115-12-16"))
        ' A two-digit year is not padded: 99-12-31 gives a nine-digit number.
        Assert.Equal("991231001", oVouc.GetVoucID("99-12-31"))
    End Sub

    <Fact>
    Public Sub ListsByDateNumberAndType()
        oVouc.BegDate = "2026/12/10"
        oVouc.EndDate = "2026/12/31"
        ' Of the three purchases, only P002 and P003 fall between 12/10 and 12/31.
        Assert.Equal(2, oVouc.CreateDataSet_Purchase().Tables(0).Rows.Count)
        oVouc.PurchaseProperty = "1"
        Assert.Equal("P003", CStr(oVouc.CreateDataSet_Purchase().Tables(0).Rows(0)("PurchaseID")))
        oVouc.BegID = "P001"
        oVouc.EndID = "P002"
        ' With the type still 1 and the dates still from 12/10, P001 drops out by date and P002 by
        ' type, so nothing is left.
        Assert.Equal(0, oVouc.CreateDataSet_Purchase().Tables(0).Rows.Count)

        Insert("DeliveryMaster", "D001", "1", #12/16/2026#, "C001", 0D, 0D, 0D)
        Insert("DeliveryMaster", "D002", "2", #12/16/2026#, "C001", 0D, 0D, 0D)
        oVouc.PurchaseProperty = "2"
        oVouc.BegID = "D001"
        oVouc.EndID = "D009"
        Assert.Equal("D002", CStr(oVouc.CreateDataSet_Delivery().Tables(0).Rows(0)("DeliveryID")))
        ' Y002 is dated 11/16, outside the range, so only Y001 is expected once the number bounds
        ' are cleared.
        Query("INSERT INTO AccountPayableMaster (PaymentID, PayDate) VALUES (@p0, @p1), (@p2, @p3)", "Y001", #12/16/2026#, "Y002", #11/16/2026#)
        oVouc.BegID = ""
        oVouc.EndID = ""
        Assert.Equal("Y001", CStr(oVouc.CreateDataSet_PayablePurchase().Tables(0).Rows(0)("PaymentID")))
    End Sub

    <Fact>
    Public Sub VouchersOfPurchasesAndAReturn()
        Assert.True(oVouc.RunStoreProcedure())
        ' The delivery set loaded last, the purchase set is read again.
        oVouc.CreateDataSet_Purchase()
        oVouc.CreateDataSet_Delivery()
        Assert.True(oVouc.RunStoreProcedure())
        ' Each voucher balances: 100 + 5 = 105 for P001, and for the type 2 purchase P002 the same
        ' accounts are swapped, 21 = 20 + 1.
        Assert.Equal("1151201001 2026-12-01 P001: 進貨 100.00/0.00; 進項稅額 5.00/0.00; 應付帳款 0.00/105.00 | " &
                     "1151216001 2026-12-16 P002: 應付帳款 21.00/0.00; 進貨 0.00/20.00; 進項稅額 0.00/1.00 | " &
                     "1151220001 2026-12-20 P003: 進貨 7.00/0.00; 應付帳款 0.00/7.00", Vouchers())
    End Sub

    <Fact>
    Public Sub VouchersOfSalesAndAReturn()
        ' 2010 gives the year 99 (2010 - 1911), and two deliveries on one date take sequences 001
        ' and 002.
        Insert("DeliveryMaster", "D001", "1", #1/5/2010#, "C001", 200D, 10D, 210D)
        Insert("DeliveryMaster", "D002", "2", #1/5/2010#, "C001", 40D, 2D, 42D)
        Assert.True(oVouc.RunStoreProcedure2())
        Assert.Equal("990105001 2010-01-05 D001: 應收帳款 210.00/0.00; 銷貨收入 0.00/200.00; 銷項稅額 0.00/10.00 | " &
                     "990105002 2010-01-05 D002: 銷貨收入 40.00/0.00; 銷項稅額 2.00/0.00; 應收帳款 0.00/42.00", Vouchers())
    End Sub

    <Fact>
    Public Sub VouchersOfPayments()
        ' The single debit of 63 is the sum of the credits 10, 20, 1, 30 and 2; the 0 is expected
        ' to give no line.
        Insert("AccountPayableMaster", "Y001", #12/16/2026#, "S001", 10D, 20D, 1D, 30D, 0D, 2D)
        Assert.True(oVouc.RunStoreProcedure3())
        Assert.Equal("1151216001 2026-12-16 Y001: 應付帳款 63.00/0.00; 銀行存款 0.00/30.00; 應付票據 0.00/20.00; 現金 0.00/10.00; 其他 0.00/2.00; 進貨折讓 0.00/1.00", Vouchers())
    End Sub

End Class
