Namespace Global.MyLibrary
    ''' <summary>
    ''' Turns text into numbers, dates and fixed-width fields without throwing. Failed parses fall
    ''' back to 0 or DateTime.MinValue, GetYMD builds on GetDateTime, and FixLengthByBytes measures
    ''' width in Big5 (code page 950) bytes.
    ''' </summary>
    Public Class StringExt
        ''' <summary>轉整數，空白或錯誤傳回 0</summary>
        Public Shared Function GetInt(ByVal parStr As String) As Integer
            Dim intVal As Integer
            ' TryParse leaves 0 for Nothing, blank, non-numeric or out-of-range text.
            Integer.TryParse(parStr, intVal)
            Return intVal
        End Function

        ''' <summary>轉日期，錯誤傳回 DateTime.MinValue</summary>
        Public Shared Function GetDateTime(ByVal parStr As String) As DateTime
            Dim dteVal As DateTime
            DateTime.TryParse(parStr, dteVal)
            Return dteVal
        End Function

        ''' <summary>重複字串 parCount 次</summary>
        Public Shared Function Replicate(ByVal parStr As String, ByVal parCount As Integer) As String
            Return String.Concat(Enumerable.Repeat(parStr, parCount))
        End Function

        ''' <summary>轉金額並四捨五入至 parDigits 位，錯誤傳回 0</summary>
        Public Shared Function GetDecimal(ByVal parStr As String, ByVal parDigits As Integer) As Decimal
            Dim decVal As Decimal
            Decimal.TryParse(parStr, decVal)
            ' AwayFromZero: 2.345 with 2 digits gives 2.35, where the default banker's rounding
            ' gives 2.34.
            Return Math.Round(decVal, parDigits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>依 Big5 位元組數截斷或補足為固定長度；parAlignRight 時靠右（左補字元）</summary>
        Public Shared Function FixLengthByBytes(ByVal parStr As String, ByVal parByteLength As Integer, ByVal parAlignRight As Boolean, ByVal parFill As Char) As String
            Dim big5 As Text.Encoding = Text.Encoding.GetEncoding(950)
            Dim sb As New Text.StringBuilder
            Dim intBytes As Integer = 0
            ' Appending "" turns Nothing into empty text, so the result is made only of fill
            ' characters.
            For Each c As Char In parStr & ""
                Dim intLen As Integer = big5.GetByteCount(c.ToString)
                ' Only whole characters are taken, so a two-byte Big5 character is never cut: at 5
                ' bytes, "AB中文" keeps "AB中" (4 bytes) and pads one fill character.
                If intBytes + intLen > parByteLength Then Exit For
                sb.Append(c)
                intBytes += intLen
            Next
            Dim strPad As String = New String(parFill, Math.Max(0, parByteLength - intBytes))
            If parAlignRight Then Return strPad & sb.ToString
            Return sb.ToString & strPad
        End Function

        ''' <summary>西元日期文字拆為民國年與西元年月日</summary>
        Public Shared Function GetYMD(ByVal parStr As String) As ObjectExt.YMD
            Dim dte As DateTime = GetDateTime(parStr)
            Dim result As New ObjectExt.YMD
            ' The ROC year is the Gregorian year minus 1911, so 2023 gives "112". Unparsable text
            ' arrives as MinValue, year 1, which gives "-1910".
            result.YYY = (dte.Year - 1911).ToString("000")
            result.DD = dte.Day.ToString("00")
            result.DateInfo.MM = dte.Month.ToString("00")
            result.DateInfo.yyyy = dte.Year.ToString("0000")
            Return result
        End Function
    End Class
End Namespace
