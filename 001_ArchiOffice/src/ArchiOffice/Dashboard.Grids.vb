' Fills six dashboard grids, each from its own SQL query scoped to the signed-in user held in
' Session. Each loader follows the same path: build the SQL, store that text (without ORDER BY,
' first column aliased as ID) under a grid-specific Session key, pass the requested sort through
' fp_SortExpression, append it, fetch a DataTable, bind the grid and show or hide its empty-state
' div. Each loader that gets past its checks also appends "gridName:sort" to the hndGrdSortExp
' hidden field, so the field gains one entry per call. The three loaders that take isTextChange
' seed their date textbox when it is False, or read the date already typed when it is True.
#Region "Imports "
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Drawing.Color
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Web.SessionState
Imports System.Text.RegularExpressions
#End Region

Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page

#Region "fp_GetTimeExpenseSlips"

    ''' <summary>
    ''' Returns orderBy only when the whole string is a comma-separated list of column terms, each
    ''' optionally table-qualified and bracketed and optionally followed by ASC or DESC
    ''' (case-insensitive). Otherwise it returns defaultOrderBy, as it does for Nothing. For
    ''' example, "P.project_number DESC, [name]" passes unchanged, while "hours + 1" or an empty
    ''' string yields the default.
    ''' </summary>
    Private Shared Function fp_SortExpression(ByVal orderBy As String, ByVal defaultOrderBy As String) As String
        Const term As String = "(\[?\w+\]?\.)?\[?\w+\]?(\s+(ASC|DESC))?"
        If orderBy IsNot Nothing AndAlso Regex.IsMatch(orderBy, "^\s*" & term & "(\s*,\s*" & term & ")*\s*$", RegexOptions.IgnoreCase) Then
            Return orderBy
        End If
        Return defaultOrderBy
    End Function

    ''' <summary>
    ''' Loads the current user's time and expense slips for one day and totals their hours and
    ''' amounts into the two labels.
    ''' </summary>
    Private Function fp_GetTimeExpenseSlips(Optional ByVal isTextChange As Boolean = False, Optional ByVal orderBy As String = "time_expense_id ASC")

        ' The saved DASH_TEDate setting is the starting date on a normal load. When it is empty,
        ' today is used instead.
        Dim user_Date As String = gf_GetSettings(Session("gs_user_id"), "DASH_TEDate", "", "String")
        Dim dtTimeandExpense As New DataTable
        Dim slipsDate As DateTime
        Dim ls_sql As String

        If Not isTextChange Then
            If user_Date = "" Then
                ' The textbox briefly holds the current date and time. It is reformatted below to
                ' a date-only display form.
                txt_TEDate.Text = DateTime.Now()
                ' FormatDateTime returns a short-date string, and assigning it back to a DateTime
                ' drops the time part, so the query compares against midnight of the chosen day.
                slipsDate = FormatDateTime(DateTime.Now.Date, DateFormat.ShortDate)
            Else
                txt_TEDate.Text = user_Date
                slipsDate = FormatDateTime(CDate(user_Date), DateFormat.ShortDate)
            End If
        Else
            If IsDate(txt_TEDate.Text.Trim) Then
                slipsDate = FormatDateTime(CDate(txt_TEDate.Text), DateFormat.ShortDate)
            End If
        End If
        ' Rewrites a valid date into a weekday and month-name display form, ordering day and month
        ' according to the AODateFormat hidden value.
        If IsDate(txt_TEDate.Text.Trim) Then
            If AODateFormat.Value = "MM/DD/YYYY" Then
                txt_TEDate.Text = String.Format("{0:ddd, MMM dd,yyyy}", CDate(txt_TEDate.Text))
            Else
                txt_TEDate.Text = String.Format("{0:ddd, dd MMM,yyyy}", CDate(txt_TEDate.Text))
            End If
        End If
        Try
            ' Hours are nulled for slip_type_id 2 and totals for slip_type_id 1, so each sum below
            ' only counts the slips that carry that measure.
            ls_sql = "SELECT TE.time_expense_id" &
            ", P.project_number" &
            ",P.project_name" &
            ",(CASE WHEN TE.slip_type_id=2 THEN " & " " & "NULL" & " ELSE " & " " & "TE.hours" & " END) as hours" &
            ",(CASE WHEN TE.slip_type_id=1 THEN " & " " & "NULL" & " ELSE " & " " & "TE.total" & " END) AS total_with_tax" &
            " " & "FROM time_expense TE INNER JOIN Project P ON P.project_id=TE.project_id" &
            " " & "WHERE TE.ol_client_id =" & HttpContext.Current.Session("gs_ol_client") & " AND TE.user_id= '" & HttpContext.Current.Session("gs_user_id").ToString() & "' AND TE.slip_date=" & "'" & slipsDate & "' "
            ' The Session copy is taken before ORDER BY is appended and has the first column
            ' renamed to ID.
            Session("grid_TimeAndExpense_Dashboard_SQL") = ls_sql.Replace("SELECT TE.time_expense_id", "SELECT TE.time_expense_id as ID")

            orderBy = fp_SortExpression(orderBy, "time_expense_id ASC")
            ls_sql += " ORDER BY " & orderBy

            dtTimeandExpense = TypeHelper.gf_GetDataTable(ls_sql)

            grid_TimeAndExpense_Dashboard.DataSource = Nothing
            If Not dtTimeandExpense Is Nothing Then
                grid_TimeAndExpense_Dashboard.DataSource = dtTimeandExpense
                grid_TimeAndExpense_Dashboard.DataBind()
                If dtTimeandExpense.Rows.Count > 0 Then
                    ' When every row has a null in a column, Compute returns DBNull. The & ""
                    ' turns that into an empty string and Val gives 0, so a day with only expense
                    ' slips shows 0.00 hours.
                    lblTotalHrs.Text = FormatNumber(Val(dtTimeandExpense.Compute("SUM(hours)", "") & ""), 2)
                    lblTotalExp.Text = AOCulture.gf_ApplyCurrencyFormat(dtTimeandExpense.Compute("SUM(total_with_tax)", ""), 2)
                    divInfoTE.Style.Add("display", "none")
                Else
                    divInfoTE.Style.Add("display", "block")
                End If
            End If
            hndGrdSortExp.Value &= "," & "grid_TimeAndExpense_Dashboard:" & orderBy
        Catch ex As Exception
        Finally
        End Try

    End Function
#End Region

#Region "fp_GetToDoLists"
    ''' <summary>
    ''' Lists the user's unfinished events of one fixed event type that fall due on or before the
    ''' chosen date plus the user's look-ahead window.
    ''' </summary>
    Private Function fp_GetToDoLists(Optional ByVal isTextChange As Boolean = False, Optional ByVal orderBy As String = "E.event_id ASC")
        Dim cutoff_date As DateTime
        Dim dtTodo As New DataTable
        If Not isTextChange Then
            txt_TodoDate.Text = FormatDateTime(Date.Now.Date, DateFormat.ShortDate)
        End If
        Try
            Dim todo_look_ahead As String
            todo_look_ahead = gf_ExecuteQueryScalar("SELECT todo_look_ahead From [user_table] WHERE user_id='" & Session("gs_user_id").ToString & "'", Session("cnGlobal"))

            ' A missing look-ahead value falls back to 7 days.
            If todo_look_ahead = "" Then
                todo_look_ahead = 7
            End If
            ' Example: with a textbox date of day D and a look-ahead of 7, the cutoff is D+7.
            ' Earlier unfinished items are included too, because the filter only has an upper
            ' bound.
            cutoff_date = AOCulture.gf_ConvertToSystemDate(CDate(txt_TodoDate.Text).AddDays(CDbl(todo_look_ahead)))
            ' DISTINCT collapses the duplicate event rows that the attendee join can produce. The
            ' done-flag test keeps rows where the flag is 0 or NULL.
            f_sql = "SELECT DISTINCT(E.event_id), p.project_number, p.project_name, E.name," &
                    "E.project_id FROM event E INNER JOIN event_attendee EA" &
                    " ON E.event_id = EA.event_id LEFT OUTER JOIN project p ON E.project_id = p.project_id" &
                    " WHERE E.ol_client_id = " & Session("gs_ol_client") & " AND EA.user_id = '" & Session("gs_user_id").ToString() & "'" &
                    " AND E.event_type_id = '00000002-0000-0000-0000-000000000000' AND   (E.flag_progress_done = 0 " &
                    "OR (E.flag_progress_done IS NULL OR E.flag_progress_done = 0)) AND E.event_date <= '" & cutoff_date.Date & "'"

            ' The match text omits the leading S but still hits the same SELECT, giving the first
            ' column the ID alias in the Session copy.
            Session("grid_ToDo_Dashboard_SQL") = f_sql.Replace("ELECT DISTINCT(E.event_id)", "ELECT DISTINCT(E.event_id) as ID")

            orderBy = fp_SortExpression(orderBy, "E.event_id ASC")
            f_sql += "  ORDER BY  " & orderBy

            grid_ToDo_Dashboard.DataSource = Nothing

            dtTodo = mdlData.gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), f_sql, grid_ToDo_Dashboard.PageIndex, 4, Session("MaximumRecords"), True)

            grid_ToDo_Dashboard.DataSource = dtTodo
            grid_ToDo_Dashboard.DataBind()
            ' GridView.Rows counts only the rows rendered on the current page, so this label
            ' reflects the page shown, not every matching item.
            lblTotalsToDoDisplay.Text = grid_ToDo_Dashboard.Rows.Count & " To Do(s)"

            If dtTodo.Rows.Count > 0 Then
                divInfoToDo.Style.Add("display", "none")
            Else
                divInfoToDo.Style.Add("display", "block")
            End If
            hndGrdSortExp.Value &= "," & "grid_ToDo_Dashboard:" & orderBy
        Catch ex As Exception
        Finally
            ' Clearing the local reference does not affect the grid, which has already bound the
            ' data.
            dtTodo = Nothing
        End Try
    End Function
#End Region

#Region "fp_GetAppointmentsAndMilestones"
    ''' <summary>
    ''' Lists appointments and milestones (two fixed event types) that start on the chosen calendar
    ''' day and involve the user either as an attendee user or through their linked contact.
    ''' </summary>
    Private Function fp_GetAppointmentsAndMilestones(Optional ByVal isTextChange As Boolean = False, Optional ByVal orderBy As String = "E.start_datetime ASC")

        ' Mirrors the date handling of fp_GetTimeExpenseSlips, but it uses the DASH_MilestoneDate
        ' setting and the txt_AandM textbox.
        Dim user_Date As String = gf_GetSettings(Session("gs_user_id"), "DASH_MilestoneDate", "", "String")
        Dim start_date As DateTime
        Dim dt_Events_Milestones As New DataTable

        If Not isTextChange Then
            If user_Date = "" Then
                txt_AandM.Text = DateTime.Now.Date
                start_date = FormatDateTime(Date.Now.Date, DateFormat.ShortDate)
            Else
                txt_AandM.Text = user_Date
                start_date = FormatDateTime(CDate(user_Date), DateFormat.ShortDate)
            End If
        Else
            If IsDate(txt_AandM.Text.Trim) Then
                start_date = FormatDateTime(CDate(txt_AandM.Text), DateFormat.ShortDate)
            End If
        End If
        If IsDate(txt_AandM.Text.Trim) Then
            If AODateFormat.Value = "MM/DD/YYYY" Then
                txt_AandM.Text = String.Format("{0:ddd, MMM dd,yyyy}", CDate(txt_AandM.Text))
            Else
                txt_AandM.Text = String.Format("{0:ddd, dd MMM,yyyy}", CDate(txt_AandM.Text))
            End If
        End If
        Try
            ' Appending "" turns a missing contact into an empty string, so the contact test then
            ' matches nothing and only the user_id test can select rows.
            Dim ls_Contact_ID As String = gf_ExecuteQueryScalar("SELECT Contact_ID FROM Contact WHERE User_id='" & Session("gs_user_id").ToString & "'", Session("cnGlobal")) & ""

            f_sql = "SELECT DISTINCT(E.event_id), E.start_datetime, p.project_number, p.project_name, E.name" &
                    " FROM [event] E INNER JOIN event_attendee EA " &
                    " ON E.event_id = EA.event_id"

            f_sql += " LEFT OUTER JOIN project p ON E.project_id = p.project_id WHERE "
            ' Drops events of type 00000001 whose project is not ACTIVE. With no matching project
            ' the LEFT JOIN gives a NULL status, the <> test is not true, and the CASE yields 1,
            ' so such events stay in the list.
            f_sql += " (case when event_type_id='00000001-0000-0000-0000-000000000000' and upper(p.status)<>'ACTIVE' then 0 else 1 end)=1 and "
            f_sql += " E.ol_client_id = " & Session("gs_ol_client") & " AND (EA.Contact_ID='" & ls_Contact_ID & "' OR EA.user_id  = '" & Session("gs_user_id").ToString() & "')"
            ' DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) truncates the start to midnight, so
            ' any start time on the chosen day matches.
            f_sql += " AND ((E.event_type_id = '00000003-0000-0000-0000-000000000000' OR E.event_type_id = '00000001-0000-0000-0000-000000000000') " &
                    " AND ( DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) = '" & start_date & "')) "
            Session("grid_Appointments_Dashboard_SQL") = f_sql.Replace("SELECT DISTINCT(E.event_id)", "SELECT DISTINCT(E.event_id) as ID")

            orderBy = fp_SortExpression(orderBy, "E.start_datetime ASC")
            f_sql += " ORDER BY " & orderBy

            grid_Appointments_Dashboard.DataSource = Nothing
            ' Unlike the paged loaders, this fetch passes no page index or record limit.
            dt_Events_Milestones = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)

            grid_Appointments_Dashboard.DataSource = dt_Events_Milestones
            grid_Appointments_Dashboard.DataBind()
            lblTotalEventsDisplay.Text = grid_Appointments_Dashboard.Rows.Count & " Events"
            If dt_Events_Milestones.Rows.Count > 0 Then
                divInfoAppointments.Style.Add("display", "none")
            Else
                divInfoAppointments.Style.Add("display", "block")
            End If
            hndGrdSortExp.Value &= "," & "grid_Appointments_Dashboard:" & orderBy
        Catch ex As Exception
        Finally
            dt_Events_Milestones = Nothing
        End Try
    End Function
#End Region

#Region "fp_GetContacts"
    ''' <summary>
    ''' Lists the contacts linked to the current user through user_contact, with DISTINCT removing
    ''' repeated links to the same contact.
    ''' </summary>
    Private Sub fp_GetContacts(Optional ByVal orderBy As String = "contact_name ASC")
        Dim dtContacts As New DataTable

        Try
            f_sql = "SELECT DISTINCT contact.contact_id, contact.contact_name,contact.company_name" &
         " FROM contact" &
         " INNER JOIN user_contact ON contact.contact_id= user_contact.contact_id" &
         " WHERE " &
         " user_contact.user_id='" & Session("gs_user_id") & "'"

            ' HttpContext.Current.Session refers to the same session as the page's Session
            ' property.
            HttpContext.Current.Session("grid_Contacts_SQL") = f_sql.Replace("SELECT DISTINCT contact.contact_id", "SELECT DISTINCT contact.contact_id as ID")

            orderBy = fp_SortExpression(orderBy, "contact_name ASC")
            f_sql += " ORDER BY " & orderBy

            grid_Contacts.DataSource = Nothing

            dtContacts = mdlData.gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), f_sql, grid_Contacts.PageIndex, 4, Session("MaximumRecords"), True)

            grid_Contacts.DataSource = dtContacts
            grid_Contacts.DataBind()
            If dtContacts.Rows.Count > 0 Then
                divInfoContacts.Style.Add("display", "none")
            Else
                divInfoContacts.Style.Add("display", "block")
            End If
            hndGrdSortExp.Value &= "," & "grid_Contacts:" & orderBy
        Catch ex As Exception
        Finally
            dtContacts = Nothing
        End Try
    End Sub
#End Region

#Region "fp_GetProjects"
    ''' <summary>
    ''' Lists active projects on which the user is an active member, with the project type
    ''' description when one exists.
    ''' </summary>
    Private Sub fp_GetProjects(Optional ByVal orderBy As String = "P.project_number ASC")
        Dim dtProjects As New DataTable
        Try
            ' The LEFT JOIN keeps projects that have no type value, and the INNER JOIN to
            ' project_member limits the rows to the user's memberships.
            f_sql = "SELECT P.project_id,P.project_number, P.project_name,v.description" &
                " FROM Project P LEFT JOIN value_lists_values V on P.project_type_id=V.vl_values_id" &
                " INNER JOIN project_member PM ON PM.project_id = P.project_id WHERE 	PM.user_id = '" & Session("gs_user_id") & "' AND " & "PM.ol_client_id = " _
                 & "1" & " AND " & "PM.flag_active =" & "1" & " AND " & "P.status = '" & "Active" & "'"

            Session("grid_Projects_SQL") = f_sql.Replace("SELECT P.project_id", "SELECT P.project_id as ID")

            orderBy = fp_SortExpression(orderBy, "P.project_number ASC")
            f_sql += "order By " & orderBy

            grid_Projects.DataSource = Nothing

            dtProjects = mdlData.gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), f_sql, grid_Projects.PageIndex, 4, Session("MaximumRecords"), True)

            grid_Projects.DataSource = dtProjects
            grid_Projects.DataBind()
            hndGrdSortExp.Value &= "," & "grid_Projects:" & orderBy

            If dtProjects.Rows.Count > 0 Then
                divInfoProjects.Style.Add("display", "none")
            Else
                divInfoProjects.Style.Add("display", "block")
            End If
        Catch ex As Exception
        Finally
            dtProjects = Nothing
        End Try
    End Sub
#End Region

#Region "fp_GetProjectsPerformance"
    ''' <summary>
    ''' Lists the user's active billable projects with their cash profit figures. It runs only for
    ''' the ENTERPRISE product flavor and only when the user has quick-view access to projects.
    ''' </summary>
    Private Sub fp_GetProjectsPerformance(Optional ByVal orderBy As String = "iProfitCash")
        If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper <> "ENTERPRISE" Then Exit Sub
        ' Without access, the checkbox is unchecked and its click handler shows a security message
        ' and returns false, which stops the client-side click from taking effect.
        If Security.gf_GetOneSecurity(Security.SecModules.Projects, "access_general_quickview") = False Then
            chkProjectsPerformance.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Access General Tab / Quick View','Project'); return false;")
            chkProjectsPerformance.Checked = False
            Exit Sub
        End If
        Dim dtProjects As New DataTable
        Try
            ' Per project it computes tax, labor cost (cost_rate × hours) and net cash: payments
            ' and overpayments, minus refunds, plus retainers applied as payment and not refunded.
            ' Profit is cash − cost − tax, and the percentage is 1 − cost/(cash − tax), which is 0
            ' when cash is 0. Example: cash 1000, tax 100, cost 450 gives a profit of 450 and 1 −
            ' 450/900 = 0.5.
            f_sql = "Select  * from (  select p.project_id,  p.project_name,isnull(a.ld_taxamount,0) as ld_taxamount,isnull(b.iTotalCost,0)as iTotalCost,isnull(c.iNetAmountCash,0) as iNetAmountCash ,(isnull(c.iNetAmountCash,0)-isnull(b.iTotalCost,0)-isnull(a.ld_taxamount,0))as iProfitCash , (((case when isnull(c.iNetAmountCash,0)=0 then 1 else isnull(b.iTotalCost,0) / ( isnull(c.iNetAmountCash,0) - isnull(a.ld_taxamount,0))  end)-1)*-1) as iPctProfitCash" &
                " from project p" &
            "             Left Join (SELECT project_id as projectID, SUM(ISNULL(tax_amount1, 0))+ SUM(ISNULL(tax_amount2, 0)) As ld_taxamount from invoice  group by project_id)  a  on p.project_id=a.projectID" &
                "             Left Join  (SELECT project_id as projectID, SUM(ISNULL(ISNULL(cost_rate, 0) * ISNULL(hours, 0), 0)) as iTotalCost from time_expense group by project_id ) b on p.project_id=b.projectID" &
                "            Left Join (SELECT T.project_id as projectID,SUM (ROUND( CASE WHEN T.trans_type = 'Payment' THEN T.amount WHEN T.trans_type = 'Overpayment' THEN T.amount WHEN T.trans_type = 'Refund' THEN T.amount * -1 WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1  AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount ELSE NULL END ,2)) AS iNetAmountCash FROM  [transaction_items] T LEFT JOIN [transaction_table] t1 ON t.trans_id = t1.trans_id WHERE   T.ol_client_id = 1 group by t.project_id ) c on p.project_id=c.projectID " &
                " INNER JOIN project_member PM  ON PM.project_id = P.project_id  WHERE 	PM.user_id = '" & Session("gs_user_id") & "' AND " &
                " PM.ol_client_id = " & "1" & " AND " &
                " PM.flag_active =" & "1" & " AND " &
                " P.status = '" & "Active" & "' AND ISNULL(flag_billable,0) = 1) t "

            ' The outer SELECT * over the derived table t is rewritten to return only project_id
            ' as ID in the Session copy.
            Session("grid_project_performance_SQL") = f_sql.Replace("Select  * from", "Select  project_id as ID from")

            ' The default sort names iProfitCash without a direction, so SQL sorts it ascending
            ' and the least profitable projects come first.
            orderBy = fp_SortExpression(orderBy, "iProfitCash")
            f_sql += "order By " & orderBy

            grid_project_performance.DataSource = Nothing

            dtProjects = mdlData.gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), f_sql, grid_project_performance.PageIndex, 4, Session("MaximumRecords"), True)

            grid_project_performance.DataSource = dtProjects
            grid_project_performance.DataBind()
            hndGrdSortExp.Value &= "," & "grid_project_performance:" & orderBy

            If dtProjects.Rows.Count > 0 Then
                div5.Style.Add("display", "none")
            Else
                div5.Style.Add("display", "block")
            End If
        Catch ex As Exception
        Finally
            dtProjects = Nothing
        End Try
    End Sub
#End Region

End Class

End Namespace
