Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls

Namespace ArchiOffice
Partial Public Class ProjectGeneral
    Inherits System.Web.UI.Page

    Protected WithEvents gridProjectPhoto As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents tvProjectStructure As Global.System.Web.UI.WebControls.TreeView
    Protected WithEvents hdnActiveInactive As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDocumentId As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnNodePath As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Adds one child node for each file directly inside pPath; subfolders are not walked. Text is
    ''' the file name. Value joins six fields with "^": the literal "file", the extension, the full
    ''' path, the name, the creation time and the length in bytes, for example "file^.pdf^&lt;full
    ''' path&gt;^plan.pdf^&lt;creation time&gt;^2048".
    ''' </summary>
    Private Sub fill_SubChildNodes(ByVal pPath As String, ByVal node As TreeNode)

        Dim sourceDirectory As New DirectoryInfo(pPath)

        For Each f As FileInfo In sourceDirectory.GetFiles
            Dim cNode As New TreeNode(f.Name)

            cNode.Text = f.Name
            cNode.Value = "file^" & f.Extension & "^" & f.FullName & "^" & f.Name & "^" & f.CreationTime & "^" & f.Length
            node.ChildNodes.Add(cNode)
        Next

    End Sub

    ''' <summary>
    ''' Saves the folder selected in the tree as the project's photo folder, then shows that
    ''' folder's photos.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            Dim projectId = CStr(Session("pid"))
            Dim nodepath As String
            Dim Data_project_misc As New project_misc
            Dim project_miscId As String
            ' With no selected node, nothing is looked up or saved.
            If Not tvProjectStructure.SelectedNode Is Nothing Then
                ' Decoding order matters. First every literal backslash is dropped, then each
                ' "*|*" becomes a backslash, then the text is URL-decoded. Only then are single
                ' quotes doubled, so a path containing ' cannot end the string literal in the
                ' document query.
                nodepath = hdnNodePath.Value.Replace("\", "")
                nodepath = nodepath.Replace("*|*", "\")
                nodepath = Server.UrlDecode(nodepath)
                nodepath = nodepath.Replace("'", "''")
            Else
                Exit Sub
            End If
            ' Takes the project's first project_misc row by id. Page_Load reads photo_folder_id
            ' from that same row (TOP 1 … ORDER BY project_misc_id), so the folder saved here is
            ' the one shown on the next load.
            Dim Str_project_misc As String = "SELECT project_misc.project_misc_id FROM project_misc WHERE project_misc.project_id = '" & projectId & "' ORDER BY project_misc.project_misc_id ASC"
            project_miscId = gf_ExecuteQueryScalar(Str_project_misc, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            Str_project_misc = "SELECT document_id FROM document WHERE file_unc_path ='" & nodepath & "'"
            ' From here nodepath no longer holds a path. It holds the matching folder's
            ' document_id as text, which Guid.Parse turns into photo_folder_id below.
            nodepath = gf_ExecuteQueryScalar(Str_project_misc, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            ' When the project already has a project_misc row, only its photo folder is changed.
            ' Otherwise a new row is inserted for the project with a new id.
            If project_miscId <> "" Then
                Data_project_misc.project_misc_id = Guid.Parse(project_miscId)
                Data_project_misc.photo_folder_id = Guid.Parse(nodepath)
                Data_project_misc.Update_project_misc(Guid.Parse(project_miscId))
            Else
                Data_project_misc.project_misc_id = Guid.NewGuid()
                Data_project_misc.project_id = Guid.Parse(projectId)
                Data_project_misc.photo_folder_id = Guid.Parse(nodepath)
                Data_project_misc.ol_client_id = 1
                Data_project_misc.Insert_project_misc()
            End If

            ViewState("ProectPhotoId") = nodepath
            fp_FillProjectPhotoGrid(nodepath)

        Catch ex As Exception
            ' Rethrowing keeps the original stack, so the error reaches the page's error handling.
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Binds the project's active image documents (clc_file_type 'Image', not folders) whose parent
    ''' is the folder documentId. Any error is swallowed and leaves the grid as it was.
    ''' </summary>
    Private Sub fp_FillProjectPhotoGrid(ByVal documentId As String)
        Try
            Dim strProjectId As String = Session("pid").ToString
            Dim str As String
            str = "SELECT  d.document_id , d.clc_file_type_icon, d.title as 'Title', d.description,file_unc_path,"
            str = str & "d.clc_file_type ,isNull(d.flag_use,0) as flag_use "
            str = str & "FROM document d,document_project b "
            str = str & "WHERE d.document_id = b.document_id  and b.project_id = '" & strProjectId & "' "
            str = str & "and d.document_status = 'active' and d.is_folder is null "
            str = str & "AND d.parent_id is not null AND d.parent_id='" & documentId & "' AND d.clc_file_type='Image';"
            gridProjectPhoto.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), str)
            gridProjectPhoto.DataBind()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridProjectPhoto_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridProjectPhoto.ItemCommand
        If e.CommandName = "Update" Then
            Dim docform As New Document
            docform.document_id = Guid.Parse(e.Item.Cells.Item(0).Text)
            Dim FlagUse As CheckBox = e.Item.FindControl("chkFlagUse")
            ' In VB, CType(True, Integer) is -1 and CType(False, Integer) is 0. Multiplying by -1
            ' stores 1 for checked and 0 for unchecked.
            docform.flag_use = CType(FlagUse.Checked, Integer) * -1
            docform.Update_document(docform.document_id)

        End If
    End Sub

    Private Sub gridProjectPhoto_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridProjectPhoto.ItemDataBound
        ' Header and footer items have no document cells, so they are skipped.
        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
            Dim strDocId As String
            strDocId = e.Item.Cells.Item(0).Text
            ' Cell 0 is the document id and cell 2 the path. Backslashes in the path become "/".
            ' The resulting "id^path" value is URL-encoded before it goes into the delete onclick.
            ' The field is overwritten for every item, so after binding it holds the last item's
            ' value.
            hdnDocumentId.Value = e.Item.Cells.Item(0).Text & "^" & Server.UrlDecode(e.Item.Cells.Item(2).Text.Replace("\", "/"))
            hdnDocumentId.Value = HttpUtility.UrlEncode(hdnDocumentId.Value)


            CType(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "window.open('" & "ProjectDocumentInfoView.aspx?docId=" & strDocId & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50');")
            ' A first character of "0" in Session("DocSec") replaces the delete call with a
            ' security message.
            If Session("DocSec")(0) = "0" Then
                CType(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete', 'Document');return false;")
            Else
                CType(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript:BtnCallType('" & hdnDocumentId.Value & "');return false;")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Top-level basic-services rows that have children bind the nested grid gridBasicServices1 to
    ''' those children. The rows come from the phase table ff_GridSource already read during this
    ''' request.
    ''' </summary>
    Private Sub gridBasicServices_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridBasicServices.RowDataBound
        If e.Row.DataItem Is Nothing Then
            Exit Sub
        End If

        If e.Row.DataItem("node_has_children") & "" = "1" Then

            CType(e.Row.FindControl("gridBasicServices1"), GridView).DataSource = ff_GridSource(True, "parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            CType(e.Row.FindControl("gridBasicServices1"), GridView).DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Text longer than truncateAbove keeps truncateAbove - 3 characters and gets " ..." appended.
    ''' For example, "Schematic Design" (16 characters) with 10 gives "Schemat ...", 11 characters.
    ''' truncateAbove must be at least 3, or Substring throws.
    ''' </summary>
    Public Function TruncateString(ByVal strText As String, ByVal truncateAbove As Integer) As String

        If strText.Length > truncateAbove Then
            TruncateString = (strText.Substring(0, truncateAbove - 3) & " ...")
        Else
            TruncateString = (strText)
        End If

        Return TruncateString

    End Function

    ''' <summary>
    ''' Shared by the nested basic-services grids. The child grid's id is the sender's id with its
    ''' last character replaced by that digit plus one: "gridBasicServices1" gives
    ''' "gridBasicServices2". Replace acts on every occurrence of that digit in the id.
    ''' </summary>
    Public Sub gridBasicServicesN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)

        Dim row As GridViewRow = e.Row
        If row.DataItem Is Nothing Then
            Exit Sub
        End If

        Dim strID As String = CType(sender, GridView).ID
        Dim ValorID As String = strID.Substring(strID.Length - 1, 1)
        strID = strID.Replace(ValorID, ValorID + 1)

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            CType(e.Row.FindControl(strID), GridView).DataSource = ff_GridSource(True, "parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            CType(e.Row.FindControl(strID), GridView).DataBind()
        End If
    End Sub

    Private Sub gridAdditionalServices_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridAdditionalServices.RowDataBound
        If e.Row.DataItem Is Nothing Then
            Exit Sub
        End If

        ' ff_GridSource adds an empty parent_id column for job codes, so their rows carry
        ' node_has_children "0".
        If e.Row.DataItem("node_has_children") & "" = "1" Then
            CType(e.Row.FindControl("gridAdditionalServices1"), GridView).DataSource = ff_GridSource(False, "parent_id = '" & e.Row.DataItem("project_job_code_id").ToString & "'")
            CType(e.Row.FindControl("gridAdditionalServices1"), GridView).DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Does the same for additional services as gridBasicServicesN_RowBound, deriving the next grid
    ''' id the same way.
    ''' </summary>
    Public Sub gridAddlServicesN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim row As GridViewRow = e.Row
        If row.DataItem Is Nothing Then
            Exit Sub
        End If

        Dim strID As String = CType(sender, GridView).ID
        Dim ValorID As String = strID.Substring(strID.Length - 1, 1)
        strID = strID.Replace(ValorID, ValorID + 1)

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            CType(e.Row.FindControl(strID), GridView).DataSource = ff_GridSource(False, "parent_id = '" & e.Row.DataItem("project_job_code_id").ToString & "'")
            CType(e.Row.FindControl(strID), GridView).DataBind()
        End If
    End Sub


    ''' <summary>
    ''' Sets is_active on every project_contact id listed in hdnActiveInactive, separated by "^".
    ''' Empty entries are skipped, so "a^b^" updates two rows. Any Type other than "Active" or
    ''' "InActive" leaves setActive at 0. One project_contact object is reused for each id.
    ''' </summary>
    Private Sub fp_ActiveInactiveTeam(ByVal Type As String)
        Dim ArrList() As String
        Dim Obj_Project_Contact As project_contact
        Dim i As Integer
        Dim setActive As Integer
        Try
            Obj_Project_Contact = New project_contact

            If Type = "Active" Then
                setActive = 1
            ElseIf Type = "InActive" Then
                setActive = 0
            End If


            ArrList = Me.hdnActiveInactive.Value.Split("^"c)
            For i = 0 To ArrList.Length - 1
                If ArrList(i) = "" Then
                    Continue For
                End If
                Obj_Project_Contact.is_active = CType(setActive, Short)
                Obj_Project_Contact.project_contact_id = Guid.Parse(ArrList(i))
                Obj_Project_Contact.Update_project_contact(Obj_Project_Contact.project_contact_id)
            Next

            ' Split always returns at least one element, so ArrList(0) exists. The grid is rebound
            ' unless the field was empty. An unparsable id ends the loop in the swallowed Catch,
            ' and then no rebind happens.
            If ArrList.Length <= 1 And ArrList(0) = "" Then
                Exit Sub
            Else
                fb_bindGridContact()
            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Marks the contacts listed in hdnActiveInactive active (is_active 1).
    ''' </summary>
    Protected Sub btnActive_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        fp_ActiveInactiveTeam("Active")
    End Sub
    ''' <summary>
    ''' Marks the contacts listed in hdnActiveInactive inactive (is_active 0).
    ''' </summary>
    Protected Sub btniInactive_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        fp_ActiveInactiveTeam("InActive")
    End Sub


End Class
End Namespace
