' Stand-in for Microsoft SQL Server: listens for TDS on 127.0.0.1 (port 1433)
' and runs each request on local PostgreSQL (database cash) through Npgsql, rewriting the T-SQL
' this project sends (TSql.vb).
'   SqlServerStandIn                  serve (creates the T-SQL helper functions first)
'   SqlServerStandIn --apply FILE...  run T-SQL script files (batches split on GO lines) directly
'                                      on PostgreSQL, after creating the helper functions
' Settings: PG_CONN (Npgsql connection string), STANDIN_LOG=1 (print each request).
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Module Program
    Public PgConn As String = If(Environment.GetEnvironmentVariable("PG_CONN"),
        "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres;Database=cash;Maximum Pool Size=280;Include Error Detail=true")
    ReadOnly Logging As Boolean = Environment.GetEnvironmentVariable("STANDIN_LOG") = "1"

    Function Main(args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Using cn As New NpgsqlConnection(PgConn)
            cn.Open()
            Setup(cn)
            If args.Length > 0 AndAlso args(0) = "--apply" Then
                For Each f In args.Skip(1)
                    If Not Apply(cn, f) Then Return 1
                Next
                Return 0
            End If
        End Using
        Dim port = 1433
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port)
        Do
            Dim c = l.AcceptTcpClient()
            c.NoDelay = True
            Dim s As New TdsSession(c)
            Threading.Tasks.Task.Run(AddressOf s.Run)
        Loop
    End Function

    ''' <summary>Runs one script file; prints the failing statement and returns False on error.</summary>
    Function Apply(cn As NpgsqlConnection, file As String) As Boolean
        For Each batch In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*;?\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each st In TSql.Translate(batch)
                Try
                    Using cmd As New NpgsqlCommand(st.Sql, cn)
                        cmd.ExecuteNonQuery()
                    End Using
                    If st.Ddl.Count > 0 Then SaveDdlNames(cn, st.Ddl)
                Catch ex As Exception
                    Console.Error.WriteLine(file & ": " & ex.Message & vbLf & st.Sql)
                    Return False
                End Try
            Next
        Next
        Console.WriteLine("applied " & file)
        Return True
    End Function

    ''' <summary>Table and column names as the DDL wrote them (PostgreSQL keeps them in lower case).</summary>
    Function DdlNames(cn As NpgsqlConnection) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        Using cmd As New NpgsqlCommand("SELECT name FROM standin_names", cn), rd = cmd.ExecuteReader()
            While rd.Read() : d(rd.GetString(0).ToLowerInvariant()) = rd.GetString(0) : End While
        End Using
        Return d
    End Function

    Sub SaveDdlNames(cn As NpgsqlConnection, names As List(Of String))
        Using cmd As New NpgsqlCommand("INSERT INTO standin_names SELECT DISTINCT unnest($1) ON CONFLICT DO NOTHING", cn)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = names.ToArray()})
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Sub Log(sql As String, stmts As List(Of PgStatement))
        If Not Logging Then Return
        Console.WriteLine("T-SQL: " & sql.Trim())
        For Each s In stmts : Console.WriteLine("  PG: " & s.Sql.Trim()) : Next
    End Sub

    ''' <summary>Functions, operators and casts that let PostgreSQL take T-SQL forms (idempotent).</summary>
    Sub Setup(cn As NpgsqlConnection)
        Const F = "CREATE OR REPLACE FUNCTION "
        ' These helpers differ from SQL Server. convert_style formats only style 111 as yyyy/MM/dd
        ' and gives yyyy-MM-dd HH:mm:ss for every other style. tsql_int on a timestamp counts
        ' whole days from 1900-01-01 and drops the time, where SQL Server rounds a datetime to the
        ' nearest day. datepart weekday always counts Sunday as 1, which SQL Server does only
        ' under DATEFIRST 7.
        Dim sql = "
CREATE TABLE IF NOT EXISTS standin_names (name text PRIMARY KEY);
" & F & "tsql_concat(a text, b text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT a || b';
DO $$BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
  END IF;
END$$;
" & F & "getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(3)';
" & F & "datepart(u text, d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower(u)
    WHEN 'year' THEN extract(year FROM d) WHEN 'yy' THEN extract(year FROM d) WHEN 'yyyy' THEN extract(year FROM d)
    WHEN 'quarter' THEN extract(quarter FROM d) WHEN 'qq' THEN extract(quarter FROM d) WHEN 'q' THEN extract(quarter FROM d)
    WHEN 'month' THEN extract(month FROM d) WHEN 'mm' THEN extract(month FROM d) WHEN 'm' THEN extract(month FROM d)
    WHEN 'dayofyear' THEN extract(doy FROM d) WHEN 'dy' THEN extract(doy FROM d) WHEN 'y' THEN extract(doy FROM d)
    WHEN 'day' THEN extract(day FROM d) WHEN 'dd' THEN extract(day FROM d) WHEN 'd' THEN extract(day FROM d)
    WHEN 'weekday' THEN extract(dow FROM d) + 1 WHEN 'dw' THEN extract(dow FROM d) + 1
    WHEN 'hour' THEN extract(hour FROM d) WHEN 'hh' THEN extract(hour FROM d)
    WHEN 'minute' THEN extract(minute FROM d) WHEN 'mi' THEN extract(minute FROM d) WHEN 'n' THEN extract(minute FROM d)
    WHEN 'second' THEN floor(extract(second FROM d)) WHEN 'ss' THEN floor(extract(second FROM d)) WHEN 's' THEN floor(extract(second FROM d))
    WHEN 'millisecond' THEN floor(extract(milliseconds FROM d)) % 1000 WHEN 'ms' THEN floor(extract(milliseconds FROM d)) % 1000
  END::int $$;
" & F & "convert_style(d timestamp, s int) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT to_char(d, CASE s WHEN 111 THEN 'YYYY/MM/DD' ELSE 'YYYY-MM-DD HH24:MI:SS' END) $$;
" & F & "tsql_int(x text) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT trim(x)::int';
" & F & "tsql_int(x numeric) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT trunc(x)::int';
" & F & "tsql_int(x float8) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT trunc(x)::int';
" & F & "tsql_int(x bigint) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT x::int';
" & F & "tsql_int(x int) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT x';
" & F & "tsql_int(x timestamp) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT (x::date - date ''1900-01-01'')';
" & String.Concat(From ty In {"int2", "int4", "int8", "numeric"}
                     Select F & "ltrim(x " & ty & ") RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT x::text';" & vbLf) & "
" & F & "charindex(f text, s text, st int DEFAULT 1) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS
  'SELECT CASE WHEN strpos(substr(s, greatest(st, 1)), f) = 0 THEN 0 ELSE strpos(substr(s, greatest(st, 1)), f) + greatest(st, 1) - 1 END';
DO $$DECLARE s text; t text;
BEGIN
  -- T-SQL converts text to numbers and dates when it is assigned (INSERT/UPDATE)
  FOREACH s IN ARRAY ARRAY['text', 'varchar', 'bpchar'] LOOP
    FOREACH t IN ARRAY ARRAY['int2', 'int4', 'int8', 'numeric', 'float8', 'timestamp'] LOOP
      IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = s::regtype AND casttarget = t::regtype) THEN
        EXECUTE format('CREATE CAST (%s AS %s) WITH INOUT AS ASSIGNMENT', s, t);
      END IF;
    END LOOP;
  END LOOP;
END$$;
DO $$DECLARE s text; t text; o text; i int; nm text[] := ARRAY['eq', 'ne', 'lt', 'gt', 'le', 'ge', 'add'];
BEGIN
  -- T-SQL compares (and adds) text with a number as numbers: '1' = 1, csmBatchNo + 1
  -- (on text only: varchar and char reach it by their implicit cast, and their own operators stay first)
  FOREACH s IN ARRAY ARRAY['text'] LOOP
    FOREACH t IN ARRAY ARRAY['int2', 'int4', 'int8', 'numeric'] LOOP
      i := 0;
      FOREACH o IN ARRAY ARRAY['=', '<>', '<', '>', '<=', '>=', '+'] LOOP
        i := i + 1;
        IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = o AND oprleft = s::regtype AND oprright = t::regtype) THEN
          EXECUTE format('CREATE FUNCTION tsql_%s_%s_%s(a %s, b %s) RETURNS %s LANGUAGE sql IMMUTABLE STRICT AS %L',
                         nm[i], s, t, s, t, CASE WHEN o = '+' THEN 'numeric' ELSE 'boolean' END, 'SELECT a::numeric ' || o || ' b');
          EXECUTE format('CREATE FUNCTION tsql_%s_%s_%s(a %s, b %s) RETURNS %s LANGUAGE sql IMMUTABLE STRICT AS %L',
                         nm[i], t, s, t, s, CASE WHEN o = '+' THEN 'numeric' ELSE 'boolean' END, 'SELECT a ' || o || ' b::numeric');
          EXECUTE format('CREATE OPERATOR %s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = tsql_%s_%s_%s)', o, s, t, nm[i], s, t);
          EXECUTE format('CREATE OPERATOR %s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = tsql_%s_%s_%s)', o, t, s, nm[i], t, s);
        END IF;
      END LOOP;
    END LOOP;
  END LOOP;
END$$;"
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
