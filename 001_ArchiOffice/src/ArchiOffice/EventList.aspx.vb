Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Services
Imports Jayrock.Json
Imports System.Linq
Imports System.Data.Common


Namespace ArchiOffice
Partial Public Class EventList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request. A session whose "ID" differs from its SessionID gets the timeout
    ''' message, and Response.End stops the page there. Otherwise the calendar rights are loaded
    ''' once and the first postback source that matches decides which refill or duplicate runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ''Check if the session variable is available.  If not, this means the user hasn't logged on, or the session has expired.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields are registered again on every request, postbacks included, so client
        ' script can always read the product flavor and mode.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        'Put user code to initialize the page here
        If Not IsPostBack Then

            ' The rights string is read only on the first load and kept in the session.
            ' fp_FillListGrid, gridEventList_ItemDataBound and fp_EventAllowed all index it by
            ' character position, and a "0" at a position means that right is denied.
            Session("CalenderSec") = gf_getSecurity(SecModules.Calendar)

            ' Any "List" query-string value, even an empty one, switches to the personal list,
            ' which shows only events the user created.
            fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)

        ElseIf Request.Form(postEventSourceID) = "lnkMyList" Then
            ' This keeps the same List query-string mode as the first load.
            fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)
        ElseIf Request.Form(postEventSourceID) = "lnkList" Then
            ' This link always shows the full list, whatever the query string says. Rows can still
            ' be limited to the user's own if position 7 of the rights is "0".
            fp_FillListGrid(False)
        ElseIf Request.Form(postEventSourceID) = "fpDuplicateRecord" Then
            ' The postback event argument carries the id of the event to copy. The id is checked
            ' again in fpDuplicateRecord, so a changed argument still has to pass fp_EventAllowed.
            fpDuplicateRecord(Request.Params.Get(postEventArgumentID))
        End If

        'Set up page view security
        If Not IsPostBack Then
            ' The page view is recorded only on the initial GET, not on each postback.
            gf_SaveUserPageView(Me, SecModules.Calendar, "MyList", "")
        End If

    End Sub

    ''' <summary>
    ''' Builds the event query, binds gridEventList by one of three routes, and saves the bound ids
    ''' in Session("EventListIDs") for printing. It then reapplies the ViewState sort and sends the
    ''' row count to client script. Every error is swallowed, and the Finally block always clears
    ''' the action and calls clsEvents.CloseConnection.
    ''' </summary>
    Private Sub fp_FillListGrid(Optional ByVal pMyList As Boolean = False, Optional ByVal pFind As Boolean = False)


        Dim lDataTable As DataTable
        '================================================================================
        Dim lSortClause As String
        Dim lPrevSQL As String

        Dim lObjectDetailSortFields() As String
        Dim lSelectClause As String

        '================================================================================
        Try
            ' SELECT DISTINCT is needed because the event_attendee EA join at the end adds one row
            ' per attendee but selects none of its columns. DISTINCT folds those copies back into
            ' one row per event.
            lSelectClause = " SELECT DISTINCT start_dateTime, clc_eventstatus, clc_project_number, "
            lSelectClause = lSelectClause & " clc_project_name, duration, E.event_id, event_recurrence_id, E.created_by_id, End_dateTime, event_type, name, "
            ' An event with no row in the UC attendee summary shows "[None]" for both contact and
            ' user.
            lSelectClause = lSelectClause & " CASE WHEN UC.contactname IS NULL THEN '[None]' ELSE UC.contactname END AS clc_assigned_contact, CASE WHEN UC.username IS NULL THEN '[None]' ELSE UC.username END AS clc_assigned_user"
            lSelectClause = lSelectClause & " FROM "
            lSelectClause = lSelectClause & " (SELECT start_dateTime, clc_eventstatus, project.project_number AS clc_project_number, project.project_name AS clc_project_name, duration, event_id, "
            lSelectClause = lSelectClause & " event_recurrence_id, event.created_by_id, End_dateTime, event_type, name, event.ol_client_id, event.event_type_id,"
            lSelectClause = lSelectClause & " event.project_id FROM event LEFT JOIN project ON event.[project_id] = project.[project_id] ) "
            lSelectClause = lSelectClause & " E LEFT JOIN ("
            lSelectClause = lSelectClause & " SELECT a.event_id,a.username,b.contactname FROM ("
            lSelectClause = lSelectClause & " (SELECT a.event_id, "
            ' This counts the event's attendees that have a user_id. For example, 0 gives
            ' "[None]", 1 gives that user's name, and 3 gives "[Multiple]".
            lSelectClause = lSelectClause & " CASE COUNT(a.user_id) WHEN 0 THEN '[None]' WHEN 1  THEN MAX(clcun) ELSE '[Multiple]' END AS username"
            ' This inner subquery picks one clc_user_name per event from the attendees that are
            ' users. That is the name shown when exactly one user attends.
            lSelectClause = lSelectClause & " FROM event_attendee a LEFT JOIN (SELECT event_id, MAX(clc_user_name) as clcun FROM event_attendee WHERE user_id IS NOT "
            lSelectClause = lSelectClause & " NULL GROUP BY event_id) b"
            lSelectClause = lSelectClause & " ON a.event_id = b.event_id"
            lSelectClause = lSelectClause & " GROUP BY a.event_id) a"
            ' The INNER JOIN pairs the user summary and the contact summary by event_id. Both are
            ' grouped over every attendee row of the event, so each event that has attendees
            ' appears in both.
            lSelectClause = lSelectClause & " INNER JOIN "
            lSelectClause = lSelectClause & " (SELECT a.event_id,"
            lSelectClause = lSelectClause & " CASE COUNT(a.contact_id) WHEN 0 THEN '[None]' WHEN 1  THEN MAX(clcun) ELSE '[Multiple]' END AS contactname"
            lSelectClause = lSelectClause & " FROM (SELECT a.event_id,b.contact_id,b.clc_user_name as clcun FROM event_attendee a "
            ' Only attendees with a contact_id and no user_id count as contacts here. Other
            ' attendee rows join to NULL and are not counted by COUNT(a.contact_id).
            lSelectClause = lSelectClause & " LEFT JOIN (SELECT * FROM event_attendee WHERE contact_id is not null and user_id is null) b"
            lSelectClause = lSelectClause & " ON a.event_attendee_id=b.event_attendee_id) a"
            lSelectClause = lSelectClause & " GROUP BY a.event_id) b"
            lSelectClause = lSelectClause & " ON a.event_id = b.event_id)"
            lSelectClause = lSelectClause & " ) UC ON E.event_id=UC.event_id"
            lSelectClause = lSelectClause & " LEFT JOIN event_attendee EA ON E.event_id = EA.event_id "
            ' Rows are always limited to the session's firm, taken from Session("gs_ol_client").
            lSelectClause = lSelectClause & " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString & "'"

            ' When position 7 of the rights is "0", or the personal list is asked for, only events
            ' created by the current user are shown.
            If Session("CalenderSec")(7) = "0" Or pMyList = True Then
                lSelectClause = lSelectClause & " AND E.created_by_id='" & Session("gs_user_id").ToString & "'"
            End If
            If Not Request.QueryString("eType") Is Nothing Then
                If Request.QueryString("eType") = "ToDo" Then
                    lSelectClause = lSelectClause & " AND  E.event_type_id = '00000002-0000-0000-0000-000000000000'"
                Else
                    lSelectClause = lSelectClause & " AND (E.event_type_id = '00000003-0000-0000-0000-000000000000' OR E.event_type_id = '00000001-0000-0000-0000-000000000000')"
                End If
            End If
            ' The query is kept without ORDER BY so gf_QuickSearchTable can add its own filter to
            ' it.
            lPrevSQL = lSelectClause
            lSortClause = " ORDER BY E.name ASC"

            Try
                ' There are three routes. A normal load binds the new query. Find passes the
                ' trimmed txtFind text to gf_QuickSearchTable over the listed columns. A request
                ' with "requestFromSearch" rebinds the query saved in
                ' Session("PreviousSearchQuery").
                If (Me.Page.Request.QueryString("requestFromSearch") Is Nothing) And pFind = False Then
                    Call Search.gf_BindGrid(gridEventList, "event", True, lSelectClause & lSortClause, 18)
                ElseIf pFind = True Then
                    lObjectDetailSortFields = {"clc_eventstatus", "clc_project_number", "clc_project_name", "event_type", "name", "UC.contactname", _
                                               "UC.username"}
                    gridEventList.DataSource = gf_QuickSearchTable(lPrevSQL, " event", lObjectDetailSortFields, txtFind.Text.Trim)
                    gridEventList.DataBind()
                Else
                    Call Search.gf_BindGrid(gridEventList, "event", False, Session("PreviousSearchQuery"), 18)
                End If
            Catch ex As Exception
                ' When a refill leaves the current page past the end, for example after deleting
                ' the only row on the last page, the grid jumps to its last page and binds again.
                ' Any other binding error is ignored here.
                If ex.Message.StartsWith("Invalid CurrentPageIndex value") Then
                    If gridEventList.PageCount > 0 Then
                        gridEventList.CurrentPageIndex = gridEventList.PageCount - 1
                        gridEventList.DataBind()
                    End If
                End If
            End Try

            'Persist the event Ids in a session variable
            lDataTable = CType(gridEventList.DataSource, DataTable)
            ' Event ids are saved only when the data source is a DataTable. They are joined with
            ' "|." and turned back into a comma list by lnkPrintEventlist_Click. An empty table
            ' saves "".
            If Not (lDataTable Is Nothing) Then
                If lDataTable.Rows.Count > 0 Then
                    Session("EventListIDs") = String.Join("|.", lDataTable.AsEnumerable().Select(Function(er) Convert.ToString(er.Field(Of Integer)("event_id"))).ToArray)
                Else
                    Session("EventListIDs") = ""
                End If
            End If


            '================================================================================================================
            If (Me.ViewState("sortBy") & "") <> "" AndAlso (Me.ViewState("sSortDir") & "") <> "" Then
                ' The saved sort is applied only when both the column and the direction are set in
                ' ViewState. For example, sortBy "name" and sSortDir "Desc" give the DataView sort
                ' "name Desc".
                If lDataTable IsNot Nothing Then
                    Dim lDataView As New DataView(lDataTable)
                    lDataView.Sort = Me.ViewState("sortBy") & " " & Me.ViewState("sSortDir").ToString()
                    gridEventList.DataSource = lDataView
                    gridEventList.DataBind()
                End If
            End If

            ' This runs after binding, so the stored sort column and header class it restores take
            ' effect on the next fill, not this one.
            Call fp_getGridSortOrder()

            '================================================================================================================
            'Display the total count in the clientside JS function
            Dim lRecordCount As Single
            ' The count stays 0 when nothing was bound. The grid id and the count go to the client
            ' function gf_SetGridTotalRecords under the script key "Tot".
            If Not gridEventList.DataSource Is Nothing Then

                lRecordCount = lDataTable.Rows.Count

            End If
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('gridEventList', " & lRecordCount & ", 25);", True)

        Catch ex As Exception
        Finally
            ' The Finally block runs even after the outer Catch has swallowed an error, so the
            ' action flag is always cleared.
            Me.ViewState("action") = ""

            Call clsEvents.CloseConnection(Nothing)
            '================================================================================================================
        End Try
    End Sub

    ''' <summary>
    ''' This only records which row command was clicked. "SelectRow" and "DeleteRow" set the
    ''' ViewState action, and any other argument leaves it as it was.
    ''' </summary>
    Private Sub gridEventList_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridEventList.ItemCommand
        Dim lArgument As String = e.CommandArgument.ToString

        Select Case lArgument
            Case "SelectRow"
                Me.ViewState("action") = "Select"
            Case "DeleteRow"
                Me.ViewState("action") = "Delete"
        End Select
    End Sub

    ''' <summary>
    ''' Deletes one event occurrence and the rows linked to it, then refills the grid.
    ''' </summary>
    Protected Sub cmdPnlDeleteCurrentEvent_Click(sender As Object, e As System.EventArgs) Handles cmdPnlDeleteCurrentEvent.Click
        ' delete only that entry
        Dim lEventID As Long
        ' If parsing fails, lEventID stays 0. The rights check then goes on only if an event with
        ' that id exists in the session's firm.
        Long.TryParse(hiddenEventID.Value, lEventID)
        ' Rights positions 1 (own event) and 2 (another user's event) are the same ones
        ' gridEventList_ItemDataBound checks before offering the delete icon.
        If Not fp_EventAllowed("event_id", lEventID, 1, 2) Then Exit Sub

        ' The sync call runs before the deletes below, while the event rows are still in place. It
        ' is passed False as its second argument, where the series delete passes True.
        gpAddIn_sync_deleted_items(hiddenEventID.Value, False, "", False, False)

        gf_ExecuteQuery(clsEvents.Connection(), "delete from event where event_id=" & lEventID & "")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event_attendee where event_id=" & lEventID & "")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from [event_document] where [event_id]=" & lEventID & "")
        gf_ExecuteQuery(clsEvents.Connection(), "DELETE FROM user_sync_event WHERE Event_id=" & lEventID & "")
        ' The grid is refilled so the deleted row disappears, keeping the List query-string mode.
        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)

        Me.ViewState("action") = ""

    End Sub

    ''' <summary>
    ''' Deletes every event in a recurrence series, the series row itself, and all rows linked to
    ''' those events.
    ''' </summary>
    Protected Sub cmdPnlDeletewholeSeries_Click(sender As Object, e As System.EventArgs) Handles cmdPnlDeletewholeSeries.Click
        ' delete all entries in a recurrence series
        Dim lRecurrenceID As String = hiddenEventRecurrenceID.Value.Replace("'", "''")
        Dim lRecurrenceGuid As Guid
        ' The hidden value must parse as a Guid. The rights check then looks at the creator of the
        ' first event row found with that recurrence id.
        If Not Guid.TryParse(hiddenEventRecurrenceID.Value, lRecurrenceGuid) OrElse Not fp_EventAllowed("event_recurrence_id", lRecurrenceGuid, 1, 2) Then Exit Sub

        gpAddIn_sync_deleted_items(hiddenEventRecurrenceID.Value, True, "", False, False)

        ' Attendees, sync rows and documents are found through a subquery on event, so the event
        ' rows themselves are deleted last. Deleting them earlier would leave those linked rows
        ' unmatched.
        gf_ExecuteQuery(clsEvents.Connection(), "DELETE FROM user_sync_event where event_id in (select event_id from event where event_recurrence_id='" & lRecurrenceID & "')")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event_attendee where event_id in (select event_id from event where event_recurrence_id='" & lRecurrenceID & "')")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event_recurrence where event_recurrence_id = '" & lRecurrenceID & "'")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from [event_document] where event_id in (select event_id from event where event_recurrence_id='" & lRecurrenceID & "')")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event where event_recurrence_id = '" & lRecurrenceID & "'")

        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)
        Me.ViewState("action") = ""

    End Sub

    ''' <summary>
    ''' Sets header tooltips and wires each data row's delete, view and duplicate icons according to
    ''' the rights string and who created the event.
    ''' </summary>
    Protected Sub gridEventList_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridEventList.ItemDataBound
        Dim i As Integer
        Dim lRowId As String, lFlagRptId As String

        If e.Item.ItemType = ListItemType.Header Then
            For i = 0 To gridEventList.Columns.Count - 1
                e.Item.Cells(i).ToolTip = "Sort by " & gridEventList.Columns(i).HeaderText
            Next
        End If
        ' Only data rows are wired. Header, footer and pager rows pass through this check
        ' untouched.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            lFlagRptId = ""
            lRowId = CType(e.Item.FindControl("hdnEventId"), HiddenField).Value
            lFlagRptId = CType(e.Item.FindControl("hdnFlagRptId"), HiddenField).Value


            ' In Visual Basic And binds tighter than Or. The test therefore reads: (position 1 is
            ' "0" and the user created the event) or (position 2 is "0" and someone else did).
            If Session("CalenderSec")(1) = "0" And CType(e.Item.FindControl("hdncreatedbyid"), HiddenField).Value = Session("gs_user_id").ToString Or (Session("CalenderSec")(2) = "0" And CType(e.Item.FindControl("hdncreatedbyid"), HiddenField).Value <> Session("gs_user_id").ToString) Then

                ' A denied delete shows the security message and returns false, so the click goes
                ' no further.
                CType(e.Item.FindControl("imgDeleteButton"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Calendar Event','Calendar');return false;")
            Else
                CType(e.Item.FindControl("imgDeleteButton"), Image).Attributes.Add("onclick", "javascript: ShowConfirmationDialog(this);")
            End If

            ' Viewing details checks position 9 for other users' events and position 8 for the
            ' user's own. Allowed rows navigate to CalendarDetailView with the row's event id.
            If Session("CalenderSec")(9) = "0" And CType(e.Item.FindControl("hdncreatedbyid"), HiddenField).Value <> Session("gs_user_id").ToString Then
                CType(e.Item.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Event Details (others)','Calendar'); return false;")
            ElseIf Session("CalenderSec")(8) = "0" And CType(e.Item.FindControl("hdncreatedbyid"), HiddenField).Value = Session("gs_user_id").ToString Then
                CType(e.Item.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Event Details (personal)','Calendar'); return false;")
            Else
                CType(e.Item.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.location='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & CType(e.Item.FindControl("hdnEventId"), HiddenField).Value & "&Page=Calendar';")
            End If

            ' The duplicate icon passes the row's event id to ShowDuplicateMessage. Page_Load
            ' sends a postback whose source is "fpDuplicateRecord" to fpDuplicateRecord with its
            ' event argument.
            CType(e.Item.FindControl("imgDuplicateButton"), Image).Attributes.Add("onclick", "javascript: ShowDuplicateMessage(" & CType(e.Item.FindControl("hdnEventId"), HiddenField).Value & "); return false;")

        End If
    End Sub
    ''' <summary>
    ''' Copies one event with its attendee and document rows into a new event owned by the current
    ''' user, then redirects to the copy's detail view.
    ''' </summary>
    Public Sub fpDuplicateRecord(ByVal pEID As String)

        Dim lEventID As Long
        Long.TryParse(pEID, lEventID)
        ' The same rights as viewing details (positions 8 and 9) are needed. Passing this check
        ' also ensures Rows(0) below exists, since fp_EventAllowed returns False when no matching
        ' row is found.
        If Not fp_EventAllowed("event_id", lEventID, 8, 9) Then Exit Sub
        Dim lSQLStatement As String = "SELECT * FROM event WHERE event_id = " & lEventID
        Dim lEvent_idDataAdapter As New SqlDataAdapter(lSQLStatement, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        Dim lDataTable As New DataTable
        lEvent_idDataAdapter.Fill(lDataTable)
        ' SqlCommandBuilder generates the INSERT used by Update from this single-table SELECT *
        ' query.
        Dim lCommandBuilder As New SqlCommandBuilder(lEvent_idDataAdapter)

        Dim lNewRow As DataRow = lDataTable.NewRow
        ' The new row starts as a full copy of the source event. It is then detached from any
        ' series and stamped with the current user, the current time and a fresh GUID.
        lNewRow.ItemArray = lDataTable.Rows(0).ItemArray
        lNewRow.Item("event_recurrence_id") = DBNull.Value
        lNewRow.Item("created_by_id") = Session("gs_user_id")
        lNewRow.Item("create_date") = Date.Now
        lNewRow.Item("GUIDevent_id") = Guid.NewGuid
        lDataTable.Rows.Add(lNewRow)
        ' Only the added row is inserted. The filled source row is still Unchanged, so Update
        ' sends nothing for it.
        lEvent_idDataAdapter.Update(lDataTable)
        ' The new event_id is read back by the fresh GUIDevent_id, which no other row carries.
        ' That id is then written into every copied attendee and document.
        Dim newEventId As String = gf_ExecuteQueryScalar("select event_id from event where GUIDevent_id = '" & lNewRow.Item("GUIDevent_id").ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        '==================================================================================================================
        lEvent_idDataAdapter = Nothing
        lCommandBuilder = Nothing
        lDataTable = Nothing
        Dim lTempDataRow As DataRow = Nothing
        lNewRow = Nothing
        Dim lTempDataTable As DataTable = Nothing
        '==========================================================================
        ' Duplicate the record in the event_attendee table
        'With this sql statement an adapter object will be created and filled with those records
        'which have their event_ID = the event_id whose attendee records are being duplicated here
        lSQLStatement = "SELECT * FROM event_attendee WHERE event_id = " & lEventID
        lEvent_idDataAdapter = New SqlDataAdapter(lSQLStatement, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        lDataTable = New DataTable
        lEvent_idDataAdapter.Fill(lDataTable)
        lCommandBuilder = New SqlCommandBuilder(lEvent_idDataAdapter)


        '###################################################################################
        'In the 'For Each' loop below you read each row from the Data table and in each iteration
        'you generate a new Guid and change the event_attendee_id field with it.
        lTempDataTable = lDataTable.Copy
        ' The loop walks a copy of the table because adding rows to a collection while For Each
        ' enumerates it would throw. With three attendees, three new rows are added, each with a
        ' new event_attendee_id and the new event_id.
        For Each lTempDataRow In lTempDataTable.Rows
            lNewRow = lDataTable.NewRow
            lNewRow.ItemArray = lTempDataRow.ItemArray
            lNewRow.Item("event_attendee_id") = Guid.NewGuid
            lNewRow.Item("event_id") = newEventId
            lDataTable.Rows.Add(lNewRow)
        Next
        ' Only the added attendee rows are inserted. The original attendee rows are left as they
        ' were.
        lEvent_idDataAdapter.Update(lDataTable)
        '==========================================================================
        ' Duplicate the record in the Event_Document table
        'With this sql statement an adapter object will be created and filled with those records
        'which have their event_ID = the event_id whose document records are being duplicated here
        lEvent_idDataAdapter = Nothing
        lCommandBuilder = Nothing
        lDataTable = Nothing
        lTempDataRow = Nothing
        lNewRow = Nothing
        lTempDataTable = Nothing
        '-----------------------------------------------------
        lSQLStatement = "SELECT * FROM event_document WHERE event_id = " & lEventID
        lEvent_idDataAdapter = New SqlDataAdapter(lSQLStatement, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        lDataTable = New DataTable
        lEvent_idDataAdapter.Fill(lDataTable)
        lCommandBuilder = New SqlCommandBuilder(lEvent_idDataAdapter)


        '###################################################################################
        'In the 'For Each' loop below you read each row from the Data table and in each iteration
        'you generate a new Guid and change the event_document_id field with it.
        lTempDataTable = lDataTable.Copy
        ' Document rows are copied the same way as attendees, over a copied table, each with a new
        ' event_document_id and the new event_id.
        For Each lTempDataRow In lTempDataTable.Rows
            lNewRow = lDataTable.NewRow
            lNewRow.ItemArray = lTempDataRow.ItemArray
            lNewRow.Item("event_document_id") = Guid.NewGuid
            lNewRow.Item("event_id") = newEventId
            lDataTable.Rows.Add(lNewRow)
        Next
        lEvent_idDataAdapter.Update(lDataTable)

        ' The browser is sent to the new event's detail view. Response.Redirect ends this request
        ' here, so no grid refill follows.
        Response.Redirect("../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & newEventId & "&Page=Calendar")
    End Sub

    ''' <summary>
    ''' True when the event (or the series) named by pColumn = pID is one of the session's firm and the
    ''' user's right in Session("CalenderSec") allows it: at pOwnIndex for an event the user created, at
    ''' pOthersIndex for another's, as gridEventList_ItemDataBound offers the row's icons.
    ''' </summary>
    Private Function fp_EventAllowed(ByVal pColumn As String, ByVal pID As Object, ByVal pOwnIndex As Integer, ByVal pOthersIndex As Integer) As Boolean
        Dim lDataTable As New DataTable
        ' The id and firm are passed as parameters, while pColumn is joined into the text. The
        ' callers pass only "event_id" or "event_recurrence_id" as the column.
        Using lAdapter As New SqlDataAdapter("SELECT created_by_id FROM event WHERE " & pColumn & " = @id AND ol_client_id = @ol_client_id", CType(Session("cnGlobal"), SqlConnection))
            lAdapter.SelectCommand.Parameters.AddWithValue("@id", pID)
            lAdapter.SelectCommand.Parameters.AddWithValue("@ol_client_id", Session("gs_ol_client"))
            lAdapter.Fill(lDataTable)
        End Using
        ' No matching row in the session's firm means the action is refused. This covers an
        ' unknown id and the 0 left by a failed parse.
        If lDataTable.Rows.Count = 0 Then Return False
        ' Only the first row's creator decides. If it equals the current user, position pOwnIndex
        ' is checked, otherwise pOthersIndex. A "0" there refuses the action.
        Return Session("CalenderSec")(If(lDataTable.Rows(0)(0).ToString = Session("gs_user_id").ToString, pOwnIndex, pOthersIndex)) <> "0"
    End Function

    Private Sub gridEventList_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridEventList.PageIndexChanged
        gridEventList.CurrentPageIndex = e.NewPageIndex
        ' The page index is set before the refill so the bind shows the chosen page.
        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)
    End Sub

    ''' <summary>
    ''' Toggles the sort direction, updates the header classes and stores the sort for the user,
    ''' then refills the grid.
    ''' </summary>
    Private Sub gridEventList_SortCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridEventList.SortCommand

        Dim i As Integer
        Dim lSortPosition, lSortPositionDirection, lSortString As String

        ' Clicking the sorted column again flips the direction. A new column starts ascending, but
        ' the header loop below can override this.
        If (Me.ViewState("sortBy") & "") = e.SortExpression Then
            If (Me.ViewState("sSortDir") & "") = "" OrElse Me.ViewState("sSortDir").ToString = "Asc" Then
                Me.ViewState("sSortDir") = "Desc"
            Else
                Me.ViewState("sSortDir") = "Asc"
            End If
        Else
            Me.ViewState("sortBy") = e.SortExpression
            Me.ViewState("sSortDir") = "Asc"
        End If

        Me.ViewState("sortBy") = e.SortExpression
        '===================================================================================
        'Display the sort order in the grid header to display the sort position and image
        For i = 1 To gridEventList.Columns.Count - 1
            ' The loop starts at column 1, so column 0 never gets a sort class. Columns without a
            ' SortExpression are skipped.
            If gridEventList.Columns(i).SortExpression = "" Then GoTo Nextiteration
            If e.SortExpression = gridEventList.Columns(i).SortExpression Then
                ' The header class decides the final direction. NoSort and ASC both become DESC,
                ' and DESC becomes ASC. A first click on an unsorted column therefore sorts
                ' descending.
                If gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lSortPositionDirection = CStr(i) & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sSortDir") = "Desc"
                ElseIf gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lSortPositionDirection = CStr(i) & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sSortDir") = "Desc"
                ElseIf gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    lSortPositionDirection = CStr(i) & "|" & "gridHeaderSortASC"
                    Me.ViewState("sSortDir") = "Asc"
                Else
                    ' An unknown header class on the clicked column is reset to NoSort, and
                    ' lSortPositionDirection is not set for it.
                    gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                ' Every other sortable column loses its sort marker.
                gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
Nextiteration:
        Next
        '===================================================================================

        '===================================================================================
        'Now write the sort onto the tbl_Systemsettings table
        lSortPosition = "ListEventListSortOrder" & "|" & Session("gs_user_Id").ToString
        ' The stored value has the form column index|header class|sort expression, for example
        ' "3|gridHeaderSortDESC|name". fp_getGridSortOrder splits it in that order.
        lSortString = lSortPositionDirection & "|" & Me.ViewState("sortBy")
        ' The value is saved under "ListEventListSortOrder|" followed by the user id, so each user
        ' keeps their own sort.
        gf_WriteSettings("", lSortPosition, lSortString)
        '===================================================================================
        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)
    End Sub
    ''' <summary>
    ''' Restores the user's saved sort column and header class from the settings written by
    ''' gridEventList_SortCommand.
    ''' </summary>
    Private Sub fp_getGridSortOrder()

        Dim lSortOrder As String
        Dim lColIndex As Integer

        Try
            ' The key is built the same way as in gridEventList_SortCommand, so each user reads
            ' back their own setting.
            lSortOrder = gf_GetSettings("", "ListEventListSortOrder|" + Session("gs_user_Id"), "", "String")
            '============================================================================================
            'Set the first sort column in which the datatable will be sorted
            If lSortOrder = "" Then
                Me.ViewState("sortBy") = "title"
                Exit Sub
            Else
                ' For "3|gridHeaderSortDESC|name", the sort column becomes "name" and column 3's
                ' header gets gridHeaderSortDESC. The direction is not restored here.
                Me.ViewState("sortBy") = lSortOrder.Split("|")(2)
                lColIndex = lSortOrder.Split("|")(0)
                gridEventList.Columns(lColIndex).HeaderStyle.CssClass = lSortOrder.Split("|")(1)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        ' Find takes the quick-search route with pMyList False, so the List query string is not
        ' applied. Position 7 of the rights can still limit rows to the user's own.
        fp_FillListGrid(pFind:=True)
    End Sub
    ''' <summary>
    ''' Prints the "Event List" report for exactly the events last bound to the grid, using the ids
    ''' saved by fp_FillListGrid.
    ''' </summary>
    Private Sub lnkPrintEventlist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintEventlist.Click

        Dim liNofRecs As Integer
        Dim lsFormula As String
        Dim lsOrder As String
        Dim liCursorPos As Integer
        Dim lsPercent As String
        '-----------------------------------------------------
        Dim lsReportName As String = ""
        Dim llValue As String
        Dim lsCriteria As String = ""
        Dim lsEventIds As String

        Try
            lsReportName = "Event List"
            lsEventIds = Session("EventListIDs")
            ' For example, "12|.15|.20" becomes "12,15,20", giving the criterion "EVENTID IN
            ' (12,15,20)".
            lsEventIds = lsEventIds.Replace("|.", ",")
            ' An empty id list becomes "IN (0)", so the criterion still has at least one value.
            lsCriteria = "EVENTID IN (" & If(lsEventIds = "", "0", lsEventIds) & ")"
            Dim lsSessionName As String = "ReportDocument_" & lsReportName
            ' An empty string returned by PrintReport is taken as success. The viewer window opens
            ' only if a report document is stored under "ReportDocument_Event List".
            If report.PrintReport(lsReportName, 0, llValue, Nothing, Nothing, Nothing, False, lsCriteria) = String.Empty Then
                If Not Session(lsSessionName) Is Nothing Then

                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", _
                        "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(lsSessionName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception
        Finally

        End Try

    End Sub

End Class
End Namespace
