Namespace ArchiOffice

''' <summary>
''' Binds list grids to a query or to the saved search. Module members are shared by every request, so
''' currentTable is the table of the last list bound by any user.
''' </summary>
Module Search

    ''' <summary>
    ''' The table of the list last bound ("Invoice", "event", "time_expense", ...); the report printer
    ''' picks the search captions by it.
    ''' </summary>
    Public currentTable As String = ""

    ''' <summary>
    ''' Fills a GridView or DataGrid with the rows of ps_sql (pb_useSql True) or of the saved search in
    ''' Session("PreviousSearchQuery") (False), pi_pageSize rows a page. The grid's DataSource is left
    ''' holding the DataTable, with no rows when the query fails or there is no saved search.
    ''' </summary>
    Public Sub gf_BindGrid(ByVal po_grid As Object, ByVal ps_table As String, ByVal pb_useSql As Boolean, ByVal ps_sql As String, ByVal pi_pageSize As Integer)
        Dim ls_sql As String = ps_sql
        If Not pb_useSql Then
            ls_sql = ""
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
                ls_sql = HttpContext.Current.Session("PreviousSearchQuery") & ""
            End If
        End If
        currentTable = If(ps_table, "")
        Dim ldt_rows As DataTable = Nothing
        If Not String.IsNullOrEmpty(ls_sql) Then ldt_rows = gf_GetDataTable2(fp_SessionConnection(), ls_sql)
        If ldt_rows Is Nothing Then ldt_rows = New DataTable(currentTable)
        If TypeOf po_grid Is GridView Then
            Dim lgv As GridView = CType(po_grid, GridView)
            If pi_pageSize > 0 Then lgv.PageSize = pi_pageSize
            lgv.DataSource = ldt_rows
            lgv.DataBind()
        ElseIf TypeOf po_grid Is DataGrid Then
            Dim ldg As DataGrid = CType(po_grid, DataGrid)
            If pi_pageSize > 0 Then ldg.PageSize = pi_pageSize
            ldg.DataSource = ldt_rows
            ldg.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' The captions of a saved search for the printed report. The report passes what a search page
    ''' kept in the session; no search page of this program keeps one, so it is Nothing and there is
    ''' no caption.
    ''' </summary>
    Public Function gf_GetSearchControlCaption(ByVal ps_table As String, ByVal po_findControl As Object) As String
        Return ""
    End Function

End Module

End Namespace
