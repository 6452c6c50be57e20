Namespace Global.DB.Base.BIZ
    Public Class BaseBiz
        ''' <summary>西元日期（文字）轉民國 "yyy/MM/dd"；空白或非日期傳回 ""</summary>
        Public Shared Function WDateToCDate(ByVal parDate As String) As String
            Dim dte As Date
            ' TryParse follows the current culture.
            If Not Date.TryParse(parDate, dte) Then Return ""
            ' The year is offset by 1911 and zero-padded to three digits: 2024-03-05 gives
            ' 113/03/05, and 1999-12-31 gives 088/12/31.
            Return (dte.Year - 1911).ToString("000") & "/" & dte.ToString("MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
