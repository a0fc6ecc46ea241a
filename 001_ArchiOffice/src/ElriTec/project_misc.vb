' Maps one row of project_misc onto properties and saves it with a SqlDataAdapter whose INSERT and
' UPDATE a SqlCommandBuilder generates on the session connection "cnGlobal". Unlike the sibling
' classes, the numeric and date fields are plain value types. "Not set" can only be told apart by
' their default: 0, DateTime.MinValue or Guid.Empty. Insert and Update copy just the fields that
' differ from these defaults, or, for some strings, are not null. Delete removes a row by
' project_misc_id through SQLNative.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Namespace ElriTec
Public Class project_misc
    Private _project_misc_id As Guid
    Private _project_id As Guid
    ''' <summary>
    ''' Non-nullable: an ol_client_id, year or amount of 0 cannot be saved, because the writers
    ''' below treat 0 as unset.
    ''' </summary>
    Private _ol_client_id As Short
    Private _completed_year As Short
    ''' <summary>
    ''' An unassigned date holds DateTime.MinValue, which the writers read as no value.
    ''' </summary>
    Private _completion_date As DateTime
    Private _construction_cost As Double
    Private _construction_measure As Double
    Private _description_long As String
    Private _description_short As String
    Private _sitework_measurement As Double
    Private _start_date As DateTime
    Private _misc As String
    Private _sitework_unit As String
    Private _construction_unit As String
    Private _photo_folder_id As Guid
    Private _notes_secure As String
    ''' <summary>
    ''' Adapter, data set and builder are rebuilt on every Insert or Update call and hold nothing
    ''' between calls.
    ''' </summary>
    Private _ds_project_misc As DataSet
    Private _da_project_misc As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Property project_misc_id() As Guid
        Get
            Return _project_misc_id
        End Get
        Set(ByVal value As Guid)
            _project_misc_id = value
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

    Public Property ol_client_id() As Short
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Short)
            _ol_client_id = value
        End Set
    End Property

    Public Property completed_year() As Short
        Get
            Return _completed_year
        End Get
        Set(ByVal value As Short)
            _completed_year = value
        End Set
    End Property

    Public Property completion_date() As DateTime
        Get
            Return _completion_date
        End Get
        Set(ByVal value As DateTime)
            _completion_date = value
        End Set
    End Property

    Public Property construction_cost() As Double
        Get
            Return _construction_cost
        End Get
        Set(ByVal value As Double)
            _construction_cost = value
        End Set
    End Property

    Public Property construction_measure() As Double
        Get
            Return _construction_measure
        End Get
        Set(ByVal value As Double)
            _construction_measure = value
        End Set
    End Property

    Public Property description_long() As String
        Get
            Return _description_long
        End Get
        Set(ByVal value As String)
            _description_long = value
        End Set
    End Property

    Public Property description_short() As String
        Get
            Return _description_short
        End Get
        Set(ByVal value As String)
            _description_short = value
        End Set
    End Property

    Public Property sitework_measurement() As Double
        Get
            Return _sitework_measurement
        End Get
        Set(ByVal value As Double)
            _sitework_measurement = value
        End Set
    End Property

    Public Property start_date() As DateTime
        Get
            Return _start_date
        End Get
        Set(ByVal value As DateTime)
            _start_date = value
        End Set
    End Property

    Public Property misc() As String
        Get
            Return _misc
        End Get
        Set(ByVal value As String)
            _misc = value
        End Set
    End Property

    Public Property sitework_unit() As String
        Get
            Return _sitework_unit
        End Get
        Set(ByVal value As String)
            _sitework_unit = value
        End Set
    End Property

    Public Property construction_unit() As String
        Get
            Return _construction_unit
        End Get
        Set(ByVal value As String)
            _construction_unit = value
        End Set
    End Property

    Public Property photo_folder_id() As Guid
        Get
            Return _photo_folder_id
        End Get
        Set(ByVal value As Guid)
            _photo_folder_id = value
        End Set
    End Property

    Public Property notes_secure() As String
        Get
            Return _notes_secure
        End Get
        Set(ByVal value As String)
            _notes_secure = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once Update has run; database errors arrive as exceptions, not as False.
    ''' </summary>
    Public Function Insert_project_misc() As Boolean
        ' WHERE 1=2 loads no rows but gives the table's columns, so NewRow produces an empty row
        ' of the right shape.
        _da_project_misc = New SqlDataAdapter("SELECT * FROM project_misc WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_misc = New DataSet()
        _da_project_misc.Fill(_ds_project_misc)
        ' The builder supplies the INSERT command that Update uses for the added row.
        _cmdBuilder = New SqlCommandBuilder(_da_project_misc)

        Dim myRow As DataRow

        myRow = _ds_project_misc.Tables(0).NewRow
        myRow.BeginEdit()

        If _project_misc_id <> Nothing Then myRow("project_misc_id") = _project_misc_id
        If _project_id <> Nothing Then myRow("project_id") = _project_id
        ' Short <> Nothing compares with 0, so ol_client_id 0 is skipped; the same holds for
        ' completed_year and the Double fields below. Example: construction_cost = 0 leaves that
        ' column null in the new row.
        If _ol_client_id <> Nothing Then myRow("ol_client_id") = _ol_client_id
        If _completed_year <> Nothing Then myRow("completed_year") = _completed_year
        ' DateTime <> Nothing compares with DateTime.MinValue, so only a date that was assigned is
        ' written.
        If _completion_date <> Nothing Then myRow("completion_date") = _completion_date
        If _construction_cost <> Nothing Then myRow("construction_cost") = _construction_cost
        If _construction_measure <> Nothing Then myRow("construction_measure") = _construction_measure
        ' The two descriptions use <> Nothing and skip "" as well as null. Misc, the unit fields
        ' and notes_secure use IsNot Nothing and store "".
        If _description_long <> Nothing Then myRow("description_long") = _description_long
        If _description_short <> Nothing Then myRow("description_short") = _description_short
        If _sitework_measurement <> Nothing Then myRow("sitework_measurement") = _sitework_measurement
        If _start_date <> Nothing Then myRow("start_date") = _start_date
        If _misc IsNot Nothing Then myRow("misc") = _misc
        If _sitework_unit IsNot Nothing Then myRow("sitework_unit") = _sitework_unit
        If _construction_unit IsNot Nothing Then myRow("construction_unit") = _construction_unit
        If _photo_folder_id <> Nothing Then myRow("photo_folder_id") = _photo_folder_id
        If _notes_secure IsNot Nothing Then myRow("notes_secure") = _notes_secure

        myRow.EndEdit()
        ' Only rows added to the table reach the database on Update.
        _ds_project_misc.Tables(0).Rows.Add(myRow)

        _da_project_misc.Update(_ds_project_misc)

        Return True
    End Function

    ''' <summary>
    ''' Finds the row by project_misc_id, returns False if none exists, and otherwise overwrites
    ''' only fields not at their default. Because 0 counts as unset, an update cannot reset cost,
    ''' measures, year or ol_client_id to 0; the old value stays.
    ''' </summary>
    Public Function Update_project_misc(ByVal p_id As Guid) As Boolean
        _da_project_misc = New SqlDataAdapter("SELECT * FROM project_misc WHERE project_misc_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_misc = New DataSet()
        _da_project_misc.Fill(_ds_project_misc)
        _cmdBuilder = New SqlCommandBuilder(_da_project_misc)

        ' Missing row: no write and a False result.
        If _ds_project_misc.Tables(0).Rows.Count = 0 Then Return False

        Dim myRow As DataRow
        myRow = _ds_project_misc.Tables(0).Rows(0)
        myRow.BeginEdit()

        ' Setting project_misc_id to an id other than p_id rewrites the row's key.
        If _project_misc_id <> Nothing Then myRow("project_misc_id") = _project_misc_id
        If _project_id <> Nothing Then myRow("project_id") = _project_id
        If _ol_client_id <> Nothing Then myRow("ol_client_id") = _ol_client_id
        If _completed_year <> Nothing Then myRow("completed_year") = _completed_year
        If _completion_date <> Nothing Then myRow("completion_date") = _completion_date
        If _construction_cost <> Nothing Then myRow("construction_cost") = _construction_cost
        If _construction_measure <> Nothing Then myRow("construction_measure") = _construction_measure
        If _description_long <> Nothing Then myRow("description_long") = _description_long
        If _description_short <> Nothing Then myRow("description_short") = _description_short
        If _sitework_measurement <> Nothing Then myRow("sitework_measurement") = _sitework_measurement
        If _start_date <> Nothing Then myRow("start_date") = _start_date
        ' An empty string here overwrites the stored text, unlike description_long and
        ' description_short above, where "" leaves the old value.
        If _misc IsNot Nothing Then myRow("misc") = _misc
        If _sitework_unit IsNot Nothing Then myRow("sitework_unit") = _sitework_unit
        If _construction_unit IsNot Nothing Then myRow("construction_unit") = _construction_unit
        If _photo_folder_id <> Nothing Then myRow("photo_folder_id") = _photo_folder_id
        If _notes_secure IsNot Nothing Then myRow("notes_secure") = _notes_secure

        myRow.EndEdit()

        ' The generated UPDATE matches on the values read by Fill by default, so a row changed
        ' elsewhere in the meantime raises a concurrency exception.
        _da_project_misc.Update(_ds_project_misc)

        Return True
    End Function

    ''' <summary>
    ''' Deletes by project_misc_id using the Guid's string form in the SQL text, and returns the
    ''' result of SQLNative.ExecuteSql.
    ''' </summary>
    Public Function Delete_project_misc(ByVal p_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM project_misc WHERE project_misc_id = '" & p_id.ToString & "';"
        Dim mySql As New SQLNative

        Return mySql.ExecuteSql(strSQL, False)

    End Function

End Class
End Namespace
