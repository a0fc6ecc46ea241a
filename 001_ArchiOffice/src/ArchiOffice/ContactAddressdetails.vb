' Maps one row of the SQL Server address table onto an object with one property per column, and
' writes that object back. A blank instance is seeded from the table's column defaults in
' information_schema. The Guid constructor instead fills its fields from the matching row through
' LoadFromReader, which reads by column position. InsertAddressDetails and UpdateAddressDetails
' send every property as a named parameter through SQLNative. The Update_Address*Flag functions
' first clear one flag on all of a contact's address rows, then set it on the row with the given
' tab number. Both positional loaders depend on the table's columns staying in the same order as
' the fields they fill.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text


Namespace ArchiOffice
''' <summary>
''' Each instance holds one address row in memory only; nothing reaches the database until
''' InsertAddressDetails or UpdateAddressDetails is called. The flag and delete methods work on the
''' database directly and ignore the instance's fields.
''' </summary>
Public Class ContactAddressdetails
#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the <see cref="ContactAddressdetails" /> class.
    ''' </summary>
    Public Sub New()
        ' Costs one schema query per blank instance. Fields whose column has no default keep their
        ' initializers: empty strings, zero flags, Guid.Empty and DateTime.MinValue.
        SetDefaultValues()
    End Sub

    ''' <summary>
    ''' Create a new instance of the <see cref="ContactAddressdetails" /> class.
    ''' </summary>
    ''' <param name="id">The id.</param>
    Public Sub New(ByVal id As Guid)
        ' This constructor does not call SetDefaultValues. Fields whose columns are NULL keep
        ' their initializers rather than the schema defaults.
        Try
            ' SELECT * returns the columns in the table's ordinal order, which is the order
            ' LoadFromReader expects when it reads by index.
            Dim ReaderCom As SqlDataReader
            Dim _sqlwrapper As New SQLNative
            ' The id is bound as a uniqueidentifier parameter, so it is never formatted into the
            ' query text.
            _sqlwrapper.AddParameter("@address_id", SqlDbType.UniqueIdentifier, id)
            ReaderCom = _sqlwrapper.ExecuteSqlReader("SELECT * FROM address WHERE address_id = @address_id")
            ' Only the first returned row is read; if more than one row had this address_id, the
            ' others would be ignored.
            If (ReaderCom.Read()) Then
                LoadFromReader(ReaderCom)
                ReaderCom.Close()
            Else
                ' The reader is closed before the exception is raised so it is not left open when
                ' no row matched.
                If (Not ReaderCom.IsClosed) Then ReaderCom.Close()
                ' A missing id reaches the caller as an ApplicationException, so construction
                ' never yields a half-filled object for an unknown address.
                Throw New ApplicationException("Address Details do not exist.")
            End If

        Catch ex As Exception
            ' Throw on its own rethrows the original exception with its stack trace intact; the
            ' catch adds no handling.
            Throw
        End Try

    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    'Mailing_flag
    ''' </summary>
    Private _mailing_flag As Int32
    ''' <summary>
    ''' Stored as a plain integer. Update_AddressMailingFlag clears it on every row of a contact and
    ''' then sets it on one tab, so callers treat the nonzero value as the selected row.
    ''' </summary>
    Property mailing_flag() As Int32
        Get
            Return _mailing_flag
        End Get
        Set(ByVal value As Int32)
            _mailing_flag = value
        End Set
    End Property
    ''' <summary>
    'Contact_id
    ''' </summary>
    Private _contact_id As Guid
    ''' <summary>
    ''' Together with tab_number, this picks out a single row for the flag-update and delete
    ''' methods, which never use address_id.
    ''' </summary>
    Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal value As Guid)
            _contact_id = value
        End Set
    End Property
    ''' <summary>
    'Ol_client_id
    ''' </summary>
    Private _ol_client_id As Int32
    Property ol_client_id() As Int32
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Int32)
            _ol_client_id = value
        End Set
    End Property
    ''' <summary>
    'Tab_number
    ''' </summary>
    Private _tab_number As Int32
    ''' <summary>
    ''' The per-contact row selector passed as _tabnum or tabnumber to the flag and delete methods.
    ''' </summary>
    Property tab_number() As Int32
        Get
            Return _tab_number
        End Get
        Set(ByVal value As Int32)
            _tab_number = value
        End Set
    End Property
    ''' <summary>
    'Address_id
    ''' </summary>
    Private _address_id As Guid
    ''' <summary>
    ''' The key UpdateAddressDetails matches on. Nothing in the class generates a value for it, so
    ''' InsertAddressDetails writes whatever the caller or the defaults left here.
    ''' </summary>
    Property address_id() As Guid
        Get
            Return _address_id
        End Get
        Set(ByVal value As Guid)
            _address_id = value
        End Set
    End Property
    ''' <summary>
    'Address1
    ''' </summary>
    Private _address1 As String = String.Empty
    Property address1() As String
        Get
            Return _address1
        End Get
        Set(ByVal value As String)
            _address1 = value
        End Set
    End Property
    ''' <summary>
    'Modify_date
    ''' </summary>
    Private _modify_date As DateTime
    ''' <summary>
    ''' The class never stamps this itself; Insert and Update write whatever value was loaded or
    ''' assigned.
    ''' </summary>
    Property modify_date() As DateTime
        Get
            Return _modify_date
        End Get
        Set(ByVal value As DateTime)
            _modify_date = value
        End Set
    End Property
    ''' <summary>
    'Billing_flag
    ''' </summary>
    Private _billing_flag As Int32
    Property billing_flag() As Int32
        Get
            Return _billing_flag
        End Get
        Set(ByVal value As Int32)
            _billing_flag = value
        End Set
    End Property
    ''' <summary>
    'Zip
    ''' </summary>
    Private _zip As String = String.Empty
    Property zip() As String
        Get
            Return _zip
        End Get
        Set(ByVal value As String)
            _zip = value
        End Set
    End Property
    ''' <summary>
    'City
    ''' </summary>
    Private _city As String = String.Empty
    Property city() As String
        Get
            Return _city
        End Get
        Set(ByVal value As String)
            _city = value
        End Set
    End Property
    ''' <summary>
    'Tab_name
    ''' </summary>
    Private _tab_name As String = String.Empty
    Property tab_name() As String
        Get
            Return _tab_name
        End Get
        Set(ByVal value As String)
            _tab_name = value
        End Set
    End Property
    ''' <summary>
    'Create_date
    ''' </summary>
    Private _create_date As DateTime
    ''' <summary>
    ''' Like modify_date, this is written unchanged by both InsertAddressDetails and
    ''' UpdateAddressDetails, so an update rewrites the stored creation date with the in-memory
    ''' value.
    ''' </summary>
    Property create_date() As DateTime
        Get
            Return _create_date
        End Get
        Set(ByVal value As DateTime)
            _create_date = value
        End Set
    End Property
    ''' <summary>
    'Address2
    ''' </summary>
    Private _address2 As String = String.Empty
    Property address2() As String
        Get
            Return _address2
        End Get
        Set(ByVal value As String)
            _address2 = value
        End Set
    End Property
    ''' <summary>
    'Directory_flag
    ''' </summary>
    Private _directory_flag As Int32
    Property directory_flag() As Int32
        Get
            Return _directory_flag
        End Get
        Set(ByVal value As Int32)
            _directory_flag = value
        End Set
    End Property
    ''' <summary>
    'Sync_flag
    ''' </summary>
    Private _sync_flag As Int32
    Property sync_flag() As Int32
        Get
            Return _sync_flag
        End Get
        Set(ByVal value As Int32)
            _sync_flag = value
        End Set
    End Property
    ''' <summary>
    'First_name
    ''' </summary>
    Private _first_name As String = String.Empty
    Property first_name() As String
        Get
            Return _first_name
        End Get
        Set(ByVal value As String)
            _first_name = value
        End Set
    End Property
    ''' <summary>
    'Last_name
    ''' </summary>
    Private _last_name As String = String.Empty
    Property last_name() As String
        Get
            Return _last_name
        End Get
        Set(ByVal value As String)
            _last_name = value
        End Set
    End Property
    ''' <summary>
    'Middle_initial
    ''' </summary>
    Private _middle_initial As String = String.Empty
    Property middle_initial() As String
        Get
            Return _middle_initial
        End Get
        Set(ByVal value As String)
            _middle_initial = value
        End Set
    End Property
    ''' <summary>
    'Company_name
    ''' </summary>
    Private _company_name As String = String.Empty
    Property company_name() As String
        Get
            Return _company_name
        End Get
        Set(ByVal value As String)
            _company_name = value
        End Set
    End Property
    ''' <summary>
    'Created_by_id
    ''' </summary>
    Private _created_by_id As Guid
    Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal value As Guid)
            _created_by_id = value
        End Set
    End Property
    ''' <summary>
    'Modified_by_id
    ''' </summary>
    Private _modified_by_id As Guid
    Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal value As Guid)
            _modified_by_id = value
        End Set
    End Property
    ''' <summary>
    'Salutation
    ''' </summary>
    Private _salutation As String = String.Empty
    Property salutation() As String
        Get
            Return _salutation
        End Get
        Set(ByVal value As String)
            _salutation = value
        End Set
    End Property
    ''' <summary>
    'Country
    ''' </summary>
    Private _country As String = String.Empty
    Property country() As String
        Get
            Return _country
        End Get
        Set(ByVal value As String)
            _country = value
        End Set
    End Property
    ''' <summary>
    'State
    ''' </summary>
    Private _state As String = String.Empty
    Property state() As String
        Get
            Return _state
        End Get
        Set(ByVal value As String)
            _state = value
        End Set
    End Property
    ''' <summary>
    ''' The 25th column: read at ordinal 24 in LoadFromReader, taken from schema row 24 in
    ''' SetDefaultValues, and sent last by both Insert and Update.
    ''' </summary>
    Private _qblinkid As String = String.Empty
    Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal value As String)
            _qblinkid = value
        End Set
    End Property
#End Region

#Region " Methods "


    ''' <summary>
    ''' Fills fields by column ordinal 0 to 24, not by name, so a reordered or inserted column would
    ''' shift every later value into the wrong field. The typed getters throw InvalidCastException
    ''' when a column's type differs from the field's. A NULL column leaves the field at its current
    ''' value rather than clearing it.
    ''' </summary>
    Protected Sub LoadFromReader(ByVal reader As SqlDataReader)
        ' A Nothing or closed reader is skipped silently, leaving every field as it was with no
        ' error raised.
        If (Not IsNothing(reader)) AndAlso (Not reader.IsClosed) Then
            If (Not reader.IsDBNull(0)) Then _mailing_flag = reader.GetInt32(0)
            If (Not reader.IsDBNull(1)) Then _contact_id = reader.GetGuid(1)
            If (Not reader.IsDBNull(2)) Then _ol_client_id = reader.GetInt32(2)
            If (Not reader.IsDBNull(3)) Then _tab_number = reader.GetInt32(3)
            If (Not reader.IsDBNull(4)) Then _address_id = reader.GetGuid(4)
            If (Not reader.IsDBNull(5)) Then _address1 = reader.GetString(5)
            If (Not reader.IsDBNull(6)) Then _modify_date = reader.GetDateTime(6)
            If (Not reader.IsDBNull(7)) Then _billing_flag = reader.GetInt32(7)
            If (Not reader.IsDBNull(8)) Then _zip = reader.GetString(8)
            If (Not reader.IsDBNull(9)) Then _city = reader.GetString(9)
            If (Not reader.IsDBNull(10)) Then _tab_name = reader.GetString(10)
            If (Not reader.IsDBNull(11)) Then _create_date = reader.GetDateTime(11)
            If (Not reader.IsDBNull(12)) Then _address2 = reader.GetString(12)
            If (Not reader.IsDBNull(13)) Then _directory_flag = reader.GetInt32(13)
            If (Not reader.IsDBNull(14)) Then _sync_flag = reader.GetInt32(14)
            If (Not reader.IsDBNull(15)) Then _first_name = reader.GetString(15)
            If (Not reader.IsDBNull(16)) Then _last_name = reader.GetString(16)
            If (Not reader.IsDBNull(17)) Then _middle_initial = reader.GetString(17)
            If (Not reader.IsDBNull(18)) Then _company_name = reader.GetString(18)
            If (Not reader.IsDBNull(19)) Then _created_by_id = reader.GetGuid(19)
            If (Not reader.IsDBNull(20)) Then _modified_by_id = reader.GetGuid(20)
            If (Not reader.IsDBNull(21)) Then _salutation = reader.GetString(21)
            If (Not reader.IsDBNull(22)) Then _country = reader.GetString(22)
            If (Not reader.IsDBNull(23)) Then _state = reader.GetString(23)
            If (Not reader.IsDBNull(24)) Then _qblinkid = reader.GetString(24)
        End If
    End Sub

    ''' <summary>
    ''' Pairs schema row i with field i, following the same column order LoadFromReader uses. Each
    ''' row's COLUMN_DEFAULT is assigned through Visual Basic's implicit late-bound conversion from
    ''' Object. If that conversion cannot turn the stored default text into the field's type, an
    ''' exception propagates out of the constructor.
    ''' </summary>
    Protected Sub SetDefaultValues()
        Dim data As DataTable
        Dim _wrapper As New SQLNative
        ' ORDER BY ordinal_position is what makes the index-based pairing below line up with the
        ' fields. The filter is on table name only, and rows 0 to 24 are all read, so a result
        ' with fewer than 25 rows throws IndexOutOfRangeException.
        data = _wrapper.ExecuteSqlDatatable("SELECT column_default FROM information_schema.columns WHERE table_name = 'address' ORDER BY ordinal_position;")
        ' Only a Nothing result is guarded; an empty table passes this check and fails at the
        ' first Rows(0).
        If Not data Is Nothing Then

            'Mailing_flag
            If (Not data.Rows(0).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _mailing_flag = _
             data.Rows(0).Item("COLUMN_DEFAULT")

            'Contact_id
            If (Not data.Rows(1).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _contact_id = _
             data.Rows(1).Item("COLUMN_DEFAULT")

            'Ol_client_id
            If (Not data.Rows(2).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _ol_client_id = _
             data.Rows(2).Item("COLUMN_DEFAULT")

            'Tab_number
            If (Not data.Rows(3).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _tab_number = _
             data.Rows(3).Item("COLUMN_DEFAULT")

            'Address_id
            If (Not data.Rows(4).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _address_id = _
             data.Rows(4).Item("COLUMN_DEFAULT")

            'Address1
            If (Not data.Rows(5).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _address1 = _
             data.Rows(5).Item("COLUMN_DEFAULT")

            'Modify_date
            If (Not data.Rows(6).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _modify_date = _
             data.Rows(6).Item("COLUMN_DEFAULT")

            'Billing_flag
            If (Not data.Rows(7).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _billing_flag = _
             data.Rows(7).Item("COLUMN_DEFAULT")

            'Zip
            If (Not data.Rows(8).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _zip = _
             data.Rows(8).Item("COLUMN_DEFAULT")

            'City
            If (Not data.Rows(9).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _city = _
             data.Rows(9).Item("COLUMN_DEFAULT")

            'Tab_name
            If (Not data.Rows(10).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _tab_name = _
             data.Rows(10).Item("COLUMN_DEFAULT")

            'Create_date
            If (Not data.Rows(11).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _create_date = _
             data.Rows(11).Item("COLUMN_DEFAULT")

            'Address2
            If (Not data.Rows(12).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _address2 = _
             data.Rows(12).Item("COLUMN_DEFAULT")

            'Directory_flag
            If (Not data.Rows(13).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _directory_flag = _
             data.Rows(13).Item("COLUMN_DEFAULT")

            'Sync_flag
            If (Not data.Rows(14).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _sync_flag = _
             data.Rows(14).Item("COLUMN_DEFAULT")

            'First_name
            If (Not data.Rows(15).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _first_name = _
             data.Rows(15).Item("COLUMN_DEFAULT")

            'Last_name
            If (Not data.Rows(16).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _last_name = _
             data.Rows(16).Item("COLUMN_DEFAULT")

            'Middle_initial
            If (Not data.Rows(17).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _middle_initial = _
             data.Rows(17).Item("COLUMN_DEFAULT")

            'Company_name
            If (Not data.Rows(18).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _company_name = _
             data.Rows(18).Item("COLUMN_DEFAULT")

            'Created_by_id
            If (Not data.Rows(19).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _created_by_id = _
             data.Rows(19).Item("COLUMN_DEFAULT")

            'Modified_by_id
            If (Not data.Rows(20).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _modified_by_id = _
             data.Rows(20).Item("COLUMN_DEFAULT")

            'Salutation
            If (Not data.Rows(21).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _salutation = _
             data.Rows(21).Item("COLUMN_DEFAULT")

            'Country
            If (Not data.Rows(22).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _country = _
             data.Rows(22).Item("COLUMN_DEFAULT")

            'State
            If (Not data.Rows(23).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _state = _
             data.Rows(23).Item("COLUMN_DEFAULT")

            'Qblinkid
            If (Not data.Rows(24).Item("COLUMN_DEFAULT") Is DBNull.Value) Then _qblinkid = _
             data.Rows(24).Item("COLUMN_DEFAULT")


            ' Clears only the local reference; the fields keep the defaults just assigned.
            data = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes all 25 properties as a new row in one INSERT. The column list and the VALUES list are
    ''' both derived from the same StringBuilder, so they can never fall out of step.
    ''' </summary>
    Public Sub InsertAddressDetails()
        Dim _sql As String
        Dim _wrapper As New SQLNative
        Dim _parameters As New Text.StringBuilder

        'Mailing_flag
        _wrapper.AddParameter("@mailing_flag", SqlDbType.Int, mailing_flag)
        ' The first entry has no leading comma and each later one starts with ", ", which keeps
        ' separators between items only.
        _parameters.Append("@mailing_flag")
        'Contact_id
        _wrapper.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        _parameters.Append(", @contact_id")
        'Ol_client_id
        _wrapper.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
        _parameters.Append(", @ol_client_id")
        'Tab_number
        _wrapper.AddParameter("@tab_number", SqlDbType.Int, tab_number)
        _parameters.Append(", @tab_number")
        'Address_id
        _wrapper.AddParameter("@address_id", SqlDbType.UniqueIdentifier, address_id)
        _parameters.Append(", @address_id")
        'Address1
        _wrapper.AddParameter("@address1", SqlDbType.VarChar, address1)
        _parameters.Append(", @address1")
        'Modify_date
        _wrapper.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
        _parameters.Append(", @modify_date")
        'Billing_flag
        _wrapper.AddParameter("@billing_flag", SqlDbType.Int, billing_flag)
        _parameters.Append(", @billing_flag")
        'Zip
        _wrapper.AddParameter("@zip", SqlDbType.VarChar, zip)
        _parameters.Append(", @zip")
        'City
        _wrapper.AddParameter("@city", SqlDbType.VarChar, city)
        _parameters.Append(", @city")
        'Tab_name
        _wrapper.AddParameter("@tab_name", SqlDbType.VarChar, tab_name)
        _parameters.Append(", @tab_name")
        'Create_date
        _wrapper.AddParameter("@create_date", SqlDbType.DateTime, create_date)
        _parameters.Append(", @create_date")
        'Address2
        _wrapper.AddParameter("@address2", SqlDbType.VarChar, address2)
        _parameters.Append(", @address2")
        'Directory_flag
        _wrapper.AddParameter("@directory_flag", SqlDbType.Int, directory_flag)
        _parameters.Append(", @directory_flag")
        'Sync_flag
        _wrapper.AddParameter("@sync_flag", SqlDbType.Int, sync_flag)
        _parameters.Append(", @sync_flag")
        'First_name
        _wrapper.AddParameter("@first_name", SqlDbType.VarChar, first_name)
        _parameters.Append(", @first_name")
        'Last_name
        _wrapper.AddParameter("@last_name", SqlDbType.VarChar, last_name)
        _parameters.Append(", @last_name")
        'Middle_initial
        _wrapper.AddParameter("@middle_initial", SqlDbType.VarChar, middle_initial)
        _parameters.Append(", @middle_initial")
        'Company_name
        _wrapper.AddParameter("@company_name", SqlDbType.VarChar, company_name)
        _parameters.Append(", @company_name")
        'Created_by_id
        _wrapper.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
        _parameters.Append(", @created_by_id")
        'Modified_by_id
        _wrapper.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
        _parameters.Append(", @modified_by_id")
        'Salutation
        _wrapper.AddParameter("@salutation", SqlDbType.VarChar, salutation)
        _parameters.Append(", @salutation")
        'Country
        _wrapper.AddParameter("@country", SqlDbType.VarChar, country)
        _parameters.Append(", @country")
        'State
        _wrapper.AddParameter("@state", SqlDbType.VarChar, state)
        _parameters.Append(", @state")
        _wrapper.AddParameter("@qblinkid", SqlDbType.VarChar, qblinkid)
        _parameters.Append(", @qblinkid")

        ' Removing "@" turns the parameter list into the column list. For example, "@mailing_flag,
        ' @contact_id" becomes "mailing_flag, contact_id". Every parameter name must therefore
        ' equal its column name exactly, and a new column needs both its AddParameter call and its
        ' Append here.
        _sql = _
        String.Format("Insert Into address ({0}) Values ({1})", _parameters.ToString().Replace("@", ""), _
        _parameters.ToString())

        ' SQLNative sends the statement with the parameters added above; any database error
        ' propagates to the caller.
        _wrapper.ExecuteSql(_sql, True)

    End Sub
    ''' <summary>
    ''' Rewrites every column of the row whose address_id matches the property, using the in-memory
    ''' values, so fields never loaded overwrite stored data with their initial values.
    ''' </summary>
    Public Sub UpdateAddressDetails()
        Dim _sql As String
        Dim _wrapper As New SQLNative
        Dim _parameters As New Text.StringBuilder

        'Mailing_flag
        _wrapper.AddParameter("@mailing_flag", SqlDbType.Int, mailing_flag)
        ' Each entry has the form "column = @column", joined with ", " the same way as in
        ' InsertAddressDetails.
        _parameters.Append("mailing_flag = @mailing_flag")
        'Contact_id
        _wrapper.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        _parameters.Append(", contact_id = @contact_id")
        'Ol_client_id
        _wrapper.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
        _parameters.Append(", ol_client_id = @ol_client_id")
        'Tab_number
        _wrapper.AddParameter("@tab_number", SqlDbType.Int, tab_number)
        _parameters.Append(", tab_number = @tab_number")
        'Address_id
        _wrapper.AddParameter("@address_id", SqlDbType.UniqueIdentifier, address_id)
        ' @address_id appears both in the SET list and in the WHERE clause with one value, so this
        ' method cannot change a row's key. Changing the property makes the update target a
        ' different row, or none.
        _parameters.Append(", address_id = @address_id")
        'Address1
        _wrapper.AddParameter("@address1", SqlDbType.VarChar, address1)
        _parameters.Append(", address1 = @address1")
        'Modify_date
        _wrapper.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
        _parameters.Append(", modify_date = @modify_date")
        'Billing_flag
        _wrapper.AddParameter("@billing_flag", SqlDbType.Int, billing_flag)
        _parameters.Append(", billing_flag = @billing_flag")
        'Zip
        _wrapper.AddParameter("@zip", SqlDbType.VarChar, zip)
        _parameters.Append(", zip = @zip")
        'City
        _wrapper.AddParameter("@city", SqlDbType.VarChar, city)
        _parameters.Append(", city = @city")
        'Tab_name
        _wrapper.AddParameter("@tab_name", SqlDbType.VarChar, tab_name)
        _parameters.Append(", tab_name = @tab_name")
        'Create_date
        _wrapper.AddParameter("@create_date", SqlDbType.DateTime, create_date)
        _parameters.Append(", create_date = @create_date")
        'Address2
        _wrapper.AddParameter("@address2", SqlDbType.Char, address2)
        _parameters.Append(", address2 = @address2")
        'Directory_flag
        _wrapper.AddParameter("@directory_flag", SqlDbType.Int, directory_flag)
        _parameters.Append(", directory_flag = @directory_flag")
        'Sync_flag
        _wrapper.AddParameter("@sync_flag", SqlDbType.Int, sync_flag)
        _parameters.Append(", sync_flag = @sync_flag")
        'First_name
        _wrapper.AddParameter("@first_name", SqlDbType.VarChar, first_name)
        _parameters.Append(", first_name = @first_name")
        'Last_name
        _wrapper.AddParameter("@last_name", SqlDbType.VarChar, last_name)
        _parameters.Append(", last_name = @last_name")
        'Middle_initial
        _wrapper.AddParameter("@middle_initial", SqlDbType.VarChar, middle_initial)
        _parameters.Append(", middle_initial = @middle_initial")
        'Company_name
        _wrapper.AddParameter("@company_name", SqlDbType.VarChar, company_name)
        _parameters.Append(", company_name = @company_name")
        'Created_by_id
        _wrapper.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
        _parameters.Append(", created_by_id = @created_by_id")
        'Modified_by_id
        _wrapper.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
        _parameters.Append(", modified_by_id = @modified_by_id")
        'Salutation
        _wrapper.AddParameter("@salutation", SqlDbType.VarChar, salutation)
        _parameters.Append(", salutation = @salutation")
        'Country
        _wrapper.AddParameter("@country", SqlDbType.VarChar, country)
        _parameters.Append(", country = @country")
        'State
        _wrapper.AddParameter("@state", SqlDbType.VarChar, state)
        _parameters.Append(", state = @state")

        _wrapper.AddParameter("@qblinkid", SqlDbType.VarChar, qblinkid)
        _parameters.Append(", qblinkid = @qblinkid")

        ' If no row has this address_id, the UPDATE affects nothing and SQL Server raises no
        ' error, so the call appears to succeed.
        _sql = _
        String.Format("Update address Set {0} Where address_id = @address_id", _
        _parameters.ToString())

        _wrapper.ExecuteSql(_sql, True)

    End Sub
    ''' <summary>
    ''' Makes billing_flag exclusive within one contact. For example, a contact with tabs 1, 2 and 3
    ''' called with _tabnum 2 and flag 1 ends with flags 0, 1, 0; passing 0 clears them all. The
    ''' function has no As clause, so it returns a boxed Boolean typed as Object.
    ''' </summary>
    Function Update_AddressBillingFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkbillingflag As Byte)
        Try
            Dim sqlDB As New SQLNative

            Dim sqlQuery As String
            ' Step one clears billing_flag on every address of the contact. Guid.ToString gives
            ' the hyphenated form, which SQL Server converts to uniqueidentifier when compared
            ' with contact_id.
            sqlQuery = "Update address Set billing_flag =0 Where contact_id ='" & _contactid.ToString() & "'"
            ' The two statements run separately. If the second fails after this one succeeded, the
            ' contact is left with every billing_flag at 0 and the function returns False.
            sqlDB.ExecuteSql(sqlQuery, False)
            sqlQuery = ""

            ' Step two sets the chosen row. The Byte and Integer are concatenated as decimal text,
            ' for example "billing_flag =1 Where contact_id ='…' and tab_number=2".
            sqlQuery = "Update address Set billing_flag =" & _chkbillingflag & " Where contact_id ='" & _contactid.ToString() & "' and tab_number=" & _tabnum & ""
            sqlDB.ExecuteSql(sqlQuery, False)
            Return True

        Catch ex As Exception
            ' Any exception from either statement is swallowed and reported only as False, so
            ' callers get no error detail.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same clear-then-set sequence to directory_flag, leaving a nonzero value only on
    ''' rows with the given tab number.
    ''' </summary>
    Function Update_AddressDirectoryFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkDirectoryflag As Byte)
        Try
            Dim sqlDB As New SQLNative

            Dim sqlQuery As String
            ' Clears directory_flag on all of the contact's rows before the chosen tab is set.
            sqlQuery = "Update address Set directory_flag =0 Where contact_id ='" & _contactid.ToString() & "'"
            sqlDB.ExecuteSql(sqlQuery, False)
            sqlQuery = ""

            sqlQuery = "Update address Set directory_flag =" & _chkDirectoryflag & " Where contact_id ='" & _contactid.ToString() & "' and tab_number=" & _tabnum & ""
            sqlDB.ExecuteSql(sqlQuery, False)
            Return True

        Catch ex As Exception
            ' As with the billing flag, a failure in either statement yields False; any clearing
            ' already done stays in place.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same clear-then-set sequence to mailing_flag; calling it with 0 leaves every
    ''' address of the contact unflagged.
    ''' </summary>
    Function Update_AddressMailingFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkMailingflag As Byte)
        Try
            Dim sqlDB As New SQLNative

            Dim sqlQuery As String
            sqlQuery = "Update address Set mailing_flag =0 Where contact_id ='" & _contactid.ToString() & "'"
            sqlDB.ExecuteSql(sqlQuery, False)
            sqlQuery = ""

            ' Sets the chosen row, with the Byte and tab number written as decimal text.
            sqlQuery = "Update address Set mailing_flag =" & _chkMailingflag & " Where contact_id ='" & _contactid.ToString() & "' and tab_number=" & _tabnum & ""
            sqlDB.ExecuteSql(sqlQuery, False)
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same clear-then-set sequence to sync_flag for one contact and tab number.
    ''' </summary>
    Function Update_AddressSyncFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkSyncflag As Byte)
        Try
            Dim sqlDB As New SQLNative

            Dim sqlQuery As String
            sqlQuery = "Update address Set sync_flag =0 Where contact_id ='" & _contactid.ToString() & "'"
            sqlDB.ExecuteSql(sqlQuery, False)
            sqlQuery = ""

            ' After this runs, only rows with the given tab number can hold a nonzero sync_flag
            ' for this contact.
            sqlQuery = "Update address Set sync_flag =" & _chkSyncflag & " Where contact_id ='" & _contactid.ToString() & "' and tab_number=" & _tabnum & ""
            sqlDB.ExecuteSql(sqlQuery, False)
            Return True

        Catch ex As Exception
            ' Errors are converted to False, so a caller must check the return value to learn
            ' whether the flag changed.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the contact's address rows with the given tab number straight in the database; this
    ''' instance's fields are neither read nor changed. Other tab numbers for the same contact are
    ''' left untouched.
    ''' </summary>
    Public Sub DeleteAddressDetails(ByVal id As Guid, ByVal tabnumber As Integer)
        Dim _wrapper As New SQLNative
        _wrapper.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, id)
        _wrapper.AddParameter("", SqlDbType.Int, tabnumber)
        ' The contact id is bound as @contact_id, while the tab number is concatenated into the
        ' statement text, for example "tab_number=3".
        _wrapper.ExecuteSql("Delete FROM address WHERE contact_id = @contact_id AND tab_number=" & tabnumber, True)
    End Sub
#End Region
End Class
End Namespace
