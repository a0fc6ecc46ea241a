Imports System.Data.SqlClient

''' <summary>
''' Rows for the page tests, written straight into the started site's database (database ArchiOffice
''' on the SQL Server stand-in; AO_TEST_DB_CONNECTION overrides it). Each test makes the users,
''' projects, slips and events it needs; names carry a fresh tag so that tests do not meet.
''' </summary>
Public NotInheritable Class SiteData

    ''' <summary>
    ''' A non-empty AO_TEST_DB_CONNECTION wins, and otherwise the built-in local connection string
    ''' is used.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString As String
        Get
            Dim cs As String = Environment.GetEnvironmentVariable("AO_TEST_DB_CONNECTION")
            Return If(String.IsNullOrEmpty(cs), "Data Source=127.0.0.1,1433;Initial Catalog=ArchiOffice;User ID=sa;Password=admin;", cs)
        End Get
    End Property

    ''' <summary>A short tag unique to this call, for names.</summary>
    Public Shared Function Tag() As String
        ' Eight of a new GUID's 32 hex digits, about 4.3 billion values.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Runs a statement; args are @p0, @p1, ... (Nothing is NULL).</summary>
    Public Shared Function Exec(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
        ' Every call opens and disposes its own connection, with no transaction spanning calls, so
        ' each statement commits alone.
        Using cn As New SqlConnection(ConnectionString), cmd As SqlCommand = Command(cn, sql, args)
            cn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Using cn As New SqlConnection(ConnectionString), cmd As SqlCommand = Command(cn, sql, args)
            cn.Open()
            ' ExecuteScalar returns the first column of the first row, Nothing when there is no
            ' row, and DBNull.Value when that column is NULL.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Shared Function Table(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
        Using cn As New SqlConnection(ConnectionString), cmd As SqlCommand = Command(cn, sql, args)
            ' Fill opens the closed connection itself and closes it again.
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    Private Shared Function Command(ByVal cn As SqlConnection, ByVal sql As String, ByVal args() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, cn)
        For i As Integer = 0 To args.Length - 1
            ' Arguments bind by position to @p0, @p1 and so on, with Nothing sent as DBNull.Value;
            ' AddWithValue takes the SQL type from the .NET value's type.
            cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>An active, licensed user (with its own contact); with allowAll every privilege is
    ''' allowed, else none.</summary>
    Public Shared Function NewUser(ByVal name As String, Optional ByVal allowAll As Boolean = True, Optional ByVal active As Integer = 1, Optional ByVal licensed As Integer = 1) As Guid
        Dim userId As Guid = Guid.NewGuid(), contactId As Guid = Guid.NewGuid()
        ' The user's contact is written first, since user_table refers to it by contact_id.
        Exec("INSERT INTO contact (contact_id, contact_name, first_name, last_name, user_id, ol_client_id, clc_flag_active) VALUES (@p0, @p1, @p1, '', @p2, 1, 1)", contactId, name, userId)
        Exec("INSERT INTO user_table (user_id, contact_id, clc_user_name, initials, status, is_active, is_deleted, is_licensed, todo_look_ahead, ol_client_id) VALUES (@p0, @p1, @p2, 'T', 'Active', @p3, 0, @p4, 7, 1)", userId, contactId, name, active, licensed)
        ' One row per security_privilege row, all of them allowed or all denied, so privilege
        ' checks find an entry for every privilege.
        Exec("INSERT INTO user_security_privilege (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id, is_custom) SELECT newid(), security_privilege_id, @p0, @p1, 1, 0 FROM security_privilege", If(allowAll, 1, 0), userId)
        Return userId
    End Function

    ''' <summary>A project the user is an active member of.</summary>
    Public Shared Function NewProject(ByVal memberId As Guid, ByVal number As String, ByVal name As String, Optional ByVal status As String = "Active", Optional ByVal principal As Object = Nothing,
                               Optional ByVal department As String = Nothing, Optional ByVal typeDisplay As String = Nothing) As Guid
        Dim projectId As Guid = Guid.NewGuid()
        ' principal is an Object so that Nothing binds as NULL, while a Guid binds as a principal
        ' id; every project is billable.
        Exec("INSERT INTO project (project_id, project_number, project_name, status, department, principle_id, project_type_display, ol_client_id, flag_billable) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 1, 1)",
             projectId, number, name, status, department, principal, typeDisplay)
        ' The active membership row is what makes this "a project the user is an active member
        ' of".
        Exec("INSERT INTO project_member (project_member_id, project_id, user_id, ol_client_id, flag_active) VALUES (newid(), @p0, @p1, 1, 1)", projectId, memberId)
        Return projectId
    End Function

    ''' <summary>A time slip (expense = False: hours at the rates) or an expense slip (its total).</summary>
    Public Shared Function NewSlip(ByVal userId As Guid, ByVal projectId As Guid, ByVal day As Date, ByVal hours As Double, Optional ByVal expense As Boolean = False, Optional ByVal total As Double = 0,
                            Optional ByVal billRate As Double = 100, Optional ByVal costRate As Double = 40, Optional ByVal chargeStatus As Integer = 1, Optional ByVal reimbursable As Integer = 0) As Guid
        Dim slipId As Guid = Guid.NewGuid()
        Exec("INSERT INTO time_expense (time_expense_id, slip_date, project_id, user_id, hours, bill_rate, cost_rate, total, slip_type_id, charge_status_id, flag_reimbursable, ol_client_id, description) " &
             "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, 1, 'test slip')",
             slipId, day.Date, projectId, userId, If(expense, CObj(Nothing), hours), billRate, costRate, If(expense, total, hours * billRate), If(expense, 2, 1), chargeStatus, reimbursable)
        Return slipId
    End Function

    ''' <summary>An event of type 1 milestone, 2 to-do or 3 appointment with the user as attendee; gives its id.</summary>
    Public Shared Function NewEvent(ByVal type As Integer, ByVal name As String, ByVal start As Date, ByVal attendee As Guid, Optional ByVal projectId As Object = Nothing, Optional ByVal done As Integer = 0) As Integer
        ' Type 1 gives "00000001-0000-0000-0000-000000000000"; a type of two or more digits makes
        ' the string too long, and New Guid throws.
        Dim typeId As String = "0000000" & type & "-0000-0000-0000-000000000000"
        ' Insert and select run as one batch, and the id returned is the highest event_id carrying
        ' that name.
        Dim eventId As Integer = CInt(Scalar("INSERT INTO event (ol_client_id, name, event_date, start_datetime, end_datetime, event_type_id, project_id, flag_progress_done) VALUES (1, @p0, @p1, @p2, @p2, @p3, @p4, @p5); SELECT MAX(event_id) FROM event WHERE name = @p0",
                                             name, start.Date, start, New Guid(typeId), projectId, done))
        Exec("INSERT INTO event_attendee (event_attendee_id, event_id, user_id, ol_client_id) VALUES (newid(), @p0, @p1, 1)", eventId, attendee)
        Return eventId
    End Function

    ''' <summary>A contact on the user's contact list.</summary>
    Public Shared Function NewContact(ByVal userId As Guid, ByVal name As String, Optional ByVal company As String = "") As Guid
        Dim contactId As Guid = Guid.NewGuid()
        ' company defaults to "" rather than NULL.
        Exec("INSERT INTO contact (contact_id, contact_name, company_name, ol_client_id, clc_flag_active) VALUES (@p0, @p1, @p2, 1, 1)", contactId, name, company)
        Exec("INSERT INTO user_contact (user_contact_id, user_id, contact_id, ol_client_id) VALUES (newid(), @p0, @p1, 1)", userId, contactId)
        Return contactId
    End Function

    ''' <summary>A finalized invoice of the project.</summary>
    Public Shared Function NewInvoice(ByVal projectId As Guid, ByVal day As Date, ByVal amount As Double, ByVal remaining As Double, Optional ByVal tax As Double = 0) As Guid
        Dim invoiceId As Guid = Guid.NewGuid()
        ' The invoice number is a fresh tag, and paid is amount minus remaining: 1,000 with 400
        ' remaining gives 600 paid.
        Exec("INSERT INTO invoice (invoice_id, invoice_number, invoice_date, project_id, ol_client_id, invoice_amount, invoice_paid, invoice_remaining, tax_amount1, tax_amount2, flag_finalized) VALUES (@p0, @p1, @p2, @p3, 1, @p4, @p5, @p6, @p7, 0, 1)",
             invoiceId, Tag(), day.Date, projectId, amount, amount - remaining, remaining, tax)
        Return invoiceId
    End Function

    ''' <summary>The user's dashboard panel check box (home row) for a panel name.</summary>
    Public Shared Sub SetPanel(ByVal userId As Guid, ByVal homeName As String, ByVal shown As Boolean)
        ' flag_system stores whether the panel is shown, 1 or 0.
        Exec("INSERT INTO home (home_id, home_name, user_id, flag_system, ol_client_id) VALUES (newid(), @p0, @p1, @p2, 1)", homeName, userId, If(shown, 1, 0))
    End Sub

End Class
