Imports System.Data.SqlClient

Namespace ArchiOffice

''' <summary>
''' A small wrapper over SqlClient for the data classes. Parameters added with AddParameter collect
''' on the object and go with the next Execute call, which then clears them. Each call opens its own
''' connection from ConnectionString and closes it again, unless AutoCloseConnection is set to False.
''' </summary>
Public Class SQLNative

#Region "Fields"

    ''' <summary>
    ''' The site's database, from the connectionStrings entry "ArchiOffice" of the configuration file.
    ''' Connection.ConnectionString reads this value, so it must never be read back through Connection.
    ''' </summary>
    Public Shared ReadOnly ConnectionString As String = fs_ReadConnectionString()

    ''' <summary>
    ''' True (the default) closes the connection after every call. False keeps it open for the next
    ''' call on the same object. A reader always closes the connection when it is closed itself.
    ''' </summary>
    Public AutoCloseConnection As Boolean = True

    Private _parameters As New List(Of SqlParameter)
    Private _connection As SqlConnection

#End Region

#Region "Parameters"

    ''' <summary>
    ''' Adds a parameter for the next Execute call. The name is trimmed; a parameter without a name
    ''' cannot be referenced by the statement and is left out. Nothing is sent as NULL.
    ''' </summary>
    Public Sub AddParameter(ByVal ps_name As String, ByVal pe_type As SqlDbType, ByVal po_value As Object)
        Dim ls_name As String = If(ps_name, "").Trim()
        If ls_name = "" Then Exit Sub
        If Not ls_name.StartsWith("@") Then ls_name = "@" & ls_name
        Dim lo_param As New SqlParameter(ls_name, pe_type)
        lo_param.Value = If(po_value Is Nothing, DBNull.Value, po_value)
        ' A later parameter of the same name replaces the earlier one.
        _parameters.RemoveAll(Function(p) String.Equals(p.ParameterName, ls_name, StringComparison.OrdinalIgnoreCase))
        _parameters.Add(lo_param)
    End Sub

#End Region

#Region "Execute"

    ''' <summary>
    ''' Runs a statement that returns no rows and gives the number of rows affected. The collected
    ''' parameters go with the statement whatever pb_hasParameters says; callers pass True when they
    ''' added some.
    ''' </summary>
    Public Function ExecuteSql(ByVal ps_sql As String, ByVal pb_hasParameters As Boolean) As Integer
        Dim lcmd As SqlCommand = fp_NewCommand(ps_sql, CommandType.Text)
        Try
            Return lcmd.ExecuteNonQuery()
        Finally
            fp_Done(lcmd)
        End Try
    End Function

    ''' <summary>
    ''' First column of the first row; Nothing when the statement returns no row, DBNull for NULL.
    ''' Statements without a result (a DELETE, say) run as well and give Nothing.
    ''' </summary>
    Public Function ExecuteScalar(ByVal ps_sql As String) As Object
        Dim lcmd As SqlCommand = fp_NewCommand(ps_sql, CommandType.Text)
        Try
            Return lcmd.ExecuteScalar()
        Finally
            fp_Done(lcmd)
        End Try
    End Function

    ''' <summary>
    ''' The caller reads and closes the reader; closing it closes the connection.
    ''' </summary>
    Public Function ExecuteSqlReader(ByVal ps_sql As String) As SqlDataReader
        Dim lcmd As SqlCommand = fp_NewCommand(ps_sql, CommandType.Text)
        Try
            Dim lrdr As SqlDataReader = lcmd.ExecuteReader(CommandBehavior.CloseConnection)
            lcmd.Parameters.Clear()
            _connection = Nothing
            Return lrdr
        Catch ex As Exception
            fp_Close()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' All rows of the statement, or Nothing when it fails.
    ''' </summary>
    Public Function ExecuteSqlDatatable(ByVal ps_sql As String) As DataTable
        Dim lcmd As SqlCommand = Nothing
        Try
            lcmd = fp_NewCommand(ps_sql, CommandType.Text)
            Dim ldt As New DataTable
            Using lda As New SqlDataAdapter(lcmd)
                lda.Fill(ldt)
            End Using
            Return ldt
        Catch ex As Exception
            Return Nothing
        Finally
            fp_Done(lcmd)
        End Try
    End Function

    ''' <summary>
    ''' The statement's rows in a DataSet; the first result table is named ps_tableName. Errors reach
    ''' the caller.
    ''' </summary>
    Public Function ExecuteSqlDataSet(ByVal ps_sql As String, ByVal ps_tableName As String) As DataSet
        Dim lcmd As SqlCommand = fp_NewCommand(ps_sql, CommandType.Text)
        Try
            Dim lds As New DataSet
            Using lda As New SqlDataAdapter(lcmd)
                lda.Fill(lds, ps_tableName)
            End Using
            Return lds
        Finally
            fp_Done(lcmd)
        End Try
    End Function

    ''' <summary>
    ''' Calls a stored procedure with the collected parameters and gives the rows affected.
    ''' </summary>
    Public Function ExecuteSP(ByVal ps_procName As String) As Integer
        Dim lcmd As SqlCommand = fp_NewCommand(ps_procName, CommandType.StoredProcedure)
        Try
            Return lcmd.ExecuteNonQuery()
        Finally
            fp_Done(lcmd)
        End Try
    End Function

#End Region

#Region "Private"

    Private Shared Function fs_ReadConnectionString() As String
        Try
            Dim lo_setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("ArchiOffice")
            If lo_setting IsNot Nothing AndAlso lo_setting.ConnectionString IsNot Nothing Then Return lo_setting.ConnectionString
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' A command on this object's open connection carrying the collected parameters, which are then
    ''' cleared from the object.
    ''' </summary>
    Private Function fp_NewCommand(ByVal ps_text As String, ByVal pe_type As CommandType) As SqlCommand
        If _connection Is Nothing Then _connection = New SqlConnection(ConnectionString)
        If _connection.State <> ConnectionState.Open Then _connection.Open()
        Dim lcmd As SqlCommand = _connection.CreateCommand()
        lcmd.CommandText = ps_text
        lcmd.CommandType = pe_type
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing AndAlso HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing Then
            lcmd.CommandTimeout = CInt(HttpContext.Current.Session("AOCommandTimeOut"))
        End If
        lcmd.Parameters.AddRange(_parameters.ToArray())
        _parameters.Clear()
        Return lcmd
    End Function

    Private Sub fp_Done(ByVal pcmd As SqlCommand)
        If pcmd IsNot Nothing Then
            pcmd.Parameters.Clear()
            pcmd.Dispose()
        End If
        If AutoCloseConnection Then fp_Close()
    End Sub

    Private Sub fp_Close()
        If _connection IsNot Nothing Then
            _connection.Close()
            _connection = Nothing
        End If
    End Sub

#End Region

End Class

End Namespace
