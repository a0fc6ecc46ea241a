Namespace ArchiOffice
Partial Public Class ProjectGeneral

    ''' <summary>The project's team: its contacts, active and inactive.</summary>
    Protected WithEvents gridContact As Global.System.Web.UI.WebControls.GridView

    Private _dtBasicServices As DataTable
    Private _dtAdditionalServices As DataTable

    ''' <summary>
    ''' The rows of a services grid for the project Session("pid"): its phases (basic services,
    ''' pb_IsBasic) or its uncapped job codes (additional services, flag_cap 0), each with
    ''' node_has_children "1" or "0".
    ''' Ids are text so that ps_RowFilter ("parent_id = '...'") can select one node's children; an
    ''' empty filter gives the top level. The project's rows are read once per request.
    ''' </summary>
    Public Function ff_GridSource(ByVal pb_IsBasic As Boolean, ByVal ps_RowFilter As String) As DataView
        Dim lo_Table As DataTable
        Dim lo_View As DataView
        Dim ls_IdColumn As String = If(pb_IsBasic, "project_phase_id", "project_job_code_id")
        Dim lo_Parents As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            lo_Table = If(pb_IsBasic, _dtBasicServices, _dtAdditionalServices)
            If lo_Table Is Nothing Then
                Dim lo_Sql As New SQLNative
                lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, Guid.Parse(Session("pid").ToString()))
                If pb_IsBasic Then
                    lo_Table = lo_Sql.ExecuteSqlDatatable("SELECT CONVERT(varchar(40), project_phase_id) AS project_phase_id, CONVERT(varchar(40), parent_id) AS parent_id, " &
                        "phase_name, clc_display_phasename, clc_budget_fees_fixed, clc_tasks_percent, clc_t_bdgt_hrs_compl_tsks, clc_tasks_budget_hours, " &
                        "clc_tasks_percent_estimated, clc_actual_hours, clc_expenses FROM project_phase WHERE project_id = @project_id ORDER BY sort_order, phase_name")
                Else
                    lo_Table = lo_Sql.ExecuteSqlDatatable("SELECT CONVERT(varchar(40), project_job_code_id) AS project_job_code_id, CONVERT(varchar(40), phase_id) AS phase_id, " &
                        "job_code_name, flag_cap FROM project_job_code WHERE project_id = @project_id AND ISNULL(flag_cap, 0) = 0 ORDER BY job_code_name")
                End If
                If lo_Table Is Nothing Then Return Nothing
                ' Job codes are not nested: they all stand at the top level.
                If Not lo_Table.Columns.Contains("parent_id") Then lo_Table.Columns.Add("parent_id", GetType(String))
                lo_Table.Columns.Add("node_has_children", GetType(String))
                For Each lo_Row As DataRow In lo_Table.Rows
                    If Not IsDBNull(lo_Row("parent_id")) Then lo_Parents.Add(lo_Row("parent_id").ToString())
                Next
                For Each lo_Row As DataRow In lo_Table.Rows
                    lo_Row("node_has_children") = If(lo_Parents.Contains(lo_Row(ls_IdColumn).ToString()), "1", "0")
                Next
                If pb_IsBasic Then _dtBasicServices = lo_Table Else _dtAdditionalServices = lo_Table
            End If
            lo_View = New DataView(lo_Table)
            lo_View.RowFilter = If(String.IsNullOrEmpty(ps_RowFilter), "ISNULL(parent_id, '') = ''", ps_RowFilter)
            Return lo_View
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Binds the team grid to the project's contacts (Session("pid")): project_contact_id,
    ''' contact_id, contact_name, company_name, job_title, is_active; active ones first. Returns
    ''' whether the grid was bound.
    ''' </summary>
    Public Function fb_bindGridContact() As Boolean
        Dim lo_Sql As New SQLNative
        Dim lo_Table As DataTable
        Try
            lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, Guid.Parse(Session("pid").ToString()))
            lo_Table = lo_Sql.ExecuteSqlDatatable("SELECT pc.project_contact_id, pc.contact_id, c.contact_name, c.company_name, c.job_title, ISNULL(pc.is_active, 0) AS is_active " &
                "FROM project_contact pc INNER JOIN contact c ON c.contact_id = pc.contact_id WHERE pc.project_id = @project_id " &
                "ORDER BY ISNULL(pc.is_active, 0) DESC, c.contact_name")
            If lo_Table Is Nothing OrElse gridContact Is Nothing Then Return False
            gridContact.DataSource = lo_Table
            gridContact.DataBind()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
