Imports System.Data.SqlClient
Imports System.Reflection

Namespace ArchiOffice

''' <summary>
''' Small helpers for tables, text and objects.
''' </summary>
Public NotInheritable Class TypeHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' All rows of the statement, read on a connection of its own (SQLNative.ConnectionString);
    ''' Nothing when it fails.
    ''' </summary>
    Public Shared Function gf_GetDataTable(ByVal ps_sql As String) As DataTable
        Try
            Using lcn As New SqlConnection(SQLNative.ConnectionString)
                lcn.Open()
                Dim ldt As New DataTable
                Using lda As New SqlDataAdapter(ps_sql, lcn)
                    lda.Fill(ldt)
                End Using
                Return ldt
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Text longer than pi_length is cut to pi_length characters; with pb_ellipsis the cut text ends in
    ''' "..." within that length. Nothing gives "".
    ''' </summary>
    Public Shared Function TruncateString(ByVal ps_text As String, ByVal pi_length As Integer, ByVal pb_ellipsis As Boolean) As String
        If ps_text Is Nothing Then Return ""
        If pi_length < 0 OrElse ps_text.Length <= pi_length Then Return ps_text
        If pb_ellipsis AndAlso pi_length > 3 Then
            Return ps_text.Substring(0, pi_length - 3) & "..."
        End If
        Return ps_text.Substring(0, pi_length)
    End Function

    ''' <summary>
    ''' Copies each column of the row into the object's public property of the same name (case
    ''' ignored). NULL columns, columns without a member and values that do not convert are skipped.
    ''' </summary>
    Public Shared Sub gf_FillObjectProperties(ByVal po_target As Object, ByVal pdr_row As DataRow)
        If po_target Is Nothing OrElse pdr_row Is Nothing Then Exit Sub
        Dim lt_type As Type = po_target.GetType()
        Dim le_flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        For Each ldc_column As DataColumn In pdr_row.Table.Columns
            Dim lo_value As Object = pdr_row(ldc_column)
            If IsDBNull(lo_value) Then Continue For
            Try
                Dim lpi_property As PropertyInfo = lt_type.GetProperty(ldc_column.ColumnName, le_flags)
                If lpi_property IsNot Nothing AndAlso lpi_property.CanWrite AndAlso lpi_property.GetIndexParameters().Length = 0 Then
                    lpi_property.SetValue(po_target, fp_ConvertTo(lo_value, lpi_property.PropertyType), Nothing)
                End If
            Catch ex As Exception
                ' A value that does not fit its member leaves the member as it was.
            End Try
        Next
    End Sub

    Private Shared Function fp_ConvertTo(ByVal po_value As Object, ByVal pt_type As Type) As Object
        Dim lt_target As Type = If(Nullable.GetUnderlyingType(pt_type), pt_type)
        If lt_target.IsInstanceOfType(po_value) Then Return po_value
        If lt_target Is GetType(Guid) Then Return New Guid(po_value.ToString())
        If lt_target.IsEnum Then Return [Enum].ToObject(lt_target, po_value)
        If lt_target Is GetType(Object) Then Return po_value
        Return Convert.ChangeType(po_value, lt_target, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

End Namespace
