Namespace ArchiOffice

''' <summary>
''' The loading of the project page's general panel (Project/ProjectGeneral.aspx), around the handlers
''' of project_general_Handlers and the grid sources of project_general_GridSources. On the first request for
''' the project Session("pid"): the tree of the project's document folders (a node's value is the
''' folder's path, as btnOk_Click looks it up in document.file_unc_path), the photos of the photo folder
''' chosen before (project_misc.photo_folder_id), the basic and additional services and the team.
''' Choosing a folder in the tree puts its path in hdnNodePath in the form btnOk_Click decodes.
''' </summary>
Partial Public Class ProjectGeneral

    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gridBasicServices As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents gridAdditionalServices As Global.System.Web.UI.WebControls.GridView

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim lu_Project As Guid
        Dim lo_Sql As SQLNative
        Dim lo_Folders As DataTable
        Dim lo_Nodes As New Dictionary(Of String, TreeNode)(StringComparer.OrdinalIgnoreCase)
        Dim lo_Node As TreeNode
        Dim lo_PhotoFolder As Object

        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        If IsPostBack OrElse Not Guid.TryParse(Session("pid") & "", lu_Project) Then Exit Sub

        lo_Sql = New SQLNative
        lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lu_Project)
        lo_Folders = lo_Sql.ExecuteSqlDatatable("SELECT d.document_id, d.parent_id, d.title, d.file_unc_path FROM document d " &
            "INNER JOIN document_project dp ON dp.document_id = d.document_id WHERE dp.project_id = @project_id AND d.is_folder = 1 ORDER BY d.title")
        If lo_Folders IsNot Nothing Then
            For Each lo_Row As DataRow In lo_Folders.Rows
                lo_Nodes(lo_Row("document_id").ToString()) = New TreeNode(lo_Row("title") & "", lo_Row("file_unc_path") & "")
            Next
            For Each lo_Row As DataRow In lo_Folders.Rows
                lo_Node = lo_Nodes(lo_Row("document_id").ToString())
                If lo_Nodes.ContainsKey(lo_Row("parent_id").ToString()) Then lo_Nodes(lo_Row("parent_id").ToString()).ChildNodes.Add(lo_Node) Else tvProjectStructure.Nodes.Add(lo_Node)
            Next
        End If

        lo_Sql = New SQLNative
        lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lu_Project)
        lo_PhotoFolder = lo_Sql.ExecuteScalar("SELECT TOP 1 photo_folder_id FROM project_misc WHERE project_id = @project_id ORDER BY project_misc_id")
        If lo_PhotoFolder IsNot Nothing AndAlso Not IsDBNull(lo_PhotoFolder) Then fp_FillProjectPhotoGrid(lo_PhotoFolder.ToString())

        gridBasicServices.DataSource = ff_GridSource(True, "")
        gridBasicServices.DataBind()
        gridAdditionalServices.DataSource = ff_GridSource(False, "")
        gridAdditionalServices.DataBind()
        fb_bindGridContact()
    End Sub

    Private Sub tvProjectStructure_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvProjectStructure.SelectedNodeChanged
        hdnNodePath.Value = HttpUtility.UrlEncode(tvProjectStructure.SelectedNode.Value)
    End Sub

End Class

End Namespace
