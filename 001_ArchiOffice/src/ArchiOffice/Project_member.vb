' Reads and writes rows of the project_member table for one member of a project.
' gf_GetMemberDetail is a standalone lookup that opens its own connection and returns the bill
' rate and role for a user and project pair. An instance is filled through its properties and then
' saved with Insert_project_member or one of the Update_project_member overloads. Those load the
' table through a SqlDataAdapter on the connection kept in the web session under "cnGlobal", copy
' only the fields that were set, and let a SqlCommandBuilder generate the write. The Delete
' overloads send a DELETE through SQLNative instead.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System

Namespace ArchiOffice

Public Class Project_member

#Region "Shared Functions"

    ''' <summary>
    ''' Returns a table named project_member holding every row that matches both ids; it is empty,
    ''' not Nothing, when the user is not on the project. A NULL bill_rate comes back as 0 because
    ''' of the isnull in the query, so callers can read it as a number without a DBNull check.
    ''' </summary>
    Public Shared Function gf_GetMemberDetail(ByVal user_id As System.Guid, ByVal project_id As System.Guid) As DataTable
        Try
            ' The connection comes from SQLNative.ConnectionString rather than the session, and
            ' the Using block closes it after Fill; the returned DataTable still holds its rows
            ' because Fill copies them into memory.
            Using Conn As New SqlConnection(SQLNative.ConnectionString)
                If Conn.State <> ConnectionState.Open Then
                    Conn.Open()
                End If

                Dim Cmd As SqlCommand
                Cmd = Conn.CreateCommand

                With Cmd
                    .CommandText = " SELECT isnull(project_member.bill_rate,0) as bill_rate, member_role, role_id FROM project_member " _
                                   & "WHERE project_member.project_id = @project_id " _
                                   & " AND project_member.user_id = @user_id"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing

                    ' Parameters are bound by name, so adding @user_id before @project_id does not
                    ' have to follow their order in the SQL text.
                    .Parameters.Add(New SqlParameter("@user_id", SqlDbType.UniqueIdentifier)).Value = user_id
                    .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = project_id
                End With

                Dim lclDt As New DataTable("project_member")
                Dim lclDa As New SqlDataAdapter(Cmd)

                lclDa.Fill(lclDt)

                Return lclDt
            End Using
        Catch sqlEx As SqlException

            ' Both handlers pass the exception on to the caller, so a failed lookup never comes
            ' back as an empty table.
            Throw sqlEx

        Catch ex As Exception

            Throw ex

        End Try
    End Function

#End Region

#Region "Member Variables"
    Private _project_member_id As Guid
    Private _project_team_id As Guid
    Private _role_id As Guid
    ''' <summary>
    ''' The nullable fields double as "was set" markers: they start with no value and gain one only
    ''' when a property setter runs, and the insert and update methods write a column only when
    ''' HasValue is true.
    ''' </summary>
    Private _ol_client_id As Int16?
    Private _shuffle As Int16?
    Private _sort_order As Int16?
    Private _bill_rate As System.Nullable(Of Double) 'Double?
    Private _flag_active As Int16?
    Private _flag_approve_slips As Int16?
    Private _flag_use_for_proposal As Int16?
    ''' <summary>
    ''' String fields start as Nothing; VB compares Nothing and "" as equal in the &lt;&gt; Nothing
    ''' tests below, so an empty string is also never written to its column.
    ''' </summary>
    Private _user_bio As String = Nothing
    ''' <summary>
    ''' Guid fields left at their default value are treated as unset by the save methods and their
    ''' columns are skipped.
    ''' </summary>
    Private _user_id As Guid
    Private _project_id As Guid
    Private _user_photo As String = Nothing
    Private _clc_total_amount_time As System.Nullable(Of Double)
    Private _clc_total_hours_time As System.Nullable(Of Double)
    Private _clc_total_amount_expense As System.Nullable(Of Double)
    Private _clc_total_hours_expense As System.Nullable(Of Double)
    Private _create_date As System.Nullable(Of DateTime)
    Private _modify_date As System.Nullable(Of DateTime)
    Private _created_by_id As Guid
    Private _modified_by_id As Guid
    Private _member_role As String
    Private _qblinkid As String

    ''' <summary>
    ''' Working set for the save methods: each Insert or Update call replaces all three, and the
    ''' command builder has to exist when Update runs because it supplies the generated INSERT or
    ''' UPDATE command to the adapter.
    ''' </summary>
    Dim _ds_project_member As DataSet
    Dim _da_project_member As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder
#End Region

#Region "Properties"
    Property project_team_id() As Guid
        Get
            Return Me._project_team_id
        End Get
        Set(ByVal value As Guid)
            Me._project_team_id = value
        End Set
    End Property
    Property project_member_id() As Guid
        Get
            Return Me._project_member_id
        End Get
        Set(ByVal value As Guid)
            Me._project_member_id = value
        End Set
    End Property
    Property role_id() As Guid
        Get
            Return Me._role_id
        End Get
        Set(ByVal value As Guid)
            Me._role_id = value
        End Set
    End Property
    ''' <summary>
    ''' Exposed as Double over an Int16? field: the setter converts with VB rounding to the nearest
    ''' even whole number (2.5 stores 2, 3.5 stores 4) and throws OverflowException outside -32768
    ''' to 32767.
    ''' </summary>
    Property ol_client_id() As Double
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal value As Double)
            Me._ol_client_id = value
        End Set
    End Property
    Property shuffle() As Double
        Get
            Return Me._shuffle
        End Get
        Set(ByVal value As Double)
            Me._shuffle = value
        End Set
    End Property
    ''' <summary>
    ''' The Integer setter narrows into Int16?, so a value above 32767 or below -32768 throws
    ''' OverflowException, while 500 is stored as 500.
    ''' </summary>
    Property sort_order() As Integer
        Get
            Return Me._sort_order
        End Get
        Set(ByVal value As Integer)
            Me._sort_order = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning any value, including 0, marks the rate as set so the save methods write it; only
    ''' an instance whose setter never ran leaves bill_rate out of the row.
    ''' </summary>
    Property bill_rate() As Double
        Get
            Return Me._bill_rate
        End Get
        Set(ByVal value As Double)
            Me._bill_rate = value
        End Set
    End Property
    ''' <summary>
    ''' Same Double-to-Int16? narrowing as ol_client_id; 1 and 0 round-trip unchanged, while 0.5 is
    ''' stored as 0.
    ''' </summary>
    Property flag_active() As Double
        Get
            Return Me._flag_active
        End Get
        Set(ByVal value As Double)
            Me._flag_active = value
        End Set
    End Property
    Property flag_approve_slips() As Double
        Get
            Return Me._flag_approve_slips
        End Get
        Set(ByVal value As Double)
            Me._flag_approve_slips = value
        End Set
    End Property
    Property flag_use_for_proposal() As Integer
        Get
            Return Me._flag_use_for_proposal
        End Get
        Set(ByVal value As Integer)
            Me._flag_use_for_proposal = value
        End Set
    End Property
    Property user_bio() As String
        Get
            Return Me._user_bio
        End Get
        Set(ByVal value As String)
            Me._user_bio = value
        End Set
    End Property
    Property user_id() As Guid
        Get
            Return Me._user_id
        End Get
        Set(ByVal value As Guid)
            Me._user_id = value
        End Set
    End Property
    Property project_id() As Guid
        Get
            Return Me._project_id
        End Get
        Set(ByVal value As Guid)
            Me._project_id = value
        End Set
    End Property
    Property user_photo() As String
        Get
            Return Me._user_photo
        End Get
        Set(ByVal value As String)
            Me._user_photo = value
        End Set
    End Property
    ''' <summary>
    ''' The four clc_ totals behave like bill_rate: a property assignment is what makes the save
    ''' methods write the column.
    ''' </summary>
    Property clc_total_amount_time() As Double
        Get
            Return Me._clc_total_amount_time
        End Get
        Set(ByVal value As Double)
            Me._clc_total_amount_time = value
        End Set
    End Property
    Property clc_total_hours_time() As Double
        Get
            Return Me._clc_total_hours_time
        End Get
        Set(ByVal value As Double)
            Me._clc_total_hours_time = value
        End Set
    End Property
    Property clc_total_amount_expense() As Double
        Get
            Return Me._clc_total_amount_expense
        End Get
        Set(ByVal value As Double)
            Me._clc_total_amount_expense = value
        End Set
    End Property
    Property clc_total_hours_expense() As Double
        Get
            Return Me._clc_total_hours_expense
        End Get
        Set(ByVal value As Double)
            Me._clc_total_hours_expense = value
        End Set
    End Property
    ''' <summary>
    ''' The save methods do not stamp create_date or modify_date themselves, so these columns are
    ''' written only when the caller assigns them.
    ''' </summary>
    Property create_date() As DateTime
        Get
            Return Me._create_date
        End Get
        Set(ByVal value As DateTime)
            Me._create_date = value
        End Set
    End Property
    Property modify_date() As DateTime
        Get
            Return Me._modify_date
        End Get
        Set(ByVal value As DateTime)
            Me._modify_date = value
        End Set
    End Property
    Property created_by_id() As Guid
        Get
            Return Me._created_by_id
        End Get
        Set(ByVal value As Guid)
            Me._created_by_id = value
        End Set
    End Property
    Property modified_by_id() As Guid
        Get
            Return Me._modified_by_id
        End Get
        Set(ByVal value As Guid)
            Me._modified_by_id = value
        End Set
    End Property
    Property member_role() As String
        Get
            Return Me._member_role
        End Get
        Set(ByVal value As String)
            Me._member_role = value
        End Set
    End Property
    Property qblinkid() As String
        Get
            Return Me._qblinkid
        End Get
        Set(ByVal value As String)
            Me._qblinkid = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Adds one row built from the set fields and returns True; there is no Try here, so a missing
    ''' session connection or a database error reaches the caller as an exception rather than as
    ''' False.
    ''' </summary>
    Function Insert_project_member() As Boolean
        ' WHERE 1=2 matches no rows but still brings back the table's columns, which gives NewRow
        ' its schema and lets the command builder derive an INSERT from the SELECT *.
        _da_project_member = New SqlDataAdapter("SELECT * FROM project_member WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_member = New DataSet()

        ' Fill opens the session connection if it is closed and returns it to its earlier state
        ' afterwards.
        _da_project_member.Fill(_ds_project_member)
        _cmdBuilder = New SqlCommandBuilder(_da_project_member)

        Dim dr As DataRow
        dr = _ds_project_member.Tables(0).NewRow
        dr.BeginEdit()
        ' Columns whose field is unset are left as DBNull in the new row.
        If Me._project_member_id <> Nothing Then dr.Item("project_member_id") = Me._project_member_id
        If Me._project_team_id <> Nothing Then dr.Item("project_team_id") = Me._project_team_id
        If Me._role_id <> Nothing Then dr.Item("role_id") = Me._role_id
        If Me._ol_client_id.HasValue Then dr.Item("ol_client_id") = Me._ol_client_id
        If Me._shuffle.HasValue Then dr.Item("shuffle") = Me._shuffle
        If Me._sort_order.HasValue Then dr.Item("sort_order") = Me._sort_order
        If Me._bill_rate.HasValue Then dr.Item("bill_rate") = Me._bill_rate
        If Me._flag_active.HasValue Then dr.Item("flag_active") = Me._flag_active
        If Me._flag_approve_slips.HasValue Then dr.Item("flag_approve_slips") = Me._flag_approve_slips
        If Me._flag_use_for_proposal.HasValue Then dr.Item("flag_use_for_proposal") = Me._flag_use_for_proposal
        If Me._user_bio <> Nothing Then dr.Item("user_bio") = Me._user_bio
        If Me.user_id <> Nothing Then dr.Item("user_id") = Me._user_id
        If Me._project_id <> Nothing Then dr.Item("project_id") = Me._project_id
        If Me._user_photo <> Nothing Then dr.Item("user_photo") = Me._user_photo
        If Me._clc_total_amount_time.HasValue Then dr.Item("clc_total_amount_time") = Me._clc_total_amount_time
        If Me._clc_total_hours_time.HasValue Then dr.Item("clc_total_hours_time") = Me._clc_total_hours_time
        If Me._clc_total_amount_expense.HasValue Then dr.Item("clc_total_amount_expense") = Me._clc_total_amount_expense
        If Me._clc_total_hours_expense.HasValue Then dr.Item("clc_total_hours_expense") = Me._clc_total_hours_expense
        If Me._create_date.HasValue Then dr.Item("create_date") = Me._create_date
        If Me._modify_date.HasValue Then dr.Item("modify_date") = Me._modify_date
        If Me._created_by_id <> Nothing Then dr.Item("created_by_id") = Me.created_by_id
        If Me._modified_by_id <> Nothing Then dr.Item("modified_by_id") = Me._modified_by_id
        If Me._member_role <> Nothing Then dr.Item("member_role") = Me._member_role
        If Me._qblinkid <> Nothing Then dr.Item("qblinkid") = Me._qblinkid
        dr.EndEdit()
        ' The row has to be added to the table before Update; a row that was only created with
        ' NewRow is not sent.
        _ds_project_member.Tables(0).Rows.Add(dr)
        ' Update sends each added row through the builder's INSERT; with one row added this is a
        ' single insert.
        _da_project_member.Update(_ds_project_member)

        Return True
    End Function

    ''' <summary>
    ''' Looks up the row by project_member_id. False means either that no row matched or that some
    ''' step threw, such as a missing session connection or a concurrency conflict.
    ''' </summary>
    Function Update_project_member(p_id As Guid) As Boolean
        ' emptyId is a Guid left at its default, so comparing a Guid field with it tells whether
        ' that field was ever assigned.
        Dim emptyId As Guid
        Try
            ' The SELECT * has to return the table's key for the command builder to produce an
            ' UPDATE; if it cannot, Update throws and the Catch turns that into False.
            Me._da_project_member = New SqlDataAdapter("SELECT * FROM project_member WHERE project_member_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            Me._ds_project_member = New DataSet()
            Me._da_project_member.Fill(Me._ds_project_member)
            Me._cmdBuilder = New SqlCommandBuilder(Me._da_project_member)

            If Me._ds_project_member.Tables(0).Rows.Count = 0 Then
                Return False
            End If

            Dim dr As DataRow
            ' Only the first matching row is edited; project_member_id is expected to pick out one
            ' row.
            dr = Me._ds_project_member.Tables(0).Rows(0)
            dr.BeginEdit()
            If Me._project_member_id <> emptyId Then dr.Item("project_member_id") = Me._project_member_id
            If Me._project_team_id <> emptyId Then dr.Item("project_team_id") = Me._project_team_id
            If Me._role_id <> emptyId Then dr.Item("role_id") = Me._role_id
            If Me._ol_client_id.HasValue Then dr.Item("ol_client_id") = Me._ol_client_id
            If Me._shuffle.HasValue Then dr.Item("shuffle") = Me._shuffle
            If Me._sort_order.HasValue Then dr.Item("sort_order") = Me._sort_order
            If Me._bill_rate.HasValue Then dr.Item("bill_rate") = Me._bill_rate
            If Me._flag_active.HasValue Then dr.Item("flag_active") = Me._flag_active
            If Me._flag_approve_slips.HasValue Then dr.Item("flag_approve_slips") = Me._flag_approve_slips
            If Me._flag_use_for_proposal.HasValue Then dr.Item("flag_use_for_proposal") = Me._flag_use_for_proposal
            If Me._user_bio <> Nothing Then dr.Item("user_bio") = Me._user_bio
            If Me._user_id <> emptyId Then dr.Item("user_id") = Me._user_id
            If Me._project_id <> emptyId Then dr.Item("project_id") = Me._project_id
            If Me._user_photo <> Nothing Then dr.Item("user_photo") = Me._user_photo
            If Me._clc_total_amount_time.HasValue Then dr.Item("clc_total_amount_time") = Me._clc_total_amount_time
            If Me._clc_total_hours_time.HasValue Then dr.Item("clc_total_hours_time") = Me._clc_total_hours_time
            If Me._clc_total_amount_expense.HasValue Then dr.Item("clc_total_amount_expense") = Me._clc_total_amount_expense
            If Me._clc_total_hours_expense.HasValue Then dr.Item("clc_total_hours_expense") = Me._clc_total_hours_expense
            If Me._create_date.HasValue Then dr.Item("create_date") = Me._create_date
            If Me._modify_date.HasValue Then dr.Item("modify_date") = Me._modify_date
            If Me._created_by_id <> emptyId Then dr.Item("created_by_id") = Me.created_by_id
            If Me._modified_by_id <> emptyId Then dr.Item("modified_by_id") = Me._modified_by_id
            If Me._member_role <> Nothing Then dr.Item("member_role") = Me._member_role
            If Me._qblinkid <> Nothing Then dr.Item("qblinkid") = Me._qblinkid
            dr.EndEdit()
            Me._da_project_member.Update(Me._ds_project_member)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same field-by-field copy as the single-id overload, but the row is found by project and
    ''' user; when several rows share that pair only Rows(0) is changed, and False covers both no
    ''' match and any exception.
    ''' </summary>
    Function Update_project_member(p_id As Guid, u_id As Guid) As Boolean
        Dim emptyId As Guid
        Try
            Me._da_project_member = New SqlDataAdapter("SELECT * FROM project_member WHERE project_id = '" & p_id.ToString & "' and user_id = '" & u_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            Me._ds_project_member = New DataSet()
            Me._da_project_member.Fill(Me._ds_project_member)
            Me._cmdBuilder = New SqlCommandBuilder(Me._da_project_member)

            If Me._ds_project_member.Tables(0).Rows.Count = 0 Then
                Return False
            End If

            Dim dr As DataRow
            dr = Me._ds_project_member.Tables(0).Rows(0)
            dr.BeginEdit()
            ' This overload tests the Guid and string properties instead of the fields; the
            ' getters return the fields unchanged, so the skip rules are the same.
            If Me.project_member_id <> emptyId Then dr.Item("project_member_id") = Me._project_member_id
            If Me.project_team_id <> emptyId Then dr.Item("project_team_id") = Me._project_team_id
            If Me.role_id <> emptyId Then dr.Item("role_id") = Me._role_id
            If Me._ol_client_id.HasValue Then dr.Item("ol_client_id") = Me._ol_client_id
            If Me._shuffle.HasValue Then dr.Item("shuffle") = Me._shuffle
            If Me._sort_order.HasValue Then dr.Item("sort_order") = Me._sort_order
            If Me._bill_rate.HasValue Then dr.Item("bill_rate") = Me._bill_rate
            If Me._flag_active.HasValue Then dr.Item("flag_active") = Me._flag_active
            If Me._flag_approve_slips.HasValue Then dr.Item("flag_approve_slips") = Me._flag_approve_slips
            If Me._flag_use_for_proposal.HasValue Then dr.Item("flag_use_for_proposal") = Me._flag_use_for_proposal
            If Me._user_bio <> Nothing Then dr.Item("user_bio") = Me._user_bio
            ' Assigning user_id or project_id here rewrites the very columns used to find the row,
            ' so a later call with the old pair will no longer match it.
            If Me._user_id <> emptyId Then dr.Item("user_id") = Me._user_id
            If Me._project_id <> emptyId Then dr.Item("project_id") = Me._project_id
            If Me._user_photo <> Nothing Then dr.Item("user_photo") = Me._user_photo
            If Me._clc_total_amount_time.HasValue Then dr.Item("clc_total_amount_time") = Me._clc_total_amount_time
            If Me._clc_total_hours_time.HasValue Then dr.Item("clc_total_hours_time") = Me._clc_total_hours_time
            If Me._clc_total_amount_expense.HasValue Then dr.Item("clc_total_amount_expense") = Me._clc_total_amount_expense
            If Me._clc_total_hours_expense.HasValue Then dr.Item("clc_total_hours_expense") = Me._clc_total_hours_expense
            If Me._create_date.HasValue Then dr.Item("create_date") = Me._create_date
            If Me._modify_date.HasValue Then dr.Item("modify_date") = Me._modify_date
            If Me.created_by_id <> emptyId Then dr.Item("created_by_id") = Me.created_by_id
            If Me.modified_by_id <> emptyId Then dr.Item("modified_by_id") = Me._modified_by_id
            If Me.member_role <> Nothing Then dr.Item("member_role") = Me._member_role
            If Me.qblinkid <> Nothing Then dr.Item("qblinkid") = Me._qblinkid
            dr.EndEdit()

            Me._da_project_member.Update(Me._ds_project_member)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when SQLNative.ExecuteSql gives back anything other than 0; what that number
    ''' counts and what the False argument selects are decided inside SQLNative.
    ''' </summary>
    Function Delete_project_member(p_id As Guid) As Boolean
        Dim qryString As String = "DELETE FROM project_member WHERE project_member_id = '" & p_id.ToString & "';"
        Dim oSQLNative As New SQLNative
        Return oSQLNative.ExecuteSql(qryString, False) <> 0
    End Function

    ''' <summary>
    ''' Matches on project and user rather than on member id, so every row with that pair is removed
    ''' in one statement.
    ''' </summary>
    Function Delete_project_member(p_id As Guid, u_id As Guid) As Boolean
        Dim qryString As String = "DELETE FROM project_member WHERE project_id = '" & p_id.ToString & "' and user_id = '" & u_id.ToString & "';"
        Dim oSQLNative As New SQLNative
        Return oSQLNative.ExecuteSql(qryString, False) <> 0
    End Function
#End Region

End Class

End Namespace
