Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Namespace ElriTec
Public Class ProjectSlipsFilters
    Inherits System.Web.UI.Page
    Private TimeHrs As Single = 0
    Private TimeTotal As Single = 0
    Private ExpHrs As Single = 0
    Private ExpTotal As Single = 0

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load


        ' A session whose stored ID does not match the current SessionID gets the timeout message,
        ' and Response.End stops the request so no filter or grid code below runs.
        If (Not Session("ID") = Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            Call mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Exposes the product flavor and mode to client script as hidden fields on every request,
        ' postbacks included.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Runs only on the first request. Fill_dropdownList must come before bindBottomGrid
        ' because the query reads ddlStatus and ddInvStatus. The saved date range is put back into
        ' the text boxes first so the initial query already filters by it. On postbacks the
        ' controls keep their values through ViewState and the change handlers rebind instead.
        If Page.IsPostBack = False Then
            Fill_dropdownList()
            If Not Session("dtfrom") Is Nothing Then
                txtFrom.Text = Session("dtfrom").ToString()
                txtTo.Text = Session("dtto").ToString()
            End If
            bindBottomGrid()
            If Not Session("EmpName") Is Nothing Then
                lbldisplayEmpName.Text = Session("EmpName")
            End If
        End If

        'AOCulture code start for date formatting
        AOCulture.gf_AddDateFormatInfo(Me)
        ' Change handlers run after Page_Load, so they read the dates after culture formatting is
        ' removed here; Page_PreRender puts the formatting back for display.
        AOCulture.gf_RemoveFormat(AOCulture.Format.Date, txtFrom, txtTo)
        'AOCulture code end for date formatting
        If Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values") Then
            ' The hidden flag is set to "false" only when the user lacks view_values on
            ' TimeExpense; otherwise it keeps its markup value.
            hdnviewslipvalue.Value = "false"
        End If
    End Sub
    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Builds one SELECT from Session("pid") (the project), the query string (uid, parentID, Pid,
    ''' stype) and the on-page filters, then binds either gridDetails (time) or gridExpense
    ''' (expense). A non-empty sortexpression is appended as is after ORDER BY; when it is empty,
    ''' rows come newest slip_date first. Any exception is swallowed, so the grids keep whatever
    ''' they last showed.
    ''' </summary>
    Protected Sub bindBottomGrid(Optional ByVal sortexpression As String = "")
        Try
            Dim User_id As String = String.Empty
            Dim phase_id As String = String.Empty
            Dim Slip_type As Integer
            Dim parentID As String = String.Empty
            ' Session("pid") must be set; without it ToString throws, the catch swallows the
            ' error, and nothing is bound.
            Dim Pid As String = Session("pid").ToString()
            If Not Request.QueryString("uid") Is Nothing Then
                If Not Request.QueryString("uid") = "" Then
                    User_id = Request.QueryString("uid")
                End If
            End If
            If Not Request.QueryString("parentID") Is Nothing Then
                If Not Request.QueryString("parentID") = "" Then
                    parentID = Request.QueryString("parentID")
                End If
            End If
            ' The query-string Pid is a phase id, unlike Session("pid"), which is the project id;
            ' the phase name is looked up only for the label.
            If Not Request.QueryString("Pid") Is Nothing Then
                If Not Request.QueryString("Pid") = "" Then
                    phase_id = Request.QueryString("Pid")
                    lbldisplayPhaseName.Text = gf_ExecuteQueryScalar("select phase_name from project_phase where project_phase_id='" & SqlText(Request.QueryString("Pid")) & "';", HttpContext.Current.Session("cnGlobal"))
                End If
            End If
            ' "T" gives 1 and "E" gives 2; a missing stype gives 1. An empty or other value leaves
            ' Slip_type at 0, and every later Slip_type = 1 test then takes the expense path.
            If Not Request.QueryString("stype") Is Nothing Then
                If Not Request.QueryString("stype") = "" Then
                    If Request.QueryString("stype") = "T" Then
                        Me.ViewState("Slip_type") = "T"
                        Slip_type = 1
                    End If
                    If Request.QueryString("stype") = "E" Then
                        Me.ViewState("Slip_type") = "E"
                        Slip_type = 2
                    End If
                End If
            Else
                Slip_type = 1        'Temp For Time and Expense
            End If
            'to populate datagrid first time
            Dim sqlQuery As String = ""
            ' Both queries join project_job_code as pjc so the radBasic/radAdditional filter below
            ' can reference pjc.flag_cap. The time query shows the task name and falls back to the
            ' description when it is empty.
            If (Slip_type = 1) Then
                sqlQuery = "SELECT T.time_expense_id, T.slip_date, T.hours, T.total, T.user_id, U.clc_user_name, T.clc_display_phasename, T.clc_display_jobcodename, "
                sqlQuery += " CASE WHEN ISNULL(T.clc_display_taskname, '') = '' THEN T.description ELSE T.clc_display_taskname END As description,T.Completion_Image,pjc.flag_cap FROM time_expense T"
                sqlQuery += " LEFT OUTER JOIN user_table U "
                sqlQuery += " on U.[user_id]=T.user_id"
                sqlQuery += " LEFT OUTER JOIN project_job_code pjc"
                sqlQuery += " ON T.job_code_id = pjc.project_job_code_id"
            Else
                sqlQuery = "SELECT T.time_expense_id,A.name, T.slip_date as slip_date,T.hours,T.total,T.user_id,T.account_code_id,T.clc_slip_code,T.clc_display_phasename,T.clc_display_jobcodename,T.description,T.clc_display_taskname,T.Completion_Image FROM time_expense T"
                sqlQuery += " LEFT OUTER JOIN account_code A "
                sqlQuery += " on T.account_code_id=A.account_code_id"
                sqlQuery += " LEFT OUTER JOIN project_job_code pjc ON T.job_code_id = pjc.project_job_code_id"
            End If
            sqlQuery += " where T.project_id= "
            sqlQuery = sqlQuery + "'" + SqlText(Pid) + "'"
            ' uid filters time slips by user but expense slips by account code. Comparing a String
            ' with Nothing in VB treats Nothing as "", so this is an empty check.
            If Not User_id = Nothing Then
                If Slip_type = 1 Then
                    sqlQuery += " AND U.user_id= "
                    sqlQuery = sqlQuery + "'" + SqlText(User_id) + "'"
                End If
                If Slip_type = 2 Then
                    sqlQuery += " AND A.account_code_id= "
                    sqlQuery = sqlQuery + "'" + SqlText(User_id) + "'"
                End If
            End If
            ' parentID takes precedence: it selects slips on every phase whose parent_id is
            ' parentID. The single Pid phase is used only when parentID is absent.
            If Not parentID = Nothing Then
                sqlQuery += " AND T.phase_id  in( select project_phase.project_phase_id from project_phase where parent_id= "
                sqlQuery = sqlQuery + "'" + SqlText(parentID) + "') "
            ElseIf Not phase_id = Nothing Then
                sqlQuery += " AND T.phase_id= "
                sqlQuery = sqlQuery + "'" + SqlText(phase_id) + "'"
            End If

            ' radBasic keeps only flag_cap = 1 and radAdditional only flag_cap = 0; radBoth adds
            ' no condition. The vbTab only serves as whitespace in the SQL.
            If radBasic.Checked Then
                sqlQuery += " AND" & vbTab & "pjc.flag_cap =1"
            End If

            If radAdditional.Checked Then
                sqlQuery += " AND pjc.flag_cap = 0"
            End If

            Dim sdate, edate As String
            ' The range applies only when both boxes are filled, and BETWEEN includes both end
            ' dates. A single date is ignored.
            If txtFrom.Text <> String.Empty AndAlso txtTo.Text <> String.Empty Then
                sdate = txtFrom.Text
                edate = txtTo.Text
                sqlQuery += " AND T.slip_date BETWEEN '" & SqlText(sdate) & "' AND '" & SqlText(edate) & "'"
            End If
            ' When an invoice status is also chosen, each branch opens a parenthesis that the OR
            ' fragment below closes, so the two filters are combined with OR. Example: Approved
            ' plus Billed yields AND ( completion_image = approved image OR completion_image =
            ' billed image ). Charge, NoCharge and Hold test charge_status_id (1, 0, -1) instead
            ' of the image.
            If Not ddlStatus.Text = "" Then
                Select Case ddlStatus.Text
                    Case "Incomplete"
                        If Not ddInvStatus.Text = "" Then
                            sqlQuery += "AND ( T.completion_image = '../AO_Images/slip_incomplete.png'"
                        Else
                            sqlQuery += "AND T.completion_image = '../AO_Images/slip_incomplete.png'"
                        End If
                    Case "Complete"
                        If Not ddInvStatus.Text = "" Then
                            sqlQuery += "AND ( T.completion_image = '../AO_Images/slip_complete.png'"
                        Else
                            sqlQuery += "AND T.completion_image = '../AO_Images/slip_complete.png'"
                        End If
                    Case "Approved"
                        If Not ddInvStatus.Text = "" Then
                            sqlQuery += "AND ( T.completion_image = '../AO_Images/slip_approved.png'"
                        Else
                            sqlQuery += "AND T.completion_image = '../AO_Images/slip_approved.png'"
                        End If

                    Case "Charge"
                        If Not ddInvStatus.Text = "" Then
                            sqlQuery += "AND ( T.charge_status_id = 1"
                        Else
                            sqlQuery += "AND T.charge_status_id = 1"
                        End If
                    Case "NoCharge"
                        If Not ddInvStatus.Text = "" Then
                            sqlQuery += "AND ( T.charge_status_id = 0"
                        Else
                            sqlQuery += "AND T.charge_status_id = 0"
                        End If

                    Case "Hold"
                        If Not ddInvStatus.Text = "" Then
                            sqlQuery += "AND ( T.charge_status_id = -1"
                        Else
                            sqlQuery += "AND T.charge_status_id = -1"
                        End If

                    ' UnApproved matches the same complete image as Complete.
                    Case "UnApproved"
                        If Not ddInvStatus.Text = "" Then
                            sqlQuery += "AND ( T.completion_image = '../AO_Images/slip_complete.png'"
                        Else
                            sqlQuery += "AND T.completion_image = '../AO_Images/slip_complete.png'"
                        End If

                End Select

            End If
            ' Supplies the OR half and the closing parenthesis for the group opened above. Current
            ' means any image other than the draft or billed one.
            If Not ddlStatus.Text = "" And Not ddInvStatus.Text = "" Then
                Select Case ddInvStatus.Text
                    Case "Draft"
                        sqlQuery += " OR T.completion_image = '../AO_Images/slip_draft.png' )"
                    Case "Billed"
                        sqlQuery += " OR T.completion_image = '../AO_Images/slip_billed.png' )"
                    Case "Current"
                        sqlQuery += " OR T.completion_image NOT IN (" & "'" & "../AO_Images/slip_draft.png" & "'" & ", " & "'" & "../AO_Images/slip_billed.png" & "'" & ") ) "

                End Select

            End If
            ' With no status chosen, the invoice status becomes a plain AND condition rather than
            ' an OR.
            If Not ddInvStatus.Text = "" And ddlStatus.Text = "" Then
                Select Case ddInvStatus.Text
                    Case "Draft"
                        sqlQuery += " AND T.completion_image = '../AO_Images/slip_draft.png'"
                    Case "Billed"
                        sqlQuery += " AND T.completion_image = '../AO_Images/slip_billed.png'"
                    Case "Current"
                        sqlQuery += " AND T.completion_image NOT IN (" & "'" & "../AO_Images/slip_draft.png" & "'" & ", " & "'" & "../AO_Images/slip_billed.png" & "'" & ")  "
                End Select

            End If
            ' Restricts rows to the selected slip type; an stype of 0 falls through to type 2.
            If Slip_type = 1 Then
                sqlQuery += "AND T.slip_type_id=1"
            Else
                sqlQuery += "AND T.slip_type_id=2"
            End If

            ' SortCommand passes the column's sort expression plus " ASC" or " DESC".
            If Not String.IsNullOrEmpty(sortexpression) Then
                sqlQuery += " ORDER BY " & sortexpression
            Else
                sqlQuery += " ORDER BY T.slip_date DESC"
            End If

            Dim dtDetails As DataTable
            If (Slip_type = 1) Then
                Dim dtTime As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sqlQuery)
                ' The row count is kept in ViewState for the footer's "Total Slips" text; a
                ' Nothing table counts as 0.
                Me.ViewState("TotalSlips") = If(dtTime Is Nothing, 0, dtTime.Rows.Count)
                gridDetails.DataSource = dtTime
                ' DataBind raises ItemDataBound for each row and the footer. The footer-total
                ' methods read gridDetails.DataSource, which is set only here in the same request.
                gridDetails.DataBind()
                dtDetails = dtTime
            Else
                Dim dtExpense As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sqlQuery)
                Me.ViewState("TotalExp") = If(dtExpense Is Nothing, 0, dtExpense.Rows.Count)
                gridExpense.DataSource = dtExpense
                gridExpense.DataBind()
                dtDetails = dtExpense
            End If

            ' Builds a quoted, comma-separated id list such as 'id1','id2' for Session("slipsid").
            ' An empty result leaves the previous session value in place.
            Dim slipsstr As String = String.Join(",", dtDetails.AsEnumerable().Select(Function(d) "'" & Convert.ToString(d.Field(Of Guid?)("time_expense_id")) & "'").ToArray())
            If Not String.IsNullOrEmpty(slipsstr) Then
                Session("slipsid") = slipsstr
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Rebinding here passes no sort expression, so after a page change the order falls back to
    ''' newest date first.
    ''' </summary>
    Private Sub gridDetails_PageIndexChanged(ByVal source As Object, ByVal e As _
                  System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridDetails.PageIndexChanged
        gridDetails.CurrentPageIndex = e.NewPageIndex
        bindBottomGrid()
    End Sub
    ''' <summary>
    ''' The leading empty entry means "no filter" in bindBottomGrid. Each item's text and value are
    ''' the same string.
    ''' </summary>
    Private Sub Fill_dropdownList()
        Dim items() As String = {"", "Approved", "UnApproved", "Complete", "Incomplete", "Charge", "NoCharge", "Hold"}
        ddlStatus.DataSource = items
        ddlStatus.DataTextField = ""
        ddlStatus.DataValueField = ""
        ddlStatus.DataBind()

        Dim items1() As String = {"", "Billed", "Draft", "Current"}
        ddInvStatus.DataSource = items1
        ddInvStatus.DataTextField = ""
        ddInvStatus.DataValueField = ""
        ddInvStatus.DataBind()
    End Sub
    Protected Sub gridDetails_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridDetails.SelectedIndexChanged

    End Sub
    Protected Sub ddlStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlStatus.SelectedIndexChanged
        bindBottomGrid()
    End Sub

    ''' <summary>
    ''' Only a change to the To date saves the range in session, and that saved range is what
    ''' Page_Load restores on a later first visit.
    ''' </summary>
    Protected Sub txtTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTo.TextChanged
        Session("dtfrom") = txtFrom.Text
        Session("dtto") = txtTo.Text
        bindBottomGrid()
    End Sub

    ''' <summary>
    ''' The query reads radBasic.Checked directly; the session flag set here does not affect this
    ''' rebind.
    ''' </summary>
    Protected Sub radBasic_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radBasic.CheckedChanged
        Session("radbasic") = "y"
        bindBottomGrid()
    End Sub

    Protected Sub radAdditional_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radAdditional.CheckedChanged
        Session("radbadditional") = "Y"
        bindBottomGrid()
    End Sub

    Protected Sub radBoth_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radBoth.CheckedChanged
        Session("radboth") = "Y"
        bindBottomGrid()
    End Sub

    ''' <summary>
    ''' Applies to every item that is neither header nor footer. Cell 0 holds the slip id, which
    ''' goes into a script that opens the slip detail two frames up; return false stops the image
    ''' button from posting back.
    ''' </summary>
    Private Sub gridExpense_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridExpense.ItemDataBound
        If Not ((e.Item.ItemType = ListItemType.Footer) Or (e.Item.ItemType = ListItemType.Header)) Then
            Dim strPrimkey01 As String = e.Item.Cells(0).Text
            Dim iImageButton As ImageButton
            iImageButton = CType(e.Item.FindControl("cmd_EditExpense"), ImageButton)
            iImageButton.Attributes.Add("onclick", "javascript:window.parent.parent.location = '../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TeDetail&id=" & strPrimkey01 & "'; return false;")
        End If
        ' Hides the completion-status button on data rows when element 101 of the session's
        ' ProjectSec array is "0".
        If ((e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.SelectedItem)) Then
            Dim obj_ProjectSec As Object = Session("ProjectSec")
            If obj_ProjectSec(101) = "0" Then
                Dim iImageButton As ImageButton
                iImageButton = CType(e.Item.FindControl("cmd_CompStatus"), ImageButton)
                iImageButton.Style.Add("display", "none")
            End If
        End If
    End Sub
    Private Sub gridExpense_PageIndexChanged(ByVal source As Object, ByVal e As _
                  System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridExpense.PageIndexChanged
        gridExpense.CurrentPageIndex = e.NewPageIndex
        bindBottomGrid()
    End Sub

    Protected Sub gridExpense_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridExpense.SelectedIndexChanged

    End Sub

    Protected Sub gridDetails_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridDetails.ItemDataBound
        If Not ((e.Item.ItemType = ListItemType.Footer) Or (e.Item.ItemType = ListItemType.Header)) Then
            Dim strPrimkey01 As String = e.Item.Cells(0).Text
            Dim iImageButton As ImageButton
            iImageButton = CType(e.Item.FindControl("cmd_EditTime"), ImageButton)
            iImageButton.Attributes.Add("onclick", "javascript:window.parent.parent.location = '../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TeDetail&id=" & strPrimkey01 & "'; return false;")
        End If
        If ((e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.SelectedItem)) Then
            Dim obj_ProjectSec As Object = Session("ProjectSec")
            If obj_ProjectSec(101) = "0" Then
                Dim iImageButton As ImageButton
                iImageButton = CType(e.Item.FindControl("cmd_CompStatus"), ImageButton)
                iImageButton.Style.Add("display", "none")
            End If
        End If
        ' Gives each header cell a "Sort by <header>" tooltip, assuming cell positions match
        ' column positions.
        If e.Item.ItemType = ListItemType.Header Then
            'Below loop is used to add column name and sorting information to 
            'column tooltips.
            For number As Integer = 0 To (gridDetails.Columns.Count - 1)
                Dim strColTooltip As String = "Sort by " & gridDetails.Columns(number).HeaderText
                Dim hdrcell As TableCell = e.Item.Cells(number)
                hdrcell.ToolTip = strColTooltip
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the time grid footer: cell 3 sums hours, with empty or null counted as 0 (e.g. 1.5,
    ''' empty, 2 gives 3.5). Cell 4 shows the money total only when ProjectSec(101) is "1", and cell
    ''' 9 shows the row count saved by bindBottomGrid. Errors are swallowed, leaving the footer
    ''' partly filled.
    ''' </summary>
    Sub SlipTimeFooterTotals(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

        Try
            If e.Item.ItemType = ListItemType.Footer Then
                Dim TDataTable As DataTable = CType(gridDetails.DataSource, DataTable)
                e.Item.Cells(2).Text = "Total:"

                e.Item.Cells(3).Text = TDataTable.AsEnumerable().Sum(Function(tbl) Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("hours").ToString), 0, tbl("hours"))))


                ' The same ProjectSec element controls both this total and the status button on
                ' the data rows.
                If Session("ProjectSec")(101) = "1" Then
                    TimeTotal = TDataTable.AsEnumerable().Sum(Function(tbl) Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("total").ToString), 0, tbl("total"))))
                    e.Item.Cells(4).Text = AOCulture.gf_ApplyCurrencyFormat(TimeTotal, 2)

                End If
                e.Item.Cells(9).Text = "Total Slips: " & ViewState("TotalSlips") & ""
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same footer layout for expenses, except the money total in cell 4 is always shown, with no
    ''' ProjectSec check.
    ''' </summary>
    Sub SlipExpenseFooterTotals(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Try
            If e.Item.ItemType = ListItemType.Footer Then
                Dim TDataTable As DataTable = CType(gridExpense.DataSource, DataTable)
                e.Item.Cells(2).Text = "Total:"

                e.Item.Cells(3).Text = TDataTable.AsEnumerable().Sum(Function(tbl) Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("hours").ToString), 0, tbl("hours"))))

                ExpTotal = TDataTable.AsEnumerable().Sum(Function(tbl) Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("total").ToString), 0, tbl("total"))))
                e.Item.Cells(4).Text = AOCulture.gf_ApplyCurrencyFormat(ExpTotal, 2)
                e.Item.Cells(9).Text = "Total Slips: " & ViewState("TotalExp") & ""
            End If

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Runs after all change handlers, so the dates appear culture-formatted again once every query
    ''' has used them.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        'AOCulture code start for date formatting
        AOCulture.gf_ApplyFormat(AOCulture.Format.Date, txtFrom, txtTo)
        'AOCulture code end for date formatting
    End Sub

    Protected Sub ddInvStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddInvStatus.SelectedIndexChanged
        bindBottomGrid()
    End Sub
    ''' <summary>
    ''' Toggles the order on each click: the first click gives DESC, then ASC, then DESC. The stored
    ''' value has a leading space, hence the Trim. Both grids and all columns share the one
    ''' ViewState key, so clicking a new column continues the toggle instead of starting over.
    ''' </summary>
    Private Sub gridDetails_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridDetails.SortCommand
        Try
            If Not ViewState("SortOrder") Is Nothing Then
                If ViewState("SortOrder").ToString().Trim() = "ASC" Then
                    ViewState("SortOrder") = " DESC"
                Else
                    ViewState("SortOrder") = " ASC"
                End If
            Else
                ViewState("SortOrder") = " DESC"
            End If
            bindBottomGrid(e.SortExpression & ViewState("SortOrder"))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same shared SortOrder key and rebuild path as gridDetails_SortCommand;
    ''' bindBottomGrid decides which grid is filled from stype.
    ''' </summary>
    Private Sub gridExpense_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridExpense.SortCommand
        Try
            If Not ViewState("SortOrder") Is Nothing Then
                If ViewState("SortOrder").ToString().Trim() = "ASC" Then
                    ViewState("SortOrder") = " DESC"
                Else
                    ViewState("SortOrder") = " ASC"
                End If
            Else
                ViewState("SortOrder") = " DESC"
            End If
            bindBottomGrid(e.SortExpression & ViewState("SortOrder"))
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
