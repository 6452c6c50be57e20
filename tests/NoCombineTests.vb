''' <summary>FrmNoCombine (list and Excel), years 125–126.</summary>
Public Class NoCombineTests
    ''' <summary>
    ''' One free expense line. The kind goes to acmKidNum, markDate to acpMarkDate, and the amount
    ''' to a single visa line; the word number is "NC{year}-{no}".
    ''' </summary>
    Private Shared Sub AddLine(year As Integer, no As Integer, kind As String, markDate As String, money As Integer)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmWorkUserNo) VALUES (@p0, @p1, @p2, @p3, 'E001')", year, no, "NC" & year & "-" & no, kind)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpMarkDate, acpPassFlag) VALUES (@p0, @p1, @p0, 1, N'陳員工', @p2, '1')", year, no, CDate(markDate))
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvPlanCode, acvOutlayCode) VALUES (@p0, @p1, 1, 0, 0, 0, 0, @p0, 1, 1, @p2, 'P-01', 'O-02')", year, no, money)
    End Sub

    ''' <summary>Year 125 (AD 2036): Taxi/Trl1/Study lines in January, one Taxi in February, one Taxi already in a return batch; one year-126 Taxi.</summary>
    Private Shared Function SignedIn() As Browser
        Db.Exec("DELETE FROM cashDtl1 WHERE csmYear IN (125, 126)")
        For Each t In {"actPayVisa", "actPay", "actMain"}
            Db.Exec("DELETE FROM " & t & " WHERE acmYear IN (125, 126)")
        Next
        AddLine(125, 1, "Taxi", "2036/01/05", 100)
        AddLine(125, 2, "Trl1", "2036/01/10", 250)
        AddLine(125, 3, "Study", "2036/01/12", 70)
        AddLine(125, 4, "Taxi", "2036/02/15", 80)
        AddLine(125, 5, "Taxi", "2036/01/06", 90)
        AddLine(126, 6, "Taxi", "2036/01/07", 60)
        Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv) VALUES (125, 1, 125, 5, 1, 0, 0, 0, 0, 125, 1, 1, 0, 0, 0)")
        Dim b As New Browser()
        ' Signs in for year 125, month 1.
        b.SignIn("tester", "U01", 125, 1)
        b.Get("FrmNoCombine.aspx")
        Return b
    End Function

    Private Shared Function Search(b As Browser, sDate As String, eDate As String) As String
        ' Ticks only Taxi and Trl1, so Study lines stay out, and returns the result page's HTML.
        Return b.Click("txtSearch", New Dictionary(Of String, String) From {{"txtSDate", sDate}, {"txtEDate", eDate}, {"cbTaxi", "on"}, {"cbTrl1", "on"}})
    End Function

    <Fact>
    Public Sub ListsTheYearsFreeLinesOfTheTickedKindsWithinTheDates()
        Dim b = SignedIn()
        ' On first load the page is expected to offer a start date inside AD year 2036 (125 +
        ' 1911).
        Assert.Contains("2036/01/01", b.Html)
        Dim html = Search(b, "2036/01/01", "2036/01/31")
        Assert.Contains("NC125-1", html)
        Assert.Contains("NC125-2", html)
        Assert.DoesNotContain("NC125-3", html)   ' Study not ticked
        Assert.DoesNotContain("NC125-4", html)   ' after the end date
        Assert.DoesNotContain("NC125-5", html)   ' already in a batch
        Assert.DoesNotContain("NC126-6", html)   ' another year
        Assert.Contains("共 2 筆資料", html)
    End Sub

    <Fact>
    Public Sub PrintsTheTickedLinesToCombine03()
        Dim b = SignedIn()
        Search(b, "2036/01/01", "2036/01/31")
        ' ctl02 and ctl03 name the first two data rows of the grid.
        b.Click("btnPrint", New Dictionary(Of String, String) From {{"GVList$ctl02$cbSelect", "on"}, {"GVList$ctl03$cbSelect", "on"}})
        Assert.Contains("Combine03.xls", b.LastHeaders("Content-Disposition"))
        Assert.Contains("示範機關", b.Html)
        Assert.Contains("員工一般費用", b.Html)
        Assert.Contains("NC125-1", b.Html)
        Assert.Contains("NC125-2", b.Html)
        ' The printed total is 100 + 250 = 350.
        Assert.Contains("<td>350</td>", b.Html)
    End Sub

    <Fact>
    Public Sub RefusesAnEndDateBeforeTheStartAndPrintingNothing()
        Dim b = SignedIn()
        Dim html = Search(b, "2036/01/31", "2036/01/01")
        Assert.Contains("報銷日期(迄)不得小於報銷日期(起)。", html)
        ' With the dates reversed the list is not run, so no count line appears.
        Assert.DoesNotContain("共 2 筆資料", html)

        Search(b, "2036/01/01", "2036/01/31")
        ' Printing with no box ticked gives the no-data message and sends no download header.
        html = b.Click("btnPrint")
        Assert.Contains("無資料可列印。", html)
        Assert.Null(b.LastHeaders("Content-Disposition"))
    End Sub
End Class
