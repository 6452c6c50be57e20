''' <summary>
''' Checks access rules: an anonymous request is redirected to the sign-in page with a ReturnUrl,
''' and a signed-in user without MenuID is refused on both cash pages.
''' </summary>
Public Class SignInTests
    <Fact>
    Public Sub NobodySignedInGoesToTheSignInPage()
        Dim b As New Browser()
        b.Get("FrmCashReceive.aspx?MenuID=1")
        Assert.Contains("stubs/SignIn.aspx", b.Url.AbsolutePath)
        Assert.Contains("ReturnUrl=", b.Url.Query)
    End Sub

    <Fact>
    Public Sub SignedInWithoutMenuIDHasNoRight()
        Dim b As New Browser()
        b.SignIn("tester", "U01", 101, 1)
        Assert.Contains("您沒有權限進入此單元。", b.Get("FrmCashReceive.aspx"))
        Assert.Contains("您沒有權限進入此單元。", b.Get("FrmCashReturn.aspx"))
    End Sub
End Class
