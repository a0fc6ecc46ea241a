Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ArchiOffice
Partial Public Class UsersQuickView
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current SessionID gets the timeout message
        ' and the response is ended here, so no data is loaded or bound for it.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Me.Page.IsPostBack = True Then
            ' On postback the grid is rebuilt only when the posted value named by
            ' postEventSourceID is "lnkRefresh"; other postbacks, such as saving or sorting, leave
            ' the grid as ViewState restored it unless their own handler rebinds.
            If Not (IsNothing(Request.Form(postEventSourceID))) AndAlso Request.Form(postEventSourceID).Trim = "lnkRefresh" Then
                fp_Refresh()
            End If
        End If

        If Not IsPostBack Then
            fp_Refresh()

            ' Users without the AccessPreferences right see the firm settings but get no inputs or
            ' save controls to change them.
            If (Session("AccessPreferences") = False) Then
                pnlTextBoxes.Visible = False
                cmdSave.Visible = False
                lnkSave.Visible = False
            End If
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Performance:UsersQuickView", "")
        End If
    End Sub

    ''' <summary>
    ''' fp_fillControls must run first because it fills hdnRange, from the saved setting or the
    ''' "Last Week" default, and bindgridEmployeeQuickView splits that value and reads its second
    ''' and third parts.
    ''' </summary>
    Protected Sub fp_Refresh()
        fp_fillControls()
        bindgridEmployeeQuickView()
    End Sub

    ''' <summary>
    ''' hdnRange holds "label,from,to" and needs at least three comma-separated parts; the grid gets
    ''' one row per user with chargeable, non-chargeable and internal hours, required hours and an
    ''' efficiency ratio, and txtWeekEfficiency gets their average.
    ''' </summary>
    Protected Sub bindgridEmployeeQuickView()
        Dim dt As DataTable
        Dim sDateFrom As String
        Dim sDateTo As String
        Dim sSql As String = ""

        'following block changes the formating, forcing the format to be correct for d/m/y or m/d/y
        Dim DateFilterArr = hdnRange.Value.Split(",")
        If Not (DateFilterArr(1) = "") Then : sDateFrom = AOCulture.gf_ConvertToSystemDate(hdnRange.Value.Split(",")(1)) : End If
        If Not (DateFilterArr(2) = "") Then : sDateTo = AOCulture.gf_ConvertToSystemDate(hdnRange.Value.Split(",")(2)) : End If

        ' An empty from date falls back to the earliest slip_date in time_expense, or today if
        ' there is none; a missing or non-date to date falls back to the latest slip_date, or ten
        ' years from today, so both dates are filled before the SQL is built.
        If sDateFrom = "" Or sDateTo = "" Then
            If sDateFrom = "" Then sDateFrom = gf_ExecuteQueryScalar("Select MIN(slip_date) FROM time_expense", Session("cnGlobal"))
            If Not IsDate(sDateTo) Then sDateTo = gf_ExecuteQueryScalar("Select MAX(slip_date) FROM time_expense", Session("cnGlobal"))
            If Not IsDate(sDateTo) Then sDateTo = DateAdd(DateInterval.Year, 10, Today.Date)
            If sDateFrom = "" Then sDateFrom = Today.Date
        End If
        ' Doubling single quotes lets the date text sit inside the SQL string literals below.
        sDateFrom = Replace(sDateFrom, "'", "''")
        sDateTo = Replace(sDateTo, "'", "''")

        ' Efficiency is chargeable hours over required hours, or 0 when nothing is required; for
        ' example 30 chargeable hours against 40 required gives 0.75.
        sSql = "SELECT user_id, status, TBL.UserName, CHrs, NCHrs, IHrs, THrs, RequiredHrs, CASE WHEN RequiredHrs > 0 THEN CHrs / RequiredHrs ELSE 0 END As Efficiency FROM (select U.USER_ID, MAX(status) AS status, MAX(clc_user_name) AS UserName, "
        sSql += "SUM(ISNULL(CHrs,0)) AS CHrs, SUM(ISNULL(NCHrs,0)) AS NCHrs, SUM(ISNULL(IHrs,0)) AS IHrs, SUM(ISNULL(CHrs,0)) + SUM(ISNULL(NCHrs,0)) + SUM(ISNULL(IHrs,0)) AS THrs, "

        ' Each pair of datediff terms, integer-divided by 7, counts how many days of one weekday
        ' lie between the two dates inclusive. Day -7 is a Monday because SQL Server's day 0 is
        ' 1900-01-01, so this line multiplies req_hours2 by the Monday count, and each following
        ' line moves one day on, ending with req_hours1 for Sundays. For a range of exactly one
        ' week each count is 1, so RequiredHrs is the sum of all seven req_hours values.
        sSql += "MAX((datediff(day, -7, '" & sDateTo & " ')/7-datediff(day, -6, '" & sDateFrom & " ')/7)  * ISNULL(req_hours2, 0) + "
        sSql += "(datediff(day, -6, '" & sDateTo & " ')/7-datediff(day, -5, '" & sDateFrom & " ')/7) * ISNULL(req_hours3, 0) + "
        sSql += "(datediff(day, -5, '" & sDateTo & " ')/7-datediff(day, -4, '" & sDateFrom & " ')/7) * ISNULL(req_hours4, 0) + "
        sSql += "(datediff(day, -4, '" & sDateTo & " ')/7-datediff(day, -3, '" & sDateFrom & " ')/7) * ISNULL(req_hours5, 0) + "
        sSql += "(datediff(day, -3, '" & sDateTo & " ')/7-datediff(day, -2, '" & sDateFrom & " ')/7) * ISNULL(req_hours6, 0) + "
        sSql += "(datediff(day, -2, '" & sDateTo & " ')/7-datediff(day, -1, '" & sDateFrom & " ')/7) * ISNULL(req_hours7, 0) + "
        sSql += "(datediff(day, -1, '" & sDateTo & " ')/7-datediff(day, 0, '" & sDateFrom & " ')/7) * ISNULL(req_hours1, 0)) AS RequiredHrs FROM user_table U "

        sSql += "INNER JOIN user_hr UH ON U.user_id=UH.user_id "
        ' Each slip_type_id 1 entry counts as chargeable (charge_status_id 1, non-Internal
        ' project), non-chargeable (charge_status_id 0, non-Internal) or internal; any other entry
        ' yields NULLs, which the outer ISNULL sums as 0.
        sSql += "Left Join (SELECT user_id, CASE WHEN charge_status_id = 1 AND project_type_display <> 'Internal' AND slip_type_id = 1 THEN hours END AS CHrs, "
        sSql += "CASE WHEN charge_status_id = 0 AND project_type_display <> 'Internal' AND slip_type_id = 1 THEN hours END AS NCHrs, "
        sSql += "CASE WHEN project_type_display = 'Internal' AND slip_type_id = 1 THEN hours END As IHrs FROM time_expense TE "
        sSql += "INNER JOIN project P ON TE.project_id = P.project_id "
        If sDateFrom <> "" And sDateTo <> "" Then
            sSql += "WHERE TE.slip_date BETWEEN '" & sDateFrom & "' AND '" & sDateTo & "' "
        End If
        sSql += ") TBL ON U.user_id = TBL.user_id "

        ' Without AccessPreferences only the signed-in user's own row is returned; with it, every
        ' active user is listed. Deleted users are excluded either way.
        If (Session("AccessPreferences") = False) Then
            sSql &= " WHERE U.user_id = '" & Session("gs_user_id").ToString & "' "
        Else
            sSql &= " WHERE U.status = '" & "Active" & "'"
        End If
        sSql &= " AND ISNULL(U.is_deleted, 0) <> 1 GROUP BY U.user_id) TBL"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSql)

        gridEmployeeQuickView.DataSource = dt
        gridEmployeeQuickView.DataBind()
        ' The firm figure is the plain mean of the per-user ratios as a percentage: users at 0.75
        ' and 0.5 give (1.25 × 100) / 2 = 62.5, shown through FormatNumber with a percent sign.
        If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
            sSql = dt.Compute("Sum(Efficiency)", "").ToString
            txtWeekEfficiency.Text = FormatNumber(IIf(sSql <> "", Val(sSql) * 100, 0) / dt.Rows.Count) & "%"
        End If

    End Sub
    ''' <summary>
    ''' Reads the firm's control hours, threshold and row id for the ol_client in the session; the
    ''' id is kept in ViewState because cmdSave_Click updates that row by it.
    ''' </summary>
    Protected Sub fp_fillControls()
        Dim dt As DataTable
        Dim sSQLst As String = ""
        sSQLst = "SELECT eff_emp_avg_last_wk,eff_emp_avg_last_yr, eff_control_hrs,eff_threshold,id FROM [ol_client] WHERE ol_client_id=" & Session("gs_ol_client") & ";"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQLst)
        If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
            txtControlHours.Text = (dt.Rows(0).Item("eff_control_hrs")) & ""
            ' The threshold is stored as a fraction, so 0.8 is shown by FormatPercent as 80%.
            If (dt.Rows(0).Item("eff_threshold")) & "" <> "" Then : txtEfficiencyThreshold.Text = FormatPercent(dt.Rows(0).Item("eff_threshold") & "") : End If
            Me.ViewState.Item("id") = dt.Rows(0).Item("id")
        End If

        'When Page Loads for first time and no firm setting are saved
        If hdnRange.Value = String.Empty Then
            hdnRange.Value = gf_GetSettings(Session("gs_user_id"), "QUICKVIEW_RANGE", "", "String")
        Else
            gf_WriteSettings(Session("gs_user_id"), "QUICKVIEW_RANGE", hdnRange.Value)
        End If

        Dim sMinDate As Date
        Dim sDateOffSet As Integer
        If hdnRange.Value = "" Then
            ' Weekday counts Sunday as 1, so stepping back by its value lands on the previous
            ' Saturday; on a Wednesday (4) that is four days back. The range runs from the Sunday
            ' six days before that Saturday to the Saturday itself.
            sDateOffSet = Weekday(Now.Date) * -1
            hdnRange.Value = "Last Week"
            sMinDate = DateAdd(DateInterval.Day, sDateOffSet, Now.Date)
            hdnRange.Value += "," & DateAdd(DateInterval.Day, -6, sMinDate)
            hdnRange.Value += "," & sMinDate
        End If
        ' Only parts that parse as dates are pushed into the date selector, leaving its defaults
        ' for blank parts.
        drsslip_date.ddRange = hdnRange.Value.Split(",")(0)
        If IsDate(hdnRange.Value.Split(",")(1)) Then drsslip_date.FromDate = hdnRange.Value.Split(",")(1)
        If IsDate(hdnRange.Value.Split(",")(2)) Then drsslip_date.ToDate = hdnRange.Value.Split(",")(2)

    End Sub
    ''' <summary>
    ''' Blank control hours add the field name to ParamList instead of assigning a value. Threshold
    ''' text is read as a percentage and stored as a fraction, so "80%" becomes 0.8; non-numeric
    ''' text or a blank field stores 0.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click

        Dim oOLClient As New ol_client

        If txtControlHours.Text.Trim <> "" Then
            oOLClient.eff_control_hrs = txtControlHours.Text
        Else
            oOLClient.ParamList = New ArrayList()
            oOLClient.ParamList.Add("eff_control_hrs")
        End If

        If txtEfficiencyThreshold.Text.Trim <> "" Then
            oOLClient.eff_threshold = If(IsNumeric(txtEfficiencyThreshold.Text.Replace("%", "").Trim), txtEfficiencyThreshold.Text.Replace("%", "").Trim / 100, 0)
        Else
            oOLClient.eff_threshold = 0
        End If

        ' The row id comes from ViewState set by fp_fillControls on an earlier load.
        oOLClient.Update_ol_Client(CType(Me.ViewState.Item("id"), System.Guid))

        ' The stored fraction is reformatted so the box shows the normalized value, for example
        ' 0.8 as 80%.
        txtEfficiencyThreshold.Text = FormatPercent(oOLClient.eff_threshold & "")

        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Company), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Details Updated successfully.'); </script>")

    End Sub

    ''' <summary>
    ''' Every cell, headers included, gets a "Sort by" tooltip from its column header. Data rows
    ''' whose efficiency label is below the threshold box are coloured red in the label and in cell
    ''' 1. Both numbers are compared in percent units after the "%" sign is stripped, for example
    ''' 62.5 against 80.
    ''' </summary>
    Private Sub gridEmployeeQuickView_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridEmployeeQuickView.ItemDataBound
        Dim sToolTip As String
        Dim iCntr As Integer
        Dim sEfficiency As String
        Dim sThreshold As String = txtEfficiencyThreshold.Text.Replace("%", "").Trim
        For iCntr = 0 To gridEmployeeQuickView.Columns.Count - 1 Step 1
            sToolTip = "Sort by " & gridEmployeeQuickView.Columns(iCntr).HeaderText
            e.Item.Cells(iCntr).ToolTip = sToolTip
        Next

        If e.Item.ItemType = ListItemType.Item Or
                  e.Item.ItemType = ListItemType.AlternatingItem Or
                  e.Item.ItemType = ListItemType.SelectedItem Then
            sEfficiency = (CType(e.Item.FindControl("lblWKEfficiency"), Label).Text.Replace("%", "").Trim)

            If IsNumeric(sEfficiency) AndAlso IsNumeric(sThreshold) Then
                If Decimal.Parse(sEfficiency) < Decimal.Parse(sThreshold) Then
                    CType(e.Item.FindControl("lblWKEfficiency"), Label).ForeColor = Drawing.Color.Red
                    e.Item.Cells(1).ForeColor = Drawing.Color.Red
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reuses the image button's handler with Nothing arguments, which that handler never reads,
    ''' then registers its own confirmation message as well.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        cmdSave_Click(Nothing, Nothing)
        ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message",
        "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    ''' <summary>
    ''' Data is fetched fresh, then the DataTable still held in DataSource is wrapped in a sorted
    ''' DataView and rebound, which runs ItemDataBound again. The direction in ViewState is shared
    ''' by all columns, so the first sort is ascending and clicking a different column flips the
    ''' direction rather than resetting it.
    ''' </summary>
    Private Sub gridEmployeeQuickView_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridEmployeeQuickView.SortCommand
        Dim dgData As DataGrid
        Dim dtData As DataTable
        Dim dvData As DataView

        bindgridEmployeeQuickView()

        If Me.ViewState("sSortDir") IsNot Nothing AndAlso Me.ViewState("sSortDir").ToString = "Asc" Then
            Me.ViewState("sSortDir") = "Desc"
        Else
            Me.ViewState("sSortDir") = "Asc"

        End If

        dgData = gridEmployeeQuickView
        dtData = TryCast(dgData.DataSource, DataTable)
        If (dtData IsNot Nothing) Then
            dvData = New DataView(dtData)
            dvData.Sort = e.SortExpression & " " & Me.ViewState("sSortDir").ToString()
            gridEmployeeQuickView.DataSource = dvData
            gridEmployeeQuickView.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Sends five formula name and value pairs to the report, each value wrapped in double quotes
    ''' so the report reads it as a string. Missing selector dates fall back to the fixed bounds
    ''' below, then are converted and parsed so the record filter can use Date(year, month, day).
    ''' The FromDate and ToDate formulas use the selector values directly. The viewer window opens
    ''' only when PrintReport returns an empty string and the session holds the document under
    ''' "ReportDocument_" plus the report name. Any exception is caught with no action taken, so the
    ''' page stays as it was.
    ''' </summary>
    Private Sub lnkPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrint.Click
        Try
            Dim ReportName As String
            Dim sFormula() As String = {}
            Dim sValue() As String = {}
            Dim iFormulaNum As Short = 0
            Dim sSessionName As String
            Dim bSuppressDetailSection As Boolean
            Dim sRecordFilter As String
            Dim sFromDate As Date
            Dim sTodate As Date

            ReportName = "Employee Performance"
            ReDim sFormula(4)
            ReDim sValue(4)

            sFormula(0) = "ControlHrs"
            sValue(0) = Chr(34) & txtControlHours.Text & Chr(34)

            sFormula(1) = "firmThreshold"
            sValue(1) = Chr(34) & txtEfficiencyThreshold.Text & Chr(34)

            sFormula(2) = "AverageEfficiency"
            sValue(2) = Chr(34) & txtWeekEfficiency.Text & Chr(34)

            iFormulaNum = 5

            If Not IsNothing(drsslip_date.FromDate) Then
                sFromDate = drsslip_date.FromDate
            Else
                sFromDate = CDate("#01/01/1990#")
            End If

            If Not IsNothing(drsslip_date.ToDate) Then
                sTodate = drsslip_date.ToDate
            Else
                sTodate = CDate("#01/01/2050#")
            End If

            sFromDate = Date.Parse(AOCulture.gf_ConvertToSystemDate(sFromDate))
            sTodate = Date.Parse(AOCulture.gf_ConvertToSystemDate(sTodate))

            sFormula(3) = "FromDate"
            sValue(3) = Chr(34) & AOCulture.gf_ApplyDateFormat(drsslip_date.FromDate.ToString) & Chr(34)

            sFormula(4) = "ToDate"
            sValue(4) = Chr(34) & AOCulture.gf_ApplyDateFormat(drsslip_date.ToDate.ToString) & Chr(34)
            bSuppressDetailSection = True

            Dim sStr1, sStr2 As String
            sStr1 = "{Report_DataTable.slip_date} >=Date(" & sFromDate.Year & ", " & sFromDate.Month & ", " & sFromDate.Day & ")"
            sStr2 = " AND {Report_DataTable.slip_date} <=Date(" & sTodate.Year & ", " & sTodate.Month & ", " & sTodate.Day & ")"
            sRecordFilter = sStr1 & sStr2

            sSessionName = "ReportDocument_" & ReportName

            If report.PrintReport(ReportName, iFormulaNum, sRecordFilter, Nothing, sFormula, sValue, bSuppressDetailSection, "") = String.Empty Then
                If Not Session(sSessionName) Is Nothing Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(sSessionName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
