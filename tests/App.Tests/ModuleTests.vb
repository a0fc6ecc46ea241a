Imports System.Data.SqlClient
Imports System.Net
Imports System.Web.UI.WebControls
Imports ArchiOffice

''' <summary>The module rules the data classes and pages rest on.</summary>
Public Class ModuleTests

    <Fact>
    Public Sub Settings_RoundTripPerUserWithDefault()
        Using s As New AppSession
            Dim user As String = s.UserId.ToString()
            Assert.Equal("none", mdlGlobalProcs.gf_GetSettings(user, "TEST_KEY", "none"))
            mdlGlobalProcs.gf_WriteSettings(user, "TEST_KEY", "v1")
            mdlGlobalProcs.gf_WriteSettings(user, "TEST_KEY", "v2")
            Assert.Equal("v2", mdlGlobalProcs.gf_GetSettings(user, "TEST_KEY", "none", "String"))
            Assert.Equal(1, CInt(s.Scalar("SELECT COUNT(*) FROM tbl_Systemsettings WHERE user_id = @p0 AND setting_key = 'TEST_KEY'", user)))
            ' The firm-wide row (user "") is another row; a value that is no number gives the default.
            Assert.Equal("", mdlGlobalProcs.gf_GetSettings("", "TEST_KEY|" & user))
            Assert.Equal("7", mdlGlobalProcs.gf_GetSettings(user, "TEST_KEY", "7", "Integer"))
            ' Without a database the default comes back, never Nothing.
            s.Session("cnGlobal") = New SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=2;User ID=sa;Password=x")
            Assert.Equal("d", mdlGlobalProcs.gf_GetSettings(user, "TEST_KEY", "d"))
            Assert.Equal("", mdlGlobalProcs.gf_GetSettings(user, "TEST_KEY", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub Dates_ConvertBetweenTheUsersFormatAndSystemDates()
        Using s As New AppSession
            Try
                s.Exec("UPDATE preferences_locale SET date_format = 'DD/MM/YYYY'")
                mdlGlobalDeclarations.gs_dateFormat = ""
                Dim christmas As New Date(2013, 12, 25)
                Assert.Equal("12/25/2013", AOCulture.gf_ConvertToSystemDate("25/12/2013"))
                Assert.Equal("12/25/2013", AOCulture.gf_ConvertToSystemDate(christmas))
                Assert.Equal("12/25/2013", AOCulture.gf_ConvertToSystemDate(New Date?(christmas)))
                Assert.Equal("", AOCulture.gf_ConvertToSystemDate(New Date?()))
                Assert.Equal("", AOCulture.gf_ConvertToSystemDate("no date"))
                Assert.Equal("25/12/2013", AOCulture.gf_ApplyDateFormat("12/25/2013"))
                Assert.Equal("", AOCulture.gf_ApplyDateFormat(""))

                Dim from As New TextBox With {.Text = "25/12/2013"}, upTo As New TextBox With {.Text = ""}
                AOCulture.gf_RemoveFormat(AOCulture.Format.Date, from, upTo)
                Assert.Equal("12/25/2013|", from.Text & "|" & upTo.Text)
                AOCulture.gf_ApplyFormat(AOCulture.Format.DateOnly, from, upTo)
                Assert.Equal("25/12/2013|", from.Text & "|" & upTo.Text)
                Dim junk As New TextBox With {.Text = "soon"}
                AOCulture.gf_ApplyFormat(AOCulture.Format.DateTxt, junk)
                Assert.Equal("", junk.Text)

                Assert.Equal("2013-12-25", mdlGlobalProcs.gf_GetMeDate("12/25/2013"))
                Assert.Equal("", mdlGlobalProcs.gf_GetMeDate(""))
            Finally
                s.Exec("UPDATE preferences_locale SET date_format = 'MM/DD/YYYY'")
                mdlGlobalDeclarations.gs_dateFormat = ""
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Currency_UsesTheFirmsSymbolAndSeparators()
        Using s As New AppSession
            Try
                mdlGlobalDeclarations.gs_dateFormat = ""
                Assert.Equal("$1,234.50", AOCulture.gf_ApplyCurrencyFormat(1234.5))
                Assert.Equal("-$3.00", AOCulture.gf_ApplyCurrencyFormat(-3D, 2))
                Assert.Equal("$0.00", AOCulture.gf_ApplyCurrencyFormat(DBNull.Value, 2))
                Assert.Equal("$1,234.50", AOCulture.gf_ApplyCurrencyFormat("1234.5", 2))
                Assert.Equal("$1,234", AOCulture.gf_ApplyCurrencyFormat(1234.4, 0))
                Assert.Equal("1,234.50", AOCulture.gf_ApplyDecimalFormat(1234.5))
                Assert.Equal("n/a", AOCulture.gf_ApplyCurrencyFormat("n/a", 2))

                s.Exec("UPDATE preferences_locale SET currency_symbol = 'EUR ', decimal_separator = ',', group_separator = '.'")
                mdlGlobalDeclarations.gs_dateFormat = ""
                Assert.Equal("EUR 1.234,50", AOCulture.gf_ApplyCurrencyFormat(1234.5, 2))
                Assert.Equal("EUR ", AOCulture.gf_getCurrencySymbol())
                Dim culture As AOCulture = AOCulture.gf_GetAoCulture()
                Assert.Equal(",", culture.AOCultInfo.NumberFormat.CurrencyDecimalSeparator)
                Assert.Equal(0, culture.AOCultSymbPos)
            Finally
                s.Exec("UPDATE preferences_locale SET currency_symbol = '$', decimal_separator = '.', group_separator = ','")
                mdlGlobalDeclarations.gs_dateFormat = ""
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Security_ArraysFollowTheUsersPrivileges()
        Using s As New AppSession
            Dim allow = Sub(privilegeId As Object, allowed As Integer) s.Exec("INSERT INTO user_security_privilege (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id, is_custom) VALUES (newid(), @p0, @p1, @p2, 1, 0)", privilegeId, allowed, s.UserId)
            allow(New Guid("00000006-0000-0000-0000-000000000101"), 1)
            allow(New Guid("00000006-0000-0000-0000-000000000001"), 0)
            allow(s.Scalar("SELECT security_privilege_id FROM security_privilege WHERE code = 'view_values'"), 1)
            Dim projects As String() = Security.gf_getSecurity(Security.SecModules.Projects)
            Assert.Equal(102, projects.Length)
            Assert.Equal("0|0|1", projects(0) & "|" & projects(1) & "|" & projects(101))
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.Projects, "access_general_quickview"))
            Assert.True(Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values"))
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "delete_all"))
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.Projects, "view_values"))
            s.Session("gs_user_id") = Nothing
            Assert.Empty(Security.gf_getSecurity(Security.SecModules.Projects))
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values"))
        End Using
    End Sub

    <Fact>
    Public Sub Data_HelpersAndSqlNative()
        Using s As New AppSession
            Dim cn As Object = s.Session("cnGlobal"), tag As String = Guid.NewGuid().ToString()
            Assert.Equal("", mdlData.gf_ExecuteQueryScalar("SELECT name FROM report WHERE 1 = 2", cn))
            Assert.Equal("0", mdlData.gf_ExecuteQueryScalar("SELECT NULL", cn, "Integer"))
            For i As Integer = 1 To 5
                mdlData.gf_ExecuteQuery(cn, "INSERT INTO tbl_Systemsettings (setting_id, user_id, setting_key, setting_value) VALUES (newid(), '" & tag & "', 'k" & i & "', 'v" & i & "')")
            Next
            Dim sql As String = "SELECT setting_value FROM tbl_Systemsettings WHERE user_id = '" & tag & "' ORDER BY setting_key"
            Dim values = Function(dt As DataTable) String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
            Assert.Equal("v1,v2,v3,v4,v5", values(mdlData.gf_GetDataTable2(cn, sql)))
            Assert.Equal("v3,v4", values(mdlData.gf_GetDataTable(cn, sql, 1, 2, 0, False)))
            Assert.Equal("v1,v2,v3", values(mdlData.gf_GetDataTable(cn, sql, 1, 2, 3, True)))
            Assert.Null(mdlData.gf_GetDataTable2(cn, "SELECT x FROM no_such_table"))
            Using closed As New SqlConnection(SQLNative.ConnectionString)
                Assert.Equal("5", mdlData.gf_ExecuteQueryScalar("SELECT COUNT(*) FROM tbl_Systemsettings WHERE user_id = '" & tag & "'", closed))
                Assert.Equal(ConnectionState.Closed, closed.State)
            End Using

            ' Parameters go with the next call whatever its flag; a trailing space in a name is
            ' dropped and a parameter without a name is left out.
            Dim n As New SQLNative
            n.AddParameter("@user ", SqlDbType.VarChar, tag)
            n.AddParameter("", SqlDbType.Int, 1)
            Assert.Equal(5, n.ExecuteSql("UPDATE tbl_Systemsettings SET setting_value = 'x' WHERE user_id = @user", False))
            Assert.Null(n.ExecuteScalar("SELECT setting_value FROM tbl_Systemsettings WHERE 1 = 2"))
            n.AddParameter("@user", SqlDbType.VarChar, tag)
            Using reader As SqlDataReader = n.ExecuteSqlReader("SELECT setting_value FROM tbl_Systemsettings WHERE user_id = @user")
                Dim count As Integer = 0
                While reader.Read()
                    count += 1
                End While
                Assert.Equal(5, count)
            End Using
            Assert.Null(n.ExecuteSqlDatatable("SELECT x FROM no_such_table"))
            Assert.ThrowsAny(Of SqlException)(Function() n.ExecuteSqlDataSet("SELECT x FROM no_such_table", "ReportDS"))
            Assert.Equal("ReportDS", n.ExecuteSqlDataSet("SELECT 1 AS one", "ReportDS").Tables(0).TableName)
        End Using
    End Sub

    <Fact>
    Public Sub Search_QuickSearchAndGrids()
        Using s As New AppSession
            Dim tag As String = Guid.NewGuid().ToString()
            For Each value As String In {"alpha", "beta", "alphabet"}
                s.Exec("INSERT INTO tbl_Systemsettings (setting_id, user_id, setting_key, setting_value) VALUES (newid(), @p0, @p1, @p1)", tag, value)
            Next
            Dim baseSql As String = "SELECT setting_key, setting_value FROM tbl_Systemsettings WHERE user_id = '" & tag & "'"
            Assert.Equal(2, mdlGlobalProcs.gf_QuickSearchTable(baseSql, " tbl_Systemsettings", {"setting_value", "setting_key"}, "alpha").Rows.Count)
            Assert.Equal("tbl_Systemsettings", Search.currentTable)
            Assert.Equal(3, mdlGlobalProcs.gf_QuickSearchTable(baseSql, " x", {"setting_value"}, "").Rows.Count)
            ' Without a WHERE of its own, ahead of the ORDER BY; subqueries are not looked into.
            Dim found As DataTable = mdlGlobalProcs.gf_QuickSearchTable("SELECT user_id FROM tbl_Systemsettings WHERE (SELECT 1) = 1 ORDER BY user_id", " x", {"user_id"}, tag)
            Assert.Equal(3, found.Rows.Count)
            found = mdlGlobalProcs.gf_QuickSearchTable("SELECT setting_value FROM (SELECT * FROM tbl_Systemsettings WHERE 1 = 1) T ORDER BY setting_value", " x", {"user_id"}, tag)
            Assert.Equal(3, found.Rows.Count)

            Dim grid As New GridView
            Search.gf_BindGrid(grid, "event", True, baseSql, 7)
            Assert.Equal(3, CType(grid.DataSource, DataTable).Rows.Count)
            Assert.Equal("7|event", grid.PageSize & "|" & Search.currentTable)
            s.Session("PreviousSearchQuery") = baseSql & " AND setting_value = 'beta'"
            Dim saved As New DataGrid
            Search.gf_BindGrid(saved, "Invoice", False, String.Empty, 15)
            Assert.Equal(1, CType(saved.DataSource, DataTable).Rows.Count)
            Search.gf_BindGrid(grid, "event", True, "SELECT x FROM no_such_table", 7)
            Assert.Equal(0, CType(grid.DataSource, DataTable).Rows.Count)

            Dim captions As New Dictionary(Of String, String) From {{"contact.Name", "Ann"}, {"City", ""}, {"ModifiedFromDate", "12/01/2013"}}
            Assert.Equal("Name|.Ann|~ModifiedFromDate|.12/01/2013|~", Search.gf_GetSearchControlCaption("contact", captions))
            Assert.Equal("", Search.gf_GetSearchControlCaption("contact", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub Sync_DeletedEventsAreLoggedForTheUsers()
        Using s As New AppSession
            Dim series As Guid = Guid.NewGuid()
            Dim ids As New List(Of Integer)
            For i As Integer = 1 To 2
                ids.Add(CInt(s.Scalar("INSERT INTO event (name, event_recurrence_id, ol_client_id) VALUES ('sync test', @p0, 1); SELECT CAST(SCOPE_IDENTITY() AS int)", series)))
                s.Exec("INSERT INTO user_sync_event (user_sync_event_id, event_id, user_id, sync_id_outlook, ol_client_id) VALUES (newid(), @p0, @p1, @p2, 1)", ids.Last(), s.UserId, "o" & ids.Last())
            Next
            Dim logged = Function(id As Integer) CInt(s.Scalar("SELECT COUNT(*) FROM sync_deleted_items WHERE event_id = @p0 AND user_id = @p1 AND item_type = 'Event' AND sync_id_outlook = @p2", id, s.UserId, "o" & id))
            mdlGlobalProcs.gpAddIn_sync_deleted_items(ids(0).ToString(), False, "", False, False)
            Assert.Equal("1|0", logged(ids(0)) & "|" & logged(ids(1)))
            mdlGlobalProcs.gpAddIn_sync_deleted_items(series.ToString(), True, "", False, True)
            Assert.Equal("2|1", logged(ids(0)) & "|" & logged(ids(1)))
            Assert.Equal(0, CInt(s.Scalar("SELECT COUNT(*) FROM user_sync_event WHERE user_id = @p0", s.UserId)))
            mdlGlobalProcs.gpAddIn_sync_deleted_items("no id", False, "", False, False)
        End Using
    End Sub

    <Fact>
    Public Sub StaticDates_NamedRanges()
        Dim today As Date = Date.Today, from As Date, upTo As Date
        Dim range = Function(name As String) As String
                        mdlGlobalProcs.gp_selStaticDate(name, from, upTo)
                        Return from.ToString("yyyy-MM-dd") & "/" & upTo.ToString("yyyy-MM-dd")
                    End Function
        Dim iso = Function(d As Date) d.ToString("yyyy-MM-dd")
        Dim month1 As New Date(today.Year, today.Month, 1)
        Assert.Equal(iso(today) & "/" & iso(today), range("Today"))
        Assert.Equal(iso(month1.AddMonths(-1)) & "/" & iso(month1.AddDays(-1)), range("Last Month"))
        Assert.Equal(iso(New Date(today.Year, 1, 1)) & "/" & iso(today), range("year to date"))
        range("This Week")
        Assert.True(from.DayOfWeek = DayOfWeek.Sunday AndAlso upTo = from.AddDays(6) AndAlso from <= today AndAlso today <= upTo)
        range("Last Quarter")
        Assert.True(from.Day = 1 AndAlso (from.Month - 1) Mod 3 = 0 AndAlso upTo = from.AddMonths(3).AddDays(-1) AndAlso upTo < today)
        Assert.Equal(range("Last Quarter"), range("no such range"))
    End Sub

    Public Class Slip
        Public time_expense_id As Guid
        Public Property hours As Double?
        Public Property description As String = "unset"
    End Class

    <Fact>
    Public Sub Helpers_TextObjectsJsonLicenceAndNotice()
        Assert.Equal("abcd...|abcdefg|abc", TypeHelper.TruncateString("abcdefghij", 7, True) & "|" & TypeHelper.TruncateString("abcdefghij", 7, False) & "|" & TypeHelper.TruncateString("abc", 7, True))
        Dim table As New DataTable("AO")
        table.Columns.Add("TIME_EXPENSE_ID", GetType(String))
        table.Columns.Add("hours", GetType(Decimal))
        table.Columns.Add("description", GetType(String))
        table.Columns.Add("no_member", GetType(Integer))
        Dim id As Guid = Guid.NewGuid()
        table.Rows.Add(id.ToString(), 2.5D, DBNull.Value, 1)
        Dim slip As New Slip
        TypeHelper.gf_FillObjectProperties(slip, table.Rows(0))
        Assert.Equal(id, slip.time_expense_id)
        Assert.Equal(2.5, slip.hours.Value)
        Assert.Equal("unset", slip.description)
        Dim json = JSONHelper.DataTableToJson(table)
        Dim row = CType(json("AO"), List(Of Dictionary(Of String, Object)))(0)
        Assert.Equal("2.5||1", row("hours") & "|" & If(row("description"), "") & "|" & row("no_member"))

        Assert.Equal("", TimeLockRegLic.gs_ProdFlavorFullName)
        mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
        Assert.Contains("session has expired", mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
    End Sub

    <Fact>
    Public Sub PageView_OneRowPerUserModuleAndPage()
        Using s As New AppSession
            AOCulture.gf_SaveUserPageView(Nothing, Security.SecModules.Contacts, "Contact_Invoice", "c-1")
            ElriTec.modFormat.gf_SaveUserPageView(Nothing, Security.SecModules.Contacts, "Contact_Invoice", Nothing)
            AOCulture.gf_SaveUserPageView(Nothing, Security.SecModules.Calendar, "MyList", "")
            Assert.Equal(2, CInt(s.Scalar("SELECT COUNT(*) FROM user_module_view WHERE user_id = @p0", s.UserId)))
            Assert.Equal("", s.Scalar("SELECT record_id FROM user_module_view WHERE user_id = @p0 AND module_name = 'Contacts' AND view_name = 'Contact_Invoice'", s.UserId))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateServer_PatchNoticeAndNews()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim files As New Dictionary(Of String, String) From {
            {"/newer.txt", "version=13.0.86.0" & vbLf & "A <b>patch</b>"}, {"/same.txt", "version=13.0.85.0" & vbCrLf & "Old"},
            {"/news.txt", "# news" & vbLf & "First|http://x/1|12/01/2013" & vbLf & vbLf & "Second"}}
        Dim savedPatch As String = mdlGlobalDeclarations.gs_PatchUpdateURL, savedNews As String = mdlGlobalDeclarations.gc_NewsURL
        Using listener As New HttpListener
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Threading.Tasks.Task.Run(Sub()
                                         While listener.IsListening
                                             Try
                                                 Dim ctx As HttpListenerContext = listener.GetContext()
                                                 Dim body As String = Nothing
                                                 ctx.Response.StatusCode = If(files.TryGetValue(ctx.Request.Url.AbsolutePath, body), 200, 404)
                                                 Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(If(body, ""))
                                                 ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                 ctx.Response.Close()
                                             Catch ex As Exception
                                             End Try
                                         End While
                                     End Sub)
            Dim base As String = "http://127.0.0.1:" & port
            Try
                mdlGlobalDeclarations.gs_PatchUpdateURL = base & "/newer.txt"
                Assert.Equal("A <b>patch</b>", mdlPatchUpdate.gp_GetUpdates(True))
                mdlGlobalDeclarations.gs_PatchUpdateURL = base & "/same.txt"
                Assert.Equal("|Old", mdlPatchUpdate.gp_GetUpdates(True) & "|" & mdlPatchUpdate.gp_GetUpdates(False))
                mdlGlobalDeclarations.gs_PatchUpdateURL = base & "/missing.txt"
                Assert.Equal("", mdlPatchUpdate.gp_GetUpdates(True))
                mdlGlobalDeclarations.gc_NewsURL = base & "/news.txt"
                Dim news As DataTable = NewsList.GetNews()
                Assert.Equal(2, news.Rows.Count)
                Assert.Equal("First|http://x/1|12/01/2013", String.Join("|", news.Rows(0).ItemArray))
                Assert.Equal("Second||", String.Join("|", news.Rows(1).ItemArray))
                mdlGlobalDeclarations.gc_NewsURL = "http://127.0.0.1:1/news.txt"
                Assert.Equal(0, NewsList.GetNews().Rows.Count)
            Finally
                mdlGlobalDeclarations.gs_PatchUpdateURL = savedPatch
                mdlGlobalDeclarations.gc_NewsURL = savedNews
                listener.Stop()
            End Try
        End Using
    End Sub

End Class
