' Builds the dashboard's monthly hours column chart and provides a shared look for charts. On the
' first page load, the SQL text for the month axis and for each series is read from the chart
' definition tables, cached in Session, and reused on later postbacks. Each active filter is
' merged into all four queries by rewriting their WHERE keyword. The month query then lays out
' zero-valued points, which the Charge, No Charge and Internal readers overwrite by month name. If
' no cached definition exists, nothing is drawn.
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page

#Region "FUNCTIONS"

    Private Function fp_BuildHoursChart()
        Dim rsQuery As SqlClient.SqlDataReader = Nothing
        Try
            ' Non-enterprise flavors leave the chart untouched and return 0. The comparison
            ' ignores case because of ToUpper.
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper <> "ENTERPRISE" Then Return 0

            'MONTHLY HRS
            If Page.IsPostBack = False Then
                ' Returns one row per series of this chart. Column index 2 of each row is
                ' series_sql_query, which the lookups below read.
                f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id WHERE chart.chart_id='8f517a2f-664d-493f-8126-39b14deeb9be' ORDER By chart_name ASC;"

                f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), f_sql)
                ' Cached so that postbacks reuse the query text without re-reading the definition
                ' tables.
                Session("dt_HRs") = f_dt
                fp_LoadFilterData("8f517a2f-664d-493f-8126-39b14deeb9be")
            End If
            ' Exit Try skips drawing but still runs Finally.
            If (Session("dt_HRs") Is Nothing) OrElse DirectCast(Session("dt_HRs"), System.Data.DataTable).Rows.Count = 0 Then Exit Try
            f_dt = Session("dt_HRs")

            Dim count As Integer

            Dim Series_Charge As New Series()
            Dim Series_NoCharge As New Series()
            Dim Series_Internal As New Series()

            Dim hrs_sql As String
            Dim hrs_sql_charge As String
            Dim hrs_sql_nocharge As String
            Dim hrs_sql_internal As String
            Dim Join_WHERE As String

            Series_Charge.LegendText = "Charge"
            Series_Charge.ChartType = SeriesChartType.Column

            Series_Charge.Color = ColorTranslator.FromHtml("#2F9143")
            Series_Charge.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
            Series_Charge.BackGradientStyle = GradientStyle.TopBottom

            Series_NoCharge.LegendText = "No Charge"
            Series_NoCharge.Color = Color.Red
            Series_NoCharge.ChartType = SeriesChartType.Column

            Series_Internal.LegendText = "Internal"
            Series_Internal.ChartType = SeriesChartType.Column
            Series_Internal.Color = ColorTranslator.FromHtml("#3D89C8")
            Series_Internal.BackSecondaryColor = ColorTranslator.FromHtml("#28AAE6")
            Series_Internal.BackGradientStyle = GradientStyle.TopBottom

            ' If any of the four labels is missing, Select returns an empty array and (0) throws.
            ' The empty Catch then absorbs it, so the chart ends up with no series.
            hrs_sql = f_dt.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString

            hrs_sql_charge = f_dt.Select("series_label='Charge'")(0).ItemArray(2).ToString

            hrs_sql_nocharge = f_dt.Select("series_label='No Charge'")(0).ItemArray(2).ToString

            hrs_sql_internal = f_dt.Select("series_label='Internal'")(0).ItemArray(2).ToString

            ' Every filter works by replacing every case-sensitive "WHERE" in each query with
            ' "WHERE <condition> AND". A stored query without an uppercase WHERE therefore
            ' receives no filters. String.Replace makes a single pass, so the WHERE inside the
            ' replacement is not expanded again.
            Join_WHERE = "WHERE"

            ' Explicit filters apply only when the postback came from btnSaveFilters or a
            ' saved-filter flag is in ViewState. Otherwise the default one-year window below
            ' applies.
            If (Request(postEventSourceID) IsNot Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("DashBoard_HasFiltersSaved")) Then
                'FILTER BY DATES
                If ChartsDateRange.FromDate IsNot Nothing AndAlso ChartsDateRange.ToDate IsNot Nothing Then
                    If ChartsDateRange.FromDate.Value.ToString <> "" AndAlso ChartsDateRange.ToDate.Value.ToString <> "" Then
                        ' Filters stack because each later Replace puts its condition in front.
                        ' For example, "WHERE x=1" becomes "WHERE TE.Slip_Date BETWEEN 'a' AND 'b'
                        ' AND x=1", and a later staff filter gives "WHERE TE.User_ID IN(...) AND
                        ' TE.Slip_Date ...".
                        Join_WHERE = "WHERE TE.Slip_Date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND "
                        hrs_sql_charge = hrs_sql_charge.Replace("WHERE", Join_WHERE)
                        hrs_sql_nocharge = hrs_sql_nocharge.Replace("WHERE", Join_WHERE)
                        hrs_sql = hrs_sql.Replace("WHERE", Join_WHERE)
                        hrs_sql_internal = hrs_sql_internal.Replace("WHERE", Join_WHERE)
                    End If
                End If
                ''FILTER BY USER PRINCIPAL
                If chkPrincipal.SelectedItem IsNot Nothing Then
                    Dim staffs As String = ""
                    For Each staff In chkPrincipal.Items
                        If staff.Selected Then
                            If staffs = "" Then
                                ' Embedded quotes are doubled so each value stays one SQL literal.
                                ' For example, selected values ab and c'd produce 'ab','c''d'.
                                staffs += "'" & CStr(staff.Value).Replace("'", "''") & "'"
                            Else
                                staffs += ",'" & CStr(staff.Value).Replace("'", "''") & "'"
                            End If
                        End If
                    Next
                    Join_WHERE = "WHERE TE.User_ID " & " IN(" & staffs & " ) AND "
                    hrs_sql = hrs_sql.Replace("WHERE", Join_WHERE)
                    hrs_sql_charge = hrs_sql_charge.Replace("WHERE", Join_WHERE)
                    hrs_sql_nocharge = hrs_sql_nocharge.Replace("WHERE", Join_WHERE)
                    hrs_sql_internal = hrs_sql_internal.Replace("WHERE", Join_WHERE)
                End If

                ''FILTER BY DEPT
                If chkDepartment.SelectedItem IsNot Nothing Then
                    Dim depts As String = ""
                    For Each dept In chkDepartment.Items
                        If dept.Selected Then
                            If depts = "" Then
                                ' Departments are matched by the item's Text, while staff are
                                ' matched by Value.
                                depts += "'" & CStr(dept.text).Replace("'", "''") & "'"
                            Else
                                depts += ",'" & CStr(dept.text).Replace("'", "''") & "'"
                            End If
                        End If
                    Next
                    Join_WHERE = "WHERE" & " " & " P.department" & " " & " IN(" & depts & " ) AND "
                    hrs_sql = hrs_sql.Replace("WHERE", Join_WHERE)
                    hrs_sql_charge = hrs_sql_charge.Replace("WHERE", Join_WHERE)
                    hrs_sql_nocharge = hrs_sql_nocharge.Replace("WHERE", Join_WHERE)
                    hrs_sql_internal = hrs_sql_internal.Replace("WHERE", Join_WHERE)
                End If

                ' The series were created empty above, so these Clear calls remove nothing. The
                ' Series.Clear that follows drops any series already on the chart so the three
                ' added below are not doubled.
                Series_Charge.Points.Clear()
                Series_NoCharge.Points.Clear()
                Series_Internal.Points.Clear()

                chart_Hrs.Series.Clear()
            Else
                ' With no saved filters, only hours from one year before today up to today are
                ' charted.
                Join_WHERE = "WHERE TE.Slip_Date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND "
                hrs_sql = hrs_sql.Replace("WHERE", Join_WHERE)
                hrs_sql_charge = hrs_sql_charge.Replace("WHERE", Join_WHERE)
                hrs_sql_nocharge = hrs_sql_nocharge.Replace("WHERE", Join_WHERE)
                hrs_sql_internal = hrs_sql_internal.Replace("WHERE", Join_WHERE)
            End If

            'ACTIVE PROJECTS FILTER
            If chkActiveProjects.Checked Then
                ' The join is inserted before WHERE. It limits rows to active projects that the
                ' session user is a member of, and it relies on the stored query using the alias P
                ' for the project table.
                Join_WHERE = " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND "
                hrs_sql = hrs_sql.Replace("WHERE", Join_WHERE)
                hrs_sql_charge = hrs_sql_charge.Replace("WHERE", Join_WHERE)
                hrs_sql_nocharge = hrs_sql_nocharge.Replace("WHERE", Join_WHERE)
                hrs_sql_internal = hrs_sql_internal.Replace("WHERE", Join_WHERE)
            End If
            'EXCLUDE CURRENT MONTH
            If chkExcludeCM.Checked Then
                ' The SQL side builds month-year without zero padding, and so does the .NET side.
                ' For March, both produce "3-" followed by the year, so the current month's rows
                ' fail the test and are dropped.
                Join_WHERE = "WHERE CONVERT(varchar(100), MONTH(te.slip_date))+'-'+  Convert(varchar(100),YEAR(te.slip_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND "

                hrs_sql = hrs_sql.Replace("WHERE", Join_WHERE)
                hrs_sql_charge = hrs_sql_charge.Replace("WHERE", Join_WHERE)
                hrs_sql_nocharge = hrs_sql_nocharge.Replace("WHERE", Join_WHERE)
                hrs_sql_internal = hrs_sql_internal.Replace("WHERE", Join_WHERE)
            End If


            ' One row per month label. Its row order fixes the X positions shared by all three
            ' series.
            Dim ld_Data As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), hrs_sql)
            Dim i As Integer

            ' Each series gets a zero point for every month, so the point index equals the row
            ' index in ld_Data. Months with no hours show as 0 rather than as a gap.
            For count = 0 To ld_Data.Rows.Count - 1
                Series_Charge.Points.AddXY(ld_Data.Rows(count)("MyMonthName"), 0)
                Series_NoCharge.Points.AddXY(ld_Data.Rows(count)("MyMonthName"), 0)
                Series_Internal.Points.AddXY(ld_Data.Rows(count)("MyMonthName"), 0)
            Next

            ' The radio list selects which billable series are filled. A series that is not
            ' selected keeps its zero points.
            If rdlCharge.SelectedItem.Text = "Charge" OrElse rdlCharge.SelectedItem.Text = "All" Then
                rsQuery = sqlNative.ExecuteSqlReader(hrs_sql_charge)
                While rsQuery.Read
                    ' Finds the month's row position, which is also its point index. If a month
                    ' returned here is absent from ld_Data, (0) throws and the rest of the chart
                    ' is abandoned.
                    i = ld_Data.Rows.IndexOf(ld_Data.Select("MyMonthName='" & rsQuery("MyMonthName") & "'")(0))
                    Series_Charge.Points(i).SetValueY(rsQuery("Hours"))
                    Series_Charge.Points(i).ToolTip = rsQuery("Hours")
                End While
                ' Closed before rsQuery is reassigned so only one reader is open at a time.
                ' Finally closes whichever reader is left open after an exception.
                rsQuery.Close()
            End If

            If rdlCharge.SelectedItem.Text = "No-charge" OrElse rdlCharge.SelectedItem.Text = "All" Then
                rsQuery = sqlNative.ExecuteSqlReader(hrs_sql_nocharge)
                While rsQuery.Read
                    i = ld_Data.Rows.IndexOf(ld_Data.Select("MyMonthName='" & rsQuery("MyMonthName") & "'")(0))
                    Series_NoCharge.Points(i).SetValueY(rsQuery("Hours"))
                    Series_NoCharge.Points(i).ToolTip = rsQuery("Hours")
                End While
                rsQuery.Close()
            End If


            ' Internal hours are always filled, whatever the radio selection, and are read from
            ' the FEES column.
            rsQuery = sqlNative.ExecuteSqlReader(hrs_sql_internal)
            While rsQuery.Read

                i = ld_Data.Rows.IndexOf(ld_Data.Select("MyMonthName='" & rsQuery("MyMonthName") & "'")(0))
                Series_Internal.Points(i).SetValueY(rsQuery("FEES"))
                Series_Internal.Points(i).ToolTip = rsQuery("FEES")
            End While
            rsQuery.Close()

            chart_Hrs.Series.Add(Series_Charge)
            chart_Hrs.Series.Add(Series_NoCharge)
            chart_Hrs.Series.Add(Series_Internal)

            ' Titles are set on the chart area named "chartArea", so the page's chart must define
            ' an area with that name.
            chart_Hrs.ChartAreas("chartArea").AxisX.Title = "Month/Year"
            chart_Hrs.ChartAreas("chartArea").AxisY.Title = "Hours"
            chart_Hrs.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False


        Catch ex As Exception
        Finally
            ' Covers a reader that is left open when an exception interrupts a read loop.
            If rsQuery IsNot Nothing Then rsQuery.Close()
        End Try

    End Function

    ''' <summary>
    ''' Restyles the chart passed in and its first chart area, switching it to a 3D view with
    ''' semi-transparent area colors.
    ''' </summary>
    Public Sub ApplyChartStyle(ByRef sender As Chart)
        Try

            ' Set Palette
            sender.Palette = ChartColorPalette.BrightPastel
            sender.BackSecondaryColor = Color.White
            sender.BackGradientStyle = GradientStyle.TopBottom

            'Set the borders (optional)
            sender.BorderlineWidth = 2
            ' The alpha argument is omitted here, so the border is fully opaque.
            sender.BorderlineColor = Color.FromArgb(26, 59, 105)

            ' Set Chart area properties
            With sender.ChartAreas(0)

                ' Set background color and shadow
                .BackColor = Color.FromArgb(64, 165, 191, 228)
                ' The leading 64 is alpha, which gives roughly 25% opacity to the border, Y axis
                ' line and grid colors.
                .BorderColor = Color.FromArgb(64, 64, 64, 64)
                .BorderDashStyle = ChartDashStyle.Solid
                .BackSecondaryColor = Color.White
                .ShadowColor = Color.Transparent
                .BackGradientStyle = GradientStyle.TopBottom

                ' Set Area 3D
                .Area3DStyle.Rotation = 10
                ' Rotation, perspective and inclination only take effect because Enable3D is set
                ' below.
                .Area3DStyle.Perspective = 10
                .Area3DStyle.Inclination = 15
                .Area3DStyle.IsRightAngleAxes = False
                .Area3DStyle.WallWidth = 0
                ' With IsClustered off, series are drawn one behind another in depth instead of
                ' side by side.
                .Area3DStyle.IsClustered = False
                .Area3DStyle.Enable3D = True

                'Y Axis
                .AxisY.LineColor = Color.FromArgb(64, 64, 64, 64)
                'x Axis
                .AxisX.MajorGrid.LineColor = Color.Transparent
                ' Only the Y grid stays visible, as blue dashes. The X grid is made transparent
                ' just above.
                .AxisY.MajorGrid.LineColor = Color.FromArgb(64, 64, 64, 255)
                .AxisY.MajorGrid.LineDashStyle = ChartDashStyle.Dash

            End With 'ChartAreas(0)

        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
End Namespace
