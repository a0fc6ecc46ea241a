' Reads and writes rows of project_custom_field, one value per project and custom field
' definition, through a SqlDataAdapter and SqlCommandBuilder on the session connection "cnGlobal".
' Insert adds a row from the set properties. Update finds the row by the pair of project id and
' field id and overwrites the set properties. Delete removes every custom field row of one
' project. Properties left at Guid.Empty, null or without a value are not copied, except
' field_value on update.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Namespace ElriTec
Public Class project_custom_field
    Private _project_id As Guid
    Private _pref_project_custom_field_id As Guid
    Private _ol_client_id As Short?
    Private _field_value As String
    Private _sort_order As Short?
    Private _ds_project_custom_field As DataSet
    Private _da_project_custom_field As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As Guid)
            _project_id = value
        End Set
    End Property

    Public Property pref_project_custom_field_id() As Guid
        Get
            Return _pref_project_custom_field_id
        End Get
        Set(ByVal value As Guid)
            _pref_project_custom_field_id = value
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

    Public Property field_value() As String
        Get
            Return _field_value
        End Get
        Set(ByVal value As String)
            _field_value = value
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

    Public Function Insert_project_custom_field() As Boolean
        ' 1=2 returns no rows, only the column layout, so NewRow yields a blank row to fill.
        _da_project_custom_field = New SqlDataAdapter("SELECT * FROM project_custom_field WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_custom_field = New DataSet()
        _da_project_custom_field.Fill(_ds_project_custom_field)
        ' The builder gives Update the INSERT command; without it the added row cannot be sent.
        _cmdBuilder = New SqlCommandBuilder(_da_project_custom_field)

        Dim myRow As DataRow

        myRow = _ds_project_custom_field.Tables(0).NewRow
        myRow.BeginEdit()

        If _project_id <> Nothing Then myRow("project_id") = _project_id
        If _pref_project_custom_field_id <> Nothing Then myRow("pref_project_custom_field_id") = _pref_project_custom_field_id
        If _ol_client_id.HasValue Then myRow("ol_client_id") = _ol_client_id
        ' String <> Nothing treats "" as Nothing, so an empty field_value is not written on insert
        ' and the column stays null.
        If _field_value <> Nothing Then myRow("field_value") = _field_value
        If _sort_order.HasValue Then myRow("sort_order") = _sort_order

        myRow.EndEdit()
        _ds_project_custom_field.Tables(0).Rows.Add(myRow)

        _da_project_custom_field.Update(_ds_project_custom_field)

        Return True
    End Function

    ''' <summary>
    ''' The row is keyed by two ids: projectid and p_id, the custom field definition. If that pair
    ''' has no row, nothing is written and the result is False.
    ''' </summary>
    Public Function Update_project_custom_field(ByVal projectid As Guid, ByVal p_id As Guid) As Boolean
        _da_project_custom_field = New SqlDataAdapter("SELECT * FROM project_custom_field WHERE project_id='" & projectid.ToString & "' AND pref_project_custom_field_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
        _ds_project_custom_field = New DataSet()
        _da_project_custom_field.Fill(_ds_project_custom_field)
        _cmdBuilder = New SqlCommandBuilder(_da_project_custom_field)

        If _ds_project_custom_field.Tables(0).Rows.Count = 0 Then Return False

        Dim myRow As DataRow
        myRow = _ds_project_custom_field.Tables(0).Rows(0)
        myRow.BeginEdit()

        If _project_id <> Nothing Then myRow("project_id") = _project_id
        If _pref_project_custom_field_id <> Nothing Then myRow("pref_project_custom_field_id") = _pref_project_custom_field_id
        If _ol_client_id.HasValue Then myRow("ol_client_id") = _ol_client_id
        ' Unlike insert, a null value here stores "", so field_value is overwritten on every
        ' update, even when the caller never set it.
        If _field_value IsNot Nothing Then myRow("field_value") = _field_value Else myRow("field_value") = ""
        If _sort_order.HasValue Then myRow("sort_order") = _sort_order

        myRow.EndEdit()

        _da_project_custom_field.Update(_ds_project_custom_field)

        Return True
    End Function

    ''' <summary>
    ''' p_id is matched against project_id, so this removes all custom field values of that project,
    ''' not a single field.
    ''' </summary>
    Public Function Delete_project_custom_field(ByVal p_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM project_custom_field WHERE project_id = '" & p_id.ToString & "';"
        Dim mySql As New SQLNative

        Return mySql.ExecuteSql(strSQL, False)

    End Function

End Class
End Namespace
