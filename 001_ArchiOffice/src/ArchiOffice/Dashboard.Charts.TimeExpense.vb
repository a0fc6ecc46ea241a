' Draws the dashboard's monthly time-and-expense column chart, and only for the Enterprise product
' flavor. The chart's SQL queries are stored as rows of the chart and chart_series tables. They
' are read once on the first page load and cached in Session("dt_TE"), and every later request
' rebuilds the five series from that cache. Conditions from the date range, the principal and
' department lists and the two check boxes are spliced into every query by replacing the keyword
' WHERE. A month-range query fixes the X slots, and each amount query then overwrites the zero
' point of its month.
#Region "Imports"

Option Explicit On

Imports AjaxControlToolkit
Imports System.Math
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports TimeSolveControls.WebServerControls
Imports System.Web.UI.DataVisualization.Charting

#End Region
Namespace ArchiOffice

    Partial Public Class Dashboard
        Inherits System.Web.UI.Page
#Region "Module-Level Variables (only used on this form)"

#End Region

#Region "Controls"

#End Region

#Region "Building Charts"


        ''' <summary>
        ''' Rebuilds chart_time_expense on each call. Any exception is caught and discarded. Series
        ''' are attached to the chart only near the end, so a failure at an earlier step leaves the
        ''' chart without the new series.
        ''' </summary>
        Private Function fp_BuildTimeExpenseChart()
            ' Declared before the Try so that the Finally block can close whichever reader is
            ' still open when a query loop throws.
            Dim myreader As SqlDataReader = Nothing
            Dim myDataReader As SqlDataReader = Nothing

            Try


                ' For any product flavor other than Enterprise the function does nothing. The
                ' stored name is upper-cased first, so differences in letter case do not matter.
                If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "ENTERPRISE" Then

                    ' On the first GET the chart definition rows are read and kept in Session, so
                    ' postbacks reuse the cached queries without reading the chart tables again.
                    ' The same chart id is passed to fp_LoadFilterData to fill the filter
                    ' controls.
                    If Page.IsPostBack = False Then
                        'load filters data
                        f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id WHERE chart.chart_id='281cd783-2a42-4f31-adab-7f29cc6c61ca' ORDER By chart_name ASC;"
                        f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)
                        Session("dt_TE") = f_dt

                        fp_LoadFilterData("281cd783-2a42-4f31-adab-7f29cc6c61ca")

                    End If

                    If Not Session("dt_TE") Is Nothing Then
                        ' An empty definition leaves the Try early. Finally still runs, and
                        ' because both readers are still Nothing, nothing is closed.
                        If DirectCast(Session("dt_TE"), DataTable).Rows.Count = 0 Then Exit Try


                        'load series
                        f_dt = CType(Session("dt_TE"), DataTable)

                        ' New series objects are created on every call. Charge and Internal shade
                        ' from Color to BackSecondaryColor top to bottom, while the other three
                        ' use a flat color.
                        Dim series_Charge As New Series
                        Dim series_NoCharge As New Series
                        Dim series_Internal As New Series

                        Dim series_ReimbExpense As New Series
                        Dim series_NonReimbExpense As New Series

                        series_Charge.LegendText = "Charge"
                        series_Charge.ChartType = SeriesChartType.Column
                        series_Charge.Color = ColorTranslator.FromHtml("#2F9143")
                        series_Charge.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
                        series_Charge.BackGradientStyle = GradientStyle.TopBottom


                        series_NoCharge.LegendText = "No Charge"
                        series_NoCharge.Color = Color.Red
                        series_NoCharge.ChartType = SeriesChartType.Column

                        series_Internal.LegendText = "Internal"
                        series_Internal.ChartType = SeriesChartType.Column
                        series_Internal.Color = ColorTranslator.FromHtml("#3D89C8")
                        series_Internal.BackSecondaryColor = ColorTranslator.FromHtml("#28AAE6")
                        series_Internal.BackGradientStyle = GradientStyle.TopBottom

                        series_ReimbExpense.LegendText = "Reimb"
                        series_ReimbExpense.ChartType = SeriesChartType.Column
                        series_ReimbExpense.Color = ColorTranslator.FromHtml("#00d300")

                        series_NonReimbExpense.LegendText = "Non-Reimb"
                        series_NonReimbExpense.Color = ColorTranslator.FromHtml("#E46E17")
                        series_NonReimbExpense.ChartType = SeriesChartType.Column

                        ' Each query text is column 2 (series_sql_query) of the first definition
                        ' row whose label matches exactly. If a label is missing, Select returns
                        ' an empty array, indexing (0) throws, and the Catch ends the build.
                        ' UnionQuery is the month-range query and must return a MyMonthName
                        ' column.
                        Dim strSqlDateMonthRange = f_dt.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString() 'first value(field select sql)
                        Dim strSqlCharge = f_dt.Select("series_label='Charge'")(0).ItemArray(2).ToString() 'first value(field select sql)
                        Dim strSqlNoCharge = f_dt.Select("series_label='No Charge'")(0).ItemArray(2).ToString() 'first value(field select sql)
                        Dim strSqlReimbExpense = f_dt.Select("series_label='Reimb. - Expenses'")(0).ItemArray(2).ToString() 'first value(field select sql)
                        Dim strSqlNonReimbExpense = f_dt.Select("series_label='Non-Reimb. - Expenses'")(0).ItemArray(2).ToString() 'first value(field select sql)
                        Dim strSqlInternal = f_dt.Select("series_label='Internal'")(0).ItemArray(2).ToString() 'first value(field select sql)

                        ' whereAdded is reused as the replacement text for every filter. Each
                        ' filter replaces every case-sensitive occurrence of WHERE in all six
                        ' queries with "WHERE <condition> AND ", so conditions stack with the
                        ' newest first. For example, after a date filter and then a principal
                        ' filter, "WHERE x" becomes "WHERE TE.User_ID IN(...) AND TE.Slip_Date
                        ' BETWEEN ... AND x". A query with two WHERE clauses gets the condition in
                        ' both.
                        Dim whereAdded As String = "WHERE"
                        Dim includeDateFilter As Boolean = True

                        'this is to load the filter the day we move to this page
                        If Not Request.Item(postEventSourceID) Is Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters") Then
                            ' A postback raised by btnSaveFilters always applies the user's
                            ' filters.
                            includeDateFilter = True
                        Else
                            ' Otherwise the saved-filters flag in ViewState decides. When the flag
                            ' was never set, CType turns Nothing into False. The default one-year
                            ' range is then used, and the principal and department filters are
                            ' skipped as well.
                            If Not CType(ViewState("DashBoard_HasFiltersSaved"), Boolean) Then
                                includeDateFilter = False
                            Else
                                includeDateFilter = True
                            End If
                        End If

                        If includeDateFilter Then
                            ' Date range filter:
                            If ChartsDateRange.FromDate IsNot Nothing AndAlso ChartsDateRange.ToDate IsNot Nothing AndAlso ChartsDateRange.FromDate.Value.ToString <> "" AndAlso ChartsDateRange.ToDate.Value.ToString <> "" Then
                                ' Applied only when both ends of the range are present and
                                ' non-empty. AOCulture turns each date into system-format text,
                                ' and BETWEEN includes both end dates.
                                whereAdded = "WHERE TE.Slip_Date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.FromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(ChartsDateRange.ToDate) & "' AND "

                                strSqlCharge = strSqlCharge.Replace("WHERE", whereAdded)
                                strSqlNoCharge = strSqlNoCharge.Replace("WHERE", whereAdded)
                                strSqlDateMonthRange = strSqlDateMonthRange.Replace("WHERE", whereAdded)
                                strSqlReimbExpense = strSqlReimbExpense.Replace("WHERE", whereAdded)
                                strSqlNonReimbExpense = strSqlNonReimbExpense.Replace("WHERE", whereAdded)
                                strSqlInternal = strSqlInternal.Replace("WHERE", whereAdded)

                            End If

                            'Principal Filter:
                            If Not Me.chkPrincipal.SelectedItem Is Nothing Then
                                ' SelectedItem is non-null only when at least one box is ticked,
                                ' so the list built here always has at least one entry. Each
                                ' selected value is single-quoted with embedded quotes doubled;
                                ' for example, values ab and c'd give 'ab','c''d'.
                                Dim authorized_list As String = ""

                                For Each item In Me.chkPrincipal.Items

                                    If item.Selected Then
                                        If authorized_list = "" Then
                                            authorized_list += "'" & Replace(CStr(item.Value), "'", "''") & "'"
                                        Else
                                            authorized_list += ",'" & Replace(CStr(item.Value), "'", "''") & "'"
                                        End If
                                    End If

                                Next

                                whereAdded = "WHERE TE.User_ID  IN(" & authorized_list & " ) AND "

                                strSqlDateMonthRange = strSqlDateMonthRange.Replace("WHERE", whereAdded)
                                strSqlCharge = strSqlCharge.Replace("WHERE", whereAdded)
                                strSqlNoCharge = strSqlNoCharge.Replace("WHERE", whereAdded)
                                strSqlReimbExpense = strSqlReimbExpense.Replace("WHERE", whereAdded)
                                strSqlNonReimbExpense = strSqlNonReimbExpense.Replace("WHERE", whereAdded)
                                strSqlInternal = strSqlInternal.Replace("WHERE", whereAdded)

                            End If
                            'Department Filter:
                            If Not Me.chkDepartment.SelectedItem Is Nothing Then
                                Dim authorized_list As String = ""

                                For Each item In Me.chkDepartment.Items

                                    If item.Selected Then
                                        If authorized_list = "" Then
                                            ' Departments are matched on the item's display Text
                                            ' against P.department. Principals, by contrast, match
                                            ' the item Value against TE.User_ID.
                                            authorized_list += "'" & Replace(CStr(item.text), "'", "''") & "'"
                                        Else
                                            authorized_list += ",'" & Replace(CStr(item.text), "'", "''") & "'"
                                        End If
                                    End If

                                Next

                                whereAdded = "WHERE  P.department  IN(" & authorized_list & " ) AND "

                                strSqlDateMonthRange = strSqlDateMonthRange.Replace("WHERE", whereAdded)
                                strSqlCharge = strSqlCharge.Replace("WHERE", whereAdded)
                                strSqlNoCharge = strSqlNoCharge.Replace("WHERE", whereAdded)
                                strSqlReimbExpense = strSqlReimbExpense.Replace("WHERE", whereAdded)
                                strSqlNonReimbExpense = strSqlNonReimbExpense.Replace("WHERE", whereAdded)
                                strSqlInternal = strSqlInternal.Replace("WHERE", whereAdded)

                            End If

                            series_Charge.Points.Clear()
                            series_NoCharge.Points.Clear()
                            series_NoCharge.Points.Clear()
                            series_ReimbExpense.Points.Clear()
                            series_NonReimbExpense.Points.Clear()
                            series_Internal.Points.Clear()

                            ' The chart's series collection is emptied only on this branch, before
                            ' the five new series are added at the end.
                            chart_time_expense.Series.Clear()
                        Else
                            'default range: the last year up to today
                            whereAdded = "WHERE TE.Slip_Date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(DateAdd(DateInterval.Year, -1, Today)) & "' AND '" & AOCulture.gf_ConvertToSystemDate(Today) & "' AND "

                            ' Without user filters, the range runs from the same day one year
                            ' before today through today, with both ends included by BETWEEN. No
                            ' principal or department condition is added on this path.
                            strSqlDateMonthRange = strSqlDateMonthRange.Replace("WHERE", whereAdded)
                            strSqlCharge = strSqlCharge.Replace("WHERE", whereAdded)
                            strSqlNoCharge = strSqlNoCharge.Replace("WHERE", whereAdded)
                            strSqlReimbExpense = strSqlReimbExpense.Replace("WHERE", whereAdded)
                            strSqlNonReimbExpense = strSqlNonReimbExpense.Replace("WHERE", whereAdded)
                            strSqlInternal = strSqlInternal.Replace("WHERE", whereAdded)
                        End If

                        ' Project Status Filter:
                        If Me.chkActiveProjects.Checked = True Then
                            ' This replacement inserts a join just before WHERE, not a condition
                            ' after it. The stored queries therefore need a project table aliased
                            ' P in their FROM clause. It keeps only Active projects that the
                            ' current user (Session gs_user_id) is a member of. Because earlier
                            ' filters sit after WHERE, the join lands ahead of all of them.
                            whereAdded = " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND "

                            strSqlDateMonthRange = strSqlDateMonthRange.Replace("WHERE", whereAdded)
                            strSqlCharge = strSqlCharge.Replace("WHERE", whereAdded)
                            strSqlNoCharge = strSqlNoCharge.Replace("WHERE", whereAdded)
                            strSqlReimbExpense = strSqlReimbExpense.Replace("WHERE", whereAdded)
                            strSqlNonReimbExpense = strSqlNonReimbExpense.Replace("WHERE", whereAdded)
                            strSqlInternal = strSqlInternal.Replace("WHERE", whereAdded)

                        End If

                        If Me.chkExcludeCM.Checked = True Then
                            ' Drops the current month by comparing "month-year" text built in SQL
                            ' with the web server's DateTime.Now. Neither side pads the month, so
                            ' month 3 gives '3-' followed by the four-digit year on both sides,
                            ' and the two match. The server clock, not the database clock, decides
                            ' which month is current.
                            whereAdded = "WHERE CONVERT(varchar(100), MONTH(te.slip_date))+'-'+  Convert(varchar(100),YEAR(te.slip_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND "


                            strSqlDateMonthRange = strSqlDateMonthRange.Replace("WHERE", whereAdded)
                            strSqlCharge = strSqlCharge.Replace("WHERE", whereAdded)
                            strSqlNoCharge = strSqlNoCharge.Replace("WHERE", whereAdded)
                            strSqlReimbExpense = strSqlReimbExpense.Replace("WHERE", whereAdded)
                            strSqlNonReimbExpense = strSqlNonReimbExpense.Replace("WHERE", whereAdded)
                            strSqlInternal = strSqlInternal.Replace("WHERE", whereAdded)
                        End If

                        ' Rows of this table fix the X axis: row i holds the MyMonthName label of
                        ' slot i. Every series gets one zero point per row in the same order, so a
                        ' row's index is also the point's index in each series.
                        Dim dtDateRange As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), strSqlDateMonthRange)

                        Dim intCounter As Integer

                        For intCounter = 0 To dtDateRange.Rows.Count - 1 'this loops will create a clean range of months


                            ' The zero points let months with no amounts still show a labelled,
                            ' empty slot. They also give every series the same X positions.
                            series_Charge.Points.AddXY(dtDateRange.Rows(intCounter).Item("MyMonthName"), 0)
                            series_NoCharge.Points.AddXY(dtDateRange.Rows(intCounter).Item("MyMonthName"), 0)
                            series_ReimbExpense.Points.AddXY(dtDateRange.Rows(intCounter).Item("MyMonthName"), 0)
                            series_NonReimbExpense.Points.AddXY(dtDateRange.Rows(intCounter).Item("MyMonthName"), 0)
                            series_Internal.Points.AddXY(dtDateRange.Rows(intCounter).Item("MyMonthName"), 0)
                        Next


                        ' Charge v No charge
                        If Me.rdlCharge.SelectedItem.Text = "Charge" OrElse Me.rdlCharge.SelectedItem.Text = "All" Then
                            ' The Charge and No-charge series are queried only when the radio
                            ' selection names them or is All. An unselected series keeps its zero
                            ' points and still appears in the legend.
                            myreader = sqlNative.ExecuteSqlReader(strSqlCharge)
                            While myreader.Read
                                ' Finds the slot for the reader's month by filtering dtDateRange
                                ' on MyMonthName and taking that row's position. If the month is
                                ' missing from the range query, Select returns an empty array, (0)
                                ' throws, and the Catch abandons the whole chart.
                                Dim indexValueToCompare = dtDateRange.Rows.IndexOf(dtDateRange.Select("MyMonthName='" & myreader("MyMonthName") & "'")(0))


                                ' SetValueY replaces the zero placeholder, so if the query returns
                                ' two rows for one month, the later row's FEES wins. The tooltip
                                ' shows the same amount in the culture's currency format with 2
                                ' decimals.
                                series_Charge.Points(indexValueToCompare).SetValueY(myreader("FEES"))
                                series_Charge.Points(indexValueToCompare).ToolTip = AOCulture.gf_ApplyCurrencyFormat(myreader("FEES"), 2)
                            End While

                            myreader.Close()
                        End If

                        If Me.rdlCharge.SelectedItem.Text = "No-charge" OrElse Me.rdlCharge.SelectedItem.Text = "All" Then
                            myreader = sqlNative.ExecuteSqlReader(strSqlNoCharge)
                            While myreader.Read
                                Dim indexValueToCompare = dtDateRange.Rows.IndexOf(dtDateRange.Select("MyMonthName='" & myreader("MyMonthName") & "'")(0))


                                series_NoCharge.Points(indexValueToCompare).SetValueY(myreader("FEES"))
                                series_NoCharge.Points(indexValueToCompare).ToolTip = AOCulture.gf_ApplyCurrencyFormat(myreader("FEES"), 2)
                            End While
                            myreader.Close()
                        End If

                        'internal
                        myDataReader = sqlNative.ExecuteSqlReader(strSqlInternal)
                        ' Internal amounts are read on every call, whatever the radio lists say,
                        ' using the second reader variable.
                        While myDataReader.Read
                            Dim indexValueToCompare = dtDateRange.Rows.IndexOf(dtDateRange.Select("MyMonthName='" & myDataReader("MyMonthName") & "'")(0))


                            series_Internal.Points(indexValueToCompare).SetValueY(myDataReader("FEES"))
                            series_Internal.Points(indexValueToCompare).ToolTip = AOCulture.gf_ApplyCurrencyFormat(myDataReader("FEES"), 2)
                        End While

                        myDataReader.Close()



                        ' Reimb expenses v Non-reimb expenses
                        If Me.rdlReimbursable.SelectedItem.Text = "Reimb expenses" OrElse Me.rdlReimbursable.SelectedItem.Text = "All" Then
                            ' Same slot-filling pattern as the fee series. The radio text must
                            ' equal "Reimb expenses", "Non-reimb expenses" or "All" exactly, or
                            ' neither expense query runs.
                            myreader = sqlNative.ExecuteSqlReader(strSqlReimbExpense)
                            While myreader.Read
                                Dim indexValueToCompare = dtDateRange.Rows.IndexOf(dtDateRange.Select("MyMonthName='" & myreader("MyMonthName") & "'")(0))


                                series_ReimbExpense.Points(indexValueToCompare).SetValueY(myreader("FEES"))
                                series_ReimbExpense.Points(indexValueToCompare).ToolTip = AOCulture.gf_ApplyCurrencyFormat(myreader("FEES"), 2)
                            End While
                            myreader.Close()
                        End If

                        ' With "All", both expense queries run one after the other on the shared
                        ' myreader variable. Each query is closed before the variable is
                        ' reassigned.
                        If Me.rdlReimbursable.SelectedItem.Text = "Non-reimb expenses" OrElse Me.rdlReimbursable.SelectedItem.Text = "All" Then
                            myreader = sqlNative.ExecuteSqlReader(strSqlNonReimbExpense)
                            While myreader.Read
                                Dim indexValueToCompare = dtDateRange.Rows.IndexOf(dtDateRange.Select("MyMonthName='" & myreader("MyMonthName") & "'")(0))


                                series_NonReimbExpense.Points(indexValueToCompare).SetValueY(myreader("FEES"))
                                series_NonReimbExpense.Points(indexValueToCompare).ToolTip = AOCulture.gf_ApplyCurrencyFormat(myreader("FEES"), 2)
                            End While
                            myreader.Close()
                        End If

                        ' The add order sets the order of columns within each month and of legend
                        ' entries: Charge, No Charge, Internal, Reimb, Non-Reimb.
                        chart_time_expense.Series.Add(series_Charge)
                        chart_time_expense.Series.Add(series_NoCharge)
                        chart_time_expense.Series.Add(series_Internal)
                        chart_time_expense.Series.Add(series_ReimbExpense)
                        chart_time_expense.Series.Add(series_NonReimbExpense)

                        chart_time_expense.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                        ' Needs a chart area named chartArea on the control; otherwise the lookup
                        ' throws and the Catch swallows it, after the series were already added.
                        ' The Y title is prefixed with the culture's currency symbol.
                        chart_time_expense.ChartAreas("chartArea").AxisY.Title = AOCulture.gf_getCurrencySymbol() & " Amount"
                        chart_time_expense.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False

                    End If
                End If
            Catch ex As Exception
                'do nothing
            Finally
                ' Close on an already-closed SqlDataReader does nothing, so this only matters when
                ' a loop threw before reaching its own Close.
                If myreader IsNot Nothing Then myreader.Close()
                If myDataReader IsNot Nothing Then myDataReader.Close()
            End Try




        End Function

#End Region


    End Class

End Namespace
