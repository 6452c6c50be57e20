Imports System.Data.SqlClient
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>A browser on the started site: keeps cookies, fills and posts back the page's form.</summary>
Public Class Browser
    ''' <summary>
    ''' Read from SITE_URL when set. Get resolves relative paths against it, so a trailing slash
    ''' keeps its last segment in the URL.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")
    ''' <summary>
    ''' One container per Browser keeps the sign-in session across requests; a new Browser starts
    ''' signed out.
    ''' </summary>
    Private ReadOnly Cookies As New CookieContainer()
    ''' <summary>
    ''' Url and Html hold the last response. PostBack and FormFields read them, and tests may set
    ''' them back to an earlier page.
    ''' </summary>
    Public Property Url As Uri
    Public Property Html As String = ""
    Public Property LastBytes As Byte()
    Public Property LastContentType As String
    Public Property LastHeaders As WebHeaderCollection

    ''' <summary>
    ''' Passing no body makes Send issue a GET.
    ''' </summary>
    Public Function [Get](path As String) As String
        Return Send(New Uri(New Uri(BaseUrl), path), Nothing)
    End Function

    ''' <summary>
    ''' Loads the sign-in page first so its form can be filled and submitted.
    ''' </summary>
    Public Sub SignIn(user As String, unit As String, year As Integer, month As Integer)
        [Get]("stubs/SignIn.aspx")
        Click("BtnSignIn", New Dictionary(Of String, String) From {
              {"txtUser", user}, {"txtUnit", unit}, {"txtYear", year.ToString}, {"txtMonth", month.ToString}})
    End Sub

    ''' <summary>Posts the form back as __doPostBack(eventTarget) does, with fields overriding the form's values.</summary>
    Public Function PostBack(eventTarget As String, Optional fields As Dictionary(Of String, String) = Nothing) As String
        ' Starts from the current page's values. A field given as Nothing is removed, which is how
        ' a box is unticked.
        Dim form = FormFields()
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = ""
        If fields IsNot Nothing Then
            For Each kv In fields
                If kv.Value Is Nothing Then form.Remove(kv.Key) Else form(kv.Key) = kv.Value
            Next
        End If
        ' Posts to the form's action resolved against the current Url, or to the current Url when
        ' there is no action. The action is HTML-decoded because entities such as &amp; can appear
        ' in it.
        Dim action = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
        Dim target = If(action = "", Url, New Uri(Url, WebUtility.HtmlDecode(action)))
        Return Send(target, String.Join("&", form.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value))))
    End Function

    ''' <summary>Clicks a submit button (its form name, e.g. "BtnSave" or "DataGrid1$ctl03$BtnX").</summary>
    Public Function Click(button As String, Optional fields As Dictionary(Of String, String) = Nothing) As String
        ' Posts the button's own value, as a browser would. An image button sends name.x and
        ' name.y instead. Extra fields are merged after the button, and the event target is empty.
        Dim all As New Dictionary(Of String, String)
        Dim m = Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(button) & """[^>]*>", RegexOptions.IgnoreCase)
        all(button) = WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
        If m.Value.Contains("type=""image""") Then all.Remove(button) : all(button & ".x") = "1" : all(button & ".y") = "1"
        If fields IsNot Nothing Then
            For Each kv In fields : all(kv.Key) = kv.Value : Next
        End If
        Return PostBack("", all)
    End Function

    ''' <summary>The values the browser would post: inputs, checked boxes, selected options and text areas.</summary>
    Public Function FormFields() As Dictionary(Of String, String)
        ' Skips nameless inputs and buttons, and leaves out unticked checkboxes and radios. A
        ' checkbox without a value posts "on". A later field with the same name overwrites an
        ' earlier one.
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input([^>]*)>", RegexOptions.IgnoreCase)
            Dim a = m.Groups(1).Value
            Dim name = Attr(a, "name"), type = Attr(a, "type").ToLower
            If name = "" OrElse type = "submit" OrElse type = "image" OrElse type = "button" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(a, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            form(name) = If(type = "checkbox" AndAlso Attr(a, "value") = "", "on", Attr(a, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<select([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim opts = Regex.Matches(m.Groups(2).Value, "<option([^>]*)>", RegexOptions.IgnoreCase).Cast(Of Match)()
            ' The first option whose attributes contain "selected" wins, else the first option. A
            ' list with no options posts nothing.
            Dim chosen = opts.FirstOrDefault(Function(o) o.Groups(1).Value.Contains("selected"))
            If chosen Is Nothing Then chosen = opts.FirstOrDefault()
            If chosen IsNot Nothing Then form(Attr(m.Groups(1).Value, "name")) = Attr(chosen.Groups(1).Value, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Leading line breaks are dropped from the text area's content.
            form(Attr(m.Groups(1).Value, "name")) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        Return form
    End Function

    ''' <summary>
    ''' Returns the decoded value of the first name="..." attribute, or "" when it is absent.
    ''' </summary>
    Private Shared Function Attr(attrs As String, name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(attrs, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
    End Function

    ''' <summary>
    ''' Sends a form-encoded POST when there is a body and a GET otherwise. Error responses are read
    ''' like normal pages rather than thrown. Url becomes the response address after redirects, and
    ''' the body is decoded as UTF-8.
    ''' </summary>
    Private Function Send(target As Uri, body As String) As String
        Dim req = CType(WebRequest.Create(target), HttpWebRequest)
        req.CookieContainer = Cookies
        req.Timeout = 180000
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim data = Text.Encoding.UTF8.GetBytes(body)
            Using s = req.GetRequestStream() : s.Write(data, 0, data.Length) : End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using ms As New IO.MemoryStream()
            resp.GetResponseStream().CopyTo(ms)
            LastBytes = ms.ToArray()
            LastContentType = resp.ContentType
            LastHeaders = resp.Headers
            Url = resp.ResponseUri
            resp.Close()
        End Using
        Html = Text.Encoding.UTF8.GetString(LastBytes)
        Return Html
    End Function
End Class

''' <summary>SQL on the site's database (through the SQL Server stand-in); values bind to @p0, @p1, …</summary>
Public Class Db
    Public Shared ReadOnly ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=cash;User ID=sa;Password=sa;"

    ''' <summary>
    ''' Opens a new connection for each call and returns the number of affected rows.
    ''' </summary>
    Public Shared Function Exec(sql As String, ParamArray values As Object()) As Integer
        Using cn As New SqlConnection(ConnectionString), cmd = Command(sql, values, cn)
            cn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Loads every row the query returns into a new table.
    ''' </summary>
    Public Shared Function Table(sql As String, ParamArray values As Object()) As DataTable
        Dim dt As New DataTable()
        Using cn As New SqlConnection(ConnectionString), cmd = Command(sql, values, cn)
            cn.Open()
            dt.Load(cmd.ExecuteReader())
        End Using
        Return dt
    End Function

    ''' <summary>The first column of the first row as text; Nothing when there is no row.</summary>
    Public Shared Function Scalar(sql As String, ParamArray values As Object()) As String
        Dim dt = Table(sql, values)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0).ToString)
    End Function

    Private Shared Function Command(sql As String, values As Object(), cn As SqlConnection) As SqlCommand
        Dim cmd As New SqlCommand(sql, cn)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function
End Class

Public Module Grid
    ''' <summary>Form-name prefix of the DataGrid2 row showing voucher word (e.g. "DataGrid2$ctl03").</summary>
    Public Function Row(b As Browser, word As String) As String
        ' Finds the row whose word link has a title equal to word and returns its form-name
        ' prefix. Tests append "$CBdgSelect" or "$LBdgAcmWordNum" to it. The assertion also makes
        ' Row usable as a presence check.
        Dim m = Regex.Match(b.Html, "id=""DataGrid2_(ctl\d+)_LBdgAcmWordNum[^""]*""[^>]*title=""" & word & """")
        Assert.True(m.Success, "no line " & word)
        Return "DataGrid2$" & m.Groups(1).Value
    End Function
End Module
