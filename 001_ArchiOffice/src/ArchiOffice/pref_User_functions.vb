Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace ArchiOffice

''' <summary>
''' Reads the firm's preferences.
''' </summary>
Module pref_User_functions

    ''' <summary>
    ''' One column of the firm's locale preferences (preferences_locale), for example "date_format",
    ''' as text; "" when the column, the row or the value is missing.
    ''' </summary>
    Public Function gf_GetPreferenceLocaleValue(ByVal ps_name As String) As String
        Dim lb_close As Boolean
        Dim lcn As SqlConnection = Nothing
        ' The column name goes into the statement, so only a plain identifier is accepted.
        If ps_name Is Nothing OrElse Not Regex.IsMatch(ps_name, "^[A-Za-z_][A-Za-z0-9_]*$") Then Return ""
        Try
            lcn = fp_OpenConnection(fp_SessionConnection(), lb_close)
            Using lcmd As New SqlCommand("SELECT TOP 1 [" & ps_name & "] FROM preferences_locale", lcn)
                Dim lo_value As Object = lcmd.ExecuteScalar()
                If lo_value Is Nothing OrElse IsDBNull(lo_value) Then Return ""
                Return lo_value.ToString()
            End Using
        Catch ex As Exception
            Return ""
        Finally
            If lb_close AndAlso lcn IsNot Nothing Then lcn.Close()
        End Try
    End Function

End Module

End Namespace
