Namespace Global.MyClassLibrary
    Public Class GetMenuMnuMode
        ''' <summary>取目前網址 MenuID 選單之 mnuMode（k=v&amp;k2=v2）中 parKey 的值，無則傳回 ""</summary>
        Public Shared Function GetMenuModeKeyVal(ByVal parKey As String) As String
            Dim strMenuID As String = HttpContext.Current.Request.QueryString("MenuID")
            ' Without MenuID in the query string there is no menu to read, so "" comes back.
            If String.IsNullOrEmpty(strMenuID) Then Return ""
            Dim objMenu As SortedList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID)
            ' A missing mnuMode becomes "", and keys compare case-insensitively: for "a=1&b=2",
            ' key "B" gives "2". A pair without "=" is skipped.
            For Each strPair As String In (objMenu("mnuMode") & "").Split("&"c)
                Dim arrKV() As String = strPair.Split("="c)
                If arrKV.Length > 1 AndAlso String.Equals(arrKV(0), parKey, StringComparison.OrdinalIgnoreCase) Then Return arrKV(1)
            Next
            Return ""
        End Function
    End Class
End Namespace
