Imports System.Text.RegularExpressions
Public Class TmpProbeRcv
    <Fact>
    Public Sub Probe()
        Db.Exec("DELETE FROM cashDtl1 WHERE csmYear=103")
        Db.Exec("DELETE FROM cashDtl WHERE csmYear=103") : Db.Exec("DELETE FROM CashMain WHERE csmYear=103") : Db.Exec("DELETE FROM cashOrderNo WHERE cnYear=103")
        Db.Exec("INSERT INTO CashMain (csmYear, csmNo, csmKind, csCode, crCode, csmSDate, csmMemo, csmBatchNo) VALUES (103, 1, '0', 'A01', 'R01', '2014/01/05', 'x', '1')")
        Db.Exec("INSERT INTO cashDtl (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acmNoPrv) VALUES (103, 1, 103, 1, 1, 0, 0, 0, 0, 103, 1, 1, 0)")
        Db.Exec("INSERT INTO cashDtl1 (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv) VALUES (103, 9, 103, 1, 1, 0, 0, 0, 0, 103, 1, 1, 0, 0, 0)")
        Dim b As New Browser()
        b.SignIn("tester", "U01", 103, 1)
        b.Get("FrmCashReceive.aspx?MenuID=1")
        b.Click("BtnEdit")
        Dim n = Regex.Matches(b.Html, "name=""(DataGrid2\$[^""]*CBdgSelect)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Dim f As New Dictionary(Of String, String)
        f(n(1)) = "on"
        For Each m As Match In Regex.Matches(b.Html, "<input[^>]*CBdgSelect[^>]*>") : Console.WriteLine(m.Value) : Next
        b.Click("BtnSave", f)
        Dim d = Db.Table("SELECT acmNo, acvNo FROM cashDtl WHERE csmYear=103 AND csmNo=1")
        Assert.Equal(2, d.Rows.Count)
    End Sub
End Class
