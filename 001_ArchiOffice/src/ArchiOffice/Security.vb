Imports System.Data.SqlClient

''' <summary>
''' The signed-in user's privileges (Session("gs_user_id")). Each module is a privilege category
''' (security_privilege_category.module_name is the SecModules name); the user's rows in
''' user_security_privilege say which privileges are allowed. This module sits in the global namespace
''' so that "Security." means it even in files that import System.Web.
''' </summary>
Public Module Security

    Public Enum SecModules
        BillingPayments
        Calendar
        Charts
        Contacts
        Preferances
        Projects
        TimeExpense
        ''' <summary>The document privileges (Session("DocSec")).</summary>
        Documents
    End Enum

    ''' <summary>
    ''' One "0"/"1" per privilege of the module, in the order of security_privilege_id (the ids end in
    ''' the index, e.g. 00000006-0000-0000-0000-000000000101 is Projects index 101); "1" when the user is
    ''' allowed. A user without a row for a privilege gets "0". Without a signed-in user or a database,
    ''' an empty array.
    ''' </summary>
    Public Function gf_getSecurity(ByVal pe_module As SecModules) As String()
        Dim ll_rights As New List(Of String)
        Dim ls_userId As String = fp_UserId()
        If ls_userId = "" Then Return ll_rights.ToArray()
        Dim ls_sql As String = "SELECT SP.security_privilege_id, MAX(ISNULL(USP.is_allowed, 0)) AS is_allowed" &
            " FROM security_privilege SP" &
            " INNER JOIN security_privilege_category SPC ON SP.security_privilege_category_id = SPC.security_privilege_category_id" &
            " LEFT JOIN user_security_privilege USP ON USP.security_privilege_id = SP.security_privilege_id AND USP.user_id = @user_id" &
            " WHERE SPC.module_name = @module_name" &
            " GROUP BY SP.security_privilege_id ORDER BY SP.security_privilege_id"
        Try
            Dim ldt As DataTable = fp_Query(ls_sql, ls_userId, pe_module, "")
            For Each ldr As DataRow In ldt.Rows
                ll_rights.Add(If(Val(ldr("is_allowed") & "") = 1, "1", "0"))
            Next
        Catch ex As Exception
        End Try
        Return ll_rights.ToArray()
    End Function

    ''' <summary>
    ''' True when the user is allowed the privilege with this code in the module's category; False when
    ''' not, when there is no such privilege or no signed-in user.
    ''' </summary>
    Public Function gf_GetOneSecurity(ByVal pe_module As SecModules, ByVal ps_code As String) As Boolean
        Dim ls_userId As String = fp_UserId()
        If ls_userId = "" Then Return False
        Dim ls_sql As String = "SELECT MAX(ISNULL(USP.is_allowed, 0)) AS is_allowed" &
            " FROM security_privilege SP" &
            " INNER JOIN security_privilege_category SPC ON SP.security_privilege_category_id = SPC.security_privilege_category_id" &
            " INNER JOIN user_security_privilege USP ON USP.security_privilege_id = SP.security_privilege_id" &
            " WHERE USP.user_id = @user_id AND SPC.module_name = @module_name AND SP.code = @code"
        Try
            Dim ldt As DataTable = fp_Query(ls_sql, ls_userId, pe_module, ps_code)
            Return ldt.Rows.Count > 0 AndAlso Val(ldt.Rows(0)("is_allowed") & "") = 1
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function fp_UserId() As String
        If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then Return ""
        Dim lo_user As Object = HttpContext.Current.Session("gs_user_id")
        If lo_user Is Nothing Then Return ""
        Dim lg_user As Guid
        If Not Guid.TryParse(lo_user.ToString(), lg_user) Then Return ""
        Return lg_user.ToString()
    End Function

    Private Function fp_Query(ByVal ps_sql As String, ByVal ps_userId As String, ByVal pe_module As SecModules, ByVal ps_code As String) As DataTable
        Dim lb_close As Boolean
        Dim lcn As SqlConnection = mdlData.fp_OpenConnection(mdlData.fp_SessionConnection(), lb_close)
        Try
            Using lcmd As New SqlCommand(ps_sql, lcn)
                lcmd.Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = New Guid(ps_userId)
                lcmd.Parameters.Add("@module_name", SqlDbType.VarChar, 50).Value = pe_module.ToString()
                lcmd.Parameters.Add("@code", SqlDbType.VarChar, 100).Value = If(ps_code, "")
                Dim ldt As New DataTable
                Using lda As New SqlDataAdapter(lcmd)
                    lda.Fill(ldt)
                End Using
                Return ldt
            End Using
        Finally
            If lb_close Then lcn.Close()
        End Try
    End Function

End Module
