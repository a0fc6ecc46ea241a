Imports ArchiOffice
Imports ElriTec

''' <summary>The data classes' jobs against the test database (AppSession).</summary>
Public Class DataClassTests

    ''' <summary>
    ''' A fixed timestamp for create_date and modify_date, so the loaded value can be compared for
    ''' exact equality after the round trip.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2013, 12, 2)

    ''' <summary>
    ''' Inserts a bare contact row for client 1 straight through the session, without the Contact
    ''' class. Tests use it when they only need an existing contact id to hang related rows on.
    ''' </summary>
    Private Shared Function NewContact(ByVal s As AppSession) As Guid
        Dim id As Guid = Guid.NewGuid()
        s.Exec("INSERT INTO contact (contact_id, contact_name, ol_client_id) VALUES (@p0, 'Test Contact', 1)", id)
        Return id
    End Function

    ''' <summary>
    ''' Round trip through the Contact class. Newcontact builds the object, Create writes it and
    ''' Getcontact reads it back. Update saves a changed field, and Delete removes the contact
    ''' together with its sync rows.
    ''' </summary>
    <Fact>
    Public Sub Contact_CreateLoadUpdateDelete()
        Using s As New AppSession
            Dim id As Guid = Guid.NewGuid()
            Dim c As Contact = Contact.Newcontact(id)
            c.contact_name = "Ann Lee" : c.ol_client_id = 1 : c.clc_flag_active = 1 : c.clc_account_balance = 12.5
            c.create_date = Day : c.modify_date = Day
            c.Create()
            Dim loaded As Contact = Contact.Getcontact(id)
            Assert.Equal("Ann Lee", loaded.contact_name)
            Assert.Equal(1.0, loaded.clc_flag_active)
            Assert.Equal(12.5, loaded.clc_account_balance)
            Assert.Equal(Day, loaded.create_date)
            loaded.job_title = "Architect"
            loaded.Update()
            Assert.Equal("Architect", Contact.Getcontact(id).job_title)

            ' Delete logs the users' sync ids before it clears their sync rows.
            s.Exec("INSERT INTO user_sync_contact (user_sync_contact_id, contact_id, user_id, sync_id_outlook, sync_id_entourage, sync_id_apple) VALUES (newid(), @p0, @p1, 'o1', 'e1', 'a1')", id, s.UserId)
            ' Delete returns an empty string when it went ahead. A non-empty string is the refusal
            ' message, as the next test shows.
            Assert.Equal("", Contact.Delete(id))
            ' Once the row is gone, Getcontact throws ApplicationException rather than returning
            ' Nothing.
            Assert.Throws(Of ApplicationException)(Function() Contact.Getcontact(id))
            ' The Outlook sync id of the removed user_sync_contact row must be recorded for this
            ' contact and user. The following line checks that the sync rows themselves are gone.
            Assert.Equal("o1", s.Scalar("SELECT sync_id_outlook FROM sync_deleted_items WHERE contact_id = @p0 AND user_id = @p1 AND item_type = 'Contact'", id, s.UserId))
            Assert.Equal(0, CInt(s.Scalar("SELECT COUNT(*) FROM user_sync_contact WHERE contact_id = @p0", id)))
        End Using
    End Sub

    ''' <summary>
    ''' Delete must refuse while dependent rows reference the contact, and must leave the contact
    ''' row in place.
    ''' </summary>
    <Fact>
    Public Sub Contact_DeleteIsRefusedWhileRecordsPointAtIt()
        Using s As New AppSession
            Dim id As Guid = NewContact(s)
            ' With no dependents, CheckRecordsForContact returns an empty string, the same value
            ' Delete returns on success.
            Assert.Equal("", Contact.CheckRecordsForContact(id))
            s.Exec("INSERT INTO invoice (invoice_id, contact_id, ol_client_id, invoice_amount) VALUES (newid(), @p0, 1, 10)", id)
            ' A single invoice is enough to block the delete, and the message names the kind of
            ' record found.
            Assert.Contains("contributed Invoices", Contact.Delete(id))
            ' The refusal leaves the contact row in place: the count is still 1.
            Assert.Equal(1, CInt(s.Scalar("SELECT COUNT(*) FROM contact WHERE contact_id = @p0", id)))
            ' The checks stop at the first kind found: documents come before invoices.
            s.Exec("INSERT INTO document_contact (document_contact_id, document_id, contact_id, ol_client_id) VALUES (newid(), newid(), @p0, 1)", id)
            ' Both a document link and an invoice now exist, and the message names documents.
            Assert.Contains("contributed Documents", Contact.CheckRecordsForContact(id))
            ' A contact whose user is assigned a task of the client.
            Dim userContact As Guid = NewContact(s), userId As Guid = Guid.NewGuid(), taskId As Guid = Guid.NewGuid()
            ' The task is reached through the user row linked to this contact and then
            ' project_task_user. No task row refers to the contact directly.
            s.Exec("INSERT INTO user_table (user_id, contact_id, ol_client_id) VALUES (@p0, @p1, 1)", userId, userContact)
            s.Exec("INSERT INTO project_task (project_task_id, ol_client_id) VALUES (@p0, 1)", taskId)
            s.Exec("INSERT INTO project_task_user (project_task_user_id, task_id, user_id, ol_client_id) VALUES (newid(), @p0, @p1, 1)", taskId, userId)
            Assert.Contains("contributed Tasks", Contact.Delete(userContact))
        End Using
    End Sub

    ''' <summary>
    ''' gf_BillingColor recomputes a contact's balance as billed minus paid and stores it with a
    ''' colour. Red 1200 − 1000 = 200 → red; green 500 − 500 = 0 → green; yellow 0 − 50 = −50 →
    ''' yellow. So a positive balance gives red, zero gives green and negative gives yellow.
    ''' </summary>
    <Fact>
    Public Sub Contact_BillingColourFollowsTheBalance()
        Using s As New AppSession
            Dim red As Guid = NewContact(s), green As Guid = NewContact(s), yellow As Guid = NewContact(s)
            ' bill inserts an invoice remitted three days ago, and pay inserts a payment dated
            ' yesterday, so both lie before today.
            Dim bill = Sub(c As Guid, amount As Double) s.Exec("INSERT INTO invoice (invoice_id, contact_id, ol_client_id, invoice_amount, remit_date) VALUES (newid(), @p0, 1, @p1, @p2)", c, amount, Date.Today.AddDays(-3))
            Dim pay = Sub(c As Guid, amount As Double) s.Exec("INSERT INTO transaction_table (trans_id, contact_id, ol_client_id, amount, transaction_date) VALUES (newid(), @p0, 1, @p1, @p2)", c, amount, Date.Today.AddDays(-1))
            bill(red, 1200) : pay(red, 1000)
            bill(green, 500) : pay(green, 500)
            pay(yellow, 50)
            For Each c As Guid In {red, green, yellow}
                ' For an existing contact id passed as a string, the function returns a value that
                ' converts to True.
                Assert.True(CBool(Contact.gf_BillingColor(c.ToString())))
            Next
            ' Reads the stored colour and balance back as "colour|balance", so each case needs one
            ' assertion.
            Dim read = Function(c As Guid) s.Scalar("SELECT clc_flag_billing FROM contact WHERE contact_id = @p0", c) & "|" & s.Scalar("SELECT clc_account_balance FROM contact WHERE contact_id = @p0", c)
            Assert.Equal("red|200", read(red))
            Assert.Equal("green|0", read(green))
            Assert.Equal("yellow|-50", read(yellow))
            ' A string that is not a contact id gives False rather than an exception.
            Assert.False(CBool(Contact.gf_BillingColor("not a contact id")))
            ' A culture whose decimal separator is a comma keeps the cents.
            Dim cents As Guid = NewContact(s), culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            bill(cents, 100.75)
            ' Under de-DE, 100.75 is written "100,75". The stored balance must still come out as
            ' 100.75.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                Assert.True(CBool(Contact.gf_BillingColor(cents.ToString())))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            ' An invoice with no payment gives a positive balance of 100.75, so the colour is red.
            Assert.Equal("red|100.75", read(cents))
        End Using
    End Sub

    ''' <summary>
    ''' gf_ContactTotalPaid sums a contact's transaction items. Payment 100 + Overpayment 50 −
    ''' Refund 20 + Credit 10 + Retainer 30 flagged as paid from retainer = 170. The Retainer item
    ''' of 99 without the flag is not counted.
    ''' </summary>
    <Fact>
    Public Sub Contact_TotalPaidCountsPaymentsCreditsAndRetainer()
        Using s As New AppSession
            Dim full As Guid = NewContact(s), overRefunded As Guid = NewContact(s)
            ' Writes one transaction header, carrying the retainer flag, and one item of the given
            ' type and amount under it.
            Dim item = Sub(c As Guid, type As String, amount As Double, fromRetainer As Integer)
                           Dim t As Guid = Guid.NewGuid()
                           s.Exec("INSERT INTO transaction_table (trans_id, contact_id, ol_client_id, flag_payment_from_retainer) VALUES (@p0, @p1, 1, @p2)", t, c, fromRetainer)
                           s.Exec("INSERT INTO transaction_items (trans_item_id, trans_id, trans_type, amount, ol_client_id) VALUES (newid(), @p0, @p1, @p2, 1)", t, type, amount)
                       End Sub
            item(full, "Payment", 100, 0) : item(full, "Overpayment", 50, 0) : item(full, "Refund", 20, 0)
            item(full, "Credit", 10, 0) : item(full, "Retainer", 30, 1) : item(full, "Retainer", 99, 0)
            ' Refunds above the overpayments are left out.
            item(overRefunded, "Overpayment", 10, 0) : item(overRefunded, "Refund", 30, 0)
            Assert.Equal(170D, Contact.gf_ContactTotalPaid(full, 1))
            ' The refund of 30 exceeds the overpayment of 10, so only the overpayment counts:
            ' total 10.
            Assert.Equal(10D, Contact.gf_ContactTotalPaid(overRefunded, 1))
            ' A contact with no transactions totals 0.
            Assert.Equal(0D, Contact.gf_ContactTotalPaid(NewContact(s), 1))
        End Using
    End Sub

    ''' <summary>
    ''' InsertCheckBoxDetails and UpdateCheckBoxDetails write the contact_checkbox row keyed by
    ''' contact_check_box_id from the object's properties.
    ''' </summary>
    <Fact>
    Public Sub Contact_CheckBoxProceduresWriteTheRow()
        Using s As New AppSession
            Dim c As New Contact With {.contact_id = Guid.NewGuid(), .contact_check_box_id = Guid.NewGuid(), .vl_values_id = Guid.NewGuid(), .is_selected = 1, .is_visible = 1, .sort_order = 3, .ol_client_id = 1}
            c.InsertCheckBoxDetails()
            ' Builds "is_selected|sort_order|vl_values_id" in SQL and upper-cases it. SQL Server
            ' renders a uniqueidentifier cast to varchar in upper case, while Guid.ToString gives
            ' lower case.
            Dim read = Function() s.Scalar("SELECT CAST(is_selected AS varchar(5)) + '|' + CAST(sort_order AS varchar(5)) + '|' + CAST(vl_values_id AS varchar(40)) FROM contact_checkbox WHERE contact_check_box_id = @p0", c.contact_check_box_id).ToString().ToUpperInvariant()
            Assert.Equal(("1|3|" & c.vl_values_id.ToString()).ToUpperInvariant(), read())
            c.is_selected = 0 : c.sort_order = 5
            ' Update rewrites the same row, so both changed values must show.
            c.UpdateCheckBoxDetails()
            Assert.Equal(("0|5|" & c.vl_values_id.ToString()).ToUpperInvariant(), read())
        End Using
    End Sub

    ''' <summary>
    ''' Address round trip: insert, load through the id constructor, change the city, then delete by
    ''' contact and tab.
    ''' </summary>
    <Fact>
    Public Sub Address_InsertLoadUpdateDelete()
        Using s As New AppSession
            Dim contactId As Guid = Guid.NewGuid()
            Dim a As New ContactAddressdetails()
            a.address_id = Guid.NewGuid() : a.contact_id = contactId : a.tab_number = 1 : a.ol_client_id = 1
            a.city = "Oslo" : a.billing_flag = 1 : a.create_date = Day : a.modify_date = Day
            a.InsertAddressDetails()
            ' The constructor taking an address id loads that row. For an id with no row it throws
            ' ApplicationException, as the last assertion shows.
            Dim loaded As New ContactAddressdetails(a.address_id)
            Assert.Equal("Oslo", loaded.city)
            Assert.Equal(1, loaded.billing_flag)
            Assert.Equal(contactId, loaded.contact_id)
            loaded.city = "Bergen"
            loaded.UpdateAddressDetails()
            Assert.Equal("Bergen", New ContactAddressdetails(a.address_id).city)
            ' DeleteAddressDetails is keyed by contact id and tab number, not by the loaded
            ' object's address id.
            loaded.DeleteAddressDetails(contactId, 1)
            Assert.Equal(0, CInt(s.Scalar("SELECT COUNT(*) FROM address WHERE contact_id = @p0", contactId)))
            Assert.Throws(Of ApplicationException)(Function() New ContactAddressdetails(a.address_id))
        End Using
    End Sub

    ''' <summary>
    ''' Each flag update makes the given tab the only one flagged for that contact, leaving other
    ''' contacts alone.
    ''' </summary>
    <Fact>
    Public Sub Address_FlagsAreExclusivePerContact()
        Using s As New AppSession
            Dim contactId As Guid = Guid.NewGuid(), other As Guid = Guid.NewGuid()
            ' Two contacts, each with tabs 1 and 2 and every flag set. This lets the test see that
            ' clearing stays within one contact.
            For Each c As Guid In {contactId, other}
                For tab As Integer = 1 To 2
                    s.Exec("INSERT INTO address (address_id, contact_id, tab_number, billing_flag, mailing_flag, directory_flag, sync_flag) VALUES (newid(), @p0, @p1, 1, 1, 1, 1)", c, tab)
                Next
            Next
            Dim a As New ContactAddressdetails()
            ' Arguments are contact id, tab number and flag value. Each call returns a value that
            ' converts to True here.
            Assert.True(CBool(a.Update_AddressBillingFlag(contactId, 2, 1)))
            Assert.True(CBool(a.Update_AddressMailingFlag(contactId, 2, 1)))
            Assert.True(CBool(a.Update_AddressDirectoryFlag(contactId, 2, 1)))
            Assert.True(CBool(a.Update_AddressSyncFlag(contactId, 2, 1)))
            For Each flag As String In {"billing_flag", "mailing_flag", "directory_flag", "sync_flag"}
                Dim sql As String = "SELECT " & flag & " FROM address WHERE contact_id = @p0 AND tab_number = @p1"
                ' Tab 1 of the same contact is cleared, tab 2 keeps 1, and the other contact's tab
                ' 1 is untouched.
                Assert.Equal(0, CInt(s.Scalar(sql, contactId, 1)))
                Assert.Equal(1, CInt(s.Scalar(sql, contactId, 2)))
                Assert.Equal(1, CInt(s.Scalar(sql, other, 1)))
            Next
            ' Flag 0 leaves the contact without a billing tab.
            a.Update_AddressBillingFlag(contactId, 2, 0)
            ' Clearing tab 2 does not set tab 1 back, so the contact's billing flags sum to 0.
            Assert.Equal(0, CInt(s.Scalar("SELECT SUM(billing_flag) FROM address WHERE contact_id = @p0", contactId)))
        End Using
    End Sub

    ''' <summary>
    ''' Miscellaneous details round trip, keyed by contacts_misc_id.
    ''' </summary>
    <Fact>
    Public Sub ContactMisc_InsertLoadUpdateDelete()
        Using s As New AppSession
            Dim m As New ContactMiscellaneousDetails With {.contacts_misc_id = Guid.NewGuid(), .contact_id = Guid.NewGuid(), .field_name = "Birthday", .field_value = "May 1", .sort_order = 2, .ol_client_id = 1}
            m.InsertMiscellaneousDetails()
            Dim loaded As New ContactMiscellaneousDetails(m.contacts_misc_id)
            Assert.Equal("May 1", loaded.field_value)
            Assert.Equal(2, loaded.sort_order)
            ' More updates than the connection pool holds.
            For i As Integer = 1 To 100
                ' Each pass must give back its connection for the loop to finish. The value read
                ' afterwards is the last one written.
                loaded.field_value = "June " & i
                loaded.UpdateMiscellaneousDetails()
            Next
            Assert.Equal("June 100", New ContactMiscellaneousDetails(m.contacts_misc_id).field_value)
            ' Deletes by id; loading that id afterwards throws ApplicationException.
            loaded.DeleteMiscellaneousDetails(m.contacts_misc_id)
            Assert.Throws(Of ApplicationException)(Function() New ContactMiscellaneousDetails(m.contacts_misc_id))
        End Using
    End Sub

    ''' <summary>
    ''' Project member insert, update and delete, keyed either by member id or by project and user.
    ''' </summary>
    <Fact>
    Public Sub ProjectMember_InsertUpdateDelete()
        Using s As New AppSession
            Dim projectId As Guid = Guid.NewGuid(), memberId As Guid = Guid.NewGuid()
            Dim m As New Project_member With {.project_member_id = memberId, .project_id = projectId, .user_id = s.UserId, .bill_rate = 95.5, .member_role = "Lead", .ol_client_id = 1}
            Assert.True(m.Insert_project_member())
            ' gf_GetMemberDetail returns the member rows for a user and project as a DataTable.
            Dim detail As DataTable = Project_member.gf_GetMemberDetail(s.UserId, projectId)
            Assert.Equal(95.5, CDbl(detail.Rows(0)("bill_rate")))
            ' Updates carry only the fields set on the object. The role written here survives the
            ' next update, which sets only bill_rate, as the "120|Partner" check shows.
            Assert.True(New Project_member With {.member_role = "Partner"}.Update_project_member(memberId))
            ' By project and user, with sort_order left unset.
            Assert.True(New Project_member With {.bill_rate = 120}.Update_project_member(projectId, s.UserId))
            detail = Project_member.gf_GetMemberDetail(s.UserId, projectId)
            Assert.Equal("120|Partner", detail.Rows(0)("bill_rate") & "|" & detail.Rows(0)("member_role"))
            ' An update that matches no row returns False, whichever key is used.
            Assert.False(New Project_member().Update_project_member(Guid.NewGuid()))
            Assert.False(New Project_member().Update_project_member(projectId, Guid.NewGuid()))
            ' Deleting by project and user removes the row, so the following delete by member id
            ' finds nothing and returns False.
            Assert.True(m.Delete_project_member(projectId, s.UserId))
            Assert.False(m.Delete_project_member(memberId))
            Assert.Equal(0, Project_member.gf_GetMemberDetail(s.UserId, projectId).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' project_address insert, update and delete by project_address_id. Each call returns whether
    ''' it changed a row.
    ''' </summary>
    <Fact>
    Public Sub ProjectAddress_InsertUpdateDelete()
        Using s As New AppSession
            Dim id As Guid = Guid.NewGuid()
            Dim a As New project_address With {.project_address_id = id, .project_id = Guid.NewGuid(), .ol_client_id = 1, .project_city = "Oslo"}
            Assert.True(a.Insert_project_address())
            ' A second insert with the same id returns False rather than throwing.
            Assert.False(a.Insert_project_address())
            Dim u As New project_address With {.project_city = "Bergen", .project_zip = "5003"}
            ' A separate object holding only city and zip updates the row named by the id
            ' argument.
            Assert.True(u.Update_project_address(id))
            Assert.False(u.Update_project_address(Guid.NewGuid()))
            Assert.Equal("Bergen|5003", s.Scalar("SELECT project_city + '|' + project_zip FROM project_address WHERE project_address_id = @p0", id))
            Assert.True(u.Delete_project_address(id))
            ' Deleting an id that is already gone returns False.
            Assert.False(u.Delete_project_address(id))
        End Using
    End Sub

    ''' <summary>
    ''' Awards, publications, misc rows and custom fields each return True when a call changed a
    ''' row, and False when an update matched none.
    ''' </summary>
    <Fact>
    Public Sub ProjectDetails_InsertUpdateDelete()
        Using s As New AppSession
            ' One id serves the award, publication and misc rows. Each sits in its own table and
            ' is deleted before the next is inserted.
            Dim projectId As Guid = Guid.NewGuid(), id As Guid = Guid.NewGuid()
            Dim award As New project_award With {.project_award_id = id, .project_id = projectId, .name = "Gold", .award_year = 2012, .ol_client_id = 1}
            Assert.True(award.Insert_project_award())
            ' award_year 0 is written rather than skipped, so the row reads "Silver|0".
            Assert.True(New project_award With {.name = "Silver", .award_year = 0}.Update_project_award(id))
            Assert.Equal("Silver|0", s.Scalar("SELECT name + '|' + CAST(award_year AS varchar(9)) FROM project_award WHERE project_award_id = @p0", id))
            Assert.False(New project_award().Update_project_award(Guid.NewGuid()))
            Assert.True(award.Delete_project_award(id))

            Dim pub As New project_publication With {.project_publication_id = id, .project_id = projectId, .title = "Review", .publication_year = 2013}
            Assert.True(pub.Insert_project_publication())
            Assert.True(New project_publication With {.title = "Journal", .author = ""}.Update_project_publication(id))
            Assert.Equal("Journal", s.Scalar("SELECT title FROM project_publication WHERE project_publication_id = @p0", id))
            Assert.True(pub.Delete_project_publication(id))

            Dim misc As New project_misc With {.project_misc_id = id, .project_id = projectId, .construction_cost = 1000, .misc = "m"}
            Assert.True(misc.Insert_project_misc())
            ' Only construction_cost is set, so misc keeps "m" and the row reads "2500|m".
            Assert.True(New project_misc With {.construction_cost = 2500}.Update_project_misc(id))
            Assert.Equal("2500|m", s.Scalar("SELECT CAST(construction_cost AS varchar(20)) + '|' + misc FROM project_misc WHERE project_misc_id = @p0", id))
            Assert.True(misc.Delete_project_misc(id))

            Dim fieldId As Guid = Guid.NewGuid()
            Dim field As New project_custom_field With {.project_id = projectId, .pref_project_custom_field_id = fieldId, .field_value = "A", .ol_client_id = 1}
            Assert.True(field.Insert_project_custom_field())
            ' The custom field update is keyed by project and field id. A blank object sets
            ' field_value to an empty string.
            Assert.True(New project_custom_field().Update_project_custom_field(projectId, fieldId))
            Assert.Equal("", s.Scalar("SELECT field_value FROM project_custom_field WHERE project_id = @p0", projectId))
            Assert.False(New project_custom_field().Update_project_custom_field(projectId, Guid.NewGuid()))
            ' Deleting by project id removes all of the project's custom field rows, leaving a
            ' count of 0.
            Assert.True(field.Delete_project_custom_field(projectId))
            Assert.Equal(0, CInt(s.Scalar("SELECT COUNT(*) FROM project_custom_field WHERE project_id = @p0", projectId)))
        End Using
    End Sub

    ''' <summary>
    ''' Report insert, update and delete, the name and id look-ups, and printing a missing report.
    ''' </summary>
    <Fact>
    Public Sub Report_InsertUpdateDelete_AndTheLookUpsByNameAndId()
        Using s As New AppSession
            ' The name carries the id, so GetReportID(name) can match only this row.
            Dim id As Guid = Guid.NewGuid(), name As String = "Report " & id.ToString("N")
            Dim r As New report With {.report_id = id, .name = name, .title = "My title", .flag_system = 0, .IsCustom = 0, .ol_client_id = 1}
            Assert.True(r.Insert_report())
            ' GetReportID maps a name to an id, and GetReportName maps an id string back to the
            ' name.
            Assert.Equal(id, report.GetReportID(name))
            Assert.Equal(name, report.GetReportName(id.ToString()))
            ' A custom report of the user's goes by its title.
            Assert.True(New report With {.IsCustom = 1}.Update_report(id))
            ' After IsCustom is set to 1, GetReportName returns the title instead of the name.
            Assert.Equal("My title", report.GetReportName(id.ToString()))
            Assert.False(New report().Update_report(Guid.NewGuid()))
            Assert.True(r.Delete_report(id))
            Assert.False(r.Delete_report(id))
            ' A name with no row gives Guid.Empty.
            Assert.Equal(Guid.Empty, report.GetReportID(name))
            ' Printing a report that has no row says so.
            Assert.Equal("Selected Report/Invoice Template does not exist.", report.PrintReport(name, 0, Nothing, Nothing, Nothing, Nothing, False))
        End Using
    End Sub

    ''' <summary>
    ''' In EXPORT mode, Load_report writes the DataView's rows to a CSV file named after the report
    ''' file and the user id.
    ''' </summary>
    <Fact>
    Public Sub Report_ExportWritesTheSelectedRowsAsCsv()
        Using s As New AppSession
            Dim rows As New DataTable()
            rows.Columns.Add("INVID")
            rows.Rows.Add("a,b")
            Dim r As New report With {.ReportPath = "Reports/Invoice List.rpt", .sViewOption = "EXPORT", .dsViewReport = New DataView(rows)}
            r.Load_report("", 0, Nothing, Nothing, False, Nothing)
            ' Maps the report path on the server, appends "_" plus the user id and ".csv", and
            ' swaps the Reports folder for ReportExport.
            Dim file As String = s.Context.Server.MapPath("Reports/Invoice List_" & s.UserId.ToString() & ".csv").Replace("\Reports\", "\ReportExport\")
            ' The header is the column name, a value containing a comma is wrapped in double
            ' quotes, and each line ends in CRLF.
            Assert.Equal("INVID" & vbCrLf & """a,b""" & vbCrLf, IO.File.ReadAllText(file))
            ' Removes the export so a rerun starts without it.
            IO.File.Delete(file)
        End Using
    End Sub

    ''' <summary>
    ''' ApplySchemaPatches reads ol_client.minor_version and runs the patches from there up to 85.
    ''' It returns True when it ran any and False when the database was already current.
    ''' </summary>
    <Fact>
    Public Sub SchemaPatches_BringAnOlderDatabaseUpToThisBuild()
        Using s As New AppSession
            ' Two rows for the patches to act on: a slip whose task_id is Guid.Empty, and a
            ' checkbox whose is_selected is NULL.
            Dim zeroTask As Object = Guid.Empty, slipId As Guid = Guid.NewGuid(), boxId As Guid = Guid.NewGuid()
            s.Exec("INSERT INTO time_expense (time_expense_id, task_id) VALUES (@p0, @p1)", slipId, zeroTask)
            s.Exec("INSERT INTO contact_checkbox (contact_check_box_id, is_selected) VALUES (@p0, NULL)", boxId)
            Dim version = Function() CInt(s.Scalar("SELECT minor_version FROM ol_client"))

            ' Version 1 (the DPA database) skips the patches of 33 and 38.
            s.Exec("UPDATE ol_client SET minor_version = 1")
            ' From version 1 the run ends at 85. The NULL is_selected becomes 0, but task_id stays
            ' Guid.Empty because the patch of 33 is skipped.
            Assert.True(DeployDatabaseChanges.ApplySchemaPatches())
            Assert.Equal(85, version())
            Assert.Equal(Guid.Empty, s.Scalar("SELECT task_id FROM time_expense WHERE time_expense_id = @p0", slipId))
            Assert.Equal(0, CInt(s.Scalar("SELECT is_selected FROM contact_checkbox WHERE contact_check_box_id = @p0", boxId)))

            s.Exec("UPDATE ol_client SET minor_version = 30")
            ' Removes the system reports so the run from 30 must put them back.
            s.Exec("DELETE FROM report WHERE flag_system = 1")
            Assert.True(DeployDatabaseChanges.ApplySchemaPatches())
            Assert.Equal(85, version())
            ' Starting from 30, the patch of 33 runs and turns the Guid.Empty task_id into NULL.
            Assert.Equal(DBNull.Value, s.Scalar("SELECT task_id FROM time_expense WHERE time_expense_id = @p0", slipId))
            Assert.True(CInt(s.Scalar("SELECT COUNT(*) FROM report WHERE flag_system = 1")) > 0)
            ' A current database is left alone.
            Assert.False(DeployDatabaseChanges.ApplySchemaPatches())

            ' A failed patch reaches the caller, and the version stays at its last checkpoint: here a
            ' leftover TEMP table stops the patch of 57.
            s.Exec("UPDATE ol_client SET minor_version = 53")
            s.Exec("CREATE TABLE TEMP (invoice_id uniqueidentifier)")
            Assert.ThrowsAny(Of Exception)(Function() DeployDatabaseChanges.ApplySchemaPatches())
            Assert.Equal(53, version())
            ' Dropping the leftover table lets the later runs pass the patch of 57.
            s.Exec("DROP TABLE TEMP")
            ' A system report kept as custom under a master report's id stops the reload of the
            ' system reports, which the next start then repeats.
            Dim kept As New Guid("00000122-0000-0000-0000-000000000000")
            s.Exec("UPDATE ol_client SET minor_version = 80")
            s.Exec("UPDATE report SET IsCustom = 1 WHERE report_id = @p0", kept)
            Assert.ThrowsAny(Of Exception)(Function() DeployDatabaseChanges.ApplySchemaPatches())
            ' The failed run from 80 leaves the version at 80.
            Assert.Equal(80, version())
            ' With the conflicting row gone, the repeated run completes and reloads exactly four
            ' system reports.
            s.Exec("DELETE FROM report WHERE report_id = @p0", kept)
            Assert.True(DeployDatabaseChanges.ApplySchemaPatches())
            Assert.Equal(4, CInt(s.Scalar("SELECT COUNT(*) FROM report WHERE flag_system = 1")))
        End Using
    End Sub

    ''' <summary>
    ''' fp_InsertMissingParent is private and Shared, so the test calls it by reflection. It passes
    ''' the parent phase id, invoice id and project id as strings, in that order.
    ''' </summary>
    <Fact>
    Public Sub SchemaPatches_AMissingParentLineItemTakesTheSumOfItsChildren()
        Using s As New AppSession
            Dim parent As Guid = Guid.NewGuid(), child As Guid = Guid.NewGuid(), project As Guid = Guid.NewGuid(), inv As Guid = Guid.NewGuid()
            s.Exec("INSERT INTO project_phase (project_phase_id, project_id) VALUES (@p0, @p1)", parent, project)
            s.Exec("INSERT INTO project_phase (project_phase_id, project_id, parent_id) VALUES (@p0, @p1, @p2)", child, project, parent)
            ' Only the child phase has a line item on the invoice, for 250.
            s.Exec("INSERT INTO invoice_lineitems (invoice_lineitem_id, invoice_id, project_id, project_phase_id, amount) VALUES (newid(), @p0, @p1, @p2, 250)", inv, project, child)
            GetType(DeployDatabaseChanges).GetMethod("fp_InsertMissingParent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {parent.ToString(), inv.ToString(), project.ToString()})
            ' The parent line item that was added takes the sum of its children: one child at 250
            ' gives 250.
            Assert.Equal(250.0, CDbl(s.Scalar("SELECT amount FROM invoice_lineitems WHERE invoice_id = @p0 AND project_phase_id = @p1", inv, parent)))
        End Using
    End Sub

    ''' <summary>
    ''' Connection string look-ups through SQLNative and Connection.
    ''' </summary>
    <Fact>
    Public Sub Connection_LooksUpTheSiteConnection()
        ' SQLNative holds the configuration file's "ArchiOffice" entry, read once.
        Dim file As New Configuration.ExeConfigurationFileMap With {.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        ' Reads the test's own configuration file directly, to get the expected "ArchiOffice"
        ' string.
        Dim own As Configuration.Configuration = Configuration.ConfigurationManager.OpenMappedExeConfiguration(file, Configuration.ConfigurationUserLevel.None)
        Assert.Equal(own.ConnectionStrings.ConnectionStrings("ArchiOffice").ConnectionString, SQLNative.ConnectionString)
        ' Connection.ConnectionString gives the same string as SQLNative.
        Assert.Equal(SQLNative.ConnectionString, Connection.ConnectionString)
        ' By name and by provider, the look-ups read the configuration in force.
        Dim first As Configuration.ConnectionStringSettings = Configuration.ConfigurationManager.ConnectionStrings(0)
        Assert.Equal(first.ConnectionString, Connection.GetConnectionStringByName(first.Name))
        ' Setting a provider name makes ConnectionStringByProvider return the connection string of
        ' the matching entry, here entry 0.
        Connection.ConnectionStringByProvider = first.ProviderName
        Assert.Equal(first.ConnectionString, Connection.ConnectionStringByProvider)
        Connection.ConnectionStringByName = first.Name
        Assert.Equal(first.ConnectionString, Connection.ConnectionStringByName)
        ' An unknown name or provider gives Nothing rather than an exception.
        Assert.Null(Connection.GetConnectionStringByName("NoSuchEntry"))
        Connection.ConnectionStringByProvider = "No.Such.Provider"
        Assert.Null(Connection.ConnectionStringByProvider)
    End Sub

End Class
