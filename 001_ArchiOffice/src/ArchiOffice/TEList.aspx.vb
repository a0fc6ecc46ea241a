Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace ArchiOffice
Partial Public Class TEList
    Inherits Page

    Private uid As String

    ''' <summary>
    ''' Running totals filled by lf_SetGlobalTEInfo and shown by Page_PreRender. They stay Nothing
    ''' until a bind runs in the current request. While Nothing, PreRender keeps the text the boxes
    ''' already hold, or shows zero if a box is empty.
    ''' </summary>
    Private time_agg_time_hours As Decimal?
    Private time_agg_time_total As Decimal?
    Private time_agg_exp_total As Decimal?

#Region "Page Load and CLass Variables"

    ''' <summary>
    ''' Shared select list that ends in " FROM ", so callers append the table name and then
    ''' gs_JoinSQL. It names the table in full as time_expense, not by the alias t that BindGrid
    ''' uses. That is why the quick-find column list and the "in(...)" re-queries are written
    ''' against full names. Unlike BindGrid, expense rows here take job_code_name from clc_slip_code
    ''' rather than from account_code.
    ''' </summary>
    Public Shared gs_SQL As String = "SELECT time_expense.time_expense_id, time_expense.slip_date, Project.project_number as clc_project_number, Project.project_name as clc_project_name, " &
                                     "project_phase.phase_name as clc_display_phasename, CASE WHEN time_expense.slip_type_id = 2 THEN time_expense.clc_slip_code ELSE project_job_code.job_code_name END as job_code_name, " &
                                     "CASE when project_task.task  is null then '' else project_task.task +'/' end +isnull(time_expense.description,'') as clc_display_taskname, CASE WHEN time_expense.slip_type_id = 2 THEN 'Expense' ELSE 'Time' END As slip_type_id, " &
                                     " time_expense.project_id,time_expense.phase_id,time_expense.job_code_id,time_expense.task_id,time_expense.user_id, time_expense.hours, " &
                                     "time_expense.bill_rate, time_expense.total, user_table.clc_user_name As UserName, isnull(time_expense.completion_image, '../AO_Images/slip_incomplete_sm.png') As clc_completion_image," &
                                     " '../TimeExpense/TimeAndExpense.aspx?id=' +  convert(varchar(40), time_expense_id) As postbackURL,user_table.initials" &
                                     " FROM "
    ''' <summary>
    ''' Every join is a LEFT JOIN, so a slip with no user, job code, project, phase or task still
    ''' returns a row, with nulls in those columns.
    ''' </summary>
    Public Shared gs_JoinSQL = " Left JOIN user_table  ON time_expense.user_id = user_table.user_id " &
                                 "Left JOIN project_job_code  ON time_expense.job_code_id = project_job_code.project_job_code_id " &
                                 " left join Project on Project.project_id=time_expense.project_id left join project_phase on project_phase.project_phase_id=time_expense.phase_id left join project_task on project_task.project_task_id=time_expense.task_id "

    ''' <summary>
    ''' Runs on every request, including postbacks. The session check comes first; the grid is bound
    ''' only on the first GET.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' A Session("ID") that differs from the live session ID is treated as an expired session.
        ' The expiry message is written, and Response.End stops the request, so no hidden fields,
        ' security setup or binding happen.
        If Session("ID") <> Me.Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
            Me.Response.End()
        End If
        ' Hidden fields that expose product flavour and mode to the page's client script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)

        ' The page view is recorded only on the initial GET, not on each postback.
        If Not (IsPostBack) Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "TEList", "")
        End If

        Try
            ' User security is applied on every request, before any bind, so that postback
            ' handlers also run with it set.
            Time_Expense.SetUserSecurity(Me)
            'Bind the Grid only when the page is accessed the very first time. 
            If Not Page.IsPostBack Then
                ' default sort column
                ViewState("OrderBy") = "slip_date "
                ' This first bind uses "slip_date " as its ORDER BY. BindGrid then calls
                ' fp_getGridSortOrder, which replaces ViewState("OrderBy") with the user's saved
                ' order or "project_number ASC". That order takes effect from the next bind
                ' onward.
                BindGrid()
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Page Bind  Data"

    ''' <summary><para>By default, BindGrid is executed with the assumption of  "No Find in effect.</para>
    ''' <para>However, "Find"  has a parameter named "pFind" whch should be TRUE when "Find" is initated.</para>
    '''  <para>Sorting and Paging also call BindGrid but send no parameters (taking the "No Find" default</para></summary>
    '''
    Private Sub BindGrid(Optional findall As Boolean = False, Optional issorting As Boolean = False, Optional pFind As Boolean = False)
        ' Builds one query and chooses a filter by precedence: invoice request first, then
        ' find-all, then search return, then the session slip list or sorting, then the stored
        ' filter, then quick find, then no filter. After binding, it caches the table in
        ' Session("TESource"), which fp_Sort re-sorts without a new query. It also refreshes
        ' totals, hidden ids and the slip count, and restores the saved sort order.
        Try
            Dim strsql As String = ""
            Dim slipID As String
            Dim strsearch As String
            Dim searchArray() As String

            strsql = ""
            ' ANDCON is a placeholder that each branch below replaces with a WHERE clause or a
            ' space. Because ORDER BY is appended after it, a filter inserted here always lands
            ' before ORDER BY. For expense slips (slip_type_id 2), job_code_name comes from
            ' account_code. The task column reads "task/description", or just the description when
            ' there is no task.
            strsql = "SELECT t.time_expense_id, t.slip_date, Project.project_number as clc_project_number, Project.project_name as clc_project_name, " &
                                    "project_phase.phase_name as clc_display_phasename,  CASE WHEN t.slip_type_id = 2 THEN account_code.Name ELSE project_job_code.job_code_name END as job_code_name," &
                                    "case when project_task.task  is null then '' else project_task.task +'/' end +isnull(t.description,'') as clc_display_taskname , CASE WHEN t.slip_type_id = 2 THEN 'Expense' ELSE 'Time' END As slip_type_id, " &
                                    " t.project_id,t.phase_id,t.job_code_id,t.task_id,t.user_id, " &
                                    " t.hours, t.bill_rate, t.total, u.clc_user_name As UserName, isnull(t.completion_image, '../AO_Images/slip_incomplete.png')  As clc_completion_image," &
                                    " '../TimeExpense/TimeAndExpense.aspx?id=' +  convert(varchar(40), time_expense_id) As postbackURL, u.initials FROM " &
                                    " time_expense t Left JOIN user_table u ON t.user_id = u.user_id left JOIN project_job_code  ON t.job_code_id = project_job_code.project_job_code_id " &
                                    " left join Project   on Project.project_id=t.project_id left join account_code on t.account_code_id=account_code.account_code_id left join project_phase on project_phase.project_phase_id=t.phase_id left join project_task on project_task.project_task_id=t.task_id  " &
                                    " ANDCON "
            ' The sort comes from ViewState, set by Page_Load, fp_Sort or fp_getGridSortOrder.
            ' fp_Sort and fp_getGridSortOrder only store expressions that match a grid column's
            ' SortExpression, with " ASC" or " DESC" added.
            strsql += " ORDER BY  " & ViewState("OrderBy") & ""

            ' Invoice view. Flag C keeps job codes whose flag_cap contains 1, and flag N those
            ' containing 0. Flag R keeps expense slips with flag_reimbursable 0. Otherwise only
            ' invid is applied. Quotes in invid are doubled before it goes into the string. Once
            ' ANDCON is replaced here, the Replace calls in the later branches find nothing to
            ' replace. Any later bind in this call therefore reuses the same invoice filter.
            If Request.QueryString("requestFromInvoice") IsNot Nothing Then
                If Request.QueryString("flag") = "C" Then
                    strsql = strsql.Replace("ANDCON", " WHERE project_job_code.flag_cap like '%1%' AND t.invoice_id='" & Request.QueryString("invid").Trim().Replace("'", "''") & "'")
                ElseIf Request.QueryString("flag") = "N" Then
                    strsql = strsql.Replace("ANDCON", " WHERE project_job_code.flag_cap like '%0%' AND t.invoice_id='" & Request.QueryString("invid").Trim().Replace("'", "''") & "'")

                ElseIf Request.QueryString("flag") = "R" Then
                    strsql = strsql.Replace("ANDCON", " WHERE slip_type_id=2 AND t.flag_reimbursable=0 AND t.invoice_id='" & Request.QueryString("invid").Trim().Replace("'", "''") & "'")

                ElseIf Request.QueryString("invid") IsNot Nothing Then
                    strsql = strsql.Replace("ANDCON", " WHERE t.invoice_id='" & Request.QueryString("invid").Trim().Replace("'", "''") & "'")
                End If
                Search.gf_BindGrid(gridTE, "time_expense", True, strsql, gridTE.PageSize)
            End If
            ' A slip list holding only two quotes (an empty quoted item) is replaced by a single
            ' quoted Guid.Empty. This keeps the "in ( ... )" clause built from it with one real
            ' item.
            If Session("slipsid") IsNot Nothing AndAlso Session("slipsid").ToString() = "''" Then
                Session("slipsid") = "'" + Guid.Empty.ToString + "'"
            End If
            ' Find all. Users who lack either view_all or view_hours_all see only slips with their
            ' own user_id. The session slip list is cleared afterwards, so later plain binds are
            ' no longer narrowed to an earlier selection.
            If findall Then
                If Not (Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") AndAlso Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all")) Then
                    strsql = strsql.Replace("ANDCON", " Where t.user_id='" & Session("gs_user_id").ToString() & "'")
                Else
                    strsql = strsql.Replace("ANDCON", " ")
                End If
                Search.gf_BindGrid(gridTE, "time_expense", True, strsql, gridTE.PageSize)
                Session("slipsid") = Nothing
            Else
                ' A return from the search page wins unless this call is a sort or a quick find.
                ' gf_BindGrid receives False and no SQL here, so the rows come from whatever that
                ' call supplies, not from strsql.
                If (Page.Request.QueryString("requestFromSearch") IsNot Nothing AndAlso Not issorting) And (Not pFind) Then
                    Search.gf_BindGrid(gridTE, "time_expense", False, String.Empty, gridTE.PageSize)
                ElseIf Session("slipsid") IsNot Nothing OrElse issorting Then
                    slipID = Session("slipsid")
                    If Not String.IsNullOrEmpty(slipID) Then
                        slipID = " WHERE  time_expense_id in ( " + slipID + ")"
                        strsql = strsql.Replace("ANDCON", slipID)
                    Else
                        strsql = strsql.Replace("ANDCON", " ")
                    End If

                    Search.gf_BindGrid(gridTE, "time_expense", True, strsql, gridTE.PageSize)
                ElseIf (Session("TeFilerBY") IsNot Nothing AndAlso Not String.IsNullOrEmpty(Session("TeFilerBY").ToString.Trim)) OrElse issorting Then
                    strsearch = Session("TeFilerBY")
                    If Not String.IsNullOrEmpty(strsearch) AndAlso Not String.IsNullOrWhiteSpace(strsearch) Then

                        strsearch = strsearch.Replace("WHERE", "").Trim()
                        strsearch = strsearch.Replace("Time_Expense.", "t.").Trim()
                        strsearch = " WHERE   " & strsearch & ""
                        strsql = strsql.Replace("ANDCON", strsearch)
                    Else
                        strsql = strsql.Replace("ANDCON", " ")
                    End If
                    Search.gf_BindGrid(gridTE, "time_expense", True, strsql, gridTE.PageSize)
                ElseIf pFind Then
                    searchArray = {"Project.project_number", "Project.project_name", "project_phase.phase_name", "time_expense.clc_slip_code", "job_code_name", "project_task.task", "user_table.clc_user_name"}
                    gridTE.DataSource = gf_QuickSearchTable(gs_SQL & " time_expense " & gs_JoinSQL, " time_expense", searchArray, txtFind.Text.Trim)
                    gridTE.DataBind()

                Else
                    ' No filter is in effect, so every slip is listed.
                    strsql = strsql.Replace("ANDCON", " ")
                    Search.gf_BindGrid(gridTE, "time_expense", True, strsql, gridTE.PageSize)
                End If
            End If
            ' Every branch ends here. The grid's data source is taken as a DataTable and cached in
            ' the session for in-memory re-sorting. From it come the totals, the hidden project
            ' and phase ids, the session slip ids and the row count that fp_SetGridTotalRecords
            ' reads.
            TEDataSource = gridTE.DataSource
            Session("TESource") = TEDataSource
            lf_SetGlobalTEInfo(TEDataSource)
            Time_Expense.gf_SetSessionSlipsID(Me, TEDataSource, "time_expense_id", False, Nothing, Nothing)

            hndslipCount.Value = TEDataSource.Rows.Count
            ' The sort order is restored only after the query has run. It affects header styling
            ' and the next bind, not the rows just bound.
            fp_getGridSortOrder()
            fp_SetGridTotalRecords()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The table behind the most recent bind. It is per page instance, so it is empty at the start
    ''' of each request.
    ''' </summary>
    Private TEDataSource As DataTable

    ''' <summary>
    ''' Totals are zeroed first. That way PreRender shows 0 for a null or empty table instead of
    ''' keeping earlier text. For a null or empty table, only hdnPhaseID is set, to "MoreThanOne".
    ''' hdnProjectID and Session("SLISPIDLIST") keep their previous values, so later bulk updates
    ''' still target the last non-empty list.
    ''' </summary>
    Private Sub lf_SetGlobalTEInfo(source As DataTable)

        time_agg_time_hours = 0 'globals
        time_agg_time_total = 0 'globals
        time_agg_exp_total = 0 'globals

        If source Is Nothing Then
            hdnPhaseID.Value = "MoreThanOne"
            Exit Sub
        End If
        If source.Rows.Count <= 0 Then
            hdnPhaseID.Value = "MoreThanOne"
            Exit Sub
        End If

        Try
            TEDataSource = source
            'Time_Expense StaticTable :
            '[hours]
            '[total]
            Dim parsedValue As Decimal = 0
            Dim selectedid As String
            Dim projectIDList As New List(Of String)
            Dim phaseIDList As New List(Of String)
            Dim id As New Guid

            ' Each id is appended as " 'id'". After the loop, the string is trimmed and spaces
            ' become commas. Example: ids A and B give "'A' 'B'", which becomes "'A','B'". That
            ' form is what the IN clauses in BindUpdatedSlips and btnDeleteAll_Click expect.
            For Each obj As Object In source.Rows
                selectedid &= " '" & obj("time_expense_id").ToString & "'"
                ' Rows labelled Time, in any case, add to hours and the time total. All other rows
                ' add only to the expense total. Values that do not parse, including DBNull (whose
                ' text is empty), are skipped. Example: Time 2.5 h / 250, Time 1 h / 100 and
                ' Expense 40 give 3.5 hours, 350 time and 40 expense.
                If obj("slip_type_id").ToString.ToUpper = "Time".ToUpper Then

                    If Decimal.TryParse(obj("hours").ToString, parsedValue) Then
                        time_agg_time_hours += parsedValue
                    End If
                    If Decimal.TryParse(obj("total").ToString, parsedValue) Then
                        time_agg_time_total += parsedValue
                    End If

                Else
                    If Decimal.TryParse(obj("total").ToString, parsedValue) Then
                        time_agg_exp_total += parsedValue
                    End If
                End If
                ' Only ids that parse as Guids are collected, with one entry per distinct id. A
                ' null project or phase therefore does not count as a project or phase.
                If Guid.TryParse(obj("project_id").ToString, id) Then
                    If Not projectIDList.Contains(obj("project_ID").ToString) Then projectIDList.Add(obj("project_id").ToString.Trim)
                End If


                If Guid.TryParse(obj("phase_id").ToString, id) Then
                    If Not phaseIDList.Contains(obj("phase_id").ToString) Then phaseIDList.Add(obj("phase_id").ToString.Trim)
                End If

            Next
            selectedid = selectedid.Trim().Replace(" ", ",")
            Session("SLISPIDLIST") = selectedid

            ' hdnProjectID ends up as the single project's id, "MoreThanOne", or empty.
            ' lnkBill_Click parses it as a Guid, and btnUpdateProject_Click compares the new
            ' choice against it.
            If projectIDList IsNot Nothing Then
                If projectIDList.Count > 1 Then
                    hdnProjectID.Value = "MoreThanOne"
                ElseIf projectIDList.Count = 1 Then
                    hdnProjectID.Value = projectIDList(0)
                Else
                    hdnProjectID.Value = ""
                End If
            Else
                hdnProjectID.Value = ""

            End If
            ' A single phase also seeds newPhaseID. That is the value btnUpdatePhJb_Click parses
            ' as the target phase when the user does not pick another.
            If phaseIDList IsNot Nothing Then
                If phaseIDList.Count > 1 Then
                    hdnPhaseID.Value = "MoreThanOne"
                ElseIf phaseIDList.Count = 1 Then
                    hdnPhaseID.Value = phaseIDList(0)
                    newPhaseID.Value = hdnPhaseID.Value
                Else
                    hdnPhaseID.Value = ""
                End If
            Else
                hdnPhaseID.Value = ""

            End If
        Catch ex As Exception
            ' Any failure while scanning rows leaves the phase marked as "MoreThanOne".
            hdnPhaseID.Value = "MoreThanOne"

        End Try
    End Sub
#End Region

#Region "Sorting and Paging on Grid"

    ''' <summary>
    ''' Paging re-runs the full query through BindGrid with default arguments, rather than reusing
    ''' the cached table.
    ''' </summary>
    Private Sub gridTE_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridTE.PageIndexChanging
        gridTE.PageIndex = e.NewPageIndex

        BindGrid()
    End Sub

    ''' <summary>
    ''' Header cells get sort tooltips, with the Ext column named "Extended Price". Cell i matches
    ''' column i. Column headers with no text get no tooltip.
    ''' </summary>
    Protected Sub gridTE_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridTE.RowDataBound
        If e.Row.RowType = DataControlRowType.Header Then

            Dim i As Integer
            Dim toolTip As String
            For i = 0 To (gridTE.Columns.Count - 1)
                If String.IsNullOrEmpty(gridTE.Columns(i).HeaderText) Then Continue For
                If "Ext".ToUpper() = gridTE.Columns(i).HeaderText.ToUpper() Then
                    toolTip = "Sort By Extended Price"
                Else
                    toolTip = "Sort by " & gridTE.Columns(i).HeaderText
                End If

                e.Row.Cells(i).ToolTip = toolTip
            Next
        End If

        Dim phaseguid As Guid = Nothing '(avoid 'use of unassigned values')
        Dim projectname As String = String.Empty
        Dim projectnum As String = String.Empty
        If e.Row.RowType = DataControlRowType.DataRow Then
            projectname = (CType(e.Row.FindControl("lblpname"), Label)).Text
            projectnum = (CType(e.Row.FindControl("lblpnum"), Label)).Text
            ' Without view_values, the bill rate and extended total labels are hidden with
            ' display:none. They are still rendered into the HTML.
            If Not (Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values")) Then
                CType(e.Row.FindControl("lbllbillrate"), Label).Style.Add("display", "none")
                CType(e.Row.FindControl("lbllexttotal"), Label).Style.Add("display", "none")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorting is based on the ViewState("OrderBy") which is queried before sorting the columns.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs)
        ' The first block toggles by last sort field: a repeat click on the same field flips ASC
        ' and DESC, and a new field starts at ASC. The header loop can then override OrderBy from
        ' the column's current CSS class: NoSort goes to DESC, ASC goes to DESC, and DESC goes to
        ' ASC. With any other class, the ASC or DESC from the first block stands.
        Try
            Dim fs_Controls As String
            Dim fs_CellIndex As Integer
            Dim fv_dataView As DataView
            Dim fv_dTotal As Single

            ' Only a value equal to some column's SortExpression is accepted. So only a grid
            ' column's own expression reaches ViewState, the saved setting and DataView.Sort.
            If Not lf_IsGridSortField(e.SortExpression) Then Exit Sub

            If ViewState("fs_LastSortField") = e.SortExpression Then
                ' Reverse the sort.
                If ViewState("fs_LastSortOrder") = "ASC" Then
                    ViewState("OrderBy") = e.SortExpression & " DESC"
                    ViewState("fs_LastSortOrder") = "DESC"
                Else
                    ViewState("OrderBy") = e.SortExpression & " ASC"
                    ViewState("fs_LastSortOrder") = "ASC"
                End If
            Else
                ViewState("OrderBy") = e.SortExpression & " ASC"
                ViewState("fs_LastSortField") = e.SortExpression
                ViewState("fs_LastSortOrder") = "ASC"

            End If
            ' The loop starts at 1, so column 0 never takes part in sort styling. fs_Controls
            ' becomes "index|class" only when the clicked column's class is NoSort, ASC or DESC.
            For fs_CellIndex = 1 To gridTE.Columns.Count - 1
                If Not gridTE.Columns(fs_CellIndex).SortExpression = "" Then

                    If e.SortExpression = gridTE.Columns(fs_CellIndex).SortExpression Then
                        ' indicate the sort column.
                        If gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                            gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"

                            fs_Controls = CStr(fs_CellIndex) & "|gridHeaderSortDESC"
                            ViewState("OrderBy") = e.SortExpression & " DESC"
                        ElseIf gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                            gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"

                            fs_Controls = CStr(fs_CellIndex) & "|gridHeaderSortDESC"
                            ViewState("OrderBy") = e.SortExpression & " DESC"
                        ElseIf gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                            gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderSortASC"
                            fs_Controls = CStr(fs_CellIndex) & "|gridHeaderSortASC"
                            ViewState("OrderBy") = e.SortExpression & " ASC"
                        Else
                            gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
                        End If
                    Else
                        gridTE.Columns(fs_CellIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                End If
            Next

            ' Saved per user as "index|class|orderBy", for example "3|gridHeaderSortDESC|slip_date
            ' DESC". fp_getGridSortOrder splits on "|" to restore it. If no class matched,
            ' fs_Controls is Nothing and the saved text starts with "|".
            gf_WriteSettings("", "TEListSortOrder|" & Session("gs_user_Id").ToString(), fs_Controls & "|" & ViewState("OrderBy"))

            ' The sort is applied to the cached table's DefaultView instead of a new query. The
            ' OrderBy expression must name a column of that table. Totals are recomputed from the
            ' same table. The count script uses the key "Tot2", so it does not collide with the
            ' "Tot" script.
            If Not Session("TESource") Is Nothing Then

                fv_dataView = CType(Session("TESource"), DataTable).DefaultView
                fv_dataView.Sort = CStr(ViewState("OrderBy"))

                gridTE.DataSource = fv_dataView
                gridTE.DataBind()
                lf_SetGlobalTEInfo(Session("TESource"))
                If gridTE.DataSource IsNot Nothing Then
                    fv_dTotal = hndslipCount.Value
                End If

                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot2", "gf_SetGridTotalRecords('gridTE', " & fv_dTotal & ", 25);", True)
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Delete Selected Slips"
#End Region

#Region "Duplicate Slip "

    Protected Sub lnkduplicate_Click(sender As Object, e As EventArgs) Handles lnkduplicate.Click
        ' Copies the selected slip into a new record. Each copy gets a new id and current
        ' timestamps. The current user becomes creator and modifier when known, and qblinkid is
        ' cleared.
        Try
            Dim fu_selectedid As String
            Dim slipDetails As DataTable
            Dim sliptableobject As Time_Expense
            Dim id As Guid
            fu_selectedid = teselectedid.Value
            If Not String.IsNullOrEmpty(fu_selectedid) Then
                ' New Guid throws on a malformed id. The outer Try catches it and nothing is
                ' duplicated.
                id = New Guid(fu_selectedid)

                slipDetails = Time_Expense.gf_GetTimeExpenseDetail(id)
                For Each obj As Object In slipDetails.Rows
                    sliptableobject = New Time_Expense()
                    TypeHelper.gf_FillObjectProperties(sliptableobject, obj)
                    If Not sliptableobject Is Nothing Then
                        sliptableobject.time_expense_id = Guid.NewGuid()
                        sliptableobject.modify_date = Date.Now()
                        sliptableobject.create_date = Date.Now()
                        sliptableobject.qblinkid = ""
                        If Not Session("gs_user_id") Is Nothing Then
                            sliptableobject.created_by_id = New Guid(Session("gs_user_id").ToString)
                            sliptableobject.modified_by_id = sliptableobject.created_by_id
                        End If
                        ' A billed or draft image is reset to approved when the project requires
                        ' approval, and to complete otherwise. For example, "slip_billed.png" with
                        ' approval required becomes "slip_approved.png". The copy is also detached
                        ' from the invoice: the number is blanked and invoice_id set to New Guid.
                        If sliptableobject.completion_image.Contains("slip_billed.png") OrElse sliptableobject.completion_image.Contains("slip_draft.png") Then

                            If sliptableobject.clc_project_requires_approval = 1 Then
                                sliptableobject.completion_image = sliptableobject.completion_image.Replace("slip_billed.png", "slip_approved.png").Replace("slip_draft.png", "slip_approved.png")

                            Else
                                sliptableobject.completion_image = sliptableobject.completion_image.Replace("slip_billed.png", "slip_complete.png").Replace("slip_draft.png", "slip_complete.png")
                            End If

                            sliptableobject.clc_invoice_number = ""
                            sliptableobject.invoice_id = New Guid
                        End If
                        sliptableobject.CreateUpdateTimeExpense(False, True)
                        ' After the save, the session slip list holds only the new slip, so
                        ' BindGrid's slip-list branch shows just the copy. The grid is rebound
                        ' once for each detail row.
                        Session("slipsid") = "'" & sliptableobject.time_expense_id.ToString & "'"
                        BindGrid()

                    End If


                Next

            End If


        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Filter All Item"

    Protected Sub btnfindall_Click(sender As Object, e As EventArgs) Handles btnfindall.Click
        ' Re-binds with findall set, which clears the session slip list.
        BindGrid(True)
    End Sub
#End Region

#Region "Print Current List"
#End Region

#Region "Update All Selected Slips"
    ''' <summary>
    ''' Total Hours, Total Timeexpense AND Expense , TotalProjrct and Phase id 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>All the 4 variable are stored in the Grobal Varable at the time of detaBinding </remarks>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' PreRender runs after all event handlers, so these boxes show the totals from the last
        ' bind in this request. Hours use decimal format and money uses currency format, both to 2
        ' places. Without view_values, the time and expense money labels and boxes are hidden.
        Try
            If time_agg_time_hours IsNot Nothing Then
                txthours.Text = AOCulture.gf_ApplyDecimalFormat(time_agg_time_hours.Value, 2)
            ElseIf String.IsNullOrEmpty(txthours.Text) Then
                txthours.Text = AOCulture.gf_ApplyDecimalFormat("0.00")

            End If
            If time_agg_time_total IsNot Nothing Then
                txttime.Text = AOCulture.gf_ApplyCurrencyFormat(time_agg_time_total.Value, 2)
            ElseIf String.IsNullOrEmpty(txttime.Text) Then
                txttime.Text = AOCulture.gf_ApplyCurrencyFormat("0.00", 2)
            End If
            If time_agg_exp_total IsNot Nothing Then
                txtexpense.Text = AOCulture.gf_ApplyCurrencyFormat(time_agg_exp_total.Value, 2)
            ElseIf String.IsNullOrEmpty(txtexpense.Text) Then
                txtexpense.Text = AOCulture.gf_ApplyCurrencyFormat("0.00", 2)
            End If
            If Not (Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values")) Then
                lblTime.Style.Add("display", "none")
                lblExpense.Style.Add("display", "none")
                txttime.Style.Add("display", "none")
                txtexpense.Style.Add("display", "none")
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

    Private Sub gridTE_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridTE.Sorting
        ' Column sorting is handled entirely by fp_Sort, which re-sorts the cached table.
        fp_Sort(e)
    End Sub

    ''' <summary>
    ''' Reloads the slips listed in Session("SLISPIDLIST") after a bulk update, so the grid shows
    ''' their new values. It refreshes the cache and totals, but not hndslipCount or the
    ''' record-count script.
    ''' </summary>
    Private Sub BindUpdatedSlips()
        Dim dt = TypeHelper.gf_GetDataTable(gs_SQL & " Time_Expense " & gs_JoinSQL & " where Time_expense_id in(" & Session("SLISPIDLIST").ToString & ")")

        If dt IsNot Nothing Then
            gridTE.DataSource = dt
            gridTE.DataBind()
            Session("TESource") = dt


            lf_SetGlobalTEInfo(dt)
        End If
    End Sub

#Region "Possible Bulk Updates for TimeEpense "
    ''' <summary>
    ''' Lists the invoices of the single project in hdnProjectID. When that value is "MoreThanOne"
    ''' or empty, Guid.Parse throws, the catch swallows it, and the dialog is not opened. With no
    ''' invoices, only a message and an "Okay" button are shown.
    ''' </summary>
    Protected Sub lnkBill_Click(sender As Object, e As EventArgs) Handles lnkBill.Click
        Try
            ddlInvoices.DataSource = Time_Expense.gf_GetProjectInvoicesForTEUpdate(Guid.Parse(hdnProjectID.Value))
            ddlInvoices.DataTextField = "InvoiceDtl"
            ddlInvoices.DataValueField = "Invoice_id"
            ddlInvoices.DataBind()
            If ddlInvoices.Items.Count = 0 Then
                lbInvoiceMsg.Text = "The list of slip(s) cannot be marked as billed because the selected project has no finalized invoice."
                ddlInvoices.Visible = False
                btnMarkBilled.Visible = False
                btnCancelBilled.Text = "Okay"
            Else
                ddlInvoices.Visible = True
                btnMarkBilled.Visible = True
                btnCancelBilled.Text = "Cancel"
            End If
            ClientScript.RegisterStartupScript(Page.GetType, "close", "<script>lf_showDialog('divbilled');</script>")

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The selected invoice id goes into NewID, and its invoice number, looked up by a separate
    ''' query, goes into NewValue. Only slips whose image marks them complete, approved or draft are
    ''' passed as the update condition.
    ''' </summary>
    Protected Sub btnMarkBilled_Click(sender As Object, e As EventArgs) Handles btnMarkBilled.Click
        Try
            Dim updateParamValue As New Time_Expense.UpdateParamValue()
            If Guid.TryParse(ddlInvoices.SelectedValue, updateParamValue.NewID) Then
                updateParamValue.NewValue = gf_ExecuteQueryScalar("select Invoice_Number from invoice where invoice_id='" & ddlInvoices.SelectedValue.Trim() & "'", Session("cnGlobal"))
                Time_Expense.gf_Update(Me, Time_Expense.UpdateType.BILL, updateParamValue, " (upper(completion_image) like '%SLIP_COMPLETE%' or upper(completion_image) like '%APPROVED%'  or upper(completion_image) like '%DRAFT%')", False)
                BindUpdatedSlips()
            End If

        Catch ex As Exception
        End Try
    End Sub

    Protected Sub lnkProject_Click(sender As Object, e As EventArgs) Handles lnkProject.Click
        Try
            ' Fills the target-project list, then opens the change-project dialog on the client.
            ddlProject.DataSource = Time_Expense.gf_GetProjectForTEUpdate()
            ddlProject.DataTextField = "project_name"
            ddlProject.DataValueField = "project_id"
            ddlProject.DataBind()
            ClientScript.RegisterStartupScript(Page.GetType, "close", "<script>lf_showDialog('divChangeProject');</script>")

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Charge status is applied only to slips marked complete, hold or approved.
    ''' </summary>
    Protected Sub btnUpdateUpdateChrgStatus_Click(sender As Object, e As EventArgs) Handles btnUpdateUpdateChrgStatus.Click
        Try
            Dim updateParamValue As New Time_Expense.UpdateParamValue()
            updateParamValue.NewValue = ddlchargestatus.SelectedValue
            Time_Expense.gf_Update(Me, Time_Expense.UpdateType.CHARGESTATUS, updateParamValue, " (upper(completion_image) like '%COMPLETE%' or upper(completion_image) like '%HOLD%' or upper(completion_image) like '%APPROVED%' ) ", False)
            BindUpdatedSlips()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The rate must parse as a decimal before it is concatenated into the UPDATE. Permissions
    ''' choose the scope: with both cost rights, all listed slips; with time only, slip_type_id 1;
    ''' with expense only, slip_type_id 2; with neither, the handler exits and nothing is updated.
    ''' Unlike the other handlers, it passes a full UPDATE statement and True.
    ''' </summary>
    Protected Sub btnUpdateCoseRate_Click(sender As Object, e As EventArgs) Handles btnUpdateCoseRate.Click
        Try
            Dim updateParamValue As New Time_Expense.UpdateParamValue()
            If Decimal.TryParse(txtCostRate.Text, Decimal.Zero) Then
                updateParamValue.NewValue = txtCostRate.Text
                Dim str As String = "Update Time_Expense set Cost_Rate=" & txtCostRate.Text.Trim & " Where 1=1 "
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_time_cost") AndAlso Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_expense_cost") Then
                    str = "Update Time_Expense set Cost_Rate=" & txtCostRate.Text.Trim & " Where 1=1 "
                ElseIf Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_time_cost") Then
                    str = "Update Time_Expense set Cost_Rate=" & txtCostRate.Text.Trim & " Where slip_type_id=1 "
                ElseIf Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_expense_cost") Then
                    str = "Update Time_Expense set Cost_Rate=" & txtCostRate.Text.Trim & " Where slip_type_id=2 "
                Else
                    Exit Sub
                End If
                Time_Expense.gf_Update(Me, Time_Expense.UpdateType.COSTRATE, updateParamValue, str, True)
                BindUpdatedSlips()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub btnUpdatePhJb_Click(sender As Object, e As EventArgs) Handles btnUpdatePhJb.Click
        Dim filterwhere As String

        Try
            ' The chosen option means 0 for phase and job code, 1 for phase only and 2 for job
            ' code only. Each update runs only when its ids parse as Guids. Billed and draft slips
            ' are excluded by the condition.
            Dim fs_optionChosen As String = hdnoptionChose.Value
            If String.IsNullOrEmpty(fs_optionChosen) Then
                Exit Sub
            End If
            Dim updateParamValue As New Time_Expense.UpdateParamValue()
            filterwhere = " (upper(completion_image) not like '%BILLED%' and upper(completion_image) not like '%DRAFT%' ) "
            If fs_optionChosen = "0" Then
                updateParamValue.NewPhaseName = txtPhase.Text
                updateParamValue.NewJobCodeName = txtjobCode.Text
                If (Guid.TryParse(newPhaseID.Value, updateParamValue.NewPhaseID) AndAlso Guid.TryParse(newJobCode.Value, updateParamValue.NewJobCodeID)) Then

                    Time_Expense.gf_Update(Me, Time_Expense.UpdateType.BOTHPHJB, updateParamValue, filterwhere, False)

                End If
            ElseIf fs_optionChosen = "1" Then
                If Guid.TryParse(newPhaseID.Value, updateParamValue.NewPhaseID) Then
                    updateParamValue.NewPhaseName = txtPhase.Text
                    Time_Expense.gf_Update(Me, Time_Expense.UpdateType.PHASE, updateParamValue, filterwhere, False)

                End If

            ElseIf fs_optionChosen = "2" Then
                updateParamValue.NewJobCodeName = txtjobCode.Text
                If Guid.TryParse(newJobCode.Value, updateParamValue.NewJobCodeID) Then
                    Time_Expense.gf_Update(Me, Time_Expense.UpdateType.JOBCODE, updateParamValue, filterwhere, False)

                End If
            End If
            ' The grid is reloaded for any recognised option, even when the update was skipped
            ' because an id did not parse.
            If fs_optionChosen = "0" OrElse fs_optionChosen = "1" OrElse fs_optionChosen = "2" Then
                BindUpdatedSlips()
            End If
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Protected Sub btnUpdateProject_Click(sender As Object, e As EventArgs) Handles btnUpdateProject.Click
        Try
            ' The update runs only when the chosen project differs from hdnProjectID. With several
            ' projects listed, hdnProjectID is "MoreThanOne", so any choice goes ahead. No status
            ' condition is passed.
            If Not String.IsNullOrEmpty(ddlProject.SelectedValue) Then
                If Not hdnProjectID.Value = ddlProject.SelectedValue Then
                    Dim updateParamValue As New Time_Expense.UpdateParamValue()
                    updateParamValue.NewProjectID = Guid.Parse(ddlProject.SelectedValue)
                    Time_Expense.gf_Update(Me, Time_Expense.UpdateType.PROJECT, updateParamValue, "", False)
                    BindUpdatedSlips()

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub lnkUpdate_Click(sender As Object, e As EventArgs) Handles lnkUnBill.Click, lnkApplyMarkUP.Click, lnkApprove.Click, lnkUnApprove.Click, lnkBillRate.Click, lnkChrgStatus.Click,
        lnkReimb.Click, lnkNonReimb.Click, lnkEmpReimb.Click, lnkEmpNonReimb.Click, lnkEmpPaidOut.Click, lnkEmpNotPaidOut.Click, lnkCostRate.Click, lnkRemoveMarkUp.Click
        Try
            ' One handler serves many link buttons, keyed by control ID. The default condition
            ' covers complete, approved or hold slips. BILLRATE and CHARGESTATUS keep it. Bill and
            ' approve state changes replace it with their own image test. Flag changes wrap it
            ' into a full UPDATE limited to expense slips and pass True. Example: lnkReimb gives
            ' "Update Time_Expense set flag_reimbursable=0 Where slip_type_id=2 and (…COMPLETE…)".
            Dim fs_lnkButton As LinkButton = CType(sender, LinkButton)
            Dim strsql As String = ""
            Dim updateType As Time_Expense.UpdateType
            Dim Invoiceoption As Boolean = False
            Dim updateParamValue As Time_Expense.UpdateParamValue
            strsql = " (upper(completion_image)  like '%COMPLETE%' or upper(completion_image)  like '%APPROVED%' or upper(completion_image)  like '%HOLD%' )  "
            Select Case fs_lnkButton.ID
                Case "lnkUnBill"
                    updateType = Time_Expense.UpdateType.UNBILL
                    strsql = " upper(completion_image) like '%BILLED%'"
                Case "lnkApprove"
                    updateType = Time_Expense.UpdateType.APPROVE
                    strsql = " upper(completion_image) like '%SLIP_COMPLETE%'"
                Case "lnkUnApprove"
                    updateType = Time_Expense.UpdateType.UNAPPROVE
                    strsql = " upper(completion_image) like '%SLIP_APPROVED%'"
                Case "lnkBillRate"
                    updateType = Time_Expense.UpdateType.BILLRATE
                Case "lnkChrgStatus"
                    updateType = Time_Expense.UpdateType.CHARGESTATUS
                Case "lnkReimb"
                    updateType = Time_Expense.UpdateType.REIMBURSABLE
                    strsql = "Update Time_Expense set flag_reimbursable=0 Where slip_type_id=2 and " & strsql
                    Invoiceoption = True
                Case "lnkNonReimb"
                    updateType = Time_Expense.UpdateType.NONREIMBURSABLE
                    strsql = "Update Time_Expense set flag_reimbursable=1 Where slip_type_id=2 and " & strsql
                    Invoiceoption = True
                Case "lnkEmpReimb"
                    updateType = Time_Expense.UpdateType.EMP_REIMBURSABLE
                    strsql = "Update Time_Expense set flag_employee_reimbursable=1 Where slip_type_id=2 and " & strsql
                    Invoiceoption = True
                Case "lnkEmpNonReimb"
                    updateType = Time_Expense.UpdateType.EMP_NONRREIMBURSABLE
                    strsql = "Update Time_Expense set flag_employee_reimbursable=0 Where slip_type_id=2 and " & strsql
                    Invoiceoption = True
                Case "lnkEmpPaidOut"
                    updateType = Time_Expense.UpdateType.EMP_PAIDOUT
                    ' Marking as paid out also requires the slip to be employee-reimbursable.
                    strsql = "Update Time_Expense set flag_employee_paid_out=1 Where slip_type_id=2  and flag_employee_reimbursable=1 and " & strsql
                    Invoiceoption = True
                Case "lnkEmpNotPaidOut"
                    updateType = Time_Expense.UpdateType.EMP_NOTPAIDOUT
                    strsql = "Update Time_Expense set flag_employee_paid_out=0 Where slip_type_id=2 and " & strsql
                    Invoiceoption = True
                Case "lnkApplyMarkUP"
                    updateType = Time_Expense.UpdateType.APPLYMARKUP
                    strsql = "Update Time_Expense set flag_markup=1 Where slip_type_id=2 and " & strsql
                    Invoiceoption = True
                Case "lnkRemoveMarkUp"
                    updateType = Time_Expense.UpdateType.REMOVEMARKUP
                    strsql = "Update Time_Expense set flag_markup=0 Where slip_type_id=2 and " & strsql
                    Invoiceoption = True
            End Select

            Time_Expense.gf_Update(Me, updateType, updateParamValue, strsql, Invoiceoption)

            BindUpdatedSlips()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Delete Slips"
    Private Sub btnDeleteAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteAll.Click
        Try
            ' Deletes only the listed slips that are complete or on hold. Without delete_all, the
            ' user's own slips only. The same ids are then re-read, so the grid shows the slips
            ' that survived. When none remain, a page view is recorded under "Time".
            Dim selectedid As String = Session("SLISPIDLIST").ToString
            Dim query As String = "Delete FROM time_expense WHERE time_expense_id in(" & selectedid & ") and (upper(completion_image)  like '%COMPLETE%' or upper(completion_image)  like '%HOLD%') "
            If Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "delete_all") Then
                query = "Delete FROM time_expense WHERE time_expense_id in(" & selectedid & ") and (upper(completion_image)  like '%COMPLETE%' or upper(completion_image)  like '%HOLD%') and user_id='" & Session("gs_user_id").ToString & "' "
            End If


            gf_ExecuteQuery(Session("cnGlobal"), query)
            Dim sliplist As DataTable = TypeHelper.gf_GetDataTable(gs_SQL & " Time_Expense " & gs_JoinSQL & " where Time_expense_id in(" & selectedid & ")")
            If sliplist Is Nothing OrElse sliplist.Rows.Count = 0 Then
                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "Time", "")
            End If
            gridTE.DataSource = sliplist
            gridTE.DataBind()
            Session("TESource") = sliplist
            lf_SetGlobalTEInfo(sliplist)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Simple Delete  Hidden Link   
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' The id must parse as a Guid before it is placed in the SQL. Only a slip whose image
        ' marks it complete is deleted, after which the grid is rebound with default arguments.
        Try
            Dim fu_selectedid As String
            fu_selectedid = teselectedid.Value
            Dim id As New Guid

            If Guid.TryParse(fu_selectedid, id) Then
                Dim strSql As String = "Delete FROM time_expense WHERE time_expense_id ='" & fu_selectedid & "' and upper(completion_image)  like '%COMPLETE%' "
                gf_ExecuteQuery(Session("cnGlobal"), strSql)
                BindGrid()

            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
    Private Sub cmdFind_Click(sender As Object, e As ImageClickEventArgs) Handles cmdFind.Click

        ' Third argument set: runs the quick-find branch of BindGrid.
        BindGrid(False, False, True)
    End Sub

#Region "Utility Functions"
    ''' <summary>
    ''' hndslipCount, set by BindGrid, is converted to a number and passed to the client script. The
    ''' count is left at 0 when the grid has no data source.
    ''' </summary>
    Private Sub fp_SetGridTotalRecords()
        Try
            Dim fv_dTotal As Single
            If gridTE.DataSource IsNot Nothing Then
                fv_dTotal = hndslipCount.Value
            End If

            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('gridTE', " & fv_dTotal & ", 25);", True)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the per-user "index|class|orderBy" setting written by fp_Sort. Example:
    ''' "3|gridHeaderSortDESC|slip_date DESC" yields the field slip_date. Once validated, it
    ''' restores OrderBy and sets column 3's header class. The default "project_number ASC" is used
    ''' when there is no setting, when the order ends in neither " ASC" nor " DESC", or when the
    ''' field is not a grid sort field.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Try
            Dim fs_Controls As String
            Dim fu_sortField As Integer
            Dim fs_OrderBy As String
            Dim fs_OrderField As String = Nothing

            fs_Controls = gf_GetSettings("", "TEListSortOrder|" + Session("gs_user_Id"), "", "String")
            If fs_Controls = "" Then
                ViewState("OrderBy") = "project_number ASC"
            Else
                fs_OrderBy = fs_Controls.Split("|")(2)
                If fs_OrderBy.EndsWith(" ASC", StringComparison.Ordinal) Then
                    fs_OrderField = fs_OrderBy.Substring(0, fs_OrderBy.Length - 4)
                ElseIf fs_OrderBy.EndsWith(" DESC", StringComparison.Ordinal) Then
                    fs_OrderField = fs_OrderBy.Substring(0, fs_OrderBy.Length - 5)
                End If
                If Not lf_IsGridSortField(fs_OrderField) Then
                    ViewState("OrderBy") = "project_number ASC"
                    Exit Sub
                End If
                ViewState("OrderBy") = fs_OrderBy
                fu_sortField = fs_Controls.Split("|")(0)
                gridTE.Columns(fu_sortField).HeaderStyle.CssClass = fs_Controls.Split("|")(1)
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Case-sensitive exact match against each column's SortExpression. Null or empty input is
    ''' rejected.
    ''' </summary>
    Private Function lf_IsGridSortField(field As String) As Boolean
        If String.IsNullOrEmpty(field) Then Return False
        For Each fv_Column As DataControlField In gridTE.Columns
            If Not String.IsNullOrEmpty(fv_Column.SortExpression) AndAlso fv_Column.SortExpression = field Then Return True
        Next
        Return False
    End Function
#End Region

    Private Sub lnkPrintTElist_Click(sender As Object, e As EventArgs) Handles lnkPrintTElist.Click
        Try
            Dim selected As String
            Dim reportoptionstring As String
            Dim title As String = "Time Expense List"
            ' The report filter is built from Session("slipsNavigationID"). The viewer opens in a
            ' new window only when PrintReport returns an empty string and the session holds the
            ' report document stored under "ReportDocument_" plus the title.
            selected = "TEID IN (" & Session("slipsNavigationID") & ")"

            Dim rptdocsessionname = "ReportDocument_" & "" & title
            If report.PrintReport(title, 0, reportoptionstring, Nothing, Nothing, Nothing, False, selected) = String.Empty Then
                If Session(rptdocsessionname) IsNot Nothing Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(rptdocsessionname) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
