' Builds the profitability chart on the dashboard from three SQL queries stored as series rows of
' one chart definition: gross per month, cost per month, and a union query that yields the list of
' months. On first load the definition rows are cached in ViewState, and every request copies the
' three queries out of that cache before editing them. When filters apply, extra conditions are
' spliced into each query by text replacement on its WHERE keyword; otherwise a default one-year
' range is spliced in. The month list sets the x positions, the gross and cost readers fill in
' their months, and profit is computed per month as gross minus cost.
Option Explicit On

Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace ArchiOffice
Partial Public Class Dashboard : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Must run on every request, postbacks included, because the series are rebuilt from the
    ''' cached query text each time; any exception leaves the chart without series and is swallowed.
    ''' </summary>
    Private Function fp_BuildProfitabilityChart()

        ' Reader over the gross query, held outside the Try so Finally can close it if reading
        ' fails.
        Dim rdr As SqlClient.SqlDataReader = Nothing
        ' Position of a month in the union result, shared by all three series so their points line
        ' up.
        Dim monthIndex As Integer
        Dim rdr1 As SqlClient.SqlDataReader = Nothing

        Try

            If Not Page.IsPostBack Then

                'Load Chart filters
                f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label" & _
                        " from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id" & _
                        " WHERE chart.chart_id='969EA518-5D3C-4FC1-AAF7-629D435A1206'" & _
                        " ORDER By chart_name ASC;"
                ' The definition rows are expected to include one row per series_label: Gross,
                ' Cost and UnionQuery.
                f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), f_sql)
                ' Cached so later postbacks can read the base queries without querying the chart
                ' tables again.
                ViewState.Item("dt_Profit") = f_dt

                'load fiter data
                fp_LoadFilterData("969EA518-5D3C-4FC1-AAF7-629D435A1206")

            End If

            ' Without cached definition rows nothing is drawn and the chart keeps whatever series
            ' it has.
            If ViewState.Item("dt_Profit") IsNot Nothing AndAlso CType(ViewState("dt_Profit"), DataTable).Rows.Count > 0 Then

                Dim Gross As New DataVisualization.Charting.Series
                Dim Cost As New DataVisualization.Charting.Series
                Dim Profitability As New DataVisualization.Charting.Series

                'setup chart style
                Gross.LegendText = "Gross"

                Gross.ChartType = DataVisualization.Charting.SeriesChartType.Column
                Gross.Color = Drawing.ColorTranslator.FromHtml("#2F9143")
                Gross.BackSecondaryColor = Drawing.ColorTranslator.FromHtml("#96C440")
                Gross.BackGradientStyle = DataVisualization.Charting.GradientStyle.TopBottom
                Cost.LegendText = "Cost"
                Cost.Color = Drawing.Color.Red
                Cost.ChartType = DataVisualization.Charting.SeriesChartType.Column
                Profitability.LegendText = "Profit"

                Profitability.Color = Drawing.ColorTranslator.FromHtml("#3D89C8")
                Profitability.ChartType = DataVisualization.Charting.SeriesChartType.Line
                Profitability.BorderWidth = 5

                ' ItemArray(2) is series_sql_query, the third column of the select list, so the
                ' column order in the cached query must not change. Each line copies the base
                ' query fresh from the cached table, so filters from an earlier request never pile
                ' up.
                ViewState.Item("FullQueryGross") = CType(ViewState("dt_Profit"), DataTable).Select("series_label='Gross'")(0).ItemArray(2).ToString
                ViewState.Item("FullQueryCost") = CType(ViewState("dt_Profit"), DataTable).Select("series_label='Cost'")(0).ItemArray(2).ToString
                ViewState.Item("Unionquery") = CType(ViewState("dt_Profit"), DataTable).Select("series_label='UnionQuery'")(0).ItemArray(2).ToString

                ' AndAlso binds tighter than OrElse, so filters apply when the save button caused
                ' this postback or when filters were saved earlier.
                If Not Request(postEventSourceID) Is Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters") OrElse CBool(ViewState.Item("DashBoard_HasFiltersSaved")) Then

                    'Add chart control filters
                    If ChartsDateRange.FromDate IsNot Nothing AndAlso ChartsDateRange.ToDate IsNot Nothing Then
                        If ChartsDateRange.FromDate.Value.ToString <> "" AndAlso ChartsDateRange.ToDate.Value.ToString <> "" Then
                            ' Replace acts on every occurrence of WHERE, so a gross or cost query
                            ' with subqueries gets the range in each of them.
                            ViewState.Item("FullQueryGross") = ViewState.Item("FullQueryGross").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                            ViewState.Item("FullQueryCost") = ViewState.Item("FullQueryCost").ToString.Replace("WHERE", "WHERE TE.slip_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                            ' The union query is matched on its exact client prefixes, which
                            ' differ in spacing (two spaces after the first WHERE, one after the
                            ' second), so the invoice range lands in one part and the slip range
                            ' in the other.
                            ViewState.Item("Unionquery") = ViewState.Item("Unionquery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "'  AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND  TE.slip_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND ")
                        End If
                    End If

                    If chkExcludeCM.Checked Then

                        ' Compares unpadded month-year text, for example month 4 becomes '4-'
                        ' followed by the year, matching what CONVERT of MONTH and YEAR produces
                        ' in SQL.
                        ViewState.Item("FullQueryGross") = ViewState.Item("FullQueryGross").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                        ViewState.Item("FullQueryCost") = ViewState.Item("FullQueryCost").ToString.Replace("WHERE", "WHERE (CONVERT(varchar(100), MONTH(TE.slip_date))+'-'+  Convert(varchar(100),YEAR(TE.slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "') AND  ")
                        ViewState.Item("Unionquery") = ViewState.Item("Unionquery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")

                    End If

                    ''Begin Add Principal and Department Filters to Query
                    If Me.chkPrincipal.SelectedItem IsNot Nothing Then

                        ' Builds a comma-separated IN list from the selected items, doubling
                        ' embedded quotes: values A and O'B give 'A','O''B'.
                        Dim m_principal As String = ""

                        For Each itm As Object In chkPrincipal.Items
                            If itm.Selected Then
                                If m_principal = "" Then
                                    m_principal = m_principal + "'" & Replace(CStr(itm.Value), "'", "''") & "'"
                                Else
                                    m_principal = m_principal + ",'" & Replace(CStr(itm.Value), "'", "''") & "'"
                                End If
                            End If
                        Next

                        ' Each later Replace inserts its condition right after WHERE, so
                        ' conditions added last appear first in the final clause.
                        ViewState.Item("FullQueryGross") = ViewState.Item("FullQueryGross").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" & m_principal & " ) AND ")
                        ViewState.Item("FullQueryCost") = ViewState.Item("FullQueryCost").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" & m_principal & " ) AND ")
                        ViewState.Item("Unionquery") = ViewState.Item("Unionquery").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" & m_principal & " ) AND ")

                    End If

                    ' Unlike the principal list, this list is built from the items' display text,
                    ' matched against P.department.
                    If Me.chkDepartment.SelectedItem IsNot Nothing Then

                        Dim mdepartment As String = ""

                        For Each itm As Object In chkDepartment.Items
                            If itm.Selected Then
                                If mdepartment = "" Then
                                    mdepartment = mdepartment + "'" & Replace(CStr(itm.text), "'", "''") & "'"
                                Else
                                    mdepartment = mdepartment + ",'" & Replace(CStr(itm.text), "'", "''") & "'"
                                End If
                            End If
                        Next
                        ViewState.Item("FullQueryGross") = ViewState.Item("FullQueryGross").ToString.Replace("WHERE", "WHERE  P.department  IN(" & mdepartment & " ) AND ")
                        ViewState.Item("FullQueryCost") = ViewState.Item("FullQueryCost").ToString.Replace("WHERE", "WHERE  P.department  IN(" & mdepartment & " ) AND ")
                        ViewState.Item("Unionquery") = ViewState.Item("Unionquery").ToString.Replace("WHERE", "WHERE  P.department  IN(" & mdepartment & " ) AND ")

                    End If

                    ' Swaps WHERE for a join on the current user's project memberships plus an
                    ' Active status test, so only projects the user belongs to are counted.
                    If Me.chkActiveProjects.Checked Then
                        ViewState.Item("FullQueryGross") = ViewState.Item("FullQueryGross").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "'" & _
                                                       " AND PM.Project_ID=P.Project_ID " & _
                                                       " WHERE P.Status = 'Active' AND ")
                        ViewState.Item("FullQueryCost") = ViewState.Item("FullQueryCost").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "'" & _
                                                       " AND PM.Project_ID=P.Project_ID " & _
                                                       " WHERE P.Status = 'Active' AND ")
                        ViewState.Item("Unionquery") = ViewState.Item("Unionquery").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "'" & _
                                                       " AND PM.Project_ID=P.Project_ID " & _
                                                       " WHERE P.Status = 'Active' AND ")
                    End If
                    ''End Add Principal and Department Filters to Query


                    Gross.Points.Clear()
                    ' The series are new objects, so clearing their points only matters for the
                    ' chart's own series, which are removed next to prevent duplicates when the
                    ' new ones are added.
                    Cost.Points.Clear()
                    Profitability.Points.Clear()

                    Profitability_Chart.Series.Clear()

                Else

                    ' The default range runs from one year ago to today.
                    ViewState.Item("FullQueryGross") = ViewState.Item("FullQueryGross").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")

                    ' Same default range for the cost query, keyed on slip date instead of invoice
                    ' date.
                    ViewState.Item("FullQueryCost") = ViewState.Item("FullQueryCost").ToString.Replace("WHERE", "WHERE TE.slip_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")

                    ' Uses the same exact prefixes as the filtered branch, so the union query must
                    ' keep that spacing for the default range to take effect.
                    ViewState.Item("Unionquery") = ViewState.Item("Unionquery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND ")

                End If

                ' One row per month the union query returns; its row order fixes the order of x
                ' positions in all three series.
                Dim dt1 As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), ViewState("Unionquery"))
                For i = 0 To dt1.Rows.Count - 1


                    ' Every month starts at zero, so a month with no invoices or no costs still
                    ' shows a point and profit stays defined.
                    Gross.Points.AddXY(dt1.Rows(i).Item("MyMonthName"), New Object() {0})
                    Cost.Points.AddXY(dt1.Rows(i).Item("MyMonthName"), New Object() {0})
                    Profitability.Points.AddXY(dt1.Rows(i).Item("MyMonthName"), New Object() {0})


                Next

                'Bind Invoice Values
                rdr = sqlNative.ExecuteSqlReader(ViewState("FullQueryGross"))
                While rdr.Read
                    ' Each month returned by the gross query must also be in the union result,
                    ' because Select(...)(0) needs a match to find the index.
                    monthIndex = dt1.Rows.IndexOf(dt1.Select("MyMonthName='" & rdr("MyMonthName") & "'")(0))
                    Gross.Points.Item(monthIndex).SetValueY(New Object() {rdr.Item("MyRevenue")})
                    ' The tooltip shows the revenue in currency format with two decimals.
                    Gross.Points(monthIndex).ToolTip = AOCulture.gf_ApplyCurrencyFormat(rdr.Item("MyRevenue"), 2)
                End While
                rdr.Close()

                'Bind Timeexpense Values
                rdr1 = sqlNative.ExecuteSqlReader(ViewState("FullQueryCost"))
                ' Cost values are matched to months the same way as gross values.
                While rdr1.Read
                    monthIndex = dt1.Rows.IndexOf(dt1.Select("MyMonthName='" & rdr1("MyMonthName") & "'")(0))

                    Cost.Points.Item(monthIndex).SetValueY(New Object() {rdr1.Item("TOTALCOST")})
                    ' Appending an empty string turns a null TOTALCOST into text before
                    ' formatting.
                    Cost.Points(monthIndex).ToolTip = AOCulture.gf_ApplyCurrencyFormat(rdr1.Item("TOTALCOST") & "", 2)

                End While
                rdr1.Close()

                'Difference of cost and gross
                For j = 0 To dt1.Rows.Count - 1
                    ' Profit uses the values already placed in the gross and cost series, so both
                    ' readers must finish first: gross 5000 and cost 3200 for a month give 1800.
                    Profitability.Points.Item(j).SetValueY(New Object() {Gross.Points(j).YValues(0) - Cost.Points(j).YValues(0)})
                    Profitability.Points(j).ToolTip = AOCulture.gf_ApplyCurrencyFormat(Gross.Points(j).YValues(0) - Cost.Points(j).YValues(0), 2)
                Next

                ' A line needs two points to show, so a single month is drawn as a column with no
                ' border instead.
                If dt1.Rows.Count = 1 Then
                    Profitability.ChartType = DataVisualization.Charting.SeriesChartType.Column
                    Profitability.BorderWidth = 0
                End If

                'add the series to the chart control
                Profitability_Chart.Series.Add(Gross)
                ' Series are added in the order gross, cost, profit, which sets their legend
                ' order.
                Profitability_Chart.Series.Add(Cost)
                Profitability_Chart.Series.Add(Profitability)

                Profitability_Chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                ' The y-axis title takes its currency symbol from the culture helper, so it
                ' follows the same currency formatting as the tooltips.
                Profitability_Chart.ChartAreas("chartArea").AxisY.Title = AOCulture.gf_getCurrencySymbol & " Amount"
                Profitability_Chart.ChartAreas.Item("chartArea").AxisX.MajorGrid.Enabled = False


                f_dt = Nothing


            End If
        Catch ex As Exception
            'do NOT interupt user experience, no logging needed, life goes on
        Finally

            ' Runs on success and failure alike, so readers left open by an exception mid-read are
            ' closed here.
            f_dt = Nothing
            If rdr IsNot Nothing Then
                rdr.Close()
            End If

            If rdr1 IsNot Nothing Then
                rdr1.Close()
            End If
        End Try
    End Function

End Class
End Namespace
