Imports System.Globalization

Namespace ArchiOffice

''' <summary>
''' A user's saved filter of one chart of a form (a ChartFilters row): date range, principals,
''' departments, exclude-current-month and active-projects flags, charge and reimbursable status.
''' </summary>
Public Class ChartFilters

    Public Property chart_filter_id As Guid
    Public Property user_id As Guid
    Public Property chart_id As Guid
    ''' <summary>The form the chart is on ("Dashboard").</summary>
    Public Property formName As String
    ''' <summary>The range name: "-None-", "Custom" or a named range such as "Last Month".</summary>
    Public Property filterRange As String
    ''' <summary>The range's first day as MM/dd/yyyy text; Nothing or "" for none.</summary>
    Public Property datefrom As String
    ''' <summary>The range's last day as MM/dd/yyyy text; Nothing or "" for none.</summary>
    Public Property dateto As String
    ''' <summary>The selected principals' user ids, comma-separated.</summary>
    Public Property employee As String
    ''' <summary>The selected departments, comma-separated.</summary>
    Public Property departments As String
    Public Property flagExcludeCurMonth As Integer
    Public Property flagActiveProjects As Integer
    Public Property chargeStatus As Integer
    Public Property reimbStatus As Integer
    Public Property ol_client_id As Integer

    ''' <summary>
    ''' Replaces the user's saved filter of the chart on the form with this one (columns filter_range,
    ''' dateFrom, dateTo, flagExcludeCurMonth, userfilter, departmentfilter, flagActiveProjects,
    ''' ChargeStatus, reimbStatus, as the dashboard reads them back). Returns whether it was saved.
    ''' </summary>
    Public Function saveChartFilters(ByVal ps_UserId As String, ByVal ps_ChartId As String) As Boolean
        Dim lo_Sql As New SQLNative
        Dim lu_User As Guid
        Dim lu_Chart As Guid
        Dim ls_Form As String = If(String.IsNullOrEmpty(formName), "Dashboard", formName)
        Try
            If Not Guid.TryParse(If(ps_UserId, "").Trim(), lu_User) OrElse Not Guid.TryParse(If(ps_ChartId, "").Trim(), lu_Chart) Then Return False
            If chart_filter_id = Guid.Empty Then chart_filter_id = Guid.NewGuid()
            user_id = lu_User
            chart_id = lu_Chart

            lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, lu_User)
            lo_Sql.AddParameter("@chart_id", SqlDbType.UniqueIdentifier, lu_Chart)
            lo_Sql.AddParameter("@form_name", SqlDbType.VarChar, ls_Form)
            lo_Sql.ExecuteSql("DELETE FROM ChartFilters WHERE user_id = @user_id AND chart_id = @chart_id AND form_name = @form_name", True)

            lo_Sql.AddParameter("@chart_filter_id", SqlDbType.UniqueIdentifier, chart_filter_id)
            lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, lu_User)
            lo_Sql.AddParameter("@form_name", SqlDbType.VarChar, ls_Form)
            lo_Sql.AddParameter("@chart_id", SqlDbType.UniqueIdentifier, lu_Chart)
            lo_Sql.AddParameter("@filter_range", SqlDbType.VarChar, filterRange)
            lo_Sql.AddParameter("@dateFrom", SqlDbType.DateTime, lf_Date(datefrom))
            lo_Sql.AddParameter("@dateTo", SqlDbType.DateTime, lf_Date(dateto))
            lo_Sql.AddParameter("@flagExcludeCurMonth", SqlDbType.Int, flagExcludeCurMonth)
            lo_Sql.AddParameter("@userfilter", SqlDbType.VarChar, If(employee, ""))
            lo_Sql.AddParameter("@departmentfilter", SqlDbType.VarChar, If(departments, ""))
            lo_Sql.AddParameter("@flagActiveProjects", SqlDbType.Int, flagActiveProjects)
            lo_Sql.AddParameter("@ChargeStatus", SqlDbType.Int, chargeStatus)
            lo_Sql.AddParameter("@reimbStatus", SqlDbType.Int, reimbStatus)
            lo_Sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
            Return lo_Sql.ExecuteSql("INSERT INTO ChartFilters (chart_filter_id, user_id, form_name, chart_id, filter_range, dateFrom, dateTo, " &
                                     "flagExcludeCurMonth, userfilter, departmentfilter, flagActiveProjects, ChargeStatus, reimbStatus, ol_client_id) " &
                                     "VALUES (@chart_filter_id, @user_id, @form_name, @chart_id, @filter_range, @dateFrom, @dateTo, @flagExcludeCurMonth, " &
                                     "@userfilter, @departmentfilter, @flagActiveProjects, @ChargeStatus, @reimbStatus, @ol_client_id)", True) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>MM/dd/yyyy text (or any invariant date text) as a date, DBNull for none.</summary>
    Private Shared Function lf_Date(ByVal ps_Value As String) As Object
        Dim ld_Date As Date
        ps_Value = If(ps_Value, "").Trim()
        If ps_Value = "" Then Return DBNull.Value
        If Date.TryParseExact(ps_Value, {"MM/dd/yyyy", "M/d/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy h:mm:ss tt"}, CultureInfo.InvariantCulture, DateTimeStyles.None, ld_Date) OrElse
           Date.TryParse(ps_Value, CultureInfo.InvariantCulture, DateTimeStyles.None, ld_Date) Then
            Return ld_Date.Date
        End If
        Return DBNull.Value
    End Function

End Class

End Namespace
