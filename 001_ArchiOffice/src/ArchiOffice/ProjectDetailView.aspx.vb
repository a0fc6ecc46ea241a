Namespace ArchiOffice

''' <summary>
''' The project page (Project/ProjectDetailView.aspx), as ContactEdit is the contact page. ?pid= makes
''' that project the session's project (Session("pid"), which its panels read) and ?PanelToShow= names
''' the panel page shown in it, a page of the same folder with or without its own query, for example
''' ProjectGeneral.aspx or ProjectSlipsFilters.aspx?stype=E. The panel is shown in a frame in the Panel
''' pnlPanelToShow.
''' </summary>
Partial Public Class ProjectDetailView
    Inherits System.Web.UI.Page

    Protected WithEvents pnlPanelToShow As Global.System.Web.UI.WebControls.Panel

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim lu_ProjectId As Guid
        Dim ls_Panel As String
        Dim lo_Frame As HtmlGenericControl

        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
            Response.End()
        End If

        If Guid.TryParse(Request.QueryString("pid") & "", lu_ProjectId) Then Session("pid") = lu_ProjectId.ToString()

        ' Only a page name of this folder is shown (with a plain query): no path, no address of another site.
        ls_Panel = (Request.QueryString("PanelToShow") & "").Trim()
        If RegularExpressions.Regex.IsMatch(ls_Panel, "^[A-Za-z0-9_]+\.aspx(\?[A-Za-z0-9_=&]*)?$") Then
            lo_Frame = New HtmlGenericControl("iframe")
            lo_Frame.ID = "ifrPanelToShow"
            lo_Frame.Attributes("src") = ls_Panel
            lo_Frame.Attributes("frameborder") = "0"
            lo_Frame.Style("width") = "100%"
            lo_Frame.Style("height") = "700px"
            pnlPanelToShow.Controls.Add(lo_Frame)
        End If
    End Sub

End Class

End Namespace
