Namespace Global.MyLibrary
    ''' <summary>
    ''' Plain data holders that StringExt.GetYMD fills: a Republic of China year and day, plus the
    ''' Gregorian year and month in DateInfo.
    ''' </summary>
    Public Class ObjectExt
        ''' <summary>民國年（YYY）、日（DD），及西元年月（DateInfo.yyyy、DateInfo.MM）</summary>
        Public Class YMD
            Public YYY As String
            Public DD As String
            Public DateInfo As New WDate
        End Class

        ''' <summary>西元年、月</summary>
        Public Class WDate
            Public yyyy As String
            Public MM As String
        End Class
    End Class
End Namespace
