' Maps one row of the contact_misc table to an object and moves it to and from the database
' through SQLNative. The id constructor runs a SELECT and hands the open reader to LoadFromReader,
' which copies columns by position into the backing fields. The parameterless constructor leaves
' defaults, so a caller can fill the properties and then call InsertMiscellaneousDetails. Insert
' and update read the public properties rather than the fields, so the notes_secure cap applies to
' what is written. Every statement registers its values as named parameters on a fresh SQLNative
' before the SQL text is run.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Namespace ArchiOffice
Public Class ContactMiscellaneousDetails

    ''' <summary>
    ''' Leaves every field at its default (empty strings, zero, Guid.Empty). Set contacts_misc_id
    ''' before inserting, because InsertMiscellaneousDetails writes whatever the property holds.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Constructor"

    ''' <summary>
    ''' Loads the row whose key equals id. The reader is closed on both paths, and when no row
    ''' matches the constructor throws ApplicationException rather than returning an empty object.
    ''' </summary>
    Public Sub New(ByVal id As Guid)

        Dim reader As SqlDataReader
        Dim sqlNative As New SQLNative

        With sqlNative
            .AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, id)

            reader = .ExecuteSqlReader("SELECT * FROM contact_misc WHERE contacts_misc_id = @contacts_misc_id")

            ' Only the first row is read, so the key is expected to match at most one row.
            If reader.Read() Then
                LoadFromReader(reader)
                reader.Close()
            Else
                If Not reader.IsClosed Then reader.Close()
                Throw New ApplicationException("Miscellaneous Details do not exist.")
            End If

        End With

    End Sub

#End Region

#Region "Properties"

    Private _contacts_misc_id As Guid
    Public Property contacts_misc_id() As Guid
        Get
            Return _contacts_misc_id
        End Get
        Set(ByVal Value As Guid)
            _contacts_misc_id = Value
        End Set
    End Property

    Private _image As String = String.Empty
    Public Property image() As String
        Get
            Return _image
        End Get
        Set(ByVal Value As String)
            _image = Value
        End Set
    End Property

    Private _field_name As String = String.Empty
    Public Property field_name() As String
        Get
            Return _field_name
        End Get
        Set(ByVal Value As String)
            _field_name = Value
        End Set
    End Property

    Private _field_value As String = String.Empty
    Public Property field_value() As String
        Get
            Return _field_value
        End Get
        Set(ByVal Value As String)
            _field_value = Value
        End Set
    End Property

    Private _sort_order As Integer
    Public Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal Value As Integer)
            _sort_order = Value
        End Set
    End Property

    Private _shuffle As Integer
    Public Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(ByVal Value As Integer)
            _shuffle = Value
        End Set
    End Property

    Private _ol_client_id As Integer
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Private _contact_id As Guid
    Public Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal Value As Guid)
            _contact_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the full assigned text; the 5000-character cap is applied only when the property is
    ''' read.
    ''' </summary>
    Private _notes_secure As String = String.Empty
    Public Property notes_secure() As String
        Get
            ' Returns at most the first 5000 characters. For example, a 6000-character note reads
            ' back as its first 5000 characters, and that is also what Insert and Update save;
            ' shorter values come back unchanged.
            Return Left(_notes_secure, 5000)
        End Get
        Set(ByVal Value As String)
            _notes_secure = Value
        End Set
    End Property


#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads by ordinal, so it relies on SELECT * returning the columns in this order: key,
    ''' field_name, field_value, sort_order, shuffle, image, ol_client_id, contact_id, notes_secure.
    ''' A DBNull column leaves that field at its current value, and a Nothing or closed reader
    ''' changes nothing.
    ''' </summary>
    Protected Sub LoadFromReader(ByVal reader As SqlDataReader)

        If Not IsNothing(reader) AndAlso Not reader.IsClosed Then

            If Not reader.IsDBNull(0) Then _contacts_misc_id = reader.GetGuid(0)
            If Not reader.IsDBNull(1) Then _field_name = reader.GetString(1)
            If Not reader.IsDBNull(2) Then _field_value = reader.GetString(2)
            If Not reader.IsDBNull(3) Then _sort_order = reader.GetInt32(3)
            If Not reader.IsDBNull(4) Then _shuffle = reader.GetInt32(4)
            If Not reader.IsDBNull(5) Then _image = reader.GetString(5)
            If Not reader.IsDBNull(6) Then _ol_client_id = reader.GetInt32(6)
            If Not reader.IsDBNull(7) Then _contact_id = reader.GetGuid(7)
            If Not reader.IsDBNull(8) Then _notes_secure = reader.GetString(8)

        End If

    End Sub

    Public Sub InsertMiscellaneousDetails()

        Dim sqlNative As New SQLNative
        Dim sqlText As StringBuilder = New StringBuilder()
        Dim commandText As String

        With sqlNative
            .AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, contacts_misc_id)
            sqlText.Append("@contacts_misc_id")

            .AddParameter("@field_name", SqlDbType.VarChar, field_name)
            sqlText.Append(", @field_name")

            .AddParameter("@field_value", SqlDbType.VarChar, field_value)
            sqlText.Append(", @field_value")

            .AddParameter("@sort_order", SqlDbType.Int, sort_order)
            sqlText.Append(", @sort_order")

            .AddParameter("@shuffle", SqlDbType.Int, shuffle)
            sqlText.Append(", @shuffle")

            .AddParameter("@image", SqlDbType.Text, image)
            sqlText.Append(", @image")

            .AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
            sqlText.Append(", @ol_client_id")

            .AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
            sqlText.Append(", @contact_id")

            .AddParameter("@notes_secure", SqlDbType.VarChar, notes_secure)
            sqlText.Append(", @notes_secure")


            ' Columns and values line up position for position because both lists come from the
            ' same sqlText.
            commandText = String.Format("Insert Into contact_misc ({0}) Values ({1})", sqlText.ToString.Replace("@", ""), sqlText.ToString)
            .ExecuteSql(commandText, True)

        End With

    End Sub

    ''' <summary>
    ''' Rewrites every column of the row matched by contacts_misc_id. The SET list assigns the key
    ''' its own value, so this method cannot change a row's key.
    ''' </summary>
    Public Sub UpdateMiscellaneousDetails()

        Dim sqlNative As New SQLNative
        Dim reader As SqlDataReader
        Dim sqlText As StringBuilder = New StringBuilder()
        Dim commandText As String

        With sqlNative

            .AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, contacts_misc_id)
            sqlText.Append("contacts_misc_id = @contacts_misc_id")

            .AddParameter("@field_name", SqlDbType.VarChar, field_name)
            sqlText.Append(", field_name = @field_name")

            .AddParameter("@field_value", SqlDbType.VarChar, field_value)
            sqlText.Append(", field_value = @field_value")

            .AddParameter("@sort_order", SqlDbType.Int, sort_order)
            sqlText.Append(", sort_order = @sort_order")

            .AddParameter("@image", SqlDbType.Text, image)
            sqlText.Append(", image = @image")

            .AddParameter("@shuffle", SqlDbType.Int, shuffle)
            sqlText.Append(", shuffle = @shuffle")

            .AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
            sqlText.Append(", ol_client_id = @ol_client_id")

            .AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
            sqlText.Append(", contact_id = @contact_id")

            .AddParameter("@notes_secure", SqlDbType.VarChar, notes_secure)
            sqlText.Append(", notes_secure = @notes_secure")


            commandText = String.Format("Update contact_misc Set {0} Where contacts_misc_id = @contacts_misc_id", sqlText.ToString)
            ' The reader is closed straight away because the UPDATE returns no rows that are used
            ' here.
            reader = .ExecuteSqlReader(commandText)
            reader.Close()

        End With

    End Sub

    ''' <summary>
    ''' Deletes by the id argument, not by this object's contacts_misc_id, so it can remove any row
    ''' and leaves this object's properties as they were.
    ''' </summary>
    Public Sub DeleteMiscellaneousDetails(ByVal id As Guid)

        Dim sqlNative As New SQLNative

        With sqlNative
            .AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, id)
            .ExecuteSql("Delete FROM contact_misc WHERE contacts_misc_id = @contacts_misc_id", True)
        End With

    End Sub

#End Region

End Class
End Namespace
