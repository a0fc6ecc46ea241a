Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ArchiOffice

''' <summary>
''' One time or expense slip (a time_expense row) and the slip list's bulk updates. A slip's state
''' shows in its completion image: incomplete, complete, approved, draft (on a draft invoice) or
''' billed (on a finalized invoice); clc_completion_image repeats completion_image.
''' </summary>
Public Class Time_Expense

#Region "Update types"

    ''' <summary>
    ''' The bulk updates of the slip list. Each one applies its rule (see gf_Update) to the slips the
    ''' list names.
    ''' </summary>
    Public Enum UpdateType
        BILL
        UNBILL
        APPROVE
        UNAPPROVE
        BILLRATE
        COSTRATE
        CHARGESTATUS
        PHASE
        JOBCODE
        BOTHPHJB
        PROJECT
        REIMBURSABLE
        NONREIMBURSABLE
        EMP_REIMBURSABLE
        EMP_NONRREIMBURSABLE
        EMP_PAIDOUT
        EMP_NOTPAIDOUT
        APPLYMARKUP
        REMOVEMARKUP
    End Enum

    ''' <summary>
    ''' The new values of a bulk update. Fields, not properties, so that Guid.TryParse can fill them.
    ''' NewID is the invoice of BILL; NewValue the invoice number (BILL), the rate (BILLRATE, COSTRATE)
    ''' or the charge status 1 / 0 / -1 (CHARGESTATUS).
    ''' </summary>
    Public Class UpdateParamValue
        Public NewID As Guid
        Public NewValue As String
        Public NewProjectID As Guid
        Public NewPhaseID As Guid
        Public NewPhaseName As String
        Public NewJobCodeID As Guid
        Public NewJobCodeName As String
    End Class

#End Region

#Region "Constants"

    Public Const gc_ImageIncomplete As String = "../AO_Images/slip_incomplete.png"
    Public Const gc_ImageComplete As String = "../AO_Images/slip_complete.png"
    Public Const gc_ImageApproved As String = "../AO_Images/slip_approved.png"
    Public Const gc_ImageDraft As String = "../AO_Images/slip_draft.png"
    Public Const gc_ImageBilled As String = "../AO_Images/slip_billed.png"

    ''' <summary>
    ''' Slip ids go into IN lists as parameters, at most this many per statement (SQL Server takes
    ''' 2100 parameters).
    ''' </summary>
    Private Const gi_IdsPerStatement As Integer = 500

#End Region

#Region "Slip fields"

    Public Property time_expense_id As Guid
    Public Property slip_date As Date?
    Public Property project_id As Guid
    Public Property phase_id As Guid
    Public Property job_code_id As Guid
    Public Property task_id As Guid
    Public Property user_id As Guid
    Public Property account_code_id As Guid
    ''' <summary>Guid.Empty: the slip is on no invoice.</summary>
    Public Property invoice_id As Guid
    Public Property hours As Decimal?
    Public Property bill_rate As Decimal?
    Public Property cost_rate As Decimal?
    Public Property total As Decimal?
    Public Property description As String
    Public Property completion_image As String
    Public Property clc_completion_image As String
    Public Property clc_slip_code As String
    Public Property clc_display_phasename As String
    Public Property clc_display_jobcodename As String
    Public Property clc_display_taskname As String
    Public Property slip_type_id As Integer?
    Public Property charge_status_id As Integer?
    Public Property flag_reimbursable As Integer?
    Public Property flag_employee_reimbursable As Integer?
    Public Property flag_employee_paid_out As Integer?
    Public Property flag_markup As Integer?
    Public Property ol_client_id As Integer?
    Public Property create_date As Date?
    Public Property modify_date As Date?
    Public Property approved_date As Date?
    Public Property start_time As Date?
    Public Property end_time As Date?
    Public Property start_datetime As Date?
    Public Property end_datetime As Date?
    Public Property created_by_id As Guid
    Public Property modified_by_id As Guid
    Public Property qblinkid As String

    ''' <summary>The number of the slip's invoice (read only: from the invoice row).</summary>
    Public Property clc_invoice_number As String
    ''' <summary>1 when the slip's project has a member who approves slips (read only).</summary>
    Public Property clc_project_requires_approval As Integer

#End Region

#Region "Save"

    ''' <summary>
    ''' Inserts the slip's fields as a new time_expense row (the list's duplicate passes (False, True)).
    ''' Guid.Empty and unset values are written as NULL. Returns whether a row was written.
    ''' </summary>
    Public Function CreateUpdateTimeExpense(ByVal pb_Update As Boolean, ByVal pb_Insert As Boolean) As Boolean
        Dim lo_Sql As New SQLNative
        Try
            lp_AddFieldParameters(lo_Sql)
            Return lo_Sql.ExecuteSql("INSERT INTO time_expense (time_expense_id, " & String.Join(", ", gs_Columns) & ") VALUES (@time_expense_id, @" &
                                     String.Join(", @", gs_Columns) & ")", True) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The columns written besides time_expense_id.</summary>
    Private Shared ReadOnly gs_Columns As String() = {
        "slip_date", "project_id", "phase_id", "job_code_id", "task_id", "user_id", "account_code_id", "invoice_id",
        "hours", "bill_rate", "cost_rate", "total", "description", "completion_image", "clc_completion_image",
        "clc_slip_code", "clc_display_phasename", "clc_display_jobcodename", "clc_display_taskname", "slip_type_id",
        "charge_status_id", "flag_reimbursable", "flag_employee_reimbursable", "flag_employee_paid_out", "flag_markup",
        "ol_client_id", "create_date", "modify_date", "approved_date", "start_time", "end_time", "start_datetime",
        "end_datetime", "created_by_id", "modified_by_id", "qblinkid"}

    Private Sub lp_AddFieldParameters(ByVal po_Sql As SQLNative)
        po_Sql.AddParameter("@time_expense_id", SqlDbType.UniqueIdentifier, time_expense_id)
        po_Sql.AddParameter("@slip_date", SqlDbType.DateTime, lf_Date(slip_date))
        po_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lf_Guid(project_id))
        po_Sql.AddParameter("@phase_id", SqlDbType.UniqueIdentifier, lf_Guid(phase_id))
        po_Sql.AddParameter("@job_code_id", SqlDbType.UniqueIdentifier, lf_Guid(job_code_id))
        po_Sql.AddParameter("@task_id", SqlDbType.UniqueIdentifier, lf_Guid(task_id))
        po_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, lf_Guid(user_id))
        po_Sql.AddParameter("@account_code_id", SqlDbType.UniqueIdentifier, lf_Guid(account_code_id))
        po_Sql.AddParameter("@invoice_id", SqlDbType.UniqueIdentifier, lf_Guid(invoice_id))
        po_Sql.AddParameter("@hours", SqlDbType.Decimal, lf_Value(hours))
        po_Sql.AddParameter("@bill_rate", SqlDbType.Decimal, lf_Value(bill_rate))
        po_Sql.AddParameter("@cost_rate", SqlDbType.Decimal, lf_Value(cost_rate))
        po_Sql.AddParameter("@total", SqlDbType.Decimal, lf_Value(total))
        po_Sql.AddParameter("@description", SqlDbType.VarChar, description)
        po_Sql.AddParameter("@completion_image", SqlDbType.VarChar, completion_image)
        po_Sql.AddParameter("@clc_completion_image", SqlDbType.VarChar, If(clc_completion_image, completion_image))
        po_Sql.AddParameter("@clc_slip_code", SqlDbType.VarChar, clc_slip_code)
        po_Sql.AddParameter("@clc_display_phasename", SqlDbType.VarChar, clc_display_phasename)
        po_Sql.AddParameter("@clc_display_jobcodename", SqlDbType.VarChar, clc_display_jobcodename)
        po_Sql.AddParameter("@clc_display_taskname", SqlDbType.VarChar, clc_display_taskname)
        po_Sql.AddParameter("@slip_type_id", SqlDbType.Int, lf_Value(slip_type_id))
        po_Sql.AddParameter("@charge_status_id", SqlDbType.Int, lf_Value(charge_status_id))
        po_Sql.AddParameter("@flag_reimbursable", SqlDbType.Int, lf_Value(flag_reimbursable))
        po_Sql.AddParameter("@flag_employee_reimbursable", SqlDbType.Int, lf_Value(flag_employee_reimbursable))
        po_Sql.AddParameter("@flag_employee_paid_out", SqlDbType.Int, lf_Value(flag_employee_paid_out))
        po_Sql.AddParameter("@flag_markup", SqlDbType.Int, lf_Value(flag_markup))
        po_Sql.AddParameter("@ol_client_id", SqlDbType.Int, lf_Value(ol_client_id))
        po_Sql.AddParameter("@create_date", SqlDbType.DateTime, lf_Date(create_date))
        po_Sql.AddParameter("@modify_date", SqlDbType.DateTime, lf_Date(modify_date))
        po_Sql.AddParameter("@approved_date", SqlDbType.DateTime, lf_Date(approved_date))
        po_Sql.AddParameter("@start_time", SqlDbType.DateTime, lf_Date(start_time))
        po_Sql.AddParameter("@end_time", SqlDbType.DateTime, lf_Date(end_time))
        po_Sql.AddParameter("@start_datetime", SqlDbType.DateTime, lf_Date(start_datetime))
        po_Sql.AddParameter("@end_datetime", SqlDbType.DateTime, lf_Date(end_datetime))
        po_Sql.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, lf_Guid(created_by_id))
        po_Sql.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, lf_Guid(modified_by_id))
        po_Sql.AddParameter("@qblinkid", SqlDbType.VarChar, qblinkid)
    End Sub

#End Region

#Region "Shared: list support"

    ''' <summary>
    ''' Stores the user's time and expense privileges in Session("TESec") and hides the list's cost
    ''' rate update from a user who may edit neither time nor expense costs.
    ''' </summary>
    Public Shared Sub SetUserSecurity(ByVal po_Page As Page)
        Dim lo_Control As Control
        Try
            po_Page.Session("TESec") = Security.gf_getSecurity(Security.SecModules.TimeExpense)
            lo_Control = po_Page.FindControl("lnkCostRate")
            If lo_Control IsNot Nothing AndAlso
               Not (Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_time_cost") OrElse
                    Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_expense_cost")) Then
                lo_Control.Visible = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the ids of the listed slips, quoted and comma-separated, in Session("slipsNavigationID")
    ''' (the slip navigation and the list's print read it). The list's only call passes no append, row
    ''' filter or sort. An empty list keeps the quoted empty Guid, so that an IN list built from it stays
    ''' valid.
    ''' </summary>
    Public Shared Sub gf_SetSessionSlipsID(ByVal po_Page As Page, ByVal po_Source As DataTable, ByVal ps_IdColumn As String,
                                           ByVal pb_Append As Boolean, ByVal ps_RowFilter As String, ByVal ps_Sort As String)
        Dim lo_Ids As New List(Of String)
        Dim lo_Id As Guid
        Try
            If po_Source IsNot Nothing AndAlso po_Source.Columns.Contains(ps_IdColumn) Then
                For Each lo_Row As DataRow In po_Source.Rows
                    If Guid.TryParse(lo_Row(ps_IdColumn).ToString(), lo_Id) AndAlso Not lo_Ids.Contains(lo_Id.ToString()) Then lo_Ids.Add(lo_Id.ToString())
                Next
            End If
            If lo_Ids.Count = 0 Then lo_Ids.Add(Guid.Empty.ToString())
            po_Page.Session("slipsNavigationID") = "'" & String.Join("','", lo_Ids) & "'"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The slip's row with every column a Time_Expense field names, or an empty table when there is
    ''' no such slip. A slip without a completion image reads as incomplete.
    ''' </summary>
    Public Shared Function gf_GetTimeExpenseDetail(ByVal pu_Id As Guid) As DataTable
        Dim lo_Sql As New SQLNative
        Dim ls_Sql As String
        ls_Sql = "SELECT t.time_expense_id, " & String.Join(", ", Array.ConvertAll(gs_Columns, Function(c) "t." & c)) & ", " &
                 "I.invoice_number AS clc_invoice_number, " &
                 "CASE WHEN EXISTS (SELECT 1 FROM project_member pm WHERE pm.project_id = t.project_id AND pm.flag_approve_slips = 1) THEN 1 ELSE 0 END AS clc_project_requires_approval " &
                 "FROM time_expense t LEFT JOIN invoice I ON I.invoice_id = t.invoice_id WHERE t.time_expense_id = @time_expense_id"
        ls_Sql = ls_Sql.Replace("t.completion_image,", "ISNULL(t.completion_image, '" & gc_ImageIncomplete & "') AS completion_image,")
        lo_Sql.AddParameter("@time_expense_id", SqlDbType.UniqueIdentifier, pu_Id)
        Return If(lo_Sql.ExecuteSqlDatatable(ls_Sql), New DataTable())
    End Function

    ''' <summary>
    ''' The project's finalized invoices a slip can be billed to, newest first: Invoice_id and
    ''' InvoiceDtl ("number - date").
    ''' </summary>
    Public Shared Function gf_GetProjectInvoicesForTEUpdate(ByVal pu_ProjectId As Guid) As DataTable
        Dim lo_Sql As New SQLNative
        Dim lo_Table As DataTable
        lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, pu_ProjectId)
        lo_Table = lo_Sql.ExecuteSqlDatatable("SELECT invoice_id AS Invoice_id, invoice_number, invoice_date FROM invoice " &
                                             "WHERE project_id = @project_id AND flag_finalized = 1 ORDER BY invoice_date DESC, invoice_number DESC")
        If lo_Table Is Nothing Then Return New DataTable()
        lo_Table.Columns.Add("InvoiceDtl", GetType(String))
        For Each lo_Row As DataRow In lo_Table.Rows
            lo_Row("InvoiceDtl") = lo_Row("invoice_number").ToString() &
                If(IsDBNull(lo_Row("invoice_date")), "", " - " & AOCulture.gf_ApplyDateFormat(CDate(lo_Row("invoice_date")).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)))
        Next
        Return lo_Table
    End Function

    ''' <summary>The firm's active projects slips can be moved to: project_id, project_name.</summary>
    Public Shared Function gf_GetProjectForTEUpdate() As DataTable
        Dim lo_Sql As New SQLNative
        lo_Sql.AddParameter("@ol_client_id", SqlDbType.Int, lf_OlClient(Nothing))
        Return If(lo_Sql.ExecuteSqlDatatable("SELECT project_id, project_name, project_number FROM project " &
                                             "WHERE ol_client_id = @ol_client_id AND status = 'Active' ORDER BY project_name"), New DataTable())
    End Function

#End Region

#Region "Shared: bulk update"

    ''' <summary>
    ''' Applies an update to the slips of the list (Session("SLISPIDLIST"), quoted ids) and returns
    ''' whether any slip changed. With pb_Statement the caller's ps_Condition is a whole
    ''' "UPDATE time_expense SET ... WHERE ..." statement, run on those slips only; otherwise the
    ''' type's rule runs, further limited by ps_Condition when given:
    ''' BILL - onto invoice NewID of the slips' own project, billed image;
    ''' UNBILL - off their invoice, back to approved (approved_date set) or complete;
    ''' APPROVE / UNAPPROVE - approved image and date / complete image, no date (slips on no invoice);
    ''' BILLRATE - time slips' bill rate NewValue, or when none the project member's rate, total = hours * rate;
    ''' COSTRATE - cost rate NewValue; CHARGESTATUS - charge status NewValue (1, 0, -1);
    ''' PHASE - NewPhaseID of the slips' project (a task of another phase goes); JOBCODE - time slips'
    ''' NewJobCodeID; BOTHPHJB - both; PROJECT - NewProjectID, phase and task cleared;
    ''' REIMBURSABLE / NONREIMBURSABLE - expense flag_reimbursable 0 / 1 (as the list's invoice filter
    ''' reads it); EMP_REIMBURSABLE / EMP_NONRREIMBURSABLE - flag_employee_reimbursable 1 / 0 (0 also
    ''' clears paid out); EMP_PAIDOUT / EMP_NOTPAIDOUT - flag_employee_paid_out 1 (reimbursable ones) / 0;
    ''' APPLYMARKUP / REMOVEMARKUP - flag_markup 1 / 0.
    ''' Except for BILL, UNBILL and the employee flags, a rule changes only slips on no invoice. The
    ''' display columns (phase, job code, task names, clc_completion_image) follow the change.
    ''' </summary>
    Public Shared Function gf_Update(ByVal po_Page As Page, ByVal pe_Type As UpdateType, ByVal po_Value As UpdateParamValue,
                                     ByVal ps_Condition As String, ByVal pb_Statement As Boolean) As Boolean
        Dim lo_Ids As List(Of Guid)
        Dim li_Rows As Integer = 0
        Try
            lo_Ids = lf_GetSlipIds(po_Page)
            If lo_Ids.Count = 0 Then Return False
            If po_Value Is Nothing Then po_Value = New UpdateParamValue()
            ps_Condition = If(ps_Condition, "").Trim()

            If pb_Statement AndAlso Regex.IsMatch(ps_Condition, "^UPDATE\s+time_expense\s+SET\s+[^;]+\sWHERE\s[^;]+$", RegexOptions.IgnoreCase) Then
                li_Rows = lf_RunOnSlips(ps_Condition & " AND time_expense_id IN ({IDS})", lo_Ids, Nothing)
            ElseIf pe_Type = UpdateType.BOTHPHJB Then
                li_Rows = lf_ApplyRule(po_Page, UpdateType.PHASE, po_Value, ps_Condition, lo_Ids)
                li_Rows += lf_ApplyRule(po_Page, UpdateType.JOBCODE, po_Value, ps_Condition, lo_Ids)
            Else
                li_Rows = lf_ApplyRule(po_Page, pe_Type, po_Value, ps_Condition, lo_Ids)
            End If

            If li_Rows > 0 Then
                lf_RunOnSlips("UPDATE time_expense SET clc_completion_image = completion_image WHERE time_expense_id IN ({IDS})", lo_Ids, Nothing)
            End If
            Return li_Rows > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Runs one update type's rule (see gf_Update) and gives the number of slips changed.</summary>
    Private Shared Function lf_ApplyRule(ByVal po_Page As Page, ByVal pe_Type As UpdateType, ByVal po_Value As UpdateParamValue,
                                         ByVal ps_Condition As String, ByVal po_Ids As List(Of Guid)) As Integer
        Dim ls_Set As String
        Dim ls_Where As String = " AND invoice_id IS NULL"
        Dim lo_Params As New List(Of Object())
        Dim ld_Number As Decimal
        Dim li_Number As Integer
        Dim ls_Name As String
        Dim lu_User As Guid

        Select Case pe_Type
            Case UpdateType.BILL
                If po_Value.NewID = Guid.Empty Then Return 0
                ls_Set = "invoice_id = @new_invoice_id, completion_image = @image, clc_completion_image = @image"
                ls_Where = " AND project_id = (SELECT project_id FROM invoice WHERE invoice_id = @new_invoice_id)"
                lo_Params.Add({"@new_invoice_id", SqlDbType.UniqueIdentifier, po_Value.NewID})
                lo_Params.Add({"@image", SqlDbType.VarChar, gc_ImageBilled})
            Case UpdateType.UNBILL
                ls_Set = "invoice_id = NULL, " &
                         "completion_image = CASE WHEN approved_date IS NULL THEN @image_complete ELSE @image_approved END, " &
                         "clc_completion_image = CASE WHEN approved_date IS NULL THEN @image_complete ELSE @image_approved END"
                ls_Where = ""
                lo_Params.Add({"@image_complete", SqlDbType.VarChar, gc_ImageComplete})
                lo_Params.Add({"@image_approved", SqlDbType.VarChar, gc_ImageApproved})
            Case UpdateType.APPROVE
                ls_Set = "completion_image = @image, clc_completion_image = @image, approved_date = @approved_date"
                lo_Params.Add({"@image", SqlDbType.VarChar, gc_ImageApproved})
                lo_Params.Add({"@approved_date", SqlDbType.DateTime, Date.Now})
            Case UpdateType.UNAPPROVE
                ls_Set = "completion_image = @image, clc_completion_image = @image, approved_date = NULL"
                lo_Params.Add({"@image", SqlDbType.VarChar, gc_ImageComplete})
            Case UpdateType.BILLRATE
                If lf_TryNumber(po_Value.NewValue, ld_Number) Then
                    ls_Set = "bill_rate = @rate, total = ISNULL(hours, 0) * @rate"
                    lo_Params.Add({"@rate", SqlDbType.Decimal, ld_Number})
                Else
                    Const lc_MemberRate As String = "(SELECT MAX(pm.bill_rate) FROM project_member pm WHERE pm.project_id = time_expense.project_id AND pm.user_id = time_expense.user_id)"
                    ls_Set = "bill_rate = " & lc_MemberRate & ", total = ISNULL(hours, 0) * " & lc_MemberRate
                    ls_Where &= " AND " & lc_MemberRate & " IS NOT NULL"
                End If
                ls_Where &= " AND slip_type_id = 1"
            Case UpdateType.COSTRATE
                If Not lf_TryNumber(po_Value.NewValue, ld_Number) Then Return 0
                ls_Set = "cost_rate = @rate"
                ls_Where = ""
                lo_Params.Add({"@rate", SqlDbType.Decimal, ld_Number})
            Case UpdateType.CHARGESTATUS
                If Not Integer.TryParse(If(po_Value.NewValue, "").Trim(), li_Number) OrElse li_Number < -1 OrElse li_Number > 1 Then Return 0
                ls_Set = "charge_status_id = @charge_status_id"
                lo_Params.Add({"@charge_status_id", SqlDbType.Int, li_Number})
            Case UpdateType.PHASE
                If po_Value.NewPhaseID = Guid.Empty Then Return 0
                ls_Name = If(po_Value.NewPhaseName, "").Trim()
                If ls_Name = "" Then ls_Name = lf_LookupName("SELECT phase_name FROM project_phase WHERE project_phase_id = @id", po_Value.NewPhaseID)
                ls_Set = "phase_id = @phase_id, clc_display_phasename = @phase_name, " &
                         "task_id = CASE WHEN phase_id = @phase_id THEN task_id ELSE NULL END, " &
                         "clc_display_taskname = CASE WHEN phase_id = @phase_id THEN clc_display_taskname ELSE NULL END"
                ls_Where &= " AND project_id = (SELECT project_id FROM project_phase WHERE project_phase_id = @phase_id)"
                lo_Params.Add({"@phase_id", SqlDbType.UniqueIdentifier, po_Value.NewPhaseID})
                lo_Params.Add({"@phase_name", SqlDbType.VarChar, ls_Name})
            Case UpdateType.JOBCODE
                If po_Value.NewJobCodeID = Guid.Empty Then Return 0
                ls_Name = If(po_Value.NewJobCodeName, "").Trim()
                If ls_Name = "" Then ls_Name = lf_LookupName("SELECT job_code_name FROM project_job_code WHERE project_job_code_id = @id", po_Value.NewJobCodeID)
                ls_Set = "job_code_id = @job_code_id, clc_display_jobcodename = @job_code_name"
                ls_Where &= " AND slip_type_id = 1"
                lo_Params.Add({"@job_code_id", SqlDbType.UniqueIdentifier, po_Value.NewJobCodeID})
                lo_Params.Add({"@job_code_name", SqlDbType.VarChar, ls_Name})
            Case UpdateType.PROJECT
                If po_Value.NewProjectID = Guid.Empty Then Return 0
                ls_Set = "project_id = @project_id, phase_id = NULL, clc_display_phasename = NULL, task_id = NULL, clc_display_taskname = NULL"
                ls_Where &= " AND (project_id IS NULL OR project_id <> @project_id)"
                lo_Params.Add({"@project_id", SqlDbType.UniqueIdentifier, po_Value.NewProjectID})
            Case UpdateType.REIMBURSABLE
                ls_Set = "flag_reimbursable = 0"
                ls_Where &= " AND slip_type_id = 2"
            Case UpdateType.NONREIMBURSABLE
                ls_Set = "flag_reimbursable = 1"
                ls_Where &= " AND slip_type_id = 2"
            Case UpdateType.EMP_REIMBURSABLE
                ls_Set = "flag_employee_reimbursable = 1"
                ls_Where = " AND slip_type_id = 2"
            Case UpdateType.EMP_NONRREIMBURSABLE
                ls_Set = "flag_employee_reimbursable = 0, flag_employee_paid_out = 0"
                ls_Where = " AND slip_type_id = 2"
            Case UpdateType.EMP_PAIDOUT
                ls_Set = "flag_employee_paid_out = 1"
                ls_Where = " AND slip_type_id = 2 AND flag_employee_reimbursable = 1"
            Case UpdateType.EMP_NOTPAIDOUT
                ls_Set = "flag_employee_paid_out = 0"
                ls_Where = " AND slip_type_id = 2"
            Case UpdateType.APPLYMARKUP
                ls_Set = "flag_markup = 1"
                ls_Where &= " AND slip_type_id = 2"
            Case UpdateType.REMOVEMARKUP
                ls_Set = "flag_markup = 0"
                ls_Where &= " AND slip_type_id = 2"
            Case Else
                Return 0
        End Select

        ls_Set &= ", modify_date = @modify_date"
        lo_Params.Add({"@modify_date", SqlDbType.DateTime, Date.Now})
        If po_Page.Session("gs_user_id") IsNot Nothing AndAlso Guid.TryParse(po_Page.Session("gs_user_id").ToString(), lu_User) Then
            ls_Set &= ", modified_by_id = @modified_by_id"
            lo_Params.Add({"@modified_by_id", SqlDbType.UniqueIdentifier, lu_User})
        End If
        If ps_Condition <> "" Then ls_Where &= " AND (" & ps_Condition & ")"
        Return lf_RunOnSlips("UPDATE time_expense SET " & ls_Set & " WHERE time_expense_id IN ({IDS})" & ls_Where, po_Ids, lo_Params)
    End Function

    ''' <summary>
    ''' Runs ps_Sql, whose {IDS} stands for the slip ids, in as many statements as the ids need, and
    ''' gives the rows affected. po_Params: {name, SqlDbType, value} added to each statement.
    ''' </summary>
    Private Shared Function lf_RunOnSlips(ByVal ps_Sql As String, ByVal po_Ids As List(Of Guid), ByVal po_Params As List(Of Object())) As Integer
        Dim lo_Sql As SQLNative
        Dim ls_In As StringBuilder
        Dim li_Rows As Integer = 0
        Dim li_Start As Integer = 0
        Dim li_Index As Integer
        Do While li_Start < po_Ids.Count
            lo_Sql = New SQLNative
            ls_In = New StringBuilder
            For li_Index = li_Start To Math.Min(li_Start + gi_IdsPerStatement, po_Ids.Count) - 1
                If ls_In.Length > 0 Then ls_In.Append(",")
                ls_In.Append("@te_id" & li_Index)
                lo_Sql.AddParameter("@te_id" & li_Index, SqlDbType.UniqueIdentifier, po_Ids(li_Index))
            Next
            If po_Params IsNot Nothing Then
                For Each lo_Param As Object() In po_Params
                    lo_Sql.AddParameter(CStr(lo_Param(0)), CType(lo_Param(1), SqlDbType), lo_Param(2))
                Next
            End If
            li_Rows += lo_Sql.ExecuteSql(ps_Sql.Replace("{IDS}", ls_In.ToString()), True)
            li_Start += gi_IdsPerStatement
        Loop
        Return li_Rows
    End Function

    ''' <summary>The slips of the list: the ids of Session("SLISPIDLIST") that are Guids.</summary>
    Private Shared Function lf_GetSlipIds(ByVal po_Page As Page) As List(Of Guid)
        Dim lo_Ids As New List(Of Guid)
        Dim lu_Id As Guid
        If po_Page.Session("SLISPIDLIST") Is Nothing Then Return lo_Ids
        For Each ls_Id As String In po_Page.Session("SLISPIDLIST").ToString().Split(","c)
            If Guid.TryParse(ls_Id.Trim().Trim("'"c).Trim(), lu_Id) AndAlso Not lo_Ids.Contains(lu_Id) Then lo_Ids.Add(lu_Id)
        Next
        Return lo_Ids
    End Function

    Private Shared Function lf_LookupName(ByVal ps_Sql As String, ByVal pu_Id As Guid) As String
        Dim lo_Sql As New SQLNative
        Dim lo_Value As Object
        lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, pu_Id)
        lo_Value = lo_Sql.ExecuteScalar(ps_Sql)
        Return If(lo_Value Is Nothing OrElse IsDBNull(lo_Value), "", lo_Value.ToString())
    End Function

    ''' <summary>A rate as typed: invariant digits, or the user's own number format.</summary>
    Private Shared Function lf_TryNumber(ByVal ps_Value As String, ByRef pd_Number As Decimal) As Boolean
        ps_Value = If(ps_Value, "").Trim()
        If ps_Value = "" Then Return False
        Return Decimal.TryParse(ps_Value, NumberStyles.Number, CultureInfo.InvariantCulture, pd_Number) OrElse
               Decimal.TryParse(ps_Value, NumberStyles.Number Or NumberStyles.AllowCurrencySymbol, CultureInfo.CurrentCulture, pd_Number)
    End Function

#End Region

#Region "Value helpers"

    Private Shared Function lf_Guid(ByVal pu_Value As Guid) As Object
        Return If(pu_Value = Guid.Empty, CObj(DBNull.Value), pu_Value)
    End Function

    Private Shared Function lf_Date(ByVal pd_Value As Date?) As Object
        Return If(pd_Value.HasValue AndAlso pd_Value.Value <> Date.MinValue, CObj(pd_Value.Value), DBNull.Value)
    End Function

    Private Shared Function lf_Value(Of T As Structure)(ByVal po_Value As T?) As Object
        Return If(po_Value.HasValue, CObj(po_Value.Value), DBNull.Value)
    End Function

    ''' <summary>The session's firm (gs_ol_client), 1 when none is set.</summary>
    Friend Shared Function lf_OlClient(ByVal po_Page As Page) As Integer
        Dim lo_Value As Object = Nothing
        Dim li_Client As Integer
        If po_Page IsNot Nothing Then
            lo_Value = po_Page.Session("gs_ol_client")
        ElseIf HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            lo_Value = HttpContext.Current.Session("gs_ol_client")
        End If
        If lo_Value IsNot Nothing AndAlso Integer.TryParse(lo_Value.ToString(), li_Client) Then Return li_Client
        Return 1
    End Function

#End Region

End Class

End Namespace
