' Declares the controls of a home page that has a head, a form, an info element, a main message
' label and a bottom panel. It also holds help, print and action links and image buttons for find
' all, my list, new, save, find, refind and delete all. Each field is WithEvents, so event
' handlers can attach to these controls through Handles clauses.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ArchiOffice
Public Class _Home
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents info As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMainMessage As System.Web.UI.WebControls.Label
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel
    Protected WithEvents lnkhelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnk_action As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmd_findall As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmd_mylist As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmd_new As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmd_save As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmd_find As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmd_refind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmd_deleteAll As System.Web.UI.WebControls.ImageButton

End Class
End Namespace
