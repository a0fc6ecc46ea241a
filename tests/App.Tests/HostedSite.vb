Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' The site hosted in the test process (System.Web.Hosting) instead of behind nginx, for the tests
''' that must set something inside the app domain that runs the page code, such as the licensed
''' edition. The site is copied (with this test assembly in its bin) to a temporary folder once per
''' test run; its web.config, database and update server are the started site's.
''' </summary>
Public NotInheritable Class HostedSite

    Private Shared _host As SiteHost

    Private Sub New()
    End Sub

    ''' <summary>The app domain that runs the copied site (made on first use).</summary>
    Public Shared ReadOnly Property Host As SiteHost
        Get
            If _host Is Nothing Then
                Dim source As String = Environment.GetEnvironmentVariable("AO_SITE_DIR")
                If String.IsNullOrEmpty(source) Then
                    source = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(HostedSite).Assembly.Location), "..", "..", "..", "..", "..", "001_ArchiOffice", "src"))
                End If
                ' Copies left by earlier runs (their process is gone) are removed.
                For Each old As String In Directory.GetDirectories(Path.GetTempPath(), "hosted-site-*")
                    Dim pid As Integer
                    If Integer.TryParse(Path.GetFileName(old).Substring(12), pid) AndAlso Not Process.GetProcesses().Any(Function(p) p.Id = pid) Then
                        Try
                            Directory.Delete(old, True)
                        Catch ex As IOException
                        End Try
                    End If
                Next
                Dim copy As String = Path.Combine(Path.GetTempPath(), "hosted-site-" & Process.GetCurrentProcess().Id)
                If Directory.Exists(copy) Then Directory.Delete(copy, True)
                CopyFolder(source, copy)
                File.Copy(GetType(HostedSite).Assembly.Location, Path.Combine(copy, "bin", Path.GetFileName(GetType(HostedSite).Assembly.Location)), True)
                ' Once a site is hosted, this domain's own configuration reads no longer see App.config:
                ' the site classes called directly in the tests read their connection string first.
                Dim read As String = ArchiOffice.SQLNative.ConnectionString
                _host = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", copy), SiteHost)
            End If
            Return _host
        End Get
    End Property

    Private Shared Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(source)
            If Path.GetFileName(d) <> "obj" Then CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>A client whose requests run in the hosted site.</summary>
    Public Shared Function Client() As PageClient
        Return New HostedClient()
    End Function

    Private Class HostedClient
        Inherits PageClient

        Public Sub New()
            MyBase.New("http://127.0.0.1/")
        End Sub

        Protected Overrides Function Send(ByVal method As String, ByVal address As Uri, ByVal contentType As String, ByVal body As Byte()) As Answer
            Dim result As String() = Host.Process(method, address.AbsolutePath.TrimStart("/"c), address.Query.TrimStart("?"c), Cookies.GetCookieHeader(address), contentType, body)
            If Not String.IsNullOrEmpty(result(2)) Then Cookies.SetCookies(address, result(2))
            Return New Answer With {.Status = CInt(result(0)), .Location = result(1), .Body = result(3)}
        End Function
    End Class

End Class

''' <summary>Lives in the hosted site's app domain: runs requests there and sets its licensed edition.</summary>
Public Class SiteHost
    Inherits MarshalByRefObject

    ''' <summary>The licensed edition the page code of the hosted site sees ("" is no licence); the licence
    ''' module is not public, so the test's own code sets its field.</summary>
    Public Sub SetEdition(ByVal edition As String)
        GetType(ArchiOffice.SQLNative).Assembly.GetType("ArchiOffice.TimeLockRegLic").GetField("gs_ProdFlavorFullName").SetValue(Nothing, edition)
    End Sub

    ''' <summary>The culture the hosted site's requests run under, as a server's locale sets it.</summary>
    Public Sub SetCulture(ByVal name As String)
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = New System.Globalization.CultureInfo(name)
    End Sub

    ''' <summary>Runs one request; gives status, Location, Set-Cookie (comma-joined) and the body.</summary>
    Public Function Process(ByVal method As String, ByVal page As String, ByVal query As String, ByVal cookie As String, ByVal contentType As String, ByVal body As Byte()) As String()
        Dim request As New Request(page, query, method, cookie, contentType, body)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne(TimeSpan.FromMinutes(5))
        Return New String() {request.Status.ToString(), request.Location, String.Join(",", request.SetCookies), Encoding.UTF8.GetString(request.Output.ToArray())}
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Class Request
        Inherits SimpleWorkerRequest

        Private ReadOnly _page, _query, _method, _cookie, _contentType As String
        Private ReadOnly _body As Byte()
        Public ReadOnly Output As New MemoryStream()
        Public ReadOnly SetCookies As New List(Of String)
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Public Status As Integer = 200
        Public Location As String

        Public Sub New(ByVal page As String, ByVal query As String, ByVal method As String, ByVal cookie As String, ByVal contentType As String, ByVal body As Byte())
            MyBase.New(page, query, New StringWriter())
            _page = page
            _query = query
            _method = method
            _cookie = cookie
            _contentType = contentType
            _body = body
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return _method
        End Function

        ' The page's path is taken whole (the base class would cut it at its first "/"), up to any
        ' path info after ".aspx" (a page method's name).
        Private ReadOnly Property FilePart As String
            Get
                Dim cut As Integer = _page.IndexOf(".aspx/", StringComparison.OrdinalIgnoreCase)
                Return "/" & If(cut < 0, _page, _page.Substring(0, cut + 5))
            End Get
        End Property

        Public Overrides Function GetUriPath() As String
            Return "/" & _page
        End Function

        Public Overrides Function GetFilePath() As String
            Return FilePart
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ("/" & _page).Substring(FilePart.Length)
        End Function

        Public Overrides Function GetFilePathTranslated() As String
            Return IO.Path.Combine(HttpRuntime.AppDomainAppPath, FilePart.TrimStart("/"c).Replace("/"c, IO.Path.DirectorySeparatorChar))
        End Function

        Public Overrides Function GetRawUrl() As String
            Return "/" & _page & If(String.IsNullOrEmpty(_query), "", "?" & _query)
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Select Case index
                Case HeaderCookie : Return _cookie
                Case HeaderContentType : If _body IsNot Nothing Then Return _contentType
                Case HeaderContentLength : If _body IsNot Nothing Then Return _body.Length.ToString()
                Case HeaderHost : Return "127.0.0.1"
            End Select
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return _body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            If index = HeaderLocation Then Location = value
            If index = HeaderSetCookie Then SetCookies.Add(value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            If String.Equals(name, "Location", StringComparison.OrdinalIgnoreCase) Then Location = value
            If String.Equals(name, "Set-Cookie", StringComparison.OrdinalIgnoreCase) Then SetCookies.Add(value)
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
            Output.Write(data, 0, length)
        End Sub

        Public Overrides Sub EndOfRequest()
            Done.Set()
        End Sub
    End Class

End Class
