Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Web
Imports System.Security
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Namespace ArchiOffice
''' <summary>
''' Lists the current client's events in a grid, filtered by dropdowns and text boxes. Each filter
''' value is copied into a Session key prefixed "CalendarFilter_" whenever the grid is rebuilt, and
''' those keys are read back on the next first load so the filters come back as the user left them.
''' </summary>
Public Class CalendarFilter
    Inherits Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A Session "ID" that differs from the current SessionID ends the request here.
        ' Response.End stops the page, so no filter or grid code runs for that request.
        If Session.Item("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields are registered on every request, postbacks included, not only on
        ' first load.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not Page.IsPostBack Then

            ' The dropdowns must be filled before the stored selections are restored, because
            ' setting SelectedValue to a value not among the items throws. fp_FillFilters already
            ' restores the project number itself.
            fp_FillFilters()
            ' Any exception while restoring, such as a stored value missing from a refilled list,
            ' is swallowed. The restores after the failing one are then skipped, and the grid is
            ' still filled below.
            Try
                If Session("CalendarFilter_txtevent") & "" <> "" Then
                    txtevent.Text = Session("CalendarFilter_txtevent")
                End If

                If Session("CalendarFilter_txtFromDate") <> "" Then
                    txtFromDate.Text = Session("CalendarFilter_txtFromDate")
                End If

                If Session("CalendarFilter_txtdateto") <> "" Then
                    txtdateto.Text = Session("CalendarFilter_txtdateto")
                End If

                If Session("CalendarFilter_ddlAssignedContact") <> "" Then
                    ddlAssignedContact.SelectedValue = Session("CalendarFilter_ddlAssignedContact")
                End If

                If Session("CalendarFilter_ddlStatus") <> "" Then
                    ddlStatus.SelectedValue = Session("CalendarFilter_ddlStatus")
                End If

                If Session("CalendarFilter_ddlAssignedUser") <> "" Then
                    ddlAssignedUser.SelectedValue = Session("CalendarFilter_ddlAssignedUser")
                End If

                If Session("CalendarFilter_ddlType") <> "" Then
                    ddlType.SelectedValue = Session("CalendarFilter_ddlType")
                End If

                If Session("CalendarFilter_ddlProjectNo") <> "" Then
                    ddlProjectNo.SelectedValue = Session("CalendarFilter_ddlProjectNo")
                End If

            Catch ex As Exception

            End Try

            ' Passing True keeps the stored project number in Session when the project dropdown
            ' has no selection, since on first load the restored value is the only source for it.
            fpFillGrid(True)

        End If

        ' The date format info is added on every request, so client-side date handling also works
        ' after postbacks.
        AOCulture.gf_AddDateFormatInfo(Me)

        'We need to save Last modified date and time of Page viewed by user in user_module_view table
        If (Not IsPostBack) Then
            'maintain user's Last Page View
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Calendar, "CalendarFilter", "")
        End If
    End Sub

    ''' <summary>
    ''' Builds one SQL query from the current state of every filter control and writes each filter's
    ''' value back to Session, setting it to "" when the filter is blank. It then runs the query and
    ''' binds the grid, applying any ViewState sort. Any exception leaves the grid as it was.
    ''' </summary>
    Private Sub fpFillGrid(Optional ByVal isLoad As Boolean = False)
        'ID-0007772 fix for sort-by causing error
        Try
            Dim sSql As String = ""
            Dim strDateFrom As String
            Dim strDateTo As String

            Dim dt As New DataTable

            sSql = " SELECT DISTINCT E.event_id, E.start_datetime, E.start_datetime, "
            ' The outer CASE gives "[None]" for events that have no attendee rows, because those
            ' events have no row in UC.
            sSql = sSql & " E.duration, E.name, P.project_number,  P.project_name, CASE WHEN UC.contactname IS NULL THEN '[None]' ELSE UC.contactname END AS clc_assigned_contact,"
            sSql = sSql & " CASE WHEN UC.username IS NULL THEN '[None]' ELSE UC.username END AS clc_assigned_user, E.event_type_id, E.event_type, E.clc_eventstatus  "
            sSql = sSql & " FROM [event] E LEFT JOIN ("

            'Using common logic to get user and contact
            sSql = sSql & " SELECT a.event_id,a.username,b.contactname FROM ("
            ' For each event this counts attendee rows with a non-null user_id, since COUNT
            ' ignores nulls. 0 gives "[None]", 1 gives the event's single user name (the MAX over
            ' its user rows), and more gives "[Multiple]". Example: two user attendees give
            ' "[Multiple]".
            sSql = sSql & " (SELECT a.event_id, "
            sSql = sSql & " CASE COUNT(a.user_id) WHEN 0 THEN '[None]' WHEN 1  THEN MAX(clcun) ELSE '[Multiple]' END AS username"
            sSql = sSql & " FROM event_attendee a LEFT JOIN (SELECT event_id, MAX(clc_user_name) as clcun FROM event_attendee WHERE user_id IS NOT "
            sSql = sSql & " NULL GROUP BY event_id) b"
            sSql = sSql & " ON a.event_id = b.event_id"
            sSql = sSql & " GROUP BY a.event_id) a"
            ' Both sides group over all event_attendee rows, so every event that has attendees
            ' appears on both sides, and the INNER JOIN drops none of them.
            sSql = sSql & " INNER JOIN "
            ' Each attendee is self-joined only when it is a contact-only row (contact present, no
            ' user), so contact_id is non-null only for those rows. The same 0/1/many rule then
            ' applies. Example: one user attendee and one contact attendee give the user name and
            ' the contact row's clc_user_name.
            sSql = sSql & " (SELECT a.event_id,"
            sSql = sSql & " CASE COUNT(a.contact_id) WHEN 0 THEN '[None]' WHEN 1  THEN MAX(clcun) ELSE '[Multiple]' END AS contactname"
            sSql = sSql & " FROM (SELECT a.event_id,b.contact_id,b.clc_user_name as clcun FROM event_attendee a "
            sSql = sSql & " LEFT JOIN (SELECT * FROM event_attendee WHERE contact_id is not null and user_id is null) b"
            sSql = sSql & " ON a.event_attendee_id=b.event_attendee_id) a"
            sSql = sSql & " GROUP BY a.event_id) b"
            sSql = sSql & " ON a.event_id = b.event_id)"

            sSql = sSql & " ) UC ON E.event_id=UC.event_id"
            ' EA adds one row per attendee, so the user and contact filters match an event if any
            ' of its attendees matches. No EA columns are selected, so DISTINCT folds the repeated
            ' event rows back into one.
            sSql = sSql & " LEFT JOIN ( SELECT event_attendee_id, event_id, user_id,  "
            sSql = sSql & " contact_id,  description,  clc_user_name, ol_client_id, clc_event_conflict FROM event_attendee EA1) EA ON E.event_id = EA.event_id "
            sSql = sSql & " LEFT JOIN project P ON E.project_id = P.project_id "

            ' The client restriction is always applied, before any optional filter.
            sSql = sSql & " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString & "'"

            ' Guid.Empty is the value of the blank first item inserted by fp_FillFilters, so it
            ' means "no filter". A value that is not a GUID makes Guid.Parse throw, and the outer
            ' Catch then skips the rebind.
            If ddlProjectNo.SelectedValue <> "" AndAlso Guid.Parse(ddlProjectNo.SelectedValue) <> Guid.Empty Then
                sSql &= " AND E.project_id ='" & ddlProjectNo.SelectedValue & "' "
                Session("CalendarFilter_ddlProjectNo") = ddlProjectNo.SelectedValue
            Else
                ' Unlike the other filters, a blank project clears its stored value only on
                ' postbacks, not on the first load.
                If Not isLoad Then
                    Session("CalendarFilter_ddlProjectNo") = ""
                End If
            End If

            If ddlType.SelectedValue <> "" AndAlso Guid.Parse(ddlType.SelectedValue) <> Guid.Empty Then
                sSql = sSql & " AND" & vbTab & "E.event_type_id = '" & ddlType.SelectedValue & "'"
                Session("CalendarFilter_ddlType") = ddlType.SelectedValue
            Else
                Session("CalendarFilter_ddlType") = ""
            End If

            If ddlAssignedUser.SelectedValue <> "" AndAlso Guid.Parse(ddlAssignedUser.SelectedValue) <> Guid.Empty Then
                sSql = sSql & " AND" & vbTab & "EA.user_id = '" & ddlAssignedUser.SelectedValue & "'"
                Session("CalendarFilter_ddlAssignedUser") = ddlAssignedUser.SelectedValue
            Else
                Session("CalendarFilter_ddlAssignedUser") = ""
            End If

            ' Status values are plain text, and the blank item's value is "", so only emptiness is
            ' tested. Quotes are doubled for the SQL literal.
            If ddlStatus.SelectedValue <> "" AndAlso ddlStatus.SelectedValue <> "" Then
                sSql = sSql & " AND" & vbTab & "E.clc_eventstatus = '" & ddlStatus.SelectedValue.Replace("'", "''") & "'"
                Session("CalendarFilter_ddlStatus") = ddlStatus.SelectedValue
            Else
                Session("CalendarFilter_ddlStatus") = ""
            End If


            If ddlAssignedContact.SelectedValue <> "" AndAlso Guid.Parse(ddlAssignedContact.SelectedValue) <> Guid.Empty Then
                sSql = sSql & " AND" & vbTab & "EA.contact_id = '" & ddlAssignedContact.SelectedValue & "'"
                Session("CalendarFilter_ddlAssignedContact") = ddlAssignedContact.SelectedValue
            Else
                Session("CalendarFilter_ddlAssignedContact") = ""
            End If


            ' The display format is stripped first so that IsDate and the conversion below see the
            ' raw date text. Page_PreRender puts the format back.
            AOCulture.gf_RemoveFormat(AOCulture.Format.Date, txtFromDate, txtdateto)

            ' The date range is applied only when both boxes hold valid dates. If either is blank
            ' or invalid, both stored dates are cleared and no date condition is added.
            If txtFromDate.Text <> "" AndAlso IsDate(txtFromDate.Text) Then
                If txtdateto.Text <> "" AndAlso IsDate(txtdateto.Text) Then
                    Session("CalendarFilter_txtFromDate") = txtFromDate.Text
                    Session("CalendarFilter_txtdateto") = txtdateto.Text

                    strDateFrom = AOCulture.gf_ConvertToSystemDate(txtFromDate.Text) 'To convert the date in MM/dd/yyyy format
                    strDateFrom = gf_GetMeDate(strDateFrom)

                    strDateTo = AOCulture.gf_ConvertToSystemDate(txtdateto.Text) 'To convert the date in MM/dd/yyyy format
                    strDateTo = gf_GetMeDate(strDateTo)

                    ' DATEADD(D, 0, DATEDIFF(D, 0, x)) truncates start_datetime to midnight, so an
                    ' event at any hour on the "to" day equals the upper bound and is included.
                    sSql = sSql & " AND DATEADD(D, 0, DATEDIFF(D, 0, E.start_datetime)) BETWEEN '" & strDateFrom & "' AND '" & strDateTo & "'"
                Else
                    Session("CalendarFilter_txtFromDate") = ""
                    Session("CalendarFilter_txtdateto") = ""

                End If
            Else
                Session("CalendarFilter_txtFromDate") = ""
                Session("CalendarFilter_txtdateto") = ""

            End If

            ' A contains-match on the event name. Trim is used only for the emptiness test, so the
            ' stored and searched text keep their spaces.
            If txtevent.Text.Trim() & "" <> "" Then
                sSql = sSql & " AND" & vbTab & "E.name LIKE '%" & txtevent.Text.Replace("'", "''") & "%'"
                Session("CalendarFilter_txtevent") = txtevent.Text
            Else
                Session("CalendarFilter_txtevent") = ""
            End If

            ' When element 7 of Session "CalenderSec" is "0", only events created by the current
            ' user are listed.
            If Session("CalenderSec")(7) = "0" Then
                sSql &= " AND E.created_by_id='" & Session("gs_user_id").ToString & "'"
            End If


            ' Name order is the default. A ViewState sort below re-sorts the returned rows through
            ' a DataView instead of changing this SQL.
            sSql &= " ORDER BY E.name ASC"

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSql)

            ' The sort applies only when both the column and the direction are set.
            ' grdCalendar_Sorting always sets them together.
            If (ViewState("sortBy") & "") <> "" AndAlso (ViewState("sSortDir") & "") <> "" Then
                'sort the Data Table
                If dt IsNot Nothing Then
                    Dim view As New DataView(dt)
                    view.Sort = ViewState("sortBy") & " " & ViewState("sSortDir").ToString()
                    grdCalendar.DataSource = view
                    grdCalendar.DataBind()
                End If
            Else
                grdCalendar.DataSource = dt
                grdCalendar.DataBind()
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' The grid's data is not kept between requests, so changing the page requires requerying with
    ''' the current filters.
    ''' </summary>
    Private Sub grdCalendar_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdCalendar.PageIndexChanging
        grdCalendar.PageIndex = e.NewPageIndex
        fpFillGrid()
    End Sub

    ''' <summary>
    ''' Adds header tooltips, and on data rows truncates long cell text and wires the row button to
    ''' open the event's detail view.
    ''' </summary>
    Private Sub grdCalendar_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdCalendar.RowDataBound
        'ID-0007772 fix for sort-by causing error
        If e.Row.RowType = DataControlRowType.Header Then
            Dim i As Integer
            ' This assumes header cells line up one-to-one with the Columns collection.
            For i = 0 To grdCalendar.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & grdCalendar.Columns(i).HeaderText
            Next
        End If

        If e.Row.RowType <> DataControlRowType.Header AndAlso e.Row.RowType <> DataControlRowType.Footer _
            AndAlso e.Row.RowType <> DataControlRowType.Pager AndAlso e.Row.RowType <> DataControlRowType.EmptyDataRow Then

            ' Example: a 45-character cell 3 becomes its first 30 characters plus "...". Cell 8 is
            ' cut the same way at 20 characters.
            If e.Row.Cells(3).Text.Length > 30 Then
                e.Row.Cells(3).Text = e.Row.Cells(3).Text.Substring(0, 30) & "..."
            End If

            If e.Row.Cells(8).Text.Length > 20 Then
                e.Row.Cells(8).Text = e.Row.Cells(8).Text.Substring(0, 20) & "..."
            End If


            ' Cell 1 supplies the event id for the link. The script navigates the parent window,
            ' and "return false" stops the button from posting back.
            CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: parent.window.location = '../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & e.Row.Cells(1).Text & "&Page=Calendar'; return false;")


        End If
    End Sub


    ''' <summary>
    ''' Fills each filter dropdown from the database for the current client (event types are not
    ''' filtered by client). Each list gets a blank row at index 0 whose value fpFillGrid reads as
    ''' "no filter".
    ''' </summary>
    Private Sub fp_FillFilters()
        Dim dt As DataTable
        Dim dr As DataRow
        Dim sSql As String

        sSql = " SELECT DISTINCT ET.name, ET.event_type_id" _
           & " FROM event_type ET" _
           & " ORDER BY ET.name ASC"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSql)

        ' The blank row carries Guid.Empty so that "nothing chosen" still parses as a GUID in
        ' fpFillGrid.
        dr = dt.NewRow
        dr.Item(0) = ""
        dr.Item(1) = Guid.Empty
        dt.Rows.InsertAt(dr, 0)

        ddlType.DataSource = dt
        ddlType.DataTextField = "name"
        ddlType.DataValueField = "event_type_id"
        ddlType.DataBind()
        dt.Dispose()


        ' Only users who attend at least one of this client's events are offered.
        sSql = " SELECT DISTINCT C.contact_name,EA.user_id" _
            & " FROM event_attendee EA" _
            & " INNER JOIN user_table U ON EA.user_id = U.user_id " _
            & " INNER JOIN contact C  ON U.contact_id = C.contact_id" _
            & " INNER JOIN [event] E ON EA.event_id = E.event_id" _
            & " WHERE  E.ol_client_id = '" & Session("gs_ol_client").ToString & "' AND EA.user_id IS NOT NULL" _
            & " ORDER BY C.contact_name ASC"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSql)

        dr = dt.NewRow
        dr.Item(0) = ""
        dr.Item(1) = Guid.Empty
        dt.Rows.InsertAt(dr, 0)

        ddlAssignedUser.DataSource = dt
        ddlAssignedUser.DataTextField = "contact_name"
        ddlAssignedUser.DataValueField = "user_id"
        ddlAssignedUser.DataBind()
        dt.Dispose()

        ' Offers only contacts attached directly to this client's events as attendees.
        sSql = " SELECT DISTINCT C.contact_name, EA.contact_id" _
            & " FROM event_attendee EA" _
            & " INNER JOIN contact C ON EA.contact_id = C.contact_id" _
            & " INNER JOIN [event] E ON  EA.event_id = E.event_id" _
            & " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString & "' AND EA.contact_id IS NOT NULL" _
            & " ORDER BY C.contact_name ASC"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSql)

        dr = dt.NewRow
        dr.Item(0) = ""
        dr.Item(1) = Guid.Empty
        dt.Rows.InsertAt(dr, 0)

        ddlAssignedContact.DataSource = dt
        ddlAssignedContact.DataTextField = "contact_name"
        ddlAssignedContact.DataValueField = "contact_id"
        ddlAssignedContact.DataBind()
        dt.Dispose()

        sSql = " SELECT DISTINCT P.project_number, P.project_name,  E.project_id" _
          & " FROM [event] E" _
          & " INNER JOIN project P ON E.project_id = P.project_id " _
          & " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString & "'" _
          & " ORDER BY P.project_name ASC"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSql)
        'To consider 0 as project number when project number and project name combobox are null so on page load we need to select null item in  project number and project name combobox.
        dr = dt.NewRow
        dr.Item(0) = ""
        dr.Item(1) = ""
        dr.Item(2) = Guid.Empty
        dt.Rows.InsertAt(dr, 0)

        ddlProjectNo.DataSource = dt
        ddlProjectNo.DataTextField = "project_number"
        ddlProjectNo.DataValueField = "project_id"
        ' FindByValue returns Nothing when the stored project is no longer listed, so the
        ' selection is restored only when it exists and cannot throw.
        ddlProjectNo.SelectedValue = Nothing
        ddlProjectNo.DataBind()

        If ddlProjectNo.Items.FindByValue(Session("CalendarFilter_ddlProjectNo")) IsNot Nothing Then
            ddlProjectNo.SelectedValue = Session("CalendarFilter_ddlProjectNo")
        End If


        ' Both project dropdowns are bound from the same table, so they share item values, which
        ' lets ddlProjectNo_SelectedIndexChanged keep them in step by value.
        ddlProjectName.DataSource = dt
        ddlProjectName.DataTextField = "project_name"
        ddlProjectName.DataValueField = "project_id"
        ddlProjectName.DataBind()
        dt.Dispose()

        sSql = " SELECT DISTINCT E.clc_eventstatus" _
         & " FROM [event] E" _
         & " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString & "' " _
         & " AND E.clc_eventstatus IS NOT NULL" _
         & " ORDER BY E.clc_eventstatus ASC"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSql)

        ' Only the first column is set, so the blank status row's value is "", which matches the
        ' emptiness test in fpFillGrid.
        dr = dt.NewRow
        dr.Item(0) = ""
        dt.Rows.InsertAt(dr, 0)

        ddlStatus.DataSource = dt
        ddlStatus.DataTextField = "clc_eventstatus"   'status name display
        ddlStatus.DataValueField = "clc_eventstatus"  'status cvalue take
        ddlStatus.DataBind()
        dt.Dispose()

    End Sub

    ''' <summary>
    ''' Copies the new selection to the other project dropdown, so number and name always show the
    ''' same project, then requeries. The sender is late-bound and matched by its ClientId.
    ''' </summary>
    Protected Sub ddlProjectNo_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddlProjectNo.SelectedIndexChanged, ddlProjectName.SelectedIndexChanged
        If sender.ClientId = "ddlProjectNo" Then
            ddlProjectName.SelectedValue = ddlProjectNo.SelectedValue
        ElseIf sender.ClientId = "ddlProjectName" Then
            ddlProjectNo.SelectedValue = ddlProjectName.SelectedValue
        End If
        Call fpFillGrid()
    End Sub


    Protected Sub txtFromDate_TextChanged(sender As Object, e As System.EventArgs) Handles ddlAssignedContact.SelectedIndexChanged,
        ddlStatus.SelectedIndexChanged, ddlAssignedUser.SelectedIndexChanged, ddlType.SelectedIndexChanged, txtFromDate.TextChanged,
        txtdateto.TextChanged, txtevent.TextChanged
        ' One handler serves every other filter control, and each change rebuilds the grid from
        ' the current values of all filters at once.
        Call fpFillGrid()
    End Sub

    ''' <summary>
    ''' Sorting is done here on GridView 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub grdCalendar_Sorting(sender As Object, e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grdCalendar.Sorting
        'ID-0007772 fix for sort-by causing error
        If (ViewState("sortBy") & "") = e.SortExpression Then
            ' Clicking the same column toggles between Asc and Desc; a different column always
            ' starts at Asc. Example: two clicks on a column give Asc, then Desc.
            If (ViewState("sSortDir") & "") = "" OrElse ViewState("sSortDir").ToString() = "Asc" Then
                ViewState("sSortDir") = "Desc"
            Else
                ViewState("sSortDir") = "Asc"
            End If
        Else
            'New Value
            ViewState("sortBy") = e.SortExpression
            ViewState("sSortDir") = "Asc"
        End If

        ' DataSource is not kept across postbacks, so on a sort postback it is Nothing and the
        ' grid is refilled with the new ViewState sort.
        If grdCalendar.DataSource Is Nothing Then
            fpFillGrid()
        End If

    End Sub

    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        ' The display format is reapplied last, after fpFillGrid has stripped it for parsing.
        AOCulture.gf_ApplyFormat(AOCulture.Format.Date, txtFromDate, txtdateto)

    End Sub


End Class
End Namespace
