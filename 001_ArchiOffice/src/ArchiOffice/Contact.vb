' Maps one row of the contact table onto a Contact object and writes it back, and adds shared
' helpers that act on a contact by id. Loading reads the row's columns by position through
' LoadFromReader, so the SELECT * column order must match that method's ordinals. Create and
' Update build their column lists and parameters in one pass, which keeps names and values
' aligned. Shared methods compute a billing flag and balance from invoices and transactions, sum a
' contact's payments, and gate deletion through CheckRecordsForContact, which returns an empty
' string only when every dependent-record count is zero. Several helpers read the ASP.NET session,
' so they need a live HttpContext.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls
Namespace ArchiOffice
''' <summary>
''' Each instance mirrors one contact row, plus a few check-box and event values held only in
''' memory. Instance methods persist it, while the shared members work from a contact id alone and
''' open their own database access.
''' </summary>
Public Class Contact

#Region "fields"

    ''' <summary>
    ''' String fields start as String.Empty, so a property read on an object from the parameterless
    ''' constructor, or one loaded from a row with NULL text columns, yields an empty string rather
    ''' than Nothing.
    ''' </summary>
    Private _contact_name As String = String.Empty
    Private _ol_client_id As Integer
    Private _company_name As String = String.Empty
    ''' <summary>
    ''' Filled from column 3 on load, and used as the key in Update's WHERE clause and in Delete; it
    ''' is Guid.Empty until set.
    ''' </summary>
    Private _contact_id As Guid
    Private _category As String = String.Empty
    Private _user_id As Guid
    Private _terms As Guid
    Private _account_number As String = String.Empty
    Private _job_title As String = String.Empty
    ''' <summary>
    ''' Loaded from column 9 and saved under its own column name; it is a separate column from
    ''' _clc_primary_communication, which comes from column 35.
    ''' </summary>
    Private _clc_primarycommunication As String = String.Empty
    Private _first_name As String = String.Empty
    Private _last_name As String = String.Empty
    Private _salutation As String = String.Empty
    Private _name_suffix As String = String.Empty
    Private _middle_initial As String = String.Empty
    ''' <summary>
    ''' The three flag fields are Double in memory, but LoadFromReader fills them with GetInt32 from
    ''' columns 15 to 17, and Create and Update send them as Float parameters.
    ''' </summary>
    Private _clc_flag_active As Double
    Private _clc_flag_sync As Double
    Private _flag_lock As Double
    Private _clc_contact_name_display As String = String.Empty
    Private _clc_sync_method As String = String.Empty
    Private _misc_comments As String = String.Empty
    Private _misc_keywords As String = String.Empty
    Private _misc_referred As String = String.Empty
    Private _misc_assignedto As Guid
    Private _misc_image As String = String.Empty
    ''' <summary>
    ''' An unset DateTime holds DateTime.MinValue (year 1), which is below the SQL Server datetime
    ''' range that starts in 1753, so Create and Update need real dates in both date fields.
    ''' </summary>
    Private _create_date As DateTime
    Private _modify_date As DateTime
    Private _created_by_id As Guid
    Private _modified_by_id As Guid
    Private _clc_flag_billing As String = String.Empty
    Private _qb_id As String = String.Empty
    ''' <summary>
    ''' Read with GetDouble from column 31. gf_BillingColor writes the stored column directly and
    ''' does not touch this field, so an object loaded earlier keeps the old balance.
    ''' </summary>
    Private _clc_account_balance As Double
    Private _contact_type As String = String.Empty
    Private _old_fmp_id As Guid
    Private _qblinkid As String = String.Empty
    Private _clc_primary_communication As String = String.Empty
    Private _clc_retainer_balance As Double

    ''' <summary>
    ''' These fields are not part of the contact row. LoadFromReader never sets them, so the caller
    ''' must fill them before InsertCheckBoxDetails or UpdateCheckBoxDetails.
    ''' </summary>
    Private _sort_order As Integer
    Private _contact_check_box_id As Guid
    Private _is_selected As Integer
    Private _is_visible As Integer
    Private _vl_values_id As Guid
#End Region

#Region "constructors"

    ''' <summary>
    ''' Leaves every Guid at Guid.Empty, numbers at zero, dates at DateTime.MinValue and strings at
    ''' String.Empty; Newcontact builds on this.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads one contact by id, or throws ApplicationException when no row matches. The reader is
    ''' closed on both paths before the constructor finishes.
    ''' </summary>
    Public Sub New(ByVal id As Guid)
        Dim reader As SqlDataReader
        Dim oSqlUtils As New SQLNative
        oSqlUtils.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, id)
        ' SELECT * returns columns in table order, and LoadFromReader reads them by ordinal, so
        ' the table's column order must match ordinals 0 to 36 there.
        reader = oSqlUtils.ExecuteSqlReader("SELECT * FROM contact WHERE contact_id = @contact_id")
        ' Only the first row is read; any further row for the same id is ignored.
        If reader.Read() Then
            LoadFromReader(reader)
            reader.Close()
        Else
            ' The IsClosed check keeps Close from being called on a reader that is already closed.
            If Not reader.IsClosed Then
                reader.Close()
            End If
            Throw New ApplicationException("contact does not exist.")
        End If
    End Sub

    ''' <summary>
    ''' The caller owns the reader. It must already be positioned on a row by Read, and it is left
    ''' open here so the caller can advance or close it.
    ''' </summary>
    Public Sub New(ByVal reader As SqlDataReader)
        LoadFromReader(reader)
    End Sub

#End Region

#Region "properties"

    Public Property contact_name() As String
        Get
            Return _contact_name
        End Get
        Set(ByVal Value As String)
            _contact_name = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Property company_name() As String
        Get
            Return _company_name
        End Get
        Set(ByVal Value As String)
            _company_name = Value
        End Set
    End Property

    Public Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal Value As Guid)
            _contact_id = Value
        End Set
    End Property

    Public Property category() As String
        Get
            Return _category
        End Get
        Set(ByVal Value As String)
            _category = Value
        End Set
    End Property

    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal Value As Guid)
            _user_id = Value
        End Set
    End Property

    Public Property terms() As Guid
        Get
            Return _terms
        End Get
        Set(ByVal Value As Guid)
            _terms = Value
        End Set
    End Property

    Public Property account_number() As String
        Get
            Return _account_number
        End Get
        Set(ByVal Value As String)
            _account_number = Value
        End Set
    End Property

    Public Property job_title() As String
        Get
            Return _job_title
        End Get
        Set(ByVal Value As String)
            _job_title = Value
        End Set
    End Property

    Public Property clc_primarycommunication() As String
        Get
            Return _clc_primarycommunication
        End Get
        Set(ByVal Value As String)
            _clc_primarycommunication = Value
        End Set
    End Property

    Public Property first_name() As String
        Get
            Return _first_name
        End Get
        Set(ByVal Value As String)
            _first_name = Value
        End Set
    End Property

    Public Property last_name() As String
        Get
            Return _last_name
        End Get
        Set(ByVal Value As String)
            _last_name = Value
        End Set
    End Property

    Public Property salutation() As String
        Get
            Return _salutation
        End Get
        Set(ByVal Value As String)
            _salutation = Value
        End Set
    End Property

    Public Property name_suffix() As String
        Get
            Return _name_suffix
        End Get
        Set(ByVal Value As String)
            _name_suffix = Value
        End Set
    End Property

    Public Property middle_initial() As String
        Get
            Return _middle_initial
        End Get
        Set(ByVal Value As String)
            _middle_initial = Value
        End Set
    End Property

    Public Property clc_flag_active() As Double
        Get
            Return _clc_flag_active
        End Get
        Set(ByVal Value As Double)
            _clc_flag_active = Value
        End Set
    End Property

    Public Property clc_flag_sync() As Double
        Get
            Return _clc_flag_sync
        End Get
        Set(ByVal Value As Double)
            _clc_flag_sync = Value
        End Set
    End Property

    Public Property flag_lock() As Double
        Get
            Return _flag_lock
        End Get
        Set(ByVal Value As Double)
            _flag_lock = Value
        End Set
    End Property

    Public Property clc_contact_name_display() As String
        Get
            Return _clc_contact_name_display
        End Get
        Set(ByVal Value As String)
            _clc_contact_name_display = Value
        End Set
    End Property

    Public Property clc_sync_method() As String
        Get
            Return _clc_sync_method
        End Get
        Set(ByVal Value As String)
            _clc_sync_method = Value
        End Set
    End Property

    Public Property misc_comments() As String
        Get
            Return _misc_comments
        End Get
        Set(ByVal Value As String)
            _misc_comments = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns at most the first 1000 characters while the field keeps the full text.
    ''' Create and Update read the property, so a 1200-character value is saved as its first 1000
    ''' characters.
    ''' </summary>
    Public Property misc_keywords() As String
        Get
            Return Left(_misc_keywords, 1000)
        End Get
        Set(ByVal Value As String)
            _misc_keywords = Value
        End Set
    End Property

    Public Property misc_referred() As String
        Get
            Return _misc_referred
        End Get
        Set(ByVal Value As String)
            _misc_referred = Value
        End Set
    End Property

    Public Property misc_assignedto() As Guid
        Get
            Return _misc_assignedto
        End Get
        Set(ByVal Value As Guid)
            _misc_assignedto = Value
        End Set
    End Property

    Public Property misc_image() As String
        Get
            Return _misc_image
        End Get
        Set(ByVal Value As String)
            _misc_image = Value
        End Set
    End Property

    Public Property create_date() As DateTime
        Get
            Return _create_date
        End Get
        Set(ByVal Value As DateTime)
            _create_date = Value
        End Set
    End Property

    Public Property modify_date() As DateTime
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As DateTime)
            _modify_date = Value
        End Set
    End Property

    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal Value As Guid)
            _created_by_id = Value
        End Set
    End Property

    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal Value As Guid)
            _modified_by_id = Value
        End Set
    End Property

    Public Property clc_flag_billing() As String
        Get
            Return _clc_flag_billing
        End Get
        Set(ByVal Value As String)
            _clc_flag_billing = Value
        End Set
    End Property

    Public Property qb_id() As String
        Get
            Return _qb_id
        End Get
        Set(ByVal Value As String)
            _qb_id = Value
        End Set
    End Property

    Public Property clc_account_balance() As Double
        Get
            Return _clc_account_balance
        End Get
        Set(ByVal Value As Double)
            _clc_account_balance = Value
        End Set
    End Property

    Public Property contact_type() As String
        Get
            Return _contact_type
        End Get
        Set(ByVal Value As String)
            _contact_type = Value
        End Set
    End Property

    Public Property old_fmp_id() As Guid
        Get
            Return _old_fmp_id
        End Get
        Set(ByVal Value As Guid)
            _old_fmp_id = Value
        End Set
    End Property

    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal Value As String)
            _qblinkid = Value
        End Set
    End Property

    Public Property clc_primary_communication() As String
        Get
            Return _clc_primary_communication
        End Get
        Set(ByVal Value As String)
            _clc_primary_communication = Value
        End Set
    End Property

    Public Property clc_retainer_balance() As Double
        Get
            Return _clc_retainer_balance
        End Get
        Set(ByVal Value As Double)
            _clc_retainer_balance = Value
        End Set
    End Property

    Public Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal Value As Integer)
            _sort_order = Value
        End Set
    End Property

    Public Property contact_check_box_id() As Guid
        Get
            Return _contact_check_box_id
        End Get
        Set(ByVal Value As Guid)
            _contact_check_box_id = Value
        End Set
    End Property

    Public Property is_selected() As Integer
        Get
            Return _is_selected
        End Get
        Set(ByVal Value As Integer)
            _is_selected = Value
        End Set
    End Property

    Public Property is_visible() As Integer
        Get
            Return _is_visible
        End Get
        Set(ByVal Value As Integer)
            _is_visible = Value
        End Set
    End Property

    Public Property vl_values_id() As Guid
        Get
            Return _vl_values_id
        End Get
        Set(ByVal Value As Guid)
            _vl_values_id = Value
        End Set
    End Property

    ''' <summary>
    ''' No database method here reads or writes this value; it only carries whatever the caller
    ''' sets.
    ''' </summary>
    Private __event_id As Guid
    Public Property event_id() As Guid
        Get
            Return __event_id
        End Get
        Set(ByVal Value As Guid)
            __event_id = Value
        End Set
    End Property

#End Region

#Region "factory methods"

    ''' <summary>
    ''' Returns an unsaved object holding only the id. Nothing reaches the database until Create is
    ''' called on it.
    ''' </summary>
    Public Shared Function Newcontact(ByVal id As Guid) As Contact
        Dim tempcontact As New Contact
        tempcontact.contact_id = id
        Return tempcontact
    End Function

    ''' <summary>
    ''' Behaves like New(id), so it throws ApplicationException when the contact row is missing.
    ''' </summary>
    Public Shared Function Getcontact(ByVal id As Guid) As Contact
        Return New Contact(id)
    End Function

    ''' <summary>
    ''' Recomputes a contact's balance as invoices billed minus payments received, and stores it
    ''' with a color flag on the contact row. It returns True, or False if any step throws. With no
    ''' As clause the result is typed Object. An id that Guid.Parse rejects also ends in False,
    ''' because the parse happens inside the Try.
    ''' </summary>
    Public Shared Function gf_BillingColor(ByVal pContactID As String)
        Dim lDblBilled As Decimal
        Dim lDblPaid As Decimal
        Dim lDblBalance As String
        Dim lStrBuilder As String
        Dim lStrReturn As String = String.Empty
        Dim oSqlUtils As SQLNative
        Try
            ' This SQLNative instance is used only for the final parameterized UPDATE; the two
            ' sums run through mdlData.gf_ExecuteQueryScalar on the session's cnGlobal connection.
            oSqlUtils = New SQLNative
            'Billed to Date
            lStrBuilder = "SELECT SUM(ISNULL(invoice_amount, 0)) " & _
                          "  FROM Invoice" & _
                          " WHERE contact_id = '" & Guid.Parse(pContactID).ToString() & _
                              "' AND remit_date < '" & AOCulture.gf_ConvertToSystemDate(CStr(System.DateTime.Today)) & _
                           "'"
            ' Invoices count only when remit_date is strictly before today. The sum comes back as
            ' text in the current culture; an empty scalar result becomes 0 through TryParse.
            Decimal.TryParse(mdlData.gf_ExecuteQueryScalar(lStrBuilder, HttpContext.Current.Session("cnGlobal")), lDblBilled)
            'Paid to Date
            lStrBuilder = "SELECT SUM(ISNULL(amount, 0)) " & _
                          "  FROM transaction_table" & _
                          " WHERE contact_id = '" & Guid.Parse(pContactID).ToString() & "' AND " & "(flag_payment_to_retainer <> 1  or flag_payment_to_retainer is Null)"
            ' Payments count up to and including today, while the invoices above count only before
            ' today. Transactions flagged as payments to retainer are excluded, and a NULL flag
            ' counts as not flagged.
            lStrBuilder &= " AND transaction_date <= '" & AOCulture.gf_ConvertToSystemDate(CStr(System.DateTime.Today)) & "'"
            ' If the scalar text does not parse as Decimal, TryParse leaves lDblPaid at 0.
            Decimal.TryParse(mdlData.gf_ExecuteQueryScalar(lStrBuilder, HttpContext.Current.Session("cnGlobal")), lDblPaid)
            ' The Decimal difference goes into a String variable, so it becomes text in the
            ' current culture and is turned back into a number by CDbl below. For example, billed
            ' 500 and paid 200 gives "300".
            lDblBalance = lDblBilled - lDblPaid
            ' Guards the UPDATE, so only a value that IsNumeric accepts is written.
            If IsNumeric(lDblBalance) Then
                lStrBuilder = "Update contact Set " & _
                            "clc_flag_billing = @clc_flag_billing, " & "clc_account_balance = @clc_account_balance " & _
                            " WHERE contact_id = @contact_id"
                ' Flag choice, traced: billed 0 and paid 0 gives balance 0 and yellow. Billed 0
                ' and paid 50 gives -50, still yellow because nothing was billed. Billed 500 and
                ' paid 500 gives 0 and green. Billed 500 and paid 200 gives 300 and red.
                If CDbl(lDblBalance) <= 0 Then
                    If lDblBilled = 0 Then
                        oSqlUtils.AddParameter("@clc_flag_billing", SqlDbType.Text, "yellow")
                    Else
                        oSqlUtils.AddParameter("@clc_flag_billing", SqlDbType.Text, "green")
                    End If
                Else
                    oSqlUtils.AddParameter("@clc_flag_billing", SqlDbType.Text, "red")
                End If
                ' The stored balance can be negative when payments exceed invoices, as in the -50
                ' case above.
                oSqlUtils.AddParameter("@clc_account_balance", SqlDbType.Money, lDblBalance)
                oSqlUtils.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, Guid.Parse(pContactID))
                oSqlUtils.ExecuteSql(lStrBuilder, False)
            End If
            ' True is returned even when the IsNumeric guard skipped the UPDATE.
            gf_BillingColor = True
        Catch ex As Exception
            gf_BillingColor = False
        End Try
    End Function

    ''' <summary>
    ''' Sets only modify_date on one contact, over a connection of its own, and returns the affected
    ''' row count, which is 0 when no row has that id. Both catch blocks rethrow, so failures reach
    ''' the caller.
    ''' </summary>
    Public Shared Function gf_UpdateModifyDate(ByVal contact_id As Guid, ByVal modify_date As DateTime) As Integer
        Try
            Using cn As New SqlConnection(SQLNative.ConnectionString)

                ' A new SqlConnection starts closed, so this opens it; the Using block disposes it
                ' after the return value is taken.
                If cn.State <> ConnectionState.Open Then cn.Open()
                Dim cmd As SqlCommand = cn.CreateCommand()
                With cmd
                    .CommandText = "update contact set modify_date=@modify_date where contact_id=@contact_id"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Clear()
                    .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = contact_id
                    .Parameters.Add(New SqlParameter("@modify_date", SqlDbType.DateTime)).Value = modify_date
                End With
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Chooses the contact sync client name. For browsers whose user agent contains MACINTOSH
    ''' (compared in upper case, so any casing matches), it reads the current user's
    ''' mac_contacts_client setting. Otherwise, or when that setting is empty, it returns "Outlook".
    ''' The empty Catch swallows any exception, and the function then returns Nothing.
    ''' </summary>
    Public Shared Function gf_GetMACSetting() As String
        Try
            Dim lstrUserAgent As String = HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT").ToUpper()
            Dim lstrMac As String
            Dim MAC_SETTING As String
            If lstrUserAgent.Contains("MACINTOSH") Then
                ' Needs HttpContext.Current with a session that holds gs_user_id and cnGlobal.
                MAC_SETTING = mdlData.gf_ExecuteQueryScalar("SELECT mac_contacts_client FROM user_sync_options WHERE user_id='" & HttpContext.Current.Session("gs_user_id") & "'", HttpContext.Current.Session("cnGlobal"))
                If MAC_SETTING <> "" Then
                    lstrMac = MAC_SETTING
                Else
                    lstrMac = "Outlook"
                End If
            Else
                lstrMac = "Outlook"
            End If
            gf_GetMACSetting = lstrMac
        Catch ex As Exception
        End Try
    End Function

#End Region

#Region "methods"

    ''' <summary>
    ''' Copies columns 0 to 36 of the reader's current row into the fields by position. A NULL
    ''' column leaves its field unchanged, so on a fresh object that field keeps its default. A
    ''' Nothing or closed reader leaves the object untouched and raises no error. Each typed getter
    ''' must match the column's SQL type or it throws InvalidCastException.
    ''' </summary>
    Protected Sub LoadFromReader(ByVal reader As SqlDataReader)

        If Not IsNothing(reader) Then


            If Not reader.IsClosed Then
                ' The field declarations above follow these ordinals one to one, which makes the
                ' two lists easy to compare when a column is added.
                If Not reader.IsDBNull(0) Then _contact_name = reader.GetString(0)
                If Not reader.IsDBNull(1) Then _ol_client_id = reader.GetInt32(1)
                If Not reader.IsDBNull(2) Then _company_name = reader.GetString(2)
                If Not reader.IsDBNull(3) Then _contact_id = reader.GetGuid(3)
                If Not reader.IsDBNull(4) Then _category = reader.GetString(4)
                If Not reader.IsDBNull(5) Then _user_id = reader.GetGuid(5)
                If Not reader.IsDBNull(6) Then _terms = reader.GetGuid(6)
                If Not reader.IsDBNull(7) Then _account_number = reader.GetString(7)
                If Not reader.IsDBNull(8) Then _job_title = reader.GetString(8)
                If Not reader.IsDBNull(9) Then _clc_primarycommunication = reader.GetString(9)
                If Not reader.IsDBNull(10) Then _first_name = reader.GetString(10)
                If Not reader.IsDBNull(11) Then _last_name = reader.GetString(11)
                If Not reader.IsDBNull(12) Then _salutation = reader.GetString(12)
                If Not reader.IsDBNull(13) Then _name_suffix = reader.GetString(13)
                If Not reader.IsDBNull(14) Then _middle_initial = reader.GetString(14)
                ' Integer columns go into Double fields here; the widening is implicit.
                If Not reader.IsDBNull(15) Then _clc_flag_active = reader.GetInt32(15)
                If Not reader.IsDBNull(16) Then _clc_flag_sync = reader.GetInt32(16)
                If Not reader.IsDBNull(17) Then _flag_lock = reader.GetInt32(17)
                If Not reader.IsDBNull(18) Then _clc_contact_name_display = reader.GetString(18)
                If Not reader.IsDBNull(19) Then _clc_sync_method = reader.GetString(19)
                If Not reader.IsDBNull(20) Then _misc_comments = reader.GetString(20)
                If Not reader.IsDBNull(21) Then _misc_keywords = reader.GetString(21)
                If Not reader.IsDBNull(22) Then _misc_referred = reader.GetString(22)
                If Not reader.IsDBNull(23) Then _misc_assignedto = reader.GetGuid(23)
                If Not reader.IsDBNull(24) Then _misc_image = reader.GetString(24)
                If Not reader.IsDBNull(25) Then _create_date = reader.GetDateTime(25)
                If Not reader.IsDBNull(26) Then _modify_date = reader.GetDateTime(26)
                If Not reader.IsDBNull(27) Then _created_by_id = reader.GetGuid(27)
                If Not reader.IsDBNull(28) Then _modified_by_id = reader.GetGuid(28)
                If Not reader.IsDBNull(29) Then _clc_flag_billing = reader.GetString(29)
                If Not reader.IsDBNull(30) Then _qb_id = reader.GetString(30)
                ' GetDouble requires the column to be float; any other SQL type makes this getter
                ' throw.
                If Not reader.IsDBNull(31) Then _clc_account_balance = reader.GetDouble(31)
                If Not reader.IsDBNull(32) Then _contact_type = reader.GetString(32)
                If Not reader.IsDBNull(33) Then _old_fmp_id = reader.GetGuid(33)
                If Not reader.IsDBNull(34) Then _qblinkid = reader.GetString(34)
                If Not reader.IsDBNull(35) Then _clc_primary_communication = reader.GetString(35)
                If Not reader.IsDBNull(36) Then _clc_retainer_balance = reader.GetDouble(36)


            End If
        End If
    End Sub
    Public Sub Create()
        Dim oSqlUtils As New SQLNative
        Dim strProperties As New StringBuilder

        ' Actual sql params
        oSqlUtils.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        strProperties.Append("@contact_id")

        oSqlUtils.AddParameter("@contact_name", SqlDbType.VarChar, contact_name)
        strProperties.Append(", @contact_name")

        oSqlUtils.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
        strProperties.Append(", @ol_client_id")

        oSqlUtils.AddParameter("@company_name", SqlDbType.VarChar, company_name)
        strProperties.Append(", @company_name")

        oSqlUtils.AddParameter("@category", SqlDbType.VarChar, category)
        strProperties.Append(", @category")

        oSqlUtils.AddParameter("@user_id", SqlDbType.UniqueIdentifier, user_id)
        strProperties.Append(", @user_id")

        oSqlUtils.AddParameter("@terms", SqlDbType.UniqueIdentifier, terms)
        strProperties.Append(", @terms")

        oSqlUtils.AddParameter("@account_number", SqlDbType.VarChar, account_number)
        strProperties.Append(", @account_number")

        oSqlUtils.AddParameter("@job_title", SqlDbType.VarChar, job_title)
        strProperties.Append(", @job_title")

        oSqlUtils.AddParameter("@clc_primarycommunication", SqlDbType.VarChar, clc_primarycommunication)
        strProperties.Append(", @clc_primarycommunication")

        oSqlUtils.AddParameter("@first_name", SqlDbType.VarChar, first_name)
        strProperties.Append(", @first_name")

        oSqlUtils.AddParameter("@last_name", SqlDbType.VarChar, last_name)
        strProperties.Append(", @last_name")

        oSqlUtils.AddParameter("@salutation", SqlDbType.VarChar, salutation)
        strProperties.Append(", @salutation")

        oSqlUtils.AddParameter("@name_suffix", SqlDbType.VarChar, name_suffix)
        strProperties.Append(", @name_suffix")

        oSqlUtils.AddParameter("@middle_initial", SqlDbType.VarChar, middle_initial)
        strProperties.Append(", @middle_initial")

        oSqlUtils.AddParameter("@clc_flag_active", SqlDbType.Float, clc_flag_active)
        strProperties.Append(", @clc_flag_active")

        oSqlUtils.AddParameter("@clc_flag_sync", SqlDbType.Float, clc_flag_sync)
        strProperties.Append(", @clc_flag_sync")

        oSqlUtils.AddParameter("@flag_lock", SqlDbType.Float, flag_lock)
        strProperties.Append(", @flag_lock")

        oSqlUtils.AddParameter("@clc_contact_name_display", SqlDbType.VarChar, clc_contact_name_display)
        strProperties.Append(", @clc_contact_name_display")

        oSqlUtils.AddParameter("@clc_sync_method", SqlDbType.VarChar, clc_sync_method)
        strProperties.Append(", @clc_sync_method")

        oSqlUtils.AddParameter("@misc_comments", SqlDbType.VarChar, misc_comments)
        strProperties.Append(", @misc_comments")

        oSqlUtils.AddParameter("@misc_keywords", SqlDbType.VarChar, misc_keywords)
        strProperties.Append(", @misc_keywords")

        oSqlUtils.AddParameter("@misc_referred", SqlDbType.VarChar, misc_referred)
        strProperties.Append(", @misc_referred")

        oSqlUtils.AddParameter("@misc_assignedto", SqlDbType.UniqueIdentifier, misc_assignedto)
        strProperties.Append(", @misc_assignedto")

        ' misc_image is sent as Text, unlike the VarChar used for the other strings in this
        ' insert.
        oSqlUtils.AddParameter("@misc_image", SqlDbType.Text, misc_image)
        strProperties.Append(", @misc_image")

        oSqlUtils.AddParameter("@create_date", SqlDbType.DateTime, create_date)
        strProperties.Append(", @create_date")

        oSqlUtils.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
        strProperties.Append(", @modify_date")

        oSqlUtils.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
        strProperties.Append(", @created_by_id")

        oSqlUtils.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
        strProperties.Append(", @modified_by_id")

        oSqlUtils.AddParameter("@clc_flag_billing", SqlDbType.VarChar, clc_flag_billing)
        strProperties.Append(", @clc_flag_billing")

        oSqlUtils.AddParameter("@qb_id", SqlDbType.VarChar, qb_id)
        strProperties.Append(", @qb_id")

        oSqlUtils.AddParameter("@clc_account_balance", SqlDbType.Float, clc_account_balance)
        strProperties.Append(", @clc_account_balance")

        oSqlUtils.AddParameter("@contact_type", SqlDbType.VarChar, contact_type)
        strProperties.Append(", @contact_type")

        oSqlUtils.AddParameter("@old_fmp_id", SqlDbType.UniqueIdentifier, old_fmp_id)
        strProperties.Append(", @old_fmp_id")

        oSqlUtils.AddParameter("@qblinkid", SqlDbType.VarChar, qblinkid)
        strProperties.Append(", @qblinkid")

        oSqlUtils.AddParameter("@clc_primary_communication", SqlDbType.VarChar, clc_primary_communication)
        strProperties.Append(", @clc_primary_communication")

        oSqlUtils.AddParameter("@clc_retainer_balance", SqlDbType.Float, clc_retainer_balance)
        strProperties.Append(", @clc_retainer_balance")

        ' Replace removes every @ in the list, which works because no column name contains one.
        Dim lsql As String = String.Format("Insert Into contact ({0}) Values ({1})", strProperties.ToString().Replace("@", ""), strProperties.ToString())
        oSqlUtils.ExecuteSql(lsql, True)
    End Sub
    ''' <summary>
    ''' Rewrites every column of the row matching contact_id from the current field values, so the
    ''' object should be fully loaded first; any field left at its default overwrites the stored
    ''' value. The SET list also assigns contact_id to itself, which leaves the key unchanged.
    ''' String values are sent as Text here rather than VarChar.
    ''' </summary>
    Public Sub Update()
        Dim oSqlUtils As New SQLNative
        Dim strProperties As New StringBuilder
        ' Of the write methods in this file, only Update sets AutoCloseConnection.
        oSqlUtils.AutoCloseConnection = True
        oSqlUtils.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        strProperties.Append("contact_id = @contact_id")

        oSqlUtils.AddParameter("@contact_name", SqlDbType.Text, contact_name)
        strProperties.Append(", contact_name = @contact_name")

        oSqlUtils.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
        strProperties.Append(", ol_client_id = @ol_client_id")

        oSqlUtils.AddParameter("@company_name", SqlDbType.Text, company_name)
        strProperties.Append(", company_name = @company_name")

        oSqlUtils.AddParameter("@category", SqlDbType.Text, category)
        strProperties.Append(", category = @category")

        oSqlUtils.AddParameter("@user_id", SqlDbType.UniqueIdentifier, user_id)
        strProperties.Append(", user_id = @user_id")

        oSqlUtils.AddParameter("@terms", SqlDbType.UniqueIdentifier, terms)
        strProperties.Append(", terms = @terms")

        oSqlUtils.AddParameter("@account_number", SqlDbType.Text, account_number)
        strProperties.Append(", account_number = @account_number")

        oSqlUtils.AddParameter("@job_title", SqlDbType.Text, job_title)
        strProperties.Append(", job_title = @job_title")

        oSqlUtils.AddParameter("@clc_primarycommunication", SqlDbType.Text, clc_primarycommunication)
        strProperties.Append(", clc_primarycommunication = @clc_primarycommunication")

        oSqlUtils.AddParameter("@first_name", SqlDbType.Text, first_name)
        strProperties.Append(", first_name = @first_name")

        oSqlUtils.AddParameter("@last_name", SqlDbType.Text, last_name)
        strProperties.Append(", last_name = @last_name")

        oSqlUtils.AddParameter("@salutation", SqlDbType.Text, salutation)
        strProperties.Append(", salutation = @salutation")

        oSqlUtils.AddParameter("@name_suffix", SqlDbType.Text, name_suffix)
        strProperties.Append(", name_suffix = @name_suffix")

        oSqlUtils.AddParameter("@middle_initial", SqlDbType.Text, middle_initial)
        strProperties.Append(", middle_initial = @middle_initial")

        oSqlUtils.AddParameter("@clc_flag_active", SqlDbType.Float, clc_flag_active)
        strProperties.Append(", clc_flag_active = @clc_flag_active")

        oSqlUtils.AddParameter("@clc_flag_sync", SqlDbType.Float, clc_flag_sync)
        strProperties.Append(", clc_flag_sync = @clc_flag_sync")

        oSqlUtils.AddParameter("@flag_lock", SqlDbType.Float, flag_lock)
        strProperties.Append(", flag_lock = @flag_lock")

        oSqlUtils.AddParameter("@clc_contact_name_display", SqlDbType.Text, clc_contact_name_display)
        strProperties.Append(", clc_contact_name_display = @clc_contact_name_display")

        oSqlUtils.AddParameter("@clc_sync_method", SqlDbType.Text, clc_sync_method)
        strProperties.Append(", clc_sync_method = @clc_sync_method")

        oSqlUtils.AddParameter("@misc_comments", SqlDbType.Text, misc_comments)
        strProperties.Append(", misc_comments = @misc_comments")

        oSqlUtils.AddParameter("@misc_keywords", SqlDbType.Text, misc_keywords)
        strProperties.Append(", misc_keywords = @misc_keywords")

        oSqlUtils.AddParameter("@misc_referred", SqlDbType.Text, misc_referred)
        strProperties.Append(", misc_referred = @misc_referred")

        oSqlUtils.AddParameter("@misc_assignedto", SqlDbType.UniqueIdentifier, misc_assignedto)
        strProperties.Append(", misc_assignedto = @misc_assignedto")

        oSqlUtils.AddParameter("@misc_image", SqlDbType.Text, misc_image)
        strProperties.Append(", misc_image = @misc_image")

        ' create_date is rewritten too, so it must still hold the loaded value and fall within the
        ' SQL datetime range.
        oSqlUtils.AddParameter("@create_date", SqlDbType.DateTime, create_date)
        strProperties.Append(", create_date = @create_date")

        oSqlUtils.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
        strProperties.Append(", modify_date = @modify_date")

        oSqlUtils.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
        strProperties.Append(", created_by_id = @created_by_id")

        oSqlUtils.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
        strProperties.Append(", modified_by_id = @modified_by_id")

        oSqlUtils.AddParameter("@clc_flag_billing", SqlDbType.Text, clc_flag_billing)
        strProperties.Append(", clc_flag_billing = @clc_flag_billing")

        oSqlUtils.AddParameter("@qb_id", SqlDbType.Text, qb_id)
        strProperties.Append(", qb_id = @qb_id")

        oSqlUtils.AddParameter("@clc_account_balance", SqlDbType.Float, clc_account_balance)
        strProperties.Append(", clc_account_balance = @clc_account_balance")

        oSqlUtils.AddParameter("@contact_type", SqlDbType.Text, contact_type)
        strProperties.Append(", contact_type = @contact_type")

        oSqlUtils.AddParameter("@old_fmp_id", SqlDbType.UniqueIdentifier, old_fmp_id)
        strProperties.Append(", old_fmp_id = @old_fmp_id")

        oSqlUtils.AddParameter("@qblinkid", SqlDbType.Text, qblinkid)
        strProperties.Append(", qblinkid = @qblinkid")

        oSqlUtils.AddParameter("@clc_primary_communication", SqlDbType.Text, clc_primary_communication)
        strProperties.Append(", clc_primary_communication = @clc_primary_communication")

        oSqlUtils.AddParameter("@clc_retainer_balance", SqlDbType.Float, clc_retainer_balance)
        strProperties.Append(", clc_retainer_balance = @clc_retainer_balance")

        ' The WHERE clause reuses the @contact_id parameter from the SET list; if no row has that
        ' id, nothing is updated.
        Dim lsql As String = String.Format("Update contact Set {0} Where contact_id = @contact_id", strProperties.ToString())
        oSqlUtils.ExecuteSql(lsql, True)

    End Sub

    ''' <summary>
    ''' Delegates to the shared Delete and discards its message, so when dependent records block
    ''' deletion this call returns without any sign of it.
    ''' </summary>
    Public Sub Delete()
        Contact.Delete(_contact_id)
    End Sub

    ''' <summary>
    ''' Sends seven values to sp_ContactCheckBox_INS_byPK. contact_id and ol_client_id come from the
    ''' contact fields, and the rest come from the check-box properties.
    ''' </summary>
    Public Sub InsertCheckBoxDetails()
        Dim oSqlUtils As New SQLNative
        Dim strProperties As New StringBuilder

        oSqlUtils.AddParameter("@contact_check_box_id", SqlDbType.UniqueIdentifier, contact_check_box_id)
        oSqlUtils.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        oSqlUtils.AddParameter("@is_selected", SqlDbType.Int, is_selected)
        oSqlUtils.AddParameter("@is_visible", SqlDbType.Int, is_visible)
        oSqlUtils.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
        oSqlUtils.AddParameter("@sort_order", SqlDbType.Int, sort_order)
        oSqlUtils.AddParameter("@vl_values_id ", SqlDbType.UniqueIdentifier, vl_values_id)

        oSqlUtils.ExecuteSP("sp_ContactCheckBox_INS_byPK")
    End Sub

    ''' <summary>
    ''' Passes the same seven parameters as InsertCheckBoxDetails to sp_ContactCheckBox_UPDATE_byPK;
    ''' the procedure decides which row it changes.
    ''' </summary>
    Public Sub UpdateCheckBoxDetails()
        Dim oSqlUtils As New SQLNative
        Dim strProperties As New StringBuilder
        oSqlUtils.AddParameter("@contact_check_box_id", SqlDbType.UniqueIdentifier, contact_check_box_id)
        oSqlUtils.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        oSqlUtils.AddParameter("@is_selected", SqlDbType.Int, is_selected)
        oSqlUtils.AddParameter("@is_visible", SqlDbType.Int, is_visible)
        oSqlUtils.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
        oSqlUtils.AddParameter("@sort_order", SqlDbType.Int, sort_order)
        oSqlUtils.AddParameter("@vl_values_id ", SqlDbType.UniqueIdentifier, vl_values_id)
        oSqlUtils.ExecuteSP("sp_ContactCheckBox_UPDATE_byPK")
    End Sub

#End Region

#Region " SHARED METHODS "

    ''' <summary>
    ''' Deletes a contact only when CheckRecordsForContact finds nothing that depends on it;
    ''' otherwise it returns that check's message and changes nothing. On success it returns an
    ''' empty string after three steps. First it deletes the contact row, then records each of its
    ''' user_sync_Contact rows in sync_deleted_items, then deletes those sync rows. The steps run as
    ''' separate statements with no transaction in this method, so a failure partway leaves the
    ''' earlier steps applied.
    ''' </summary>
    Public Shared Function Delete(ByVal id As Guid) As String
        Dim lstrResult As String
        Dim loSqlUtil As SQLNative
        Dim strQuery As String
        Dim table As DataTable
        ' The check reads the session, and Integer.Parse inside it can throw, so Delete needs a
        ' live HttpContext and may raise an exception instead of returning a message.
        lstrResult = CheckRecordsForContact(id)
        If lstrResult = "" Then
            loSqlUtil = New SQLNative

            loSqlUtil.ExecuteScalar("Delete contact Where contact_id = '" & id.ToString() & "'")
            ' The sync rows are read after the contact row is gone; this works because they live
            ' in a separate table keyed by contact_id.
            strQuery = "SELECT * FROM user_sync_Contact where contact_id='" & id.ToString() & "'"
            table = TypeHelper.gf_GetDataTable(strQuery)

            For Each row In table.Rows
                ' Each sync row becomes one sync_deleted_items row with a fresh Guid, item_type
                ' 'Contact', the row's three sync ids and user_id, and the server time from
                ' getdate(). ol_client_id is written as the literal 1 rather than taken from the
                ' row.
                strQuery = "INSERT INTO sync_deleted_items(sync_deleted_item_id,ol_client_id,item_type,sync_id_outlook,sync_id_entourage,sync_id_apple,contact_id,delete_date,user_id) values(" + "'" + System.Guid.NewGuid.ToString + _
                    "',1" + ",'Contact'," + "'" + row("sync_id_outlook").ToString() + "','" + row("sync_id_entourage").ToString + "','" + row("sync_id_apple").ToString() + "','" + row("contact_id").ToString() + "',getdate(),'" + row("user_id").ToString() + "')"
                loSqlUtil.ExecuteSql(strQuery, False)
            Next

            ' Removing the sync rows last keeps them available to the copy loop above.
            loSqlUtil.ExecuteScalar("Delete user_sync_contact Where contact_id = '" & id.ToString() & "'")

        Else
            Return lstrResult
        End If
        Return ""
    End Function

#End Region
    ''' <summary>
    ''' Returns the contact's total received amount for one ol_client_id, from transaction_items
    ''' joined to their parent transactions. A first query finds the net overpayment, overpayments
    ''' minus refunds. That value decides whether refunds are subtracted in the second query, which
    ''' sums payments, overpayments, credits and qualifying retainer items. Each item is rounded to
    ''' two places before summing.
    ''' </summary>
    Public Shared Function gf_ContactTotalPaid(ByVal contact_id As Guid, ByVal olclientID As Short) As Decimal
        Dim strNetOverpayment As String
        Using cn As New SqlConnection(SQLNative.ConnectionString)


            If cn.State <> ConnectionState.Open Then cn.Open()

            Dim cmd As SqlCommand = cn.CreateCommand()

            With cmd
                .CommandText = "SELECT SUM(CASE WHEN T.trans_type = 'Overpayment' THEN T.amount END) - SUM(CASE WHEN T.trans_type = 'Refund' THEN T.amount END) AS REM FROM [transaction_items] T LEFT JOIN [transaction_table] t1 " & _
                               vbTab & "ON t.trans_id = t1.trans_id     WHERE  t1.contact_id =@contact_id AND T.ol_client_id = @ol_client_id"
                .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = contact_id
                .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
                .Transaction = Nothing
                ' SUM over a CASE with no ELSE is NULL when no item of that type exists, and NULL
                ' minus anything is NULL. So a contact with overpayments but no refunds gets NULL
                ' here, whose ToString is empty.
                strNetOverpayment = cmd.ExecuteScalar().ToString()

                ' Traced: with no overpayments or no refunds the result is empty, set to 0, so
                ' refunds are left out. 100 minus 100 gives 0, set to 1, so refunds are
                ' subtracted. 100 minus 40 gives 60, so refunds are subtracted. 50 minus 80 gives
                ' -30, so refunds are left out.
                If Not IsNumeric(strNetOverpayment) Then
                    strNetOverpayment = 0
                ElseIf CDbl(strNetOverpayment) = 0 Then
                    strNetOverpayment = 1
                End If
                .CommandText = "SELECT    SUM   ( ROUND( CASE " & _
                               " WHEN T.trans_type = 'Payment' THEN T.amount " & _
                               " WHEN T.trans_type = 'Overpayment' THEN T.amount " & _
                               " WHEN T.trans_type = 'Credit' THEN T.amount "
                ' Refunds become negative amounts only on this branch; otherwise they fall through
                ' to ELSE NULL and are left out of the sum.
                If CDbl(strNetOverpayment) > 0 Then
                    .CommandText += "   WHEN T.trans_type = 'Refund' THEN T.amount * -1 "
                End If
                ' Retainer items count only when the parent transaction has
                ' flag_payment_from_retainer = 1 and the item's flag_retainer_refund is NULL or 0.
                ' Any other type falls to ELSE NULL, which SUM ignores.
                .CommandText += " WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1 " & _
                               " AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount " & _
                               " ELSE NULL " & _
                               " END " & _
                               " ,2)) AS 'Payment'" & _
                               "        FROM " & _
                               " [transaction_items] T " & _
                               vbTab & "LEFT JOIN [transaction_table] t1 " & _
                               vbTab & "ON t.trans_id = t1.trans_id" & _
                               "        WHERE  t1.contact_id =@contact_id AND T.ol_client_id = @ol_client_id"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            ' The same command object is reused, so it keeps both parameters from the first query.
            Dim obj As Object = cmd.ExecuteScalar()

            ' VB concatenation treats a DBNull result as an empty string, so a contact with no
            ' counted items returns 0 instead of reaching Decimal.Parse.
            If obj & "" <> "" Then
                Return Decimal.Parse(obj.ToString())
            End If
            Return 0.0
        End Using
    End Function
    ''' <summary>
    ''' Returns a message naming the first kind of record that still refers to this contact, or an
    ''' empty string when all eleven counts are zero. The checks run in a fixed order (documents,
    ''' drawings, events, notes, RFIs, time and expenses, submittals, tasks, invoices, transactions,
    ''' projects) and stop at the first hit. All but the events check are limited to the session's
    ''' gs_ol_client. Integer.Parse raises if a count comes back as text that is not an integer, and
    ''' nothing here catches it.
    ''' </summary>
    Public Shared Function CheckRecordsForContact(ByVal contact_id As Guid) As String
        Dim strRecordCount As String = ""
        Dim strError As String = ""
        strRecordCount = "SELECT COUNT(DC.document_id) FROM document_contact DC " & _
            "WHERE DC.contact_id = '" & contact_id.ToString & "' AND DC.ol_client_id = '" & _
            HttpContext.Current.Session("gs_ol_client") & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            ' In a VB string, \n is a literal backslash followed by n, not a line break, so the
            ' message carries those characters as written.
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Documents to the system.\n"
            strError &= "Try deleting the Documents first before attempting to delete this Contact."
            Return strError
        End If

        strRecordCount = "SELECT COUNT(DC.drawing_id) FROM drawing_contact DC " & _
            "WHERE DC.contact_id = '" & contact_id.ToString & "' AND DC.ol_client_id = '" & _
            HttpContext.Current.Session("gs_ol_client") & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Drawings to the system.\n"
            strError &= "Try deleting the Drawings first before attempting to delete this Contact."
            Return strError
        End If

        strRecordCount = "SELECT COUNT(EA.event_id) FROM event_attendee EA " & _
            "WHERE EA.contact_id = '" & contact_id.ToString & "'"
        ' The events check also counts events attended by the contact's linked user_id. If the
        ' contact has no user_id, the subquery yields NULL and that part matches nothing.
        strRecordCount &= " OR EA.user_id = (SELECT C.user_id from contact C where C.contact_id='" & contact_id.ToString & "')"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Events to the system.\n"
            strError &= "Try deleting the Events first before attempting to delete this Contact."
            Return strError
        End If

        strRecordCount = "SELECT COUNT(N.note_id) FROM note_contact N " & _
            "WHERE N.contact_id = '" & contact_id.ToString & "' AND N.ol_client_id = '" & _
            HttpContext.Current.Session("gs_ol_client") & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Notes to the system.\n"
            strError &= "Try deleting the Notes first before attempting to delete this Contact."
            Return strError
        End If

        strRecordCount = "SELECT COUNT(R.rfi_id) FROM rfi_contact R " & _
            "WHERE R.contact_id = '" & contact_id.ToString & "' AND R.ol_client_id = '" & _
            HttpContext.Current.Session("gs_ol_client") & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed RFI\'s to the system.\n"
            strError &= "Try deleting the RFI\'s first before attempting to delete this Contact."
            Return strError
        End If

        ' Time and expense rows are tied to the contact through user_table, so this counts entries
        ' by users whose contact_id is this contact.
        strRecordCount = "SELECT COUNT (TE.time_expense_id) FROM time_expense TE " & _
            "INNER JOIN [user_table] U ON TE.user_id = U.user_id " & _
            "WHERE U.contact_id = '" & contact_id.ToString & "' AND TE.ol_client_id = '" & _
            HttpContext.Current.Session("gs_ol_client") & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Time & Expenses to the system.\n"
            strError &= "Try deleting the Time & Expenses first before attempting to delete this Contact."
            Return strError
        End If

        strRecordCount = "SELECT COUNT (S.submittal_id) FROM submittal_contact S " & _
            "WHERE S.contact_id = '" & contact_id.ToString & "' AND S.ol_client_id = '" & _
            HttpContext.Current.Session("gs_ol_client") & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Submittals to the system.\n"
            strError &= "Try deleting the Submittals first before attempting to delete this Contact."
            Return strError
        End If

        ' A task counts when any user linked to this contact is assigned to it through
        ' project_task_user.
        strRecordCount = "SELECT COUNT(PT.project_task_id) FROM project_task PT " & _
            "WHERE PT.ol_client_id = '" & HttpContext.Current.Session("gs_ol_client") & "'"
        strRecordCount &= " AND PT.project_task_id IN (SELECT PTU.task_id " & _
            "FROM project_task_user PTU INNER JOIN [user_table] U ON PTU.user_id = U.user_id WHERE U.contact_id = '" & contact_id.ToString & "')"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Tasks to the system.\n"
            strError &= "Try deleting the Tasks first before attempting to delete this Contact."
            Return strError
        End If

        strRecordCount = "SELECT COUNT(I.invoice_id) FROM invoice I WHERE I.ol_client_id = '" & _
            HttpContext.Current.Session("gs_ol_client") & "' AND I.contact_id = '" & contact_id.ToString & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Invoices to the system.\n"
            strError &= "Try deleting the Invoices first before attempting to delete this Contact."
            Return strError
        End If

        strRecordCount = "SELECT COUNT(T.trans_id) FROM [transaction_table] T " & _
            "WHERE T.ol_client_id = '" & HttpContext.Current.Session("gs_ol_client") & _
            "' AND T.contact_id = '" & contact_id.ToString & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Transactions to the system.\n"
            strError &= "Try deleting the Transactions first before attempting to delete this Contact."
            Return strError
        End If

        ' Counts projects whose contact_id is this contact within the session's client.
        strRecordCount = "SELECT COUNT(P.contact_id) FROM [project] P " & _
            "WHERE P.ol_client_id = '" & HttpContext.Current.Session("gs_ol_client") & _
            "' AND P.contact_id = '" & contact_id.ToString & "'"
        If Integer.Parse(mdlData.gf_ExecuteQueryScalar(strRecordCount, HttpContext.Current.Session("cnGlobal"))) > 0 Then
            strError = "This Contact can not be deleted.\n"
            strError &= "This Contact has contributed Projects to the system.\n"
            strError &= "Try deleting the Projects first before attempting to delete this Contact."
            Return strError
        End If
        Return ""

    End Function
    ''' <summary>
    ''' Deletes one document row by id and reads no field of this Contact.
    ''' </summary>
    Public Sub DeletedocumentDetail(ByVal doc_id As Guid)

        Dim oSqlUtils As New SQLNative
        oSqlUtils.AddParameter("@doc_id", SqlDbType.UniqueIdentifier, doc_id)

        oSqlUtils.ExecuteSql("Delete document where document_id= @doc_id ", True)

    End Sub
    ''' <summary>
    ''' Deletes one project row by id and, like DeletedocumentDetail, reads no field of this object.
    ''' </summary>
    Public Sub DeleteprojectDetail(ByVal id As Guid)

        Dim oSqlUtils As New SQLNative
        oSqlUtils.AddParameter("@proj_id", SqlDbType.UniqueIdentifier, id)

        oSqlUtils.ExecuteSql("Delete  project where project_id=@proj_id", True)

    End Sub
    ''' <summary>
    ''' Makes a GridView show a single centered message row when there is no data. It appends a
    ''' blank row to the caller's table, binds, then replaces that first row's cells with one cell
    ''' spanning the declared columns. The message goes into row 0, so source should be empty: if it
    ''' already has rows, row 0 is the first real record and its cells are replaced. The blank row
    ''' stays in source after the call.
    ''' </summary>
    Public Sub ShowNoResultFound(ByVal source As DataTable, ByVal gv As GridView, ByVal text As String)
        If source Is Nothing Then Return
        ' Adding this row before DataBind gives the grid a row 0 to rewrite; an empty table would
        ' bind no rows, and gv.Rows(0) would throw.
        source.Rows.Add(source.NewRow())
        gv.DataSource = source
        gv.DataBind()
        Dim columnsCount As Integer = gv.Columns.Count
        gv.Rows(0).Cells.Clear()
        gv.Rows(0).Cells.Add(New TableCell)
        gv.Rows(0).Cells(0).ColumnSpan = columnsCount
        gv.Rows(0).Cells(0).HorizontalAlign = HorizontalAlign.Center

        gv.Rows(0).Cells(0).ForeColor = Drawing.Color.DarkBlue
        gv.Rows(0).Cells(0).Font.Bold = True
        ' The message text is set only when the footer is hidden; with a footer shown, the row
        ' keeps its styling but stays empty.
        If Not gv.ShowFooter Then
            gv.Rows(0).Cells(0).Text = text.Trim
        End If

    End Sub
    ''' <summary>
    ''' DataGrid counterpart of ShowNoResultFound, with the same blank-row and row-0 rules but
    ''' without the Nothing check on source.
    ''' </summary>
    Public Sub ShowNoResultFoundDatagrid(ByVal source As DataTable, ByVal dg As DataGrid, ByVal text As String)

        source.Rows.Add(source.NewRow())

        dg.DataSource = source
        dg.DataBind()

        Dim columnsCount As Integer = dg.Columns.Count
        ' Items(0) exists only because of the blank row added above.
        dg.Items(0).Cells.Clear()
        dg.Items(0).Cells.Add(New TableCell)
        dg.Items(0).Cells(0).ColumnSpan = columnsCount
        dg.Items(0).Cells(0).HorizontalAlign = HorizontalAlign.Center
        dg.Items(0).Cells(0).ForeColor = Drawing.Color.DarkBlue

        dg.Items(0).Cells(0).Font.Bold = True

        If dg.ShowFooter = False Then
            dg.Items(0).Cells(0).Text = text.Trim()
        End If

    End Sub

End Class
End Namespace
