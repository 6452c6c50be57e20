Public Class H6Scratch
    <Fact>
    Public Sub VisaOn()
        Dim t = GetType(ApprovalTests)
        t.GetMethod("Batch", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {115, "0", New Integer() {1000, 2000, 500}})
        Db.Exec("UPDATE cashDtl1 SET csmOrderFlag=4-acmNo WHERE csmYear=115")
        Db.Exec("DELETE FROM accVisa115")
        Db.Exec("INSERT INTO accVisa115 (FK_VisaNo, FK_DetailNo) VALUES (7, 1)")
        Db.Exec("UPDATE actPayVisa SET FK_VisaNo=8 WHERE acmYear=115 AND acmNo=3")
        Dim b As New Browser()
        b.SignIn("ret", "U01", 115, 3)
        b.Get("FrmCashReturn.aspx?MenuID=42")
        b.Click("btnDetailPass")
        IO.File.WriteAllText("/tmp/h6s0.html", b.Html)
        Dim m = Text.RegularExpressions.Regex.Matches(b.Html, "name=""(DataGrid2\$ctl\d+)\$CBdgPassFlag""")
        Dim f As New Dictionary(Of String, String)
        f(m(0).Groups(1).Value & "$CBdgPassFlag") = "1"
        f(m(1).Groups(1).Value & "$CBdgPassFlag") = "1"
        f(m(2).Groups(1).Value & "$CBdgPassFlag") = Nothing
        f(m(2).Groups(1).Value & "$txt_RejectCause") = "x"
        b.Click("BtnSave", f)
        IO.File.WriteAllText("/tmp/h6s1.html", b.Html)
        b.PostBack("CBAccPassFlag", New Dictionary(Of String, String) From {{"CBAccPassFlag", "on"}, {"TXTpassDate", "115/03/21"}})
        IO.File.WriteAllText("/tmp/h6s2.html", b.Html)
    End Sub
End Class
