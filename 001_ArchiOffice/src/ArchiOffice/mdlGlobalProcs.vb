Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Security.AccessControl

Namespace ArchiOffice

''' <summary>
''' Procedures the pages share: the session time-out notice, settings, quick search, date ranges, the
''' sync log of deleted events and folder permissions. Database work goes through the session's
''' connection (Session("cnGlobal")).
''' </summary>
Module mdlGlobalProcs

#Region "Session"

    ''' <summary>
    ''' Sets gs_SessionExpireMessage and gs_SessionExpireMessageRoot, the notice a page writes when the
    ''' request's session is not the signed-in one. Its icon and sign-in link are site-absolute, so it
    ''' reads the same from any folder.
    ''' </summary>
    Public Sub gp_DisplaySessionTimeOutMessage()
        Dim ls_root As String = "/"
        Try
            If HttpRuntime.AppDomainAppVirtualPath IsNot Nothing Then ls_root = VirtualPathUtility.AppendTrailingSlash(HttpRuntime.AppDomainAppVirtualPath)
        Catch ex As Exception
        End Try
        gs_SessionExpireMessage = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:420px;left:250px;color: #9F6000;background-color: #FEEFB3;background-image: url(""" & ls_root & "imagescss/AlertIcons/info.png"");'><center>Your session has expired.<br>Please <a href='" & ls_root & "' target='_top'>sign in</a> again.<br></center></div>"
        gs_SessionExpireMessageRoot = gs_SessionExpireMessage
    End Sub

#End Region

#Region "Dates"

    ''' <summary>
    ''' A date for an SQL literal: MM/dd/yyyy text (or the server's own date text) as yyyy-MM-dd, which
    ''' SQL Server reads the same whatever its language. "" for empty text or text that is no date.
    ''' Example: "12/25/2013" gives "2013-12-25".
    ''' </summary>
    Public Function gf_GetMeDate(ByVal ps_date As String) As String
        Dim ld_date As Date
        Dim ls_text As String = If(ps_date, "").Trim()
        If ls_text = "" Then Return ""
        If Not Date.TryParseExact(ls_text, {"MM/dd/yyyy", "M/d/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "MM/dd/yyyy HH:mm", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, ld_date) _
            AndAlso Not Date.TryParse(ls_text, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, ld_date) Then
            Return ""
        End If
        Return ld_date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The first and last day of a named range as the date-range control lists them: Today, Yesterday,
    ''' This Week, Last Week (weeks Sunday to Saturday), This Month, Last Month, This Quarter, Last
    ''' Quarter, This Year, Last Year, Year to Date. Other names leave both dates as they are.
    ''' </summary>
    Public Sub gp_selStaticDate(ByVal ps_range As String, ByRef pd_from As Date, ByRef pd_to As Date)
        Dim ld_today As Date = Date.Today
        Dim ld_week As Date = ld_today.AddDays(-CInt(ld_today.DayOfWeek))
        Dim ld_month As New Date(ld_today.Year, ld_today.Month, 1)
        Dim ld_quarter As New Date(ld_today.Year, ((ld_today.Month - 1) \ 3) * 3 + 1, 1)
        Dim ld_year As New Date(ld_today.Year, 1, 1)
        Select Case If(ps_range, "").Trim().ToUpperInvariant()
            Case "TODAY"
                pd_from = ld_today : pd_to = ld_today
            Case "YESTERDAY"
                pd_from = ld_today.AddDays(-1) : pd_to = pd_from
            Case "THIS WEEK"
                pd_from = ld_week : pd_to = ld_week.AddDays(6)
            Case "LAST WEEK"
                pd_from = ld_week.AddDays(-7) : pd_to = ld_week.AddDays(-1)
            Case "THIS MONTH"
                pd_from = ld_month : pd_to = ld_month.AddMonths(1).AddDays(-1)
            Case "LAST MONTH"
                pd_from = ld_month.AddMonths(-1) : pd_to = ld_month.AddDays(-1)
            Case "THIS QUARTER"
                pd_from = ld_quarter : pd_to = ld_quarter.AddMonths(3).AddDays(-1)
            Case "LAST QUARTER"
                pd_from = ld_quarter.AddMonths(-3) : pd_to = ld_quarter.AddDays(-1)
            Case "THIS YEAR"
                pd_from = ld_year : pd_to = ld_year.AddYears(1).AddDays(-1)
            Case "LAST YEAR"
                pd_from = ld_year.AddYears(-1) : pd_to = ld_year.AddDays(-1)
            Case "YEAR TO DATE"
                pd_from = ld_year : pd_to = ld_today
        End Select
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' A setting from tbl_Systemsettings: the value of (user, key), where user "" holds firm-wide keys.
    ''' ps_default when there is none, it is NULL, and on any error. Never Nothing. ps_type is "String".
    ''' </summary>
    Public Function gf_GetSettings(ByVal ps_user As String, ByVal ps_key As String, Optional ByVal ps_default As String = "", Optional ByVal ps_type As String = "String") As String
        Dim ls_default As String = If(ps_default, "")
        Try
            Dim lb_close As Boolean
            Dim lo_value As Object
            Dim lcn As SqlConnection = fp_OpenConnection(fp_SessionConnection(), lb_close)
            Try
                Using lcmd As New SqlCommand("SELECT TOP 1 setting_value FROM tbl_Systemsettings WHERE user_id = @user_id AND setting_key = @setting_key", lcn)
                    lcmd.Parameters.Add("@user_id", SqlDbType.VarChar, 50).Value = If(ps_user, "")
                    lcmd.Parameters.Add("@setting_key", SqlDbType.VarChar, 200).Value = If(ps_key, "")
                    lo_value = lcmd.ExecuteScalar()
                End Using
            Finally
                If lb_close Then lcn.Close()
            End Try
            If lo_value Is Nothing OrElse IsDBNull(lo_value) Then Return ls_default
            Return lo_value.ToString()
        Catch ex As Exception
            Return ls_default
        End Try
    End Function

    ''' <summary>
    ''' Stores a setting in tbl_Systemsettings: the row of (user, key) gets the value, or a new row is
    ''' added. A failure leaves the stored value as it was.
    ''' </summary>
    Public Sub gf_WriteSettings(ByVal ps_user As String, ByVal ps_key As String, ByVal ps_value As String)
        Try
            Dim lb_close As Boolean
            Dim lcn As SqlConnection = fp_OpenConnection(fp_SessionConnection(), lb_close)
            Try
                Using lcmd As New SqlCommand("UPDATE tbl_Systemsettings SET setting_value = @setting_value WHERE user_id = @user_id AND setting_key = @setting_key", lcn)
                    lcmd.Parameters.Add("@setting_value", SqlDbType.VarChar, -1).Value = If(ps_value Is Nothing, CObj(DBNull.Value), ps_value)
                    lcmd.Parameters.Add("@user_id", SqlDbType.VarChar, 50).Value = If(ps_user, "")
                    lcmd.Parameters.Add("@setting_key", SqlDbType.VarChar, 200).Value = If(ps_key, "")
                    If lcmd.ExecuteNonQuery() = 0 Then
                        lcmd.CommandText = "INSERT INTO tbl_Systemsettings (setting_id, user_id, setting_key, setting_value) VALUES (@setting_id, @user_id, @setting_key, @setting_value)"
                        lcmd.Parameters.Add("@setting_id", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                        lcmd.ExecuteNonQuery()
                    End If
                End Using
            Finally
                If lb_close Then lcn.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Search"

    ''' <summary>
    ''' The rows of ps_baseSql that contain ps_find in any of the columns: ps_baseSql gets
    ''' "(column1 LIKE '%find%' OR ...)" as its WHERE clause, or added to the WHERE clause it has. Empty
    ''' ps_find gives every row. ps_table (" invoice", " event", ...) becomes Search.currentTable. A
    ''' failing query gives a table without rows.
    ''' </summary>
    Public Function gf_QuickSearchTable(ByVal ps_baseSql As String, ByVal ps_table As String, ByVal ps_columns() As String, ByVal ps_find As String) As DataTable
        Dim ls_sql As String = ps_baseSql
        Dim ls_find As String = If(ps_find, "").Trim()
        Search.currentTable = If(ps_table, "").Trim()
        If ls_find <> "" AndAlso ps_columns IsNot Nothing AndAlso ps_columns.Length > 0 Then
            Dim ll_conditions As New List(Of String)
            For Each ls_column As String In ps_columns
                If Not String.IsNullOrEmpty(ls_column) Then ll_conditions.Add(ls_column & " LIKE @find")
            Next
            ls_sql = fp_AddCondition(ps_baseSql, "(" & String.Join(" OR ", ll_conditions.ToArray()) & ")")
        End If
        Try
            Dim lb_close As Boolean
            Dim lcn As SqlConnection = fp_OpenConnection(fp_SessionConnection(), lb_close)
            Try
                Using lcmd As New SqlCommand(ls_sql, lcn)
                    lcmd.Parameters.Add("@find", SqlDbType.VarChar, 500).Value = "%" & ls_find & "%"
                    Dim ldt As New DataTable(Search.currentTable)
                    Using lda As New SqlDataAdapter(lcmd)
                        lda.Fill(ldt)
                    End Using
                    Return ldt
                End Using
            Finally
                If lb_close Then lcn.Close()
            End Try
        Catch ex As Exception
            Return New DataTable(Search.currentTable)
        End Try
    End Function

    ''' <summary>
    ''' Adds a condition to a statement: after its own top-level WHERE with AND, else as a new WHERE,
    ''' before a top-level GROUP BY or ORDER BY. Text in quotes or parentheses is not looked at.
    ''' </summary>
    Private Function fp_AddCondition(ByVal ps_sql As String, ByVal ps_condition As String) As String
        Dim li_depth As Integer = 0
        Dim lb_quoted As Boolean = False
        Dim li_where As Integer = -1
        Dim li_tail As Integer = -1
        Dim ls_upper As String = ps_sql.ToUpperInvariant()
        For li_pos As Integer = 0 To ps_sql.Length - 1
            Dim lc As Char = ps_sql(li_pos)
            If lc = "'"c Then lb_quoted = Not lb_quoted
            If lb_quoted Then Continue For
            If lc = "("c Then li_depth += 1
            If lc = ")"c Then li_depth -= 1
            If li_depth <> 0 OrElse (li_pos > 0 AndAlso (Char.IsLetterOrDigit(ps_sql(li_pos - 1)) OrElse ps_sql(li_pos - 1) = "_"c)) Then Continue For
            If fp_WordAt(ls_upper, li_pos, "WHERE") Then li_where = li_pos
            If li_tail < 0 AndAlso (fp_WordAt(ls_upper, li_pos, "GROUP BY") OrElse fp_WordAt(ls_upper, li_pos, "ORDER BY")) Then li_tail = li_pos
        Next
        If li_tail < 0 Then li_tail = ps_sql.Length
        If li_where >= 0 AndAlso li_where < li_tail Then
            Return ps_sql.Substring(0, li_tail).TrimEnd() & " AND " & ps_condition & " " & ps_sql.Substring(li_tail)
        End If
        Return ps_sql.Substring(0, li_tail).TrimEnd() & " WHERE " & ps_condition & " " & ps_sql.Substring(li_tail)
    End Function

    Private Function fp_WordAt(ByVal ps_upper As String, ByVal pi_pos As Integer, ByVal ps_word As String) As Boolean
        If String.CompareOrdinal(ps_upper, pi_pos, ps_word, 0, ps_word.Length) <> 0 Then Return False
        Dim li_end As Integer = pi_pos + ps_word.Length
        Return li_end >= ps_upper.Length OrElse Not (Char.IsLetterOrDigit(ps_upper(li_end)) OrElse ps_upper(li_end) = "_"c)
    End Function

#End Region

#Region "Sync"

    ''' <summary>
    ''' Logs a deleted event for the users' synchronisation: each user_sync_event row of the event
    ''' (ps_id an event_id), or of every event of the series (pb_series: ps_id an event_recurrence_id),
    ''' becomes a sync_deleted_items row of item type "Event" with its sync ids, as Contact.Delete does
    ''' for contacts. Call it before the event rows go. The event list passes no user ("" = all), False
    ''' and False for the rest. An id that is no event id or series id logs nothing.
    ''' </summary>
    Public Sub gpAddIn_sync_deleted_items(ByVal ps_id As String, ByVal pb_series As Boolean, ByVal ps_userId As String, ByVal pb_toDo As Boolean, ByVal pb_deleteSyncRows As Boolean)
        Dim ll_eventId As Long
        Dim lg_seriesId As Guid
        Dim ls_where As String
        If pb_series Then
            If Not Guid.TryParse(If(ps_id, "").Trim(), lg_seriesId) Then Exit Sub
            ls_where = " WHERE event_id IN (SELECT event_id FROM event WHERE event_recurrence_id = @series_id)"
        Else
            If Not Long.TryParse(If(ps_id, "").Trim(), ll_eventId) Then Exit Sub
            ls_where = " WHERE event_id = @event_id"
        End If
        Dim lb_close As Boolean
        Dim lcn As SqlConnection = fp_OpenConnection(fp_SessionConnection(), lb_close)
        Try
            Using lcmd As New SqlCommand("SELECT * FROM user_sync_event" & ls_where, lcn)
                lcmd.Parameters.Add("@series_id", SqlDbType.UniqueIdentifier).Value = lg_seriesId
                lcmd.Parameters.Add("@event_id", SqlDbType.Int).Value = CInt(Math.Min(ll_eventId, Integer.MaxValue))
                Dim ldt_sync As New DataTable
                Using lda As New SqlDataAdapter(lcmd)
                    lda.Fill(ldt_sync)
                End Using
                For Each ldr As DataRow In ldt_sync.Rows
                    Using lcmd_log As New SqlCommand("INSERT INTO sync_deleted_items (sync_deleted_item_id, ol_client_id, item_type, sync_id_outlook, sync_id_entourage, sync_id_apple, event_id, delete_date, user_id) VALUES (@id, @ol_client_id, @item_type, @outlook, @entourage, @apple, @event_id, getdate(), @user_id)", lcn)
                        lcmd_log.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                        lcmd_log.Parameters.Add("@ol_client_id", SqlDbType.Int).Value = If(IsDBNull(ldr("ol_client_id")), 1, ldr("ol_client_id"))
                        lcmd_log.Parameters.Add("@item_type", SqlDbType.VarChar, 50).Value = "Event"
                        lcmd_log.Parameters.Add("@outlook", SqlDbType.VarChar, 255).Value = ldr("sync_id_outlook")
                        lcmd_log.Parameters.Add("@entourage", SqlDbType.VarChar, 255).Value = ldr("sync_id_entourage")
                        lcmd_log.Parameters.Add("@apple", SqlDbType.VarChar, 255).Value = ldr("sync_id_apple")
                        lcmd_log.Parameters.Add("@event_id", SqlDbType.Int).Value = ldr("event_id")
                        lcmd_log.Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = ldr("user_id")
                        lcmd_log.ExecuteNonQuery()
                    End Using
                Next
            End Using
        Finally
            If lb_close Then lcn.Close()
        End Try
    End Sub

#End Region

#Region "Folder permissions"

    ''' <summary>
    ''' Grants full control on a folder (and what it holds) to the web and service accounts: ASPNET,
    ''' NETWORK SERVICE, IUSR and IIS_IUSRS. Each grant that fails (an unknown account, or a system
    ''' without Windows access rules) is skipped.
    ''' </summary>
    Public Sub gp_ApplyFolderPermission(ByVal pdInfo As DirectoryInfo)
        Dim ldSecurity As DirectorySecurity
        Try
            ldSecurity = pdInfo.GetAccessControl()
        Catch ex As Exception
            Exit Sub
        End Try
        For Each ls_account As String In {Environment.MachineName & "\ASPNET", "NETWORK SERVICE", "IUSR"}
            Try
                ldSecurity.AddAccessRule(New FileSystemAccessRule(ls_account, FileSystemRights.FullControl, AccessControlType.Allow))
                ldSecurity.AddAccessRule(New FileSystemAccessRule(ls_account, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))
                pdInfo.SetAccessControl(ldSecurity)
            Catch ex As Exception
            End Try
        Next
        Try
            ldSecurity.AddAccessRule(New FileSystemAccessRule("IIS_IUSRS", FileSystemRights.FullControl, AccessControlType.Allow))
            ldSecurity.AddAccessRule(New FileSystemAccessRule("IIS_IUSRS", FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.InheritOnly, AccessControlType.Allow))
            pdInfo.SetAccessControl(ldSecurity)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Grants full control on one file to NETWORK SERVICE and the machine's ASPNET, IUSR and IIS_IUSRS;
    ''' each grant that fails is skipped.
    ''' </summary>
    Public Sub gp_ApplyFolderFilePermission(ByVal ps_filePathAndName As String)
        For Each ls_account As String In {"NETWORK SERVICE", Environment.MachineName & "\ASPNET", Environment.MachineName & "\IUSR", Environment.MachineName & "\IIS_IUSRS"}
            Try
                Dim lfSecurity As FileSecurity = File.GetAccessControl(ps_filePathAndName)
                lfSecurity.AddAccessRule(New FileSystemAccessRule(ls_account, FileSystemRights.FullControl, AccessControlType.Allow))
                File.SetAccessControl(ps_filePathAndName, lfSecurity)
            Catch ex As Exception
            End Try
        Next
    End Sub

#End Region

End Module

End Namespace
