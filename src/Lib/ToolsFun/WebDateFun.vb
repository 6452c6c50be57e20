Namespace Global.ToolsFun
    ''' <summary>
    ''' Normalizes typed dates, ROC or Gregorian, with or without separators, into Gregorian
    ''' "yyyy/MM/dd" text, and returns Nothing for anything that is not a real calendar date.
    ''' </summary>
    Public Class WebDateFun
        ''' <summary>民國日期文字（112/01/07、1120107）或西元 yyyy/MM/dd 轉為西元 "yyyy/MM/dd"；空白或錯誤傳回 Nothing</summary>
        Public Shared Function StrToDate(ByVal parDate As String, Optional ByVal parMode As Integer = 0) As String
            Dim strDate As String = (parDate & "").Trim.Replace("-", "/")
            Dim arrPart() As String = strDate.Split("/"c)
            If arrPart.Length = 1 AndAlso (strDate.Length = 6 OrElse strDate.Length = 7) Then
                ' Six or seven digits are split from the right: "1120107" gives 112, 01, 07, and
                ' "991231" gives 99, 12, 31.
                arrPart = New String() {strDate.Substring(0, strDate.Length - 4), strDate.Substring(strDate.Length - 4, 2), strDate.Substring(strDate.Length - 2)}
            ElseIf arrPart.Length = 1 AndAlso strDate.Length = 8 Then
                arrPart = New String() {strDate.Substring(0, 4), strDate.Substring(4, 2), strDate.Substring(6)}
            End If
            Dim intY, intM, intD As Integer
            If arrPart.Length <> 3 OrElse Not Integer.TryParse(arrPart(0), intY) OrElse Not Integer.TryParse(arrPart(1), intM) _
                OrElse Not Integer.TryParse(arrPart(2), intD) Then Return Nothing
            ' A year written with fewer than four digits is ROC, so 112 becomes 2023.
            If arrPart(0).Length < 4 Then intY += 1911
            ' This check runs before New Date, so 112/02/30 returns Nothing instead of throwing.
            If intY < 1 OrElse intY > 9999 OrElse intM < 1 OrElse intM > 12 OrElse intD < 1 OrElse intD > Date.DaysInMonth(intY, intM) Then Return Nothing
            Return New Date(intY, intM, intD).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
