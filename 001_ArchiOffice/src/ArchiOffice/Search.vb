Imports System.Collections.Specialized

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
        Else
            po_grid.DataSource = ldt_rows
            po_grid.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' The captions of a saved search for the printed report: "caption|.value|~" for each field that
    ''' has a value (the report turns "|." into ": " and "|~" into a line break, and drops the last
    ''' break). po_findControl is what the search page kept in the session: the caption text itself,
    ''' a dictionary or NameValueCollection of field to value, or the search controls (TextBox,
    ''' DropDownList, CheckBox). A "table." prefix on a field name is dropped. Nothing gives "".
    ''' </summary>
    Public Function gf_GetSearchControlCaption(ByVal ps_table As String, ByVal po_findControl As Object) As String
        If po_findControl Is Nothing Then Return ""
        If TypeOf po_findControl Is String Then Return CStr(po_findControl)
        Dim ll_pairs As New List(Of KeyValuePair(Of String, String))
        If TypeOf po_findControl Is NameValueCollection Then
            Dim lnv As NameValueCollection = CType(po_findControl, NameValueCollection)
            For Each ls_key As String In lnv.AllKeys
                ll_pairs.Add(New KeyValuePair(Of String, String)(ls_key, lnv(ls_key)))
            Next
        ElseIf TypeOf po_findControl Is IDictionary Then
            For Each lde As DictionaryEntry In CType(po_findControl, IDictionary)
                ll_pairs.Add(New KeyValuePair(Of String, String)(lde.Key & "", lde.Value & ""))
            Next
        ElseIf TypeOf po_findControl Is IEnumerable Then
            For Each lo_item As Object In CType(po_findControl, IEnumerable)
                If TypeOf lo_item Is CheckBox Then
                    Dim lchk As CheckBox = CType(lo_item, CheckBox)
                    If lchk.Checked Then ll_pairs.Add(New KeyValuePair(Of String, String)(lchk.ID, If(lchk.Text <> "", lchk.Text, "Yes")))
                ElseIf TypeOf lo_item Is ListControl Then
                    Dim llc As ListControl = CType(lo_item, ListControl)
                    If llc.SelectedItem IsNot Nothing AndAlso llc.SelectedValue <> "" Then ll_pairs.Add(New KeyValuePair(Of String, String)(llc.ID, llc.SelectedItem.Text))
                ElseIf TypeOf lo_item Is ITextControl AndAlso TypeOf lo_item Is Control Then
                    ll_pairs.Add(New KeyValuePair(Of String, String)(CType(lo_item, Control).ID, CType(lo_item, ITextControl).Text))
                End If
            Next
        End If
        Dim lsb As New StringBuilder
        Dim ls_prefix As String = If(ps_table, "").Trim() & "."
        For Each lkv As KeyValuePair(Of String, String) In ll_pairs
            If String.IsNullOrEmpty(lkv.Value) OrElse lkv.Value.Trim() = "" Then Continue For
            Dim ls_caption As String = If(lkv.Key, "")
            If ls_prefix.Length > 1 AndAlso ls_caption.StartsWith(ls_prefix, StringComparison.OrdinalIgnoreCase) Then ls_caption = ls_caption.Substring(ls_prefix.Length)
            lsb.Append(ls_caption).Append("|.").Append(lkv.Value.Trim()).Append("|~")
        Next
        Return lsb.ToString()
    End Function

End Module

End Namespace
