' Stand-in for Microsoft SQL Server: one TDS 7.4 session (what Mono's System.Data.SqlClient sends)
' served on a local PostgreSQL connection through Npgsql. No encryption, no MARS, no stored
' procedures other than sp_executesql.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Numerics
Imports NpgsqlTypes

''' <summary>
''' Run reads one whole client message at a time and dispatches it by packet type. Each handler
''' appends response tokens to the O buffer, and Flush sends that buffer as packets after every
''' request. Requests run one after another on a single PostgreSQL connection with at most one
''' transaction. So, unlike SQL Server, there is no transaction nesting, and an attention finds no
''' running request to cancel.
''' </summary>
Public Class TdsSession
    Private ReadOnly Client As TcpClient, S As NetworkStream
    Private Pg As NpgsqlConnection, Tx As NpgsqlTransaction, TxId As Long
    Private PacketSize As Integer = 4096, Casing As Dictionary(Of String, String)
    Private O As New MemoryStream
    Private Shared NextTx As Long
    ' PostgreSQL names an expression without alias after its function; SQL Server leaves it empty.
    Private Shared ReadOnly FnLabels As New HashSet(Of String) From {"coalesce", "count", "sum", "max", "min", "avg", "case", "tsql_int",
        "datepart", "substring", "left", "right", "ltrim", "rtrim", "upper", "lower", "charindex",
        "reverse", "nullif", "round", "abs", "getdate", "row_number", "replace", "convert_style"}
    ' Chinese_Taiwan_Stroke_CI_AS: LCID 0x0404 (code page 950), ignore case/kana/width.
    Private Shared ReadOnly Collation As Byte() = {&H4, &H4, &HD0, &H0, &H0}

    Sub New(c As TcpClient)
        Client = c : S = c.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                ' The reset-connection flag only rolls back an open transaction here, whereas SQL
                ' Server resets the whole session state, such as SET options and temporary tables.
                If (status And &H8) <> 0 AndAlso Tx IsNot Nothing Then Tx.Rollback() : Tx = Nothing
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Batch(msg)
                    Case &H3 : Rpc(msg)
                    Case &HE : TranManager(msg)
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                    Case Else : Throw New Exception("packet type " & type)
                End Select
                Flush()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.WriteLine("session: " & ex.ToString())
        Finally
            Try
                If Pg IsNot Nothing Then Pg.Dispose()
            Catch
            End Try
            Client.Close()
        End Try
    End Sub

    ' ---- packets ----
    Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim len = h(2) * 256 + h(3)
            Dim body = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = S.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Sub Flush()
        Dim data = O.ToArray(), pos = 0, id As Byte = 1
        O = New MemoryStream
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos), last = pos + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0}
            S.Write(h, 0, 8) : S.Write(data, pos, n)
            pos += n : id = CByte((id + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    ' ---- token writing ----
    Sub B(v As Integer)
        O.WriteByte(CByte(v And 255))
    End Sub
    Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Sub I32(v As Integer)
        O.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Sub I64(v As Long)
        O.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Sub Raw(a As Byte())
        O.Write(a, 0, a.Length)
    End Sub
    Sub BVarchar(s As String)
        B(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub EnvChange(type As Integer, newV As Byte(), oldV As Byte())
        B(&HE3) : U16(3 + newV.Length + oldV.Length) : B(type)
        B(newV.Length) : Raw(newV) : B(oldV.Length) : Raw(oldV)
    End Sub
    Sub EnvChangeStr(type As Integer, newV As String, oldV As String)
        B(&HE3) : U16(3 + 2 * (newV.Length + oldV.Length)) : B(type) : BVarchar(newV) : BVarchar(oldV)
    End Sub

    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Sub ErrorToken(number As Integer, msg As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim srv = "standin"
        B(&HAA) : U16(4 + 1 + 1 + 2 + 2 * msg.Length + 1 + 2 * srv.Length + 1 + 4)
        I32(number) : B(1) : B(16)
        U16(msg.Length) : Raw(Encoding.Unicode.GetBytes(msg)) : BVarchar(srv) : BVarchar("") : I32(1)
    End Sub

    ' ---- PRELOGIN / LOGIN7 ----
    Sub PreLogin()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS
        Dim opts = New(Byte, Byte())() {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim off = opts.Length * 5 + 1
        For Each op In opts
            B(op.Item1) : B(off >> 8) : B(off) : B(0) : B(op.Item2.Length) : off += op.Item2.Length
        Next
        B(&HFF)
        For Each op In opts : Raw(op.Item2) : Next
    End Sub

    Sub Login(m As Byte())
        PacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)))
        Pg = New NpgsqlConnection(Program.PgConn)
        Pg.Open()
        Casing = Program.DdlNames(Pg)
        ' Credentials and the requested database in the LOGIN7 record are never read, so every
        ' login succeeds and is told the database is "cash", while SQL Server authenticates the
        ' login and opens the requested database.
        EnvChangeStr(1, "cash", "master")
        EnvChange(7, Collation, New Byte() {})
        EnvChangeStr(4, PacketSize.ToString(), "4096")
        Dim prog = "SqlServerStandIn"
        B(&HAD) : U16(1 + 4 + 1 + 2 * prog.Length + 4) : B(1)
        Raw(New Byte() {&H74, 0, 0, 4}) : BVarchar(prog) : Raw(New Byte() {15, 0, 7, &HD0})
        Done(&HFD, 0, 0, 0)
    End Sub

    ' ---- requests ----
    Shared Function SkipHeaders(m As Byte()) As Integer
        ' The ALL_HEADERS block is skipped unread, so the transaction descriptor the client sends
        ' in it is ignored.
        Return BitConverter.ToInt32(m, 0)
    End Function

    Sub Batch(m As Byte())
        Dim p = SkipHeaders(m)
        Execute(Encoding.Unicode.GetString(m, p, m.Length - p), New Dictionary(Of String, NpgsqlParameter), False)
    End Sub

    Sub Rpc(m As Byte())
        Dim r As New TdsReader(m, SkipHeaders(m))
        Dim nameLen = r.U16()
        Dim proc As String
        If nameLen = &HFFFF Then proc = If(r.U16() = 10, "sp_executesql", "?") Else proc = r.Str(nameLen)
        r.U16() ' option flags
        Dim vals As New List(Of KeyValuePair(Of String, NpgsqlParameter)), outs As New List(Of String)
        While r.Pos < m.Length
            If m(r.Pos) = &H80 OrElse m(r.Pos) = &HFF Then Exit While ' a second RPC in the batch: not sent by SqlCommand
            Dim nm = r.Str(r.U8())
            If (r.U8() And 1) <> 0 Then outs.Add(nm)
            vals.Add(New KeyValuePair(Of String, NpgsqlParameter)(nm.ToLowerInvariant(), r.Param()))
        End While
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse vals.Count = 0 Then
            ErrorToken(2812, "Could not find stored procedure '" & proc & "'.") : Done(&HFE, 2, 0, 0) : Return
        End If
        Dim ps As New Dictionary(Of String, NpgsqlParameter)
        ' The second sp_executesql argument, the parameter declaration text, is dropped, so each
        ' parameter is typed only by its TYPE_INFO, while SQL Server types parameters by that
        ' declaration.
        For Each kv In vals.Skip(2) : ps(kv.Key) = kv.Value : Next
        Dim sql = CStr(vals(0).Value.Value)
        ' "SET @out = expr" (SqlTransaction.Save asks "set @out = @@trancount"): the value goes
        ' back as an output parameter.
        Dim asg = Text.RegularExpressions.Regex.Match(sql, "^\s*(?:set|select)\s+(@\w+)\s*=\s*(.+?)\s*;?\s*$",
            Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
        If outs.Count = 0 OrElse Not asg.Success Then
            Execute(sql, ps, True)
            Return
        End If
        Dim v As Object = Nothing
        If asg.Groups(2).Value.Trim().Equals("@@trancount", StringComparison.OrdinalIgnoreCase) Then
            ' @@TRANCOUNT is only ever 0 or 1 here; SQL Server counts each nested BEGIN
            ' TRANSACTION.
            v = If(Tx Is Nothing, 0, 1)
        Else
            Try
                Using c = MakeCommand(TSql.Translate("SELECT " & asg.Groups(2).Value)(0), ps)
                    v = c.ExecuteScalar()
                End Using
            Catch ex As Exception
                ErrorToken(50000, ex.Message) : Done(&HFE, 2, 0, 0) : Return
            End Try
        End If
        For Each op In outs
            Dim isInt = v Is Nothing OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Long
            B(&HAC) : U16(vals.FindIndex(Function(kv) kv.Key = op.ToLowerInvariant())) : BVarchar(op) : B(1) : I32(0) : U16(&H9)
            Dim mine = op.Equals(asg.Groups(1).Value, StringComparison.OrdinalIgnoreCase) AndAlso v IsNot Nothing AndAlso TypeOf v IsNot DBNull
            ' Integer values go back as a 4-byte INTN and any other value as nvarchar text,
            ' whatever type the parameter was declared with. Output parameters other than the
            ' assigned one come back NULL, where SQL Server returns their input value.
            If isInt OrElse Not mine Then
                B(&H26) : B(4)
                If mine Then B(4) : I32(CInt(v)) Else B(0)
            Else
                B(&HE7) : U16(8000) : Raw(Collation)
                Dim t = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                U16(t.Length) : Raw(t)
            End If
        Next
        B(&H79) : I32(0)
        Done(&HFE, 0, &HE0, 0)
    End Sub

    Sub TranManager(m As Byte())
        Dim r As New TdsReader(m, SkipHeaders(m))
        Dim kind = r.U16()
        Try
            Select Case kind
                Case 5 ' begin
                    Begin()
                Case 7, 8 ' commit, rollback
                    Dim name = r.Str(r.U8() \ 2) ' length in bytes here
                    Dim flags = If(r.Pos < m.Length, r.U8(), 0)
                    If kind = 8 AndAlso name <> "" Then
                        Tx.Rollback(name)
                    Else
                        If Tx IsNot Nothing Then
                            If kind = 7 Then Tx.Commit() Else Tx.Rollback()
                        End If
                        Tx = Nothing
                        EnvChange(If(kind = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(TxId))
                        If (flags And 1) <> 0 Then Begin()
                    End If
                Case 9 ' save
                    Tx.Save(r.Str(r.U8() \ 2))
                Case Else
                    Throw New NotSupportedException("transaction request " & kind)
            End Select
            Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            ' Any failure of a transaction request is reported as number 3902 whatever its cause,
            ' while SQL Server gives a number per cause.
            ErrorToken(3902, ex.Message) : Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Sub Begin()
        Tx = Pg.BeginTransaction()
        TxId = Threading.Interlocked.Increment(NextTx)
        EnvChange(8, BitConverter.GetBytes(TxId), New Byte() {})
    End Sub

    ''' <summary>Runs each statement of the T-SQL text; a result set per SELECT, DONE counts, and
    ''' on the first error an ERROR token (later statements are not run).</summary>
    Sub Execute(sql As String, ps As Dictionary(Of String, NpgsqlParameter), isRpc As Boolean)
        Dim doneTok = If(isRpc, &HFF, &HFD), failed = False
        Dim stmts As List(Of PgStatement)
        Try
            stmts = TSql.Translate(sql)
        Catch ex As Exception
            stmts = New List(Of PgStatement)
            ErrorToken(102, "Incorrect syntax: " & ex.Message) : failed = True
        End Try
        Program.Log(sql, stmts)
        For k = 0 To stmts.Count - 1
            ' The batch stops at its first failing statement; SQL Server goes on with the next
            ' statements after many statement-level errors, such as a duplicate key (2627).
            If failed Then Exit For
            Dim st = stmts(k), more = If(k < stmts.Count - 1 OrElse isRpc, 1, 0)
            If Tx IsNot Nothing Then Tx.Save("standin_stmt")
            Try
                Dim count As Long
                Using cmd = MakeCommand(st, ps)
                    Using rd = cmd.ExecuteReader()
                        If rd.FieldCount > 0 Then
                            count = WriteResult(rd, sql)
                        Else
                            count = Math.Max(0, rd.RecordsAffected)
                        End If
                    End Using
                End Using
                If Tx IsNot Nothing Then Tx.Release("standin_stmt")
                If st.Ddl.Count > 0 Then Program.SaveDdlNames(Pg, st.Ddl) : Casing = Program.DdlNames(Pg)
                Done(doneTok, more Or &H10, st.CurCmd, count)
            Catch ex As Exception
                If Tx IsNot Nothing Then
                    Try
                        Tx.Rollback("standin_stmt")
                    Catch
                    End Try
                End If
                ' Errors not mapped below get number 50000 rather than the SQL Server number for
                ' their cause.
                Dim num = 50000, msg = ex.Message
                Dim pe = TryCast(ex, PostgresException)
                If TypeOf ex Is TdsError Then num = CType(ex, TdsError).Number
                If pe IsNot Nothing Then
                    msg = pe.MessageText
                    Select Case pe.SqlState
                        Case "42P01"
                            Dim nm = Between(pe.MessageText, """"), cased As String = Nothing
                            If TSql.NameCasing(sql).TryGetValue(nm, cased) Then nm = cased
                            num = 208 : msg = "Invalid object name '" & nm & "'."
                        Case "42703" : num = 207 : msg = "Invalid column name '" & Between(pe.MessageText, """").Split("."c).Last() & "'."
                        Case "23505" : num = 2627
                        Case "23502" : num = 515
                        Case "22P02", "22007", "22008" : num = 245
                        Case "22012" : num = 8134
                        Case "22001" : num = 8152
                        Case "42601" : num = 102
                    End Select
                End If
                Console.WriteLine("error " & num & ": " & msg & " in: " & st.Sql.Replace(ChrW(1), "#"))
                ErrorToken(num, msg)
                Done(doneTok, more Or 2, st.CurCmd, 0)
                failed = True
            End Try
        Next
        If isRpc Then
            B(&H79) : I32(If(failed, 1, 0))
            Done(&HFE, If(failed, 2, 0), &HE0, 0)
        ElseIf stmts.Count = 0 AndAlso Not failed Then
            Done(&HFD, 0, 0, 0)
        ElseIf failed AndAlso stmts.Count = 0 Then
            Done(&HFD, 2, 0, 0)
        End If
    End Sub

    ''' <summary>The PostgreSQL command of a statement. Text values go in as literals, typed by each
    ''' place they are used (as T-SQL converts them); other values as typed parameters.</summary>
    Function MakeCommand(st As PgStatement, ps As Dictionary(Of String, NpgsqlParameter)) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand With {.Connection = Pg, .Transaction = Tx, .CommandTimeout = 0}
        cmd.CommandText = Text.RegularExpressions.Regex.Replace(st.Sql, ChrW(1) & "(\d+)" & ChrW(1),
            Function(mt)
                Dim nm = st.Params(CInt(mt.Groups(1).Value))
                If Not ps.ContainsKey(nm) Then Throw New TdsError(137, "Must declare the scalar variable """ & nm & """.")
                Dim src = ps(nm)
                If src.NpgsqlDbType = NpgsqlDbType.Unknown Then Return If(src.Value Is DBNull.Value, "NULL", "'" & CStr(src.Value).Replace("'", "''").Replace(ChrW(0), "") & "'")
                cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = src.NpgsqlDbType, .Value = src.Value})
                Return "$" & cmd.Parameters.Count
            End Function)
        Return cmd
    End Function

    Shared Function Between(s As String, q As String) As String
        Dim a = s.IndexOf(q), e = If(a >= 0, s.IndexOf(q, a + 1), -1)
        Return If(e > a, s.Substring(a + 1, e - a - 1), s)
    End Function

    ''' <summary>COLMETADATA and ROW tokens for one result; returns the row count.</summary>
    Function WriteResult(rd As NpgsqlDataReader, sql As String) As Long
        Dim n = rd.FieldCount, rows As New List(Of Object())
        While rd.Read()
            Dim v(n - 1) As Object
            rd.GetValues(v)
            rows.Add(v)
        End While
        Dim textCase = TSql.NameCasing(sql)
        Dim kinds(n - 1) As Char, scales(n - 1) As Integer
        B(&H81) : U16(n)
        For c = 0 To n - 1
            Dim t = rd.GetFieldType(c), k = "s"c, sc = 0
            If t Is GetType(Short) OrElse t Is GetType(Byte) Then
                k = "2"c
            ElseIf t Is GetType(Integer) Then
                k = "4"c
            ElseIf t Is GetType(Long) Then
                ' T-SQL COUNT/SUM of int give int: keep int while the values fit.
                k = If(rows.All(Function(r) TypeOf r(c) IsNot Long OrElse (CLng(r(c)) >= Integer.MinValue AndAlso CLng(r(c)) <= Integer.MaxValue)), "4"c, "8"c)
            ElseIf t Is GetType(Boolean) Then
                k = "b"c
            ElseIf t Is GetType(Single) OrElse t Is GetType(Double) Then
                k = "f"c
            ElseIf t Is GetType(Decimal) Then
                k = "d"c
                For Each r In rows
                    If TypeOf r(c) Is Decimal Then sc = Math.Max(sc, CInt((Decimal.GetBits(CDec(r(c)))(3) >> 16) And 255))
                Next
            ElseIf t Is GetType(DateTime) Then
                k = "t"c
            ElseIf t Is GetType(Byte()) Then
                k = "x"c
            End If
            kinds(c) = k : scales(c) = sc
            I32(0) : U16(&H9) ' user type; nullable, updatability unknown
            Select Case k
                Case "2"c, "4"c, "8"c : B(&H26) : B(If(k = "2"c, 2, If(k = "4"c, 4, 8)))
                Case "b"c : B(&H68) : B(1)
                ' Single columns are sent as 8-byte floats, where SQL Server sends real as a
                ' 4-byte FLTN.
                Case "f"c : B(&H6D) : B(8)
                ' Precision is always 38 and scale is the largest found in the rows, not the
                ' column's declared precision and scale as SQL Server sends them.
                Case "d"c : B(&H6A) : B(17) : B(38) : B(sc)
                Case "t"c : B(&H6F) : B(8)
                Case "x"c : B(&HA5) : U16(&HFFFF)
                ' Strings and every type not matched above, such as Guid, go out as nvarchar(max)
                ' text, where SQL Server would send uniqueidentifier for a Guid.
                Case Else : B(&HE7) : U16(&HFFFF) : Raw(Collation)
            End Select
            Dim name = rd.GetName(c), cased As String = Nothing
            If name = "?column?" OrElse (FnLabels.Contains(name) AndAlso Not TSql.Aliases(sql).Contains(name)) Then
                name = ""
            ElseIf textCase.TryGetValue(name, cased) OrElse Casing.TryGetValue(name, cased) Then
                name = cased
            End If
            BVarchar(name)
        Next
        For Each r In rows
            B(&HD1)
            For c = 0 To n - 1
                Dim v = r(c), isNull = v Is Nothing OrElse TypeOf v Is DBNull
                Select Case kinds(c)
                    Case "2"c : If isNull Then B(0) Else B(2) : U16(CInt(CShort(v)))
                    Case "4"c : If isNull Then B(0) Else B(4) : I32(CInt(v))
                    Case "8"c : If isNull Then B(0) Else B(8) : I64(CLng(v))
                    Case "b"c : If isNull Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
                    Case "f"c : If isNull Then B(0) Else B(8) : Raw(BitConverter.GetBytes(CDbl(v)))
                    Case "d"c
                        If isNull Then
                            B(0)
                        Else
                            Dim d = CDec(v), mag = BigInteger.Parse(Math.Abs(d).ToString("F" & scales(c), CultureInfo.InvariantCulture).Replace(".", ""))
                            Dim bytes(15) As Byte, mb = mag.ToByteArray()
                            Array.Copy(mb, bytes, Math.Min(16, mb.Length))
                            B(17) : B(If(d < 0, 0, 1)) : Raw(bytes)
                        End If
                    Case "t"c
                        If isNull Then
                            B(0)
                        Else
                            Dim d = CDate(v), days = (d.Date - New DateTime(1900, 1, 1)).Days
                            Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                            If ticks >= 25920000 Then days += 1 : ticks = 0
                            B(8) : I32(days) : I32(CInt(ticks))
                        End If
                    Case "x"c : Plp(If(isNull, Nothing, CType(v, Byte())))
                    Case Else
                        Plp(If(isNull, Nothing, Encoding.Unicode.GetBytes(If(TypeOf v Is DateTime, CDate(v).ToString("yyyy/MM/dd HH:mm:ss"), Convert.ToString(v, CultureInfo.InvariantCulture)))))
                End Select
            Next
        Next
        Return rows.Count
    End Function

    Sub Plp(a As Byte())
        If a Is Nothing Then I64(-1) : Return
        I64(a.Length)
        If a.Length > 0 Then I32(a.Length) : Raw(a)
        I32(0)
    End Sub
End Class

Public Class TdsError
    Inherits Exception
    Public Number As Integer
    Sub New(n As Integer, msg As String)
        MyBase.New(msg) : Number = n
    End Sub
End Class

''' <summary>Reads the parts of a request: lengths, strings and typed RPC parameter values.</summary>
Public Class TdsReader
    ReadOnly M As Byte()
    Public Pos As Integer
    Sub New(m As Byte(), p As Integer)
        Me.M = m : Pos = p
    End Sub
    Function U8() As Integer
        Pos += 1 : Return M(Pos - 1)
    End Function
    Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(M, Pos - 2)
    End Function
    Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(M, Pos - 4)
    End Function
    Function Bytes(n As Integer) As Byte()
        Dim a(n - 1) As Byte
        Array.Copy(M, Pos, a, 0, n) : Pos += n
        Return a
    End Function
    Function Str(chars As Integer) As String
        Pos += 2 * chars : Return Encoding.Unicode.GetString(M, Pos - 2 * chars, 2 * chars)
    End Function

    Function PlpBytes() As Byte()
        Dim total = BitConverter.ToUInt64(M, Pos) : Pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(M, Pos, n) : Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>TYPE_INFO and value of one RPC parameter, as an Npgsql parameter (strings go as
    ''' PostgreSQL "unknown", so that PostgreSQL converts them as T-SQL would).</summary>
    Function Param() As NpgsqlParameter
        Dim t = U8(), len = -1, scale = 0, coll As Byte() = Nothing, plp = False
        Dim p As New NpgsqlParameter
        ' Parameter types outside these lists, such as uniqueidentifier, varbinary or date, throw
        ' NotSupportedException, which Run logs before closing the connection; SQL Server accepts
        ' them.
        Dim fixedLen As New Dictionary(Of Integer, Integer) From {{&H30, 1}, {&H32, 1}, {&H34, 2}, {&H38, 4}, {&H7F, 8}, {&H3B, 4}, {&H3E, 8}, {&H3D, 8}, {&H3A, 4}, {&H3C, 8}, {&H7A, 4}}
        Dim tt = t
        Select Case t
            Case &H30, &H32, &H34, &H38, &H7F, &H3B, &H3E, &H3D, &H3A, &H3C, &H7A
                len = fixedLen(t)
                tt = If(t = &H32, &H68, If(t = &H3B OrElse t = &H3E, &H6D, If(t = &H3D OrElse t = &H3A, &H6F, If(t = &H3C OrElse t = &H7A, &H6E, &H26))))
            Case &H26, &H68, &H6D, &H6E, &H6F
                U8() : len = U8()
            Case &H6A, &H6C
                U8() : U8() : scale = U8() : len = U8()
            Case &HA7, &HAF, &HE7, &HEF
                Dim ml = U16()
                coll = Bytes(5)
                plp = ml = &HFFFF
            Case Else
                Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
        End Select
        Dim data As Byte()
        If plp Then
            data = PlpBytes()
        ElseIf t = &HA7 OrElse t = &HAF OrElse t = &HE7 OrElse t = &HEF Then
            Dim n = U16() : data = If(n = &HFFFF, Nothing, Bytes(n))
        Else
            data = If(len = 0, Nothing, Bytes(len))
        End If
        Select Case tt
            Case &HA7, &HAF, &HE7, &HEF
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                If data IsNot Nothing Then
                    If tt = &HE7 OrElse tt = &HEF Then
                        p.Value = Encoding.Unicode.GetString(data)
                    Else
                        p.Value = Encoding.GetEncoding(New CultureInfo(coll(0) Or (CInt(coll(1)) << 8) Or ((CInt(coll(2)) And 15) << 16)).TextInfo.ANSICodePage).GetString(data)
                    End If
                End If
            Case &H26
                p.NpgsqlDbType = If(len = 8, NpgsqlDbType.Bigint, If(len = 4, NpgsqlDbType.Integer, NpgsqlDbType.Smallint))
                If data IsNot Nothing Then p.Value = If(len = 8, BitConverter.ToInt64(data, 0), If(len = 4, CObj(BitConverter.ToInt32(data, 0)), CObj(If(len = 2, BitConverter.ToInt16(data, 0), CShort(data(0))))))
            Case &H68
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                If data IsNot Nothing Then p.Value = If(data(0) <> 0, "1", "0")
            Case &H6D
                p.NpgsqlDbType = NpgsqlDbType.Double
                If data IsNot Nothing Then p.Value = If(len = 8, BitConverter.ToDouble(data, 0), CDbl(BitConverter.ToSingle(data, 0)))
            Case &H6E
                p.NpgsqlDbType = NpgsqlDbType.Numeric
                If data IsNot Nothing Then p.Value = If(len = 8, CDec((CLng(BitConverter.ToInt32(data, 0)) << 32) Or BitConverter.ToUInt32(data, 4)), CDec(BitConverter.ToInt32(data, 0))) / 10000D
            Case &H6A, &H6C
                p.NpgsqlDbType = NpgsqlDbType.Numeric
                If data IsNot Nothing Then
                    Dim mag As New BigInteger(data.Skip(1).Concat({CByte(0)}).ToArray())
                    p.Value = CDec(mag) / CDec(BigInteger.Pow(10, scale)) * If(data(0) = 0, -1D, 1D)
                End If
            Case &H6F
                p.NpgsqlDbType = NpgsqlDbType.Timestamp
                If data IsNot Nothing Then
                    p.Value = If(len = 8, New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3)),
                                 New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2)))
                End If
        End Select
        If p.Value Is Nothing Then p.Value = DBNull.Value
        Return p
    End Function
End Class
