' Restores and saves each user's Dashboard chart filters, formats the dashboard grids as rows
' bind, responds to the date boxes, and returns re-sorted grid data as JSON. fp_LoadFilterData
' reads one ChartFilters row and pushes it into the filter controls that all charts share.
' btnSaveFilters_Click reads those controls back into a ChartFilters object, joining selected
' principals and departments with commas so the load step can split them again. The row handlers
' use the id in cell 0 to build navigation links, and put each cell's full text in its tooltip
' before truncating it. sortGrid reads a base query kept in session under "<grid id>_SQL", and
' keeps each grid's last sort in a session list of "id:expression:direction" entries.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.Script.Serialization
Imports System.Configuration
Imports System.Web.Services
Imports System.Net.Mail
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Data.OleDb
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports System.Web.HttpServerUtility
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page

#Region "Filter"

    ''' <summary>
    ''' Applies the first saved row for this user, the "Dashboard" form and the given chart to the
    ''' filter controls. ViewState "DashBoard_HasFiltersSaved" ends True only if at least one saved
    ''' value was actually applied.
    ''' </summary>
    Private Sub fp_LoadFilterData(ByVal chart_id As String)
        ' Each branch below that applies a stored value sets this back to True, so the order of
        ' the checks does not matter.
        ViewState("DashBoard_HasFiltersSaved") = False
        ' The filter controls are shared by the charts: each chart starts from none, so one chart's
        ' saved filter does not stay on for the next.
        chkExcludeCM.Checked = False : chkActiveProjects.Checked = False
        chkPrincipal.ClearSelection() : chkDepartment.ClearSelection()
        txtPrincipal.Text = "" : txtDepartment.Text = ""
        rdlCharge.SelectedIndex = 0 : rdlReimbursable.SelectedIndex = 0
        ' Apostrophes are doubled so a quote inside the user id or chart id stays inside the SQL
        ' string literal.
        Dim sSQL As String = "SELECT * FROM ChartFilters where user_id = '" + Session("gs_user_id").ToString.Replace("'", "''") + "' AND  form_name='Dashboard' AND  chart_id = '" + chart_id.Replace("'", "''") + "'"

        Dim dt As New DataTable
        dt = mdlData.gf_GetDataTable2(Session("cnGlobal"), sSQL)

        'first check to see if the filter_range is saved
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

            ' Appending "" turns a DBNull column into "", so these string comparisons also work on
            ' null values. A named range other than "Custom" or "-None-" takes priority, and the
            ' stored dateFrom and dateTo are then ignored.
            If Not dt.Rows(0).Item("filter_range") & "" = "" AndAlso Not dt.Rows(0).Item("filter_range") & "" = "Custom" AndAlso Not dt.Rows(0).Item("filter_range") & "" = "-None-" Then
                'is there is a predefined date range don't need to grab the dates and send to calendar. The calendar will do it when page is built
                Dim sDateFrom As Date
                Dim sDateTo As Date
                ' The dates come from the range name alone, so a relative range moves with the
                ' current date instead of staying fixed at the day it was saved.
                gp_selStaticDate(dt.Rows(0).Item("filter_range") & "", sDateFrom, sDateTo)
                ChartsDateRange.FromDate = sDateFrom
                ChartsDateRange.ToDate = sDateTo
                ViewState("DashBoard_HasFiltersSaved") = True
            Else
                'No Filter range was used, check the Date From/To
                If Not dt.Rows(0).Item("dateFrom") & "" = "" Then
                    ' This branch runs when the range is empty, "Custom" or "-None-". Each end of
                    ' the range is either restored or cleared, so no date is left over from the
                    ' previous chart.
                    ChartsDateRange.FromDate = dt.Rows(0).Item("dateFrom")
                    ViewState("DashBoard_HasFiltersSaved") = True
                Else
                    ChartsDateRange.lf_Clear(DateTimeRangeSelector.DateType.FromDate)
                End If
                If Not dt.Rows(0).Item("dateTo") & "" = "" Then
                    ChartsDateRange.ToDate = dt.Rows(0).Item("dateTo")
                    ViewState("DashBoard_HasFiltersSaved") = True
                Else
                    ChartsDateRange.lf_Clear(DateTimeRangeSelector.DateType.ToDate)
                End If
            End If
            ' A stored "0" counts as not set: the checkbox stays off from the reset above.
            If Not dt.Rows(0).Item("flagExcludeCurMonth") & "" = "" AndAlso Not dt.Rows(0).Item("flagExcludeCurMonth") & "" = "0" Then
                ' The stored value is converted implicitly to Boolean. Only values that are
                ' neither empty nor "0" reach this line.
                chkExcludeCM.Checked = dt.Rows(0).Item("flagExcludeCurMonth")
                ViewState("DashBoard_HasFiltersSaved") = True
            End If

            'UserFilter
            Dim sPrincipalFilter As String = ""
            sPrincipalFilter = dt.Rows(0).Item("userfilter") & ""
            If sPrincipalFilter <> "" Then
                ' The count comes from the comma split, so "a,b,c" shows "3 Principal(s)
                ' Selected". A saved value no longer in the list is skipped.
                txtPrincipal.Text = sPrincipalFilter.Split(",").Length.ToString & " Principal(s) Selected"
                ' FindByValue needs an exact match. This works because the save routine joins
                ' values with "," and no spaces, so "A,C" splits back to "A" and "C".
                For l As Integer = 0 To sPrincipalFilter.Split(",").Length - 1
                    If chkPrincipal.Items.FindByValue(sPrincipalFilter.Split(",")(l)) IsNot Nothing Then
                        chkPrincipal.Items.FindByValue(sPrincipalFilter.Split(",")(l)).Selected = True
                        ViewState("DashBoard_HasFiltersSaved") = True
                    End If
                Next
            Else
                'no value so clear every selection
                For l As Integer = 0 To chkPrincipal.Items.Count - 1
                    chkPrincipal.Items(l).Selected = False
                Next
            End If

            'DepartmentFilter
            Dim sDepartmentFilter As String = ""
            sDepartmentFilter = dt.Rows(0).Item("departmentfilter") & ""

            ' With no saved departments, none stays selected from the reset above.
            If sDepartmentFilter <> "" Then
                ' Departments use the same format and the same count text as principals. For
                ' example, "D1,D2" shows "2 Department(s) Selected".
                txtDepartment.Text = sDepartmentFilter.Split(",").Length.ToString & " Department(s) Selected"
                For l As Integer = 0 To sDepartmentFilter.Split(",").Length - 1
                    If chkDepartment.Items.FindByValue(sDepartmentFilter.Split(",")(l)) IsNot Nothing Then
                        chkDepartment.Items.FindByValue(sDepartmentFilter.Split(",")(l)).Selected = True
                        ViewState("DashBoard_HasFiltersSaved") = True
                    End If
                Next
            End If

            If Not dt.Rows(0).Item("flagActiveProjects") & "" = "" AndAlso Not dt.Rows(0).Item("flagActiveProjects") & "" = "0" Then
                chkActiveProjects.Checked = dt.Rows(0).Item("flagActiveProjects")
                ViewState("DashBoard_HasFiltersSaved") = True
            End If

            ' Charge status is restored only for the two chart ids listed here, and reimbursable
            ' status only for the first of them. Other charts keep the first item of each list,
            ' selected by the reset above.
            If "281cd783-2a42-4f31-adab-7f29cc6c61ca 8f517a2f-664d-493f-8126-39b14deeb9be".Contains(chart_id) Then
                ' If the stored ChargeStatus matches no item, the list keeps the first item chosen
                ' by the reset at the top.
                If Not rdlCharge.Items.FindByValue(dt.Rows(0).Item("ChargeStatus")) Is Nothing Then
                    ' Clearing the selection first means only the restored item ends up selected.
                    rdlCharge.SelectedIndex = -1
                    rdlCharge.Items.FindByValue(dt.Rows(0).Item("ChargeStatus")).Selected = True
                End If
                If "281cd783-2a42-4f31-adab-7f29cc6c61ca".Contains(chart_id) Then
                    If Not rdlReimbursable.Items.FindByValue(dt.Rows(0).Item("reimbStatus")) Is Nothing Then
                        rdlReimbursable.SelectedIndex = -1
                        rdlReimbursable.Items.FindByValue(dt.Rows(0).Item("reimbStatus")).Selected = True
                    End If
                End If
            End If

        Else
            ' No saved row for this user and chart, so dates, principals, departments and both
            ' flags return to their defaults, as the charge and reimbursable lists did above.
            chkExcludeCM.Checked = False
            ' Both ends of the date selector are cleared. With no saved row, the chart starts with
            ' no date range.
            ChartsDateRange.lf_Clear(DateTimeRangeSelector.DateType.FromDate)
            ChartsDateRange.lf_Clear(DateTimeRangeSelector.DateType.ToDate)
            For l As Integer = 0 To chkPrincipal.Items.Count - 1
                chkPrincipal.Items(l).Selected = False
            Next

            For l As Integer = 0 To chkDepartment.Items.Count - 1
                chkDepartment.Items(l).Selected = False
            Next
            txtPrincipal.Text = ""
            txtDepartment.Text = ""
            chkActiveProjects.Checked = False
        End If

    End Sub

#End Region

#Region "Grid Row Data Bound"

    ''' <summary>
    ''' The slip id in cell 0 drives the link on cell 1. Each tooltip is set before its cell is
    ''' truncated, so the tooltip keeps the full text.
    ''' </summary>
    Private Sub grid_TimeAndExpense_Dashboard_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_TimeAndExpense_Dashboard.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then

            ' JavaScriptStringEncode escapes the id, so a quote in the cell cannot end the
            ' single-quoted script string early.
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TeDetail&id=" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(0).Text) & "' ")
            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Edit Slip Details"

            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text

            ' This runs after the tooltip was copied at the line above. Swapping the two lines
            ' would leave the tooltip truncated as well.
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 26, True)

            If IsNumeric(e.Row.Cells(3).Text) Then
                ' The IsNumeric check leaves text such as "&nbsp;" unchanged, since FormatNumber
                ' would throw on it. A value of "7.5" becomes "7.50".
                e.Row.Cells(3).Text = FormatNumber(e.Row.Cells(3).Text, 2)
            End If

            ' Empty cells render as "&nbsp;". Stripping it lets blank expenses skip number and
            ' currency formatting.
            Dim slipExp As String = e.Row.Cells(4).Text.Replace("&nbsp;", "")
            If Not slipExp = "" Then
                ' FormatNumber rounds to two places with digit grouping before the currency format
                ' is applied. Under an en-US culture, "1234.5" becomes "1,234.50" first.
                e.Row.Cells(4).Text = AOCulture.gf_ApplyCurrencyFormat(FormatNumber(slipExp, 2), 2)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The to-do grid passes cells 0, 1, 2 and 4 to the client-side CompleteToDo. Its return value
    ''' decides whether the checkbox click goes through.
    ''' </summary>
    Private Sub grid_ToDo_Dashboard_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grid_ToDo_Dashboard.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The row template must contain a CheckBox with the id "chk_Status". If it is missing,
            ' the cast gives Nothing and the next line throws.
            Dim o_ToDo_Checkbox As CheckBox = CType(e.Row.FindControl("chk_Status"), CheckBox)

            ' The script arguments are built before cell 2 is truncated further down, so
            ' CompleteToDo receives the full text.
            o_ToDo_Checkbox.Attributes.Add("onclick", "javascript: return CompleteToDo(this,'" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(0).Text) & "','" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(1).Text) & "','" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(2).Text) & "','" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(4).Text) & "');")


            ' This opens the calendar event detail for the event id held in cell 0.
            e.Row.Cells(2).Attributes.Add("onclick", "javascript:window.location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(0).Text) & "&page=Calendar' ")
            e.Row.Cells(2).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(2).ToolTip = "Edit To Do's"
            ' Cell 2 gets a fixed tooltip instead of its own text, so its full text is no longer
            ' visible once truncated.
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 25, True)

            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 30, True)

        End If
    End Sub

    ''' <summary>
    ''' Works like the to-do grid. Cell 2 links to the event in cell 0, and cells 2, 3 and 4 are cut
    ''' to 22, 20 and 21 characters.
    ''' </summary>
    Private Sub grid_Appointments_Dashboard_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grid_Appointments_Dashboard.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Cells(2).Attributes.Add("onclick", "javascript:window.location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(0).Text) & "&page=Calendar '")
            e.Row.Cells(2).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(2).ToolTip = "Edit Appointments / Milestones "
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 22, True)


            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 20, True)

            e.Row.Cells(4).ToolTip = e.Row.Cells(4).Text
            e.Row.Cells(4).Text = TypeHelper.TruncateString(e.Row.Cells(4).Text, 21, True)

        End If

    End Sub
    Private Sub grid_Contacts_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grid_Contacts.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The contact id in cell 0 goes into the ContactEdit link on cell 1.
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(0).Text) & "' ")
            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Edit Contact"
            e.Row.Cells(1).Text = TypeHelper.TruncateString(e.Row.Cells(1).Text, 27, True)

            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 34, True)

        End If
    End Sub

    ''' <summary>
    ''' The project link carries pid, pnum and pname from cells 0 to 2.
    ''' </summary>
    Private Sub grid_Projects_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grid_Projects.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The link is built before cells 1 and 2 are truncated below, so the URL gets the full
            ' number and name.
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../Project/ProjectDetailView.aspx?pid=" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(0).Text) & "&pnum= " & HttpUtility.JavaScriptStringEncode(e.Row.Cells(1).Text) & "&pname= " & HttpUtility.JavaScriptStringEncode(e.Row.Cells(2).Text) & "&page=Project'")
            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Edit Project"
            e.Row.Cells(1).Text = TypeHelper.TruncateString(e.Row.Cells(1).Text, 15, True)

            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 28, True)

            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 12, True)

        End If
    End Sub

#End Region

#Region "Text Changed"

    ''' <summary>
    ''' Zeroes the two totals, replaces an invalid date with the current one, saves the date as the
    ''' user's "DASH_TEDate" setting, then reloads the slips. Any exception ends the handler
    ''' quietly.
    ''' </summary>
    Private Sub txt_TEDate_TextChanged(sender As Object, e As EventArgs) Handles txt_TEDate.TextChanged
        Try

            lblTotalExp.Text = 0  ' OP - 2872
            lblTotalHrs.Text = 0  ' OP - 2872
            ' Check if date is valid
            If Not IsDate(txt_TEDate.Text) Then
                ' DateTime.Now.ToString includes the time of day. FormatDateTime with ShortDate
                ' drops it when the setting is written.
                txt_TEDate.Text = DateTime.Now.ToString
            End If

            ' Update user setting for target to do date
            gf_WriteSettings(Session("gs_user_id").ToString(), "DASH_TEDate", FormatDateTime(CDate(txt_TEDate.Text), DateFormat.ShortDate))

            ' Update Datagrid with new target date
            fp_GetTimeExpenseSlips(True, "time_expense_id ASC")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub txt_TodoDate_TextChanged(sender As Object, e As EventArgs) Handles txt_TodoDate.TextChanged
        ' Unlike the other two date boxes, this one is neither validated nor saved as a setting
        ' before the to-do list is reloaded.
        fp_GetToDoLists(True, "E.event_id ASC")
    End Sub

    ''' <summary>
    ''' Follows the same steps as the time-and-expense date box, but saves under
    ''' "DASH_MilestoneDate" and reloads appointments and milestones sorted by start time.
    ''' </summary>
    Private Sub txt_AandM_TextChanged(sender As Object, e As EventArgs) Handles txt_AandM.TextChanged
        Try
            ' Check if date is valid
            If Not IsDate(txt_AandM.Text) Then
                txt_AandM.Text = DateTime.Now.ToString
            End If

            ' Update user setting for target to do date
            gf_WriteSettings(Session("gs_user_id").ToString(), "DASH_MilestoneDate", FormatDateTime(CDate(txt_AandM.Text), DateFormat.ShortDate))

            ' Update Datagrid with new target date
            fp_GetAppointmentsAndMilestones(True, "E.start_datetime ASC")
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Save Filters"

    ''' <summary>
    ''' Saves the current filter controls for the chart named in hdn_charId. fp_fillChartFilters
    ''' runs after the Try block, so it runs even when the save throws.
    ''' </summary>
    Private Sub btnSaveFilters_Click(sender As Object, e As EventArgs) Handles btnSaveFilters.Click

        'OP#2778 - saving date ranges and lists to the database for muliple users
        Try
            Dim sDropdownPrincipal As String
            Dim sDropdownDepartment As String

            Dim o_ChartFilters As New ArchiOffice.ChartFilters
            ' Each save creates a new filter id. The user and chart ids are parsed as GUIDs, and a
            ' value that is not a GUID throws, so nothing is saved.
            o_ChartFilters.chart_filter_id = Guid.NewGuid()
            o_ChartFilters.user_id = Guid.Parse(Session("gs_user_id").ToString)
            o_ChartFilters.chart_id = Guid.Parse(hdn_charId.Value)
            ' Dates are stored only when present and the range is not "-None-". For any other
            ' named range, the load step rebuilds the dates from filterRange.
            If ChartsDateRange.FromDate.ToString <> "" AndAlso Not ChartsDateRange.ddRange = "-None-" Then
                o_ChartFilters.datefrom = AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate)
            Else
                o_ChartFilters.datefrom = Nothing
            End If
            If ChartsDateRange.ToDate.ToString <> "" AndAlso Not ChartsDateRange.ddRange = "-None-" Then
                o_ChartFilters.dateto = AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate)
            Else
                o_ChartFilters.dateto = Nothing
            End If
            o_ChartFilters.filterRange = ChartsDateRange.ddRange

            sDropdownPrincipal = ""
            ' Selected values are joined in list order. Selecting A and C stores "A,C". A value
            ' that itself contains a comma would be split apart on load.
            For x As Integer = 0 To chkPrincipal.Items.Count - 1
                If chkPrincipal.Items(x).Selected = True Then
                    If sDropdownPrincipal = "" Then
                        sDropdownPrincipal = chkPrincipal.Items(x).Value
                    Else
                        sDropdownPrincipal = sDropdownPrincipal & "," & chkPrincipal.Items(x).Value
                    End If
                End If
            Next
            If sDropdownPrincipal <> "" Then
                o_ChartFilters.employee = sDropdownPrincipal
            Else
                o_ChartFilters.employee = ""
            End If

            o_ChartFilters.formName = "Dashboard"

            sDropdownDepartment = ""
            For x As Integer = 0 To chkDepartment.Items.Count - 1
                If chkDepartment.Items(x).Selected = True Then
                    If sDropdownDepartment = "" Then
                        sDropdownDepartment = chkDepartment.Items(x).Value
                    Else
                        sDropdownDepartment = sDropdownDepartment & "," & chkDepartment.Items(x).Value
                    End If
                End If
            Next
            If sDropdownDepartment <> "" Then
                o_ChartFilters.departments = sDropdownDepartment
            Else
                o_ChartFilters.departments = ""
            End If

            ' The flags are stored as 1 or 0. fp_LoadFilterData treats both empty and "0" as
            ' unchecked.
            If chkExcludeCM.Checked Then
                o_ChartFilters.flagExcludeCurMonth = 1
            Else
                o_ChartFilters.flagExcludeCurMonth = 0
            End If

            If chkActiveProjects.Checked Then
                o_ChartFilters.flagActiveProjects = 1
            Else
                o_ChartFilters.flagActiveProjects = 0
            End If
            ' Both lists must have a selected item with an integer value; otherwise Parse throws
            ' and nothing is saved. They are saved for every chart, but fp_LoadFilterData restores
            ' them only for the chart ids it lists.
            o_ChartFilters.reimbStatus = Integer.Parse(rdlReimbursable.SelectedItem.Value)
            o_ChartFilters.chargeStatus = Integer.Parse(rdlCharge.SelectedItem.Value)
            o_ChartFilters.ol_client_id = Session("gs_ol_client")
            ' The user id and chart id are passed again, alongside the populated object.
            o_ChartFilters.saveChartFilters(Session("gs_user_id").ToString, hdn_charId.Value)
        Catch ex As Exception

        End Try

        fp_fillChartFilters()

    End Sub

#End Region

#Region "Show Dashboard Layout"

    ''' <summary>
    ''' Copies the user's trimmed "DashboardState" setting into the given hidden field. The result
    ''' is delivered through that field.
    ''' </summary>
    Private Function fp_GetDashboardState(ByRef hdnState As HiddenField) As String

        Try

            hdnState.Value = gf_GetSettings(Session("gs_user_id"), "DashboardState").Trim

        Catch ex As Exception
        Finally
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Stores the ids of the slips the grid currently shows in session, then sends the user to the
    ''' full slip list.
    ''' </summary>
    Private Sub lnk_ListTE_Click(sender As Object, e As EventArgs) Handles lnk_ListTE.Click

        Try
            ' Only the rows currently rendered in the grid are included, as a comma-separated list
            ' of the quoted ids in cell 0 (TEList builds an IN (...) from it).
            Session("slipsid") = String.Join(",", grid_TimeAndExpense_Dashboard.Rows.Cast(Of Object).Select(Function(x) CStr(GetQuotedFirstCell(x))).ToArray())
            ' TEList reads Session("slipsid"), so the session value must be set before this
            ' redirect.
            Response.Redirect("../TimeExpense/TEList.aspx?page=Time")

        Catch ex As Exception

        End Try

    End Sub

#Region "Sorting"

    ''' <summary>
    ''' Re-runs a grid's stored query with a requested ORDER BY and writes the rows as JSON. It also
    ''' remembers the sort per grid in session and as a user setting. The query string must supply
    ''' ID and SortExpression.
    ''' </summary>
    Public Shared Sub sortGrid(context As HttpContext)
        Try
            ' The list is created on first use and then kept in the session across requests.
            If context.Session("GridCollecton") Is Nothing Then
                context.Session("GridCollecton") = New List(Of String)()
            End If

            Dim gridColList As List(Of String) = DirectCast(context.Session("GridCollecton"), List(Of String))
            Dim grid_SortDirection As String = "ASC"
            Dim flagFound As Boolean = False
            Dim grid_ID As String = context.Request.QueryString("ID")
            Dim grid_SortExpression As String = context.Request.QueryString("SortExpression")
            ' The base query is stored per grid id. It must not already end in an ORDER BY,
            ' because one is appended below.
            Dim grid_SQL As String = CStr(context.Session(grid_ID & "_SQL"))

            If String.IsNullOrEmpty(grid_SQL) Then
                Exit Sub
            End If
            ' Only plain column names may be used as sort expression
            If grid_SortExpression Is Nothing OrElse Not Regex.IsMatch(grid_SortExpression, "^(\[[^\]]+\]|\w+)(\.(\[[^\]]+\]|\w+))*$") Then
                ' Expressions such as "Name", "[Project Name]" or "P.name" pass the check. "name
                ' DESC" fails because of the space and ends the request with no output.
                Exit Sub
            End If
            ' Setting and Toggling Sort order direction
            For Each tmpHeader As String In gridColList
                ' Entries have the form "id:expression:direction" and are split on ":". An id or
                ' expression containing a colon would shift the fields.
                If grid_ID = tmpHeader.Split(":"c)(0) Then
                    ' Clicking the same column again flips the direction, and a different column
                    ' starts at ASC. With "g1:Name:ASC" stored, a request for Name gives DESC,
                    ' while one for Date gives ASC.
                    grid_SortDirection = If(tmpHeader.Split(":"c)(2) = "ASC", "DESC", "ASC")
                    If grid_SortExpression <> tmpHeader.Split(":"c)(1) Then
                        grid_SortDirection = "ASC"
                    End If
                    ' Exit For follows right away. Setting a list item through its indexer
                    ' invalidates the For Each enumerator, so continuing the loop would throw.
                    gridColList(gridColList.IndexOf(tmpHeader)) = grid_ID & ":" & grid_SortExpression & ":" & grid_SortDirection
                    flagFound = True
                    Exit For
                End If
            Next

            ' For example, a base query with SortExpression "Name" and direction DESC runs as the
            ' base query followed by " ORDER BY Name DESC".
            Dim data As DataTable = TypeHelper.gf_GetDataTable(grid_SQL & " ORDER BY " & grid_SortExpression & " " & grid_SortDirection)
            If data Is Nothing Then
                Exit Sub
            End If
            ' Add Header to list of sorted header
            If Not flagFound Then
                ' A grid's first sort is recorded as ASC, the direction used for the query above.
                gridColList.Add(grid_ID & ":" & grid_SortExpression & ":ASC")
            End If
            ' Binding the gridview with the sorted view
            data.TableName = "AO"
            context.Response.ContentType = "application/json"
            Dim serializer = New JavaScriptSerializer()

            Dim jsDictionary As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(data)

            ' Anything already buffered is cleared, so the body holds only the serialized data.
            HttpContext.Current.Response.Clear()
            For Each item As KeyValuePair(Of String, Object) In jsDictionary
                ' Each key/value pair is serialized separately and written back to back as
                ' {"Key":...,"Value":...} objects. The client must read the body as that sequence,
                ' not as one JSON document.
                context.Response.Write(serializer.Serialize(item))
            Next

            ' Persist Sort Order
            gf_WriteSettings("", HttpContext.Current.Session("gs_user_ID").ToString & "_" & grid_ID, grid_SortExpression & " " & grid_SortDirection)

        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Cell 1 links to the project in cell 0 and opens its quick view panel. Cells 2 to 4 are
    ''' currency-formatted, and cells 2 to 5 are truncated after their tooltips are set.
    ''' </summary>
    Private Sub grid_project_performance_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_project_performance.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../Project/ProjectDetailView.aspx?pid=" & HttpUtility.JavaScriptStringEncode(e.Row.Cells(0).Text) & "&page=Project&_setTab=ProjectGeneral&PanelToShow=pnlQuickview'")

            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Show Project Performance Detail"
            e.Row.Cells(1).Text = TypeHelper.TruncateString(e.Row.Cells(1).Text, 16, True)

            ' Formatting comes first, so the tooltip shows the full formatted amount and only the
            ' visible text is cut to 10 characters.
            e.Row.Cells(2).Text = AOCulture.gf_ApplyCurrencyFormat(e.Row.Cells(2).Text, 2)
            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 10, False)
            e.Row.Cells(3).Text = AOCulture.gf_ApplyCurrencyFormat(e.Row.Cells(3).Text, 2)
            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 10, False)
            e.Row.Cells(4).Text = AOCulture.gf_ApplyCurrencyFormat(e.Row.Cells(4).Text, 2)
            e.Row.Cells(4).ToolTip = e.Row.Cells(4).Text
            e.Row.Cells(4).Text = TypeHelper.TruncateString(e.Row.Cells(4).Text, 10, False)

            e.Row.Cells(5).ToolTip = e.Row.Cells(5).Text
            e.Row.Cells(5).Text = TypeHelper.TruncateString(e.Row.Cells(5).Text, 7, False)


        End If
    End Sub
End Class
End Namespace
