Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' The start page and the dashboard (Home/Dashboard.aspx), through HTTP against the started site; the
''' edition-gated parts in the site hosted in this process (HostedSite), where the test sets the
''' licensed edition itself. Each test signs in a user of its own with data of its own.
''' </summary>
Public Class DashboardTests

    Private Const InvoicingChart As String = "DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D"
    Private Const ProfitabilityChart As String = "969EA518-5D3C-4FC1-AAF7-629D435A1206"
    Private Const ARChart As String = "3B3B98B5-875A-40C0-8699-CFB5E29BA0A7"
    Private Const RealizationChart As String = "1987C174-A270-481B-851C-950A984BC779"
    Private Const TEChart As String = "281CD783-2A42-4F31-ADAB-7F29CC6C61CA"
    Private Const HoursChart As String = "8F517A2F-664D-493F-8126-39B14DEEB9BE"

    ''' <summary>A user with a project (of which the user is the principal) and a day of data: two
    ''' slips, an appointment and a milestone, an open to-do, a contact.</summary>
    Private Class Day
        Public UserId, ProjectId As Guid
        Public Number, Name As String
        ' The 10th of last month: in the charts' default year, its day before in the same month.
        Public [Date] As Date = New Date(Date.Today.AddMonths(-1).Year, Date.Today.AddMonths(-1).Month, 10)
        Public ToDoId As Integer
    End Class

    Private Shared Function NewDay(Optional ByVal allowAll As Boolean = True) As Day
        Dim d As New Day
        Dim t As String = SiteData.Tag()
        d.Number = "P-" & t
        d.Name = "Project " & t
        d.UserId = SiteData.NewUser("User " & t, allowAll)
        d.ProjectId = SiteData.NewProject(d.UserId, d.Number, d.Name, principal:=d.UserId)
        SiteData.NewSlip(d.UserId, d.ProjectId, d.Date, 2.5)
        SiteData.NewSlip(d.UserId, d.ProjectId, d.Date, 0, expense:=True, total:=40)
        SiteData.NewSlip(d.UserId, d.ProjectId, d.Date.AddDays(-1), 7)
        SiteData.NewEvent(3, "Meeting " & t, d.Date.AddHours(10), d.UserId)
        SiteData.NewEvent(1, "Milestone " & t, d.Date.AddHours(9), d.UserId, d.ProjectId)
        SiteData.NewEvent(3, "Other day " & t, d.Date.AddDays(-1).AddHours(10), d.UserId)
        d.ToDoId = SiteData.NewEvent(2, "Call back " & t, d.Date, d.UserId, d.ProjectId)
        SiteData.NewEvent(2, "Done " & t, d.Date, d.UserId, d.ProjectId, done:=1)
        SiteData.NewContact(d.UserId, "Contact " & t, "Firm " & t)
        Return d
    End Function

    Private Shared Function SignedIn(ByVal userId As Guid, Optional ByVal client As PageClient = Nothing) As PageClient
        Dim c As PageClient = If(client, New PageClient())
        c.SignIn(userId.ToString())
        Assert.EndsWith("/Home/Dashboard.aspx", c.Url.AbsolutePath)
        Return c
    End Function

    ''' <summary>The data rows of a grid (header row left out).</summary>
    Private Shared Function GridRows(ByVal c As PageClient, ByVal id As String) As List(Of String())
        Return c.TableRows(id).Skip(1).ToList()
    End Function

    <Fact>
    Public Sub SignInSetsTheSession_AndAPageWithoutOneShowsTheTimeoutMessage()
        Dim anonymous As New PageClient()
        anonymous.GetPage("Home/Dashboard.aspx")
        Assert.Contains("Your session has expired", anonymous.Html)
        Assert.DoesNotContain("grid_Contacts", anonymous.Html)

        Dim d As Day = NewDay()
        Dim inactive As Guid = SiteData.NewUser("Inactive " & SiteData.Tag(), active:=0)
        Dim unlicensed As Guid = SiteData.NewUser("Unlicensed " & SiteData.Tag(), licensed:=0)
        Dim c As New PageClient()
        c.GetPage("Default.aspx")
        Dim listed As String = c.Element("lstUsers").ToLowerInvariant()
        Assert.Contains(d.UserId.ToString(), listed)
        Assert.DoesNotContain(inactive.ToString(), listed)
        Assert.DoesNotContain(unlicensed.ToString(), listed)

        ' The schema patches run on the sign-in: a database one version behind is brought up to this one.
        SiteData.Exec("UPDATE ol_client SET minor_version = 84")
        Try
            SignedIn(d.UserId, c)
            Assert.Equal(85, CInt(SiteData.Scalar("SELECT minor_version FROM ol_client")))
        Finally
            SiteData.Exec("UPDATE ol_client SET minor_version = 85")
        End Try
        ' The session's user, connection and privileges: the user's own rows, charts not locked.
        Assert.Contains(d.Name, c.Element("grid_Projects"))
        Assert.Contains("Contact ", c.Element("grid_Contacts"))
        Assert.DoesNotContain("ShowSecurityMessage('Use Charts on Home Screen'", Net.WebUtility.HtmlDecode(c.Html))
        Assert.Contains("Your session has expired", New PageClient().GetPage("Home/Dashboard.aspx"))

        ' A user without the chart privilege sees the chart boxes locked.
        Dim locked As PageClient = SignedIn(SiteData.NewUser("Locked " & SiteData.Tag(), allowAll:=False))
        Assert.Contains("ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;", Net.WebUtility.HtmlDecode(locked.Html))
    End Sub

    <Fact>
    Public Sub EachPanelListsItsRowsForADate_AndADateChangeIsKeptForTheNextVisit()
        Dim d As Day = NewDay()
        SiteData.SetPanel(d.UserId, "TimeExpense", True)
        SiteData.SetPanel(d.UserId, "News", False)
        Dim c As PageClient = SignedIn(d.UserId)
        Assert.Contains("checked", c.Element("chkTE"))
        Assert.DoesNotContain("checked", c.Element("chkNews"))
        ' News and the patch notice come from the update server (stubs/UpdateServer).
        Assert.Contains("Welcome to the new home screen", c.Element("DL_NewsAndUpdates"))
        Assert.Contains("A patch (13.0.86) is available", c.Element("info"))
        ' A notice kept for listed users: the list may be separated by ';' or ','.
        SiteData.Exec("INSERT INTO tbl_Systemsettings (setting_id, user_id, setting_key, setting_value) VALUES (newid(), '', 'UsersForUpdatePatchNotification', @p0)", Guid.NewGuid().ToString() & ";" & d.UserId.ToString() & "," & Guid.NewGuid().ToString())
        Try
            Assert.Contains("A patch (13.0.86) is available", SignedIn(d.UserId).Element("info"))
        Finally
            SiteData.Exec("DELETE FROM tbl_Systemsettings WHERE setting_key = 'UsersForUpdatePatchNotification'")
        End Try
        Assert.Equal({d.Number, d.Name}, GridRows(c, "grid_Projects").Single().Skip(1).Take(2).ToArray())
        Assert.Equal("Firm " & d.Name.Substring(8), GridRows(c, "grid_Contacts").Single()(2))
        Dim todo As String() = GridRows(c, "grid_ToDo_Dashboard").Single()
        Assert.Equal({d.ToDoId.ToString(), d.Number, d.Name, "Call back " & d.Name.Substring(8)}, todo.Take(4).ToArray())
        Assert.Empty(GridRows(c, "grid_TimeAndExpense_Dashboard"))

        Dim dayText As String = d.Date.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
        c.PostBack("txt_TEDate", fields:=New Dictionary(Of String, String) From {{"txt_TEDate", dayText}})
        Dim slips = GridRows(c, "grid_TimeAndExpense_Dashboard")
        Assert.Equal(2, slips.Count)
        Assert.All(slips, Sub(r) Assert.Equal(d.Number, r(1)))
        Assert.Equal("2.50", c.Element("lblTotalHrs").Split(">"c)(1).Split("<"c)(0))
        Assert.Contains("40.00", c.Element("lblTotalExp"))

        c.PostBack("txt_AandM", fields:=New Dictionary(Of String, String) From {{"txt_AandM", dayText}})
        Dim events = GridRows(c, "grid_Appointments_Dashboard")
        Assert.Equal({"Milestone ", "Meeting "}, events.Select(Function(r) r(4).Substring(0, r(4).IndexOf(" ") + 1)).ToArray())
        Assert.Contains("2 Events", c.Element("lblTotalEventsDisplay"))

        ' The next visit opens on the dates chosen.
        Dim again As PageClient = SignedIn(d.UserId)
        Assert.Equal(2, GridRows(again, "grid_TimeAndExpense_Dashboard").Count)
        Assert.Equal(2, GridRows(again, "grid_Appointments_Dashboard").Count)

        ' "List" opens the slip list with the day's slips.
        again.PostBack("lnk_ListTE")
        Assert.EndsWith("/TimeExpense/TEList.aspx", again.Url.AbsolutePath)
        Dim listed = Regex.Matches(again.Html, "name=""teChoice"" value='([^']+)'").Cast(Of Match).Select(Function(m) m.Groups(1).Value.ToUpperInvariant()).OrderBy(Function(x) x)
        Dim daySlips = SiteData.Table("SELECT time_expense_id FROM time_expense WHERE user_id = @p0 AND slip_date = @p1", d.UserId, d.Date).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString().ToUpperInvariant()).OrderBy(Function(x) x)
        Assert.Equal(daySlips, listed)
    End Sub

    <Fact>
    Public Sub AGridSortIsSavedAndRestored()
        Dim userId As Guid = SiteData.NewUser("Sorter " & SiteData.Tag())
        SiteData.NewContact(userId, "Beta " & SiteData.Tag())
        SiteData.NewContact(userId, "Alpha " & SiteData.Tag())
        Dim c As PageClient = SignedIn(userId)
        Dim names = Function(p As PageClient) GridRows(p, "grid_Contacts").Select(Function(r) r(1).Split(" "c)(0)).ToArray()
        Assert.Equal({"Alpha", "Beta"}, names(c))
        c.PostBack("grid_Contacts", "Sort$contact_name")
        Assert.Equal({"Alpha", "Beta"}, names(c))
        c.PostBack("grid_Contacts", "Sort$contact_name")
        Assert.Equal({"Beta", "Alpha"}, names(c))
        Assert.Equal({"Beta", "Alpha"}, names(SignedIn(userId)))
    End Sub

    <Fact>
    Public Sub AToDoIsCompletedFromItsCheckBox()
        Dim d As Day = NewDay()
        Dim loose As Integer = SiteData.NewEvent(2, "No project " & SiteData.Tag(), d.Date, d.UserId)
        Dim c As PageClient = SignedIn(d.UserId)
        For Each id As Integer In {d.ToDoId, loose}
            ' The box's click calls CompleteToDo(this, id, number, name, project id), which passes them to the page method.
            Dim click As Match = Regex.Match(c.Html, "CompleteToDo\(this,&#39;" & id & "&#39;,&#39;(.*?)&#39;,&#39;(.*?)&#39;,&#39;(.*?)&#39;\)")
            Assert.True(click.Success, "no check box for to-do " & id)
            Dim args As String = String.Join(",", id, click.Groups(1).Value, click.Groups(2).Value, click.Groups(3).Value).Replace("\u0026", "&")
            c.PageMethod("fp_CompleteTask", "{""args"":""" & args & """}")
            Dim row As DataRow = SiteData.Table("SELECT flag_progress_done, clc_eventstatus, project_id FROM event WHERE event_id = @p0", id).Rows(0)
            Assert.Equal(1, CInt(row("flag_progress_done")))
            Assert.Equal("Done", row("clc_eventstatus"))
            Assert.Equal(If(id = loose, DBNull.Value, CObj(d.ProjectId)), row("project_id"))
        Next
        Assert.Empty(GridRows(SignedIn(d.UserId), "grid_ToDo_Dashboard"))
    End Sub

    ''' <summary>The points of each series of a rendered chart: legend text -> (x label -> y).</summary>
    Private Shared Function ChartSeries(ByVal c As PageClient, ByVal chartControl As String) As Dictionary(Of String, Dictionary(Of String, Double))
        Dim result As New Dictionary(Of String, Dictionary(Of String, Double))
        For Each table As Match In Regex.Matches(c.Element(chartControl), "<table\b.*?</table>", RegexOptions.Singleline)
            Dim legend As String = Net.WebUtility.HtmlDecode(Regex.Match(table.Value, "<caption>\s*(.*?)\s*</caption>", RegexOptions.Singleline).Groups(1).Value)
            result(legend) = PageClient.Rows(table.Value).Where(Function(r) r.Length = 2 AndAlso Not table.Value.Contains("<th>" & r(0))).
                ToDictionary(Function(r) r(0), Function(r) Double.Parse(r(1), CultureInfo.InvariantCulture))
        Next
        Return result
    End Function

    ''' <summary>What a chart's stored series SQL gives: month (or the one row's "") -> value. The page's
    ''' own limits go in after each WHERE: a saved filter's condition, or without one the last year to today.</summary>
    Private Shared Function Stored(ByVal chartId As String, ByVal label As String, ByVal column As String, Optional ByVal condition As String = Nothing) As Dictionary(Of String, Double)
        Dim sql As String = CStr(SiteData.Scalar("SELECT series_sql_query FROM chart_series WHERE chart_id = @p0 AND series_label = @p1", New Guid(chartId), label))
        Dim limit As String = If(condition Is Nothing,
            "WHERE {0} BETWEEN '" & Date.Today.AddYears(-1).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "' AND '" & Date.Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "' AND ",
            "WHERE " & condition & " AND ")
        sql = Regex.Replace(sql, "WHERE\s+(TE|I)\.", Function(m) String.Format(limit, If(m.Groups(1).Value = "I", "I.invoice_date", "TE.slip_date")) & m.Value.Substring(5).TrimStart())
        Dim dt As DataTable = SiteData.Table(sql)
        Return dt.Rows.Cast(Of DataRow).ToDictionary(Function(r) If(dt.Columns.Contains("MyMonthName"), CStr(r("MyMonthName")), ""), Function(r) CDbl(r(column)))
    End Function

    ''' <summary>A rendered month series holds the stored SQL's value for each of its months (0 for a
    ''' month of the x-axis without a value) and every month the stored SQL gives.</summary>
    Private Shared Sub AssertSeries(ByVal shown As Dictionary(Of String, Double), ByVal expected As Dictionary(Of String, Double))
        For Each key In expected.Keys
            Assert.True(shown.ContainsKey(key), "month " & key & " missing")
        Next
        For Each point In shown
            Assert.Equal(If(expected.ContainsKey(point.Key), expected(point.Key), 0), point.Value, 2)
        Next
    End Sub

    ''' <summary>Invoicing, profitability, realization and receivables as their stored SQL gives them,
    ''' each chart with the condition of its saved filter (filters: chart id -> condition), if any.</summary>
    Private Shared Sub AssertOpenCharts(ByVal c As PageClient, ByVal filters As Dictionary(Of String, String))
        Dim limit = Function(chartId As String) If(filters.ContainsKey(chartId), filters(chartId), Nothing)
        Dim invoicing = ChartSeries(c, "Invoicing_Chart")
        AssertSeries(invoicing("Invoices"), Stored(InvoicingChart, "Invoices", "Amount", limit(InvoicingChart)))
        Dim profit = ChartSeries(c, "Profitability_Chart")
        AssertSeries(profit("Gross"), Stored(ProfitabilityChart, "Gross", "MyRevenue", limit(ProfitabilityChart)))
        AssertSeries(profit("Cost"), Stored(ProfitabilityChart, "Cost", "TOTALCOST", limit(ProfitabilityChart)))
        Assert.NotEmpty(profit("Profit"))
        Assert.Equal(profit("Gross").Keys, profit("Profit").Keys)
        For Each key In profit("Profit").Keys
            Assert.Equal(profit("Gross")(key) - profit("Cost")(key), profit("Profit")(key), 2)
        Next
        Dim realization = ChartSeries(c, "Realization_Chart")
        AssertSeries(realization("Charge"), Stored(RealizationChart, "Charge", "EFFICIENCY", limit(RealizationChart)))
        AssertSeries(realization("No Charge"), Stored(RealizationChart, "No Charge", "EFFICIENCY", limit(RealizationChart)))
        Dim ar = ChartSeries(c, "AR_Chart")
        Dim buckets = {"0-30", "31-60", "61-90", ">90"}, labels = {"Current", "31-60", "61-90", ">90"}
        For i As Integer = 0 To 3
            Assert.Equal(Stored(ARChart, labels(i), "TOTAL")(""), ar(buckets(i))(buckets(i)), 2)
        Next
    End Sub

    Private Shared Sub SaveFilter(ByVal userId As Guid, ByVal chartId As String, ByVal principals As String, ByVal departments As String, Optional ByVal range As String = "-None-")
        SiteData.Exec("INSERT INTO ChartFilters (chart_filter_id, user_id, form_name, chart_id, filter_range, userfilter, departmentfilter, flagExcludeCurMonth, flagActiveProjects, ChargeStatus, reimbStatus, ol_client_id) " &
                      "VALUES (newid(), @p0, 'Dashboard', @p1, @p4, @p2, @p3, 0, 0, 0, 0, 1)", userId, New Guid(chartId), principals, departments, range)
    End Sub

    <Fact>
    Public Sub EachChartShowsTheSeriesOfItsStoredSql_WithAndWithoutSavedFilters()
        Dim d As Day = NewDay()
        Dim month As String = d.Date.Month & "/" & d.Date.Year
        SiteData.NewInvoice(d.ProjectId, d.Date, 1000, 400)
        SiteData.NewInvoice(d.ProjectId, d.Date.AddMonths(-1), 300, 300)
        SiteData.NewInvoice(d.ProjectId, Date.Today, 50, 0)
        SiteData.NewSlip(d.UserId, d.ProjectId, d.Date, 1.5, chargeStatus:=0)
        AssertOpenCharts(SignedIn(d.UserId), New Dictionary(Of String, String))

        ' Saved filters: invoicing by this principal in another department (nothing of this user's), then
        ' profitability by this principal alone over last month, which must not take the department over
        ' from invoicing; a principal and a department no longer listed are skipped.
        Dim elsewhere As String = "Elsewhere " & SiteData.Tag()
        SiteData.NewProject(SiteData.NewUser("Other " & SiteData.Tag()), "X-" & SiteData.Tag(), "Other project", department:=elsewhere)
        SaveFilter(d.UserId, InvoicingChart, d.UserId.ToString(), elsewhere)
        SaveFilter(d.UserId, ProfitabilityChart, Guid.NewGuid().ToString() & "," & d.UserId.ToString(), "Removed " & SiteData.Tag(), "Last Month")
        Dim mine As String = "P.principle_id = '" & d.UserId.ToString() & "'"
        Dim lastMonth As New Date(d.Date.Year, d.Date.Month, 1)
        Dim filters As New Dictionary(Of String, String) From {{InvoicingChart, mine & " AND P.department = '" & elsewhere & "'"},
            {ProfitabilityChart, mine & " AND {0} BETWEEN '" & lastMonth.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "' AND '" & lastMonth.AddMonths(1).AddDays(-1).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "'"}}
        Dim c As PageClient = SignedIn(d.UserId)
        AssertOpenCharts(c, filters)
        Assert.Empty(ChartSeries(c, "Invoicing_Chart")("Invoices"))
        Assert.Equal({month}, ChartSeries(c, "Profitability_Chart")("Gross").Keys)
        Assert.Equal(1000, ChartSeries(c, "Profitability_Chart")("Gross")(month), 2)

        ' A filter chosen in the filter box and saved: the chart shows it at once and on the next visit.
        Dim principalBox As String = Regex.Match(c.Element("chkPrincipal"), "name=""(chkPrincipal\$\d+)""[^>]*value=""" & d.UserId.ToString() & """", RegexOptions.IgnoreCase).Groups(1).Value
        c.PostBack("btnSaveFilters", fields:=New Dictionary(Of String, String) From {
            {"hdn_charId", RealizationChart}, {"hdnFilters_Realization", "True"}, {principalBox, d.UserId.ToString()}})
        Assert.Equal(d.UserId.ToString(), CStr(SiteData.Scalar("SELECT userfilter FROM ChartFilters WHERE user_id = @p0 AND chart_id = @p1", d.UserId, New Guid(RealizationChart))), ignoreCase:=True)
        filters(RealizationChart) = mine
        AssertOpenCharts(c, filters)
        c = SignedIn(d.UserId)
        AssertOpenCharts(c, filters)
        ' Charged 2.5 h + 7 h of 11 h.
        Assert.Equal(86.36, ChartSeries(c, "Realization_Chart")("Charge")(month), 2)
    End Sub

    <Fact>
    Public Sub EditionGatedPartsShowOnlyBehindTheLicence()
        Dim d As Day = NewDay()
        SiteData.NewSlip(d.UserId, d.ProjectId, d.Date, 10, costRate:=45)
        SiteData.NewInvoice(d.ProjectId, d.Date, 0, 0, tax:=100)
        Dim transId As Guid = Guid.NewGuid()
        SiteData.Exec("INSERT INTO transaction_table (trans_id, trans_no, project_id, transaction_date, ol_client_id) VALUES (@p0, 1, @p1, @p2, 1)", transId, d.ProjectId, d.Date)
        SiteData.Exec("INSERT INTO transaction_items (trans_item_id, trans_id, trans_type, amount, project_id, ol_client_id) VALUES (newid(), @p0, 'Payment', 1000, @p1, 1)", transId, d.ProjectId)
        For Each panel In {"Realization", "AccountsRecievable", "Contacts", "Projects"}
            SiteData.SetPanel(d.UserId, panel, True)
        Next
        Try
            ' No licence: the time & expense and hours charts and the performance grid stay empty.
            HostedSite.Host.SetEdition("")
            Dim c As PageClient = SignedIn(d.UserId, HostedSite.Client())
            Assert.Empty(ChartSeries(c, "chart_time_expense"))
            Assert.Empty(ChartSeries(c, "chart_Hrs"))
            Assert.Empty(GridRows(c, "grid_project_performance"))
            Assert.Contains("checked", c.Element("chkRealization"))

            HostedSite.Host.SetEdition("ENTERPRISE")
            c = SignedIn(d.UserId, HostedSite.Client())
            Dim te = ChartSeries(c, "chart_time_expense")
            For Each s In {("Charge", "Charge"), ("No Charge", "No Charge"), ("Internal", "Internal"), ("Reimb", "Reimb. - Expenses"), ("Non-Reimb", "Non-Reimb. - Expenses")}
                AssertSeries(te(s.Item1), Stored(TEChart, s.Item2, "FEES"))
            Next
            Dim hours = ChartSeries(c, "chart_Hrs")
            AssertSeries(hours("Charge"), Stored(HoursChart, "Charge", "Hours"))
            AssertSeries(hours("No Charge"), Stored(HoursChart, "No Charge", "Hours"))
            AssertSeries(hours("Internal"), Stored(HoursChart, "Internal", "FEES"))
            ' Cash 1000 less cost 2.5 h x 40 + 7 h x 40 + 10 h x 45 and tax 100.
            Dim performance As String() = GridRows(c, "grid_project_performance").Single()
            Assert.Equal(d.ProjectId.ToString(), performance(0), ignoreCase:=True)
            Assert.Equal(1000 - 100 - 380 - 450, CDbl(performance(5)), 2)
            Assert.Contains("display:none", c.Element("div5"))

            ' On a server whose dates are day first, the default year of each chart is the same.
            HostedSite.Host.SetCulture("en-GB")
            c = SignedIn(d.UserId, HostedSite.Client())
            AssertOpenCharts(c, New Dictionary(Of String, String))
            AssertSeries(ChartSeries(c, "chart_Hrs")("Charge"), Stored(HoursChart, "Charge", "Hours"))
            AssertSeries(ChartSeries(c, "chart_time_expense")("Charge"), Stored(TEChart, "Charge", "FEES"))
            HostedSite.Host.SetCulture("")

            ' A saved time & expense filter of this user's principal: the chart holds this user's slips only.
            SiteData.Exec("INSERT INTO ChartFilters (chart_filter_id, user_id, form_name, chart_id, filter_range, userfilter, departmentfilter, flagExcludeCurMonth, flagActiveProjects, ChargeStatus, reimbStatus, ol_client_id) " &
                          "VALUES (newid(), @p0, 'Dashboard', @p1, '-None-', @p2, '', 0, 0, 0, 0, 1)", d.UserId, New Guid(TEChart), d.UserId.ToString())
            te = ChartSeries(SignedIn(d.UserId, HostedSite.Client()), "chart_time_expense")
            Dim month As String = d.Date.Month & "/" & d.Date.Year
            Assert.Equal((2.5 + 7 + 10) * 100, te("Charge")(month), 2)
            Assert.Equal(40, te("Reimb")(month), 2)

            HostedSite.Host.SetEdition("BASIC")
            c = SignedIn(d.UserId, HostedSite.Client())
            Assert.DoesNotContain("checked", c.Element("chkRealization"))
            Assert.DoesNotContain("checked", c.Element("chkProjects"))
        Finally
            HostedSite.Host.SetCulture("")
            HostedSite.Host.SetEdition("")
        End Try
    End Sub

End Class
