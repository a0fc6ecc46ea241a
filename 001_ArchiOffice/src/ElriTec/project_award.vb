' Maps one row of the project_award table onto properties and writes it back through a
' SqlDataAdapter whose SQL commands a SqlCommandBuilder generates. A caller fills the properties,
' then calls Insert_project_award to add a row or Update_project_award to change the row with a
' given id. Both copy only the properties that hold a value, so unset ones stay null on insert and
' keep their stored value on update. Delete_project_award removes a row by id through SQLNative.
' Each call builds its own adapter on the SqlConnection kept in the web session under "cnGlobal",
' so that entry must exist before any call.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Namespace ElriTec
Public Class project_award
    Private _project_award_id As Guid
    Private _project_id As Guid
    Private _description As String
    Private _name As String
    Private _award_year As Short?
    Private _sort_order As Short?
    Private _shuffle As Short?
    Private _ol_client_id As Short?
    Private _flag_use As Short?
    Private _award_image As String
    Private _create_date As DateTime?
    Private _modify_date As DateTime?
    Private _create_by_id As Guid
    Private _modified_by_id As Guid
    ''' <summary>
    ''' Adapter, data set and command builder are replaced on every Insert or Update call, so they
    ''' carry state only within one call.
    ''' </summary>
    Private _ds_project_award As DataSet
    Private _da_project_award As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Property project_award_id() As Guid
        Get
            Return _project_award_id
        End Get
        Set(ByVal value As Guid)
            _project_award_id = value
        End Set
    End Property

    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As Guid)
            _project_id = value
        End Set
    End Property

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property award_year() As Short?
        Get
            Return _award_year
        End Get
        Set(ByVal value As Short?)
            _award_year = value
        End Set
    End Property

    Public Property sort_order() As Short?
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Short?)
            _sort_order = value
        End Set
    End Property

    Public Property shuffle() As Short?
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Short?)
            _shuffle = value
        End Set
    End Property

    Public Property ol_client_id() As Short?
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Short?)
            _ol_client_id = value
        End Set
    End Property

    Public Property flag_use() As Short?
        Get
            Return _flag_use
        End Get
        Set(ByVal value As Short?)
            _flag_use = value
        End Set
    End Property

    Public Property award_image() As String
        Get
            Return _award_image
        End Get
        Set(ByVal value As String)
            _award_image = value
        End Set
    End Property

    Public Property create_date() As DateTime?
        Get
            Return _create_date
        End Get
        Set(ByVal value As DateTime?)
            _create_date = value
        End Set
    End Property

    Public Property modify_date() As DateTime?
        Get
            Return _modify_date
        End Get
        Set(ByVal value As DateTime?)
            _modify_date = value
        End Set
    End Property

    Public Property create_by_id() As Guid
        Get
            Return _create_by_id
        End Get
        Set(ByVal value As Guid)
            _create_by_id = value
        End Set
    End Property

    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal value As Guid)
            _modified_by_id = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once the adapter has written the row; a database error comes back as an
    ''' exception, never as False.
    ''' </summary>
    Public Function Insert_project_award() As Boolean
        ' WHERE 1=2 matches no row, so Fill loads only the column layout of project_award, giving
        ' an empty table whose NewRow has every column set to null.
        _da_project_award = New SqlDataAdapter("SELECT * FROM project_award WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_award = New DataSet()
        ' Fill opens the connection if it is closed and closes it again afterwards; a connection
        ' that was already open stays open.
        _da_project_award.Fill(_ds_project_award)
        ' Creating the builder on the adapter is what lets Update generate the INSERT or UPDATE
        ' statement from the select text; without it Update has no command to send.
        _cmdBuilder = New SqlCommandBuilder(_da_project_award)

        Dim myRow As DataRow

        myRow = _ds_project_award.Tables(0).NewRow
        myRow.BeginEdit()

        ' A Guid compared with Nothing is compared with Guid.Empty, so an empty id is skipped and
        ' its column stays null in the new row.
        If _project_award_id <> Nothing Then myRow("project_award_id") = _project_award_id
        If _project_id <> Nothing Then myRow("project_id") = _project_id
        ' In VB, String <> Nothing treats null and "" alike, so an empty description is skipped
        ' here. Name and award_image below use IsNot Nothing and do store "".
        If _description <> Nothing Then myRow("description") = _description
        If _name IsNot Nothing Then myRow("name") = _name
        ' Nullable shorts and dates are copied only when HasValue, so an explicit 0 is still
        ' written.
        If _award_year.HasValue Then myRow("award_year") = _award_year
        If _sort_order.HasValue Then myRow("sort_order") = _sort_order
        If _shuffle.HasValue Then myRow("shuffle") = _shuffle
        If _ol_client_id.HasValue Then myRow("ol_client_id") = _ol_client_id
        If _flag_use.HasValue Then myRow("flag_use") = _flag_use
        If _award_image IsNot Nothing Then myRow("award_image") = _award_image
        If _create_date.HasValue Then myRow("create_date") = _create_date
        If _modify_date.HasValue Then myRow("modify_date") = _modify_date
        If _create_by_id <> Nothing Then myRow("create_by_id") = _create_by_id
        If _modified_by_id <> Nothing Then myRow("modified_by_id") = _modified_by_id

        myRow.EndEdit()
        ' The row must be in the table before Update, which sends only rows in the Added or
        ' Modified state.
        _ds_project_award.Tables(0).Rows.Add(myRow)

        _da_project_award.Update(_ds_project_award)

        Return True
    End Function

    ''' <summary>
    ''' Loads the row whose project_award_id equals p_id and overwrites only the properties that are
    ''' set. A caller can change one column by setting just that property on a fresh object.
    ''' </summary>
    Public Function Update_project_award(ByVal p_id As Guid) As Boolean
        _da_project_award = New SqlDataAdapter("SELECT * FROM project_award WHERE project_award_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_award = New DataSet()
        _da_project_award.Fill(_ds_project_award)
        _cmdBuilder = New SqlCommandBuilder(_da_project_award)

        ' No row with that id: nothing is written and the caller gets False, the only False result
        ' of this method.
        If _ds_project_award.Tables(0).Rows.Count = 0 Then Return False

        Dim myRow As DataRow
        myRow = _ds_project_award.Tables(0).Rows(0)
        myRow.BeginEdit()

        ' If project_award_id is set, it is written too, so a value different from p_id changes
        ' the row's key.
        If _project_award_id <> Nothing Then myRow("project_award_id") = _project_award_id
        If _project_id <> Nothing Then myRow("project_id") = _project_id
        If _description <> Nothing Then myRow("description") = _description
        If _name IsNot Nothing Then myRow("name") = _name
        If _award_year.HasValue Then myRow("award_year") = _award_year
        If _sort_order.HasValue Then myRow("sort_order") = _sort_order
        If _shuffle.HasValue Then myRow("shuffle") = _shuffle
        If _ol_client_id.HasValue Then myRow("ol_client_id") = _ol_client_id
        If _flag_use.HasValue Then myRow("flag_use") = _flag_use
        If _award_image IsNot Nothing Then myRow("award_image") = _award_image
        If _create_date.HasValue Then myRow("create_date") = _create_date
        If _modify_date.HasValue Then myRow("modify_date") = _modify_date
        If _create_by_id <> Nothing Then myRow("create_by_id") = _create_by_id
        If _modified_by_id <> Nothing Then myRow("modified_by_id") = _modified_by_id

        myRow.EndEdit()

        ' With the builder's default settings, the UPDATE's WHERE clause compares the values read
        ' by Fill. A row changed by someone else since then raises a concurrency exception instead
        ' of being overwritten.
        _da_project_award.Update(_ds_project_award)

        Return True
    End Function

    ''' <summary>
    ''' Puts the Guid's string form into the DELETE text and returns the result of
    ''' SQLNative.ExecuteSql; an id with no row deletes nothing.
    ''' </summary>
    Public Function Delete_project_award(ByVal p_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM project_award WHERE project_award_id = '" & p_id.ToString & "';"
        Dim mySql As New SQLNative

        Return mySql.ExecuteSql(strSQL, False)

    End Function

End Class
End Namespace
