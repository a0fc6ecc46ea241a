Imports System.Web.UI
Imports ArchiOffice

''' <summary>
''' The domain classes against the test database, in a signed-in session (AppSession): invoice
''' generation, and the slip update's refusal of a statement that is no update. Each test makes its
''' own rows.
''' </summary>
Public Class DomainTests

    ''' <summary>
    ''' Image paths stored in completion_image mark a slip's state. The tests compare against them
    ''' to see how invoicing changed a slip.
    ''' </summary>
    Private Const Complete As String = "../AO_Images/slip_complete.png"
    Private Const Approved As String = "../AO_Images/slip_approved.png"
    Private Const Billed As String = "../AO_Images/slip_billed.png"
    Private Const Draft As String = "../AO_Images/slip_draft.png"
    Private Const Incomplete As String = "../AO_Images/slip_incomplete.png"

#Region "Rows"

    ''' <summary>
    ''' Inserts an Active project for client 1, with number and name built from the first six hex
    ''' digits of its id. contactId, when given, becomes the project's contact.
    ''' </summary>
    Private Shared Function NewProject(ByVal s As AppSession, Optional ByVal contactId As Object = Nothing) As Guid
        Dim id As Guid = Guid.NewGuid()
        s.Exec("INSERT INTO project (project_id, project_number, project_name, status, contact_id, ol_client_id) VALUES (@p0, @p1, @p2, 'Active', @p3, 1)",
               id, "P-" & id.ToString("N").Substring(0, 6), "Project " & id.ToString("N").Substring(0, 6), contactId)
        Return id
    End Function

    ''' <summary>
    ''' Inserts a slip with bill rate 100 and cost rate 40. A time slip gets 2 hours and slip type
    ''' 1; an expense gets no hours and type 2. The image goes into both completion columns, and the
    ''' date defaults to today.
    ''' </summary>
    Private Shared Function NewSlip(ByVal s As AppSession, ByVal projectId As Guid, Optional ByVal expense As Boolean = False, Optional ByVal image As String = Complete,
                                    Optional ByVal total As Double = 200, Optional ByVal charge As Integer = 1, Optional ByVal slipDate As Date = Nothing) As Guid
        Dim id As Guid = Guid.NewGuid()
        s.Exec("INSERT INTO time_expense (time_expense_id, slip_date, project_id, user_id, hours, bill_rate, cost_rate, total, slip_type_id, charge_status_id, completion_image, clc_completion_image, ol_client_id) " &
               "VALUES (@p0, @p1, @p2, @p3, @p4, 100, 40, @p5, @p6, @p7, @p8, @p8, 1)",
               id, If(slipDate = Nothing, Date.Today, slipDate), projectId, s.UserId, If(expense, CObj(Nothing), 2), total, If(expense, 2, 1), charge, image)
        Return id
    End Function

    ''' <summary>
    ''' Inserts a finalized, fully paid invoice of 100. The invoice test uses it to set the firm's
    ''' highest invoice number.
    ''' </summary>
    Private Shared Function NewInvoice(ByVal s As AppSession, ByVal projectId As Guid, ByVal number As String) As Guid
        Dim id As Guid = Guid.NewGuid()
        s.Exec("INSERT INTO invoice (invoice_id, invoice_number, invoice_date, project_id, ol_client_id, invoice_amount, invoice_paid, invoice_remaining, flag_finalized) VALUES (@p0, @p1, @p2, @p3, 1, 100, 100, 0, 1)",
               id, number, Date.Today, projectId)
        Return id
    End Function

    Private Shared Function Slip(ByVal s As AppSession, ByVal id As Guid) As DataRow
        Return Rows(s, "SELECT * FROM time_expense WHERE time_expense_id = @p0", id)(0)
    End Function

    Private Shared Function Rows(ByVal s As AppSession, ByVal sql As String, ByVal ParamArray args() As Object) As DataRowCollection
        Using cmd As New SqlClient.SqlCommand(sql, s.Connection), da As New SqlClient.SqlDataAdapter(cmd)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt.Rows
        End Using
    End Function

#End Region

    ''' <summary>
    ''' gf_Update must refuse a statement that is not an UPDATE. Given a DELETE of every slip, it
    ''' returns False and both slips remain.
    ''' </summary>
    <Fact>
    Public Sub Update_RunsOnlyAnUpdateStatementOfTheCaller()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s)
            Dim listed As Guid = NewSlip(s, p)
            NewSlip(s, p)
            ' SLISPIDLIST holds a quoted id list of the slips to act on. Only one of the two slips
            ' is listed.
            s.Session("SLISPIDLIST") = "'" & listed.ToString() & "'"
            Assert.False(Time_Expense.gf_Update(New Page(), Time_Expense.UpdateType.COSTRATE, Nothing, "DELETE FROM time_expense WHERE 1=1", True))
            Assert.Equal(2, CInt(s.Scalar("SELECT COUNT(*) FROM time_expense WHERE project_id = @p0", p)))
        End Using
    End Sub

    <Fact>
    Public Sub GenerateInvoice_BillsTheUnbilledChargeableSlips()
        Using s As New AppSession()
            Dim contact As Guid = Guid.NewGuid()
            s.Exec("INSERT INTO contact (contact_id, contact_name, ol_client_id) VALUES (@p0, 'Client', 1)", contact)
            Dim p As Guid = NewProject(s, contact)
            s.Exec("INSERT INTO project_bill (project_bill_id, project_id, ol_client_id, invoice_title, invoice_method) VALUES (newid(), @p0, 1, 'Services', 'Hourly Rate')", p)
            ' The firm's highest number so far (higher than any another test makes).
            Dim highest As Long = 900000000000000000L + New Random().Next(1000000)
            NewInvoice(s, NewProject(s), "INV-" & highest)
            Dim day As Date = Date.Today.AddDays(-3)
            ' a (200) and b (40.5) should be billed, 240.5 in all. noCharge has charge status 0,
            ' unfinished is incomplete, and older falls outside the date range.
            Dim a As Guid = NewSlip(s, p, total:=200, slipDate:=day), b As Guid = NewSlip(s, p, expense:=True, image:=Approved, total:=40.5, slipDate:=day)
            Dim noCharge As Guid = NewSlip(s, p, charge:=0, total:=99, slipDate:=day), unfinished As Guid = NewSlip(s, p, image:=Incomplete, total:=77, slipDate:=day)
            Dim older As Guid = NewSlip(s, p, total:=10, slipDate:=day.AddMonths(-2))

            ' Arguments are the project id string, a page, the invoice date, the range start and
            ' end, and the draft flag; False gives a finalized invoice.
            Assert.True(Invoice.gf_GenerateInvoice(p.ToString(), New Page(), Date.Today, day.AddDays(-1), day.AddDays(1), False))
            Dim inv As DataRow = Rows(s, "SELECT * FROM invoice WHERE project_id = @p0", p)(0)
            ' The number keeps the INV- prefix and takes the highest number plus one.
            Assert.Equal("INV-" & (highest + 1), inv("invoice_number"))
            Assert.Equal(Date.Today, CDate(inv("invoice_date")))
            Assert.Equal(contact, inv("contact_id"))
            Assert.Equal(240.5, CDbl(inv("invoice_amount")))
            Assert.Equal(240.5, CDbl(inv("invoice_remaining")))
            Assert.Equal(0.0, CDbl(inv("invoice_paid")))
            Assert.Equal(1, CInt(inv("flag_finalized")))
            Assert.Equal("Services", inv("invoice_title"))
            Assert.Equal("Hourly Rate", inv("invoice_method"))
            For Each billedSlip As Guid In {a, b}
                Assert.Equal(inv("invoice_id"), Slip(s, billedSlip)("invoice_id"))
                Assert.Equal(Billed, Slip(s, billedSlip)("completion_image"))
            Next
            For Each kept As Guid In {noCharge, unfinished, older}
                Assert.True(IsDBNull(Slip(s, kept)("invoice_id")))
            Next
            Assert.Equal(p, Invoice.gf_GetInvoiceDetail(CType(inv("invoice_id"), Guid)).project_id)
            ' The new invoice has 240.5 remaining, so the contact now has an unpaid invoice.
            Assert.True(Invoice.gf_CheckForUnpaidInvoicesForContact(contact))

            ' Without dates the older slip goes too, here onto a draft.
            Assert.True(Invoice.gf_GenerateInvoice(p.ToString(), New Page(), Date.Today, Date.MinValue, Date.MinValue, True))
            Dim draftInv As DataRow = Rows(s, "SELECT * FROM invoice WHERE project_id = @p0 AND flag_finalized = 0", p)(0)
            Assert.Equal("INV-" & (highest + 2), draftInv("invoice_number"))
            Assert.Equal(10.0, CDbl(draftInv("invoice_amount")))
            Assert.Equal(Draft, Slip(s, older)("completion_image"))
            ' Nothing left to bill, and no such project: no invoice.
            Assert.False(Invoice.gf_GenerateInvoice(p.ToString(), New Page(), Date.Today, Date.MinValue, Date.MinValue, False))
            Assert.False(Invoice.gf_GenerateInvoice(Guid.NewGuid().ToString(), New Page(), Date.Today, Date.MinValue, Date.MinValue, False))
            Assert.Equal(2, CInt(s.Scalar("SELECT COUNT(*) FROM invoice WHERE project_id = @p0", p)))
        End Using
    End Sub

End Class
