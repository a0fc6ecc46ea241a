Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlConnection

Namespace ElriTec
''' <summary>
''' Shows a contact's finalized invoices in a grid, filtered by project and by an invoice date
''' range, with footer totals, an account balance and a retainer balance, and lets a permitted user
''' generate an invoice for one of the contact's active projects. On first load, Page_Load sets the
''' create-permission flag, fills the project filter and the active-project list, then calls
''' fp_fillgrid. Later postbacks from the filters, paging, clearing and invoice generation call
''' fp_fillgrid again. fp_fillgrid stores its totals in page fields that grid_invoice_ItemDataBound
''' reads when it renders the footer, so those fields must be set before DataBind runs. Session
''' values supply the contact, the client, the connection and the security flags used at each step.
''' </summary>
Public Class Contact_Invoice
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Account balance for the footer: the sum of all finalized invoice amounts minus the contact's
    ''' total paid, set in fp_fillgrid.
    ''' </summary>
    Dim fd_acct_Balance As Decimal
    ''' <summary>
    ''' Retainer balance for the footer; it becomes 0 when the retainer query result does not parse,
    ''' because Decimal.TryParse writes 0 on failure.
    ''' </summary>
    Dim fd_Ret_Balance As Decimal
    ''' <summary>
    ''' Totals of the currently filtered invoice rows; they start at 0 on each request and stay 0
    ''' when the query returns no rows.
    ''' </summary>
    Dim fd_total_amt As Decimal = 0
    Dim fd_total_paid As Decimal = 0
    Dim fd_total_balance As Decimal = 0
    ''' <summary>
    ''' Only fp_FillInvoiceFilters uses this field; fp_fillgrid and fp_fillActiveProjects declare
    ''' their own local ls_sql that shadows it.
    ''' </summary>
    Dim ls_sql As String = ""
    ''' <summary>
    ''' Runs only the invoice grid query in fp_fillgrid.
    ''' </summary>
    Dim sqlnative As New SQLNative

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Security Check
        If Session("ID") <> Session.SessionID Then
            ' Response.End stops the request here, so no data is loaded when the session's stored
            ' ID does not match the current session.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Exposes product flavor and mode to client script on every request, including postbacks.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then

            ' Both security flags, at positions 39 and 40, must be "1"; client script reads
            ' hdnCanCreateInv to decide whether invoice creation is offered.
            If Session("SecContact")(39).ToString() = "1" And Session("SecContact")(40).ToString() = "1" Then
                'If User Has Access to Create/Edit Invoice Then I am giving the user access to can create invoice..
                hdnCanCreateInv.Value = True
            Else
                hdnCanCreateInv.Value = False
            End If

            ' The filters are filled before fp_fillgrid so the grid query reads the project list;
            ' on first load the blank top item is selected, so no project condition is added.
            fp_FillInvoiceFilters()
            fp_fillActiveProjects()
            fp_fillgrid()

            'call save page view method 
            Call AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "Contact_Invoice", Session("Contactid"))
        End If
        ' Runs on postbacks too, so date and currency information is present on every render.
        Call AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub


#Region "Load Filters"
    Private Sub fp_FillInvoiceFilters()
        'TASK: fill project filter 
        If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then
            ' Lists each project that has at least one invoice for this contact within the current
            ' client, finalized or not, labelled "number: name".
            ls_sql = "SELECT DISTINCT P.project_number + ': ' + P.project_name as project,I.project_id " & _
                    "FROM invoice I INNER JOIN project P ON I.project_id = P.project_id " & _
                    "WHERE I.contact_id = '" & Session("ContactId").ToString() & "' AND I.ol_client_id = " & _
                    CInt(Session("gs_ol_client")) & "  ORDER BY P.project_number + ': ' + P.project_name  ASC"

            dd_Invoice_projectfilter.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_Invoice_projectfilter.DataValueField = "project_id"
            dd_Invoice_projectfilter.DataTextField = "project"
            dd_Invoice_projectfilter.DataBind()
            ' The blank item at index 0 is the default selection, and fp_fillgrid treats it as
            ' "all projects".
            dd_Invoice_projectfilter.Items.Insert(CInt("0"), "") 'place empty value at top of list

        End If
    End Sub

#End Region


#Region "Fill Grid"
    ''' <summary>
    ''' Builds the invoice query from the date and project filters, computes the footer totals, the
    ''' account balance and the retainer balance, then binds the grid.
    ''' </summary>
    Private Sub fp_fillgrid()
        If Not Session("ContactId") Is Nothing Then
            Dim ls_sql As String
            ls_sql = " SELECT I.invoice_id, I.invoice_date, I.invoice_number, P.project_number, P.project_name, " & _
                    "I.invoice_method, I.invoice_amount as amount, I.invoice_paid as paid, I.invoice_remaining as balance " & _
                    "FROM invoice I INNER JOIN project P on I.project_id = P.project_id "
            ' Only finalized invoices appear in the grid and in the totals.
            ls_sql = ls_sql & "WHERE flag_finalized=1 AND I.Contact_id='" & Session("ContactId").ToString() & "' "
            'Determine Date Filters
            Dim ls_FromDate As String
            If Not String.IsNullOrEmpty(InvoiceFilter_FromDate.Text) Then
                ' Writes the converted date back into the textbox, so the box shows the
                ' system-format value after the postback.
                Me.InvoiceFilter_FromDate.Text = AOCulture.gf_ConvertToSystemDate(Me.InvoiceFilter_FromDate.Text)
                ls_FromDate = Me.InvoiceFilter_FromDate.Text.Trim.Replace("'", "''")
            Else
                ' An empty From box falls back to a fixed early lower bound, so all older invoices
                ' are included.
                ls_FromDate = "01/01/1990"
            End If

            Dim ls_ToDate As String
            If Not String.IsNullOrEmpty(InvoiceFilter_ToDate.Text) Then
                Me.InvoiceFilter_ToDate.Text = AOCulture.gf_ConvertToSystemDate(Me.InvoiceFilter_ToDate.Text)
                ls_ToDate = Me.InvoiceFilter_ToDate.Text.Trim.Replace("'", "''")
            Else
                ' An empty To box uses tomorrow's date as the upper bound; for example, on the
                ' 10th an invoice dated the 10th at 15:00 still falls inside BETWEEN ... '11th'.
                ls_ToDate = gf_GetMeDate(DateAdd(DateInterval.Day, 1, Date.Today).ToString())
            End If

            ls_sql = ls_sql & " AND I.invoice_date BETWEEN '" & ls_FromDate & "' AND '" & ls_ToDate & "'"

            ' The blank top item has an empty value, so it adds no project condition.
            If dd_Invoice_projectfilter.SelectedItem IsNot Nothing Then
                If dd_Invoice_projectfilter.SelectedValue <> "" Then
                    ls_sql = ls_sql & " AND I.project_id = '" & dd_Invoice_projectfilter.SelectedValue.Replace("'", "''") & "'"
                End If
            End If

            Dim ldt_invoices As DataTable
            ldt_invoices = sqlnative.ExecuteSqlDatatable(ls_sql)
            If Not ldt_invoices Is Nothing Then
                If ldt_invoices.Rows.Count > 0 Then
                    ' Compute returns DBNull when every amount is null, and its ToString is "", so
                    ' 0 is used; for example, amounts 100 and 250.50 give 350.50.
                    fd_total_amt = If(ldt_invoices.Compute("Sum(amount)", "").ToString() = "", 0, ldt_invoices.Compute("Sum(amount)", ""))
                    fd_total_balance = If(ldt_invoices.Compute("Sum(balance)", "").ToString() = "", 0, ldt_invoices.Compute("Sum(balance)", ""))
                    fd_total_paid = If(ldt_invoices.Compute("Sum(paid)", "").ToString() = "", 0, ldt_invoices.Compute("Sum(paid)", ""))

                End If
            End If

            'This is used to get the contact balance & Retainer
            Dim contactId As New Guid(Session("ContactId").ToString())
            Dim fd_ContactPaid As Decimal = Contact.gf_ContactTotalPaid(contactId, 1)

            Dim ls_sqlBal As String
            ' This balance ignores the date and project filters: it sums every finalized invoice
            ' of the contact, rounding each amount to 2 places and treating null as 0.
            ls_sqlBal = "SELECT  SUM(ROUND(isnull( I.invoice_amount,0),2))   FROM 	invoice I  WHERE  I.contact_id ='" & Session("ContactId").ToString() & "' AND I.flag_finalized =1"

            Dim balamt As Double
            ' If the scalar is empty or not numeric, TryParse leaves balamt at 0; for example,
            ' invoices of 1500 and a paid total of 1200 give an account balance of 300.
            Double.TryParse(gf_ExecuteQueryScalar(ls_sqlBal, Session("cnGlobal")), balamt)

            fd_acct_Balance = CDec(balamt - fd_ContactPaid)

            ' Retainer rows add when paid into the retainer and subtract when paid from it; other
            ' rows yield NULL, which SUM skips, so 500 in and 200 out gives 300.
            ls_sql = "SELECT SUM (CASE WHEN T.trans_type = 'Retainer' AND t1.flag_payment_to_retainer = 1 THEN T.amount " & _
                     "WHEN T.trans_type = 'Retainer' AND t1.flag_payment_from_retainer = 1 THEN "

            ls_sql += "T.amount * -1 ELSE NULL END) AS 'Retainer' FROM [transaction_items] " & _
                     "T INNER JOIN [transaction_table] t1 ON t.trans_id = t1.trans_id WHERE "

            ls_sql += "T.ol_client_id = '" & Session("gs_ol_client").ToString & "' " & _
                         "AND T1.Contact_id='" & Session("ContactId").ToString() & "';"

            ' With no matching rows SUM returns NULL, the parse fails, and the retainer balance
            ' shows 0.
            Decimal.TryParse(gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal")), fd_Ret_Balance)

            ' Binding happens after all totals are set, because the footer handler reads them
            ' during DataBind.
            grid_invoice.DataSource = ldt_invoices
            grid_invoice.DataBind()
        End If
    End Sub
#End Region

#Region "grid events"


    ''' <summary>
    ''' Wires each row's detail button according to the user's permission, and fills the footer with
    ''' the totals that fp_fillgrid computed.
    ''' </summary>
    Private Sub grid_invoice_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid_invoice.ItemDataBound
        Select Case e.Item.ItemType

            Case ListItemType.Item, ListItemType.AlternatingItem
                ' Security flag 44 decides whether the button opens the invoice detail window or
                ' shows a security message.
                If Session("SecContact")(44).ToString = "1" Then
                    ' The text of the first cell is passed as the InvoiceID query value of the
                    ' detail window.
                    Dim strInvoiceId As String = e.Item.Cells(0).Text
                    'edit button
                    CType(e.Item.FindControl("cmd_detail"), ImageButton).Attributes.Add("onclick", "window.open('../Billing/InvoiceDetail.aspx?sCaller=CONTACT&ReturnPage=Contact_Invoices&Contact_Id=" & Session("Contactid").ToString() & "&InvoiceID=" & strInvoiceId & "', 'InvoiceDetail', 'toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=650,width=1120,left=80,top=109.5');")
                Else
                    'edit button
                    CType(e.Item.FindControl("cmd_detail"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit Invoice','Billing & Payments');return false;")
                End If

            ' Every footer value is formatted as currency with 2 decimals from the fields set in
            ' fp_fillgrid.
            Case ListItemType.Footer
                'Total Line
                CType(e.Item.FindControl("txtAcctBalValue"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_acct_Balance.ToString, 2)
                CType(e.Item.FindControl("txtRetBal"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_Ret_Balance.ToString, 2)
                CType(e.Item.FindControl("txtamount"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_total_amt.ToString, 2)
                CType(e.Item.FindControl("txtpaid"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_total_paid.ToString, 2)
                CType(e.Item.FindControl("txtbalance"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_total_balance.ToString, 2)

        End Select
    End Sub


    ''' <summary>
    ''' The grid keeps no data between requests, so the page index is set first and the data is then
    ''' queried again.
    ''' </summary>
    Private Sub grid_invoice_PageIndexChanged(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grid_invoice.PageIndexChanged
        grid_invoice.CurrentPageIndex = e.NewPageIndex
        fp_fillgrid()
    End Sub

#End Region

#Region "Prerender Event/Sorting"
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        'make sure there is always a valid date
        Call AOCulture.gf_ApplyFormat(AOCulture.Format.DateTxt, Me.InvoiceFilter_FromDate, Me.InvoiceFilter_ToDate)
        ' Both links navigate the top-level frame; lnkList also returns false so the click does
        ' not cause a postback.
        lnkFind.Attributes.Add("OnClick", "window.parent.parent.document.location = '../Search/BillingSearch.aspx'")
        lnkList.Attributes.Add("OnClick", "window.parent.parent.document.location = '../ListForms/InvoiceList.aspx?page=Contact&ReturnPage=Contact_Invoices&Contact_id=" & Session("ContactId") & "';return false;")
    End Sub

    ''' <summary>
    ''' Toggles the sort direction stored in ViewState, starting with Asc; clicking invoice_date
    ''' twice sorts "invoice_date Asc" and then "invoice_date Desc".
    ''' </summary>
    Private Sub grid_invoice_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grid_invoice.SortCommand
        If ViewState("griddatasource") Is Nothing Then
            fp_fillgrid()
        End If

        If Not ViewState("sSortDir") Is Nothing Then
            If ViewState("sSortDir").ToString() = "Asc" Then
                ViewState("sSortDir") = "Desc"
            Else
                ViewState("sSortDir") = "Asc"
            End If
        Else
            ViewState("sSortDir") = "Asc"
        End If
        ' Sorting uses the DataTable bound earlier in this same request; the DataView applies the
        ' column's sort expression plus the stored direction.
        Dim dt As DataTable = TryCast(Me.grid_invoice.DataSource, DataTable)
        If dt IsNot Nothing Then
            Dim dv As New DataView(dt)
            dv.Sort = e.SortExpression + " " + ViewState("sSortDir").ToString()

            grid_invoice.DataSource = dv
            grid_invoice.DataBind()
        End If
    End Sub


    ''' <summary>
    ''' One handler serves the project dropdown and both date boxes, so any filter change reloads
    ''' the grid with all current filters.
    ''' </summary>
    Protected Sub dd_Invoice_projectfilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dd_Invoice_projectfilter.SelectedIndexChanged, InvoiceFilter_FromDate.TextChanged, InvoiceFilter_ToDate.TextChanged
        fp_fillgrid()
    End Sub

#End Region


    'handles the clear invoice filterstates 
    Protected Sub clr_filter_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles clr_filter.Click
        ' Only the dates are cleared; the project selection stays as it was.
        InvoiceFilter_FromDate.Text = ""
        InvoiceFilter_ToDate.Text = ""
        fp_fillgrid()
    End Sub


    ''' <summary>
    ''' Loads the contact's active projects in the current client into the assign-project list that
    ''' invoice generation uses.
    ''' </summary>
    Private Sub fp_fillActiveProjects()
        Dim ls_sql As String

        ls_sql = "SELECT DISTINCT(p.project_id), p.project_number + ': ' + p.project_name as ProjectName FROM project p  " & _
                "WHERE p.ol_client_id = '" & Session("gs_ol_client").ToString() & "'"
        ls_sql &= " AND p.contact_id = '" & Session("ContactId") & "' AND p.status = 'Active' ORDER BY ProjectName"

        Dim dt_activeProjects As New DataTable
        dt_activeProjects = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)

        If Not dt_activeProjects Is Nothing Then
            If dt_activeProjects.Rows.Count > 0 Then

                ' With exactly one active project its ID is preset, so generation needs no choice;
                ' otherwise the hidden field is cleared and must be set on the client.
                If dt_activeProjects.Rows.Count = 1 Then
                    hdn_project_Id.Value = dt_activeProjects.Rows(0)("project_id").ToString()
                Else
                    hdn_project_Id.Value = ""
                End If

                ddlAssignProject.DataSource = dt_activeProjects
                ddlAssignProject.DataTextField = "ProjectName"
                ddlAssignProject.DataValueField = "project_id"
                ddlAssignProject.DataBind()
            End If
        End If
    End Sub


    Protected Sub btnGenerateInvoice_Click(sender As Object, e As System.EventArgs) Handles btnGenerateInvoice.Click
        Try
            Dim bool_ReturnVal As Boolean = False
            Dim objInvoice As New Invoice
            ' Session("pid") holds the project ID only while gf_GenerateInvoice runs, and it is
            ' reset both after the call and in the Catch block.
            Session("pid") = hdn_project_Id.Value
            bool_ReturnVal = Invoice.gf_GenerateInvoice(hdn_project_Id.Value, Me, DateTime.Today, DateTime.MinValue, DateTime.MinValue, False)
            Session("pid") = Nothing
            ' Reloads the grid so a newly generated invoice appears, then clears the chosen
            ' project; on an exception neither step runs.
            fp_fillgrid()
            hdn_project_Id.Value = ""
        Catch ex As Exception
            Session("pid") = Nothing
        End Try
    End Sub


End Class
End Namespace
