' Stand-in for Microsoft SQL Server (TDS listener that runs requests on local PostgreSQL).
' This file rewrites the T-SQL this project sends into PostgreSQL SQL. It covers only the forms
' the project uses; everything else is passed through for PostgreSQL to take or refuse.

''' <summary>One lexical token. Kinds: W word, S string, Q [quoted] name, P @param, V @@var,
''' N number, O operator, C comment, _ white space.</summary>
Public Class Tok
    Public K As Char, T As String
    Sub New(k As Char, t As String)
        Me.K = k : Me.T = t
    End Sub
    Function Eq(ParamArray words As String()) As Boolean
        Return (K = "W"c OrElse K = "O"c) AndAlso words.Any(Function(w) String.Equals(w, T, StringComparison.OrdinalIgnoreCase))
    End Function
    Function Sig() As Boolean
        Return K <> "_"c AndAlso K <> "C"c
    End Function
End Class

''' <summary>One PostgreSQL statement made from the T-SQL: its text (parameter i written as
''' ChrW(1) i ChrW(1)), the T-SQL parameter names, the SQL Server command kind for the DONE token,
''' and the names a CREATE TABLE wrote.</summary>
Public Class PgStatement
    Public Sql As String, Params As New List(Of String), CurCmd As Integer, Ddl As New List(Of String)
End Class

Public Module TSql
    ''' <summary>Names seen in the text, lower case to the casing written (result column names):
    ''' aliases after AS first, then the first place a name is written.</summary>
    Public Function NameCasing(sql As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String), toks = Lex(sql).Where(Function(q) q.Sig()).ToList()
        For pass = 0 To 1
            For i = 0 To toks.Count - 1
                Dim t = toks(i)
                If (t.K = "W"c OrElse t.K = "Q"c) AndAlso Not d.ContainsKey(t.T.ToLowerInvariant()) AndAlso
                   (pass = 1 OrElse (i > 0 AndAlso toks(i - 1).Eq("AS"))) Then d(t.T.ToLowerInvariant()) = t.T
            Next
        Next
        Return d
    End Function

    ''' <summary>Lower-case names written after AS (aliases).</summary>
    Public Function Aliases(sql As String) As HashSet(Of String)
        Dim toks = Lex(sql).Where(Function(q) q.Sig()).ToList(), r As New HashSet(Of String)
        For i = 1 To toks.Count - 1
            If toks(i - 1).Eq("AS") Then r.Add(toks(i).T.ToLowerInvariant())
        Next
        Return r
    End Function

    Public Function Lex(s As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = s.Length
        While i < n
            Dim c = s(i), j = i + 1, k = "O"c
            If Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(s(j)) : j += 1 : End While
                k = "_"c
            ElseIf c = "-"c AndAlso j < n AndAlso s(j) = "-"c Then
                j = s.IndexOf(ChrW(10), i) : If j < 0 Then j = n
                k = "C"c
            ElseIf c = "/"c AndAlso j < n AndAlso s(j) = "*"c Then
                j = s.IndexOf("*/", i + 2) : j = If(j < 0, n, j + 2)
                k = "C"c
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso s(j) = "'"c) Then
                If c <> "'"c Then i += 1 : j += 1 ' N'..' is a plain string in PostgreSQL
                Do
                    While j < n AndAlso s(j) <> "'"c : j += 1 : End While
                    j += 1
                    If j < n AndAlso s(j) = "'"c Then j += 1 Else Exit Do
                Loop
                k = "S"c
            ElseIf c = "["c OrElse c = """"c Then
                Dim e = s.IndexOf(If(c = "["c, "]"c, """"c), j) : If e < 0 Then e = n - 1
                r.Add(New Tok("Q"c, s.Substring(j, e - j))) : i = e + 1 : Continue While
            ElseIf c = "@"c Then
                k = If(j < n AndAlso s(j) = "@"c, "V"c, "P"c)
                If k = "V"c Then j += 1
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "#"c OrElse s(j) = "@"c) : j += 1 : End While
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(s(j))) Then
                While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                k = "N"c
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "#"c OrElse s(j) = "$"c) : j += 1 : End While
                k = "W"c
            ElseIf j < n AndAlso "<>!=|:".Contains(c) AndAlso "<>=|:".Contains(s(j)) Then
                j += 1
            End If
            r.Add(New Tok(k, s.Substring(i, j - i))) : i = j
        End While
        Return r
    End Function

    ''' <summary>Splits on GO lines (scripts), then statements, and rewrites each one.</summary>
    Public Function Translate(tsql As String) As List(Of PgStatement)
        Dim res As New List(Of PgStatement)
        For Each st In SplitStatements(Lex(tsql))
            Dim first = st.FirstOrDefault(Function(t) t.Sig())
            If first Is Nothing Then Continue For
            ' Session settings of SQL Server that PostgreSQL does not need.
            If first.Eq("SET", "USE", "PRINT", "GO") Then Continue For
            Dim p As New PgStatement
            Dim toks = Rewrite(st)
            If first.Eq("CREATE", "ALTER") Then toks = Ddl(toks, p.Ddl)
            If first.Eq("UPDATE") Then toks = UpdateFrom(toks)
            toks = TopToLimit(toks)
            Dim sb As New StringBuilder
            For Each t In toks
                Select Case t.K
                    Case "Q"c : sb.Append(""""c).Append(t.T.ToLowerInvariant()).Append(""""c)
                    Case "P"c
                        Dim nm = t.T.ToLowerInvariant(), ix = p.Params.IndexOf(nm)
                        If ix < 0 Then p.Params.Add(nm) : ix = p.Params.Count - 1
                        sb.Append(ChrW(1)).Append(ix).Append(ChrW(1)) ' filled in by the caller
                    Case Else : sb.Append(t.T)
                End Select
            Next
            p.Sql = sb.ToString()
            p.CurCmd = If(first.Eq("SELECT", "WITH"), &HC1, If(first.Eq("INSERT"), &HC3, If(first.Eq("DELETE"), &HC4, If(first.Eq("UPDATE"), &HC5, 0))))
            res.Add(p)
        Next
        Return res
    End Function

    ''' <summary>T-SQL needs no ';' between statements: split before a keyword that starts one.</summary>
    Function SplitStatements(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        Dim firstW As Tok = Nothing, prev As Tok = Nothing, sawValues = False
        For Each t In toks
            If t.Eq("(") Then depth += 1
            If t.Eq(")") Then depth -= 1
            Dim cut = False
            If depth = 0 AndAlso t.Sig() AndAlso firstW IsNot Nothing Then
                If t.Eq(";") Then
                    res.Add(cur) : cur = New List(Of Tok) : firstW = Nothing : prev = Nothing : Continue For
                End If
                If t.Eq("VALUES") Then sawValues = True
                If t.Eq("INSERT", "CREATE", "DROP", "ALTER", "TRUNCATE", "DECLARE", "USE", "PRINT") Then cut = True
                If t.Eq("UPDATE", "DELETE") AndAlso Not prev.Eq("ON", "FOR") Then cut = True
                If t.Eq("SET") AndAlso Not firstW.Eq("UPDATE") Then cut = True
                If t.Eq("SELECT") AndAlso Not prev.Eq("UNION", "ALL", "EXCEPT", "INTERSECT", "AS") AndAlso Not firstW.Eq("WITH") _
                    AndAlso Not (firstW.Eq("INSERT") AndAlso Not sawValues) AndAlso Not firstW.Eq("CREATE", "ALTER") Then cut = True
                If cut Then res.Add(cur) : cur = New List(Of Tok) : firstW = Nothing : sawValues = False
            End If
            If t.Sig() Then
                If firstW Is Nothing Then firstW = t
                prev = t
            End If
            cur.Add(t)
        Next
        res.Add(cur)
        Return res
    End Function

    ''' <summary>Index of the next significant token at or after i (toks.Count if none).</summary>
    Function NextSig(toks As List(Of Tok), i As Integer) As Integer
        While i < toks.Count AndAlso Not toks(i).Sig() : i += 1 : End While
        Return i
    End Function

    ''' <summary>Index of the ')' closing the '(' at i.</summary>
    Function Closing(toks As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To toks.Count - 1
            If toks(j).Eq("(") Then d += 1
            If toks(j).Eq(")") Then d -= 1 : If d = 0 Then Return j
        Next
        Return toks.Count - 1
    End Function

    ''' <summary>Splits the tokens between '(' at a and ')' at b on top-level commas.</summary>
    Function Args(toks As List(Of Tok), a As Integer, b As Integer) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)) From {New List(Of Tok)}, d = 0
        For j = a + 1 To b - 1
            If toks(j).Eq("(") Then d += 1
            If toks(j).Eq(")") Then d -= 1
            If d = 0 AndAlso toks(j).Eq(",") Then res.Add(New List(Of Tok)) Else res.Last().Add(toks(j))
        Next
        Return res
    End Function

    Function W(s As String) As Tok
        Return New Tok("W"c, s)
    End Function

    ''' <summary>Function and type forms: LIKE, ISNULL, CONVERT, datepart units.</summary>
    Function Rewrite(toks As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0
        While i < toks.Count
            Dim t = toks(i), nx = NextSig(toks, i + 1)
            Dim call_ = t.K = "W"c AndAlso nx < toks.Count AndAlso toks(nx).Eq("(")
            If t.K = "W"c AndAlso t.Eq("LIKE") Then
                r.Add(W("ILIKE")) : i += 1 : Continue While ' a CI collation compares without case
            End If
            If call_ AndAlso t.Eq("ISNULL") Then
                r.Add(W("coalesce")) : i += 1 : Continue While
            End If
            If call_ AndAlso t.Eq("DATEPART") Then
                Dim u = NextSig(toks, nx + 1)
                r.Add(t) : r.Add(toks(nx)) : r.Add(New Tok("S"c, "'" & toks(u).T.ToLowerInvariant() & "'"))
                i = u + 1 : Continue While
            End If
            If call_ AndAlso t.Eq("CONVERT") Then
                Dim e = Closing(toks, nx), a = Args(toks, nx, e)
                Dim ty = MapType(a(0)), x = Rewrite(a(1))
                Dim tyS = String.Concat(ty.Select(Function(q) q.T)).Trim().ToLowerInvariant()
                If a.Count > 2 AndAlso (tyS.StartsWith("varchar") OrElse tyS.StartsWith("char") OrElse tyS = "text") Then
                    x = New List(Of Tok) From {W("convert_style"), W("(")}.Concat(x).Concat({W(",")}).Concat(a(2)).Concat({W(")")}).ToList()
                End If
                If tyS = "int" OrElse tyS = "integer" Then
                    r.Add(W("tsql_int")) : r.Add(W("(")) : r.AddRange(x) : r.Add(W(")"))
                Else
                    r.Add(W("CAST")) : r.Add(W("(")) : r.AddRange(x) : r.Add(W(" AS ")) : r.AddRange(ty) : r.Add(W(")"))
                End If
                i = e + 1 : Continue While
            End If
            r.Add(t) : i += 1
        End While
        Return r
    End Function

    ''' <summary>SQL Server type names to PostgreSQL ones (for CREATE TABLE, CONVERT).</summary>
    Function MapType(ty As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)(ty.Where(Function(q) q.Sig()).Select(Function(q) If(q.K = "Q"c, W(q.T), q)))
        If r.Count = 0 Then Return r
        Dim m As String = Nothing
        Select Case r(0).T.ToLowerInvariant()
            Case "nvarchar", "varchar" : m = "varchar"
            Case "datetime" : m = "timestamp(3)"
        End Select
        If m IsNot Nothing Then
            r(0) = W(m)
            If m.Contains("("c) Then
                If r.Count > 1 AndAlso r(1).Eq("(") Then r.RemoveRange(1, Closing(r, 1))
            End If
        End If
        Return r
    End Function

    ''' <summary>SELECT TOP n → LIMIT n at the end of that SELECT (its parenthesis or statement).</summary>
    Function TopToLimit(toks As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok), pend As New Stack(Of KeyValuePair(Of Integer, List(Of Tok))), depth = 0, i = 0
        Dim flush = Sub(d As Integer)
                        While pend.Count > 0 AndAlso pend.Peek().Key >= d
                            r.Add(W(" LIMIT ")) : r.AddRange(pend.Pop().Value) : r.Add(W(" "))
                        End While
                    End Sub
        While i < toks.Count
            Dim t = toks(i)
            If t.Eq(")") Then flush(depth) : depth -= 1
            If t.Eq("(") Then depth += 1
            r.Add(t) : i += 1
            If t.Eq("SELECT") Then
                Dim j = NextSig(toks, i)
                If j < toks.Count AndAlso toks(j).Eq("DISTINCT", "ALL") Then r.AddRange(toks.GetRange(i, j - i + 1)) : i = j + 1 : j = NextSig(toks, i)
                If j < toks.Count AndAlso toks(j).Eq("TOP") Then
                    Dim v = NextSig(toks, j + 1), e = v
                    If toks(v).Eq("(") Then e = Closing(toks, v)
                    pend.Push(New KeyValuePair(Of Integer, List(Of Tok))(depth, toks.GetRange(v, e - v + 1)))
                    i = e + 1
                End If
            End If
        End While
        flush(0)
        Return r
    End Function

    ''' <summary>One item of a FROM list: join words before it, table, alias, ON condition.</summary>
    Class FromItem
        Public Join As New List(Of Tok), Table As Tok, [Alias] As Tok, Body As New List(Of Tok), OnCond As New List(Of Tok)
    End Class

    ''' <summary>T-SQL "UPDATE t SET … FROM a JOIN t x ON c WHERE w" updates x. PostgreSQL would
    ''' join t a second time, so t is taken out of FROM as the target (alias kept), and its ON
    ''' condition goes into WHERE.</summary>
    Function UpdateFrom(toks As List(Of Tok)) As List(Of Tok)
        ' top-level positions of the clauses
        Dim depth = 0, pSet = -1, pFrom = -1, pWhere = -1
        For j = 0 To toks.Count - 1
            If toks(j).Eq("(") Then depth += 1
            If toks(j).Eq(")") Then depth -= 1
            If depth <> 0 Then Continue For
            If toks(j).Eq("SET") AndAlso pSet < 0 Then pSet = j
            If toks(j).Eq("FROM") AndAlso pFrom < 0 Then pFrom = j
            If toks(j).Eq("WHERE") AndAlso pWhere < 0 Then pWhere = j
        Next
        Dim first = NextSig(toks, 0)
        Dim targetAt = NextSig(toks, first + 1)
        If pSet < 0 OrElse pFrom < 0 OrElse pFrom < pSet Then Return toks
        Dim target = toks(targetAt)
        Dim fromEnd = If(pWhere > pFrom, pWhere, toks.Count)
        ' parse FROM items
        Dim items As New List(Of FromItem), it As New FromItem, inOn = False
        depth = 0
        For j = pFrom + 1 To fromEnd - 1
            Dim t = toks(j)
            If depth = 0 AndAlso (t.Eq(",") OrElse (t.Eq("JOIN") AndAlso (it.Table IsNot Nothing))) OrElse
               (depth = 0 AndAlso t.Eq("INNER", "LEFT", "RIGHT", "FULL", "CROSS") AndAlso it.Table IsNot Nothing) Then
                items.Add(it) : it = New FromItem : inOn = False
            End If
            If t.Eq("(") Then depth += 1
            If t.Eq(")") Then depth -= 1
            If depth = 0 AndAlso t.Eq("ON") AndAlso Not inOn Then inOn = True : Continue For
            If inOn Then it.OnCond.Add(t) : Continue For
            If Not t.Sig() Then Continue For
            If it.Table Is Nothing AndAlso (t.Eq("INNER", "JOIN", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", ",")) Then it.Join.Add(t) : Continue For
            If it.Table Is Nothing Then
                it.Table = t
            ElseIf t.Eq("AS") Then
            ElseIf it.Alias Is Nothing AndAlso (t.K = "W"c OrElse t.K = "Q"c) Then
                it.Alias = t
            Else
                it.Body.Add(t)
            End If
        Next
        items.Add(it)
        Dim nm = Function(q As Tok) If(q Is Nothing, "", q.T.ToLowerInvariant())
        Dim hit = items.FirstOrDefault(Function(f) nm(f.Alias) = nm(target))
        If hit Is Nothing Then
            Dim byName = items.Where(Function(f) nm(f.Table) = nm(target)).ToList()
            If byName.Count = 1 Then hit = byName(0)
        End If
        If hit Is Nothing OrElse hit.Body.Count > 0 OrElse (hit.Join.Count > 0 AndAlso Not hit.Join.All(Function(q) q.Eq("JOIN", "INNER"))) Then Return toks
        Dim idx = items.IndexOf(hit)
        Dim conds As New List(Of List(Of Tok))
        If hit.OnCond.Count > 0 Then conds.Add(hit.OnCond)
        items.RemoveAt(idx)
        If idx = 0 AndAlso items.Count > 0 Then
            ' the next item becomes the first: its join words go, its ON condition moves to WHERE
            If items(0).Join.Any(Function(q) q.Eq("LEFT", "RIGHT", "FULL")) Then Return toks
            items(0).Join.Clear()
            If items(0).OnCond.Count > 0 Then conds.Add(items(0).OnCond) : items(0).OnCond = New List(Of Tok)
        End If
        If pWhere > pFrom Then conds.Add(toks.GetRange(pWhere + 1, toks.Count - pWhere - 1))
        Dim r As New List(Of Tok)
        Dim alias_ = If(hit.Alias, hit.Table)
        r.AddRange(toks.GetRange(0, targetAt)) : r.Add(hit.Table) : r.Add(W(" AS ")) : r.Add(alias_) : r.Add(W(" "))
        ' SET targets may not be qualified in PostgreSQL: "SET x.col =" → "SET col ="
        Dim setToks = toks.GetRange(pSet, pFrom - pSet), d2 = 0, startItem = True
        For j = 0 To setToks.Count - 1
            Dim t = setToks(j)
            If t.Eq("(") Then d2 += 1
            If t.Eq(")") Then d2 -= 1
            If startItem AndAlso t.Sig() AndAlso Not t.Eq("SET") Then
                Dim a = NextSig(setToks, j + 1)
                If a < setToks.Count AndAlso setToks(a).Eq(".") Then setToks.RemoveRange(j, NextSig(setToks, a + 1) - j)
                startItem = False
            End If
            If d2 = 0 AndAlso t.Eq(",") Then startItem = True
        Next
        r.AddRange(setToks)
        If items.Count > 0 Then
            r.Add(W(" FROM "))
            For Each f In items
                r.Add(W(" ")) : r.AddRange(f.Join) : r.Add(W(" ")) : r.Add(f.Table) : r.Add(W(" "))
                If f.Alias IsNot Nothing Then r.Add(f.Alias)
                If f.OnCond.Count > 0 Then r.Add(W(" ON ")) : r.AddRange(f.OnCond)
            Next
        End If
        If conds.Count > 0 Then
            r.Add(W(" WHERE "))
            For q = 0 To conds.Count - 1
                If q > 0 Then r.Add(W(" AND "))
                r.Add(W("(")) : r.AddRange(conds(q)) : r.Add(W(ChrW(10) & ")"))
            Next
        End If
        Return r
    End Function

    ''' <summary>CREATE/ALTER TABLE: column types, ASC/DESC in keys, ON [PRIMARY].
    ''' Column names are kept for the result-name casing (table standin_names).</summary>
    Function Ddl(toks As List(Of Tok), Names As List(Of String)) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim sigs = toks.Where(Function(q) q.Sig()).ToList()
        If Not (sigs.Count > 2 AndAlso sigs(1).Eq("TABLE")) Then Return toks
        Dim open = toks.FindIndex(Function(q) q.Eq("("))
        If open < 0 OrElse Not sigs(0).Eq("CREATE") Then Return toks
        Dim close = Closing(toks, open)
        r.AddRange(toks.GetRange(0, open + 1))
        Dim first = True
        For Each item In Args(toks, open, close)
            If Not first Then r.Add(W(","))
            first = False
            Dim s = item.Where(Function(q) q.Sig()).ToList()
            If s.Count = 0 Then Continue For
            Dim j = 0
            If Not s(0).Eq("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
                Names.Add(s(0).T)
                r.Add(W(ChrW(10) & "  ")) : r.Add(s(0)) : r.Add(W(" "))
                Dim tyEnd = 2
                If s.Count > 2 AndAlso s(2).Eq("(") Then tyEnd = Closing(s, 2) + 1
                r.AddRange(MapType(s.GetRange(1, tyEnd - 1)))
                j = tyEnd
            End If
            While j < s.Count
                Dim t = s(j)
                If Not t.Eq("ASC", "DESC") Then r.Add(W(" ")) : r.Add(t)
                j += 1
            End While
        Next
        r.Add(W(ChrW(10) & ")"))
        Names.Add(sigs(2).T)
        Return r ' what follows the column list (ON [PRIMARY], TEXTIMAGE_ON …) is dropped
    End Function
End Module
