''' <summary>FrmCashReject (year 98) and FrmCashReceiveDtl_View (year 105).</summary>
Public Class ViewTests
    ''' <summary>
    ''' Writes one accounting line with one payment and one visa row, all keyed on payment 1, visa 1
    ''' and sub number 1, so a cashDtl row built by AddDtl with the same year and number links to
    ''' it.
    ''' </summary>
    Private Shared Sub AddLine(year As Integer, no As Integer, wordNum As String)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum) VALUES (@p0, @p1, @p2, 'Trl1')", year, no, wordNum)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpMarkDate, acpPassFlag) VALUES (@p0, @p1, @p0, 1, N'甲', '2009/03/02', '1')", year, no)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney) VALUES (@p0, @p1, 1, 0, 0, 0, 0, @p0, 1, 1, 500)", year, no)
    End Sub

    Private Shared Sub AddDtl(csmYear As Integer, csmNo As Integer, acmYear As Integer, acmNo As Integer)
        ' The fixed key values match those written by AddLine, and acpPayYear takes the line's
        ' year, so the batch year csmYear can differ from the line year acmYear.
        Db.Exec("INSERT INTO cashDtl (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acmNoPrv) VALUES (@p0, @p1, @p2, @p3, 1, 0, 0, 0, 0, @p2, 1, 1, 0)", csmYear, csmNo, acmYear, acmNo)
    End Sub

    <Fact>
    Public Sub RejectListsTheCashDtlLinesOfYear98Only()
        ' Year 105 is cleared as well because this test files one line under a year-105 batch.
        Db.Exec("DELETE FROM cashDtl WHERE csmYear IN (98, 105)")
        ' Visa and pay rows are cleared before the main rows they belong to.
        For Each t In {"actPayVisa", "actPay", "actMain"}
            Db.Exec("DELETE FROM " & t & " WHERE acmYear=98")
        Next
        ' Each line gets a distinct word number so the page can be searched for each one
        ' separately.
        AddLine(98, 1, "RJ98-001") : AddLine(98, 2, "RJ98-002") : AddLine(98, 3, "RJ98-003") : AddLine(98, 4, "RJ98-004")
        AddDtl(98, 1, 98, 1) : AddDtl(98, 2, 98, 2) : AddDtl(105, 1, 98, 3)   ' line 3 sits in a batch of another year, line 4 in none

        Dim b As New Browser()
        b.Get("FrmCashReject.aspx")
        Assert.Contains("RJ98-001", b.Html)
        Assert.Contains("RJ98-002", b.Html)
        Assert.DoesNotContain("RJ98-003", b.Html)
        Assert.DoesNotContain("RJ98-004", b.Html)
    End Sub

    Private Shared Sub SetUpPayNames()
        Db.Exec("DELETE FROM cashPayNameList WHERE csmYear=105")
        Db.Exec("DELETE FROM cashPayName WHERE csmYear=105")
        Db.Exec("INSERT INTO cashPayName (csmYear, csmMainNo, csmNo, csmBatchNo, csmCreateTime) VALUES (105, 1, 1, '105007', '2016/01/16 23:02:23')")
        Db.Exec("INSERT INTO cashPayName (csmYear, csmMainNo, csmNo, csmBatchNo, csmCreateTime) VALUES (105, 2, 2, '105008', '2016/01/16 23:02:23')")
        ' Each row holds the main number, sequence, pay code, payee and creation time. Batch 1 has
        ' two A rows at 23:03 and 23:10 and one TB row at 23:04. Batch 2 has one A row at 23:03.
        Dim rows = {New Object() {1, 1, "A", "張小三", "2016/01/16 23:03:00"}, New Object() {1, 2, "A", "李小四", "2016/01/16 23:10:00"},
                    New Object() {1, 3, "TB", "王小五", "2016/01/16 23:04:00"}, New Object() {2, 1, "A", "趙小六", "2016/01/16 23:03:00"}}
        For Each r In rows
            Db.Exec("INSERT INTO cashPayNameList (csmYear, csmMainNo, cplSeq, csmNo, cplPayCode, cplPayName, cplMoney, cplCreateTime) VALUES (105, @p0, @p1, @p0, @p2, @p3, 100, @p4)",
                    r(0), r(1), r(2), r(3), CDate(r(4)))
        Next
    End Sub

    Private Shared Function View(key As String) As String
        ' The key is escaped because it holds colons, slashes and spaces.
        Return New Browser().Get("FrmCashReceiveDtl_View.aspx?MyKey=" & Uri.EscapeDataString(key))
    End Function

    <Fact>
    Public Sub ViewListsThePayeesOfTheBatchAndPayCode()
        SetUpPayNames()
        ' The key gives the year, batch, start date, end date and pay code. The test expects 007
        ' to select the batch numbered 105007.
        Dim html = View("105:007:2016/01/16:2016/01/17:A")
        Assert.Contains("張小三", html)
        Assert.Contains("李小四", html)
        Assert.DoesNotContain("王小五", html)   ' other pay code
        Assert.DoesNotContain("趙小六", html)   ' other batch
        Assert.Contains("chk_Email", html)

        ' Batch 099 matches no batch, so no payee is listed.
        html = View("105:099:2016/01/16:2016/01/17:A")
        Assert.DoesNotContain("張小三", html)
        Assert.DoesNotContain("趙小六", html)
    End Sub

    <Fact>
    Public Sub ViewKeyWhoseTimesHoldColonsKeepsTheWholeTimeRangeAndPayCode()
        SetUpPayNames()
        ' The times hold colons of their own, but the key must still split into the full range
        ' 23:02:23.353 to 23:06:17.283 with pay code A.
        Dim html = View("105:007:2016/01/16 23:02:23.353:2016/01/16 23:06:17.283:A")
        Assert.Contains("張小三", html)
        Assert.DoesNotContain("李小四", html)   ' created after the end time
        ' The row at 23:04 lies inside the range, so only its TB pay code keeps it out.
        Assert.DoesNotContain("王小五", html)
    End Sub
End Class
