Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace ArchiOffice

''' <summary>
''' Query helpers on a given connection. The connection argument is usually Session("cnGlobal"), the
''' open SqlConnection of the signed-in session; a closed one is opened for the call and closed again,
''' and Nothing (no session connection) uses a connection of its own from SQLNative.ConnectionString.
''' </summary>
Module mdlData

    ''' <summary>
    ''' Runs a statement (or a batch) that returns no rows and gives the rows affected. Errors reach the
    ''' caller.
    ''' </summary>
    Public Function gf_ExecuteQuery(ByVal pcnGlobal As Object, ByVal ps_sql As String) As Integer
        Dim lb_close As Boolean
        Dim lcn As SqlConnection = fp_OpenConnection(pcnGlobal, lb_close)
        Try
            Using lcmd As New SqlCommand(ps_sql, lcn)
                fp_SetTimeout(lcmd)
                Return lcmd.ExecuteNonQuery()
            End Using
        Finally
            If lb_close Then lcn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The first column of the first row as text: "" when there is no row or the value is NULL. With
    ''' ps_type "Integer" the text is a whole number and no row / NULL gives "0". Errors reach the caller.
    ''' </summary>
    Public Function gf_ExecuteQueryScalar(ByVal ps_sql As String, ByVal pcnGlobal As Object, Optional ByVal ps_type As String = "String") As String
        Dim lb_close As Boolean
        Dim lo_value As Object
        Dim lcn As SqlConnection = fp_OpenConnection(pcnGlobal, lb_close)
        Try
            Using lcmd As New SqlCommand(ps_sql, lcn)
                fp_SetTimeout(lcmd)
                lo_value = lcmd.ExecuteScalar()
            End Using
        Finally
            If lb_close Then lcn.Close()
        End Try
        Dim ls_value As String = If(lo_value Is Nothing OrElse IsDBNull(lo_value), "", lo_value.ToString())
        If String.Equals(ps_type, "Integer", StringComparison.OrdinalIgnoreCase) Then
            If ls_value = "" Then Return "0"
            Return CLng(Math.Round(Val(ls_value))).ToString()
        End If
        Return ls_value
    End Function

    ''' <summary>
    ''' All rows of the statement, or Nothing when it fails.
    ''' </summary>
    Public Function gf_GetDataTable2(ByVal pcnGlobal As Object, ByVal ps_sql As String) As DataTable
        Dim lb_close As Boolean
        Dim lcn As SqlConnection = Nothing
        Try
            lcn = fp_OpenConnection(pcnGlobal, lb_close)
            Dim ldt As New DataTable
            Using lda As New SqlDataAdapter(ps_sql, lcn)
                fp_SetTimeout(lda.SelectCommand)
                lda.Fill(ldt)
            End Using
            Return ldt
        Catch ex As Exception
            Return Nothing
        Finally
            If lb_close AndAlso lcn IsNot Nothing Then lcn.Close()
        End Try
    End Function

    ''' <summary>
    ''' One page of the statement's rows: pi_pageSize rows from row pi_currentPage * pi_pageSize. With
    ''' pb_getAllRows the rows from the first up to pi_maxRecords (0 = all) instead. Nothing when it fails.
    ''' </summary>
    Public Function gf_GetDataTable(ByVal pcnGlobal As Object, ByVal ps_sql As String, ByVal pi_currentPage As Integer, ByVal pi_pageSize As Integer, ByVal pi_maxRecords As Integer, ByVal pb_getAllRows As Boolean) As DataTable
        Dim lb_close As Boolean
        Dim lcn As SqlConnection = Nothing
        Try
            lcn = fp_OpenConnection(pcnGlobal, lb_close)
            Dim lds As New DataSet
            Using lda As New SqlDataAdapter(ps_sql, lcn)
                fp_SetTimeout(lda.SelectCommand)
                If pb_getAllRows Then
                    lda.Fill(lds, 0, Math.Max(pi_maxRecords, 0), "TC")
                Else
                    lda.Fill(lds, Math.Max(pi_currentPage, 0) * pi_pageSize, pi_pageSize, "TC")
                End If
            End Using
            Return lds.Tables("TC")
        Catch ex As Exception
            Return Nothing
        Finally
            If lb_close AndAlso lcn IsNot Nothing Then lcn.Close()
        End Try
    End Function

    ''' <summary>
    ''' All rows of the statement on an OLE DB connection (the MasterDB.cdb file), or Nothing when it
    ''' fails. A closed connection is opened for the call and closed again.
    ''' </summary>
    Public Function gf_GetDataTableOLEDB(ByVal ps_sql As String, ByVal pcnOleDb As OleDbConnection) As DataTable
        Dim lb_close As Boolean = False
        Try
            If pcnOleDb.State <> ConnectionState.Open Then
                pcnOleDb.Open()
                lb_close = True
            End If
            Dim ldt As New DataTable
            Dim lda As New OleDbDataAdapter(ps_sql, pcnOleDb)
            lda.Fill(ldt)
            Return ldt
        Catch ex As Exception
            Return Nothing
        Finally
            If lb_close Then pcnOleDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' The connection to use for pcnGlobal: an open SqlConnection as it is, a closed one opened (and
    ''' pb_close set so the caller closes it), Nothing as a new connection.
    ''' </summary>
    Friend Function fp_OpenConnection(ByVal pcnGlobal As Object, ByRef pb_close As Boolean) As SqlConnection
        Dim lcn As SqlConnection
        pb_close = False
        If TypeOf pcnGlobal Is SqlConnection Then
            lcn = CType(pcnGlobal, SqlConnection)
        Else
            lcn = New SqlConnection(SQLNative.ConnectionString)
        End If
        If lcn.State <> ConnectionState.Open Then
            ' A connection left broken is closed before it is opened again.
            If lcn.State <> ConnectionState.Closed Then lcn.Close()
            lcn.Open()
            pb_close = True
        End If
        Return lcn
    End Function

    ''' <summary>
    ''' The session's connection, as Session("cnGlobal") holds it, or Nothing outside a session.
    ''' </summary>
    Friend Function fp_SessionConnection() As Object
        If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then Return Nothing
        Return HttpContext.Current.Session("cnGlobal")
    End Function

    Private Sub fp_SetTimeout(ByVal pcmd As SqlCommand)
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing AndAlso HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing Then
            pcmd.CommandTimeout = CInt(HttpContext.Current.Session("AOCommandTimeOut"))
        End If
    End Sub

End Module

End Namespace
