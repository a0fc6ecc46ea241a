' Holds the address fields of a project and saves them to the project_address table.
' Insert_project_address and Update_project_address load the table through a SqlDataAdapter on the
' session connection "cnGlobal", copy each field that is not empty into a DataRow and let a
' SqlCommandBuilder write it back. Delete_project_address sends a DELETE through SQLNative. Fields
' are plain, non-nullable values, so "set" is judged by comparison with Nothing rather than by
' HasValue.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System

Namespace ArchiOffice

Public Class project_address
#Region "Member Variables"
    Private _project_address_id As Guid
    Private _project_id As Guid
    ''' <summary>
    ''' A plain Int16, not nullable: its default 0 cannot be told apart from an assigned 0, and the
    ''' save methods skip the column when it is 0.
    ''' </summary>
    Private _ol_client_id As Int16
    Private _project_address1 As String
    Private _project_address2 As String
    Private _project_city As String
    Private _project_status As String
    Private _project_zip As String
    Private _project_state As String
    Private _project_country As String

    ''' <summary>
    ''' Replaced on each save call; the command builder has to exist when Update runs so the adapter
    ''' has its generated INSERT or UPDATE.
    ''' </summary>
    Dim _ds_project_address As DataSet
    Dim _da_project_address As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder
#End Region

#Region "Properties"
    Public Property project_address_id() As Guid
        Get
            Return Me._project_address_id
        End Get
        Set(ByVal value As Guid)
            Me._project_address_id = value
        End Set
    End Property
    Public Property project_id() As Guid
        Get
            Return Me._project_id
        End Get
        Set(ByVal value As Guid)
            Me._project_id = value
        End Set
    End Property
    Public Property ol_client_id() As Int16
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal value As Int16)
            Me._ol_client_id = value
        End Set
    End Property
    Public Property project_address1() As String
        Get
            Return Me._project_address1
        End Get
        Set(ByVal value As String)
            Me._project_address1 = value
        End Set
    End Property
    Public Property project_address2() As String
        Get
            Return Me._project_address2
        End Get
        Set(ByVal value As String)
            Me._project_address2 = value
        End Set
    End Property
    Public Property project_city() As String
        Get
            Return Me._project_city
        End Get
        Set(ByVal value As String)
            Me._project_city = value
        End Set
    End Property
    Public Property project_status() As String
        Get
            Return Me._project_status
        End Get
        Set(ByVal value As String)
            Me._project_status = value
        End Set
    End Property
    Public Property project_zip() As String
        Get
            Return Me._project_zip
        End Get
        Set(ByVal value As String)
            Me._project_zip = value
        End Set
    End Property
    Public Property project_state() As String
        Get
            Return Me._project_state
        End Get
        Set(ByVal value As String)
            Me._project_state = value
        End Set
    End Property
    Public Property project_country() As String
        Get
            Return Me._project_country
        End Get
        Set(ByVal value As String)
            Me._project_country = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns False for any exception, including a missing session connection, so callers cannot
    ''' tell a database error from other failures; unlike the update method, it never throws.
    ''' </summary>
    Public Function Insert_project_address() As Boolean
        Try
            ' WHERE 1=2 returns no rows but gives the empty table its columns and lets the builder
            ' derive the INSERT from SELECT *.
            _da_project_address = New SqlDataAdapter("SELECT * FROM project_address WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_project_address = New DataSet()

            _da_project_address.Fill(_ds_project_address)
            _cmdBuilder = New SqlCommandBuilder(_da_project_address)

            Dim dr As DataRow
            dr = _ds_project_address.Tables(0).NewRow
            dr.BeginEdit()
            ' Each test against Nothing means a Guid not at its default, an ol_client_id other
            ' than 0, or a string that is neither Nothing nor "", since VB compares Nothing equal
            ' to the empty string. Columns that fail the test stay DBNull.
            If Me.project_address_id <> Nothing Then dr.Item("project_address_id") = Me.project_address_id
            If Me.project_id <> Nothing Then dr.Item("project_id") = Me.project_id
            If Me.ol_client_id <> Nothing Then dr.Item("ol_client_id") = Me.ol_client_id
            If Me.project_address1 <> Nothing Then dr.Item("project_address1") = Me.project_address1
            If Me.project_address2 <> Nothing Then dr.Item("project_address2") = Me.project_address2
            If Me.project_city <> Nothing Then dr.Item("project_city") = Me.project_city
            If Me.project_status <> Nothing Then dr.Item("project_status") = Me.project_status
            If Me.project_zip <> Nothing Then dr.Item("project_zip") = Me.project_zip
            If Me.project_state <> Nothing Then dr.Item("project_state") = Me.project_state
            If Me.project_country <> Nothing Then dr.Item("project_country") = Me.project_country

            dr.EndEdit()
            ' The new row has to be in the table before Update, or no INSERT is sent for it.
            _ds_project_address.Tables(0).Rows.Add(dr)
            _da_project_address.Update(_ds_project_address)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has no Try, so unlike Insert_project_address a missing row returns False but a database or
    ''' session error is thrown to the caller.
    ''' </summary>
    Public Function Update_project_address(p_id As Guid) As Boolean
        _da_project_address = New SqlDataAdapter("SELECT * FROM project_address WHERE project_address_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_address = New DataSet()
        _da_project_address.Fill(_ds_project_address)
        _cmdBuilder = New SqlCommandBuilder(_da_project_address)

        ' False here means no row had that id and nothing was written.
        If _ds_project_address.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        dr = _ds_project_address.Tables(0).Rows(0)
        dr.BeginEdit()
        ' Because an empty string counts as unset, this method cannot set a text column to "" or
        ' NULL; the stored value stays as it was.
        If Me.project_address_id <> Nothing Then dr.Item("project_address_id") = Me.project_address_id
        If Me.project_id <> Nothing Then dr.Item("project_id") = Me.project_id
        If Me.ol_client_id <> Nothing Then dr.Item("ol_client_id") = Me.ol_client_id
        If Me.project_address1 <> Nothing Then dr.Item("project_address1") = Me.project_address1
        If Me.project_address2 <> Nothing Then dr.Item("project_address2") = Me.project_address2
        If Me.project_city <> Nothing Then dr.Item("project_city") = Me.project_city
        If Me.project_status <> Nothing Then dr.Item("project_status") = Me.project_status
        If Me.project_zip <> Nothing Then dr.Item("project_zip") = Me.project_zip
        If Me.project_state <> Nothing Then dr.Item("project_state") = Me.project_state
        If Me.project_country <> Nothing Then dr.Item("project_country") = Me.project_country
        dr.EndEdit()

        ' The builder needs the table's key in the SELECT * to produce an UPDATE; without it
        ' Update throws.
        _da_project_address.Update(_ds_project_address)
        Return True
    End Function

    ''' <summary>
    ''' A non-zero result from SQLNative.ExecuteSql is reported as True, anything else as False.
    ''' </summary>
    Public Function Delete_project_address(p_id As Guid) As Boolean
        Dim qryString As String = "DELETE FROM project_address WHERE project_address_id = '" & p_id.ToString & "';"
        Dim oSQLNative As New SQLNative
        Return oSQLNative.ExecuteSql(qryString, False) <> 0
    End Function

#End Region


End Class

End Namespace
