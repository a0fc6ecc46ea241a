Imports System.Web.Script.Serialization
Imports System.Web.SessionState

Namespace ArchiOffice

''' <summary>
''' The choices of the slip list's phase / job code dialog (TimeExpense/PhaseJobCodeList.ashx?pid=...):
''' the phases of the project and its job codes (with the firm-wide ones, which have no project), as
''' JSON {"phases": [{"id", "name"}], "jobcodes": [...]}. Only for a signed-in session.
''' </summary>
Public Class PhaseJobCodeList
    Implements IHttpHandler, IReadOnlySessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim lu_Project As Guid
        Dim lo_Lists As Dictionary(Of String, Object)
        If context.Session("ID") <> context.Session.SessionID OrElse Not Guid.TryParse(context.Request.QueryString("pid"), lu_Project) Then
            context.Response.StatusCode = 403
            Exit Sub
        End If
        lo_Lists = lf_Choices("phases", "SELECT project_phase_id AS id, phase_name AS name FROM project_phase WHERE project_id = @project_id ORDER BY phase_name", lu_Project)
        lo_Lists("jobcodes") = lf_Choices("jobcodes", "SELECT project_job_code_id AS id, job_code_name AS name FROM project_job_code " &
                                          "WHERE project_id = @project_id OR project_id IS NULL ORDER BY job_code_name", lu_Project)("jobcodes")
        context.Response.ContentType = "application/json"
        context.Response.Write(New JavaScriptSerializer().Serialize(lo_Lists))
    End Sub

    Private Shared Function lf_Choices(ByVal ps_Name As String, ByVal ps_Sql As String, ByVal pu_Project As Guid) As Dictionary(Of String, Object)
        Dim lo_Sql As New SQLNative
        lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, pu_Project)
        Dim ldt_Rows As DataTable = If(lo_Sql.ExecuteSqlDatatable(ps_Sql), New DataTable())
        ldt_Rows.TableName = ps_Name
        Return JSONHelper.DataTableToJson(ldt_Rows)
    End Function

End Class

End Namespace
