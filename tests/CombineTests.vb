Imports System.Text.RegularExpressions

''' <summary>FrmCombine / FrmMediaFile (合併轉帳): batches of ROC year 121, menu 51 (csmKind=3).</summary>
Public Class CombineTests
    Private Const Page As String = "FrmCombine.aspx?MenuID=51"

    ''' <summary>Batch 1 (approved, two payees), 2 (not approved, one payee), 3 (approved, no payees).</summary>
    Private Shared Sub PutBatches()
        ' Payee lists, payee headers and batch headers are removed in that order, list rows first.
        For Each t In {"cashPayNameList1", "cashPayName1", "cashMain1"}
            Db.Exec("DELETE FROM " & t & " WHERE csmYear=121")
        Next
        ' Each entry holds csmNo, apply date, batch number and pass flag. Batches 1 and 3 are
        ' approved and batch 2 is not.
        Dim main = {New Object() {9001, "2032/01/10", "B121A", "1"}, New Object() {9002, "2032/02/10", "B121B", "0"}, New Object() {9003, "2032/03/01", "B121C", "1"}}
        For i = 0 To 2
            Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmSDate, csmBatchNo, csmPassFlag) VALUES (121, @p0, '3', @p1, @p2, @p3)",
                    main(i)(0), CDate(main(i)(1)), main(i)(2), main(i)(3))
            ' csmMainNo runs 1 to 3 while csmNo runs 9001 to 9003. Grid row i therefore shows
            ' csmMainNo i + 1.
            Db.Exec("INSERT INTO cashPayName1 (csmYear, csmMainNo, csmNo) VALUES (121, @p0, @p1)", i + 1, main(i)(0))
        Next
        Dim sql = "INSERT INTO cashPayNameList1 (csmYear, csmMainNo, cplSeq, csmNo, payCode, payName, payIdNo, payBankNo, payAccount, payEmail, payMoney)" &
                  " VALUES (121, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)"
        ' Parameters follow the column list: main number, sequence, csmNo, pay code, name, ID,
        ' bank, account, e-mail, money.
        Db.Exec(sql, 1, 1, 9001, "2", "王測試", "A123456789", "0040012", "12345", "wang@c121.test", 1234.5D)
        ' 陳測試's account and e-mail come from the payee table, as for lists the repayment page writes
        Db.Exec(sql, 1, 2, 9001, "2", "陳測試", Nothing, Nothing, Nothing, Nothing, 100D)
        ' Delete then insert keeps exactly one payee-table row for the second payee, which
        ' supplies its bank, account and e-mail.
        Db.Exec("DELETE FROM cashPayeeBank WHERE payName=@p0", "陳測試")
        Db.Exec("INSERT INTO cashPayeeBank (payName, payIdNo, payBankNo, payAccount, payEmail) VALUES (@p0, 'B223456789', '0080034', '67890', 'chen@c121.test')", "陳測試")
        ' Batch 2 gets one payee and batch 3 gets none, which the print test relies on.
        Db.Exec(sql, 2, 1, 9002, "0", "林測試", "C123456789", "0040012", "55555", "lin@c121.test", 50D)
    End Sub

    Private Shared Function Open() As Browser
        PutBatches()
        Dim b As New Browser()
        ' Year 121, month 1, unit U01.
        b.SignIn("tester", "U01", 121, 1)
        b.Get(Page)
        Return b
    End Function

    Private Shared Sub SelectRow(b As Browser, i As Integer)
        ' Posts the grid's Select command for zero-based row i.
        b.PostBack("GVList", New Dictionary(Of String, String) From {{"__EVENTARGUMENT", "Select$" & i}})
    End Sub

    ''' <summary>
    ''' The bill date is fixed. billFlag sends "on" for the bill check box, and otherwise Nothing.
    ''' </summary>
    Private Shared Function Fields(acc As String, dte As String, user As String, Optional billFlag As Boolean = False) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String) From {{"ddlcsmAccNo", acc}, {"txtcsmDate", dte}, {"txtcsmUser", user}, {"txtcsmBillDate", "2032/01/25"}}
        If billFlag Then f("cbcsmBillFlag") = "on" Else f("cbcsmBillFlag") = Nothing
        Return f
    End Function

    <Fact>
    Public Sub ListShowsTheYearsBatchesAndFilters()
        Dim b = Open()
        ' All three of the year's batches are listed before any filter.
        Assert.Contains("共 3 筆資料", b.Html)
        ' An end date within January leaves only batch 1.
        b.Click("txtSearch", New Dictionary(Of String, String) From {{"txtEDate", "2032/01/31"}})
        Assert.Contains("共 1 筆資料", b.Html)
        Assert.Contains("B121A", b.Html)
        b.Click("txtSearch", New Dictionary(Of String, String) From {{"txtEDate", ""}, {"txtcsmBatchNo", "B121B"}})
        Assert.Contains("共 1 筆資料", b.Html)
        Assert.Contains("B121B", b.Html)
        ' The pay code is posted with spaces around it and still matches, and only batch 1 has a
        ' payee with code "2".
        b.Click("txtSearch", New Dictionary(Of String, String) From {{"txtcsmBatchNo", ""}, {"txtpayCode", " 2 "}})
        Assert.Contains("共 1 筆資料", b.Html)
        Assert.Contains("B121A", b.Html)
        ' This end date lies before the start the page uses, so the order message appears instead
        ' of a list.
        b.Click("txtSearch", New Dictionary(Of String, String) From {{"txtpayCode", ""}, {"txtEDate", "2031/12/31"}})
        Assert.Contains("申請日期(迄)不得小於申請日期(起)。", b.Html)
    End Sub

    <Fact>
    Public Sub SaveStoresTheSettingsAndSelectLoadsThem()
        Dim b = Open()
        SelectRow(b, 0)
        ' Saves an account, a date, a user and the bill flag for batch 1, which is approved.
        b.Click("btnSave", Fields("0040025", "2032/01/20", "出納甲", True))
        Assert.Contains("已儲存入帳資料設定", b.Html)
        Dim row = Db.Table("SELECT csmAccNo, csmUser, csmBillFlag FROM cashPayName1 WHERE csmYear=121 AND csmMainNo=1").Rows(0)
        Assert.Equal("0040025|出納甲|1", row(0) & "|" & row(1) & "|" & row(2))
        ' The chosen account's UseFlag becomes "1" while the other account reads "0".
        Assert.Equal("1", Db.Scalar("SELECT UseFlag FROM basBankDFTop WHERE BankNo='0040025'"))
        Assert.Equal("0", Db.Scalar("SELECT UseFlag FROM basBankDFTop WHERE BankNo='0040012'"))

        ' A second user in a fresh browser must see the same values, so they are read back from
        ' the database.
        Dim c As New Browser()
        c.SignIn("other", "U01", 121, 1)
        c.Get(Page)
        SelectRow(c, 0)
        Assert.Matches("<option selected=""selected"" value=""0040025"">", c.Html)
        Assert.Contains("value=""2032/01/20""", c.Html)
        Assert.Contains("value=""出納甲""", c.Html)
        Assert.Matches("id=""cbcsmBillFlag""[^>]*checked", c.Html)
    End Sub

    <Fact>
    Public Sub SaveRefusesMissingFieldsAndBillingAnUnapprovedBatch()
        Dim b = Open()
        b.Click("btnSave")
        Assert.Contains("請先選取一筆資料。", b.Html)
        SelectRow(b, 0)
        ' Each case leaves one of account, date and user empty, expects that field's message and
        ' expects no save.
        For Each c In {New String() {"", "2032/01/20", "甲", "請先指定匯出專戶編號。"}, New String() {"0040012", "", "甲", "請先指定匯款日期。"},
                       New String() {"0040012", "2032/01/20", "", "請輸入匯款人員。"}}
            b.Click("btnSave", Fields(c(0), c(1), c(2)))
            Assert.Contains(c(3), b.Html)
            Assert.DoesNotContain("已儲存入帳資料設定", b.Html)
        Next
        ' Batch 2 is not approved, so asking to mark it billed is refused and its flag stays '0'
        ' (NULL read as '0').
        SelectRow(b, 1)
        b.Click("btnSave", Fields("0040012", "2032/01/20", "甲", True))
        Assert.Contains("尚未審核無法標記為「完成入帳」。", b.Html)
        Assert.Equal("0", Db.Scalar("SELECT ISNULL(csmBillFlag,'0') FROM cashPayName1 WHERE csmYear=121 AND csmMainNo=2"))
    End Sub

    <Fact>
    Public Sub ExcelListsDownloadWithTheBatchRows()
        Dim b = Open()
        SelectRow(b, 0)
        ' The download replaces b.Html, so the form is kept and restored before each further
        ' postback.
        Dim form = b.Html
        b.Click("btnPrtList")
        Assert.Contains("Combine01.xls", b.LastHeaders("Content-Disposition"))
        Assert.Contains("王測試", b.Html)
        Assert.Contains("陳測試", b.Html)
        b.Html = form
        b.Click("btnPrtBillList")
        Assert.Contains("Combine02.xls", b.LastHeaders("Content-Disposition"))
        ' The bill list shows the first payee's own account, and for the second payee the bank
        ' number comes from the payee table.
        Assert.Contains("12345", b.Html)
        Assert.Contains("0080034", b.Html)
        b.Html = form
        ' Batch 3 has no payees, so its list prints nothing; batch 2 is not approved, so its bank
        ' list is refused.
        SelectRow(b, 2)
        b.Click("btnPrtList")
        Assert.Contains("無資料可列印。", b.Html)
        SelectRow(b, 1)
        b.Click("btnPrtBillList")
        Assert.Contains("尚未審核，無法產生銀行入帳清冊。", b.Html)
    End Sub

    <Fact>
    Public Sub NoticesLandInThePickupDirectoryOnePerRecipient()
        Dim b = Open()
        Dim dir = "/tmp/uicashweb-mail"
        ' Deletes earlier pickup files that mention the test mail domain, so the count below sees
        ' only this run's notices.
        For Each f In IO.Directory.GetFiles(dir).Where(Function(x) IO.File.ReadAllText(x).Contains("c121.test"))
            IO.File.Delete(f)
        Next
        SelectRow(b, 1)
        b.Click("btnSendMail")
        Assert.Contains("尚未審核，無法發送入帳通知單。", b.Html)
        SelectRow(b, 0)
        b.Click("btnSendMail")
        Assert.Contains("已完成通知。", b.Html)
        Dim mails = IO.Directory.GetFiles(dir).Select(Function(x) IO.File.ReadAllText(x)).Where(Function(x) x.Contains("c121.test")).ToList()
        ' Batch 1 has two payees, so exactly one notice each.
        Assert.Equal(2, mails.Count)
        Assert.Single(mails.Where(Function(x) x.Contains("wang@c121.test")))
        Assert.Single(mails.Where(Function(x) x.Contains("chen@c121.test")))
    End Sub

    <Fact>
    Public Sub MediaFileIsBig5FixedWidthAsTheLayoutSays()
        Dim b = Open()
        SelectRow(b, 1)
        b.Click("btnMedia", Fields("0040012", "2032/01/20", "甲"))
        Assert.Contains("尚未審核，無法產生入帳磁片。", b.Html)
        SelectRow(b, 0)
        b.Click("btnMedia", Fields("0040012", "", "甲"))
        Assert.Contains("請先指定匯款日期。", b.Html)
        b.Click("btnMedia", Fields("0040012", "2032/01/20", "甲"))
        Assert.Contains("NHI.txt", b.LastHeaders("Content-Disposition"))
        Dim big5 = Text.Encoding.GetEncoding(950)
        ' Splits on CRLF or LF and drops empty entries, so a trailing line break adds no record.
        Dim lines = big5.GetString(b.LastBytes).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' One header record, one detail record per payee, and one trailer record.
        Assert.Equal(4, lines.Length)
        ' Every record must be 80 bytes in code page 950, where each Chinese character takes two
        ' bytes.
        Assert.All(lines, Sub(l) Assert.Equal(80, big5.GetByteCount(l)))
        ' The header carries the remittance date in ROC form (0121, 0120), count 000002, and the
        ' total in cents: 1234.50 + 100 = 1334.50, written 133450.
        Assert.Equal("1" & "01210120" & "12345678  " & "00001001234567" & "000002" & "00000000133450", lines(0).Substring(0, 53))
        ' Detail fields are type, bank, a 14-digit account, ID, the amount in cents and the name.
        ' That is 1 + 7 + 14 + 10 + 14 + 6 = 52 bytes, padded with 28 spaces to reach 80.
        Assert.Equal("2" & "0040012" & "00000000012345" & "A123456789" & "00000000123450" & "王測試" & New String(" "c, 14 + 14), lines(1))
        ' The second payee's bank, account and ID come from the payee table; 100 becomes 10000 in
        ' cents.
        Assert.StartsWith("2" & "0080034" & "00000000067890" & "B223456789" & "00000000010000" & "陳測試", lines(2))
        ' The trailer splits the sender's bank code 3 + 4 and repeats the header's count and
        ' total.
        Assert.Equal("3" & "004" & "0012" & "臺灣銀行營業部專戶  " & "000002" & "00000000133450", lines(3).TrimEnd())
    End Sub
End Class
