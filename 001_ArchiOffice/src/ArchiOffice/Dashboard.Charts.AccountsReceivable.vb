Imports System.Data.SqlClient
Imports System.Web.UI

Imports System.Drawing
Imports System.Web.UI.DataVisualization.Charting
Imports System.Collections

Imports ElriTec.modFormat



Namespace ArchiOffice
Partial Public Class Dashboard

    Inherits System.Web.UI.Page
#Region "Methods"
    Private Function fp_BuildAccountsReceivableChart()

        ' The four readers are declared outside Try so that Finally can close any reader still
        ' open when an exception interrupts the reads.
        Dim drCurrent, dr31_60, dr61_90, drOver90 As SqlDataReader


        Dim f_AR_Filter As String
        ' Setting the readers to Nothing lets the IsNot Nothing checks in Finally skip readers
        ' that were never opened.
        drCurrent = Nothing
        dr31_60 = Nothing
        dr61_90 = Nothing
        drOver90 = Nothing
        Try
            ' One row per series of the fixed chart. The columns are chart_id, chart_name,
            ' series_sql_query and series_label, so ItemArray(2) below is the series' SQL text.
            f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id " _
                & "WHERE chart.chart_id='3B3B98B5-875A-40C0-8699-CFB5E29BA0A7' " _
                & "ORDER By chart_name ASC;"
            f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)
            Dim dtAR As DataTable = f_dt
            ' These steps run only on the first request, before the filter controls are read
            ' further down. On postbacks the table is still re-read from the database above.
            If Not Page.IsPostBack Then
                ViewState("dt_AR") = f_dt
                'initialize filter
                fp_LoadFilterData("3B3B98B5-875A-40C0-8699-CFB5E29BA0A7") 'should load AR filter
            End If
            ' With no series rows, Exit Try jumps to Finally and the chart gets no series.
            If dtAR Is Nothing OrElse dtAR.Rows.Count = 0 Then Exit Try
            ' Because of As New, each of the four variables gets its own Series instance.
            Dim Series0_30, SeriesOver90, Series31_60, Series61_90 As New Series
            ' The total's filter starts as a bare "WHERE" so the same Replace pattern used on the
            ' series SQL can grow it. If nothing is added, it is turned into a full clause further
            ' down.
            f_AR_Filter = "WHERE"
            Series0_30.LegendText = "0-30"
            Series0_30.Color = ColorTranslator.FromHtml("#2F9143")
            Series0_30.ChartType = SeriesChartType.StackedColumn
            Series0_30.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
            Series0_30.BackGradientStyle = GradientStyle.TopBottom

            Series31_60.LegendText = "31-60"
            Series31_60.Color = ColorTranslator.FromHtml("#3D89C8")
            Series31_60.ChartType = SeriesChartType.StackedColumn
            Series31_60.BackSecondaryColor = ColorTranslator.FromHtml("#28AAE6")
            Series31_60.BackGradientStyle = GradientStyle.TopBottom


            Series61_90.LegendText = "61-90"
            Series61_90.Color = ColorTranslator.FromHtml("#E46E17")
            Series61_90.ChartType = SeriesChartType.StackedColumn
            Series61_90.BackSecondaryColor = Color.SandyBrown
            Series61_90.BackGradientStyle = GradientStyle.TopBottom

            SeriesOver90.LegendText = ">90"
            SeriesOver90.Color = ColorTranslator.FromHtml("#EF3124")
            SeriesOver90.ChartType = SeriesChartType.StackedColumn
            SeriesOver90.BorderWidth = 5

            ' Each bucket's SQL is looked up by its series_label. If a label has no row, (0)
            ' throws, the empty Catch swallows it, and the chart is left without series.
            ViewState("Current") = dtAR.Select("series_label='Current'")(0).ItemArray(2).ToString
            ViewState("31-60") = dtAR.Select("series_label='31-60'")(0).ItemArray(2).ToString
            ViewState("61-90") = dtAR.Select("series_label='61-90'")(0).ItemArray(2).ToString
            ViewState(">90") = dtAR.Select("series_label='>90'")(0).ItemArray(2).ToString

            ' Filters apply when this postback came from btnSaveFilters or when saved filters are
            ' flagged in ViewState. Otherwise only the default one-year range is applied.
            If (Not Request(postEventSourceID) Is Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("DashBoard_HasFiltersSaved")) Then

                ' Both ends of the range must be present and non-empty. Each date is written as
                ' MM/dd/yyyy text, e.g. 25 Dec in the user's dd/MM/yyyy becomes '12/25/2013' in
                ' the SQL.
                If ChartsDateRange.FromDate IsNot Nothing AndAlso ChartsDateRange.ToDate IsNot Nothing AndAlso ChartsDateRange.FromDate.Value.ToString <> "" AndAlso ChartsDateRange.ToDate.Value.ToString <> "" Then
                    ' Replace swaps every "WHERE" in the text. So "... WHERE x=1" becomes "...
                    ' WHERE I.invoice_date BETWEEN 'a' AND 'b' AND x=1". Each later filter is
                    ' inserted the same way and so ends up ahead of the earlier ones.
                    ViewState("Current") = ViewState("Current").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                    ViewState("31-60") = ViewState("31-60").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                    ViewState("61-90") = ViewState("61-90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                    ViewState(">90") = ViewState(">90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                    f_AR_Filter = f_AR_Filter.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                End If
                If chkExcludeCM.Checked Then
                    ' SQL builds the month and year without zero padding (month 3 gives "3-").
                    ' This matches Date.Now.Month & "-" & Date.Now.Year, so the current month's
                    ' invoices are excluded.
                    ViewState("Current") = ViewState("Current").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")
                    ViewState("31-60") = ViewState("31-60").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")
                    ViewState("61-90") = ViewState("61-90").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")
                    ViewState(">90") = ViewState(">90").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")

                    f_AR_Filter = f_AR_Filter.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")
                End If
                ' SelectedItem is not Nothing only when at least one box is checked, so the list
                ' built here is never empty. Two values a and O'b give 'a','O''b', with single
                ' quotes doubled.
                If chkPrincipal.SelectedItem IsNot Nothing Then
                    Dim principalString As String = ""
                    For Each item In chkPrincipal.Items
                        If item.Selected Then
                            If principalString = "" Then
                                principalString += "'" & Replace(CStr(item.Value), "'", "''") & "'"
                            Else
                                principalString += ",'" & Replace(CStr(item.Value), "'", "''") & "'"
                            End If
                        End If
                    Next

                    ViewState("Current") = ViewState("Current").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" & principalString & " ) AND ")
                    ViewState("31-60") = ViewState("31-60").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" & principalString & " ) AND ")
                    ViewState("61-90") = ViewState("61-90").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" & principalString & " ) AND ")
                    ViewState(">90") = ViewState(">90").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" & principalString & " ) AND ")
                    f_AR_Filter = f_AR_Filter.Replace("WHERE", "left join project p on p.project_id=i.project_id " & "WHERE  p.principle_id  IN(" & principalString & " ) AND ")
                End If

                If chkDepartment.SelectedItem IsNot Nothing Then
                    Dim departmentString As String = ""
                    For Each item In chkDepartment.Items
                        If item.Selected Then
                            If departmentString = "" Then
                                ' Departments are matched on the item's text, not its value.
                                departmentString += "'" & Replace(CStr(item.text), "'", "''") & "'"
                            Else
                                departmentString += ",'" & Replace(CStr(item.text), "'", "''") & "'"
                            End If
                        End If
                    Next

                    ViewState("Current") = ViewState("Current").ToString.Replace("WHERE", "WHERE  P.department  IN(" & departmentString & " ) AND ")
                    ViewState("31-60") = ViewState("31-60").ToString.Replace("WHERE", "WHERE  P.department  IN(" & departmentString & " ) AND ")
                    ViewState("61-90") = ViewState("61-90").ToString.Replace("WHERE", "WHERE  P.department  IN(" & departmentString & " ) AND ")
                    ViewState(">90") = ViewState(">90").ToString.Replace("WHERE", "WHERE  P.department  IN(" & departmentString & " ) AND ")
                    ' When the principal filter already added the project join, only the condition
                    ' is inserted.
                    If chkPrincipal.SelectedItem IsNot Nothing Then
                        f_AR_Filter = f_AR_Filter.Replace("WHERE", "WHERE  P.department  IN(" & departmentString & " ) AND ")
                    Else
                        f_AR_Filter = f_AR_Filter.Replace("WHERE", " left join project p on p.project_id=i.project_id " & "WHERE  P.department  IN(" & departmentString & " ) AND ")
                    End If
                End If


                If chkActiveProjects.Checked Then
                    ' Only active projects of which the session's user is a member are kept. The
                    ' join names alias P, so the bucket SQL must already expose the project as P.
                    ViewState("Current") = ViewState("Current").ToString.Replace("WHERE", "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                    ViewState("31-60") = ViewState("31-60").ToString.Replace("WHERE", "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                    ViewState("61-90") = ViewState("61-90").ToString.Replace("WHERE", "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                    ViewState(">90") = ViewState(">90").ToString.Replace("WHERE", "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                    ' The left join to project is added only when neither the principal nor the
                    ' department filter added it.
                    f_AR_Filter = f_AR_Filter.Replace("WHERE", If(chkPrincipal.SelectedItem IsNot Nothing OrElse chkDepartment.SelectedItem IsNot Nothing, "", " left join project p on p.project_id=i.project_id ") & "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                End If
                Series0_30.Points.Clear()
                Series31_60.Points.Clear()
                Series61_90.Points.Clear()
                SeriesOver90.Points.Clear()
                ' Clearing drops series the chart already holds, so the four added below are not
                ' appended to them.
                AR_Chart.Series.Clear()
            Else

                ' With no saved filters, every bucket and the total cover one year back from today
                ' through today.
                ViewState("Current") = ViewState("Current").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")
                ViewState("31-60") = ViewState("31-60").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")
                ViewState("61-90") = ViewState("61-90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")
                ViewState(">90") = ViewState(">90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")
                f_AR_Filter = f_AR_Filter.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")
            End If

            ' Every series gets the same four X labels with zero values, so the stacked columns
            ' share categories. Each series then fills only the point at its own index (0 to 3),
            ' giving one coloured segment per column.
            Dim bucketLabels As New ArrayList()
            bucketLabels.Add("0-30")
            bucketLabels.Add("31-60")
            bucketLabels.Add("61-90")
            bucketLabels.Add(">90")

            Dim i As Integer
            For i = 0 To bucketLabels.Count - 1
                Series0_30.Points.AddXY(bucketLabels(i), 0)
                Series31_60.Points.AddXY(bucketLabels(i), 0)
                Series61_90.Points.AddXY(bucketLabels(i), 0)
                SeriesOver90.Points.AddXY(bucketLabels(i), 0)

            Next

            ' DataReader
            drCurrent = sqlNative.ExecuteSqlReader(ViewState("Current"))
            ' The "Current" query feeds the "0-30" series. If it returns several rows, each
            ' overwrites the point, so the last row's TOTAL stands. The tooltip shows the amount
            ' in the firm's currency format.
            While drCurrent.Read
                Series0_30.Points(0).SetValueY(drCurrent.Item("TOTAL"))
                Series0_30.Points(0).ToolTip = AOCulture.gf_ApplyCurrencyFormat(drCurrent.Item("TOTAL"), 2)
            End While
            ' Each reader is closed before the next query runs. Closing it again in Finally does
            ' nothing.
            drCurrent.Close()


            dr31_60 = sqlNative.ExecuteSqlReader(ViewState("31-60"))
            While dr31_60.Read
                Series31_60.Points(1).SetValueY(dr31_60.Item("TOTAL"))
                Series31_60.Points(1).ToolTip = AOCulture.gf_ApplyCurrencyFormat(dr31_60.Item("TOTAL"), 2)
            End While
            dr31_60.Close()

            dr61_90 = sqlNative.ExecuteSqlReader(ViewState("61-90"))
            While dr61_90.Read
                Series61_90.Points(2).SetValueY(dr61_90.Item("TOTAL"))
                Series61_90.Points(2).ToolTip = AOCulture.gf_ApplyCurrencyFormat(dr61_90.Item("TOTAL"), 2)
            End While
            dr61_90.Close()

            drOver90 = sqlNative.ExecuteSqlReader(ViewState(">90"))
            While drOver90.Read
                SeriesOver90.Points(3).SetValueY(drOver90.Item("TOTAL"))
                SeriesOver90.Points(3).ToolTip = AOCulture.gf_ApplyCurrencyFormat(drOver90.Item("TOTAL"), 2)
            End While
            drOver90.Close()

            'Add all the series in sequence, It is necessary
            AR_Chart.Series.Add(Series0_30)
            ' The series are added in bucket order, matching the point index each one filled.
            AR_Chart.Series.Add(Series31_60)
            AR_Chart.Series.Add(Series61_90)
            AR_Chart.Series.Add(SeriesOver90)
            ' A filter left at "WHERE" means no condition was added. Otherwise the filter ends
            ' with "AND ", and appending flag_finalized=1 completes it, e.g. "WHERE I.invoice_date
            ' BETWEEN 'a' AND 'b' AND   flag_finalized=1".
            If f_AR_Filter = "WHERE" Then
                f_AR_Filter = "where flag_finalized=1"
            Else
                f_AR_Filter += "  flag_finalized=1"
            End If
            ' The CASE returns 0 instead of NULL when no invoice matches, and the sum is rounded
            ' to 2 decimals.
            Dim arTotal As String = mdlData.gf_ExecuteQueryScalar("SELECT CASE WHEN ROUND(SUM(invoice_remaining),2) IS NULL THEN 0 ELSE ROUND(SUM(invoice_remaining),2) END AS TOTAL FROM invoice I  " & f_AR_Filter, Session("cnGlobal"))
            ' Any result that is not numeric is shown as 0 rather than as raw text.
            If Not IsNumeric(arTotal) Then arTotal = "0"
            ' Under the US defaults, 1234.5 gives "$1,234.50". The text is parsed in the server
            ' culture first, then in the firm's culture.
            arTotal = AOCulture.gf_ApplyCurrencyFormat(arTotal, 2)

            AR_Chart.ChartAreas("chartArea").AxisX.Title = "Total Receivables: " & arTotal
            ' The Y axis title uses the firm's currency symbol, e.g. "$ Invoiced".
            AR_Chart.ChartAreas("chartArea").AxisY.Title = AOCulture.gf_getCurrencySymbol() & " Invoiced"
            AR_Chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
        Catch ex As Exception

        Finally
            ' Reached on success, on failure and on Exit Try. Any reader left open by an exception
            ' is closed here.
            f_dt = Nothing
            If drCurrent IsNot Nothing Then drCurrent.Close()
            If dr31_60 IsNot Nothing Then dr31_60.Close()
            If dr61_90 IsNot Nothing Then dr61_90.Close()
            If drOver90 IsNot Nothing Then drOver90.Close()
        End Try
    End Function

#End Region
End Class
End Namespace
