Imports System.Data.SqlClient

Namespace ArchiOffice

''' <summary>
''' Stand-in for the product's sign-in (markup: Default.aspx at the site root). It lists the active,
''' licensed users and signs the chosen one in: it sets the user-level session keys every page reads,
''' brings the database schema up to this version through DeployDatabaseChanges.ApplySchemaPatches,
''' and opens the Dashboard.
''' </summary>
Public Class SignIn
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lstUsers As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnSignIn As Global.System.Web.UI.WebControls.Button

    Private Const cs_Users As String = "SELECT user_id, clc_user_name FROM user_table WHERE is_active = 1 AND is_licensed = 1 AND (is_deleted IS NULL OR is_deleted = 0)"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If IsPostBack Then Exit Sub
        lstUsers.DataSource = New SQLNative().ExecuteSqlDatatable(cs_Users & " ORDER BY clc_user_name")
        lstUsers.DataTextField = "clc_user_name"
        lstUsers.DataValueField = "user_id"
        lstUsers.DataBind()
        If lstUsers.Items.Count > 0 Then lstUsers.SelectedIndex = 0 Else lblMessage.Text = "There is no active, licensed user."
    End Sub

    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSignIn.Click
        Dim ls_UserId As String = lstUsers.SelectedValue
        Dim ldt_User As DataTable = Nothing
        If ls_UserId <> "" Then
            Dim lo_Sql As New SQLNative()
            lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, New Guid(ls_UserId))
            ldt_User = lo_Sql.ExecuteSqlDatatable(cs_Users & " AND user_id = @user_id")
        End If
        If ldt_User Is Nothing OrElse ldt_User.Rows.Count = 0 Then
            lblMessage.Text = "Choose an active, licensed user."
            Exit Sub
        End If

        ' A second sign-in in the same session closes the first one's connection.
        Dim lcn_Old As SqlConnection = TryCast(Session("cnGlobal"), SqlConnection)
        If lcn_Old IsNot Nothing Then lcn_Old.Close()
        Dim lcn As New SqlConnection(SQLNative.ConnectionString)
        lcn.Open()
        Dim lcsb As New SqlConnectionStringBuilder(SQLNative.ConnectionString)

        Session("ID") = Session.SessionID
        Session("cnGlobal") = lcn
        Session("gs_user_id") = ldt_User.Rows(0)("user_id").ToString()
        Session("gs_ol_client") = 1
        Session("EmpName") = ldt_User.Rows(0)("clc_user_name").ToString()
        Session("MaximumRecords") = CInt(Val(mdlGlobalProcs.gf_GetSettings("", "MaximumRecords", "1000")))
        Session("SecContact") = Security.gf_getSecurity(Security.SecModules.Contacts)
        Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
        Session("DocSec") = Security.gf_getSecurity(Security.SecModules.Documents)
        Session("CalenderSec") = Security.gf_getSecurity(Security.SecModules.Calendar)
        Session("AccessPreferences") = Security.gf_getSecurity(Security.SecModules.Preferances)(0) = "1"
        Session("gs_ServerName") = lcsb.DataSource
        Session("gs_InitialCatalog") = lcsb.InitialCatalog
        Session("gs_saUID") = lcsb.UserID
        Session("gs_saPWD") = lcsb.Password
        Session("UseWinAuth") = If(lcsb.IntegratedSecurity, 1, 0)
        ' The dashboard fetches the update server's patch notice only for a session that has these.
        Session("PatchUpdateNotificationClosed") = False
        Session("PatchUpdateMessage") = ""

        ' It compares the database's version with this assembly's and returns at once when they match.
        DeployDatabaseChanges.ApplySchemaPatches()

        Response.Redirect("Home/Dashboard.aspx", False)
        Context.ApplicationInstance.CompleteRequest()
    End Sub

End Class

End Namespace
