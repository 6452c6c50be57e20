Namespace Global.ToolsFun
    ''' <summary>
    ''' Lenient string parsing and defaulting helpers.
    ''' </summary>
    Public Class StrFun
        ''' <summary>C 語言 atoi：取開頭的數字，無數字傳回 0</summary>
        Public Shared Function atoi(ByVal parStr As String) As Integer
            ' Leading spaces and one sign are allowed: " 42abc" gives 42, "-7x" gives -7 and "abc"
            ' gives 0. A digit run too large for Integer also gives 0.
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(parStr & "", "^\s*[-+]?\d+")
            Dim intVal As Integer
            If m.Success Then Integer.TryParse(m.Value, intVal)
            Return intVal
        End Function

        ''' <summary>空值時傳回預設值</summary>
        Public Shared Function GetDef(ByVal parValue As String, ByVal parDefault As String) As String
            If String.IsNullOrEmpty(parValue) Then Return parDefault
            Return parValue
        End Function
    End Class
End Namespace
