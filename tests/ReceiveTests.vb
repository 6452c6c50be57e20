Imports System.Text.RegularExpressions

''' <summary>FrmCashReceive, menu 1 (csmKind 0), user tester (categories A01/A02, payees R01 王小明 / R02 李大同); ROC years 101–104.</summary>
Public Class ReceiveTests
    ''' <summary>Clears the year and puts in two vouchers of 王小明: W{y}01 with lines of 100 and 200, W{y}02 with a line of 300.</summary>
    Private Shared Sub Seed(y As Integer)
        ' Every batch-side table of the year is cleared, then the source vouchers.
        For Each t In {"cashDtl", "CashMain", "cashPayNameList", "cashPayName", "cashDtl1"}
            Db.Exec("DELETE FROM " & t & " WHERE csmYear=@p0", y)
        Next
        Db.Exec("DELETE FROM cashOrderNo WHERE cnYear=@p0", y)
        For Each t In {"actPayVisa", "actPay", "actMain"}
            Db.Exec("DELETE FROM " & t & " WHERE acmYear=@p0", y)
        Next
        ' Two passed vouchers, W{y}01 and W{y}02, both with acmNo in 1 to 2.
        For n = 1 To 2
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum) VALUES (@p0, @p1, @p2, 'Fee1')", y, n, "W" & y & "0" & n)
            Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpPassFlag) VALUES (@p0, @p1, @p0, 1, N'王小明', '1')", y, n)
        Next
        ' Each triple is acmNo, acvNo and amount: voucher 1 has lines of 100 and 200, voucher 2 a
        ' line of 300.
        For Each v In {New Integer() {1, 1, 100}, New Integer() {1, 2, 200}, New Integer() {2, 1, 300}}
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvOutlayCode, acvMoney)" &
                    " VALUES (@p0, @p1, @p2, 0, 0, 0, 0, @p0, 1, 1, 'P1', 'O1', @p3)", y, v(0), v(1), v(2))
        Next
    End Sub

    ''' <summary>A stored batch (csCode A01/R01 unless given) holding the given lines (acmNo, acvNo).</summary>
    Private Shared Sub AddBatch(y As Integer, no As Integer, sDate As String, batchNo As String, memo As String, cs As String, ParamArray lines As Integer())
        ' Payee R01 goes with category A01 and R02 with any other. Count and money are stored as
        ' 0.
        Db.Exec("INSERT INTO CashMain (csmYear, csmNo, csmKind, csCode, crCode, csmSDate, csmMemo, csmBatchNo, csmCnt, csmMoney) VALUES (@p0, @p1, '0', @p2, @p3, @p4, @p5, @p6, 0, 0)",
                y, no, cs, If(cs = "A01", "R01", "R02"), CDate(sDate), memo, batchNo)
        ' Phase-'0' order row whose order number equals csmNo and whose order batch number is the
        ' given batch number.
        Db.Exec("INSERT INTO cashOrderNo (cnYear, cnPhase, csmNo, cskKind, csCode, cnOrderNo, cnOrderBatchNo) VALUES (@p0, '0', @p1, '0', @p2, @p1, @p3)", y, no, cs, batchNo)
        ' Lines come as (acmNo, acvNo) pairs, so the array is read two at a time.
        For i = 0 To lines.Length - 1 Step 2
            Db.Exec("INSERT INTO cashDtl (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acmNoPrv) VALUES (@p0, @p1, @p0, @p2, @p3, 0, 0, 0, 0, @p0, 1, 1, 0)", y, no, lines(i), lines(i + 1))
        Next
    End Sub

    Private Shared Function Open(y As Integer, month As Integer) As Browser
        Dim b As New Browser()
        ' The month argument sets which month's batches the list first shows.
        b.SignIn("tester", "U01", y, month)
        b.Get("FrmCashReceive.aspx?MenuID=1")
        Return b
    End Function

    Private Shared Function Value(b As Browser, id As String) As String
        ' Takes the first input tag with that exact name and HTML-decodes its value; with no tag
        ' or no value it returns "".
        Dim tag = Regex.Match(b.Html, "<input[^>]*name=""" & id & """[^>]*>").Value
        Return Net.WebUtility.HtmlDecode(Regex.Match(tag, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The line check boxes of DataGrid2 in page order, with whether each is ticked.</summary>
    Private Shared Function Boxes(b As Browser) As List(Of KeyValuePair(Of String, Boolean))
        ' The \b keeps "checked" from matching inside longer attribute text.
        Return Regex.Matches(b.Html, "<input[^>]*name=""(DataGrid2\$[^""]*CBdgSelect)""[^>]*>").Cast(Of Match)().
            Select(Function(m) New KeyValuePair(Of String, Boolean)(m.Groups(1).Value, Regex.IsMatch(m.Value, "\bchecked\b"))).ToList()
    End Function

    ''' <summary>Add mode with category A01 and payee R01 chosen: DataGrid2 shows 王小明's free lines.</summary>
    Private Shared Function StartAdd(y As Integer) As Browser
        ' Each step posts back and fills the next list: add mode, then category, then payee.
        Dim b = Open(y, 1)
        b.Click("BtnAdd")
        b.PostBack("ddl_SortList", New Dictionary(Of String, String) From {{"ddl_SortList", "A01"}})
        b.PostBack("ddl_cashRoster", New Dictionary(Of String, String) From {{"ddl_cashRoster", "R01"}})
        Return b
    End Function

    <Fact>
    Public Sub MonthAndCategoryListsFilterTheBatches()
        Seed(101)
        AddBatch(101, 1, "2012/01/05", "101001", "一月代墊", "A01", 1, 1)
        AddBatch(101, 2, "2012/02/06", "101002", "二月代墊", "A02")
        Dim b = Open(101, 1)
        Assert.Contains("一月代墊", b.Html) : Assert.DoesNotContain("二月代墊", b.Html)
        ' Month 2 shows only the February batch; month 0 then shows both.
        b.PostBack("DDLSortMonth", New Dictionary(Of String, String) From {{"DDLSortMonth", "2"}})
        Assert.Contains("二月代墊", b.Html) : Assert.DoesNotContain("一月代墊", b.Html)
        b.PostBack("DDLSortMonth", New Dictionary(Of String, String) From {{"DDLSortMonth", "0"}})
        Assert.Contains("二月代墊", b.Html) : Assert.Contains("一月代墊", b.Html)
        ' The category list then filters to A01.
        b.PostBack("ddl_Sort", New Dictionary(Of String, String) From {{"ddl_Sort", "A01"}})
        Assert.Contains("一月代墊", b.Html) : Assert.DoesNotContain("二月代墊", b.Html)
    End Sub

    <Fact>
    Public Sub SelectingABatchShowsItsHeaderAndTicksItsLines()
        Seed(101)
        AddBatch(101, 1, "2012/01/05", "101001", "一月代墊", "A01", 1, 1)
        AddBatch(101, 2, "2012/01/06", "101002", "另一批", "A01", 1, 2, 2, 1)
        Dim b = Open(101, 1)
        ' Takes the last DataGrid1 postback link, which is batch 2 in list order.
        Dim link = Regex.Matches(b.Html, "__doPostBack\(&#39;(DataGrid1\$[^&]*)&#39;").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Last()
        b.PostBack(link)
        Assert.Equal("2", Value(b, "TBCsmNo")) : Assert.Equal("101002", Value(b, "txtBatchNo"))
        ' The stored AD year 2012 is shown as ROC 101.
        Assert.Equal("101/01/06", Value(b, "TBCsmDate"))
        ' Both of the batch's lines are shown, and both are ticked.
        Assert.Equal(2, Boxes(b).Count) : Assert.True(Boxes(b).All(Function(x) x.Value))
        Assert.Contains("W10101", b.Html) : Assert.Contains("W10102", b.Html)
    End Sub

    <Fact>
    Public Sub TheSearchDialogsKeywordListsTheBatchesWhoseMemoHoldsIt()
        Seed(101)
        AddBatch(101, 1, "2012/01/05", "101001", "一月代墊", "A01")
        AddBatch(101, 2, "2012/01/06", "101002", "文具代墊", "A01", 1, 2)
        Dim b = Open(101, 1)
        ' The keyword matches the memo of batch 2 only, which is then loaded with its single line.
        b.Click("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", "文具"}})
        Assert.Contains(">101002<", b.Html) : Assert.DoesNotContain(">101001<", b.Html)
        Assert.Equal("2", Value(b, "TBCsmNo")) : Assert.Equal(1, Boxes(b).Count)
        b.PostBack("TBSearchSql2", New Dictionary(Of String, String) From {{"TBSearchSql2", "101002"}})
        Assert.Equal("2", Value(b, "TBCsmNo"))
        ' No memo holds this keyword, so neither batch is listed.
        b.Click("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", "差旅"}})
        Assert.DoesNotContain(">101002<", b.Html) : Assert.DoesNotContain(">101001<", b.Html)
    End Sub

    <Fact>
    Public Sub SearchByNumberAndByBatchNoFindsABatchInAnotherMonth()
        Seed(101)
        AddBatch(101, 1, "2012/01/05", "101001", "一月代墊", "A01")
        AddBatch(101, 2, "2012/03/06", "101002", "三月代墊", "A01")
        Dim b = Open(101, 1)
        ' Searching by number finds batch 2 although the list shows month 1, and the month list
        ' switches to 3.
        b.PostBack("TBSearchSql", New Dictionary(Of String, String) From {{"TBSearchSql", "2"}})
        Assert.Equal("2", Value(b, "TBCsmNo")) : Assert.Contains("<option selected=""selected"" value=""3"">", b.Html)
        ' After the search, the box is back to its prompt text.
        Assert.Equal("尋找領用編號", Value(b, "TBSearchSql"))
        ' Non-numeric input finds nothing and shows the not-found message.
        b.PostBack("TBSearchSql", New Dictionary(Of String, String) From {{"TBSearchSql", "二"}})
        Assert.Contains("找不到該筆資料。", b.Html)
        b.PostBack("DDLSortMonth", New Dictionary(Of String, String) From {{"DDLSortMonth", "1"}})
        ' With month 1 still selected, searching by batch number shows only the March batch.
        b.PostBack("TBSearchSql2", New Dictionary(Of String, String) From {{"TBSearchSql2", "101002"}})
        Assert.Equal("2", Value(b, "TBCsmNo")) : Assert.Contains("三月代墊", b.Html) : Assert.DoesNotContain("一月代墊", b.Html)
    End Sub

    <Fact>
    Public Sub AddingABatchWithTwoTickedLinesStoresAndShowsIt()
        Seed(102)
        Dim b = StartAdd(102)
        Dim bx = Boxes(b)
        Assert.Equal(3, bx.Count)
        b.Click("BtnSave", New Dictionary(Of String, String) From {{bx(0).Key, "on"}, {bx(2).Key, "on"}, {"TBCsmDate", "102/01/10"}, {"txtcsmPayDate", "102/01/20"}, {"TBMemo", "新批"}})
        Dim m = Db.Table("SELECT csmNo, csmCnt, csmMoney, csmBatchNo, csCode, crCode, csmKind FROM CashMain WHERE csmYear=102")
        Assert.Equal(1, m.Rows.Count)
        Assert.Equal(2, CInt(m.Rows(0)("csmCnt"))) : Assert.Equal(400D, CDec(m.Rows(0)("csmMoney")))
        ' The header stores "1020001" while the order table holds "102001", the value shown in the
        ' batch-number box.
        Assert.Equal("1020001", m.Rows(0)("csmBatchNo")) : Assert.Equal("A01", m.Rows(0)("csCode")) : Assert.Equal("R01", m.Rows(0)("crCode"))
        Assert.Equal("102001", Db.Table("SELECT cnOrderBatchNo FROM cashOrderNo WHERE cnYear=102 AND cnPhase='0'").Rows(0)(0))
        Assert.Equal(2, Db.Table("SELECT * FROM cashDtl WHERE csmYear=102").Rows.Count)
        ' The payee list carries the same 400 total.
        Assert.Equal(400D, CDec(Db.Table("SELECT cplMoney FROM cashPayNameList WHERE csmYear=102").Rows(0)(0)))
        Assert.Equal("102001", Value(b, "txtBatchNo")) : Assert.Contains("新批", b.Html)
    End Sub

    <Fact>
    Public Sub ANewBatchIsShownAndMarkedWhateverTheSelectedRowsCategory()
        Seed(102)
        ' A batch in another category exists first, so the new one must still be shown and marked.
        AddBatch(102, 1, "2013/01/05", "102009", "另類舊批", "A02")
        Dim b = StartAdd(102)
        b.Click("BtnSave", New Dictionary(Of String, String) From {{Boxes(b)(0).Key, "on"}, {Boxes(b)(1).Key, "on"}, {"TBCsmDate", "102/01/10"}})
        Assert.Equal("2", Value(b, "TBCsmNo")) : Assert.Equal("102001", Value(b, "txtBatchNo"))
        ' The "V" cell and the new batch number must sit in the same row; the pattern cannot cross
        ' </tr>.
        Assert.Matches("<td>V</td>(?:(?!</tr>).)*>102001<", b.Html)
        Assert.Equal({True, True}, Boxes(b).Select(Function(x) x.Value).ToArray())
    End Sub

    <Fact>
    Public Sub ANewBatchStoresThePayeeOfItsCategoryAndEditLocksTheLists()
        Seed(102)
        ' Adds payee R08 under category A02 with the same payee name, and a cashKind row letting
        ' tester use it.
        Db.Exec("DELETE FROM cashKind WHERE crCode='R08'") : Db.Exec("DELETE FROM cashRoster WHERE crCode='R08'")
        Db.Exec("INSERT INTO cashRoster (crCode, crName, cskKind, csCode) VALUES ('R08', N'王小明', '0', 'A02')")
        Db.Exec("INSERT INTO cashKind (cskKind, cskUser, csCode, crCode, cskStatus, cskUnit) VALUES ('0', N'tester', 'A02', 'R08', '1', 'U01')")
        Dim b = Open(102, 1)
        b.Click("BtnAdd")
        b.PostBack("ddl_SortList", New Dictionary(Of String, String) From {{"ddl_SortList", "A02"}})
        b.PostBack("ddl_cashRoster", New Dictionary(Of String, String) From {{"ddl_cashRoster", "R08"}})
        b.Click("BtnSave", New Dictionary(Of String, String) From {{Boxes(b)(0).Key, "on"}, {"TBCsmDate", "102/01/10"}})
        ' The category and payee picked in add mode are stored, not R01.
        Assert.Equal("A02|R08", Db.Scalar("SELECT csCode + '|' + crCode FROM CashMain WHERE csmYear=102"))
        b.Click("BtnEdit")
        ' In edit mode both list filters must be rendered disabled.
        For Each id In {"DDLSortMonth", "ddl_Sort"}
            Assert.Matches("<select name=""" & id & """[^>]*disabled=""disabled""", b.Html)
        Next
    End Sub

    <Fact>
    Public Sub FindingABatchOfAPayeeOffTheUsersRosterShowsItWithNoPayee()
        Seed(101)
        Db.Exec("DELETE FROM cashRoster WHERE crCode='R09'")
        ' R09 has a cashRoster row but no cashKind row for tester.
        Db.Exec("INSERT INTO cashRoster (crCode, crName, cskKind, csCode) VALUES ('R09', N'張同事', '0', 'A01')")
        AddBatch(101, 1, "2012/03/05", "101001", "同事批", "A01")
        Db.Exec("UPDATE CashMain SET crCode='R09' WHERE csmYear=101")
        Dim b = Open(101, 1)
        ' The batch is still found by number.
        b.PostBack("TBSearchSql", New Dictionary(Of String, String) From {{"TBSearchSql", "1"}})
        Assert.Equal("1", Value(b, "TBCsmNo")) : Assert.Contains("同事批", b.Html)
    End Sub

    <Fact>
    Public Sub SaveRefusesNothingTickedAndABadDate()
        Seed(102)
        Dim b = StartAdd(102)
        ' No line is ticked.
        b.Click("BtnSave", New Dictionary(Of String, String) From {{"TBCsmDate", "102/01/10"}})
        Assert.Contains("您尚未選取任何欲支領的資料!", b.Html)
        ' Month 13 and day 45 make an invalid ROC date.
        b.Click("BtnSave", New Dictionary(Of String, String) From {{Boxes(b)(0).Key, "on"}, {"TBCsmDate", "113/13/45"}})
        Assert.Contains("請示日期日期格式錯誤。", b.Html)
        ' 摘要過長：主檔寫入失敗，整筆（含動支單號）回復
        b.Click("BtnSave", New Dictionary(Of String, String) From {{Boxes(b)(0).Key, "on"}, {"TBCsmDate", "102/01/10"}, {"TBMemo", New String("長"c, 401)}})
        ' A 401-character memo makes the header insert fail, and no header or order row remains
        ' for the year.
        Assert.Equal(0, Db.Table("SELECT * FROM CashMain WHERE csmYear=102").Rows.Count)
        Assert.Equal(0, Db.Table("SELECT * FROM cashOrderNo WHERE cnYear=102").Rows.Count)
    End Sub

    <Fact>
    Public Sub ALineWithAPlanButNoOutlayCannotBeTickedUnlessItsCodeIsSet()
        Seed(102)
        ' No non-outlay entry exists for the year.
        Db.Exec("DELETE FROM cashNonOutlay WHERE acmYear=102")
        ' Voucher 2 has a plan but a blank outlay code.
        Db.Exec("UPDATE actPayVisa SET acvOutlayCode='' WHERE acmYear=102 AND acmNo=2")
        Dim b = StartAdd(102)
        ' Boxes are found by their alt text, which is the word number.
        Dim box = Regex.Match(b.Html, "<input[^>]*alt=""W10202""[^>]*>").Value
        Assert.Contains("disabled", box) : Assert.Contains("未設定計畫或用途別名稱，無法支領", box)
        ' Once a non-outlay code exists for plan P1, choosing the payee again reloads the grid and
        ' the box is enabled.
        Db.Exec("INSERT INTO cashNonOutlay (acmYear, plnPlanCode, unitNo, accCode) VALUES (102, 'P1', '', '5101')")
        b.PostBack("ddl_cashRoster", New Dictionary(Of String, String) From {{"ddl_cashRoster", "R01"}})
        Assert.DoesNotContain("disabled", Regex.Match(b.Html, "<input[^>]*alt=""W10202""[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub ScanTicksTheScannedLinesAndUpdatesCountAndMoney()
        Seed(103)
        Dim b = StartAdd(103)
        ' The scan stub is fetched in the same browser, then the add form is restored so the next
        ' postback comes from it.
        Dim html = b.Html, url = b.Url
        b.Get("stubs/Scan.aspx?acmWordNum=W10301")
        b.Html = html : b.Url = url
        b.PostBack("txt_acmWordNum", New Dictionary(Of String, String) From {{"txt_acmWordNum", "W10301"}})
        ' W10301 has lines of 100 and 200, so count 2 and money 300; voucher 2's line stays
        ' unticked.
        Assert.Equal("2", Value(b, "TBCsmCnt")) : Assert.Equal("300", Value(b, "TBCsmMoney"))
        Assert.Equal({True, True, False}, Boxes(b).Select(Function(x) x.Value).ToArray())
        ' An unknown word number leaves the ticks as they were.
        b.PostBack("txt_acmWordNum", New Dictionary(Of String, String) From {{"txt_acmWordNum", "W19999"}})
        Assert.Equal({True, True, False}, Boxes(b).Select(Function(x) x.Value).ToArray())
    End Sub

    <Fact>
    Public Sub EditingReplacesTheLinesAndReloadRefreshesTotals()
        Seed(103)
        AddBatch(103, 1, "2014/01/05", "103001", "修改批", "A01", 1, 1)
        Dim b = Open(103, 1)
        b.Click("BtnEdit")
        Dim bx = Boxes(b)
        Assert.Equal(3, bx.Count)
        Dim f As New Dictionary(Of String, String) From {{"TBCsmDate", "103/01/05"}}
        For Each x In bx : f(x.Key) = If(x.Key = bx(0).Key, Nothing, "on") : Next
        b.Click("BtnSave", f)
        Dim d = Db.Table("SELECT acmNo, acvNo FROM cashDtl WHERE csmYear=103 AND csmNo=1 ORDER BY acmNo, acvNo")
        Assert.Equal(2, d.Rows.Count) : Assert.Equal(2, CInt(d.Rows(0)("acvNo"))) : Assert.Equal(2, CInt(d.Rows(1)("acmNo")))
        Assert.Equal(500D, CDec(Db.Table("SELECT csmMoney FROM CashMain WHERE csmYear=103").Rows(0)(0)))
        ' 重新檢核: a source line that has gone leaves the batch and the totals follow
        Db.Exec("DELETE FROM actPayVisa WHERE acmYear=103 AND acmNo=2")
        b.Click("BtnEdit")
        b.Click("btn_Reload")
        Assert.Equal("1", Value(b, "TBCsmCnt")) : Assert.Equal("200", Value(b, "TBCsmMoney"))
    End Sub

    <Fact>
    Public Sub DeletingRemovesTheBatchButNotOneWithARepaidLine()
        Seed(104)
        AddBatch(104, 1, "2015/01/05", "104001", "刪除批", "A01", 1, 1)
        AddBatch(104, 2, "2015/01/06", "104002", "已撥還批", "A01", 2, 1)
        ' Batch 1's payee header must go with the batch.
        Db.Exec("INSERT INTO cashPayName (csmYear, csmMainNo, csmNo) VALUES (104, 1, 1)")
        ' A cashDtl1 row referencing voucher 2's line marks batch 2 as repaid.
        Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv) VALUES (104, 9, 104, 2, 1, 0, 0, 0, 0, 104, 1, 1, 0, 0, 0)")
        Dim b = Open(104, 1)
        ' The page opens on batch 1.
        Assert.Equal("1", Value(b, "TBCsmNo"))
        b.Click("BtnDelete")
        Assert.Equal(0, Db.Table("SELECT * FROM CashMain WHERE csmYear=104 AND csmNo=1").Rows.Count)
        Assert.Equal(0, Db.Table("SELECT * FROM cashDtl WHERE csmYear=104 AND csmNo=1").Rows.Count)
        Assert.Equal(0, Db.Table("SELECT * FROM cashOrderNo WHERE cnYear=104 AND csmNo=1").Rows.Count)
        Assert.Equal(0, Db.Table("SELECT * FROM cashPayName WHERE csmYear=104").Rows.Count)
        ' After the delete, batch 2 is shown with delete disabled and the repaid message.
        Assert.Equal("2", Value(b, "TBCsmNo"))
        Assert.Matches("<input[^>]*name=""BtnDelete""[^>]*disabled", b.Html)
        Assert.Contains("某筆動支已做撥還作業，故無法刪除!", b.Html)
    End Sub

    <Fact>
    Public Sub LineLinkRedirectsToThePurchasePaymentPage()
        Seed(104)
        AddBatch(104, 1, "2015/01/05", "104001", "連結批", "A01", 2, 1)
        Dim b = Open(104, 1)
        ' Link on the line's word number in DataGrid2.
        Dim link = Regex.Match(b.Html, "__doPostBack\(&#39;(DataGrid2\$[^&]*lbtn_acmWordNum)&#39;").Groups(1).Value
        b.PostBack(link)
        Assert.EndsWith("/UI.Prod.Web/FrmProdPay.aspx", b.Url.AbsolutePath)
        ' The redirect carries that line's word number in the query string.
        Assert.Contains("acmWordNum=W10402", b.Url.Query)
    End Sub
End Class
