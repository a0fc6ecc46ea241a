Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A browser-like client for the page tests. It keeps the session cookie, GETs pages (following
''' redirects), posts the current page's form back as a browser does (every field as rendered, with
''' __VIEWSTATE, __EVENTVALIDATION, __EVENTTARGET and __EVENTARGUMENT) and calls page methods.
''' It talks HTTP to the started site (AO_TEST_BASE_URL, set by scripts/test.sh); HostedSite gives
''' one whose pages run in the test process.
''' </summary>
Public Class PageClient

    Public Shared ReadOnly Property BaseUrl As String
        Get
            Dim url As String = Environment.GetEnvironmentVariable("AO_TEST_BASE_URL")
            If String.IsNullOrEmpty(url) Then url = "http://127.0.0.1:8080/"
            Return If(url.EndsWith("/"), url, url & "/")
        End Get
    End Property

    Public ReadOnly Cookies As New CookieContainer()
    Private ReadOnly _base As Uri

    ''' <summary>The current page: its address, status and text.</summary>
    Public Property Url As Uri
    Public Property Status As Integer
    Public Property Html As String = ""

    Public Sub New(Optional ByVal siteUrl As String = Nothing)
        _base = New Uri(If(siteUrl, BaseUrl))
    End Sub

    ''' <summary>One answer of the server, before any redirect is followed.</summary>
    Public Class Answer
        Public Status As Integer
        Public Location As String
        Public Body As String
    End Class

    ''' <summary>Sends one request (cookies in and out go through Cookies).</summary>
    Protected Overridable Function Send(ByVal method As String, ByVal address As Uri, ByVal contentType As String, ByVal body As Byte()) As Answer
        Dim request = CType(WebRequest.Create(address), HttpWebRequest)
        request.Method = method
        request.AllowAutoRedirect = False
        request.CookieContainer = Cookies
        request.Timeout = 300000
        request.ReadWriteTimeout = 300000
        If body IsNot Nothing Then
            request.ContentType = contentType
            request.ContentLength = body.Length
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return New Answer With {.Status = CInt(response.StatusCode), .Location = response.Headers("Location"), .Body = reader.ReadToEnd()}
            End Using
        End Using
    End Function

    ''' <summary>Sends a request and follows redirects; the last page becomes the current one. A
    ''' server error fails the test with the page's text.</summary>
    Private Function Navigate(ByVal method As String, ByVal address As Uri, ByVal contentType As String, ByVal body As Byte()) As String
        Dim answer As Answer = Send(method, address, contentType, body)
        Dim hops As Integer = 0
        While (answer.Status = 301 OrElse answer.Status = 302 OrElse answer.Status = 303) AndAlso hops < 10
            address = New Uri(address, answer.Location)
            ' A redirect that names the host without the site's port stays on the site.
            If address.Host = _base.Host AndAlso address.Port <> _base.Port Then address = New Uri(_base, address.PathAndQuery)
            answer = Send("GET", address, Nothing, Nothing)
            hops += 1
        End While
        If answer.Status >= 500 Then
            Throw New Exception("HTTP " & answer.Status & " from " & address.ToString() & ": " & Left(Regex.Replace(answer.Body, "<[^>]+>", " "), 3000))
        End If
        Url = address
        Status = answer.Status
        Html = answer.Body
        Return Html
    End Function

    ''' <summary>GETs a page; the path is taken relative to the site's root.</summary>
    Public Function GetPage(ByVal path As String) As String
        Return Navigate("GET", New Uri(_base, path), Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Posts the current page's form back. fields replace or add form values (Nothing removes one, as
    ''' for an unchecked box); button names the submit button that was clicked; eventTarget and
    ''' eventArgument are what __doPostBack would set.
    ''' </summary>
    Public Function PostBack(Optional ByVal eventTarget As String = "", Optional ByVal eventArgument As String = "",
                             Optional ByVal fields As IDictionary(Of String, String) = Nothing,
                             Optional ByVal button As String = Nothing) As String
        Dim form As Dictionary(Of String, String) = FormFields(Html)
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = eventArgument
        If button IsNot Nothing Then
            Dim tag As Match = Regex.Match(Html, "<input\b[^>]*\bname=""" & Regex.Escape(button) & """[^>]*>", RegexOptions.IgnoreCase)
            form(button) = If(tag.Success, If(Attributes(tag.Value).ContainsKey("value"), Attributes(tag.Value)("value"), ""), "")
        End If
        If fields IsNot Nothing Then
            For Each pair In fields
                If pair.Value Is Nothing Then form.Remove(pair.Key) Else form(pair.Key) = pair.Value
            Next
        End If
        Dim action As Match = Regex.Match(Html, "<form\b[^>]*\baction=""([^""]*)""", RegexOptions.IgnoreCase)
        Dim target As Uri = If(action.Success, New Uri(Url, Net.WebUtility.HtmlDecode(action.Groups(1).Value)), Url)
        Dim body As String = String.Join("&", form.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)))
        Return Navigate("POST", target, "application/x-www-form-urlencoded", Encoding.UTF8.GetBytes(body))
    End Function

    ''' <summary>Calls a page method of the current page as its script proxy does; gives the JSON answer.</summary>
    Public Function PageMethod(ByVal method As String, ByVal json As String) As String
        Dim answer As Answer = Send("POST", New Uri(Url.GetLeftPart(UriPartial.Path) & "/" & method), "application/json; charset=utf-8", Encoding.UTF8.GetBytes(json))
        If answer.Status <> 200 Then Throw New Exception("page method " & method & ": HTTP " & answer.Status & " " & Left(answer.Body, 2000))
        Return answer.Body
    End Function

    ''' <summary>Signs the user in through the start page; the client is then on the page it opens.</summary>
    Public Function SignIn(ByVal userId As String) As String
        GetPage("Default.aspx")
        Return PostBack(fields:=New Dictionary(Of String, String) From {{"lstUsers", userId}}, button:="btnSignIn")
    End Function

    ''' <summary>The values a browser would post for the page's form: inputs (boxes only when checked;
    ''' no buttons), selected options and text areas.</summary>
    Public Shared Function FormFields(ByVal page As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(page, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim a = Attributes(tag.Value)
            If Not a.ContainsKey("name") OrElse a.ContainsKey("disabled") Then Continue For
            Dim type As String = If(a.ContainsKey("type"), a("type").ToLowerInvariant(), "text")
            If type = "submit" OrElse type = "button" OrElse type = "image" OrElse type = "reset" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not a.ContainsKey("checked") Then Continue For
            form(a("name")) = If(a.ContainsKey("value"), a("value"), If(type = "checkbox" OrElse type = "radio", "on", ""))
        Next
        For Each sel As Match In Regex.Matches(page, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim a = Attributes(sel.Groups(1).Value)
            If Not a.ContainsKey("name") Then Continue For
            Dim chosen As String = Nothing
            For Each opt As Match In Regex.Matches(sel.Groups(2).Value, "<option\b([^>]*)>([^<]*)", RegexOptions.IgnoreCase)
                Dim o = Attributes(opt.Groups(1).Value)
                Dim value As String = If(o.ContainsKey("value"), o("value"), Net.WebUtility.HtmlDecode(opt.Groups(2).Value))
                If chosen Is Nothing OrElse o.ContainsKey("selected") Then chosen = value
                If o.ContainsKey("selected") Then Exit For
            Next
            If chosen IsNot Nothing Then form(a("name")) = chosen
        Next
        For Each area As Match In Regex.Matches(page, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim a = Attributes(area.Groups(1).Value)
            If a.ContainsKey("name") Then form(a("name")) = Net.WebUtility.HtmlDecode(area.Groups(2).Value)
        Next
        Return form
    End Function

    ''' <summary>The attributes of one tag, names in lower case, values decoded.</summary>
    Public Shared Function Attributes(ByVal tag As String) As Dictionary(Of String, String)
        Dim a As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(tag, "([\w:-]+)\s*(?:=\s*(?:""([^""]*)""|'([^']*)'|([^\s>""']+)))?")
            Dim name As String = m.Groups(1).Value.ToLowerInvariant()
            If name = "input" OrElse name = "select" OrElse name = "textarea" OrElse a.ContainsKey(name) Then Continue For
            a(name) = Net.WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value)
        Next
        Return a
    End Function

    ''' <summary>The element with this id (its whole text up to the matching end tag), or "".</summary>
    Public Function Element(ByVal id As String) As String
        Dim start As Match = Regex.Match(Html, "<(\w+)\b[^>]*\bid=""" & Regex.Escape(id) & """[^>]*>", RegexOptions.IgnoreCase)
        If Not start.Success Then Return ""
        Dim tagName As String = start.Groups(1).Value
        Dim depth As Integer = 0
        For Each m As Match In New Regex("<(/?)" & tagName & "\b[^>]*?(/?)>", RegexOptions.IgnoreCase).Matches(Html, start.Index)
            If m.Groups(2).Value = "/" Then
                If depth = 0 Then Return m.Value
                Continue For
            End If
            depth += If(m.Groups(1).Value = "/", -1, 1)
            If depth = 0 Then Return Html.Substring(start.Index, m.Index + m.Length - start.Index)
        Next
        Return Html.Substring(start.Index)
    End Function

    ''' <summary>The text of each row's cells of the table (or grid) with this id, header row included.</summary>
    Public Function TableRows(ByVal id As String) As List(Of String())
        Return Rows(Element(id))
    End Function

    Public Shared Function Rows(ByVal table As String) As List(Of String())
        Dim result As New List(Of String())
        For Each tr As Match In Regex.Matches(table, "<tr\b[^>]*>(.*?)</tr>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            result.Add((From cell As Match In Regex.Matches(tr.Groups(1).Value, "<t[dh]\b[^>]*>(.*?)</t[dh]>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                        Select Net.WebUtility.HtmlDecode(Regex.Replace(cell.Groups(1).Value, "<[^>]+>", "")).Replace(ChrW(160), " ").Trim()).ToArray())
        Next
        Return result
    End Function

End Class
