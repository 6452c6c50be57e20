Imports System.Text.RegularExpressions

''' <summary>FrmCashReturn approvals under menus 42 (mod=2) and 43 (mod=5, unit), user ret.
''' Year 115 has the accounting system's voucher table accVisa115 (db/05); year 116 has none.</summary>
Public Class ApprovalTests
    ''' <summary>A stored kind-0 batch 1 (order batch "{y}001", March) whose lines W{y}-1… carry the given amounts and its group number.</summary>
    Private Shared Sub Batch(y As Integer, unitPassFlag As String, ParamArray money As Integer())
        ' Clears the year's rows child before parent (return lines before the batch header, visa
        ' lines before pay rows before voucher heads), so a test sharing a year with another
        ' starts from the same state whatever ran before it.
        For Each t In {"cashDtl1", "cashMain1"} : Db.Exec("DELETE FROM " & t & " WHERE csmYear=@p0", y) : Next
        Db.Exec("DELETE FROM cashOrderNo WHERE cnYear=@p0", y)
        For Each t In {"actPayVisa", "actPay", "actMain"} : Db.Exec("DELETE FROM " & t & " WHERE acmYear=@p0", y) : Next
        ' accVisa115 has no year column, so for year 115 it is emptied whole; year 116 has no such
        ' table, so nothing is cleared there.
        If y = 115 Then Db.Exec("DELETE FROM accVisa115")
        ' Count and money come from the amounts: Batch(115, "0", 1000, 2000) stores csmCnt 2 and
        ' csmMoney 3000. Both dates fall in March of AD year y + 1911 (2026 for 115), and the
        ' batch number is the year followed by "001".
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmSDate, csmEDate, csmBatchNo, csmCnt, csmMoney, UnitPassFlag, csmCreateUser)" &
                " VALUES (@p0, 1, '0', @p1, @p1, @p2, @p3, @p4, @p5, N'ret')", y, New Date(y + 1911, 3, 5), y & "001", money.Length, money.Sum(), unitPassFlag)
        ' Phase-'1' order-number row that ties return batch 1 to the order batch number "{y}001".
        Db.Exec("INSERT INTO cashOrderNo (cnYear, cnPhase, csmNo, cskKind, csCode, cnOrderNo, cnOrderBatchNo) VALUES (@p0, '1', 1, '0', 'A01', 1, @p1)", y, y & "001")
        ' One actMain, actPay, actPayVisa and cashDtl1 chain per amount. acmNo runs 1 to n and the
        ' word number is "W{y}-{i}", the text the tests use to find a grid row.
        For i = 1 To money.Length
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmPayName) VALUES (@p0, @p1, @p2, 'Fee1', N'王小明')", y, i, "W" & y & "-" & i)
            ' Each pay row starts passed ('1') and already carries the group number "{y}001_0".
            ' The amount index is i - 1 because the loop counts from 1.
            Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpMoney, acpPassFlag, acpGroupNo) VALUES (@p0, @p1, @p0, 1, N'王小明', @p2, '1', @p3)",
                    y, i, money(i - 1), y & "001_0")
            ' FK_DetailNo is set to acmNo, so line i becomes detail i in the accounting voucher
            ' rows written on pass.
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvPlanCode, FK_DetailNo)" &
                    " VALUES (@p0, @p1, 1, 0, 0, 0, 0, @p0, 1, 1, @p2, 'P-01AA', @p1)", y, i, money(i - 1))
            ' csmOrderFlag also takes acmNo, and every line starts in return batch 1.
            Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, csmOrderFlag)" &
                    " VALUES (@p0, 1, @p0, @p1, 1, 0, 0, 0, 0, @p0, 1, 1, 0, 0, 0, @p1)", y, i)
        Next
    End Sub

    ''' <summary>
    ''' Month 3 matches the month of the batch that Batch stores, so the page opens on that batch.
    ''' </summary>
    Private Shared Function Open(y As Integer, menu As Integer) As Browser
        Dim b As New Browser()
        b.SignIn("ret", "U01", y, 3)
        b.Get("FrmCashReturn.aspx?MenuID=" & menu)
        Return b
    End Function

    ''' <summary>
    ''' Joins the first column of every row with commas, in query order. A NULL reads as an empty
    ''' segment, so two NULL values give ",", and no rows give "".
    ''' </summary>
    Private Shared Function Column(sql As String) As String
        Return String.Join(",", Db.Table(sql).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Function

    ''' <summary>
    ''' Builds the posted fields for toggling a check box: "on" ticks it and Nothing unticks it. The
    ''' pass date is sent in ROC form such as "115/03/20".
    ''' </summary>
    Private Shared Function Tick(box As String, Optional isOn As Boolean = True, Optional passDate As String = "") As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{box, If(isOn, "on", Nothing)}, {"TXTpassDate", passDate}}
    End Function

    <Fact>
    Public Sub LineReviewStoresEachLinesFlagAndCause()
        Batch(115, "0", 1000, 2000)
        Dim b = Open(115, 42)
        b.Click("btnDetailPass")
        ' Line W115-1 is ticked and W115-2 is unticked with a reject cause, so the save must store
        ' a different flag and cause for each line.
        b.Click("BtnSave", New Dictionary(Of String, String) From {
                {Row(b, "W115-1") & "$CBdgPassFlag", "1000.00"}, {Row(b, "W115-2") & "$CBdgPassFlag", Nothing}, {Row(b, "W115-2") & "$txt_RejectCause", "重複請款"}})
        Assert.Equal("1|,0|重複請款", Column("SELECT csmPassFlag + '|' + ISNULL(csmRejectCause,'') FROM cashDtl1 WHERE csmYear=115 ORDER BY acmNo"))
        ' The header money drops from 3000 to 1000, the sum of the passed line only.
        Assert.Equal(1000D, CDec(Db.Scalar("SELECT csmMoney FROM cashMain1 WHERE csmYear=115")))
        ' The rejected line loses its group number while the passed line keeps "115001_0".
        Assert.Equal("115001_0,", Column("SELECT ISNULL(acpGroupNo,'') FROM actPay WHERE acmYear=115 ORDER BY acmNo"))
    End Sub

    <Fact>
    Public Sub PassingStampsTheBatchAndItsLinesAndLocksDelete()
        Batch(115, "0", 1000, 2000)
        ' Group numbers are blanked first so the assertion after the pass shows that passing
        ' writes them.
        Db.Exec("UPDATE actPay SET acpGroupNo='' WHERE acmYear=115")
        Dim b = Open(115, 42)
        ' Before the pass, the delete button has no disabled attribute.
        Assert.DoesNotMatch("name=""BtnDelete""[^>]*disabled", b.Html)
        b.PostBack("CBAccPassFlag", Tick("CBAccPassFlag", True, "115/03/20"))
        Dim dt = Db.Table("SELECT csmPassFlag, csmPassDate, csmPassUser, csmRealMoney FROM cashMain1 WHERE csmYear=115")
        ' The ROC pass date converts as 115 + 1911 = 2026.
        Assert.Equal("1", dt.Rows(0)(0).ToString) : Assert.Equal(New Date(2026, 3, 20), CDate(dt.Rows(0)(1)))
        ' Real money is 1000 + 2000 = 3000, counting every line of the batch.
        Assert.Equal("ret", dt.Rows(0)(2).ToString) : Assert.Equal(3000D, CDec(dt.Rows(0)(3)))
        Assert.Equal("1,1", Column("SELECT csmReturnFlag FROM cashDtl1 WHERE csmYear=115 ORDER BY acmNo"))
        Assert.Equal("115001_0,115001_0", Column("SELECT acpGroupNo FROM actPay WHERE acmYear=115 ORDER BY acmNo"))
        Assert.Matches("name=""BtnDelete""[^>]*disabled", b.Html)
        Assert.Matches("id=""CBAccPassFlag""[^>]*checked", b.Html)
        ' Each return line must produce one accounting voucher row under visa number 1. Its detail
        ' number comes from FK_DetailNo, and its apply and pass money both equal the line amount.
        Assert.Equal("1|1|1000.00|1000.00|9115001,1|2|2000.00|2000.00|9115001", Column("SELECT CONVERT(varchar(10), FK_VisaNo) + '|' + CONVERT(varchar(10), FK_DetailNo) + '|' +" &
                     " CONVERT(varchar(20), F_ApplyMoney) + '|' + CONVERT(varchar(20), F_PassMoney) + '|' + F_DepanNo FROM accVisa115 ORDER BY FK_DetailNo"))
        ' The assigned visa number is written back onto every source visa line, and the page shows
        ' it as well.
        Assert.Equal("1,1", Column("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear=115 ORDER BY acmNo"))
        Assert.Contains("<span id=""LBFK_VisaNo"">1</span>", b.Html)
    End Sub

    <Fact>
    Public Sub UnpassingClearsTheStampAndTheGroupNumbers()
        Batch(115, "0", 1000, 2000)
        ' Seeds an already passed batch by hand: the header stamp, visa number 7 on the lines, and
        ' two matching voucher rows.
        Db.Exec("UPDATE cashMain1 SET csmPassFlag='1', csmPassDate='2026/03/20', csmPassUser=N'ret' WHERE csmYear=115")
        Db.Exec("UPDATE actPayVisa SET FK_VisaNo=7 WHERE acmYear=115")
        Db.Exec("INSERT INTO accVisa115 (FK_VisaNo, FK_DetailNo, F_ApplyMoney) VALUES (7, 1, 1000), (7, 2, 2000)")
        Dim b = Open(115, 42)
        b.PostBack("CBAccPassFlag", Tick("CBAccPassFlag", False))
        ' The CASE yields 'd' only while a date remains, so "0||" means the flag is 0 and both the
        ' user and the date are cleared.
        Assert.Equal("0||", Db.Scalar("SELECT csmPassFlag + '|' + ISNULL(csmPassUser,'') + '|' + CASE WHEN csmPassDate IS NULL THEN '' ELSE 'd' END FROM cashMain1 WHERE csmYear=115"))
        Assert.Equal(",", Column("SELECT ISNULL(acpGroupNo,'') FROM actPay WHERE acmYear=115 ORDER BY acmNo"))
        ' Unpassing removes the voucher rows that the pass would have written.
        Assert.Equal("0", Db.Scalar("SELECT COUNT(*) FROM accVisa115"))
        Assert.DoesNotMatch("name=""BtnDelete""[^>]*disabled", b.Html)
    End Sub

    <Fact>
    Public Sub PassingInAYearWithoutTheAccountingTablesShowsItsMessageAndChangesNothing()
        Batch(116, "0", 1000)
        ' A blank group number and a detail number of 9 act as markers; both must survive, which
        ' shows the refused pass changed no line.
        Db.Exec("UPDATE actPay SET acpGroupNo='' WHERE acmYear=116")
        Db.Exec("UPDATE actPayVisa SET FK_DetailNo=9 WHERE acmYear=116")
        Dim b = Open(116, 42)
        b.PostBack("CBAccPassFlag", Tick("CBAccPassFlag", True, "116/03/20"))
        Assert.Contains("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。", b.Html)
        ' The header flag stays NULL, read here as an empty string.
        Assert.Equal("", Db.Scalar("SELECT ISNULL(csmPassFlag,'') FROM cashMain1 WHERE csmYear=116"))
        Assert.Equal("", Db.Scalar("SELECT ISNULL(acpGroupNo,'') FROM actPay WHERE acmYear=116"))
        Assert.Equal("9", Db.Scalar("SELECT FK_DetailNo FROM actPayVisa WHERE acmYear=116"))
    End Sub

    <Fact>
    Public Sub UnitConfirmationStampsTodayAndTheUserAndUntickingClearsIt()
        ' UnitPassFlag '1' on the batch, opened under menu 43.
        Batch(115, "1", 1000)
        Dim b = Open(115, 43)
        ' No date is posted, so the stored unit pass date has to come from the server's clock,
        ' which is why it is compared with Date.Today.
        b.PostBack("CBAccUnitPassFlag", Tick("CBAccUnitPassFlag"))
        Dim dt = Db.Table("SELECT csmUnitPassFlag, csmUnitPassDate, csmUnitPassUser FROM cashMain1 WHERE csmYear=115")
        Assert.Equal("1", dt.Rows(0)(0).ToString) : Assert.Equal(Date.Today, CDate(dt.Rows(0)(1))) : Assert.Equal("ret", dt.Rows(0)(2).ToString)
        ' The unit flag is copied onto the batch's return line as well as the header.
        Assert.Equal("1", Db.Scalar("SELECT csmUnitPassFlag FROM cashDtl1 WHERE csmYear=115"))
        b.PostBack("CBAccUnitPassFlag", Tick("CBAccUnitPassFlag", False))
        Assert.Equal("0|", Db.Scalar("SELECT csmUnitPassFlag + '|' + ISNULL(csmUnitPassUser,'') FROM cashMain1 WHERE csmYear=115"))
        Assert.Equal("0", Db.Scalar("SELECT csmUnitPassFlag FROM cashDtl1 WHERE csmYear=115"))
    End Sub

    <Fact>
    Public Sub RecheckRefreshesCountAndMoneyFromTheStoredLines()
        Batch(115, "0", 1000, 2000)
        Dim b = Open(115, 42)
        ' The source amount is changed after the page has loaded, so only the reload can pick up
        ' 2500.
        Db.Exec("UPDATE actPayVisa SET acvMoney=2500 WHERE acmYear=115 AND acmNo=2")
        b.Click("btn_Reload")
        ' 1000 + 2500 = 3500, shown with a thousands separator.
        Assert.Equal("3,500", b.FormFields()("TBCsmMoney"))
        Assert.Equal("2", b.FormFields()("TBCsmCnt"))
        ' The reload also stores the new total in the header.
        Assert.Equal(3500D, CDec(Db.Scalar("SELECT csmMoney FROM cashMain1 WHERE csmYear=115")))
    End Sub
End Class
