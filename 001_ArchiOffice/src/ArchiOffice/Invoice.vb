Imports System.Globalization

Namespace ArchiOffice

''' <summary>
''' An invoice of a project: its look-ups and the generation of a new invoice from the project's
''' unbilled slips.
''' </summary>
Public Class Invoice

    ''' <summary>
    ''' The only field gf_GetInvoiceDetail fills; it stays Guid.Empty when the invoice's project_id
    ''' is NULL.
    ''' </summary>
    Public Property project_id As Guid

    ''' <summary>The invoice's detail, or Nothing when there is no invoice of that id.</summary>
    Public Shared Function gf_GetInvoiceDetail(ByVal pu_InvoiceId As Guid) As Invoice
        Dim lo_Sql As New SQLNative
        Dim lo_Table As DataTable
        Dim lo_Invoice As Invoice
        Try
            lo_Sql.AddParameter("@invoice_id", SqlDbType.UniqueIdentifier, pu_InvoiceId)
            lo_Table = lo_Sql.ExecuteSqlDatatable("SELECT project_id FROM invoice WHERE invoice_id = @invoice_id")
            ' ExecuteSqlDatatable gives Nothing when the query fails, so a failed read and an
            ' unknown invoice id both return Nothing.
            If lo_Table Is Nothing OrElse lo_Table.Rows.Count = 0 Then Return Nothing
            lo_Invoice = New Invoice
            If Not IsDBNull(lo_Table.Rows(0)("project_id")) Then lo_Invoice.project_id = CType(lo_Table.Rows(0)("project_id"), Guid)
            Return lo_Invoice
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Whether the contact has a finalized invoice with a balance still to pay.</summary>
    Public Shared Function gf_CheckForUnpaidInvoicesForContact(ByVal pu_ContactId As Guid) As Boolean
        Dim lo_Sql As New SQLNative
        Try
            lo_Sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, pu_ContactId)
            ' ISNULL makes a NULL fully-paid flag count as unpaid, while a NULL remaining balance
            ' counts as zero and so is not counted; an exception reads as no unpaid invoices.
            Return CInt(lo_Sql.ExecuteScalar("SELECT COUNT(*) FROM invoice WHERE contact_id = @contact_id AND flag_finalized = 1 " &
                                             "AND ISNULL(flag_fully_paid, 0) = 0 AND ISNULL(invoice_remaining, 0) > 0")) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes a new invoice of the project dated pd_InvoiceDate, numbered after the firm's highest
    ''' invoice number and addressed to the project's contact. It holds the project's unbilled
    ''' chargeable slips (complete or approved, on no invoice, charge status 1) dated from pd_SlipsFrom
    ''' to pd_SlipsTo (Date.MinValue: no limit); its amount is their total, all of it still to pay.
    ''' The slips are put on the invoice and marked billed, or with pb_Draft the invoice stays a draft
    ''' (not finalized) and the slips are marked draft. Returns whether an invoice was made; the
    ''' page gets a message either way.
    ''' </summary>
    Public Shared Function gf_GenerateInvoice(ByVal ps_ProjectId As String, ByVal po_Page As Page, ByVal pd_InvoiceDate As Date,
                                              ByVal pd_SlipsFrom As Date, ByVal pd_SlipsTo As Date, ByVal pb_Draft As Boolean) As Boolean
        Dim lu_Project As Guid
        ' The id is made before anything is written, so the insert and every slip update in the
        ' batches below use the same value.
        Dim lu_Invoice As Guid = Guid.NewGuid()
        Dim lu_User As Guid
        Dim lo_Sql As SQLNative
        Dim lo_Project As DataTable
        Dim lo_Slips As DataTable
        Dim ls_Sql As String
        Dim ls_Number As String
        ' Chosen once; the same image goes into both completion_image and clc_completion_image of
        ' every slip moved onto the invoice.
        Dim ls_Image As String = If(pb_Draft, Time_Expense.gc_ImageDraft, Time_Expense.gc_ImageBilled)
        Dim ld_Amount As Decimal = 0
        Dim li_Client As Integer
        Dim lo_SlipIds As New List(Of Guid)
        Dim lo_Session As System.Web.SessionState.HttpSessionState = Nothing
        Try
            ' A Nothing or malformed project id returns False without any message to the page.
            If Not Guid.TryParse(If(ps_ProjectId, "").Trim(), lu_Project) Then Return False
            If po_Page IsNot Nothing Then
                lo_Session = po_Page.Session
            ElseIf HttpContext.Current IsNot Nothing Then
                lo_Session = HttpContext.Current.Session
            End If
            ' lu_User stays Guid.Empty when there is no session or its user id is not a Guid; then
            ' created_by_id is written as NULL and modified_by_id is left untouched on the slips.
            If lo_Session IsNot Nothing AndAlso lo_Session("gs_user_id") IsNot Nothing Then Guid.TryParse(lo_Session("gs_user_id").ToString(), lu_User)
            li_Client = Time_Expense.lf_OlClient(po_Page)

            ' The project, its contact and its billing settings.
            lo_Sql = New SQLNative
            lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lu_Project)
            ' The LEFT JOIN still yields a row for a project with no project_bill row; its title,
            ' method and terms are then DBNull and reach the insert as NULL.
            lo_Project = lo_Sql.ExecuteSqlDatatable("SELECT P.contact_id, P.ol_client_id, PB.invoice_title, PB.invoice_method, PB.payment_terms " &
                                                    "FROM project P LEFT JOIN project_bill PB ON PB.project_id = P.project_id WHERE P.project_id = @project_id")
            If lo_Project Is Nothing OrElse lo_Project.Rows.Count = 0 Then
                lp_Message(po_Page, "The project was not found.")
                Return False
            End If
            ' The project's own firm id, when present, wins over the one taken from the page, so
            ' numbering and the invoice's ol_client_id follow the project.
            If Not IsDBNull(lo_Project.Rows(0)("ol_client_id")) Then li_Client = CInt(lo_Project.Rows(0)("ol_client_id"))

            ' The unbilled chargeable slips.
            lo_Sql = New SQLNative
            ' UPPER makes the status match case-insensitive; only complete or approved slips with
            ' charge status 1 that sit on no invoice qualify.
            ls_Sql = "SELECT time_expense_id, total FROM time_expense WHERE project_id = @project_id AND invoice_id IS NULL AND charge_status_id = 1 " &
                     "AND (UPPER(completion_image) LIKE '%SLIP_COMPLETE%' OR UPPER(completion_image) LIKE '%SLIP_APPROVED%')"
            lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lu_Project)
            If pd_SlipsFrom > Date.MinValue Then
                ls_Sql &= " AND slip_date >= @slips_from"
                lo_Sql.AddParameter("@slips_from", SqlDbType.DateTime, pd_SlipsFrom.Date)
            End If
            ' The upper bound is the next midnight and exclusive, so the whole last day counts:
            ' pd_SlipsTo 15 March 10:00 gives slip_date < 16 March 00:00.
            If pd_SlipsTo > Date.MinValue Then
                ls_Sql &= " AND slip_date < @slips_to"
                lo_Sql.AddParameter("@slips_to", SqlDbType.DateTime, pd_SlipsTo.Date.AddDays(1))
            End If
            lo_Slips = lo_Sql.ExecuteSqlDatatable(ls_Sql)
            ' A failed slip query returns False with no message, unlike an empty result.
            If lo_Slips Is Nothing Then Return False
            For Each lo_Row As DataRow In lo_Slips.Rows
                lo_SlipIds.Add(CType(lo_Row("time_expense_id"), Guid))
                ' NULL totals add nothing but their slips still go on the invoice: totals 100.50,
                ' NULL and 20 give 120.50 over three slips.
                If Not IsDBNull(lo_Row("total")) Then ld_Amount += CDec(lo_Row("total"))
            Next
            If lo_SlipIds.Count = 0 Then
                lp_Message(po_Page, "The project has no unbilled slips to invoice.")
                Return False
            End If

            ls_Number = lf_NextInvoiceNumber(li_Client)

            lo_Sql = New SQLNative
            lo_Sql.AddParameter("@invoice_id", SqlDbType.UniqueIdentifier, lu_Invoice)
            lo_Sql.AddParameter("@invoice_number", SqlDbType.VarChar, ls_Number)
            lo_Sql.AddParameter("@invoice_date", SqlDbType.DateTime, pd_InvoiceDate.Date)
            lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lu_Project)
            lo_Sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, lo_Project.Rows(0)("contact_id"))
            lo_Sql.AddParameter("@ol_client_id", SqlDbType.Int, li_Client)
            lo_Sql.AddParameter("@amount", SqlDbType.Decimal, ld_Amount)
            lo_Sql.AddParameter("@invoice_title", SqlDbType.VarChar, lo_Project.Rows(0)("invoice_title"))
            lo_Sql.AddParameter("@invoice_method", SqlDbType.VarChar, lo_Project.Rows(0)("invoice_method"))
            lo_Sql.AddParameter("@payment_terms", SqlDbType.UniqueIdentifier, lo_Project.Rows(0)("payment_terms"))
            lo_Sql.AddParameter("@flag_finalized", SqlDbType.Int, If(pb_Draft, 0, 1))
            ' CObj gives both branches the type Object, so If can pick DBNull or the Guid.
            lo_Sql.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, If(lu_User = Guid.Empty, CObj(DBNull.Value), lu_User))
            ' The remit date equals the invoice date, nothing is paid yet and the remaining
            ' balance equals the amount; if no row is inserted, False is returned with no message.
            If lo_Sql.ExecuteSql("INSERT INTO invoice (invoice_id, invoice_number, invoice_date, remit_date, project_id, contact_id, ol_client_id, " &
                                 "invoice_amount, invoice_paid, invoice_remaining, tax_amount1, tax_amount2, payment_received, retainer_payment_from, " &
                                 "credit_payment, refund_amount, is_legacy_invoice, invoice_title, invoice_method, payment_terms, flag_finalized, " &
                                 "flag_fully_paid, created_by_id) VALUES (@invoice_id, @invoice_number, @invoice_date, @invoice_date, @project_id, " &
                                 "@contact_id, @ol_client_id, @amount, 0, @amount, 0, 0, 0, 0, 0, 0, 0, @invoice_title, @invoice_method, " &
                                 "@payment_terms, @flag_finalized, 0, @created_by_id)", True) = 0 Then
                Return False
            End If

            ' The slips go onto the invoice.
            For li_Start As Integer = 0 To lo_SlipIds.Count - 1 Step 500
                lo_Sql = New SQLNative
                Dim ls_In As New StringBuilder
                For li_Index As Integer = li_Start To Math.Min(li_Start + 500, lo_SlipIds.Count) - 1
                    If ls_In.Length > 0 Then ls_In.Append(",")
                    ' The names use the overall index, not the index within the batch, so each
                    ' name is distinct and maps to one slip.
                    ls_In.Append("@te_id" & li_Index)
                    lo_Sql.AddParameter("@te_id" & li_Index, SqlDbType.UniqueIdentifier, lo_SlipIds(li_Index))
                Next
                lo_Sql.AddParameter("@invoice_id", SqlDbType.UniqueIdentifier, lu_Invoice)
                lo_Sql.AddParameter("@image", SqlDbType.VarChar, ls_Image)
                lo_Sql.AddParameter("@modify_date", SqlDbType.DateTime, Date.Now)
                ls_Sql = "UPDATE time_expense SET invoice_id = @invoice_id, completion_image = @image, clc_completion_image = @image, modify_date = @modify_date"
                If lu_User <> Guid.Empty Then
                    ls_Sql &= ", modified_by_id = @modified_by_id"
                    lo_Sql.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, lu_User)
                End If
                ' The invoice_id IS NULL test leaves alone any slip another invoice took after the
                ' read. The rows-affected count is not checked, so the invoice amount stays the
                ' total read earlier.
                lo_Sql.ExecuteSql(ls_Sql & " WHERE invoice_id IS NULL AND time_expense_id IN (" & ls_In.ToString() & ")", True)
            Next

            ' The success message is registered only after every batch has run.
            lp_Message(po_Page, "Invoice " & ls_Number & " has been generated.")
            Return True
        Catch ex As Exception
            ' Any exception, including one after the invoice row was inserted, returns False
            ' without a message.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One more than the firm's highest invoice number, keeping that number's leading text and
    ''' width ("INV-0041" gives "INV-0042"); "1" for the firm's first invoice.
    ''' </summary>
    Private Shared Function lf_NextInvoiceNumber(ByVal pi_Client As Integer) As String
        Dim lo_Sql As New SQLNative
        Dim lo_Table As DataTable
        Dim lo_Match As System.Text.RegularExpressions.Match
        ' Starting at -1 lets a number whose digits are all zero still count as the highest.
        Dim ld_Highest As Decimal = -1
        Dim ld_Value As Decimal
        Dim ls_Prefix As String = ""
        Dim li_Width As Integer = 1
        lo_Sql.AddParameter("@ol_client_id", SqlDbType.Int, pi_Client)
        lo_Table = lo_Sql.ExecuteSqlDatatable("SELECT invoice_number FROM invoice WHERE ol_client_id = @ol_client_id AND invoice_number IS NOT NULL")
        If lo_Table IsNot Nothing Then
            For Each lo_Row As DataRow In lo_Table.Rows
                ' The lazy prefix leaves the digit group as many trailing digits as possible, up
                ' to 18, which fits a Decimal: "INV-0041" splits into "INV-" and "0041". Numbers
                ' not ending in a digit are ignored.
                lo_Match = System.Text.RegularExpressions.Regex.Match(lo_Row(0).ToString().Trim(), "^(.*?)(\d{1,18})$")
                ' The comparison is strict, so when two numbers share the highest value, the first
                ' row read sets the prefix and width.
                If lo_Match.Success AndAlso Decimal.TryParse(lo_Match.Groups(2).Value, NumberStyles.None, CultureInfo.InvariantCulture, ld_Value) AndAlso ld_Value > ld_Highest Then
                    ld_Highest = ld_Value
                    ls_Prefix = lo_Match.Groups(1).Value
                    li_Width = lo_Match.Groups(2).Value.Length
                End If
            Next
        End If
        If ld_Highest < 0 Then Return "1"
        ' PadLeft never shortens, so the width grows on overflow: "INV-9999" gives "INV-10000".
        Return ls_Prefix & (ld_Highest + 1).ToString(CultureInfo.InvariantCulture).PadLeft(li_Width, "0"c)
    End Function

    Private Shared Sub lp_Message(ByVal po_Page As Page, ByVal ps_Message As String)
        ' Without a page, for example when called outside a page request, no message is shown.
        If po_Page Is Nothing Then Exit Sub
        Try
            ' JavaScriptStringEncode escapes quotes and line breaks, so the message cannot end the
            ' alert's string literal early.
            ScriptManager.RegisterStartupScript(po_Page, GetType(Invoice), "GenerateInvoice",
                "javascript: alert('" & HttpUtility.JavaScriptStringEncode(ps_Message) & "');", True)
        Catch ex As Exception
            ' The message is a courtesy: a page that cannot take scripts does not undo the invoice.
        End Try
    End Sub

End Class

End Namespace
