Imports System.Web.UI.DataVisualization.Charting
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports Jayrock.Json
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page

#Region "DashboardSettings Checkboxes"

#End Region


#Region "Dashboard controls"

#End Region


    ''' <summary>
    ''' Only a postback raised by btnSaveFilters rebuilds a chart, and then only one. The hidden
    ''' flags are tested in order: Invoicing, Profitability, AR, TE, Hours. The first flag equal to
    ''' the string "True" wins. If none matches, the Realization chart is rebuilt. For example,
    ''' Invoicing "False" and Profitability "True" rebuilds only the Profitability chart.
    ''' </summary>
    Function fp_SetFiltersOnCharts()
        ' The event source is Nothing on a first load, so this check keeps the Equals call on the
        ' next line from running on Nothing.
        If Request(postEventSourceID) IsNot Nothing Then
            If Request(postEventSourceID).Equals("btnSaveFilters") Then
                If hdnFilters_Invoicing.Value = "True" Then
                    fp_BuildInvoicingChart()
                ElseIf (hdnFilters_Profitability.Value = "True") Then
                    fp_BuildProfitabilityChart()
                ElseIf (hdnFilters_AR.Value = "True") Then
                    fp_BuildAccountsReceivableChart()
                ElseIf (hdnFilters_TE.Value = "True") Then
                    fp_BuildTimeExpenseChart()
                ElseIf (hdnFilters_Hrs.Value = "True") Then
                    fp_BuildHoursChart()
                Else
                    fp_BuildRealizationChart()
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Binds the current news list to DL_NewsAndUpdates. fp_BuildDashboard calls it before anything
    ''' else.
    ''' </summary>
    Function fp_ReadNews()
        DL_NewsAndUpdates.DataSource = NewsList.GetNews
        DL_NewsAndUpdates.DataBind()
    End Function

    ''' <summary>
    ''' Sets each dashboard panel checkbox from the current user's home rows. The row's home_name
    ''' picks the checkbox, and a flag_system of 1 checks it while any other value unchecks it. A
    ''' checkbox with no matching row, or a row whose name matches nothing, leaves the checkbox
    ''' unchanged.
    ''' </summary>
    Private Sub fp_GetDashboardSettings()
        Try
            ' Single quotes in the session user id are doubled before it goes into the literal, so
            ' O'Brien becomes O''Brien.
            f_sql = "SELECT home_name,flag_system FROM home WHERE user_id='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "'"
            f_dt = mdlData.gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)
            If f_dt IsNot Nothing Then
                For i As Integer = 0 To f_dt.Rows.Count - 1
                    ' Column 0 is home_name and column 1 is flag_system, following the SELECT
                    ' order.
                    Dim homeName As String = f_dt.AsEnumerable.ElementAtOrDefault(i)(0).ToString()
                    ' Names are compared exactly and case-sensitively, including the spellings
                    ' "AccountsRecievable" and "ProjecctPerformance". Stored home_name values must
                    ' match these strings as written.
                    If homeName = "TimeExpense" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkTE.Checked = True
                        Else
                            chkTE.Checked = False
                        End If
                    ElseIf homeName = "Appointments" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkAandM.Checked = True
                        Else
                            chkAandM.Checked = False
                        End If
                    ElseIf homeName = "ToDo" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkToDo.Checked = True
                        Else
                            chkToDo.Checked = False
                        End If
                    ElseIf homeName = "News" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkNews.Checked = True
                        Else
                            chkNews.Checked = False
                        End If
                    ElseIf homeName = "Contacts" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkContacts.Checked = True
                        Else
                            chkContacts.Checked = False
                        End If
                    ElseIf homeName = "Projects" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkProjects.Checked = True
                        Else
                            chkProjects.Checked = False
                        End If
                    ElseIf homeName = "Invoicing" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkInvoicing.Checked = True
                        Else
                            chkInvoicing.Checked = False
                        End If
                    ElseIf homeName = "Profitability" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkProfitability.Checked = True
                        Else
                            chkProfitability.Checked = False
                        End If
                    ElseIf homeName = "Realization" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkRealization.Checked = True
                        Else
                            chkRealization.Checked = False
                        End If
                    ElseIf homeName = "AccountsRecievable" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkAR.Checked = True
                        Else
                            chkAR.Checked = False
                        End If
                    ElseIf homeName = "TEChart" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkTEChart.Checked = True
                        Else
                            chkTEChart.Checked = False
                        End If
                    ElseIf homeName = "Hours" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkHours.Checked = True
                        Else
                            chkHours.Checked = False
                        End If
                    ElseIf homeName = "ProjecctPerformance" Then
                        If f_dt.AsEnumerable.ElementAtOrDefault(i)(1) = 1 Then
                            chkProjectsPerformance.Checked = True
                        Else
                            chkProjectsPerformance.Checked = False
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            ' f_dt is a page field that fp_BuildInvoicingChart also assigns, so it is released
            ' here whether or not the read succeeded.
            f_dt = Nothing
            ' This runs in Finally, so the BASIC flavor turns these four panels off even when the
            ' stored flags say 1 or the query failed.
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper() = "BASIC" Then
                chkRealization.Checked = False
                chkAR.Checked = False
                chkContacts.Checked = False
                chkProjects.Checked = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Every grid is loaded with the user's saved sort order. lf_GetSortOrder returns the second
    ''' argument when nothing is saved. The charts are built only when entry 1 of the SecDashBoard
    ''' session value is set and not "0". fp_fillChartFilters runs first, so the principal and
    ''' department lists are bound before the chart builders read their selections.
    ''' </summary>
    Private Sub fp_BuildDashboard()
        fp_ReadNews()
        fp_GetTimeExpenseSlips(False, lf_GetSortOrder("grid_TimeAndExpense_Dashboard", "time_expense_id ASC"))
        fp_GetAppointmentsAndMilestones(False, lf_GetSortOrder("grid_Appointments_Dashboard", "E.start_datetime ASC"))
        fp_GetToDoLists(False, lf_GetSortOrder("grid_ToDo_Dashboard", "E.event_id ASC"))
        fp_GetContacts(lf_GetSortOrder("grid_Contacts", "contact_name ASC"))
        fp_GetProjects(lf_GetSortOrder("grid_Projects", "P.project_number ASC"))
        fp_GetProjectsPerformance(lf_GetSortOrder("grid_project_performance", "iProfitCash"))
        If Session("SecDashBoard")(1) IsNot Nothing Then
            If Session("SecDashBoard")(1) <> "0" Then
                fp_fillChartFilters()
                fp_BuildInvoicingChart()
                fp_BuildProfitabilityChart()
                fp_BuildRealizationChart()
                fp_BuildAccountsReceivableChart()
                fp_BuildTimeExpenseChart()
                fp_BuildHoursChart()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds the two chart filter check lists. Departments are the distinct non-empty
    ''' Project.department values, with the same text and value. Principals are active, non-deleted
    ''' users sorted by name, with user_id as the value. Each item gets an HTML ID attribute equal
    ''' to its value.
    ''' </summary>
    Protected Sub fp_fillChartFilters()
        Dim sql As String
        Try
            sql = ""
            sql = "SELECT DISTINCT Department From Project where LEN(department)>0 ;"
            chkDepartment.DataSource = mdlData.gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), sql, 0, 4, CInt(Session("MaximumRecords")), True)
            chkDepartment.DataTextField = "Department"
            chkDepartment.DataValueField = "Department"
            chkDepartment.DataBind()
            For Each departmentItem As ListItem In chkDepartment.Items
                departmentItem.Attributes.Add("ID", departmentItem.Value)
            Next
            sql = "SELECT clc_user_name ,user_id From user_table where  is_active='1' and (is_deleted is null or is_deleted=0) ORDER BY clc_user_name;"
            chkPrincipal.DataSource = mdlData.gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), sql, 0, 4, CInt(Session("MaximumRecords")), True)
            chkPrincipal.DataTextField = "clc_user_name"
            chkPrincipal.DataValueField = "user_id"
            chkPrincipal.DataBind()
            For Each principalItem As ListItem In chkPrincipal.Items
                principalItem.Attributes.Add("ID", principalItem.Value)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A page method that marks one to-do as done and saves it. args is comma-separated in the
    ''' order event id, project number, project name, project id. It needs at least three commas;
    ''' otherwise indexing throws before anything is saved. The event id is trimmed before it is
    ''' passed to SaveRecord.
    ''' </summary>
    <WebMethod()> _
    Public Shared Sub fp_CompleteTask(ByVal args As String)
        Dim taskParts() As String
        Dim taskEvent As New clsEvents()
        Dim saved As Boolean
        taskParts = args.Split(","c)
        taskEvent.flag_progress_done = 1
        taskEvent.clc_eventstatus = "Done"
        taskEvent.ProjectNumber = taskParts(1)
        taskEvent.ProjectName = taskParts(2)
        ' A to-do without a project has "&nbsp;" there: its project is left as it is.
        Guid.TryParse(taskParts(3), taskEvent.ProjectID)
        taskEvent.Event_Type_ID = Guid.Parse("00000002-0000-0000-0000-000000000000")
        saved = taskEvent.SaveRecord(taskParts(0).Trim(), "")
    End Sub

    ''' <summary>
    ''' Builds the single "Invoices" series, plotting MyMonthName against Amount. On the first load
    ''' it reads the chart definition for a fixed chart id, keeps it in ViewState("dt_Invoices") so
    ''' postbacks reuse it without querying, and loads that chart's saved filters. Each call then
    ''' copies the stored series_sql_query into FullQuery, adds filter conditions by text
    ''' replacement, runs it and binds the result.
    ''' </summary>
    Private Function fp_BuildInvoicingChart()
        Dim reader As SqlDataReader
        Dim invoiceSeries As New Series()
        Dim principals As String
        Dim principalItem As Object
        Dim departments As String
        Dim departmentItem As Object
        Dim pointIndex As Integer
        reader = Nothing
        Try
            If Not Me.Page.IsPostBack Then
                f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id WHERE chart.chart_id='DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D' ORDER By chart_name ASC;"
                f_dt = mdlData.gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)
                ViewState("dt_Invoices") = f_dt
                fp_LoadFilterData("DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D")
            End If
            ' With no definition rows, neither a query nor a series is produced.
            If ViewState("dt_Invoices") IsNot Nothing AndAlso CType(ViewState("dt_Invoices"), DataTable).Rows.Count > 0 Then
                ' FullQuery is reset from the stored text on every call, so conditions added by an
                ' earlier call do not pile up.
                ViewState("FullQuery") = CType(ViewState("dt_Invoices"), DataTable).Rows(0)("series_sql_query").ToString()
                ' Filters come from the controls when this postback came from btnSaveFilters or
                ' DashBoard_HasFiltersSaved is true. CBool of a missing ViewState entry gives
                ' False. Otherwise the Else branch limits the query to the last year.
                If (Request(postEventSourceID) IsNot Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("DashBoard_HasFiltersSaved")) Then
                    ' The date condition needs both dates; a single date adds nothing.
                    If ChartsDateRange.FromDate.HasValue Then
                        If ChartsDateRange.ToDate.HasValue Then
                            If ChartsDateRange.FromDate.Value.ToString() <> "" Then
                                If ChartsDateRange.ToDate.Value.ToString() <> "" Then
                                    ' Replace rewrites every "WHERE" in the query text, and each
                                    ' condition is placed directly after it. The condition added
                                    ' last therefore comes first. For example, dates and then
                                    ' principals give "WHERE P.principle_id IN(...) AND
                                    ' I.invoice_date BETWEEN ... AND" followed by the original
                                    ' condition.
                                    ViewState("FullQuery") = ViewState("FullQuery").ToString().Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                                End If
                            End If
                        End If
                    End If
                    If chkExcludeCM.Checked Then
                        ' Builds month and year text without leading zeros on both sides of the
                        ' comparison. Invoices from the server's current month and year are
                        ' dropped.
                        ViewState("FullQuery") = ViewState("FullQuery").ToString().Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & CStr(DateTime.Now.Month) & "-" & CStr(DateTime.Now.Year) & "' AND ")
                    End If
                    ' SelectedItem is not Nothing only when at least one box is checked. The
                    ' selected user ids are joined as quoted, comma-separated text with quotes
                    ' doubled, so two picks a and b give 'a','b'.
                    If chkPrincipal.SelectedItem IsNot Nothing Then
                        principals = ""
                        For Each principalItem In chkPrincipal.Items
                            If principalItem.Selected Then
                                If principals = "" Then
                                    principals += "'" & Replace(CStr(principalItem.Value), "'", "''") & "'"
                                Else
                                    principals += ",'" & Replace(CStr(principalItem.Value), "'", "''") & "'"
                                End If
                            End If
                        Next
                        ViewState("FullQuery") = ViewState("FullQuery").ToString().Replace("WHERE", "WHERE  P.principle_id  IN(" & principals & " ) AND ")
                    End If
                    ' The department item's text is used, which equals its value because both
                    ' fields were bound to Department.
                    If chkDepartment.SelectedItem IsNot Nothing Then
                        departments = ""
                        For Each departmentItem In chkDepartment.Items
                            If departmentItem.Selected Then
                                If departments = "" Then
                                    departments += "'" & Replace(CStr(departmentItem.text), "'", "''") & "'"
                                Else
                                    departments += ",'" & Replace(CStr(departmentItem.text), "'", "''") & "'"
                                End If
                            End If
                        Next
                        ViewState("FullQuery") = ViewState("FullQuery").ToString().Replace("WHERE", "WHERE  P.department  IN(" & departments & " ) AND ")
                    End If
                    If chkActiveProjects.Checked Then
                        ' Instead of adding a condition, this puts an INNER JOIN on PROJECT_MEMBER
                        ' for the current user before WHERE. Only Active projects where the user
                        ' is a member remain. The query must alias the project table as P for this
                        ' to work.
                        ViewState("FullQuery") = ViewState("FullQuery").ToString().Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                    End If
                    ' Clearing the chart's series here leaves only the series added below in the
                    ' filtered case.
                    invoiceSeries.Points.Clear()
                    Invoicing_Chart.Series.Clear()
                Else
                    ' The default window runs from one year before today up to today. Both ends
                    ' are converted with AOCulture.gf_ConvertToSystemDate before going into the
                    ' literal.
                    ViewState("FullQuery") = ViewState("FullQuery").ToString().Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")
                End If
                If ViewState("FullQuery") IsNot Nothing Then
                    reader = sqlNative.ExecuteSqlReader(CStr(ViewState("FullQuery")))
                End If
                ' The same reader is passed twice so each row supplies both values: X from the
                ' MyMonthName column and Y from Amount. The query must return columns with those
                ' names.
                invoiceSeries.Points.DataBindXY(reader, "MyMonthName", reader, "Amount")
                For pointIndex = 0 To invoiceSeries.Points.Count - 1
                    ' Each point's tooltip is its amount in the currency format with 2 decimals.
                    invoiceSeries.Points(pointIndex).ToolTip = AOCulture.gf_ApplyCurrencyFormat(invoiceSeries.Points(pointIndex).YValues(0), 2)
                Next
                invoiceSeries.Color = ColorTranslator.FromHtml("#2F9143")
                invoiceSeries.LegendText = "Invoices"
                invoiceSeries.BorderWidth = 2
                invoiceSeries.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
                invoiceSeries.BackGradientStyle = GradientStyle.TopBottom
                Invoicing_Chart.Series.Add(invoiceSeries)
                Invoicing_Chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                Invoicing_Chart.ChartAreas("chartArea").AxisY.Title = AOCulture.gf_getCurrencySymbol() & " Invoiced"
                Invoicing_Chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
                Invoicing_Chart.Series(0).ToolTip = "Percent: #Amount"
                Invoicing_Chart.Series(0).LegendToolTip = "Income in #LABEL  is #VAL Amount"
                Invoicing_Chart.Series(0).LabelToolTip = "#Amount"
                ' Setting the reader to Nothing after closing it means the Finally block closes it
                ' again only when an exception left it open.
                reader.Close()
                reader = Nothing
            End If
        Catch ex As Exception
        Finally
            ' The definition table stays in ViewState; only the shared f_dt field is released.
            f_dt = Nothing
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Try
    End Function

End Class

End Namespace
