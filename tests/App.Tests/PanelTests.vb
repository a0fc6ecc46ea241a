Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' The contact page (Contact/ContactEdit.aspx) with its panels Contact_Invoice and Contact_Transaction,
''' and the project page (Project/ProjectDetailView.aspx) with its panels ProjectSlipsFilters and
''' ProjectGeneral, through HTTP against the started site. Each test signs in a user of its own with
''' data of its own.
''' </summary>
Public Class PanelTests

    ''' <summary>
    ''' Read once for the whole class, so every seeded date and every posted filter date is an
    ''' offset from the same day.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today

    ''' <summary>Signs the user in, opens the contact or project page showing the panel, then the panel
    ''' itself (the page's frame).</summary>
    Private Shared Function OpenPanel(ByVal userId As Guid, ByVal page As String, ByVal panel As String, Optional ByVal client As PageClient = Nothing) As PageClient
        ' Uses the client the caller passes (the culture checks pass one from HostedSite.Client())
        ' and otherwise starts a new one.
        Dim c As PageClient = If(client, New PageClient())
        c.SignIn(userId.ToString())
        ' The panel name is escaped because it can carry a query of its own, such as
        ' "ProjectSlipsFilters.aspx?stype=T", whose "?" and "=" would otherwise break up the outer
        ' query string.
        c.GetPage(page & "&PanelToShow=" & Uri.EscapeDataString(panel))
        ' The host page must embed the panel as a frame whose src is exactly the panel name, so a
        ' page that did not pick up PanelToShow fails here.
        Assert.Contains("src=""" & panel & """", c.Html)
        ' The panel is requested from the page's folder: for "Contact/ContactEdit.aspx?..."
        ' IndexOf("/") is 7, Substring(0, 8) is "Contact/", and the request goes to
        ' "Contact/Contact_Invoice.aspx"; with no "/" the index is -1 and the panel is requested
        ' from the site root.
        c.GetPage(page.Substring(0, page.IndexOf("/"c) + 1) & panel)
        Return c
    End Function

    ''' <summary>A form value whose name ends in "$" + name (a grid's footer box).</summary>
    Private Shared Function Box(ByVal c As PageClient, ByVal name As String) As String
        ' A match is a name ending in "$" plus the name (a control inside a grid) or exactly the
        ' name; when several fields match, the first wins, and First throws when none does, which
        ' fails the test.
        Return PageClient.FormFields(c.Html).First(Function(f) f.Key.EndsWith("$" & name) OrElse f.Key = name).Value
    End Function

    Private Shared Function Day(ByVal d As Date) As String
        ' Posted dates are always month first with two-digit month and day, whatever the culture
        ' of the machine running the tests.
        Return d.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Fields(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        ' The arguments are read as name, value, name, value; an odd count throws at pairs(i + 1),
        ' and a repeated name keeps its last value.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            f(pairs(i)) = pairs(i + 1)
        Next
        Return f
    End Function

    ''' <summary>A transaction of the contact with one item.</summary>
    Private Shared Sub NewTransaction(ByVal contactId As Guid, ByVal projectId As Guid, ByVal no As Integer, ByVal d As Date, ByVal type As String, ByVal amount As Double, Optional ByVal toRetainer As Integer = 0)
        ' The id is made here so that the item inserted next can point at its transaction.
        Dim transId As Guid = Guid.NewGuid()
        ' @p4 fills both transaction_date and create_date; toRetainer fills
        ' flag_payment_to_retainer, while flag_payment_from_retainer is always 0.
        SiteData.Exec("INSERT INTO transaction_table (trans_id, trans_no, contact_id, project_id, transaction_date, flag_payment_to_retainer, flag_payment_from_retainer, ol_client_id, create_date) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 0, 1, @p4)",
                      transId, no, contactId, projectId, d, toRetainer)
        ' The type string is bound twice, as trans_type and as notes.
        SiteData.Exec("INSERT INTO transaction_items (trans_item_id, trans_id, trans_type, amount, project_id, ol_client_id, flag_retainer_refund, notes) VALUES (newid(), @p0, @p1, @p2, @p3, 1, 0, @p1)", transId, type, amount, projectId)
    End Sub

    ''' <summary>A user, a contact and two active projects of the contact.</summary>
    Private Shared Function NewClient(ByRef userId As Guid, ByRef projectA As Guid, ByRef projectB As Guid) As Guid
        ' One tag goes into every name, so this client's user, contact and projects are told apart
        ' from the rows of other tests.
        Dim t As String = SiteData.Tag()
        userId = SiteData.NewUser("User " & t)
        Dim contactId As Guid = SiteData.NewContact(userId, "Client " & t)
        projectA = SiteData.NewProject(userId, "A-" & t, "Alpha " & t)
        projectB = SiteData.NewProject(userId, "B-" & t, "Beta " & t)
        ' NewContact only puts the contact on the user's list; this update makes both projects
        ' belong to it, so both show on that contact's page.
        SiteData.Exec("UPDATE project SET contact_id = @p0 WHERE project_id IN (@p1, @p2)", contactId, projectA, projectB)
        Return contactId
    End Function

    <Fact>
    Public Sub ContactInvoices_TotalsBalancesFilters_AndGeneratingAnInvoice()
        Dim userId, a, b As Guid
        Dim contactId As Guid = NewClient(userId, a, b)
        ' Paid is amount minus remaining: the first invoice has 600 paid, the second 0, and the
        ' one on project B 250.
        SiteData.NewInvoice(a, Today.AddDays(-40), 1000, 400)
        SiteData.NewInvoice(a, Today.AddDays(-10), 500, 500)
        SiteData.NewInvoice(b, Today.AddDays(-20), 250, 0)
        ' A fourth invoice of 999 is unfinalized right away, so it must neither list nor count in
        ' any total.
        SiteData.Exec("UPDATE invoice SET flag_finalized = 0 WHERE invoice_id = @p0", SiteData.NewInvoice(a, Today.AddDays(-5), 999, 999))
        ' NewInvoice sets no contact, so every invoice of both projects, the unfinalized one
        ' included, is moved to the contact here.
        SiteData.Exec("UPDATE invoice SET contact_id = @p0 WHERE project_id IN (@p1, @p2)", contactId, a, b)
        NewTransaction(contactId, a, 1, Today.AddDays(-30), "Payment", 600)
        NewTransaction(contactId, a, 2, Today.AddDays(-30), "Retainer", 300, toRetainer:=1)
        Dim c As PageClient = OpenPanel(userId, "Contact/ContactEdit.aspx?Page=Contact&ContactId=" & contactId.ToString(), "Contact_Invoice.aspx")
        ' Only rows whose first cell parses as a GUID are invoice rows, and column 7 holds the
        ' amount; the lambda reads c each time it runs, so it sees the page from the latest
        ' postback.
        Dim amounts = Function() c.TableRows("grid_invoice").Where(Function(r) Guid.TryParse(r(0), Nothing)).Select(Function(r) r(7)).ToArray()

        ' Finalized invoices only; totals of the rows, account balance = invoiced - paid, retainer paid in.
        Assert.Equal({"1,000.00", "500.00", "250.00"}, amounts().OrderByDescending(Function(x) Double.Parse(x, CultureInfo.InvariantCulture)).ToArray())
        ' From the seeds: amount 1,000 + 500 + 250 = 1,750, paid 600 + 0 + 250 = 850, balance
        ' 1,750 - 850 = 900, account balance 1,750 - 600 (the payment transaction) = 1,150, and
        ' the retainer is 300.
        Assert.Equal({"$1,750.00", "$850.00", "$900.00", "$1,150.00", "$300.00"}, {Box(c, "txtamount"), Box(c, "txtpaid"), Box(c, "txtbalance"), Box(c, "txtAcctBalValue"), Box(c, "txtRetBal")})

        ' With project A chosen, its two invoices remain: 1,000 + 500 = 1,500.
        c.PostBack("dd_Invoice_projectfilter", fields:=Fields("dd_Invoice_projectfilter", a.ToString()))
        Assert.Equal(2, amounts().Length)
        Assert.Equal("$1,500.00", Box(c, "txtamount"))
        ' A start date 30 days back drops the invoice from 40 days back; the account balance stays
        ' 1,150, so it does not follow the filters.
        c.PostBack("InvoiceFilter_FromDate", fields:=Fields("InvoiceFilter_FromDate", Day(Today.AddDays(-30))))
        Assert.Equal({"500.00"}, amounts())
        Assert.Equal("$1,150.00", Box(c, "txtAcctBalValue"))

        ' Generating: the project's complete unbilled slips go onto a new invoice of the contact.
        Dim slipId As Guid = SiteData.NewSlip(userId, a, Today.AddDays(-3), 2)
        ' Only a complete slip of the project goes onto the generated invoice, and at NewSlip's
        ' default rate of 100 its 2 hours make 200.
        SiteData.Exec("UPDATE time_expense SET completion_image = '../AO_Images/slip_complete.png' WHERE time_expense_id = @p0", slipId)
        ' Because the contact has two active projects, the hidden box starts empty and the test
        ' posts the project id the dialog would set.
        Assert.Equal("", Box(c, "hdn_project_Id"))  ' two active projects: the dialog chooses one
        c.PostBack(fields:=Fields("hdn_project_Id", a.ToString()), button:="btnGenerateInvoice")
        Assert.Contains("has been generated", c.Html)
        ' Sorting by length and then by text puts "500.00" before "200.00"; the list is still
        ' limited to project A from 30 days back, so only the older 500 invoice and the new one
        ' show.
        Assert.Equal({"500.00", "200.00"}, amounts().OrderByDescending(Function(x) x.Length).ThenByDescending(Function(x) x).ToArray())
        ' The slip's invoice_id must point at an invoice of this contact for exactly 2 hours at
        ' 100.
        Assert.Equal(1, CInt(SiteData.Scalar("SELECT COUNT(*) FROM invoice WHERE invoice_id = (SELECT invoice_id FROM time_expense WHERE time_expense_id = @p0) AND contact_id = @p1 AND invoice_amount = 200", slipId, contactId)))

        ' On a server whose decimal separator is a comma, both panels' balances keep their cents.
        contactId = NewClient(userId, a, b)
        ' The whole 1,000.50 is still remaining.
        SiteData.Exec("UPDATE invoice SET contact_id = @p0 WHERE invoice_id = @p1", contactId, SiteData.NewInvoice(a, Today.AddDays(-40), 1000.5, 1000.5))
        NewTransaction(contactId, a, 1, Today.AddDays(-30), "Payment", 600.25)
        NewTransaction(contactId, a, 2, Today.AddDays(-30), "Retainer", 300.25, toRetainer:=1)
        ' de-DE uses a comma as its decimal separator; the Finally block calls SetCulture again
        ' whether or not an assertion fails.
        Try
            HostedSite.Host.SetCulture("de-DE")
            c = OpenPanel(userId, "Contact/ContactEdit.aspx?Page=Contact&ContactId=" & contactId.ToString(), "Contact_Invoice.aspx", HostedSite.Client())
            ' 1,000.50 invoiced minus the 600.25 payment gives 400.25; the retainer is 300.25.
            Assert.Equal({"$400.25", "$300.25"}, {Box(c, "txtAcctBalValue"), Box(c, "txtRetBal")})
            c = OpenPanel(userId, "Contact/ContactEdit.aspx?Page=Contact&ContactId=" & contactId.ToString(), "Contact_Transaction.aspx", HostedSite.Client())
            ' The transaction panel's refund link shows the same balance as the invoice panel.
            Assert.Contains("lnkrefundAmount"">$400.25<", c.Html)
            ' The 20th of January of next year is always after today, so no transaction lists and
            ' the payment total must be zero.
            c.PostBack("TransFilter_FromDate", fields:=Fields("TransFilter_FromDate", Day(New Date(Today.Year + 1, 1, 20))))
            Assert.Equal("$0.00", Box(c, "txtpayment"))
        Finally
            HostedSite.Host.SetCulture("")
        End Try
    End Sub

    <Fact>
    Public Sub ContactTransactions_TotalsRefundLinkFiltersSortingAndPaging()
        Dim userId, a, b As Guid
        Dim contactId As Guid = NewClient(userId, a, b)
        ' One invoice of 1,000 with all of it remaining, the base for the balance.
        SiteData.Exec("UPDATE invoice SET contact_id = @p0 WHERE invoice_id = @p1", contactId, SiteData.NewInvoice(a, Today.AddDays(-60), 1000, 1000))
        Dim d As Date = Today.AddDays(-30)
        ' Transactions 1 to 4 each have a different item type and fall on d, d-1, d-2 and d-3.
        NewTransaction(contactId, a, 1, d, "Payment", 300)
        NewTransaction(contactId, a, 2, d.AddDays(-1), "Credit", 50)
        NewTransaction(contactId, a, 3, d.AddDays(-2), "Retainer", 200, toRetainer:=1)
        NewTransaction(contactId, b, 4, d.AddDays(-3), "Refund", 20)
        ' Twenty-one payments of 1 on project B, numbered 5 to 25 and dated 11 to 31 days before
        ' d, make 25 rows in all.
        For i As Integer = 1 To 21
            NewTransaction(contactId, b, 4 + i, d.AddDays(-10 - i), "Payment", 1)
        Next
        Dim c As PageClient = OpenPanel(userId, "Contact/ContactEdit.aspx?Page=Contact&ContactId=" & contactId.ToString(), "Contact_Transaction.aspx")
        ' Data rows have more than 8 cells and a number (the transaction no.) in column 1, which
        ' leaves out header, footer and pager rows.
        Dim shown = Function() c.TableRows("grid_Transaction").Where(Function(r) r.Length > 8 AndAlso IsNumeric(r(1))).ToList()

        ' Columns by item type, totals over every row, balance = invoiced - paid (payments and credits).
        Dim typed = shown().Where(Function(r) CInt(r(1)) <= 4).OrderBy(Function(r) CInt(r(1))).Select(Function(r) String.Join("|", r.Skip(5))).ToArray()
        ' From column 5 on, the cells are payment, credit, retainer and refund; each amount sits
        ' only in its own type's column.
        Assert.Equal({"300.00|0.00|0.00|0.00", "0.00|50.00|0.00|0.00", "0.00|0.00|200.00|0.00", "0.00|0.00|0.00|20.00"}, typed)
        ' Payments total 300 + 21 × 1 = 321, so the totals cover all 25 rows and not only the 10
        ' on the page.
        Assert.Equal({"$321.00", "$50.00", "$200.00", "$20.00"}, {Box(c, "txtpayment"), Box(c, "txtCredit"), Box(c, "txtRetainer"), Box(c, "txtRefund")})
        ' 1,000 invoiced - 321 paid - 50 credit = 629; the retainer and the refund do not lower
        ' it.
        Assert.Contains("lnkrefundAmount"">$629.00<", c.Html)
        Assert.Contains("CT_Refund()", c.Html)  ' the refund link shows for a balance
        ' The hidden refund amount carries no cents, and hdnCanCreateTran is True because NewUser
        ' allows every privilege.
        Assert.Equal({"629", "1", "True"}, {Box(c, "hdnrefundamount"), Box(c, "hdnrefunmsg"), Box(c, "hdnCanCreateTran")})

        ' Paging: on the third page, a date filter leaving 15 rows (2 pages) goes back to the first page.
        Assert.Equal(10, shown().Count)
        ' Posts the event target of the pager link whose text is "3"; 25 rows at 10 a page leave 5
        ' on the third page.
        c.PostBack(Regex.Match(c.Html, "__doPostBack\(&#39;(grid_Transaction\$[^&]+)&#39;,&#39;&#39;\)"">3<").Groups(1).Value)
        Assert.Equal(5, shown().Count)
        ' From d-21 on, transactions 1 to 4 stay, along with payments 5 to 15 (11 to 21 days
        ' before d), 15 rows; the payment total becomes 300 + 11 = 311.
        c.PostBack("TransFilter_FromDate", fields:=Fields("TransFilter_FromDate", Day(d.AddDays(-21))))
        Assert.Equal(10, shown().Count)
        Assert.Equal("$311.00", Box(c, "txtpayment"))
        ' Transaction 4 and all the small payments are on project B, so project A keeps only 1, 2
        ' and 3.
        c.PostBack("dd_Transaction_projectfilter", fields:=Fields("dd_Transaction_projectfilter", a.ToString()))
        Assert.Equal({"1", "2", "3"}, shown().Select(Function(r) r(1)).OrderBy(Function(x) x).ToArray())
        For Each order In {"1 2 3", "3 2 1"}
            ' The "No." header link toggles the sort, so the first click gives ascending order and
            ' the second descending.
            c.PostBack(Regex.Match(c.Html, "__doPostBack\(&#39;(grid_Transaction\$[^&]+)&#39;,&#39;&#39;\)"">No\.<").Groups(1).Value)
            Assert.Equal(order, String.Join(" ", shown().Select(Function(r) r(1))))
        Next
    End Sub

    <Fact>
    Public Sub ProjectSlips_EachFilterWithFooterTotals_AndTheSlipIdsGoToTEList()
        Dim t As String = SiteData.Tag()
        Dim userId As Guid = SiteData.NewUser("User " & t)
        Dim p As Guid = SiteData.NewProject(userId, "S-" & t, "Slips " & t)
        Dim basic As Guid = Guid.NewGuid(), additional As Guid = Guid.NewGuid(), account As Guid = Guid.NewGuid()
        ' Design has flag_cap 1 and Meetings 0; the radBasic and radAdditional results below split
        ' the slips along this flag.
        SiteData.Exec("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_cap, ol_client_id) VALUES (@p0, @p2, 'Design', 1, 1), (@p1, @p2, 'Meetings', 0, 1)", basic, additional, p)
        SiteData.Exec("INSERT INTO account_code (account_code_id, name, ol_client_id) VALUES (@p0, 'Travel', 1)", account)
        ' A slip made by this lambda is an expense slip when its expense is above 0; it gets the
        ' job code, the Travel account code, and the completion image named after its status.
        Dim slip = Function(days As Integer, hours As Double, job As Guid, image As String, charge As Integer, expense As Double) As Guid
                       Dim id As Guid = SiteData.NewSlip(userId, p, Today.AddDays(-days), hours, expense > 0, expense, chargeStatus:=charge)
                       SiteData.Exec("UPDATE time_expense SET job_code_id = @p1, account_code_id = @p2, completion_image = '../AO_Images/slip_' + @p3 + '.png' WHERE time_expense_id = @p0", id, job, account, image)
                       Return id
                   End Function
        ' Time slips at 100 an hour: 2 h basic complete, 3 h additional approved, 1 h basic billed
        ' and no charge, 4 h additional on hold 40 days back, 1.5 h basic draft, 11.5 h and 1,150
        ' in all.
        slip(3, 2, basic, "complete", 1, 0)
        slip(2, 3, additional, "approved", 1, 0)
        slip(1, 1, basic, "billed", 0, 0)
        slip(40, 4, additional, "incomplete", -1, 0)
        slip(2, 1.5, basic, "draft", 1, 0)
        ' Expense slip of 40, two days back with a basic job code; it is the only slip left listed
        ' when the test ends.
        Dim travel As Guid = slip(2, 0, basic, "complete", 1, 40)
        ' Expense slip of 60, 50 days back with no job code, so neither the date filter nor the
        ' basic filter keeps it.
        slip(50, 0, Guid.Empty, "complete", 1, 60)
        Dim c As PageClient = OpenPanel(userId, "Project/ProjectDetailView.aspx?page=Project&pid=" & p.ToString(), "ProjectSlipsFilters.aspx?stype=T")
        ' The footer: hours, amount and count of the listed slips.
        Dim footer = Function(grid As String) As String
                         ' The footer row has more than 9 cells with "Total:" in column 2, the
                         ' hours in column 3, the amount in column 4 and the count text in column
                         ' 9.
                         Dim f As String() = c.TableRows(grid).First(Function(r) r.Length > 9 AndAlso r(2) = "Total:")
                         ' CDbl followed by an invariant ToString turns hours such as "11.50" into
                         ' "11.5" and "4.00" into "4".
                         Return CDbl(f(3)).ToString(CultureInfo.InvariantCulture) & " " & f(4) & " " & f(9).Replace("Total Slips: ", "")
                     End Function

        ' Traced: charge 2 + 3 + 1.5 = 6.5, current 11.5 minus billed 1 and draft 1.5 = 9, all in
        ' 3 slips.
        Assert.Equal("11.5 $1,150.00 5", footer("gridDetails"))
        ' Each filter in turn (a status and an invoice status together are either one).
        For Each f As String In {"radBasic=4.5 $450.00 3", "radAdditional=7 $700.00 2", "radBoth=11.5 $1,150.00 5", "ddlStatus:Approved=3 $300.00 1", "ddlStatus:Complete=2 $200.00 1",
                            "ddlStatus:Incomplete=4 $400.00 1", "ddlStatus:Charge=6.5 $650.00 3", "ddlStatus:NoCharge=1 $100.00 1", "ddlStatus:Hold=4 $400.00 1", "ddlStatus:UnApproved=2 $200.00 1",
                            "ddInvStatus:Billed=3 $300.00 2", "ddlStatus:=1 $100.00 1", "ddInvStatus:Draft=1.5 $150.00 1", "ddInvStatus:Current=9 $900.00 3", "ddInvStatus:=11.5 $1,150.00 5"}
            ' Splitting on "=" or ":" gives the control, for example "ddlStatus" from
            ' "ddlStatus:Charge=...".
            Dim control As String = f.Split("="c, ":"c)(0)
            ' Radio buttons post their group "services" with the button's own name as value; other
            ' controls post the text between ":" and "=", so "ddlStatus:=" posts an empty status.
            c.PostBack(control, fields:=If(control.StartsWith("rad"), Fields("services", control), Fields(control, f.Split(":"c, "="c)(1))))
            ' Comparing the whole string puts the filter's name into the failure message.
            Assert.Equal(f, f.Split("="c)(0) & "=" & footer("gridDetails"))
        Next
        ' Dates (kept in the session: the next visit lists by them at once).
        c.PostBack("txtTo", fields:=Fields("txtFrom", Day(Today.AddDays(-5)), "txtTo", Day(Today)))
        Assert.Equal("7.5 $750.00 4", footer("gridDetails"))
        c.GetPage("Project/ProjectSlipsFilters.aspx?stype=T")
        Assert.Equal("7.5 $750.00 4", footer("gridDetails"))

        ' Expense slips; the basic / additional filter works there too.
        c.GetPage("Project/ProjectSlipsFilters.aspx?stype=E")
        Assert.Equal("0 $40.00 1", footer("gridExpense"))
        ' Clearing both dates lists both expenses: 40 + 60 = 100.
        c.PostBack("txtTo", fields:=Fields("txtFrom", "", "txtTo", ""))
        Assert.Equal("0 $100.00 2", footer("gridExpense"))
        c.PostBack("radBasic", fields:=Fields("services", "radBasic"))
        Assert.Equal("0 $40.00 1", footer("gridExpense"))

        ' The listed slips go to the slip list.
        c.GetPage("TimeExpense/TEList.aspx?page=Time")
        Assert.Equal({travel.ToString()}, Regex.Matches(c.Html, "name=""teChoice"" value='([^']+)'").Cast(Of Match).Select(Function(m) m.Groups(1).Value.ToLowerInvariant()).ToArray())
    End Sub

    <Fact>
    Public Sub ProjectGeneral_PhotoFolderAndUseFlag_ServicesGrids_AndTeamActiveInactive()
        Dim t As String = SiteData.Tag()
        Dim userId As Guid = SiteData.NewUser("User " & t)
        Dim p As Guid = SiteData.NewProject(userId, "G-" & t, "General " & t)
        ' Tree: a root folder with Photos (holding front.jpg) and plan.jpg directly under it.
        Dim root As Guid = Guid.NewGuid(), photos As Guid = Guid.NewGuid(), front As Guid = Guid.NewGuid(), phase As Guid = Guid.NewGuid()
        ' is_folder is 1 for folders and NULL otherwise, flag_use starts at 0, and each document
        ' is linked to the project.
        Dim doc = Sub(id As Guid, parent As Object, title As String, folder As Integer)
                      SiteData.Exec("INSERT INTO document (document_id, parent_id, title, is_folder, clc_file_type, file_unc_path, document_status, flag_use, ol_client_id) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 'active', 0, 1)",
                                    id, parent, title, If(folder = 1, CObj(1), Nothing), If(folder = 1, "Folder", "Image"), "\\srv\docs\" & t & "\" & title)
                      SiteData.Exec("INSERT INTO document_project (document_project_id, document_id, project_id, ol_client_id) VALUES (newid(), @p0, @p1, 1)", id, p)
                  End Sub
        doc(root, Nothing, "Project " & t, 1)
        doc(photos, root, "Photos", 1)
        doc(front, photos, "front.jpg", 0)
        doc(Guid.NewGuid(), root, "plan.jpg", 0)
        ' Site survey (200) is a child of Design (1,000); Build (3,000) is a top-level phase with
        ' sort order 2.
        SiteData.Exec("INSERT INTO project_phase (project_phase_id, project_id, parent_id, phase_name, clc_budget_fees_fixed, sort_order, ol_client_id) VALUES (@p0, @p1, NULL, 'Design', 1000, 1, 1), (newid(), @p1, @p0, 'Site survey', 200, 1, 1), (newid(), @p1, NULL, 'Build', 3000, 2, 1)", phase, p)
        ' Only "Extra visits" is uncapped, so it alone may list among the additional services.
        SiteData.Exec("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_cap, ol_client_id) VALUES (newid(), @p0, 'Drafting', 1, 1), (newid(), @p0, 'Extra visits', 0, 1)", p)
        Dim members As Guid() = {Guid.NewGuid(), Guid.NewGuid()}
        ' Both team members start active.
        For i As Integer = 0 To 1
            SiteData.Exec("INSERT INTO project_contact (project_contact_id, project_id, contact_id, ol_client_id, is_active) VALUES (@p0, @p1, @p2, 1, 1)", members(i), p, SiteData.NewContact(userId, "Member" & i & " " & t))
        Next
        Dim c As PageClient = OpenPanel(userId, "Project/ProjectDetailView.aspx?page=Project&pid=" & p.ToString(), "ProjectGeneral.aspx")
        ' Skips the header row, drops empty cells and joins the rest with "|".
        Dim rows = Function(grid As String) c.TableRows(grid).Skip(1).Select(Function(r) String.Join("|", r.Where(Function(x) x <> ""))).ToArray()
        Dim chooseFolder = Sub(name As String)
                               ' Posts the tree node whose text is the name, then the dialog's OK
                               ' button; when no node has that name, the posted argument is empty.
                               c.PostBack("tvProjectStructure", Regex.Match(c.Html, "__doPostBack\(&#39;tvProjectStructure&#39;,&#39;([^&]+)&#39;\)"">" & Regex.Escape(name) & "<").Groups(1).Value)
                               c.PostBack(button:="btnOk")
                           End Sub

        ' Services: phases nested under their parent; additional services are the uncapped job codes.
        Dim text = Function(id As String) Regex.Replace(Regex.Replace(c.Element(id), "<[^>]+>", " ").Replace("&nbsp;", " "), "\s+", " ").Trim()
        ' The child Site survey with 200 is listed under Design, before Design's own fee of 1,000.
        Assert.Equal("Phase Fee Budget hours Actual hours % complete Expenses Design Site survey 200.00 1,000.00 Build 3,000.00", text("gridBasicServices"))
        Assert.Equal("Job code Extra visits", text("gridAdditionalServices"))

        ' The photo folder: chosen (a new project_misc row), then changed (its row updated); its photos list.
        Assert.Empty(rows("gridProjectPhoto"))
        chooseFolder("Photos")
        Assert.Equal(photos, SiteData.Scalar("SELECT photo_folder_id FROM project_misc WHERE project_id = @p0", p))
        Assert.Equal({front.ToString() & "|front.jpg|\\srv\docs\" & t & "\front.jpg|Save"}, rows("gridProjectPhoto"))
        ' Posts the grid's first postback link with the row's use check box on; the box's name is
        ' read from the HTML.
        c.PostBack(Regex.Match(c.Html, "__doPostBack\(&#39;(gridProjectPhoto\$[^&]+)&#39;").Groups(1).Value, fields:=Fields(Regex.Match(c.Html, "name=""(gridProjectPhoto\$[^""]+chkFlagUse)""").Groups(1).Value, "on"))
        ' flag_use went from 0 to 1.
        Assert.Equal(1, CInt(SiteData.Scalar("SELECT flag_use FROM document WHERE document_id = @p0", front)))
        chooseFolder("Project " & t)
        ' Choosing another folder updates the same project_misc row, so exactly one row holds the
        ' root.
        Assert.Equal(1, CInt(SiteData.Scalar("SELECT COUNT(*) FROM project_misc WHERE project_id = @p0 AND photo_folder_id = @p1", p, root)))
        ' Only the folder's direct images list: plan.jpg but not front.jpg in Photos.
        Assert.Equal({"plan.jpg"}, rows("gridProjectPhoto").Select(Function(r) r.Split("|"c)(1)).ToArray())
        c.GetPage("Project/ProjectGeneral.aspx")
        ' A fresh load keeps the saved folder.
        Assert.Single(rows("gridProjectPhoto"))

        ' The team: members made inactive, then active again.
        Assert.Equal({"Member0 " & t & "|Active", "Member1 " & t & "|Active"}, rows("gridContact").Select(Function(r) r.Split("|"c)(0) & "|" & r.Split("|"c).Last()).ToArray())
        ' hdnActiveInactive carries the project_contact id; afterwards inactive members list after
        ' active ones.
        c.PostBack(fields:=Fields("hdnActiveInactive", members(0).ToString()), button:="btniInactive")
        Assert.Equal({"Member1 " & t & "|Active", "Member0 " & t & "|Inactive"}, rows("gridContact").Select(Function(r) r.Split("|"c)(0) & "|" & r.Split("|"c).Last()).ToArray())
        ' Several ids are joined with "^" in one post.
        c.PostBack(fields:=Fields("hdnActiveInactive", members(0).ToString() & "^" & members(1).ToString()), button:="btnActive")
        Assert.Equal(2, CInt(SiteData.Scalar("SELECT SUM(is_active) FROM project_contact WHERE project_id = @p0", p)))

        ' A folder removed since the tree was shown: the choice fails openly, the folder chosen before stays.
        SiteData.Exec("DELETE FROM document WHERE document_id = @p0", photos)
        Assert.ThrowsAny(Of Exception)(Sub() chooseFolder("Photos"))
        ' The stored folder is still the root chosen before the failed choice.
        Assert.Equal(root, SiteData.Scalar("SELECT photo_folder_id FROM project_misc WHERE project_id = @p0", p))
    End Sub

End Class
