Namespace Global.ToolsFun
    ''' <summary>
    ''' Writes a JavaScript alert into the current HTTP response, so it works only while a request
    ''' is being served.
    ''' </summary>
    Public Class WebMsgFun
        ''' <summary>立即將 alert 訊息寫入回應（呼叫端可能隨即 Response.End）</summary>
        Public Shared Sub Show(ByVal parMessage As String)
            ' Backslashes are doubled first, so the backslashes added by the later replacements
            ' are not doubled again.
            Dim strMsg As String = (parMessage & "").Replace("\", "\\").Replace("'", "\'").Replace("""", "\""") _
                .Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("</", "<\/")
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert('" & strMsg & "');</script>")
        End Sub
    End Class
End Namespace
