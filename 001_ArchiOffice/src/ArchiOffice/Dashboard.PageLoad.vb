' Builds the home dashboard page for a signed-in user. Page_Load first ends the response if the
' session has expired, and publishes product values to client script. On first load only, it
' decides whether to show the patch-update notice, caching the text in session state. It then
' applies chart security, loads settings and builds the dashboard. fp_SetSecurityForCharts locks
' the six chart check boxes when the Charts permission value is not "1".
Imports System.Threading
Imports System.Web.UI
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Web.Hosting
Imports System.Drawing
Imports System.text
Imports System.Web.Configuration
Imports System.Management

Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page

#Region "Declarations"

    ' Variables 

#End Region

#Region "Page_Load"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'If the session ID is different than the server session ID,redirect to Login Page

        If (Session("ID") <> Session.SessionID) Then

            MaintainScrollPositionOnPostBack = False

            'Display the Session Timeout message and Redirect to Login Page
            mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()

            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)

            ' Response.End stops the request here, so the security checks and dashboard building
            ' below never run for an expired session.
            Response.End()

        End If

        ' These hidden fields expose the product flavor and mode to client-side script on every
        ' request, postbacks included.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)

        ' ToUpper makes the mode comparison case-insensitive. The news address is written into a
        ' module-level value, not into the session.
        If mdlGlobalDeclarations.gs_ProductMode.ToUpper() = "ENGINEEROFFICE" Then

            mdlGlobalDeclarations.gc_NewsURL = "http://www.brinomex.com/Userservice/EO2013_News.txt"

        End If

        ' This runs on every request, unlike the setup inside the IsPostBack block.
        fp_GetDashboardState(hdnDashboardState)

        If Not Page.IsPostBack Then

            AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
            ' The result is kept in the session because fp_SetSecurityForCharts reads element 1 of
            ' it.
            Session("SecDashBoard") = Security.gf_getSecurity(Security.SecModules.Charts)

            'Bug #1313-Genaralizing patch updates
            If Session("PatchUpdateNotificationClosed") IsNot Nothing Then
                ' The notice logic runs only while the user has not closed it during this session.
                If Session("PatchUpdateNotificationClosed") = False Then

                    Dim strPush As String = ""
                    Dim arrUserID() As String = Nothing
                    Dim ls_ShowList As String
                    Dim sShow As String = ""
                    Dim index As Integer

                    ls_ShowList = gf_GetSettings(strPush, "UsersForUpdatePatchNotification", "", "String")

                    If ls_ShowList.Trim <> "" Then
                        ' This wraps the whole list in quotes and turns each separator into a
                        ' quote-comma-quote. For example, u1, Chr(254), u2 becomes 'u1','u2', so
                        ' every entry carries its own quotes.
                        ls_ShowList = "'" & ls_ShowList & "'"
                        ls_ShowList = ls_ShowList.Replace(",", "','").Replace(";", "','").Replace(Chr(254), "','")
                    End If

                    Try
                        ' After the replacement above there are no semicolons left, so this
                        ' Replace only matters when the list was empty. For example, a setting of
                        ' u1;u2 becomes 'u1','u2', and the split gives 'u1' and 'u2' with their
                        ' quotes.
                        sShow = Replace(ls_ShowList, ";", ",")

                        If sShow <> "" Then
                            arrUserID = sShow.Split(",")
                            Session("ls_ShowPatchUpdateMessageTo") = ls_ShowList
                        End If
                        'Comma is the conditional string,which is used to split values from database,If database acquire ';' in that case to get the values into the Array ',' is placed in the whole script.
                        'If User is matched with the value than message is shown.

                        If arrUserID IsNot Nothing Then

                            If arrUserID.Length > 0 Then
                                Dim search As String
                                ' The user ID is wrapped in quotes because every array entry still
                                ' carries them.
                                search = "'" & Session("gs_user_id").ToString & "'"
                                ' BinarySearch needs a sorted array, and both calls use the same
                                ' default string comparer. Without this sort, matches could be
                                ' missed.
                                Array.Sort(arrUserID)
                                index = Array.BinarySearch(arrUserID, search)

                                ' A negative index means the user is not in the list, so the
                                ' notice is hidden.
                                If index >= 0 Then
                                    ' The update text is fetched at most once per session. After
                                    ' that, the "1" flag makes later first loads reuse the cached
                                    ' message.
                                    If Session("PatchUpdateMessage") = "" OrElse Session("PathMessageSelectd") Is Nothing Then
                                        Session("PatchUpdateMessage") = mdlPatchUpdate.gp_GetUpdates(True)
                                        Session("PathMessageSelectd") = "1"
                                    End If

                                    lblMainMessage.Text = Session("PatchUpdateMessage")

                                    If lblMainMessage.Text <> "" Then
                                        info.Visible = True
                                        lblMainMessage.Visible = True
                                    End If

                                Else
                                    info.Visible = False
                                    lblMainMessage.Visible = False
                                End If

                            End If
                        Else

                            ' An empty user list means no restriction, so every user gets the
                            ' notice.
                            If Session("PatchUpdateMessage") = "" OrElse Session("PathMessageSelectd") Is Nothing Then
                                Session("PatchUpdateMessage") = mdlPatchUpdate.gp_GetUpdates(True)
                                Session("PathMessageSelectd") = "1"
                            End If

                            lblMainMessage.Text = Session("PatchUpdateMessage")

                            If lblMainMessage.Text <> "" Then
                                info.Visible = True
                                lblMainMessage.Visible = True
                            End If

                        End If

                    Catch ex As Exception

                    End Try

                End If

            End If

            'END OF BUG #1313
            fp_GetDashboardSettings()
            ' This runs before fp_BuildDashboard, so the chart check boxes are already cleared
            ' when the dashboard is built.
            fp_SetSecurityForCharts()
            fp_BuildDashboard()


        End If

        ' The chart filters are reapplied on every request, including postbacks.
        fp_SetFiltersOnCharts()

    End Sub

#End Region

#Region " Set Security for Charts "

    ''' <summary>
    ''' When the second security element is set but is not "1", each chart check box is unchecked.
    ''' Its click handler shows the Charts security message and returns false, so the click goes no
    ''' further. When that element is Nothing, or equals "1", the boxes are left as they are.
    ''' </summary>
    Function fp_SetSecurityForCharts()
        If Session("SecDashBoard")(1) IsNot Nothing Then
            If Session("SecDashBoard")(1) <> "1" Then

                chkInvoicing.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkProfitability.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkRealization.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkAR.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkTEChart.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkHours.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")

                chkInvoicing.Checked = False
                chkProfitability.Checked = False
                chkRealization.Checked = False
                chkAR.Checked = False
                chkTEChart.Checked = False
                chkHours.Checked = False
            End If

        End If
    End Function

#End Region

End Class
End Namespace
