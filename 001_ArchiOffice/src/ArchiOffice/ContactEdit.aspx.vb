Imports System.Text.RegularExpressions

Namespace ArchiOffice

''' <summary>
''' The contact page. ?ContactId= makes that contact the session's contact (Session("ContactId"),
''' which its panels read) and ?PanelToShow= names the panel page shown in it, for example
''' Contact_Invoice.aspx or Contact_Transaction.aspx (a page of the same folder). The markup holds
''' the Panel pnlPanelToShow, in which the named panel is shown in a frame.
''' </summary>
Partial Public Class ContactEdit
    Inherits System.Web.UI.Page

    Protected WithEvents pnlPanelToShow As Global.System.Web.UI.WebControls.Panel

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim lu_ContactId As Guid
        Dim ls_Panel As String
        Dim lo_Frame As HtmlGenericControl

        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
            Response.End()
        End If

        Try
            If Guid.TryParse(Request.QueryString("ContactId") & "", lu_ContactId) Then
                Session("ContactId") = lu_ContactId.ToString()
            End If

            ' Only a page name of this folder is shown: no path, no address of another site.
            ls_Panel = (Request.QueryString("PanelToShow") & "").Trim()
            If pnlPanelToShow IsNot Nothing AndAlso Regex.IsMatch(ls_Panel, "^[A-Za-z0-9_]+\.aspx$") Then
                lo_Frame = New HtmlGenericControl("iframe")
                lo_Frame.ID = "ifrPanelToShow"
                lo_Frame.Attributes("src") = ls_Panel
                lo_Frame.Attributes("frameborder") = "0"
                lo_Frame.Style("width") = "100%"
                lo_Frame.Style("height") = "700px"
                pnlPanelToShow.Controls.Add(lo_Frame)
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

End Namespace
