Imports System.Text.RegularExpressions

''' <summary>FrmCashReturn under the mod=4 menus 40 (kind 0) and 41 (kind 3), user ret, years 111–114.</summary>
Public Class ReturnTests
    ''' <summary>
    ''' Deletes every row of year y from the cash tables (keyed by csmYear), the order-number table
    ''' (keyed by cnYear) and the payable tables (keyed by acmYear), so each test starts from an
    ''' empty year. Within each list, detail tables are emptied before the tables they belong to.
    ''' </summary>
    Private Shared Sub Clean(y As Integer)
        For Each t In {"cashDtl1", "cashMain1", "cashPayNameList1", "cashPayName1"}
            Db.Exec("DELETE FROM " & t & " WHERE csmYear=@p0", y)
        Next
        Db.Exec("DELETE FROM cashOrderNo WHERE cnYear=@p0", y)
        For Each t In {"actPayVisa", "actPay", "actMain"}
            Db.Exec("DELETE FROM " & t & " WHERE acmYear=@p0", y)
        Next
    End Sub

    ''' <summary>A payable line: voucher W{y}-{no}, money, payee (roster R01 王小明 of kind 0 unless given).</summary>
    Private Shared Sub Line(y As Integer, no As Integer, money As Integer, Optional payee As String = "王小明")
        ' Inserts one voucher as three rows: actMain, actPay with pass flag '1' and pay number 1,
        ' and actPayVisa with sub number 1. The voucher word is "W" & y & "-" & no, so y=111, no=2
        ' gives "W111-2". Tests look for that text in the page and pass it to Row.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmPayName) VALUES (@p0, @p1, @p2, 'Fee1', @p3)", y, no, "W" & y & "-" & no, payee)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpMoney, acpPassFlag) VALUES (@p0, @p1, @p0, 1, @p3, @p2, '1')", y, no, money, payee)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvPlanCode, acvOutlayCode)" &
                " VALUES (@p0, @p1, 1, 0, 0, 0, 0, @p0, 1, 1, @p2, 'P-01AA', 'O1')", y, no, money)
    End Sub

    ''' <summary>A stored kind-0 batch csmNo with order batch number, date, pass flag, category and lines (their group number set).</summary>
    Private Shared Sub Batch(y As Integer, csmNo As Integer, batchNo As String, sDate As String, pass As String, csCode As String, ParamArray lines As Integer())
        ' The header stores "9" & batchNo in csmBatchNo, so "111001" is stored as "9111001". The
        ' order-number row keeps batchNo itself. csmCnt is the number of lines, csmMoney is always
        ' 0, both dates are sDate, and the creator is ret, the user Open signs in as.
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmSDate, csmEDate, csmBatchNo, csmMemo, csmCnt, csmMoney, csmPassFlag, csmCreateUser)" &
                " VALUES (@p0, @p1, '0', @p2, @p2, @p3, N'備註', @p4, 0, @p5, N'ret')", y, csmNo, CDate(sDate), "9" & batchNo, lines.Length, pass)
        ' One order row in phase '1' whose order number equals csmNo.
        Db.Exec("INSERT INTO cashOrderNo (cnYear, cnPhase, csmNo, cskKind, csCode, cnOrderNo, cnOrderBatchNo) VALUES (@p0, '1', @p1, '0', @p2, @p1, @p3)", y, csmNo, csCode, batchNo)
        For i = 0 To lines.Length - 1
            Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, csmOrderFlag)" &
                    " VALUES (@p0, @p1, @p0, @p2, 1, 0, 0, 0, 0, @p0, 1, 1, 0, 0, 0, @p3)", y, csmNo, lines(i), i + 1)
            Db.Exec("UPDATE actPay SET acpGroupNo=@p2 WHERE acmYear=@p0 AND acmNo=@p1", y, lines(i), batchNo & "_0")
            Db.Exec("UPDATE actPayVisa SET FK_DetailNo=@p2 WHERE acmYear=@p0 AND acmNo=@p1", y, lines(i), i + 1)
        Next
    End Sub

    ''' <summary>
    ''' Signs in as user ret of unit U01 for the given year and month, then loads the return page.
    ''' Menu 40 serves kind 0 and menu 41 serves kind 3.
    ''' </summary>
    Private Shared Function Open(y As Integer, month As Integer, Optional menu As Integer = 40) As Browser
        Dim b As New Browser()
        b.SignIn("ret", "U01", y, month)
        b.Get("FrmCashReturn.aspx?MenuID=" & menu)
        Return b
    End Function

    ''' <summary>
    ''' Finds the list row whose LBSort text equals batchNo, takes its row id (ctlNN) and posts back
    ''' that row's ctl00 control. batchNo goes into the pattern unescaped; the batch numbers used
    ''' are digits only.
    ''' </summary>
    Private Shared Sub SelectBatch(b As Browser, batchNo As String)
        Dim m = Regex.Match(b.Html, "id=""DataGrid1_(ctl\d+)_LBSort[^>]*>" & batchNo & "<")
        Assert.True(m.Success, "no batch " & batchNo)
        b.PostBack("DataGrid1$" & m.Groups(1).Value & "$ctl00")
    End Sub

    <Fact>
    Public Sub ListFiltersByMonthCategoryAndPassState()
        ' Two March batches (passed and not passed) and one May batch. Opening in month 3 lists
        ' only the March ones.
        Clean(111)
        Batch(111, 1, "111001", "2022/03/05", "1", "A01")
        Batch(111, 2, "111002", "2022/03/20", "0", "A02")
        Batch(111, 3, "111003", "2022/05/02", "0", "A01")
        Dim b = Open(111, 3)
        Assert.Contains(">111001<", b.Html) : Assert.Contains(">111002<", b.Html) : Assert.DoesNotContain(">111003<", b.Html)
        b.PostBack("ddl_PassFlag", New Dictionary(Of String, String) From {{"ddl_PassFlag", "1"}})
        Assert.Contains(">111001<", b.Html) : Assert.DoesNotContain(">111002<", b.Html)
        ' Each postback starts from the current form values, so the pass filter is reset to all
        ' before the category filter is tried.
        b.PostBack("ddl_PassFlag", New Dictionary(Of String, String) From {{"ddl_PassFlag", ""}})
        b.PostBack("ddl_Sort", New Dictionary(Of String, String) From {{"ddl_Sort", "A02"}})
        Assert.Contains(">111002<", b.Html) : Assert.DoesNotContain(">111001<", b.Html)
        ' The category is cleared in the same postback; otherwise the earlier A02 choice would
        ' still hide the A01 batch in May.
        b.PostBack("DDLSortMonth", New Dictionary(Of String, String) From {{"DDLSortMonth", "5"}, {"ddl_Sort", ""}})
        Assert.Contains(">111003<", b.Html) : Assert.DoesNotContain(">111002<", b.Html)
    End Sub

    <Fact>
    Public Sub SelectingABatchShowsItsHeaderPassStateAndLines()
        Clean(111)
        Line(111, 1, 1200) : Line(111, 2, 800) : Line(111, 3, 500)
        Batch(111, 1, "111001", "2022/03/05", "0", "A01", 1)
        Batch(111, 2, "111002", "2022/03/20", "1", "A01", 2, 3)
        Dim b = Open(111, 3)
        SelectBatch(b, "111002")
        Assert.Equal("111002", b.FormFields()("TBBatchNo"))
        ' The stored 2022/03/20 is expected back as 111/03/20, which is the year less 1911.
        Assert.Equal("111/03/20", b.FormFields()("TBCsmSDate"))
        ' FormFields lists a checkbox only when it is checked, so this shows the passed state.
        Assert.True(b.FormFields().ContainsKey("CBAccPassFlag"))
        Assert.Contains("W111-2", b.Html) : Assert.Contains("W111-3", b.Html) : Assert.DoesNotContain("W111-1", b.Html)
    End Sub

    <Fact>
    Public Sub SearchFindsABatchInAnotherMonth()
        ' The July batch is outside the opened month 3. Searching by its number should switch the
        ' month list to 7 and select the batch.
        Clean(111)
        Batch(111, 1, "111001", "2022/03/05", "0", "A01")
        Batch(111, 2, "111002", "2022/07/09", "0", "A01")
        Dim b = Open(111, 3)
        Assert.DoesNotContain(">111002<", b.Html)
        b.PostBack("TBSearchSql", New Dictionary(Of String, String) From {{"TBSearchSql", "111002"}})
        Assert.Equal("7", b.FormFields()("DDLSortMonth"))
        Assert.Equal("111002", b.FormFields()("TBBatchNo"))
    End Sub

    <Fact>
    Public Sub AddingAKind0BatchStoresItWithOrderGroupAndDetailNumbers()
        Clean(112)
        Line(112, 1, 1200) : Line(112, 2, 800) : Line(112, 3, 500)
        Dim b = Open(112, 3)
        b.Click("BtnAdd")
        ' The dictionary is built before Click runs, so Row reads the page returned by BtnAdd.
        b.Click("BtnSave", New Dictionary(Of String, String) From {
                {Row(b, "W112-1") & "$CBdgSelect", "1200"}, {Row(b, "W112-3") & "$CBdgSelect", "500"}, {"TBCsmCnt", "2"}, {"TBMemo", "三月撥還"}, {"TBCsmSDate", "112/03/15"}, {"TBCsmEDate", "112/03/15"}})
        ' Expected totals: 2 lines and 1200+500=1700. The first batch of year 112 should get order
        ' batch number 112001.
        Assert.Equal("2", Db.Scalar("SELECT csmCnt FROM cashMain1 WHERE csmYear=112"))
        Assert.Equal(1700D, CDec(Db.Scalar("SELECT csmMoney FROM cashMain1 WHERE csmYear=112")))
        Assert.Equal("2", Db.Scalar("SELECT COUNT(*) FROM cashDtl1 WHERE csmYear=112"))
        Assert.Equal("112001", Db.Scalar("SELECT cnOrderBatchNo FROM cashOrderNo WHERE cnYear=112 AND cnPhase='1'"))
        Assert.Equal("112001_0", Db.Scalar("SELECT acpGroupNo FROM actPay WHERE acmYear=112 AND acmNo=3"))
        Assert.Equal("", Db.Scalar("SELECT ISNULL(acpGroupNo,'') FROM actPay WHERE acmYear=112 AND acmNo=2"))
        ' The two ticked lines get detail numbers 1 and 2.
        Assert.Equal("1,2", String.Join(",", Db.Table("SELECT FK_DetailNo FROM actPayVisa WHERE acmYear=112 AND FK_DetailNo IS NOT NULL ORDER BY FK_DetailNo").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)))
        Assert.Equal("112001", b.FormFields()("TBBatchNo"))
    End Sub

    <Fact>
    Public Sub TheSearchDialogsConditionFiltersTheList()
        ' Only batch 2 gets a memo that matches the first search text; the second search text
        ' matches neither batch.
        Clean(111)
        Batch(111, 1, "111001", "2022/03/05", "0", "A01")
        Batch(111, 2, "111002", "2022/03/20", "0", "A01")
        Db.Exec("UPDATE cashMain1 SET csmMemo=N'三月撥還' WHERE csmYear=111 AND csmNo=2")
        Dim b = Open(111, 3)
        ' The pass filter is cleared so that it does not narrow the search.
        b.Click("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", "三月"}, {"ddl_PassFlag", ""}})
        Assert.Contains(">111002<", b.Html) : Assert.DoesNotContain(">111001<", b.Html)
        Assert.Equal("111002", b.FormFields()("TBBatchNo"))
        b.Click("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", "四月"}})
        Assert.DoesNotContain(">111002<", b.Html) : Assert.DoesNotContain(">111001<", b.Html)
    End Sub

    <Fact>
    Public Sub FindingABatchOfAPayeeOffTheUsersRosterShowsItWithNoPayee()
        ' Removes R09 before inserting it, so repeated runs do not add a duplicate roster row. The
        ' roster entry is kind 0, category A01, and carries the payee name the line uses.
        Clean(111)
        Db.Exec("DELETE FROM cashRoster WHERE crCode='R09'")
        Db.Exec("INSERT INTO cashRoster (crCode, crName, cskKind, csCode) VALUES ('R09', N'張同事', '0', 'A01')")
        Line(111, 1, 100, "張同事")
        Batch(111, 1, "111001", "2022/03/05", "0", "A01", 1)
        ' Opens in month 1, so the March batch is reached only through the search box.
        Dim b = Open(111, 1)
        b.PostBack("TBSearchSql", New Dictionary(Of String, String) From {{"TBSearchSql", "111001"}})
        Assert.Equal("111001", b.FormFields()("TBBatchNo")) : Assert.Contains("W111-1", b.Html)
    End Sub

    <Fact>
    Public Sub ANewBatchIsShownWhateverTheSelectedRowsCategoryAndOnlyMineListsMyLines()
        Clean(112)
        Line(112, 1, 1200) : Line(112, 2, 800)
        Db.Exec("UPDATE actMain SET acmWorkUserNo=CASE acmNo WHEN 1 THEN 'ret' ELSE 'other' END WHERE acmYear=112")
        Batch(112, 1, "112009", "2023/03/01", "0", "A02")
        Dim b = Open(112, 3)
        ' With cbCskUser on, only ret's line is offered. Passing Nothing removes the field, the
        ' same as an unticked box, and then both lines are offered.
        b.Click("BtnAdd", New Dictionary(Of String, String) From {{"cbCskUser", "on"}})
        Assert.Contains("W112-1", b.Html) : Assert.DoesNotContain("W112-2", b.Html)
        b.Click("BtnAdd", New Dictionary(Of String, String) From {{"cbCskUser", Nothing}})
        Assert.Contains("W112-2", b.Html)
        b.Click("BtnSave", New Dictionary(Of String, String) From {
                {Row(b, "W112-1") & "$CBdgSelect", "1200"}, {"TBCsmCnt", "1"}, {"TBCsmSDate", "112/03/15"}, {"TBCsmEDate", "112/03/15"}})
        Assert.Equal("112001", b.FormFields()("TBBatchNo"))
        ' Matches a "V" cell followed by 112001 within one table row, so the new batch's list row
        ' must carry the mark.
        Assert.Matches("<td>V</td>(?:(?!</tr>).)*>112001<", b.Html)
    End Sub

    <Fact>
    Public Sub EditingAKind3BatchOfAnotherPayNameKindKeepsItsLines()
        ' The batch is built as kind 0 and then switched to kind 3 (and pay name kind 3) in the
        ' header, the order row and the payable rows.
        Clean(114)
        Line(114, 1, 300, "陳零用") : Line(114, 2, 200, "陳零用")
        Batch(114, 1, "114001", "2025/03/05", "0", "B01", 1, 2)
        Db.Exec("UPDATE cashMain1 SET csmKind='3', csmPayNameKind='3' WHERE csmYear=114")
        Db.Exec("UPDATE cashOrderNo SET cskKind='3' WHERE cnYear=114")
        Db.Exec("UPDATE actPay SET acpProdVisaKind='3' WHERE acmYear=114")
        Dim b = Open(114, 3, 41)
        ' Row asserts that both lines are shown in edit mode. Save then posts their ticks as
        ' rendered and changes only the memo.
        b.Click("BtnEdit")
        Row(b, "W114-1") : Row(b, "W114-2")
        b.Click("BtnSave", New Dictionary(Of String, String) From {{"TBMemo", "新摘要"}})
        Assert.Equal("2", Db.Scalar("SELECT COUNT(*) FROM cashDtl1 WHERE csmYear=114"))
        ' The helper stored csmMoney as 0, so 500 (300+200) shows that saving recomputes it.
        Assert.Equal(500D, CDec(Db.Scalar("SELECT csmMoney FROM cashMain1 WHERE csmYear=114")))
    End Sub

    <Fact>
    Public Sub AddingAKind3BatchWritesItsPayNameList()
        ' Both lines share one payee. The saved kind 3 batch should yield a single pay name list
        ' row.
        Clean(114)
        Line(114, 1, 300, "陳零用") : Line(114, 2, 200, "陳零用")
        Dim b = Open(114, 3, 41)
        b.Click("BtnAdd")
        b.Click("BtnSave", New Dictionary(Of String, String) From {
                {Row(b, "W114-1") & "$CBdgSelect", "300"}, {Row(b, "W114-2") & "$CBdgSelect", "200"}, {"TBCsmCnt", "2"}, {"ddlcsmPayNameKind", "3"}})
        ' Joins the list row to its header through cashPayName1 on year and main number.
        Dim dt = Db.Table("SELECT L.payName, L.payMoney, L.payCode FROM cashPayNameList1 L JOIN cashPayName1 P ON P.csmYear=L.csmYear AND P.csmMainNo=L.csmMainNo" &
                          " JOIN cashMain1 M ON M.csmYear=P.csmYear AND M.csmNo=P.csmNo WHERE L.csmYear=114")
        Assert.Equal(1, dt.Rows.Count)
        ' The single row holds the payee, the total 500 and code "3".
        Assert.Equal("陳零用", dt.Rows(0)(0).ToString) : Assert.Equal(500D, CDec(dt.Rows(0)(1))) : Assert.Equal("3", dt.Rows(0)(2).ToString)
        ' The stored csmBatchNo must appear as a cell on the combine page opened with menu 51.
        Assert.Contains("<td>" & Db.Scalar("SELECT csmBatchNo FROM cashMain1 WHERE csmYear=114") & "</td>", b.Get("FrmCombine.aspx?MenuID=51"))
    End Sub

    <Fact>
    Public Sub TheScanWindowTicksTheScannedLines()
        Clean(114)
        Line(114, 1, 300) : Line(114, 2, 200)
        ' Remembers the add page, loads the scan page for W114-2, then restores the remembered
        ' Html and Url. The next postback therefore posts the add page's form.
        Dim b = Open(114, 3)
        b.Click("BtnAdd")
        Dim html = b.Html, url = b.Url
        b.Get("stubs/Scan.aspx?acmWordNum=W114-2")
        b.Html = html : b.Url = url
        b.PostBack("txt_acmWordNum", New Dictionary(Of String, String) From {{"txt_acmWordNum", "W114-2"}})
        ' Only the scanned line is ticked, and the money box shows its 200.
        Assert.True(b.FormFields().ContainsKey(Row(b, "W114-2") & "$CBdgSelect"))
        Assert.False(b.FormFields().ContainsKey(Row(b, "W114-1") & "$CBdgSelect"))
        Assert.Equal("200", b.FormFields()("TBCsmMoney"))
        ' Scanning an unknown word keeps the existing tick.
        b.PostBack("txt_acmWordNum", New Dictionary(Of String, String) From {{"txt_acmWordNum", "W199-9"}})
        Assert.True(b.FormFields().ContainsKey(Row(b, "W114-2") & "$CBdgSelect"))
    End Sub

    <Fact>
    Public Sub EditingReplacesTheLinesAndMovesTheGroupNumbers()
        Clean(113)
        Line(113, 1, 100) : Line(113, 2, 200) : Line(113, 3, 300)
        Batch(113, 1, "113001", "2024/03/05", "0", "A01", 1, 2)
        Dim b = Open(113, 3)
        b.Click("BtnEdit")
        ' Edit mode must disable the month and category lists.
        For Each id In {"DDLSortMonth", "ddl_Sort"}
            Assert.Matches("<select name=""" & id & """[^>]*disabled=""disabled""", b.Html)
        Next
        b.Click("BtnSave", New Dictionary(Of String, String) From {
                {Row(b, "W113-1") & "$CBdgSelect", Nothing}, {Row(b, "W113-3") & "$CBdgSelect", "300"}})
        Assert.Equal("2,3", String.Join(",", Db.Table("SELECT acmNo FROM cashDtl1 WHERE csmYear=113 ORDER BY acmNo").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)))
        Assert.Equal("", Db.Scalar("SELECT ISNULL(acpGroupNo,'') FROM actPay WHERE acmYear=113 AND acmNo=1"))
        Assert.Equal("113001_0", Db.Scalar("SELECT acpGroupNo FROM actPay WHERE acmYear=113 AND acmNo=3"))
        Assert.Equal(500D, CDec(Db.Scalar("SELECT csmMoney FROM cashMain1 WHERE csmYear=113")))
    End Sub

    <Fact>
    Public Sub DeletingRemovesTheBatchAndFreesItsLines()
        ' Both visa rows point at voucher 5, and accVisa113 holds two rows for detail numbers 1
        ' and 2.
        Clean(113)
        Line(113, 1, 100) : Line(113, 2, 200)
        Batch(113, 1, "113001", "2024/03/05", "0", "A01", 1, 2)
        Db.Exec("UPDATE actPayVisa SET FK_VisaNo=5 WHERE acmYear=113")
        Db.Exec("DELETE FROM accVisa113") : Db.Exec("INSERT INTO accVisa113 (FK_VisaNo, FK_DetailNo) VALUES (5, 1), (5, 2)")
        Dim b = Open(113, 3)
        ' Deleting must clear the visa rows, header, details and order row. It must also clear the
        ' group numbers and FK_DetailNo.
        b.Click("BtnDelete")
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM accVisa113"))
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM cashMain1 WHERE csmYear=113"))
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM cashDtl1 WHERE csmYear=113"))
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM cashOrderNo WHERE cnYear=113"))
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM actPay WHERE acmYear=113 AND ISNULL(acpGroupNo,'')<>''"))
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM actPayVisa WHERE acmYear=113 AND FK_DetailNo IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub TheLineLinkOpensThePurchasePaymentPage()
        ' Posting back the line's word link should end on the purchase payment page, with the word
        ' in the query. Url is the final response address after redirects.
        Clean(111)
        Line(111, 1, 100)
        Batch(111, 1, "111001", "2022/03/05", "0", "A01", 1)
        Dim b = Open(111, 3)
        b.PostBack(Row(b, "W111-1") & "$LBdgAcmWordNum")
        Assert.EndsWith("/UI.Prod.Web/FrmProdPay.aspx", b.Url.AbsolutePath)
        Assert.Contains("acmWordNum=W111-1", b.Url.Query)
    End Sub

    <Fact>
    Public Sub SaveRefusesNothingTickedAndBlankOrBadDates()
        ' The first Save has nothing ticked. The second posts a blank start date and an end date
        ' with month 13; both date messages must appear and no header may be stored.
        Clean(114)
        Line(114, 1, 300)
        Dim b = Open(114, 3)
        b.Click("BtnAdd")
        b.Click("BtnSave")
        Assert.Contains("您尚未選取任何欲撥還的資料!", b.Html)
        b.Click("BtnSave", New Dictionary(Of String, String) From {
                {Row(b, "W114-1") & "$CBdgSelect", "300"}, {"TBCsmCnt", "1"}, {"TBCsmSDate", ""}, {"TBCsmEDate", "114/13/45"}})
        Assert.Contains("撥還開始日期不得為空白。", b.Html)
        Assert.Contains("撥還結束日期格式錯誤。", b.Html)
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM cashMain1 WHERE csmYear=114"))
    End Sub

    <Fact>
    Public Sub ABilledBatchRefusesEditAndDelete()
        ' A cashPayName1 row with bill flag '1' for batch 1 marks the batch as billed. Edit and
        ' Delete both give the refusal and the line stays.
        Clean(113)
        Line(113, 1, 100)
        Batch(113, 1, "113001", "2024/03/05", "0", "A01", 1)
        Db.Exec("INSERT INTO cashPayName1 (csmYear, csmMainNo, csmNo, csmBillFlag) VALUES (113, 1, 1, '1')")
        Dim b = Open(113, 3)
        b.Click("BtnEdit")
        Assert.Contains("此批次已完成入帳，不可修改或刪除。", b.Html)
        b.Click("BtnDelete")
        Assert.Contains("此批次已完成入帳，不可修改或刪除。", b.Html)
        Assert.Equal("1", Db.Scalar("SELECT COUNT(*) FROM cashDtl1 WHERE csmYear=113"))
    End Sub
End Class
