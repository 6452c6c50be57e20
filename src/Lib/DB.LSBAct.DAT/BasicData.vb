Namespace Global.DB.LSBAct.DAT
    Public Class BasicData
        ''' <summary>未登入（使用者名稱空白）時導向 appSettings("LoginPage") 登入頁，帶 ReturnUrl，並結束回應</summary>
        Public Shared Sub CheckSession(ByVal parPage As Page, ByVal parUserName As Object, ByVal parN As Integer)
            ' Appending "" makes Nothing count as blank, so only a non-empty name skips the
            ' redirect.
            If (parUserName & "") <> "" Then Exit Sub
            Dim strUrl As String = parPage.ResolveUrl(System.Configuration.ConfigurationManager.AppSettings("LoginPage")) &
                "?ReturnUrl=" & HttpUtility.UrlEncode(parPage.Request.RawUrl)
            ' Passing True ends the response, so code after the call does not run on this request.
            parPage.Response.Redirect(strUrl, True)
        End Sub
    End Class
End Namespace
