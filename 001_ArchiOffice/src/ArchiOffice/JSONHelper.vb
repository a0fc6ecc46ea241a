Namespace ArchiOffice

''' <summary>
''' Shapes tables for JavaScriptSerializer.
''' </summary>
Public NotInheritable Class JSONHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' One entry named after the table (TableName) holding its rows, each row a dictionary of column
    ''' name to value. NULL becomes Nothing and dates are written in the user's date format.
    ''' Example: table "AO" with a row (name = "A", hours = 2) gives {"AO": [{"name": "A", "hours": 2}]}.
    ''' </summary>
    Public Shared Function DataTableToJson(ByVal pdt_table As DataTable) As Dictionary(Of String, Object)
        Dim ld_result As New Dictionary(Of String, Object)
        Dim ll_rows As New List(Of Dictionary(Of String, Object))
        If pdt_table Is Nothing Then Return ld_result
        For Each ldr_row As DataRow In pdt_table.Rows
            Dim ld_row As New Dictionary(Of String, Object)
            For Each ldc_column As DataColumn In pdt_table.Columns
                Dim lo_value As Object = ldr_row(ldc_column)
                If IsDBNull(lo_value) Then
                    lo_value = Nothing
                ElseIf TypeOf lo_value Is Date Then
                    lo_value = AOCulture.gf_ApplyDateFormat(CDate(lo_value).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
                ElseIf TypeOf lo_value Is Guid Then
                    lo_value = lo_value.ToString()
                End If
                ld_row(ldc_column.ColumnName) = lo_value
            Next
            ll_rows.Add(ld_row)
        Next
        ld_result(If(String.IsNullOrEmpty(pdt_table.TableName), "Table", pdt_table.TableName)) = ll_rows
        Return ld_result
    End Function

End Class

End Namespace
