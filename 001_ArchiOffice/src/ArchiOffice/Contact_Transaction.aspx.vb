' Shows one contact's transactions in a paged, sortable grid with project and date filters, and
' works out an account balance: finalized invoice total minus payments. Page_Load stops at once
' when the session check fails. Otherwise it computes the balance on every request, and on the
' first load it fills the project filter, the grid and the assignable-project list in that order.
' fp_fillgrid builds the query, sums its money columns into page fields and binds the grid. The
' footer in ItemDataBound reads those fields, so they must be set before DataBind runs.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace ArchiOffice
Partial Public Class Contact_Transaction
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' A new page object is created for each request, so these totals start at 0 every time and
    ''' hold only what this request computes before binding.
    ''' </summary>
    Dim fd_Acct_Balance As Decimal = 0.0
    Dim fd_payment As Decimal = 0.0
    Dim fd_Retainer As Decimal = 0.0
    Dim fd_Credit As Decimal = 0.0
    Dim fd_Refund As Decimal = 0.0
    Dim ls_sql As String = ""

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A session whose stored ID no longer matches the live session ID gets the timeout
        ' message, and Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields pass product values to client script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Dim ls_Query As String
        Dim ld_InvTotal As Double
        Dim l_Contact_ID As Guid

        If Not Session("ContactId") Is Nothing Then

            ' The Guid constructor throws if the stored contact id is not valid GUID text.
            l_Contact_ID = New Guid(Session("ContactId").ToString)

            Dim ld_payments As Decimal = Contact.gf_ContactTotalPaid(l_Contact_ID, 1)

            ls_Query = "SELECT  SUM(ROUND(isnull( I.invoice_amount,0),2))   " & _
              "FROM " & vbTab & "invoice I  " & _
              "WHERE  I.contact_id ='" & Session("ContactId").ToString & "' AND I.flag_finalized =1"

            ' The total comes back as text in the current culture. A null scalar comes back as an
            ' empty string, which TryParse reads as 0, so a contact with no finalized invoices has a
            ' total of 0.
            Double.TryParse(gf_ExecuteQueryScalar(ls_Query, Session("cnGlobal")), ld_InvTotal)
            ' The balance is invoices minus payments: 1,500.00 invoiced and 1,200.00 paid gives
            ' 300.00. It goes negative when payments exceed invoices.
            fd_Acct_Balance = CDec(ld_InvTotal - ld_payments)

        End If
        ' The filters, grid and project list are bound only on the first load and are carried
        ' across postbacks by view state. Later refreshes come from the event handlers below.
        If Not IsPostBack Then
            ' A session value of "1" at this position sets the hidden flag to True; any other
            ' value sets it to False.
            If Session("SecContact")(41).ToString() = "1" Then
                hdnCanCreateTran.Value = True
            Else
                hdnCanCreateTran.Value = False
            End If

            ' The filter is filled before the grid so its blank entry sits at index 0, which
            ' fp_fillgrid reads as no project filter.
            fp_FillTransactionFilters()
            fp_fillgrid()
            fp_fillActiveProjects()
            hdncontactid.Value = Session("ContactId").ToString()
            Call AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "Contact_Transaction", Session("Contactid"))
        ElseIf Me.Page.Request.Params.Get(postEventSourceID) = "Transaction" Then
            fp_fillgrid()
        End If
        ' The balance is written on every request, postbacks included, because the field is
        ' recomputed above each time.
        hdnrefundamount.Value = fd_Acct_Balance
        l_Contact_ID = New Guid(Session("ContactId").ToString)
        ' The hidden message flag is 1 when the contact has unpaid invoices and 0 otherwise.
        If Invoice.gf_CheckForUnpaidInvoicesForContact(l_Contact_ID) = True Then
            hdnrefunmsg.Value = 1
        Else
            hdnrefunmsg.Value = 0
        End If

        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)

    End Sub
    ''' <summary>
    ''' Lists the distinct projects that already have transactions for this contact and client, with
    ''' a blank first entry.
    ''' </summary>
    Private Sub fp_FillTransactionFilters()
        ' When ContactId is Nothing, the second test compares "" with "" and is false, so in
        ' effect the list is filled only when ContactId is set.
        If Not Session("ContactId") Is Nothing OrElse Session("ContactId") & "" <> "" Then
            ls_sql = "SELECT DISTINCT P.project_number + ': ' + P.project_name as project,T.project_id " & _
                            "FROM transaction_table T INNER JOIN project P ON T.project_id = p.project_id " & _
                            "WHERE T.contact_id = '" & Session("ContactId").ToString & "' AND T.ol_client_id =  " & CInt(Session("gs_ol_client")) & _
                             " ORDER BY P.project_number + ': ' + P.project_name  ASC "
            dd_Transaction_projectfilter.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_Transaction_projectfilter.DataValueField = "project_id"
            dd_Transaction_projectfilter.DataTextField = "project"
            dd_Transaction_projectfilter.DataBind()
            ' The blank item goes in at index 0; the string "0" is converted to that integer
            ' index.
            dd_Transaction_projectfilter.Items.Insert("0", "")
        End If

    End Sub
    ''' <summary>
    ''' Maps each transaction item to one money column by its upper-cased type. A RETAINER item of
    ''' 200 paid from the retainer, with no refund flag, shows PAYMENT 200 and RETAINER -200. A
    ''' RETAINER item paid into the retainer shows RETAINER 200 and PAYMENT 0.
    ''' </summary>
    Private Sub fp_fillgrid()
        If Not Session("ContactId") Is Nothing Then
            Dim ls_GridSql As String
            ls_GridSql = "SELECT T.trans_id as Transaction_id,T.trans_no,P.project_name, T.transaction_date, TI.notes, COALESCE(CASE " & _
                     "  WHEN upper( TI.trans_type) = 'RETAINER'  AND " & _
                        "       T.flag_payment_from_retainer = 1 And " & _
                        " (TI.flag_retainer_refund Is NULL Or TI.flag_retainer_refund = 0)  " & _
                        " THEN TI.amount WHEN upper( TI.trans_type) = 'PAYMENT' or upper( TI.trans_type) = 'OVERPAYMENT' THEN TI.amount ELSE 0 end,0) AS PAYMENT," & _
                    " COALESCE(CASE WHEN upper( TI.trans_type) = 'CREDIT' THEN TI.amount ELSE 0 end,0) AS CREDIT, " & _
                    " COALESCE( CASE WHEN upper( TI.trans_type) = 'RETAINER' and T.flag_payment_from_retainer=1 THEN TI.amount*-1" & _
                    " when  upper( TI.trans_type) = 'RETAINER' and T.flag_payment_to_retainer=1" & _
                        " THEN TI.amount else 0 end,0,0 ) AS RETAINER," & _
                    " COALESCE(CASE WHEN upper( TI.trans_type) = 'REFUND' THEN TI.amount ELSE 0 end,0,0) AS REFUND , " & _
                    " T.project_id " & _
                    " FROM [transaction_items] TI INNER JOIN [transaction_table] T ON T.trans_id = TI.trans_id " & _
                    "INNER JOIN   project P  ON p.project_id =ti.project_id   " & _
                    " WHERE T.Contact_id='" & Session("ContactID").ToString() & "' AND T.ol_client_id = '" & Session("gs_ol_client").ToString() & "' "
            Dim dateFrom As DateTime
            Dim dateTo As DateTime
            Dim ldt_trans_list As DataTable
            ' The converted text is written back into the box. PreRender then reapplies the
            ' display date format.
            If Not String.IsNullOrEmpty(TransFilter_FromDate.Text) Then
                TransFilter_FromDate.Text = AOCulture.gf_ConvertToSystemDate(TransFilter_FromDate.Text)
                If Not DateTime.TryParse(TransFilter_FromDate.Text, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dateFrom) Then
                    ' An empty or unparseable From date falls back to 200 years ago, so no lower
                    ' bound applies.
                    dateFrom = DateTime.Now.AddYears(-200).Date
                End If
            Else
                dateFrom = DateTime.Now.AddYears(-200).Date
            End If
            If Not String.IsNullOrEmpty(TransFilter_ToDate.Text) Then
                TransFilter_ToDate.Text = AOCulture.gf_ConvertToSystemDate(TransFilter_ToDate.Text)
                If Not DateTime.TryParse(TransFilter_ToDate.Text, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dateTo) Then
                    ' An unparseable To date becomes DateTime.MaxValue minus 500 years, the last
                    ' day of year 9499. An empty one, below, is 100 years from today.
                    dateTo = DateTime.MaxValue.AddYears(-500).Date
                End If
            Else
                dateTo = DateTime.Now.AddYears(+100).Date
            End If

            ' BETWEEN includes both end dates.
            ls_GridSql += " AND T.transaction_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(dateFrom) & "' AND '" & AOCulture.gf_ConvertToSystemDate(dateTo) & "'"
            If dd_Transaction_projectfilter.SelectedIndex > 0 Then
                ' Index 0 is the blank entry, so only a real project choice adds this condition.
                ' Quotes are doubled before the value goes into the SQL text.
                ls_GridSql += " AND T.project_id = '" & dd_Transaction_projectfilter.SelectedValue.Replace("'", "''") & "'"
            End If

            ls_GridSql += " ORDER BY T.create_date DESC"

            ldt_trans_list = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_GridSql)

            If Not ldt_trans_list Is Nothing Then
                If ldt_trans_list.Rows.Count > 0 Then
                    ' Compute sums the whole filtered table, not just the visible page, so the
                    ' footer totals cover every matching row. With no rows, the fields stay at 0.
                    fd_payment = IIf(Not ldt_trans_list.Compute("Sum(payment)", "") Is DBNull.Value, ldt_trans_list.Compute("Sum(payment)", ""), 0)
                    fd_Retainer = IIf(Not ldt_trans_list.Compute("Sum(Retainer)", "") Is DBNull.Value, ldt_trans_list.Compute("Sum(Retainer)", ""), 0)
                    fd_Credit = IIf(Not ldt_trans_list.Compute("Sum(Credit)", "") Is DBNull.Value, ldt_trans_list.Compute("Sum(Credit)", ""), 0)
                    fd_Refund = IIf(Not ldt_trans_list.Compute("Sum(Refund)", "") Is DBNull.Value, ldt_trans_list.Compute("Sum(Refund)", ""), 0)
                End If
            End If

            ' The current page is kept only if it still holds rows; otherwise the grid returns
            ' to page 0, for example after a filter shrinks the list.
            ' With 25 rows and a page size of 10, pages 0–2 are kept.
            If ldt_trans_list.Rows.Count <= grid_Transaction.PageSize Then
                grid_Transaction.CurrentPageIndex = 0
            ElseIf grid_Transaction.CurrentPageIndex * grid_Transaction.PageSize < ldt_trans_list.Rows.Count Then
                grid_Transaction.CurrentPageIndex = grid_Transaction.CurrentPageIndex
            Else
                grid_Transaction.CurrentPageIndex = 0
            End If
            grid_Transaction.DataSource = Nothing
            grid_Transaction.DataSource = ldt_trans_list
            grid_Transaction.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Header cells get "Sort by" tooltips. Data rows get an edit button wired to open the detail
    ''' window or a security message. The footer shows the balance and the column totals computed
    ''' before binding.
    ''' </summary>
    Private Sub grid_Transaction_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid_Transaction.ItemDataBound
        Dim ls_Tooltip As String
        Dim li_i As Integer
        Dim lcell_Curr As TableCell
        If e.Item.ItemType = ListItemType.Header Then
            For li_i = 0 To grid_Transaction.Columns.Count - 1
                ls_Tooltip = "Sort by " & grid_Transaction.Columns(li_i).HeaderText
                lcell_Curr = e.Item.Cells(li_i)
                lcell_Curr.ToolTip = ls_Tooltip
            Next
        End If

        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                ' A "1" at this position in the session array decides which action the edit button
                ' gets.
                If Session("SecContact")(45).ToString() = "1" Then
                    Dim js_reqForm As String = "&cancel=Contact_Transaction.aspx&requestFrom=../Contact/ContactEdit.aspx"
                    ' The transaction and project ids come from hidden fields in the row template.
                    ' The returned false stops the image button from posting back.
                    Dim url As String = "../Billing/TransactionDetail.aspx?Contact_id=" & Session("ContactID").ToString() & "&TransID=" & CType(e.Item.FindControl("hdntransid"), HiddenField).Value & "&ProjectID=" & CType(e.Item.FindControl("hndprojectid"), HiddenField).Value & ""
                    Dim windowpath As String = "toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height= 765 ,width=965,left= 85 ,top= 140 "
                    CType(e.Item.FindControl("cmdEdit"), ImageButton).Attributes.Add("onclick", "javascript: var Nwnd= window.open('" & url & js_reqForm & "', 'TransactionDetail', '" & windowpath & "');Nwnd.focus();return false;")
                Else
                    CType(e.Item.FindControl("cmdEdit"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit Transaction','Billing & Payments');return false;")
                End If

            Case ListItemType.Footer
                CType(e.Item.FindControl("lnkrefundAmount"), Label).Text = AOCulture.gf_ApplyCurrencyFormat(fd_Acct_Balance, 2)
                ' The refund link is made visible only when the balance is non-zero; otherwise it
                ' stays as the markup sets it.
                If fd_Acct_Balance <> 0 Then
                    CType(e.Item.FindControl("lnkrefund"), LinkButton).Visible = True
                End If
                CType(e.Item.FindControl("txtpayment"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_payment.ToString(), 2)
                CType(e.Item.FindControl("txtRetainer"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_Retainer.ToString(), 2)
                CType(e.Item.FindControl("txtCredit"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_Credit.ToString(), 2)
                CType(e.Item.FindControl("txtRefund"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_Refund.ToString(), 2)
        End Select
    End Sub
    Private Sub grid_Transaction_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles grid_Transaction.PageIndexChanged
        ' The new index is set before the refill so fp_fillgrid's page-range check tests the page
        ' the user asked for.
        grid_Transaction.CurrentPageIndex = e.NewPageIndex
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' The project dropdown and both date boxes share this handler; any change re-queries with all
    ''' current filters.
    ''' </summary>
    Protected Sub dd_Transaction_projectfilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dd_Transaction_projectfilter.SelectedIndexChanged, TransFilter_FromDate.TextChanged, TransFilter_ToDate.TextChanged
        fp_fillgrid()
    End Sub

    Private Sub grid_Transaction_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grid_Transaction.SortCommand
        If ViewState("griddatasource") Is Nothing Then
            fp_fillgrid()
        End If
        ' The direction toggles on each sort click and is kept in view state: the first click
        ' gives Asc, the next Desc, and so on.
        If Not ViewState("sSortDir") Is Nothing AndAlso ViewState("sSortDir").ToString() = "Asc" Then
            ViewState("sSortDir") = "Desc"
        Else
            ViewState("sSortDir") = "Asc"
        End If
        ' The grid's DataSource is not kept across postbacks, so a table is found here only when
        ' fp_fillgrid bound one earlier in this request.
        Dim sourceTable As DataTable = TryCast(grid_Transaction.DataSource, DataTable)
        If Not sourceTable Is Nothing Then
            Dim view As DataView = New DataView(sourceTable)
            view.Sort = e.SortExpression & " " & ViewState("sSortDir").ToString()
            grid_Transaction.DataSource = view
            grid_Transaction.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Lists the non-template projects linked to the contact through project_contact for the
    ''' assign-project dropdown. When exactly one project comes back, its id is also put into
    ''' hdn_project_Id.
    ''' </summary>
    Private Sub fp_fillActiveProjects()

        ' The status test in WHERE also drops project_contact rows with no matching project,
        ' because a NULL status fails the != comparison.
        Dim ls_sql As String = "SELECT DISTINCT(p.project_id), p.project_number + ': ' + p.project_name as ProjectName " & _
            "FROM project_contact pc " & _
            "LEFT JOIN project p ON pc.project_id = p.project_id " & _
            " WHERE pc.ol_client_id = '" & Session("gs_ol_client").ToString() & "'" & _
            " AND pc.contact_id = '" & Session("ContactId") & "' AND p.status != 'Template' ORDER BY ProjectName"

        Dim ldt_projects As New DataTable

        ldt_projects = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)

        If Not ldt_projects Is Nothing Then
            If ldt_projects.Rows.Count > 0 Then
                If ldt_projects.Rows.Count = 1 Then
                    hdn_project_Id.Value = ldt_projects.Rows(0)("project_id").ToString
                Else
                    ' With several projects, the hidden id is cleared so none is assumed.
                    hdn_project_Id.Value = ""
                End If
                ddlAssignProject.DataSource = ldt_projects
                ddlAssignProject.DataTextField = "ProjectName"
                ddlAssignProject.DataValueField = "project_id"
                ddlAssignProject.DataBind()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only the date boxes are cleared; the project dropdown keeps its selection when the grid is
    ''' re-queried.
    ''' </summary>
    Protected Sub clr_filter_Click(sender As Object, e As ImageClickEventArgs) Handles clr_filter.Click
        TransFilter_FromDate.Text = ""
        TransFilter_ToDate.Text = ""
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' PreRender runs after all event handlers, so this format is applied to whatever text
    ''' fp_fillgrid last wrote into the date boxes.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(AOCulture.Format.DateOnly, TransFilter_FromDate, TransFilter_ToDate)
    End Sub
End Class
End Namespace
