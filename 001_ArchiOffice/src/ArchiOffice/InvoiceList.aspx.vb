' Lists invoices with their project data in a grid, with paging, column sorting, a quick text
' search, in-memory removal of a deleted invoice, a currency total and a printable report.
' lf_BindGrid is the central binding routine, and most events end up calling it. Each bind saves
' the shown invoice IDs as a quoted, comma-separated list in Session("invoiceIDs"). Sorting
' re-queries only those IDs, and printing filters the report by them. The sort column and header
' style are saved per user through gf_WriteSettings and restored by fp_getGridSortOrder after each
' bind.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.Services

Namespace ArchiOffice
Partial Class InvoiceList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The query ends in "from " so callers append the table name and then gs_JoinClause. The
    ''' aliases AMT, clc_leader_name and contact_name are what the grid and the total refer to.
    ''' </summary>
    Public Shared gs_SQL As String = "select distinct invoice_id,flag_fully_paid,invoice.invoice_date,project.clc_project_leader_name as clc_leader_name,invoice.invoice_number,invoice.invoice_method, project.project_number,project.project_name,project.clc_contact_name as contact_name,isnull(invoice_amount,0) as AMT,invoice.created_by_id from "
    Public Shared gs_JoinClause = " left outer join project on project.project_id = invoice.project_id"


    ''' <summary>
    ''' Holds the shown invoice IDs as quoted GUIDs joined by commas, for example "'id1','id2'", so
    ''' the list can go straight into an SQL or report IN (...) clause. Only the copy in
    ''' Session("invoiceIDs") lasts from one request to the next.
    ''' </summary>
    Private InvoiceIDs As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '----------------------------------------------------------------------------- 
        ' Validate the user
        '----------------------------------------------------------------------------- 
        If Session("ID") <> Session.SessionID Then

            'This is a security violation
            'Remove scroll location from the master page postback routine to avoid error on LogOff page
            MaintainScrollPositionOnPostBack = False
            ' Response.End stops the request here, so nothing below runs when the session ID check
            ' fails.
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Exposes product values as hidden form fields so client script on the page can read them.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        '----------------------------------------------------------------------------- 
        ' This is the first time in to the page
        '----------------------------------------------------------------------------- 
        Dim trimPostBackVal As String
        If Not Page.IsPostBack Then
            ' The security string is fetched once per session and then reused by RowDataBound for
            ' every row.
            If Session("InvoiceSec") Is Nothing Then
                Session("InvoiceSec") = gf_getSecurity(SecModules.BillingPayments)
            End If
            Call lf_BindGrid()

            'return after delete 
        Else

            ' A postback with the event argument "InvDel" means an invoice was deleted on the
            ' client, and hdnInvId holds its ID.
            trimPostBackVal = Request.Form(postEventArgumentID).Trim
            '----------------------------------------------------------------------------- 
            ' Request for Grid Refresh 
            '----------------------------------------------------------------------------- 

            If trimPostBackVal = "InvDel" Then
                Call lf_BindGrid(, True)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Chooses a query mode from its flags and the query string, binds the grid, then refreshes the
    ''' stored ID list, the amount total and the record count. The flags are checked in order:
    ''' sorting first, then the requestFromSearch query value, and only after that pFind. As a
    ''' result, pFind has no effect when requestFromSearch is absent.
    ''' </summary>
    Private Sub lf_BindGrid(Optional ByVal sorting As Boolean = False, Optional ByVal pInvDel As Boolean = False, Optional ByVal pFind As Boolean = False)
        Dim aryQuickSearchColumns() As String 'FindAll
        Dim dsInvCopy As DataTable = New DataTable
        Dim totalrec As Single
        Dim objTot As DataTable = New DataTable
        Dim foundRows() As DataRow

        Try

            '----------------------------------------------------------------------------- 
            ' Bind the Grid
            '----------------------------------------------------------------------------- 
            If sorting Then ''called while searching
                ' Sorting re-runs the query for the IDs shown by the previous bind, so the sorted
                ' grid holds the same invoice set.
                InvoiceIDs = CType(Session("invoiceIDs"), String)
                ' An empty session value is replaced so the IN clause is never left empty.
                If String.IsNullOrEmpty(InvoiceIDs) Then InvoiceIDs = Guid.Empty.ToString

                gf_BindGrid(grdInvoices, "Invoice", True, gs_SQL + " invoice " + gs_JoinClause + " where invoice.invoice_id in(" + InvoiceIDs + ")", 15)
            Else
                'Added space as it is not taking the other SQL statement
                If Page.Request.QueryString("requestFromSearch") Is Nothing Then
                    gf_BindGrid(grdInvoices, "Invoice", True, gs_SQL + " invoice " + gs_JoinClause, 15)
                ElseIf pFind Then
                    ' ReDim with an upper bound of 4 gives five slots, one for each searchable
                    ' column below.
                    ReDim aryQuickSearchColumns(4)
                    aryQuickSearchColumns(0) = "project.clc_project_leader_name"
                    aryQuickSearchColumns(1) = "invoice_number"
                    aryQuickSearchColumns(2) = "project.project_number"
                    aryQuickSearchColumns(3) = "project.project_name"
                    aryQuickSearchColumns(4) = "project.clc_contact_name"

                    grdInvoices.DataSource = gf_QuickSearchTable(gs_SQL + " invoice " + gs_JoinClause,
                                                                 " invoice",
                                                                 aryQuickSearchColumns,
                                                                 txtFind.Text.Trim())
                    grdInvoices.DataBind()
                Else
                    ' The False flag and empty SQL are passed as they stand when the page is
                    ' opened from a search without a find request.
                    gf_BindGrid(grdInvoices, "Invoice", False, String.Empty, 15)
                End If
            End If
            Dim objTable As DataTable = New DataTable
            ' The code after this relies on the grid's DataSource being a DataTable once the bind
            ' above has run.
            objTable = Me.grdInvoices.DataSource

            fp_getGridSortOrder()

            ' To remove the current invoice from the grid
            ' Previous data
            If pInvDel And hdnInvId.Value <> "" Then
                ' The ID is quoted in the Select filter, and only the first match is removed,
                ' which is enough for a unique invoice_id. The grid is rebound from the in-memory
                ' table, so the database is not queried again.
                foundRows = objTable.Select("invoice_id=" & "'" & hdnInvId.Value & "'")
                If (foundRows.Length > 0) Then
                    objTable.Rows.Remove(foundRows(0))
                    grdInvoices.DataSource = objTable
                    grdInvoices.DataBind()
                End If
                ' Clearing the hidden ID stops a later refresh from removing another row with the
                ' same value.
                hdnInvId.Value = ""
            End If

            ' This runs after the deleted row is gone, so the stored list leaves that row out.
            ' Field(Of Guid) needs invoice_id to be a Guid column. Two rows give a string like
            ' 'a','b'.
            InvoiceIDs = String.Join(",", objTable.AsEnumerable().Select(Function(d) "'" & Convert.ToString(d.Field(Of Guid)("invoice_id")) & "'").ToArray())
            Session("invoiceIDs") = InvoiceIDs

            ' Compute sums AMT over every row in the table, not only the current page. The query
            ' already turns a null invoice_amount into 0.
            txtSumTotalInvoice.Text = gf_ApplyCurrencyFormat(objTable.Compute("Sum(AMT)", ""), 2)

            '----------------------------------------------------------------------------- 
            ' Display Total Records in the grid
            '----------------------------------------------------------------------------- 

            If grdInvoices.DataSource IsNot Nothing Then
                dsInvCopy = New DataTable
                dsInvCopy = grdInvoices.DataSource

                totalrec = dsInvCopy.Rows.Count
                fp_setGridtotalRecords(totalrec)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs for any row command. It loads the row's invoice and project and stores project number,
    ''' name and client name in session for other pages to use.
    ''' </summary>
    Private Sub grdInvoices_RowCommand(ByVal sender As Object,
        ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grdInvoices.RowCommand
        '----------------------------------------------------------------------------- 
        ' Action icons
        '----------------------------------------------------------------------------- 


        Dim dtProject As DataTable = New DataTable

        Try

            ' The command source sits inside a grid row, so FindControl finds that row's hidden
            ' invoiceid field.
            Dim sInvoiceID As String = CType(e.CommandSource.FindControl("invoiceid"), HiddenField).Value
            Dim InvoiceData As Invoice = Invoice.gf_GetInvoiceDetail(Guid.Parse(sInvoiceID))


            ' These session values are set for every row command, not only Select. If the project
            ' row is missing, dtProject(0) throws before the CommandName check is reached.
            Session("pid") = InvoiceData.project_id.ToString

            Dim sSQL As String = "select project_number, project_name, clc_contact_name from project PRJ" & " where PRJ.project_id = '" + Session("pid").ToString + "'"
            dtProject = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), sSQL)
            ' pnum and pnumber receive the same project number.
            Session("pnum") = dtProject(0)("project_number").ToString
            Session("pnumber") = dtProject(0)("project_number").ToString
            Session("pname") = dtProject(0)("project_name").ToString
            Session("clientname") = dtProject(0)("clc_contact_name").ToString


            If e.CommandName = "Select" Then
                Dim l_url As String = "InvoiceDetail.aspx?sCaller=INVLIST&InvoiceID=" & sInvoiceID
                ' ReturnPage is passed on only when it is present and not empty, and only once.
                If Not Request.QueryString("ReturnPage") Is Nothing And Not Request.QueryString("ReturnPage") = String.Empty Then
                    If l_url.IndexOf("ReturnPage") = -1 Then
                        l_url = l_url & "&ReturnPage=" & Request.QueryString("ReturnPage")
                    End If
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub grdInvoices_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdInvoices.RowDataBound
        Dim sInvoiceID As String
        Try
            If e.Row.RowType = DataControlRowType.DataRow Then
                sInvoiceID = CType(e.Row.FindControl("invoiceid"), HiddenField).Value
                ' Both halves of the Or require InvoiceSec(6) = "0" and differ only in whether the
                ' row's creator is the current user. So the whole test reduces to the seventh
                ' character of the security string being "0". In that case the copy button shows a
                ' security message and returns false instead of opening the detail window.
                If ((Session("InvoiceSec")(6) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value) Or (Session("InvoiceSec")(6) = "0" And (Not Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value))) Then
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit Invoices','Billing & Payments');return false;")
                Else
                    ' Opens InvoiceDetail for the row's invoice in a fixed-size popup window.
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.open('../Billing/InvoiceDetail.aspx?sCaller=INVLIST&InvoiceID=" & sInvoiceID & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=650,width=1125,left=80,top=109.5');")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub grdInvoices_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles grdInvoices.PageIndexChanging
        '----------------------------------------------------------------------------- 
        ' Page Changing of the Grid
        '----------------------------------------------------------------------------- 

        grdInvoices.PageIndex = e.NewPageIndex
        ' Rebinds with no flags, so the query mode depends only on the query string. The DataView
        ' sort from the Sorting handler is not applied again.
        Call lf_BindGrid()

    End Sub

    Private Sub grdInvoices_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grdInvoices.Sorting
        Dim iColCtr As Int32
        Dim sortColNumString As String
        Dim setColNum As String

        Dim dtGrd As DataTable
        Dim dvGrd As DataView

        Try

            '----------------------------------------------------------------------------- 
            ' Set the sort order
            '----------------------------------------------------------------------------- 
            If Not ViewState("SortExpression") Is Nothing Then
                ' The same column clicked twice toggles ASC and DESC, while a new column starts at
                ' ASC. The header-class loop below can then override this order.
                If ViewState("SortExpression").ToString = e.SortExpression Then
                    If ViewState("SortOrder").ToString = "ASC" Then
                        ViewState("SortOrder") = "DESC"
                    Else
                        ViewState("SortOrder") = "ASC"
                    End If
                Else
                    ViewState("SortOrder") = "ASC"
                    ViewState("SortExpression") = e.SortExpression
                End If
            Else
                ViewState("SortExpression") = e.SortExpression
                ViewState("SortOrder") = "ASC"
            End If


            '----------------------------------------------------------------------------- 
            ' Set the corresponding image
            '----------------------------------------------------------------------------- 
            For iColCtr = 1 To grdInvoices.Columns.Count - 1
                If grdInvoices.Columns(iColCtr).SortExpression = "" Then
                    'Do nothing
                ElseIf e.SortExpression = grdInvoices.Columns(iColCtr).SortExpression Then
                    If grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        sortColNumString = iColCtr & "|" & "gridHeaderSortDESC"
                        ViewState("SortOrder") = "Desc"
                    ElseIf grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        sortColNumString = iColCtr & "|" & "gridHeaderSortDESC"
                        ViewState("SortOrder") = "Desc"
                    ElseIf grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderSortASC"
                        sortColNumString = iColCtr & "|" & "gridHeaderSortASC"
                        ViewState("SortOrder") = "Asc"
                    Else
                        grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    grdInvoices.Columns(iColCtr).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Next

            '----------------------------------------------------------------------------- 
            ' Save file status data
            '----------------------------------------------------------------------------- 
            setColNum = "ListInvoiceListSortOrder|" & Session("gs_user_Id").ToString
            ' Saves a value such as "3|gridHeaderSortDESC|invoice_number" under
            ' "ListInvoiceListSortOrder|" plus the user ID. fp_getGridSortOrder splits this value
            ' on "|" in the same order.
            gf_WriteSettings("", setColNum, sortColNumString & "|" & ViewState("SortExpression"))
            '----------------------------------------------------------------------------- 
            ' Bind the Grid
            '----------------------------------------------------------------------------- 
            lf_BindGrid(True)

            ' The rebind above runs in sorting mode. Its DataTable is then wrapped in a DataView
            ' sorted by the clicked expression and the order chosen in the header loop.
            dtGrd = TryCast(grdInvoices.DataSource, DataTable)
            If dtGrd IsNot Nothing Then
                dvGrd = New DataView(dtGrd)
                dvGrd.Sort = e.SortExpression & " " & ViewState("SortOrder").ToString

                grdInvoices.DataSource = dvGrd
                grdInvoices.DataBind()
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Binds all invoices whatever the query string holds, then refreshes the stored ID list and
    ''' the record count.
    ''' </summary>
    Protected Sub lnkFindAll_Click(sender As Object, e As EventArgs) Handles lnkFindAll.Click
        '----------------------------------------------------------------
        ' Clear the search text and call lf_BindGrd
        '----------------------------------------------------------------
        Dim totalrec As Single

        Dim objTable As DataTable
        Try


            gf_BindGrid(grdInvoices, "Invoice", True, gs_SQL + " invoice " + gs_JoinClause, 15)

            objTable = grdInvoices.DataSource
            ' Keeps the stored ID list in line with the full list, so a later sort or print covers
            ' every invoice.
            InvoiceIDs = String.Join(",", objTable.AsEnumerable().Select(Function(d) "'" & Convert.ToString(d.Field(Of Guid)("invoice_id")) & "'").ToArray())
            Session("invoiceIDs") = InvoiceIDs

            '----------------------------------------------------------------
            ' Set grid total records
            '----------------------------------------------------------------
            totalrec = objTable.Rows.Count
            fp_setGridtotalRecords(totalrec)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lnk_return_Click(sender As Object, e As EventArgs) Handles lnk_return.Click
        '-------------------
        'Returns to page 
        '------------------------------
        Dim sRef As String

        ' With no ReturnPage value, the page returns to the project's invoice panel.
        If IsNothing(Request.QueryString("ReturnPage")) Then
            sRef = "Project_Invoices"
        Else
            sRef = Request.QueryString("ReturnPage")
        End If


        Select Case sRef

            Case "Contact_Invoices"
                Response.Redirect("../Contact/ContactEdit.aspx?ContactId=" & Request.QueryString("Contact_Id") & "&Page=Contact&PanelToShow=Contact_Invoice.aspx")
            ' Billing and Billing_Projects lead to the same Project tab. A ReturnPage value not
            ' listed here causes no redirect.
            Case "Billing"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Project")
            Case "Billing_Projects"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Project")
            Case "Billing_Outstanding"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Outstanding")
            Case "Billing_History"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=History")
            Case "Billing_Drafts"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Drafts")
            Case "Project_Invoices"
                ' Passes pid through from this page's query string to the project detail view.
                Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & Request.QueryString("pid") & "&Page=Project&PanelToShow=ProjectBilling.aspx&InnerLink=Invoices")
            Case "Project_Options"
                Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & Request.QueryString("pid") & "&Page=Project&PanelToShow=ProjectBilling.aspx&InnerLink=Options")
            Case "Search"
                Response.Redirect("../Search/BillingSearch.aspx")
        End Select
    End Sub

    ''' <summary>
    ''' Reads the saved "column|cssClass|expression" setting for the current user. It restores the
    ''' sort expression to ViewState and the header class to the saved column. With no saved
    ''' setting, the expression defaults to note_comment and no header is changed.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim colNum As String
        Dim setColNm As String = ""
        Dim colNumString As String
        Dim sortColNum As Int32

        Try
            colNumString = gf_GetSettings(setColNm, "ListInvoiceListSortOrder|" + Session("gs_user_Id"), "", "String")
            If colNumString = "" Then
                ViewState("SortExpression") = "note_comment"
                Exit Sub
            End If

            ViewState("SortExpression") = colNumString.Split("|")(2)
            colNum = colNumString.Split("|")(0)
            ' The stored column index must still exist in the grid's Columns collection.
            sortColNum = CInt(colNum)
            grdInvoices.Columns(sortColNum).HeaderStyle.CssClass = colNumString.Split("|")(1)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdFind_Click(sender As Object, e As ImageClickEventArgs) Handles cmdFind.Click
        ' Runs the quick search with the trimmed text from txtFind.
        lf_BindGrid(, , True)
    End Sub

    Private Sub fp_setGridtotalRecords(ByVal totalrec As Single)
        '----------------------------------------------------------------
        ' Set grid total records
        '----------------------------------------------------------------
        Try
            ' Re-reads the saved sort order so the header class stays in step after each bind.
            fp_getGridSortOrder()
            ' The script key "Tot" means this script is registered only once per request. A count
            ' of 42 produces gf_SetGridTotalRecords('grdInvoices', 42, 25);.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('grdInvoices', " & totalrec & ", 25);", True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lnkPrintInvoicelist_Click(sender As Object, e As EventArgs) Handles lnkPrintInvoicelist.Click
        ' --- Print the Invoicelist
        '--------------------------------------------------------------------------------------------
        '----Report for the invoicelist
        Dim reportname As String
        Dim filterstring, controlstring, sSessionName As String
        Try
            reportname = "Invoice List"
            ' Appending "" turns a missing session value into an empty string, so Nothing and ""
            ' are handled alike. Stored IDs give INVID IN ('a','b'), and an empty list falls back
            ' to the quoted empty GUID.
            filterstring = "INVID IN (" & If(Session("invoiceIDs") & "" = "", "'" & Guid.Empty.ToString & "'", Session("invoiceIDs")) & ")"
            ' This session name must match the key under which the report document is stored. The
            ' window opens only if that key holds a value.
            sSessionName = "ReportDocument_" & reportname

            If report.PrintReport(reportname, 0, controlstring, Nothing, Nothing, Nothing, Nothing, filterstring) = String.Empty Then
                'Only call script if report DLL was successfully called
                If Not (Session(sSessionName)) Is Nothing Then
                    ' UrlEncode turns the space in "ReportDocument_Invoice List" into "+" for the
                    ' query string.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(sSessionName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
End Namespace
