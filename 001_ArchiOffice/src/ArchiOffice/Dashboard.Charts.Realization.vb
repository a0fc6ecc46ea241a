Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI.DataVisualization.Charting

Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds the monthly "% Efficiency" stacked column chart with two series, Charge and No
    ''' Charge. It takes three stored SQL queries from the chart definition and edits them as text
    ''' to add the active filters. A union query supplies the month axis, and the two series queries
    ''' fill the values. Any exception is swallowed by the empty Catch, so a failure just leaves the
    ''' chart without series.
    ''' </summary>
    Private Function fp_BuildRealizationChart()
        ' Both readers are declared outside the Try so the Finally block can close whichever one
        ' was opened, even after an exception.
        Dim dr_Project As SqlDataReader = Nothing
        Dim dr_Office As SqlDataReader = Nothing
        Try
            ' The chart definition is read only on the first request and kept in ViewState.
            ' Postbacks reuse that stored copy.
            If Not Page.IsPostBack Then
                ' The order of the selected columns matters: ItemArray(2) further down relies on
                ' series_sql_query being the third column.
                f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label " & _
                        "from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id WHERE chart.chart_id='1987C174-A270-481B-851C-950A984BC779' ORDER By chart_name ASC;"
                f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), System.Data.SqlClient.SqlConnection), f_sql)
                ViewState("dt_Realization") = f_dt
                fp_LoadFilterData("1987C174-A270-481B-851C-950A984BC779")
            End If
            ' If the ViewState entry is missing, nothing is built and no error is raised.
            If Not ViewState("dt_Realization") Is Nothing Then
                ' With no series rows there are no queries to run. Exit Function still runs the
                ' Finally block.
                If CType(ViewState("dt_Realization"), DataTable).Rows.Count = 0 Then Exit Function
                Dim BillSeries As New Series
                Dim NonBillSeries As New Series

                BillSeries.LegendText = "Charge"
                BillSeries.ChartType = SeriesChartType.StackedColumn
                BillSeries.Color = ColorTranslator.FromHtml("#96C440")

                NonBillSeries.LegendText = "No Charge"
                NonBillSeries.ChartType = SeriesChartType.StackedColumn
                NonBillSeries.Color = ColorTranslator.FromHtml("#28AAE6")

                ' The working queries are copied fresh from the stored table on every request, so
                ' filter edits never pile up across postbacks. If a label is missing, Select
                ' returns no rows, (0) throws, and the Catch ends the build.
                ViewState("FullQuery_Charge") = CType(ViewState("dt_Realization"), DataTable).Select("series_label='Charge'")(0).ItemArray(2).ToString
                ViewState("FullQuery_NoCharge") = CType(ViewState("dt_Realization"), DataTable).Select("series_label='No Charge'")(0).ItemArray(2).ToString
                ViewState("Unionquery") = CType(ViewState("dt_Realization"), DataTable).Select("series_label='UnionQuery'")(0).ItemArray(2).ToString

                'FULLQUERY BUILDER
                '------------------------------------------------------
                'DATE RANGE FILTER
                If (Request(postEventSourceID) IsNot Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters")) OrElse ViewState("DashBoard_HasFiltersSaved") Then
                    ' The date filter applies only when both ends of the range are set and
                    ' non-empty.
                    If ChartsDateRange.FromDate IsNot Nothing AndAlso ChartsDateRange.ToDate IsNot Nothing Then
                        Dim from_date = ChartsDateRange.FromDate.Value
                        If from_date.ToString <> "" Then
                            Dim to_date = ChartsDateRange.ToDate.Value
                            If to_date.ToString <> "" Then
                                ' The date, current-month and principal filters each insert their
                                ' condition right after the exact text "WHERE  TE.ol_client_id =
                                ' 1" or "WHERE  T.ol_client_id = 1", with two spaces. A stored
                                ' query without that exact text is left unfiltered. Later filters
                                ' land nearest the anchor, so date then principal gives "WHERE
                                ' TE.ol_client_id = 1 AND p.principle_id IN(...) AND TE.Slip_Date
                                ' BETWEEN ...".
                                ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString _
                                    .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" + gf_ConvertToSystemDate(ChartsDateRange.FromDate) + "' AND '" + gf_ConvertToSystemDate(ChartsDateRange.ToDate) + "' ") _
                                    .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" + gf_ConvertToSystemDate(ChartsDateRange.FromDate) + "' AND '" + gf_ConvertToSystemDate(ChartsDateRange.ToDate) + "' ")
                                ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString _
                                    .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" + gf_ConvertToSystemDate(ChartsDateRange.FromDate) + "' AND '" + gf_ConvertToSystemDate(ChartsDateRange.ToDate) + "' ") _
                                    .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" + gf_ConvertToSystemDate(ChartsDateRange.FromDate) + "' AND '" + gf_ConvertToSystemDate(ChartsDateRange.ToDate) + "' ")
                                ViewState("Unionquery") = ViewState("Unionquery").ToString _
                                    .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" + gf_ConvertToSystemDate(ChartsDateRange.FromDate) + "' AND '" + gf_ConvertToSystemDate(ChartsDateRange.ToDate) + "' ") _
                                    .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" + gf_ConvertToSystemDate(ChartsDateRange.FromDate) + "' AND '" + gf_ConvertToSystemDate(ChartsDateRange.ToDate) + "' ")
                            End If
                        End If
                    End If

                    'EXCLUDE CURRENT MONTH
                    If chkExcludeCM.Checked Then
                        ' Both sides build the month without a leading zero and then the year, for
                        ' example "3-" plus the four-digit year. The current month comes from the
                        ' web server clock, not from SQL Server.
                        ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString _
                            .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_Date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ") _
                            .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(T.Slip_Date))+'-'+  Convert(varchar(100),YEAR(T.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ")
                        ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString _
                            .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_Date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ") _
                            .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(T.Slip_Date))+'-'+  Convert(varchar(100),YEAR(T.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ")
                        ViewState("Unionquery") = ViewState("Unionquery").ToString _
                            .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_Date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ") _
                            .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(T.Slip_Date))+'-'+  Convert(varchar(100),YEAR(T.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ")
                    End If

                    'PRINCIPAL
                    If Not chkPrincipal.SelectedItem Is Nothing Then
                        ' Each selected principal's Value becomes a quoted SQL literal, with
                        ' embedded quotes doubled. This block is reached only when at least one
                        ' item is selected, so the IN list is never empty.
                        Dim PrincipalList As String = ""
                        For Each Principal In chkPrincipal.Items
                            If Principal.Selected = True Then
                                If PrincipalList = "" Then
                                    PrincipalList += ("'" & Replace(CStr(Principal.Value), "'", "''") & "'")
                                Else
                                    PrincipalList += (",'" & Replace(CStr(Principal.Value), "'", "''") & "'")
                                End If
                            End If
                        Next
                        ' Principals are matched on p.principle_id, so every stored query needs a
                        ' table aliased p.
                        ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND " & "  p.principle_id IN(" & PrincipalList & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND p.principle_id " & " IN(" & PrincipalList & " ) ")
                        ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND " & "  p.principle_id " & " IN(" & PrincipalList & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND p.principle_id " & " IN(" & PrincipalList & " ) ")
                        ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND " & "  p.principle_id " & " IN(" & PrincipalList & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND p.principle_id " & " IN(" & PrincipalList & " ) ")
                    End If

                    'DEPARTMENT
                    If Not chkDepartment.SelectedItem Is Nothing Then
                        Dim DepartmentList As String = ""
                        For Each Department In chkDepartment.Items
                            If Department.Selected = True Then
                                If DepartmentList = "" Then
                                    ' Departments are matched on the item text, not its value,
                                    ' against P.department.
                                    DepartmentList += ("'" & Replace(CStr(Department.text), "'", "''") & "'")
                                Else
                                    DepartmentList += (",'" & Replace(CStr(Department.text), "'", "''") & "'")
                                End If
                            End If
                        Next
                        ' Unlike the filters above, this replaces every "WHERE" and puts the
                        ' department condition in front of the existing condition. That splits the
                        ' "WHERE  TE.ol_client_id = 1" anchor, so any anchor-based filter must run
                        ' before this step.
                        ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE", "WHERE P.department " & " IN(" & DepartmentList & " ) AND ")
                        ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE", "WHERE P.department " & " IN(" & DepartmentList & " ) AND ")
                        ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE", "WHERE P.department " & " IN(" & DepartmentList & " ) AND ")
                    End If

                    If chkActiveProjects.Checked Then
                        ' The join is placed in front of each WHERE, so it attaches to whatever
                        ' FROM precedes it and needs the alias P. It keeps only active projects
                        ' that the session user is a member of, and the user id has its quotes
                        ' doubled.
                        ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE",
                                                                                                       " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "'" & _
                                                                                                       " AND PM.Project_ID=P.Project_ID " & _
                                                                                                       " WHERE P.Status = 'Active' AND ")
                        ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE",
                                                                                                           " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "'" & _
                                                                                                           " AND PM.Project_ID=P.Project_ID " & _
                                                                                                           " WHERE P.Status = 'Active' AND ")
                        ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE",
                                                                                           " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "'" & _
                                                                                           " AND PM.Project_ID=P.Project_ID " & _
                                                                                           " WHERE P.Status = 'Active' AND ")

                    End If

                    BillSeries.Points.Clear()
                    NonBillSeries.Points.Clear()
                    ' This clears anything already on the chart so that the two series added below
                    ' are the only ones.
                    Realization_Chart.Series.Clear()
                Else
                    ' This branch runs when filters were neither just saved nor saved earlier. It
                    ' applies a default window from one year before today up to today, and every
                    ' other filter control is ignored.
                    ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString _
                        .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" + gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) + "' AND '" + gf_ConvertToSystemDate(Today) + "' ") _
                        .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.slip_date BETWEEN '" + gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) + "' AND '" + gf_ConvertToSystemDate(Today) + "' ")
                    ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString _
                        .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" + gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) + "' AND '" + gf_ConvertToSystemDate(Today) + "' ") _
                        .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.slip_date BETWEEN '" + gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) + "' AND '" + gf_ConvertToSystemDate(Today) + "' ")
                    ViewState("Unionquery") = ViewState("Unionquery").ToString _
                        .Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" + gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) + "' AND '" + gf_ConvertToSystemDate(Today) + "' ") _
                        .Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND  T.slip_date BETWEEN '" + gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) + "' AND '" + gf_ConvertToSystemDate(Today) + "' ")
                End If

                'Get All Month in Range
                Dim CommonTable As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), System.Data.SqlClient.SqlConnection), ViewState("Unionquery"))
                ' i indexes the month rows, which are also the point indexes in both series.
                Dim i As Integer
                ' If the stored Charge query were Nothing, dr_Project would stay Nothing and the
                ' Read below would throw into the Catch.
                If Not ViewState("FullQuery_Charge") Is Nothing Then
                    dr_Project = sqlNative.ExecuteSqlReader(ViewState("FullQuery_Charge"))
                End If

                'Create Series from common dates
                For i = 0 To CommonTable.Rows.Count - 1
                    ' Each series gets one zero point per month, in the order of the union query's
                    ' rows. A month's row index is then its point index in both series, and months
                    ' with no data show as zero.
                    BillSeries.Points.AddXY(CommonTable.Rows(i).Item("MyMonthName"), 0)
                    NonBillSeries.Points.AddXY(CommonTable.Rows(i).Item("MyMonthName"), 0)

                Next
                Dim intFound As Integer
                Do While dr_Project.Read
                    ' This finds the month's row in CommonTable to get its point index. If the
                    ' reader returns a month that the union query did not, Select(...)(0) throws
                    ' and the build ends before any series reaches the chart.
                    intFound = CommonTable.Rows.IndexOf(CommonTable.Select("MyMonthName='" & dr_Project.Item("MyMonthName") & "'")(0))

                    ' The Y value is the EFFICIENCY column, and the tooltip shows it with a "%"
                    ' suffix.
                    BillSeries.Points(intFound).SetValueY(dr_Project.Item("EFFICIENCY"))
                    BillSeries.Points(intFound).ToolTip = dr_Project.Item("EFFICIENCY").ToString & "%"
                Loop
                ' The Charge reader is closed before the No Charge query runs. The Finally block
                ' closes it again, which a SqlDataReader allows.
                dr_Project.Close()

                If Not ViewState("FullQuery_NoCharge") Is Nothing Then
                    dr_Office = sqlNative.ExecuteSqlReader(ViewState("FullQuery_NoCharge"))
                End If
                ' No Charge rows are matched to months the same way as the Charge rows, by
                ' MyMonthName.
                Do While dr_Office.Read
                    intFound = CommonTable.Rows.IndexOf(CommonTable.Select("MyMonthName='" & dr_Office.Item("MyMonthName") & "'")(0))

                    NonBillSeries.Points(intFound).SetValueY(dr_Office.Item("EFFICIENCY"))
                    NonBillSeries.Points(intFound).ToolTip = dr_Office.Item("EFFICIENCY").ToString & "%"
                Loop
                dr_Office.Close()

                ' The series are added only after both readers finish, so a failed lookup leaves
                ' the chart without series rather than half filled.
                Realization_Chart.Series.Add(BillSeries)
                Realization_Chart.Series.Add(NonBillSeries)

                ' The Y axis is fixed at 100, so any value above 100 is cut off at the top.
                ' "chartArea" must match the chart area name declared on the chart control.
                Realization_Chart.ChartAreas("chartArea").AxisY.Maximum = 100
                Realization_Chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                Realization_Chart.ChartAreas("chartArea").AxisY.Title = "% Efficiency"
                Realization_Chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
            End If

        Catch ex As Exception

        Finally
            ' Clearing f_dt drops the shared field's reference to the definition table whether the
            ' build succeeded or not.
            f_dt = Nothing
            If dr_Project IsNot Nothing Then
                dr_Project.Close()
            End If
            If dr_Office IsNot Nothing Then
                dr_Office.Close()
            End If
        End Try

    End Function

End Class
End Namespace
