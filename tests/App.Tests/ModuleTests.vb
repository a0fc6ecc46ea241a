Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ArchiOffice

''' <summary>The module rules the data classes and pages rest on.</summary>
Public Class ModuleTests

    ''' <summary>
    ''' Runs check in a new application domain, where the firm's formats are read from
    ''' preferences_locale on their first use, as a site reads them when it starts; gives the texts check
    ''' left in the domain's "results".
    ''' </summary>
    Private Shared Function AtStart(ByVal check As CrossAppDomainDelegate) As String()
        ' The new domain reuses this domain's setup, so it resolves the same assemblies and
        ' configuration, but its static fields start empty; that is why a preference written just
        ' before the call is seen.
        Dim domain As AppDomain = AppDomain.CreateDomain("Started", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' The callback runs inside the new domain and can hand values back only through
            ' SetData; GetData then brings the string array across the domain boundary.
            domain.DoCallBack(check)
            ' If check never stores "results", GetData gives Nothing and so does this function.
            Return CType(domain.GetData("results"), String())
        Finally
            ' Unloading in Finally discards the domain and its cached formats even when check
            ' throws.
            AppDomain.Unload(domain)
        End Try
    End Function

    ''' <summary>
    ''' With day-first dates, "25/12/2013", the Date and the filled Date? all convert to
    ''' "12/25/2013"; the empty Date? and "no date" give ""; ApplyDateFormat turns "12/25/2013" into
    ''' "25/12/2013" and leaves "" empty. The order here must match the expected array in the test
    ''' below.
    ''' </summary>
    Private Shared Sub DayFirstDates()
        Dim christmas As New Date(2013, 12, 25)
        Dim from As New TextBox With {.Text = "25/12/2013"}, upTo As New TextBox With {.Text = ""}, junk As New TextBox With {.Text = "soon"}
        Dim results As New List(Of String) From {
            AOCulture.gf_ConvertToSystemDate("25/12/2013"), AOCulture.gf_ConvertToSystemDate(christmas), AOCulture.gf_ConvertToSystemDate(New Date?(christmas)),
            AOCulture.gf_ConvertToSystemDate(New Date?()), AOCulture.gf_ConvertToSystemDate("no date"), AOCulture.gf_ApplyDateFormat("12/25/2013"), AOCulture.gf_ApplyDateFormat("")}
        ' Removing the format turns the from box into the system form "12/25/2013" and leaves the
        ' empty box empty; applying it again restores "25/12/2013".
        AOCulture.gf_RemoveFormat(AOCulture.Format.Date, from, upTo)
        results.Add(from.Text & "|" & upTo.Text)
        AOCulture.gf_ApplyFormat(AOCulture.Format.DateOnly, from, upTo)
        results.Add(from.Text & "|" & upTo.Text)
        ' Text that is not a date, such as "soon", comes back as "".
        AOCulture.gf_ApplyFormat(AOCulture.Format.DateTxt, junk)
        results.Add(junk.Text)
        AppDomain.CurrentDomain.SetData("results", results.ToArray())
    End Sub

    <Fact>
    Public Sub Dates_ConvertBetweenTheUsersFormatAndSystemDates()
        Using s As New AppSession
            Try
                ' The update has to come before AtStart, because the started domain reads the
                ' format on its first use.
                s.Exec("UPDATE preferences_locale SET date_format = 'DD/MM/YYYY'")
                Assert.Equal({"12/25/2013", "12/25/2013", "12/25/2013", "", "", "25/12/2013", "", "12/25/2013|", "25/12/2013|", ""}, AtStart(AddressOf DayFirstDates))
            Finally
                ' Restores the month-first format even when the assertion fails.
                s.Exec("UPDATE preferences_locale SET date_format = 'MM/DD/YYYY'")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Traced with the default settings, 1234.5 gives "$1,234.50", -3 gives "-$3.00", DBNull gives
    ''' "$0.00", the string "1234.5" is parsed like the number, and 1234.4 with 0 decimals gives
    ''' "$1,234"; "n/a" is returned unchanged.
    ''' </summary>
    Private Shared Sub Amounts()
        Dim culture As AOCulture = AOCulture.gf_GetAoCulture()
        AppDomain.CurrentDomain.SetData("results", New String() {
            AOCulture.gf_ApplyCurrencyFormat(1234.5), AOCulture.gf_ApplyCurrencyFormat(-3D, 2), AOCulture.gf_ApplyCurrencyFormat(DBNull.Value, 2),
            AOCulture.gf_ApplyCurrencyFormat("1234.5", 2), AOCulture.gf_ApplyCurrencyFormat(1234.4, 0), AOCulture.gf_ApplyDecimalFormat(1234.5),
            AOCulture.gf_ApplyCurrencyFormat("n/a", 2), AOCulture.gf_getCurrencySymbol(), culture.AOCultInfo.NumberFormat.CurrencyDecimalSeparator, culture.AOCultSymbPos.ToString()})
    End Sub

    <Fact>
    Public Sub Currency_UsesTheFirmsSymbolAndSeparators()
        Using s As New AppSession
            ' This first run happens before any update, so it sees the '$' symbol with '.' and ','
            ' separators.
            Assert.Equal({"$1,234.50", "-$3.00", "$0.00", "$1,234.50", "$1,234", "1,234.50", "n/a", "$", ".", "0"}, AtStart(AddressOf Amounts))
            Try
                ' The symbol keeps its trailing space and the minus sign goes before it, giving
                ' "EUR 1.234,50" and "-EUR 3,00".
                s.Exec("UPDATE preferences_locale SET currency_symbol = 'EUR ', decimal_separator = ',', group_separator = '.'")
                Assert.Equal({"EUR 1.234,50", "-EUR 3,00", "EUR 0,00", "EUR 1.234,50", "EUR 1.234", "1.234,50", "n/a", "EUR ", ",", "0"}, AtStart(AddressOf Amounts))
            Finally
                s.Exec("UPDATE preferences_locale SET currency_symbol = '$', decimal_separator = '.', group_separator = ','")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Security_ArraysFollowTheUsersPrivileges()
        Using s As New AppSession
            ' Each call adds one privilege row for the session's user, with the privilege id as
            ' @p0 and the allowed flag as @p1.
            Dim allow = Sub(privilegeId As Object, allowed As Integer) s.Exec("INSERT INTO user_security_privilege (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id, is_custom) VALUES (newid(), @p0, @p1, @p2, 1, 0)", privilegeId, allowed, s.UserId)
            allow(New Guid("00000006-0000-0000-0000-000000000101"), 1)
            allow(New Guid("00000006-0000-0000-0000-000000000001"), 0)
            allow(s.Scalar("SELECT security_privilege_id FROM security_privilege WHERE code = 'view_values'"), 1)
            Dim projects As String() = Security.gf_getSecurity(Security.SecModules.Projects)
            ' After the rows above, the Projects array has 102 entries, in which the first two
            ' read "0" and the last reads "1".
            Assert.Equal(102, projects.Length)
            Assert.Equal("0|0|1", projects(0) & "|" & projects(1) & "|" & projects(101))
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.Projects, "access_general_quickview"))
            Assert.True(Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values"))
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "delete_all"))
            ' The same code, view_values, is allowed for TimeExpense but not for Projects, so
            ' codes are looked up per module.
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.Projects, "view_values"))
            ' Without a user in the session, the array comes back empty and every single check is
            ' False.
            s.Session("gs_user_id") = Nothing
            Assert.Empty(Security.gf_getSecurity(Security.SecModules.Projects))
            Assert.False(Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values"))
        End Using
    End Sub

    <Fact>
    Public Sub DataRowComparer_MatchesRowsByTheirValues()
        Dim table As New DataTable
        table.Columns.Add("id", GetType(Integer))
        table.Columns.Add("name", GetType(String))
        table.Rows.Add(1, "a")
        table.Rows.Add(1, "a")
        table.Rows.Add(1, "b")
        Dim comparer As New ArchiOffice.DataRowComparer(Of DataRow)
        Assert.True(comparer.Equals(table.Rows(0), table.Rows(1)))
        ' Equal rows must also hash equally, or Distinct would not group them; the three rows
        ' reduce to two.
        Assert.Equal(comparer.GetHashCode(table.Rows(0)), comparer.GetHashCode(table.Rows(1)))
        Assert.False(comparer.Equals(table.Rows(0), table.Rows(2)))
        Assert.Equal(2, table.Rows.Cast(Of DataRow).Distinct(comparer).Count())
    End Sub

    ''' <summary>A page that shows an alert in its load, as the report printer does.</summary>
    Private Class HelperPage
        Inherits Page

        ''' <summary>
        ''' The page has no markup, so its server form is added during init, before OnLoad calls
        ''' Alert.Show.
        ''' </summary>
        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            Controls.Add(New HtmlControls.HtmlForm With {.ID = "form1"})
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            Alert.Show("Can't open it")
        End Sub
    End Class

    <Fact>
    Public Sub Alert_PutsItsScriptIntoThePage()
        Using s As New AppSession
            Dim output As New StringWriter()
            ' The worker request writes the response into output, so the rendered page can be read
            ' as text without a web server.
            Dim context As New HttpContext(New Hosting.SimpleWorkerRequest("Helpers.aspx", "", output))
            Dim page As New HelperPage()
            context.Handler = page
            HttpContext.Current = context
            page.ProcessRequest(context)
            ' Flushing pushes the buffered response into the writer before it is read.
            context.Response.Flush()
            Dim html As String = output.ToString()
            Assert.Contains("alert('Can\u0027t open it');", html)
        End Using
        ' Each quote is escaped for a single-quoted script string: one letter between two, and one at the end.
        Assert.Equal("say \'a\' now", Alert.RemoveSingleQuotes("say 'a' now"))
        Assert.Equal("the users\'", JS.RemoveSingleQuotes("the users'"))
    End Sub

End Class
