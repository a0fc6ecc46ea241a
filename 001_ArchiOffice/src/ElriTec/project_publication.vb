' Maps one row of project_publication onto properties and saves it through a SqlDataAdapter whose
' commands a SqlCommandBuilder generates, on the SqlConnection stored in the session under
' "cnGlobal". The caller sets properties, then calls Insert_project_publication, or
' Update_project_publication with a row id; both copy only the properties that hold a value.
' Nullable shorts and dates count as set when HasValue, Guids when not Guid.Empty, and every
' string when it is neither null nor "". Delete_project_publication removes one row by id through
' SQLNative.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Namespace ElriTec
Public Class project_publication
    Private _project_publication_id As Guid
    Private _title As String
    Private _author As String
    Private _page_number As String
    Private _project_id As Guid
    Private _url As String
    Private _publication_year As Short?
    Private _sort_order As Short?
    Private _shuffle As Short?
    Private _ol_client_id As Short?
    Private _flag_use As Short?
    Private _publication_name As String
    Private _description As String
    Private _create_date As DateTime?
    Private _modify_date As DateTime?
    ''' <summary>
    ''' The column written from this field is created_by_id, whereas project_award writes
    ''' create_by_id.
    ''' </summary>
    Private _created_by_id As Guid
    Private _modified_by_id As Guid
    ''' <summary>
    ''' Adapter, data set and builder are replaced on each Insert or Update call and keep no state
    ''' between calls.
    ''' </summary>
    Private _ds_project_publication As DataSet
    Private _da_project_publication As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Property project_publication_id() As Guid
        Get
            Return _project_publication_id
        End Get
        Set(ByVal value As Guid)
            _project_publication_id = value
        End Set
    End Property

    Public Property title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property author() As String
        Get
            Return _author
        End Get
        Set(ByVal value As String)
            _author = value
        End Set
    End Property

    Public Property page_number() As String
        Get
            Return _page_number
        End Get
        Set(ByVal value As String)
            _page_number = value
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

    Public Property url() As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
        End Set
    End Property

    Public Property publication_year() As Short?
        Get
            Return _publication_year
        End Get
        Set(ByVal value As Short?)
            _publication_year = value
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

    Public Property publication_name() As String
        Get
            Return _publication_name
        End Get
        Set(ByVal value As String)
            _publication_name = value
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

    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal value As Guid)
            _created_by_id = value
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
    ''' Returns True after Update has run; failures surface as exceptions, not as False.
    ''' </summary>
    Public Function Insert_project_publication() As Boolean
        ' WHERE 1=2 returns no rows, so Fill yields only the column layout needed for NewRow.
        _da_project_publication = New SqlDataAdapter("SELECT * FROM project_publication WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_publication = New DataSet()
        _da_project_publication.Fill(_ds_project_publication)
        ' Attaching the builder lets Update generate the INSERT for the added row.
        _cmdBuilder = New SqlCommandBuilder(_da_project_publication)

        Dim myRow As DataRow

        myRow = _ds_project_publication.Tables(0).NewRow
        myRow.BeginEdit()

        If _project_publication_id <> Nothing Then myRow("project_publication_id") = _project_publication_id
        ' Strings are compared with <> Nothing, which treats "" like null, so an empty title,
        ' author, page_number, url, description or publication_name is never written. These
        ' methods cannot store "" in any of them.
        If _title <> Nothing Then myRow("title") = _title
        If _author <> Nothing Then myRow("author") = _author
        If _page_number <> Nothing Then myRow("page_number") = _page_number
        If _project_id <> Nothing Then myRow("project_id") = _project_id
        If _url <> Nothing Then myRow("url") = _url
        ' Nullable values are copied when HasValue, so an explicit 0 is stored.
        If _publication_year.HasValue Then myRow("publication_year") = _publication_year
        If _sort_order.HasValue Then myRow("sort_order") = _sort_order
        If _shuffle.HasValue Then myRow("shuffle") = _shuffle
        If _ol_client_id.HasValue Then myRow("ol_client_id") = _ol_client_id
        If _flag_use.HasValue Then myRow("flag_use") = _flag_use
        If _description <> Nothing Then myRow("description") = _description
        If _create_date.HasValue Then myRow("create_date") = _create_date
        If _modify_date.HasValue Then myRow("modify_date") = _modify_date
        If _created_by_id <> Nothing Then myRow("created_by_id") = _created_by_id
        If _modified_by_id <> Nothing Then myRow("modified_by_id") = _modified_by_id
        ' Columns are addressed by name, so publication_name being copied last does not depend on
        ' its place in the table.
        If _publication_name <> Nothing Then myRow("publication_name") = _publication_name

        myRow.EndEdit()
        ' The row must be added to the table to be in the Added state that Update sends.
        _ds_project_publication.Tables(0).Rows.Add(myRow)

        _da_project_publication.Update(_ds_project_publication)

        Return True
    End Function

    ''' <summary>
    ''' Loads the row by project_publication_id and overwrites only the set properties, leaving the
    ''' others as stored.
    ''' </summary>
    Public Function Update_project_publication(ByVal p_id As Guid) As Boolean
        _da_project_publication = New SqlDataAdapter("SELECT * FROM project_publication WHERE project_publication_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_publication = New DataSet()
        _da_project_publication.Fill(_ds_project_publication)
        _cmdBuilder = New SqlCommandBuilder(_da_project_publication)

        ' No such row: nothing is written and the result is False.
        If _ds_project_publication.Tables(0).Rows.Count = 0 Then Return False

        Dim myRow As DataRow
        myRow = _ds_project_publication.Tables(0).Rows(0)
        myRow.BeginEdit()

        ' A set project_publication_id that differs from p_id rewrites the row's key.
        If _project_publication_id <> Nothing Then myRow("project_publication_id") = _project_publication_id
        If _title <> Nothing Then myRow("title") = _title
        If _author <> Nothing Then myRow("author") = _author
        If _page_number <> Nothing Then myRow("page_number") = _page_number
        If _project_id <> Nothing Then myRow("project_id") = _project_id
        If _url <> Nothing Then myRow("url") = _url
        If _publication_year.HasValue Then myRow("publication_year") = _publication_year
        If _sort_order.HasValue Then myRow("sort_order") = _sort_order
        If _shuffle.HasValue Then myRow("shuffle") = _shuffle
        If _ol_client_id.HasValue Then myRow("ol_client_id") = _ol_client_id
        If _flag_use.HasValue Then myRow("flag_use") = _flag_use
        ' An empty description cannot clear the stored one: "" is skipped and the old text stays.
        If _description <> Nothing Then myRow("description") = _description
        If _create_date.HasValue Then myRow("create_date") = _create_date
        If _modify_date.HasValue Then myRow("modify_date") = _modify_date
        If _created_by_id <> Nothing Then myRow("created_by_id") = _created_by_id
        If _modified_by_id <> Nothing Then myRow("modified_by_id") = _modified_by_id
        If _publication_name <> Nothing Then myRow("publication_name") = _publication_name

        myRow.EndEdit()

        ' By the builder's default, the UPDATE's WHERE clause checks the values read by Fill, so a
        ' concurrent change raises a concurrency exception rather than being overwritten.
        _da_project_publication.Update(_ds_project_publication)

        Return True
    End Function

    ''' <summary>
    ''' Deletes the single row with that project_publication_id via the Guid's string form in the
    ''' SQL text, returning the result of SQLNative.ExecuteSql.
    ''' </summary>
    Public Function Delete_project_publication(ByVal p_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM project_publication WHERE project_publication_id = '" & p_id.ToString & "';"
        Dim mySql As New SQLNative

        Return mySql.ExecuteSql(strSQL, False)

    End Function

End Class
End Namespace
