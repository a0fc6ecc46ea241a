Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' The list pages (Cal/CalendarFilter, Cal/EventList, ListForms/InvoiceList, TimeExpense/TEList,
''' Preferences/UsersQuickView) and the report window (ReportCenter/ReportView), through HTTP against the
''' started site. Each test signs in a user of its own with data of its own; the lists are narrowed to
''' that data by their own filters and finds, as the rows of other tests share the database.
''' </summary>
Public Class ListPageTests

    ''' <summary>
    ''' Each call gives a new client, so a test that signs in two users (as the outsider check does)
    ''' keeps their sign-ins apart. The user id's text is what the sign-in takes.
    ''' </summary>
    Private Shared Function SignedIn(ByVal userId As Guid) As PageClient
        Dim c As New PageClient()
        c.SignIn(userId.ToString())
        Return c
    End Function

    ''' <summary>Form values from name, value pairs.</summary>
    Private Shared Function F(ByVal ParamArray pairs() As String) As Dictionary(Of String, String)
        ' Names sit at even indexes and values at the odd index after them. F("a", "1", "b", "2")
        ' gives {a: 1, b: 2}. A repeated name keeps its last value. With an odd count the last
        ' name has no partner and is dropped: F("a") runs the loop 0 To -1 and gives an empty
        ' dictionary.
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 2 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>A click on the page's find icon with the text in txtFind.</summary>
    Private Shared Sub Find(ByVal c As PageClient, ByVal text As String)
        ' An image button's click reaches the server as its name with ".x" and ".y" coordinates,
        ' so these two fields stand for the click. The coordinates themselves are never read here.
        c.PostBack(fields:=F("txtFind", text, "cmdFind.x", "1", "cmdFind.y", "1"))
    End Sub

    ''' <summary>The cells under one header of a table's data rows (pager rows left out).</summary>
    Private Shared Function Column(ByVal rows As List(Of String()), ByVal header As String) As String()
        ' The first row is taken as the header row. If the header is missing, i is -1, and any
        ' data row then throws on r(-1).
        Dim i As Integer = Array.IndexOf(rows(0), header)
        ' A row whose cell count differs from the header's, such as a pager row, is skipped. With
        ' headers {Name, Date} and rows {A, x} and {"1 2"}, the result is {A}. A table with only a
        ' header gives an empty array.
        Return rows.Skip(1).Where(Function(r) r.Length = rows(0).Length).Select(Function(r) r(i)).ToArray()
    End Function

    Private Shared Function Day(ByVal d As Date) As String
        ' The invariant culture keeps "/" as the separator whatever culture the test runs under.
        ' For example, 4 March 2003 gives "03/04/2003", the form the pages' date fields take.
        Return d.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The records count the page's script shows for a grid.</summary>
    Private Shared Function Total(ByVal c As PageClient, ByVal grid As String) As Integer
        ' The grid's name goes into the pattern unescaped, and the pattern only matches a page
        ' size of 25. From "gf_SetGridTotalRecords('gridTE', 3, 25);" it reads 3. When nothing
        ' matches, the group is empty and CInt throws, so a missing count fails the test.
        Return CInt(Regex.Match(c.Html, "gf_SetGridTotalRecords\('" & grid & "', (\d+), 25\);").Groups(1).Value)
    End Function

    ''' <summary>Opens the report window a print asked for (in its own client); gives the report's rows.</summary>
    Private Shared Function OpenReport(ByVal c As PageClient, Optional ByVal window As PageClient = Nothing) As List(Of String())
        ' The URL is taken without its leading "../", which leaves a path that GetPage can use
        ' relative to the site.
        Dim m As Match = Regex.Match(c.Html, "window\.open\('\.\./(ReportCenter/ReportView\.aspx\?SessionName=[^']+)'")
        Assert.True(m.Success, "the print opened no report")
        ' A caller passes its own window when it must read more of that page afterwards (another
        ' table, or a later postback). Otherwise a fresh client is used and then dropped.
        window = If(window, New PageClient())
        ' The report window gets the printing client's cookies, so it asks for the SessionName
        ' inside the same session that the print stored the report in.
        window.Cookies.Add(c.Cookies.GetCookies(New Uri(PageClient.BaseUrl)))
        window.GetPage(m.Groups(1).Value)
        ' Singleline lets ".*?" span lines. Because the match is lazy, only the first report-rows
        ' table is taken.
        Return PageClient.Rows(Regex.Match(window.Html, "<table class=""report-rows"">.*?</table>", RegexOptions.Singleline).Value)
    End Function

    ''' <summary>A column of a slip (time_expense row).</summary>
    Private Shared Function Slip(ByVal id As Guid, ByVal column As String) As Object
        ' The column name is joined into the SQL text, while the id goes in as a parameter. The
        ' delete checks below read a row that no longer exists as Nothing.
        Return SiteData.Scalar("SELECT " & column & " FROM time_expense WHERE time_expense_id = @p0", id)
    End Function

    <Fact>
    Public Sub CalendarFilter_FiltersTheEvents_AndKeepsTheFiltersForTheNextVisit()
        ' The tag goes into every name made here, so the text filter and finds below pick this
        ' test's rows out of the shared database.
        Dim t As String = SiteData.Tag()
        Dim u As Guid = SiteData.NewUser("Cal " & t), other As Guid = SiteData.NewUser("Other " & t)
        Dim p As Guid = SiteData.NewProject(u, "C-" & t, "Cal project " & t)
        Dim contact As Guid = SiteData.NewContact(u, "Guest " & t)
        Dim start As New Date(2003, 3, 3, 10, 0, 0)
        Dim e1 As Integer = SiteData.NewEvent(3, "Alpha " & t, start, u, p)
        Dim e2 As Integer = SiteData.NewEvent(2, "Beta " & t, start.AddDays(3), other)
        ' One statement makes e1 Open and an Appointment, and e2 Done and a To Do. That way the
        ' status filter below separates the two events.
        SiteData.Exec("UPDATE event SET clc_eventstatus = CASE WHEN event_id = @p0 THEN 'Open' ELSE 'Done' END, event_type = CASE WHEN event_id = @p0 THEN 'Appointment' ELSE 'To Do' END WHERE event_id IN (@p0, @p1)", e1, e2)
        ' Only e1 gets the contact as attendee, so ddlAssignedContact must pick Alpha alone.
        SiteData.Exec("INSERT INTO event_attendee (event_attendee_id, event_id, contact_id, clc_user_name, ol_client_id) VALUES (newid(), @p0, @p1, 'Guest', 1)", e1, contact)

        Dim c As PageClient = SignedIn(u)
        c.GetPage("Cal/CalendarFilter.aspx?page=Calendar")
        ' This is a function rather than a value, so it rereads the grid from whatever page c
        ' holds after each postback.
        Dim names As Func(Of String()) = Function() Column(c.TableRows("grdCalendar"), "Name")
        ' The text filter narrows the list to the two tagged events. Each filter below is applied
        ' on top of it.
        c.PostBack("txtevent", fields:=F("txtevent", t))
        Assert.Equal({"Alpha " & t, "Beta " & t}, names())
        ' Each triple holds a filter control, the value to post, and the first word of the one
        ' event it must leave.
        For Each filter As String() In New String()() {New String() {"ddlProjectNo", p.ToString(), "Alpha"}, New String() {"ddlType", "00000002-0000-0000-0000-000000000000", "Beta"},
                New String() {"ddlAssignedUser", other.ToString(), "Beta"}, New String() {"ddlStatus", "Open", "Alpha"}, New String() {"ddlAssignedContact", contact.ToString(), "Alpha"}}
            c.PostBack(filter(0), fields:=F(filter(0), filter(1)))
            Assert.Equal({filter(2) & " " & t}, names())
            ' Each filter is put back to "all" before the next one is tried, so they don't pile
            ' up. For ddlStatus that value is "", and for the other lists it is the empty Guid.
            c.PostBack(filter(0), fields:=F(filter(0), If(filter(0) = "ddlStatus", "", Guid.Empty.ToString())))
        Next
        ' An event with two users is found by each of them.
        SiteData.Exec("INSERT INTO event_attendee (event_attendee_id, event_id, user_id, ol_client_id) VALUES (newid(), @p0, @p1, 1)", e2, u)
        ' With u now an attendee of e2, the user filter matches events by attendee as well as
        ' owner: u finds both events, while other still finds only Beta.
        c.PostBack("ddlAssignedUser", fields:=F("ddlAssignedUser", u.ToString()))
        Assert.Equal({"Alpha " & t, "Beta " & t}, names())
        c.PostBack("ddlAssignedUser", fields:=F("ddlAssignedUser", other.ToString()))
        Assert.Equal({"Beta " & t}, names())
        c.PostBack("ddlAssignedUser", fields:=F("ddlAssignedUser", Guid.Empty.ToString()))
        ' Start is 03/03/2003, so the range is 03/04/2003 to 03/08/2003. It keeps Beta (03/06) and
        ' drops Alpha (03/03).
        c.PostBack("txtdateto", fields:=F("txtFromDate", Day(start.AddDays(1)), "txtdateto", Day(start.AddDays(5))))
        Assert.Equal({"Beta " & t}, names())

        ' The filters are kept in the session and the list follows them when the page is opened again.
        c.PostBack("ddlType", fields:=F("ddlType", "00000002-0000-0000-0000-000000000000"))
        ' A plain GET, not a postback, so the list, txtevent and ddlType can only come back from
        ' the session. The date range kept from 298 also still applies.
        c.GetPage("Cal/CalendarFilter.aspx?page=Calendar")
        Assert.Equal({"Beta " & t}, names())
        Assert.Equal(t, PageClient.FormFields(c.Html)("txtevent"))
        Assert.Equal("00000002-0000-0000-0000-000000000000", PageClient.FormFields(c.Html)("ddlType"))
        ' The page's hidden fields (JS.RegisterHiddenField): no licensed edition, and the product mode.
        Assert.Equal("", PageClient.FormFields(c.Html)("hdnFlavor"))
        Assert.NotEqual("", PageClient.FormFields(c.Html)("hdnMode"))
        ' Paging: 26 found events are two pages of 25 and 1.
        For i As Integer = 1 To 25
            ' These 25 events share e2's owner and type, and fall at day 4, inside the kept date
            ' range. With Beta that makes 26 matches under the kept filters.
            SiteData.NewEvent(2, "Page" & i & " " & t, start.AddDays(4), other)
        Next
        c.GetPage("Cal/CalendarFilter.aspx?page=Calendar")
        Assert.Equal(25, names().Length)
        ' "Page$2" is the GridView paging argument. With 25 rows a page, 26 rows leave 1 on the
        ' second page.
        c.PostBack("grdCalendar", "Page$2")
        Assert.Equal(1, names().Length)
    End Sub

    <Fact>
    Public Sub EventList_FindsSortsAndCounts_AndTheSortIsKept()
        Dim t As String = SiteData.Tag()
        Dim u As Guid = SiteData.NewUser("Events " & t)
        SiteData.NewEvent(3, "Gamma " & t, New Date(2004, 4, 4, 9, 0, 0), u)
        SiteData.NewEvent(3, "Delta " & t, New Date(2004, 4, 5, 9, 0, 0), u)
        Dim c As PageClient = SignedIn(u)
        c.GetPage("Cal/EventList.aspx?page=Calendar")
        Find(c, t)
        ' The find's own order isn't the point here, so the names are sorted before the
        ' comparison.
        Assert.Equal({"Delta " & t, "Gamma " & t}, Column(c.TableRows("gridEventList"), "Name").OrderBy(Function(n) n))
        Assert.Equal(2, Total(c, "gridEventList"))

        ' Sorting by name (descending first) lists every event; the count is that of the sorted list.
        c.PostBack(Regex.Match(c.Html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">Name</a>").Groups(1).Value)
        Dim sorted As String() = Column(c.TableRows("gridEventList"), "Name")
        ' Descending comes first. The order is compared case-insensitively in the current culture,
        ' as the grid's sort is expected to give.
        Assert.Equal(sorted.OrderByDescending(Function(n) n, StringComparer.CurrentCultureIgnoreCase), sorted)
        ' After the sort the grid counts every event of firm 1, other tests' rows included, so the
        ' expected value is counted live rather than fixed.
        Assert.Equal(CInt(SiteData.Scalar("SELECT COUNT(*) FROM event WHERE ol_client_id = 1")), Total(c, "gridEventList"))
        c.GetPage("Cal/EventList.aspx?page=Calendar")
        ' A fresh GET shows the Name header still marked descending, so the sort was kept for the
        ' next visit.
        Assert.Matches("class=""gridHeaderSortDESC""><a [^>]*>Name</a>", c.Html)
    End Sub

    <Fact>
    Public Sub EventList_DeletesAnEventOrASeries_WithAttendeesAndDocuments_AndDuplicates()
        Dim t As String = SiteData.Tag()
        Dim u As Guid = SiteData.NewUser("Events " & t)
        Dim series As Guid = Guid.NewGuid()
        ' The recurrence row exists so the series delete has something of its own to remove.
        SiteData.Exec("INSERT INTO event_recurrence (event_recurrence_id) VALUES (@p0)", series)
        ' Four events, Ev0 to Ev3, on 5 to 8 May 2005.
        Dim ids As Integer() = Enumerable.Range(0, 4).Select(Function(i) SiteData.NewEvent(3, "Ev" & i & " " & t, New Date(2005, 5, 5 + i, 9, 0, 0), u)).ToArray()
        For Each id As Integer In ids
            ' Each event gets one document, so the removal of documents can be counted per event.
            SiteData.Exec("INSERT INTO event_document (event_document_id, event_id, document_id, ol_client_id) VALUES (newid(), @p0, newid(), 1)", id)
        Next
        ' Ev1 and Ev2 make up the series. Ev0 is deleted alone, and Ev3 stays for the checks
        ' further down.
        SiteData.Exec("UPDATE event SET event_recurrence_id = @p0 WHERE event_id IN (@p1, @p2)", series, ids(1), ids(2))
        ' Ev2 gets no sync row, so only Ev0 and Ev1 may appear among the sync deletions, with sync
        ' ids "o" plus the event id.
        For Each id As Integer In {ids(0), ids(1), ids(3)}
            SiteData.Exec("INSERT INTO user_sync_event (user_sync_event_id, event_id, user_id, sync_id_outlook, ol_client_id) VALUES (newid(), @p0, @p1, @p2, 1)", id, u, "o" & id)
        Next
        ' This counts one table's rows for the four events; the table name is joined into the SQL.
        ' After both deletes, only Ev3's rows should be left.
        Dim rows As Func(Of String, Integer) = Function(table) CInt(SiteData.Scalar("SELECT COUNT(*) FROM " & table & " WHERE event_id IN (@p0, @p1, @p2, @p3)", ids(0), ids(1), ids(2), ids(3)))

        Dim c As PageClient = SignedIn(u)
        c.GetPage("Cal/EventList.aspx?page=Calendar")
        Find(c, t)
        ' The first postback deletes Ev0 alone, and the second deletes the whole series (Ev1 and
        ' Ev2).
        c.PostBack(fields:=F("hiddenEventID", ids(0).ToString()), button:="cmdPnlDeleteCurrentEvent")
        c.PostBack(fields:=F("hiddenEventRecurrenceID", series.ToString()), button:="cmdPnlDeletewholeSeries")
        Assert.Equal(1, rows("event"))
        Assert.Equal(1, rows("event_attendee"))
        Assert.Equal(1, rows("event_document"))
        ' Deleting the series removes the recurrence row as well as its events.
        Assert.Equal(0, CInt(SiteData.Scalar("SELECT COUNT(*) FROM event_recurrence WHERE event_recurrence_id = @p0", series)))
        ' The users' synchronisation learns of the deleted events, with their sync ids.
        Assert.Equal(1, rows("user_sync_event"))
        ' ORDER BY event_id puts Ev0's sync id before Ev1's, the order the expected array takes.
        Assert.Equal({"o" & ids(0), "o" & ids(1)}, SiteData.Table("SELECT sync_id_outlook FROM sync_deleted_items WHERE user_id = @p0 AND item_type = 'Event' ORDER BY event_id", u).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())

        ' Neither a user without the rights nor an event of another firm is deleted or duplicated.
        Dim outsider As PageClient = SignedIn(SiteData.NewUser("Outsider " & t, allowAll:=False))
        outsider.GetPage("Cal/EventList.aspx?page=Calendar")
        outsider.PostBack(fields:=F("hiddenEventID", ids(3).ToString()), button:="cmdPnlDeleteCurrentEvent")
        outsider.PostBack("fpDuplicateRecord", ids(3).ToString())
        ' Moving Ev3 to firm 2 makes it another firm's event for c. It is moved back at 378 so the
        ' duplicate below can find it.
        SiteData.Exec("UPDATE event SET ol_client_id = 2 WHERE event_id = @p0", ids(3))
        c.PostBack(fields:=F("hiddenEventID", ids(3).ToString()), button:="cmdPnlDeleteCurrentEvent")
        c.PostBack("fpDuplicateRecord", ids(3).ToString())
        SiteData.Exec("UPDATE event SET ol_client_id = 1 WHERE event_id = @p0", ids(3))
        ' Exactly one Ev3 remains, so neither the outsider nor the cross-firm attempts deleted or
        ' duplicated it.
        Assert.Equal(1, CInt(SiteData.Scalar("SELECT COUNT(*) FROM event WHERE name = @p0", "Ev3 " & t)))

        ' A duplicate: a new event with the attendees and documents of the first, then opened.
        c.GetPage("Cal/EventList.aspx?page=Calendar")
        c.PostBack("fpDuplicateRecord", ids(3).ToString())
        ' The copy keeps Ev3's name; MAX picks the newer event_id of the two rows with that name.
        Dim copy As Integer = CInt(SiteData.Scalar("SELECT MAX(event_id) FROM event WHERE name = @p0", "Ev3 " & t))
        Assert.NotEqual(ids(3), copy)
        ' After duplicating, the client lands on the new event's page, which names the copy in its
        ' query.
        Assert.Contains("pEventID=" & copy, c.Url.Query)
        Assert.Equal(u, CType(SiteData.Scalar("SELECT created_by_id FROM event WHERE event_id = @p0", copy), Guid))
        Assert.Equal(1, CInt(SiteData.Scalar("SELECT COUNT(*) FROM event_attendee WHERE event_id = @p0 AND user_id = @p1", copy, u)))
        Assert.Equal(1, CInt(SiteData.Scalar("SELECT COUNT(*) FROM event_document WHERE event_id = @p0", copy)))
    End Sub

    ''' <summary>A project led by a named leader, with two finalized invoices.</summary>
    Private Class Billing
        ''' <summary>
        ''' Field initializers run in order before the constructor body, so UserId and ProjectId
        ''' exist when New runs.
        ''' </summary>
        Public Tag As String = SiteData.Tag()
        Public UserId As Guid = SiteData.NewUser("Biller " & Tag)
        Public ProjectId As Guid = SiteData.NewProject(UserId, "B-" & Tag, "Billed " & Tag)
        Public Invoices As Guid()
        Public Numbers As String()
        Public Sub New()
            ' The leader's name is the find text, and it matches both invoices of this project.
            SiteData.Exec("UPDATE project SET clc_project_leader_name = @p0 WHERE project_id = @p1", "Leader " & Tag, ProjectId)
            ' The amounts 100 and 250 are what make the $350.00 sum checked in the list.
            Invoices = {SiteData.NewInvoice(ProjectId, New Date(2006, 6, 1), 100, 0), SiteData.NewInvoice(ProjectId, New Date(2006, 7, 1), 250, 250)}
            ' NewInvoice gives ids, and the numbers shown in the grid are read back here.
            Numbers = Invoices.Select(Function(i) CStr(SiteData.Scalar("SELECT invoice_number FROM invoice WHERE invoice_id = @p0", i))).ToArray()
        End Sub
    End Class

    <Fact>
    Public Sub InvoiceList_FindsSortsAndKeepsTheSort_AndDropsADeletedInvoice()
        Dim b As New Billing()
        Dim c As PageClient = SignedIn(b.UserId)
        c.GetPage("ListForms/InvoiceList.aspx?page=Billing&requestFromSearch=1")
        Find(c, "Leader " & b.Tag)
        ' Both sides are sorted, so only the set of numbers is compared.
        Assert.Equal(b.Numbers.OrderBy(Function(n) n), Column(c.TableRows("grdInvoices"), "Invoice #").OrderBy(Function(n) n))
        Assert.Equal("$350.00", PageClient.FormFields(c.Html)("txtSumTotalInvoice"))
        ' A find by one invoice number narrows the list to that invoice.
        Find(c, b.Numbers(1))
        Assert.Equal({b.Numbers(1)}, Column(c.TableRows("grdInvoices"), "Invoice #"))

        ' Sorting works on the last found list; the sort is kept for the next visit.
        Find(c, "Leader " & b.Tag)
        ' "Sort$invoice_number" is the GridView sort argument. The first sort on a column gives
        ' descending order.
        c.PostBack("grdInvoices", "Sort$invoice_number")
        Assert.Equal(b.Numbers.OrderByDescending(Function(n) n), Column(c.TableRows("grdInvoices"), "Invoice #"))
        c.GetPage("ListForms/InvoiceList.aspx?page=Billing")
        Assert.Matches("class=""gridHeaderSortDESC"" scope=""col""><a [^>]*>Invoice #</a>", c.Html)

        ' An invoice deleted elsewhere leaves the list (and its count) on the refresh that names it.
        Dim before As Integer = Total(c, "grdInvoices")
        ' The invoice is removed behind the page's back. The postback with argument InvDel then
        ' names it, and the refreshed count drops by one.
        SiteData.Exec("DELETE FROM invoice WHERE invoice_id = @p0", b.Invoices(0))
        c.PostBack("", "InvDel", F("hdnInvId", b.Invoices(0).ToString()))
        Assert.Equal(before - 1, Total(c, "grdInvoices"))
    End Sub

    ''' <summary>A project with two phases and a job code, a finalized invoice, and three slips of the
    ''' user: a time slip billed on the invoice, a complete time slip and a complete expense slip.</summary>
    Private Class Slips
        Public Tag As String = SiteData.Tag()
        Public UserId As Guid = SiteData.NewUser("Slipper " & Tag)
        Public ProjectId As Guid = SiteData.NewProject(UserId, "T-" & Tag, "Slips " & Tag)
        ''' <summary>
        ''' The ids are made here so the inserts below and the tests can name these rows.
        ''' </summary>
        Public Phases As Guid() = {Guid.NewGuid(), Guid.NewGuid()}
        Public JobCode As Guid = Guid.NewGuid()
        Public Invoice As Guid = SiteData.NewInvoice(ProjectId, New Date(2007, 7, 31), 200, 200)
        Public Billed, Time, Expense As Guid
        Public Sub New()
            For i As Integer = 0 To 1
                SiteData.Exec("INSERT INTO project_phase (project_phase_id, project_id, phase_name) VALUES (@p0, @p1, @p2)", Phases(i), ProjectId, "Phase" & i & " " & Tag)
            Next
            SiteData.Exec("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, ol_client_id) VALUES (@p0, @p1, @p2, 1)", JobCode, ProjectId, "Job " & Tag)
            ' A bill rate of 120 for the project's members. The bulk bill-rate update later gives
            ' the 3-hour slip 3 × 120 = 360.
            SiteData.Exec("UPDATE project_member SET bill_rate = 120 WHERE project_id = @p0", ProjectId)
            ' Billed has 2 hours on 07/02, Time 3 hours on 07/03, and Expense a 40 total on 07/04.
            Billed = SiteData.NewSlip(UserId, ProjectId, New Date(2007, 7, 2), 2)
            Time = SiteData.NewSlip(UserId, ProjectId, New Date(2007, 7, 3), 3)
            Expense = SiteData.NewSlip(UserId, ProjectId, New Date(2007, 7, 4), 0, expense:=True, total:=40)
            ' Every slip of the project is first made complete in phase 0. The next statement then
            ' marks only Billed as billed, so this order matters.
            SiteData.Exec("UPDATE time_expense SET completion_image = '../AO_Images/slip_complete.png', phase_id = @p0 WHERE project_id = @p1", Phases(0), ProjectId)
            SiteData.Exec("UPDATE time_expense SET completion_image = '../AO_Images/slip_billed.png', invoice_id = @p0 WHERE time_expense_id = @p1", Invoice, Billed)
        End Sub
    End Class

    <Fact>
    Public Sub TEList_ListsEachSource_WithItsTotals_AndKeepsItsSort()
        Dim s As New Slips()
        Dim c As PageClient = SignedIn(s.UserId)
        ' Both functions reread the page's hidden and summary fields after each request.
        Dim totals As Func(Of String()) = Function() {"txthours", "txttime", "txtexpense"}.Select(Function(n) PageClient.FormFields(c.Html)(n)).ToArray()
        Dim listed As Func(Of String) = Function() PageClient.FormFields(c.Html)("hndslipCount")

        ' Opened from the invoice, only the billed slip is listed. The totals imply 100 an hour: 2
        ' × 100 = $200.00, matching the billed slip's rate of 100 checked in the bulk update test.
        c.GetPage("TimeExpense/TEList.aspx?page=Time&requestFromInvoice=1&invid=" & s.Invoice.ToString())
        Assert.Equal({"07/02/2007"}, Column(c.TableRows("gridTE"), "Date"))
        Assert.Equal({"2.00", "$200.00", "$0.00"}, totals())

        c.GetPage("TimeExpense/TEList.aspx?page=Time")
        Find(c, "T-" & s.Tag)
        Assert.Equal({"07/02/2007", "07/03/2007", "07/04/2007"}, Column(c.TableRows("gridTE"), "Date").OrderBy(Function(d) d))
        ' Three slips: 2 + 3 = 5.00 hours, 5 × 100 = $500.00 of time, and the $40.00 expense.
        Assert.Equal({"5.00", "$500.00", "$40.00"}, totals())
        Assert.Equal(3, Total(c, "gridTE"))

        ' A sort (descending first) is kept for the next visit.
        c.PostBack("gridTE", "Sort$slip_date")
        Assert.Equal({"07/04/2007", "07/03/2007", "07/02/2007"}, Column(c.TableRows("gridTE"), "Date"))
        c.GetPage("TimeExpense/TEList.aspx?page=Time")
        Assert.Matches("class=""gridHeaderSortDESC"" scope=""col""><a [^>]*>Date</a>", c.Html)

        c.PostBack("btnfindall")
        ' Find all lists every slip in the database, every test's included, so the count is taken
        ' live.
        Assert.Equal(SiteData.Scalar("SELECT COUNT(*) FROM time_expense").ToString(), listed())
        c.GetPage("TimeExpense/TEList.aspx?page=Time&requestFromSearch=1")
        Assert.Equal("0", listed())

        ' The slips of a day handed over by the dashboard's "List".
        c.GetPage("Home/Dashboard.aspx")
        ' The dashboard's date is posted first, so its List link hands that day to the slip list.
        c.PostBack("txt_TEDate", fields:=F("txt_TEDate", "07/03/2007"))
        c.PostBack("lnk_ListTE")
        ' The list link moved the client to the slip page, which shows only the 07/03 slip.
        Assert.EndsWith("/TimeExpense/TEList.aspx", c.Url.AbsolutePath)
        Assert.Equal({"07/03/2007"}, Column(c.TableRows("gridTE"), "Date"))
    End Sub

    <Fact>
    Public Sub TEList_DuplicatesAndDeletesSlips()
        Dim s As New Slips()
        Dim c As PageClient = SignedIn(s.UserId)
        c.GetPage("TimeExpense/TEList.aspx?page=Time")
        Find(c, "T-" & s.Tag)
        c.PostBack("lnkduplicate", fields:=F("teselectedid", s.Billed.ToString()))
        ' The copy is found as the project's one slip that isn't among the three made by the
        ' fixture.
        Dim copy As Guid = CType(SiteData.Scalar("SELECT time_expense_id FROM time_expense WHERE project_id = @p0 AND time_expense_id NOT IN (@p1, @p2, @p3)", s.ProjectId, s.Billed, s.Time, s.Expense), Guid)
        Assert.Equal({"07/02/2007"}, Column(c.TableRows("gridTE"), "Date"))
        ' The copy keeps the hours of the billed slip, but comes back complete and with no
        ' invoice.
        Assert.Equal(2D, CDec(Slip(copy, "hours")))
        Assert.Equal("../AO_Images/slip_complete.png", Slip(copy, "completion_image"))
        Assert.IsType(Of DBNull)(Slip(copy, "invoice_id"))

        ' Delete: only a complete slip goes; delete all: the listed complete (or held) slips.
        c.PostBack("btnDelete", fields:=F("teselectedid", copy.ToString()))
        Assert.Null(Slip(copy, "hours"))
        ' Find all, then the project find, so that delete all acts on this project's three slips
        ' only.
        c.PostBack("btnfindall")
        Find(c, "T-" & s.Tag)
        c.PostBack("btnDeleteAll")
        ' Delete all removes the complete Time and Expense slips, and the billed one stays.
        Assert.Equal(1, CInt(SiteData.Scalar("SELECT COUNT(*) FROM time_expense WHERE project_id = @p0", s.ProjectId)))
        ' A billed slip is refused by the single delete as well.
        c.PostBack("btnDelete", fields:=F("teselectedid", s.Billed.ToString()))
        Assert.NotNull(Slip(s.Billed, "hours"))
    End Sub

    <Fact>
    Public Sub TEList_AppliesEachBulkUpdateToTheListedSlips()
        Dim s As New Slips()
        Dim c As PageClient = SignedIn(s.UserId)
        c.GetPage("TimeExpense/TEList.aspx?page=Time")
        Find(c, "T-" & s.Tag)
        ' Each image path is cut to its middle word ("../AO_Images/slip_billed.png" gives
        ' "billed"), in the order Billed, Time, Expense.
        Dim images As Func(Of String()) = Function() {s.Billed, s.Time, s.Expense}.Select(Function(id) CStr(Slip(id, "completion_image")).Replace("../AO_Images/slip_", "").Replace(".png", "")).ToArray()
        ' Another project, with a phase and a slip that is not listed.
        Dim other As Guid = SiteData.NewProject(s.UserId, "T2-" & s.Tag, "Other " & s.Tag), otherPhase As Guid = Guid.NewGuid()
        SiteData.Exec("INSERT INTO project_phase (project_phase_id, project_id, phase_name) VALUES (@p0, @p1, 'Foreign')", otherPhase, other)
        Dim unlisted As Guid = SiteData.NewSlip(s.UserId, other, New Date(2007, 7, 5), 1)

        ' The member's bill rate: the billed slip keeps its own.
        c.PostBack("lnkBillRate")
        ' The time slip takes the member's 120, so its total becomes 3 × 120 = 360. The billed
        ' slip keeps 100.
        Assert.Equal({120D, 360D, 100D}, {CDec(Slip(s.Time, "bill_rate")), CDec(Slip(s.Time, "total")), CDec(Slip(s.Billed, "bill_rate"))})

        c.PostBack("lnkApprove")
        ' Approve changes only the non-billed slips, and unapprove returns them to complete.
        Assert.Equal({"billed", "approved", "approved"}, images())
        c.PostBack("lnkUnApprove")
        Assert.Equal({"billed", "complete", "complete"}, images())
        c.PostBack("lnkUnBill")
        Assert.Equal({"complete", "complete", "complete"}, images())
        ' Unbill makes every slip complete and clears the billed slip's invoice link.
        Assert.IsType(Of DBNull)(Slip(s.Billed, "invoice_id"))
        c.PostBack("lnkBill")
        ' Bill first opens the dialog. The second postback picks the invoice and marks all three
        ' slips billed on it.
        Assert.Contains("lf_showDialog('divbilled')", c.Html)
        c.PostBack(fields:=F("ddlInvoices", s.Invoice.ToString()), button:="btnMarkBilled")
        Assert.Equal({"billed", "billed", "billed"}, images())
        Assert.Equal(s.Invoice, CType(Slip(s.Time, "invoice_id"), Guid))
        ' Unbilled again, so the updates below start from complete slips.
        c.PostBack("lnkUnBill")

        c.PostBack(fields:=F("txtCostRate", "55"), button:="btnUpdateCoseRate")
        ' The listed expense takes 55, while the unlisted slip keeps its 40.
        Assert.Equal({55D, 40D}, {CDec(Slip(s.Expense, "cost_rate")), CDec(Slip(unlisted, "cost_rate"))})
        c.PostBack(fields:=F("ddlchargestatus", "0"), button:="btnUpdateUpdateChrgStatus")
        Assert.Equal(0, CInt(Slip(s.Time, "charge_status_id")))

        ' Each triple holds the link to post, the flag column, and the value it must leave. Pairs
        ' set a flag and then clear it.
        For Each update As String() In New String()() {New String() {"lnkNonReimb", "flag_reimbursable", "1"}, New String() {"lnkReimb", "flag_reimbursable", "0"},
                New String() {"lnkEmpReimb", "flag_employee_reimbursable", "1"}, New String() {"lnkEmpPaidOut", "flag_employee_paid_out", "1"},
                New String() {"lnkEmpNotPaidOut", "flag_employee_paid_out", "0"}, New String() {"lnkEmpNonReimb", "flag_employee_reimbursable", "0"},
                New String() {"lnkApplyMarkUP", "flag_markup", "1"}, New String() {"lnkRemoveMarkUp", "flag_markup", "0"}}
            c.PostBack(update(0))
            Assert.Equal(update(2), Slip(s.Expense, update(1)).ToString())
        Next

        ' Phase and job code: the dialog's lists come from the project; option 1 phase, 2 job code, 0 both.
        Dim lists As New PageClient()
        lists.Cookies.Add(c.Cookies.GetCookies(New Uri(PageClient.BaseUrl)))
        lists.GetPage("TimeExpense/PhaseJobCodeList.ashx?pid=" & s.ProjectId.ToString())
        Assert.Contains("""name"":""Phase1 " & s.Tag & """", lists.Html)
        Assert.Contains("""name"":""Job " & s.Tag & """", lists.Html)
        ' A billed slip keeps its phase.
        SiteData.Exec("UPDATE time_expense SET completion_image = '../AO_Images/slip_billed.png' WHERE time_expense_id = @p0", s.Billed)
        c.PostBack(fields:=F("hdnoptionChose", "1", "newPhaseID", s.Phases(1).ToString(), "txtPhase", "Phase1 " & s.Tag), button:="btnUpdatePhJb")
        Assert.Equal({s.Phases(1), s.Phases(0)}, {CType(Slip(s.Time, "phase_id"), Guid), CType(Slip(s.Billed, "phase_id"), Guid)})
        ' Made complete again so that options 2 and 0 reach it too.
        SiteData.Exec("UPDATE time_expense SET completion_image = '../AO_Images/slip_complete.png' WHERE time_expense_id = @p0", s.Billed)
        c.PostBack(fields:=F("hdnoptionChose", "2", "newJobCode", s.JobCode.ToString(), "txtjobCode", "Job " & s.Tag), button:="btnUpdatePhJb")
        Assert.Equal(s.JobCode, CType(Slip(s.Time, "job_code_id"), Guid))
        ' Option 0 sets both the phase and the job code; the expense slip goes back to phase 0.
        c.PostBack(fields:=F("hdnoptionChose", "0", "newPhaseID", s.Phases(0).ToString(), "newJobCode", s.JobCode.ToString()), button:="btnUpdatePhJb")
        Assert.Equal(s.Phases(0), CType(Slip(s.Expense, "phase_id"), Guid))
        ' A phase of another project is not taken.
        c.PostBack(fields:=F("hdnoptionChose", "1", "newPhaseID", otherPhase.ToString(), "txtPhase", "Foreign"), button:="btnUpdatePhJb")
        Assert.Equal(s.Phases(0), CType(Slip(s.Time, "phase_id"), Guid))

        ' Project: the listed slips move to another active project.
        c.PostBack("lnkProject")
        c.PostBack(fields:=F("ddlProject", other.ToString()), button:="btnUpdateProject")
        ' The unlisted slip was already in the other project, so it is left out. The three listed
        ' slips are the ones that moved.
        Assert.Equal(3, CInt(SiteData.Scalar("SELECT COUNT(*) FROM time_expense WHERE project_id = @p0 AND time_expense_id <> @p1", other, unlisted)))
    End Sub

    <Fact>
    Public Sub UsersQuickView_ShowsTheEfficiencyOfTheRange_MarksTheRowsBelowTheThreshold_AndSavesIt()
        Dim t As String = SiteData.Tag()
        Dim busy As Guid = SiteData.NewUser("Busy " & t), idle As Guid = SiteData.NewUser("Idle " & t)
        Dim billable As Guid = SiteData.NewProject(busy, "E-" & t, "Billable " & t, typeDisplay:="Standard")
        Dim internal As Guid = SiteData.NewProject(idle, "I-" & t, "Internal " & t, typeDisplay:="Internal")
        For Each u As Guid In {busy, idle}
            ' Five days of 8 required hours and two of 0, which makes the 40.00 weekly figure in
            ' the grid.
            SiteData.Exec("INSERT INTO user_hr (user_hr_id, user_id, req_hours1, req_hours2, req_hours3, req_hours4, req_hours5, req_hours6, req_hours7, ol_client_id) VALUES (newid(), @p0, 0, 8, 8, 8, 8, 8, 0, 1)", u)
        Next
        ' 1 January 2001 is a Monday, so the custom range runs from 01/01/2001 to 01/07/2001.
        Dim monday As New Date(2001, 1, 1)
        ' Busy has 30 hours in the range, plus 9 the next Monday, outside it. Idle has 10 billable
        ' hours, 5 with charge status 0, and 4 on the internal project.
        SiteData.NewSlip(busy, billable, monday, 30)
        SiteData.NewSlip(busy, billable, monday.AddDays(7), 9)
        SiteData.NewSlip(idle, billable, monday.AddDays(1), 10)
        SiteData.NewSlip(idle, billable, monday.AddDays(2), 5, chargeStatus:=0)
        SiteData.NewSlip(idle, internal, monday.AddDays(3), 4)
        ' The firm's settings are shared by every test, so they are saved here and put back in
        ' Finally.
        Dim saved As DataTable = SiteData.Table("SELECT eff_control_hrs, eff_threshold FROM ol_client")
        Try
            Dim c As PageClient = SignedIn(busy)
            c.GetPage("Preferences/UsersQuickView.aspx")
            Dim range As String = "Custom," & Day(monday) & "," & Day(monday.AddDays(6))
            c.PostBack("lnkRefresh", fields:=F("hdnRange", range))
            Dim row As Func(Of String, String()) = Function(name) c.TableRows("gridEmployeeQuickView").Single(Function(r) r(0) = name)
            ' Busy shows 30, 0, 0, 30 and 40; Idle shows 10, 5, 4, 19 (10 + 5 + 4) and 40.
            Assert.Equal({"30.00", "0.00", "0.00", "30.00", "40.00"}, row("Busy " & t).Skip(1).Take(5).ToArray())
            Assert.Equal({"10.00", "5.00", "4.00", "19.00", "40.00"}, row("Idle " & t).Skip(1).Take(5).ToArray())
            ' Efficiency is the first figure over the required hours: 30 / 40 = 75% for Busy and
            ' 10 / 40 = 25% for Idle.
            Assert.Equal({75D, 25D}, {"Busy ", "Idle "}.Select(Function(n) Decimal.Parse(row(n & t)(6).Replace("%", ""), CultureInfo.InvariantCulture)).ToArray())

            ' The firm's control hours and threshold are saved; a row below the threshold is red.
            c.PostBack("lnkSave", fields:=F("txtControlHours", "37", "txtEfficiencyThreshold", "50"))
            ' A threshold of 50 is stored as the fraction 0.5.
            Assert.Equal({37.0, 0.5}, {CDbl(SiteData.Scalar("SELECT eff_control_hrs FROM ol_client")), CDbl(SiteData.Scalar("SELECT eff_threshold FROM ol_client"))})
            c.GetPage("Preferences/UsersQuickView.aspx")
            Dim grid As String = c.Element("gridEmployeeQuickView")
            ' Idle's 25% is below the 50% threshold and shows red, while Busy's row keeps its
            ' plain sort link.
            Assert.Contains("style=""color:Red;"">Idle " & t & "<", grid)
            Assert.Contains("""Sort by Employee"">Busy " & t & "<", grid)
            Assert.Equal(range, PageClient.FormFields(c.Html)("hdnRange"))
            ' A range with a start date only runs from that day to the last slip.
            c.PostBack("lnkRefresh", fields:=F("hdnRange", "Custom," & Day(monday.AddDays(7)) & ","))
            ' From 01/08/2001 with no end, only Busy's 9-hour slip falls in the range.
            Assert.Equal("9.00", row("Busy " & t)(1))
        Finally
            ' The UPDATE has no WHERE, so every firm row gets the values saved from the first row.
            SiteData.Exec("UPDATE ol_client SET eff_control_hrs = @p0, eff_threshold = @p1", saved.Rows(0)(0), saved.Rows(0)(1))
        End Try
    End Sub

    <Fact>
    Public Sub EachPrint_ShowsTheRowsOfItsList()
        Dim s As New Slips(), b As New Billing()
        Dim e1 As Integer = SiteData.NewEvent(3, "Print " & s.Tag, New Date(2008, 8, 8, 8, 0, 0), s.UserId)
        Dim e2 As Integer = SiteData.NewEvent(2, "Print too " & s.Tag, New Date(2008, 8, 9, 8, 0, 0), s.UserId)
        ' This gives the slip user required hours, as in the quick-view test, for the employee
        ' report below.
        SiteData.Exec("INSERT INTO user_hr (user_hr_id, user_id, req_hours1, req_hours2, req_hours3, req_hours4, req_hours5, req_hours6, req_hours7, ol_client_id) VALUES (newid(), @p0, 0, 8, 8, 8, 8, 8, 0, 1)", s.UserId)
        Dim c As PageClient = SignedIn(s.UserId)

        c.GetPage("Cal/EventList.aspx?page=Calendar")
        Find(c, s.Tag)
        c.PostBack("lnkPrintEventlist")
        ' Both sides are sorted the same way, so only the sets of ids are compared.
        Assert.Equal({e1.ToString(), e2.ToString()}, Column(OpenReport(c), "EVENTID").OrderBy(Function(x) x))

        c.GetPage("ListForms/InvoiceList.aspx?page=Billing&requestFromSearch=1")
        Find(c, "Leader " & b.Tag)
        c.PostBack("lnkPrintInvoicelist")
        ' The ids are compared in upper case, so the case of the report's text doesn't matter.
        Assert.Equal(b.Invoices.Select(Function(i) i.ToString().ToUpperInvariant()).OrderBy(Function(x) x), Column(OpenReport(c), "INVID").Select(Function(x) x.ToUpperInvariant()).OrderBy(Function(x) x))

        c.GetPage("TimeExpense/TEList.aspx?page=Time")
        Find(c, "T-" & s.Tag)
        c.PostBack("lnkPrintTElist")
        Assert.Equal({s.Billed, s.Time, s.Expense}.Select(Function(i) i.ToString().ToUpperInvariant()).OrderBy(Function(x) x), Column(OpenReport(c), "TEID").Select(Function(x) x.ToUpperInvariant()).OrderBy(Function(x) x))

        ' Employee performance: the time slips of the range, with the page's figures as formula values.
        c.GetPage("Preferences/UsersQuickView.aspx")
        ' The range starts on 07/03, which leaves out the billed slip of 07/02.
        c.PostBack("lnkRefresh", fields:=F("hdnRange", "Custom,07/03/2007,07/31/2007"))
        c.PostBack("lnkPrint")
        ' The window is kept so its formulas table can be read after the rows.
        Dim window As New PageClient()
        Dim report As List(Of String()) = OpenReport(c, window)
        ' Other users may appear in the report; only names ending with this test's tag are
        ' checked.
        Assert.Equal({"Slipper " & s.Tag}, Column(report, "UserName").Where(Function(n) n.EndsWith(s.Tag)).ToArray())
        ' The end bound is 23:59:59 so a slip time on 07/31 still counts as inside the range.
        Assert.All(Column(report, "slip_date"), Sub(d) Assert.InRange(Date.Parse(d, CultureInfo.InvariantCulture), New Date(2007, 7, 3), New Date(2007, 7, 31, 23, 59, 59)))
        Dim formulas As List(Of String()) = PageClient.Rows(Regex.Match(window.Html, "<table class=""report-formulas"">.*?</table>", RegexOptions.Singleline).Value)
        Assert.Contains({"FromDate", "07/03/2007"}, formulas)
        Assert.Contains({"ToDate", "07/31/2007"}, formulas)
        Assert.Contains("AverageEfficiency", formulas.Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub ReportView_KeepsAtMostTenReports_AndClosesOneWhenItsWindowCloses()
        Dim b As New Billing()
        Dim c As PageClient = SignedIn(b.UserId)
        c.GetPage("ListForms/InvoiceList.aspx?page=Billing&requestFromSearch=1")
        Find(c, "Leader " & b.Tag)
        Dim windows As New List(Of PageClient)
        ' There are eleven prints (0 to 10). Each report has a header row and two invoices, so
        ' Count - 1 is 2. Each window shows its own index.
        For i As Integer = 0 To 10
            c.PostBack("lnkPrintInvoicelist")
            windows.Add(New PageClient())
            Assert.Equal(2, OpenReport(c, windows(i)).Count - 1)
            Assert.Equal(i.ToString(), Regex.Match(windows(i).Html, "<span id=""lblReportIndex""[^>]*>(\d+)</span>").Groups(1).Value)
        Next
        ' The eleventh closed the five oldest: their windows lose the report on their next postback.
        Dim refresh As Func(Of PageClient, String) = Function(w) w.PostBack("CrystalReportViewer1", "Refresh")
        ' The eleventh print dropped the five oldest reports (0 to 4), so window 4 has expired
        ' while window 5 still has its rows.
        Assert.Contains("Your session was expired", refresh(windows(4)))
        Assert.Contains("report-rows", refresh(windows(5)))
        ' A window that closes asks the page to close its report.
        c.GetPage("ReportCenter/ReportView.aspx?IsClosing=1&ID=10")
        Assert.Contains("window.close()", c.Html)
        Assert.Contains("Your session was expired", refresh(windows(10)))
        Assert.Contains("report-rows", refresh(windows(9)))
    End Sub

End Class
