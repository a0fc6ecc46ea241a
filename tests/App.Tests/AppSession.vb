Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' A signed-in session for calling the web application's classes in the test process: an HttpContext
''' (HttpContext.Current) whose session holds what the start puts there (ID, cnGlobal open on the test
''' database, gs_user_id of a fresh user, gs_ol_client 1). The test domain stands for the site's
''' application (Server.MapPath(".") is 001_ArchiOffice/src), and the test database (App.config,
''' "AppTests") is made once per run from the create script. Dispose closes the connection and the context.
''' </summary>
Public NotInheritable Class AppSession
    Implements IDisposable

    Private Shared ReadOnly _lock As New Object
    Private Shared _made As Boolean

    Public ReadOnly UserId As Guid = Guid.NewGuid()
    Public ReadOnly Connection As SqlConnection
    Public ReadOnly Context As HttpContext

    Public Sub New()
        Prepare()
        Connection = New SqlConnection(ArchiOffice.SQLNative.ConnectionString)
        Connection.Open()
        Context = New HttpContext(New Hosting.SimpleWorkerRequest("Default.aspx", "", New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(Context, New HttpSessionStateContainer("s" & UserId.ToString("N"), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = Context
        Session("ID") = Session.SessionID
        Session("cnGlobal") = Connection
        Session("gs_user_id") = UserId.ToString()
        Session("gs_ol_client") = 1
    End Sub

    Public ReadOnly Property Session As HttpSessionState
        Get
            Return Context.Session
        End Get
    End Property

    ''' <summary>Runs a statement on the test database; args are @p0, @p1, ... (Nothing is NULL).</summary>
    Public Function Exec(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
        Using cmd As SqlCommand = Command(sql, args)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Using cmd As SqlCommand = Command(sql, args)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Command(ByVal sql As String, ByVal args() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, Connection)
        For i As Integer = 0 To args.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
        Connection.Dispose()
    End Sub

    ''' <summary>A folder of the checkout (e.g. "001_ArchiOffice/src"), found from this assembly's folder upwards.</summary>
    Public Shared Function CheckoutFolder(ByVal relative As String) As String
        Dim dir As String = Path.GetDirectoryName(GetType(AppSession).Assembly.Location)
        While dir IsNot Nothing
            If Directory.Exists(Path.Combine(dir, relative)) Then Return Path.Combine(dir, relative)
            dir = Path.GetDirectoryName(dir)
        End While
        Throw New DirectoryNotFoundException(relative)
    End Function

    Private Shared Sub Prepare()
        SyncLock _lock
            If _made Then Return
            ' Read before the domain acts as a site: from then on the configuration is the web's.
            Dim target As New SqlConnectionStringBuilder(ArchiOffice.SQLNative.ConnectionString)
            If HttpRuntime.AppDomainAppVirtualPath Is Nothing Then
                AppDomain.CurrentDomain.SetData(".appPath", CheckoutFolder(Path.Combine("001_ArchiOffice", "src")) & Path.DirectorySeparatorChar)
                AppDomain.CurrentDomain.SetData(".appVPath", "/")
                AppDomain.CurrentDomain.SetData(".appId", "AppTests")
            End If
            Dim master As New SqlConnectionStringBuilder(target.ConnectionString) With {.InitialCatalog = "master"}
            Using cn As New SqlConnection(master.ConnectionString)
                cn.Open()
                Try
                    Call New SqlCommand("DROP DATABASE [" & target.InitialCatalog & "]", cn).ExecuteNonQuery()
                Catch ex As SqlException
                End Try
                Call New SqlCommand("CREATE DATABASE [" & target.InitialCatalog & "]", cn).ExecuteNonQuery()
            End Using
            Dim script As String = File.ReadAllText(Path.Combine(CheckoutFolder(Path.Combine("003_TestApplication", "src", "Script")), "AO2013_CreateTables.sql"))
            Using cn As New SqlConnection(target.ConnectionString)
                cn.Open()
                For Each batch As String In Text.RegularExpressions.Regex.Split(script, "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If batch.Trim() <> "" Then Call New SqlCommand(batch, cn) With {.CommandTimeout = 0}.ExecuteNonQuery()
                Next
            End Using
            _made = True
        End SyncLock
    End Sub

End Class
