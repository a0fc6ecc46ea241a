Imports System.Web.UI
Imports ArchiOffice

''' <summary>
''' The domain classes against the test database, in a signed-in session (AppSession): the slip
''' list's bulk updates, invoice generation, saved chart filters as the dashboard reads them back,
''' completing a to-do, and the small row updates. Each test makes its own rows.
''' </summary>
Public Class DomainTests

    Private Const Complete As String = "../AO_Images/slip_complete.png"
    Private Const Approved As String = "../AO_Images/slip_approved.png"
    Private Const Billed As String = "../AO_Images/slip_billed.png"
    Private Const Draft As String = "../AO_Images/slip_draft.png"
    Private Const Incomplete As String = "../AO_Images/slip_incomplete.png"
    ' The conditions the slip list (TEList) passes with its updates.
    Private Const ToBill As String = " (upper(completion_image) like '%SLIP_COMPLETE%' or upper(completion_image) like '%APPROVED%'  or upper(completion_image) like '%DRAFT%')"
    Private Const Open As String = " (upper(completion_image)  like '%COMPLETE%' or upper(completion_image)  like '%APPROVED%' or upper(completion_image)  like '%HOLD%' )  "

#Region "Rows"

    Private Shared Function NewProject(ByVal s As AppSession, Optional ByVal contactId As Object = Nothing) As Guid
        Dim id As Guid = Guid.NewGuid()
        s.Exec("INSERT INTO project (project_id, project_number, project_name, status, contact_id, ol_client_id) VALUES (@p0, @p1, @p2, 'Active', @p3, 1)",
               id, "P-" & id.ToString("N").Substring(0, 6), "Project " & id.ToString("N").Substring(0, 6), contactId)
        Return id
    End Function

    Private Shared Function NewSlip(ByVal s As AppSession, ByVal projectId As Guid, Optional ByVal expense As Boolean = False, Optional ByVal image As String = Complete,
                                    Optional ByVal hours As Double = 2, Optional ByVal total As Double = 200, Optional ByVal charge As Integer = 1,
                                    Optional ByVal invoiceId As Object = Nothing, Optional ByVal phaseId As Object = Nothing, Optional ByVal taskId As Object = Nothing,
                                    Optional ByVal slipDate As Date = Nothing, Optional ByVal approvedDate As Object = Nothing, Optional ByVal empReimb As Integer = 0) As Guid
        Dim id As Guid = Guid.NewGuid()
        s.Exec("INSERT INTO time_expense (time_expense_id, slip_date, project_id, user_id, hours, bill_rate, cost_rate, total, slip_type_id, charge_status_id, completion_image, clc_completion_image, " &
               "invoice_id, phase_id, task_id, approved_date, flag_reimbursable, flag_employee_reimbursable, flag_employee_paid_out, flag_markup, ol_client_id) " &
               "VALUES (@p0, @p1, @p2, @p3, @p4, 100, 40, @p5, @p6, @p7, @p8, @p8, @p9, @p10, @p11, @p12, 1, @p13, 0, 0, 1)",
               id, If(slipDate = Nothing, Date.Today, slipDate), projectId, s.UserId, If(expense, CObj(Nothing), hours), total, If(expense, 2, 1), charge, image,
               invoiceId, phaseId, taskId, approvedDate, empReimb)
        Return id
    End Function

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

    ''' <summary>The slip list's update of the listed slips, as TEList calls it (its list in Session("SLISPIDLIST")).</summary>
    Private Shared Function Update(ByVal s As AppSession, ByVal slips As Guid(), ByVal type As Time_Expense.UpdateType, ByVal value As Time_Expense.UpdateParamValue,
                                   ByVal condition As String, Optional ByVal statement As Boolean = False) As Boolean
        s.Session("SLISPIDLIST") = String.Join(",", Array.ConvertAll(slips, Function(g) "'" & g.ToString() & "'"))
        Return Time_Expense.gf_Update(New Page(), type, value, condition, statement)
    End Function

#End Region

    <Fact>
    Public Sub Update_ApproveBillUnbillUnapprove()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s), q As Guid = NewProject(s)
            Dim inv As Guid = NewInvoice(s, p, "T-" & Guid.NewGuid().ToString("N").Substring(0, 6))
            Dim a As Guid = NewSlip(s, p), b As Guid = NewSlip(s, q), c As Guid = NewSlip(s, p, image:=Incomplete)

            Assert.True(Update(s, {a, b, c}, Time_Expense.UpdateType.APPROVE, Nothing, " upper(completion_image) like '%SLIP_COMPLETE%'"))
            Assert.Equal(Approved, Slip(s, a)("completion_image"))
            Assert.Equal(Approved, Slip(s, b)("clc_completion_image"))
            Assert.False(IsDBNull(Slip(s, a)("approved_date")))
            Assert.Equal(Incomplete, Slip(s, c)("completion_image"))

            Assert.True(Update(s, {b}, Time_Expense.UpdateType.UNAPPROVE, Nothing, " upper(completion_image) like '%SLIP_APPROVED%'"))
            Assert.Equal(Complete, Slip(s, b)("completion_image"))
            Assert.True(IsDBNull(Slip(s, b)("approved_date")))

            ' Onto the invoice: only the slip of the invoice's project that is ready to bill.
            Dim value As New Time_Expense.UpdateParamValue With {.NewID = inv}
            Assert.True(Update(s, {a, b, c}, Time_Expense.UpdateType.BILL, value, ToBill))
            Assert.Equal(inv, Slip(s, a)("invoice_id"))
            Assert.Equal(Billed, Slip(s, a)("completion_image"))
            Assert.Equal(Billed, Slip(s, a)("clc_completion_image"))
            Assert.True(IsDBNull(Slip(s, b)("invoice_id")))
            Assert.True(IsDBNull(Slip(s, c)("invoice_id")))
            Assert.Equal(s.UserId, Slip(s, a)("modified_by_id"))

            ' Off the invoice: back to approved (it was approved), and a complete one back to complete.
            Dim d As Guid = NewSlip(s, p, image:=Billed, invoiceId:=inv)
            Assert.True(Update(s, {a, d}, Time_Expense.UpdateType.UNBILL, Nothing, " upper(completion_image) like '%BILLED%'"))
            Assert.True(IsDBNull(Slip(s, a)("invoice_id")))
            Assert.Equal(Approved, Slip(s, a)("completion_image"))
            Assert.Equal(Complete, Slip(s, d)("completion_image"))
            Assert.False(Update(s, {}, Time_Expense.UpdateType.APPROVE, Nothing, ""))
        End Using
    End Sub

    <Fact>
    Public Sub Update_RatesAndChargeStatus()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s), inv As Guid = NewInvoice(s, p, "R-1")
            Dim t As Guid = NewSlip(s, p, hours:=3), e As Guid = NewSlip(s, p, expense:=True, total:=40), billedSlip As Guid = NewSlip(s, p, image:=Billed, invoiceId:=inv)
            Dim other As Guid = NewSlip(s, p)

            ' A typed bill rate: time slips only, total = hours * rate, a billed slip keeps its own.
            Assert.True(Update(s, {t, e, billedSlip}, Time_Expense.UpdateType.BILLRATE, New Time_Expense.UpdateParamValue With {.NewValue = "150"}, Open))
            Assert.Equal(150.0, CDbl(Slip(s, t)("bill_rate")))
            Assert.Equal(450.0, CDbl(Slip(s, t)("total")))
            Assert.Equal(40.0, CDbl(Slip(s, e)("total")))
            Assert.Equal(100.0, CDbl(Slip(s, billedSlip)("bill_rate")))

            ' No rate given (the list's link): the member's rate on the project.
            s.Exec("INSERT INTO project_member (project_member_id, project_id, user_id, bill_rate, ol_client_id) VALUES (newid(), @p0, @p1, 120, 1)", p, s.UserId)
            Assert.True(Update(s, {t}, Time_Expense.UpdateType.BILLRATE, Nothing, Open))
            Assert.Equal(120.0, CDbl(Slip(s, t)("bill_rate")))
            Assert.Equal(360.0, CDbl(Slip(s, t)("total")))

            ' The cost rate as the list sends it: its own statement, run on the listed slips only.
            Assert.True(Update(s, {t, e}, Time_Expense.UpdateType.COSTRATE, New Time_Expense.UpdateParamValue With {.NewValue = "55"}, "Update Time_Expense set Cost_Rate=55 Where 1=1 ", True))
            Assert.Equal(55.0, CDbl(Slip(s, t)("cost_rate")))
            Assert.Equal(55.0, CDbl(Slip(s, e)("cost_rate")))
            Assert.Equal(40.0, CDbl(Slip(s, other)("cost_rate")))
            Assert.True(Update(s, {t}, Time_Expense.UpdateType.COSTRATE, New Time_Expense.UpdateParamValue With {.NewValue = "61.5"}, ""))
            Assert.Equal(61.5, CDbl(Slip(s, t)("cost_rate")))

            Assert.True(Update(s, {t, e}, Time_Expense.UpdateType.CHARGESTATUS, New Time_Expense.UpdateParamValue With {.NewValue = "0"}, Open))
            Assert.Equal(0, CInt(Slip(s, t)("charge_status_id")))
            Assert.Equal(0, CInt(Slip(s, e)("charge_status_id")))
            Assert.False(Update(s, {t}, Time_Expense.UpdateType.CHARGESTATUS, New Time_Expense.UpdateParamValue With {.NewValue = "7"}, Open))
            Assert.False(Update(s, {t}, Time_Expense.UpdateType.CHARGESTATUS, Nothing, Open))
            ' Only an UPDATE of time_expense runs as the caller's statement.
            Assert.False(Update(s, {t}, Time_Expense.UpdateType.COSTRATE, Nothing, "DELETE FROM time_expense WHERE 1=1", True))
            Assert.Equal(1, CInt(s.Scalar("SELECT COUNT(*) FROM time_expense WHERE time_expense_id = @p0", other)))
        End Using
    End Sub

    <Fact>
    Public Sub Update_PhaseJobCodeAndProject()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s), q As Guid = NewProject(s), inv As Guid = NewInvoice(s, p, "PH-1")
            Dim ph1 As Guid = Guid.NewGuid(), ph2 As Guid = Guid.NewGuid(), phQ As Guid = Guid.NewGuid(), task As Guid = Guid.NewGuid(), jc As Guid = Guid.NewGuid()
            s.Exec("INSERT INTO project_phase (project_phase_id, project_id, phase_name) VALUES (@p0, @p3, 'Design'), (@p1, @p3, 'Construction'), (@p2, @p4, 'Other')", ph1, ph2, phQ, p, q)
            s.Exec("INSERT INTO project_task (project_task_id, task, phase_id, ol_client_id) VALUES (@p0, 'Sketch', @p1, 1)", task, ph1)
            s.Exec("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_cap) VALUES (@p0, @p1, 'Drafting', 1)", jc, p)
            Dim a As Guid = NewSlip(s, p, phaseId:=ph1, taskId:=task), e As Guid = NewSlip(s, p, expense:=True, phaseId:=ph1)
            Dim billedSlip As Guid = NewSlip(s, p, image:=Billed, invoiceId:=inv, phaseId:=ph1)
            Dim filter As String = " (upper(completion_image) not like '%BILLED%' and upper(completion_image) not like '%DRAFT%' ) "

            Assert.True(Update(s, {a, billedSlip}, Time_Expense.UpdateType.PHASE, New Time_Expense.UpdateParamValue With {.NewPhaseID = ph2, .NewPhaseName = "Construction"}, filter))
            Assert.Equal(ph2, Slip(s, a)("phase_id"))
            Assert.Equal("Construction", Slip(s, a)("clc_display_phasename"))
            Assert.True(IsDBNull(Slip(s, a)("task_id")))
            Assert.Equal(ph1, Slip(s, billedSlip)("phase_id"))
            ' A phase of another project is not taken.
            Assert.False(Update(s, {a}, Time_Expense.UpdateType.PHASE, New Time_Expense.UpdateParamValue With {.NewPhaseID = phQ}, filter))

            ' A job code (its name looked up when none is given): time slips only.
            Assert.True(Update(s, {a, e}, Time_Expense.UpdateType.JOBCODE, New Time_Expense.UpdateParamValue With {.NewJobCodeID = jc}, filter))
            Assert.Equal(jc, Slip(s, a)("job_code_id"))
            Assert.Equal("Drafting", Slip(s, a)("clc_display_jobcodename"))
            Assert.True(IsDBNull(Slip(s, e)("job_code_id")))

            Assert.True(Update(s, {e}, Time_Expense.UpdateType.BOTHPHJB, New Time_Expense.UpdateParamValue With {.NewPhaseID = ph2, .NewJobCodeID = jc, .NewPhaseName = "Construction", .NewJobCodeName = "Drafting"}, filter))
            Assert.Equal(ph2, Slip(s, e)("phase_id"))

            Assert.True(Update(s, {a, billedSlip}, Time_Expense.UpdateType.PROJECT, New Time_Expense.UpdateParamValue With {.NewProjectID = q}, ""))
            Assert.Equal(q, Slip(s, a)("project_id"))
            Assert.True(IsDBNull(Slip(s, a)("phase_id")))
            Assert.True(IsDBNull(Slip(s, a)("clc_display_phasename")))
            Assert.Equal(p, Slip(s, billedSlip)("project_id"))
        End Using
    End Sub

    <Fact>
    Public Sub Update_ExpenseFlags()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s)
            Dim e As Guid = NewSlip(s, p, expense:=True), t As Guid = NewSlip(s, p)
            ' As the slip list sends them: its own statements.
            Assert.True(Update(s, {e, t}, Time_Expense.UpdateType.REIMBURSABLE, Nothing, "Update Time_Expense set flag_reimbursable=0 Where slip_type_id=2 and " & Open, True))
            Assert.Equal(0, CInt(Slip(s, e)("flag_reimbursable")))
            Assert.Equal(1, CInt(Slip(s, t)("flag_reimbursable")))
            ' Paid out only what is reimbursable to the employee: nothing here.
            Assert.False(Update(s, {e}, Time_Expense.UpdateType.EMP_PAIDOUT, Nothing, "Update Time_Expense set flag_employee_paid_out=1 Where slip_type_id=2  and flag_employee_reimbursable=1 and " & Open, True))
            Assert.Equal(0, CInt(Slip(s, e)("flag_employee_paid_out")))

            ' Each flag type's own rule, in order: the column and the value it leaves on the expense slip.
            Dim cases As Object(,) = {
                {Time_Expense.UpdateType.NONREIMBURSABLE, "flag_reimbursable", 1}, {Time_Expense.UpdateType.REIMBURSABLE, "flag_reimbursable", 0},
                {Time_Expense.UpdateType.EMP_REIMBURSABLE, "flag_employee_reimbursable", 1}, {Time_Expense.UpdateType.EMP_PAIDOUT, "flag_employee_paid_out", 1},
                {Time_Expense.UpdateType.EMP_NOTPAIDOUT, "flag_employee_paid_out", 0}, {Time_Expense.UpdateType.EMP_PAIDOUT, "flag_employee_paid_out", 1},
                {Time_Expense.UpdateType.EMP_NONRREIMBURSABLE, "flag_employee_reimbursable", 0}, {Time_Expense.UpdateType.APPLYMARKUP, "flag_markup", 1},
                {Time_Expense.UpdateType.REMOVEMARKUP, "flag_markup", 0}}
            For i As Integer = 0 To cases.GetUpperBound(0)
                Assert.True(Update(s, {e, t}, CType(cases(i, 0), Time_Expense.UpdateType), Nothing, Open), cases(i, 0).ToString())
                Assert.Equal(CInt(cases(i, 2)), CInt(Slip(s, e)(CStr(cases(i, 1)))))
            Next
            ' Not reimbursable to the employee: paid out cleared with it; time slips untouched.
            Assert.Equal(0, CInt(Slip(s, e)("flag_employee_paid_out")))
            Assert.Equal(0, CInt(Slip(s, t)("flag_markup")))
            Assert.False(Update(s, {t}, Time_Expense.UpdateType.APPLYMARKUP, Nothing, Open))
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateSlip_AndTheListsOfTheUpdates()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s), inv As Guid = NewInvoice(s, p, "D-1")
            Dim original As Guid = NewSlip(s, p, hours:=1.5, total:=150, image:=Billed, invoiceId:=inv, approvedDate:=Date.Today)

            ' As the slip list duplicates a slip: its detail row into a new slip, off the invoice.
            Dim copy As New Time_Expense()
            TypeHelper.gf_FillObjectProperties(copy, Time_Expense.gf_GetTimeExpenseDetail(original).Rows(0))
            Assert.Equal("D-1", copy.clc_invoice_number)
            copy.time_expense_id = Guid.NewGuid()
            copy.completion_image = copy.completion_image.Replace("slip_billed.png", "slip_complete.png")
            copy.clc_completion_image = Nothing
            copy.invoice_id = New Guid
            Assert.True(copy.CreateUpdateTimeExpense(False, True))
            Dim row As DataRow = Slip(s, copy.time_expense_id)
            Assert.Equal(1.5, CDbl(row("hours")))
            Assert.Equal(150.0, CDbl(row("total")))
            Assert.Equal(p, row("project_id"))
            Assert.Equal(Complete, row("clc_completion_image"))
            Assert.True(IsDBNull(row("invoice_id")))
            Assert.True(IsDBNull(row("phase_id")))
            Assert.False(copy.CreateUpdateTimeExpense(False, True))
            copy.description = "changed"
            Assert.True(copy.CreateUpdateTimeExpense(True, False))
            Assert.Equal("changed", Slip(s, copy.time_expense_id)("description"))

            ' The listed slips' ids as the list's print reads them ("TEID IN (...)").
            Dim listed As New DataTable
            listed.Columns.Add("time_expense_id", GetType(Guid))
            listed.Rows.Add(original)
            listed.Rows.Add(copy.time_expense_id)
            Time_Expense.gf_SetSessionSlipsID(New Page(), listed, "time_expense_id", False, Nothing, Nothing)
            Assert.Equal("'" & original.ToString() & "','" & copy.time_expense_id.ToString() & "'", s.Session("slipsNavigationID"))
            Time_Expense.gf_SetSessionSlipsID(New Page(), listed.Clone(), "time_expense_id", False, Nothing, Nothing)
            Assert.Equal("'" & Guid.Empty.ToString() & "'", s.Session("slipsNavigationID"))

            Dim invoices As DataTable = Time_Expense.gf_GetProjectInvoicesForTEUpdate(p)
            Assert.Equal(inv, invoices.Rows(0)("Invoice_id"))
            Assert.StartsWith("D-1 - ", CStr(invoices.Rows(0)("InvoiceDtl")))
            Assert.Contains(Time_Expense.gf_GetProjectForTEUpdate().Rows.Cast(Of DataRow)(), Function(r) p.Equals(r("project_id")))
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
            Dim a As Guid = NewSlip(s, p, total:=200, slipDate:=day), b As Guid = NewSlip(s, p, expense:=True, image:=Approved, total:=40.5, slipDate:=day)
            Dim noCharge As Guid = NewSlip(s, p, charge:=0, total:=99, slipDate:=day), unfinished As Guid = NewSlip(s, p, image:=Incomplete, total:=77, slipDate:=day)
            Dim older As Guid = NewSlip(s, p, total:=10, slipDate:=day.AddMonths(-2))

            Assert.True(Invoice.gf_GenerateInvoice(p.ToString(), New Page(), Date.Today, day.AddDays(-1), day.AddDays(1), False))
            Dim inv As DataRow = Rows(s, "SELECT * FROM invoice WHERE project_id = @p0", p)(0)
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

    <Fact>
    Public Sub ChartFilters_SavedAsTheDashboardReadsThem()
        Using s As New AppSession()
            Const chart As String = "281cd783-2a42-4f31-adab-7f29cc6c61ca"
            Dim principal As Guid = Guid.NewGuid()
            Dim filters As New ChartFilters With {
                .chart_filter_id = Guid.NewGuid(), .user_id = s.UserId, .chart_id = New Guid(chart), .formName = "Dashboard",
                .datefrom = AOCulture.gf_ConvertToSystemDate(New Date(2013, 3, 1)), .dateto = AOCulture.gf_ConvertToSystemDate(New Date(2013, 5, 31)),
                .filterRange = "Custom", .employee = principal.ToString() & "," & s.UserId.ToString(), .departments = "Design,Interiors",
                .flagExcludeCurMonth = 1, .flagActiveProjects = 0, .reimbStatus = 2, .chargeStatus = 1, .ol_client_id = 1}
            Assert.True(filters.saveChartFilters(s.UserId.ToString(), chart))

            ' The dashboard's loader (fp_LoadFilterData): its query and the columns it reads.
            Dim loaderSql As String = "SELECT * FROM ChartFilters where user_id = '" + s.Session("gs_user_id").ToString.Replace("'", "''") + "' AND  form_name='Dashboard' AND  chart_id = '" + chart + "'"
            Dim dt As DataTable = mdlData.gf_GetDataTable2(s.Session("cnGlobal"), loaderSql)
            Assert.Equal(1, dt.Rows.Count)
            Dim row As DataRow = dt.Rows(0)
            Assert.Equal("Custom", row.Item("filter_range") & "")
            Assert.Equal(New Date(2013, 3, 1), CDate(row.Item("dateFrom")))
            Assert.Equal(New Date(2013, 5, 31), CDate(row.Item("dateTo")))
            Assert.Equal("1", row.Item("flagExcludeCurMonth") & "")
            Assert.Equal({principal.ToString(), s.UserId.ToString()}, (row.Item("userfilter") & "").Split(","c))
            Assert.Equal(2, (row.Item("departmentfilter") & "").Split(","c).Length)
            Assert.Equal("0", row.Item("flagActiveProjects") & "")
            Assert.Equal("1", row.Item("ChargeStatus") & "")
            Assert.Equal("2", row.Item("reimbStatus") & "")

            ' Saving again replaces the user's row for the chart; no dates read as "".
            Dim cleared As New ChartFilters With {.chart_filter_id = Guid.NewGuid(), .user_id = s.UserId, .chart_id = New Guid(chart), .formName = "Dashboard",
                                                  .datefrom = Nothing, .dateto = Nothing, .filterRange = "-None-", .employee = "", .departments = "", .reimbStatus = 0, .chargeStatus = -1, .ol_client_id = 1}
            Assert.True(cleared.saveChartFilters(s.UserId.ToString(), chart))
            dt = mdlData.gf_GetDataTable2(s.Session("cnGlobal"), loaderSql)
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal("-None-", dt.Rows(0).Item("filter_range") & "")
            Assert.Equal("", dt.Rows(0).Item("dateFrom") & "")
            Assert.Equal("", dt.Rows(0).Item("userfilter") & "")
            Assert.Equal("-1", dt.Rows(0).Item("ChargeStatus") & "")
            Assert.False(cleared.saveChartFilters("not a user", chart))
        End Using
    End Sub

    <Fact>
    Public Sub SaveRecord_CompletesAToDo()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s)
            Dim toDo As Guid = New Guid("00000002-0000-0000-0000-000000000000")
            Dim id As Integer = CInt(s.Scalar("INSERT INTO event (ol_client_id, name, event_date, event_type_id, project_id, flag_progress_done) VALUES (1, 'Call back', @p0, @p1, @p2, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", Date.Today, toDo, p))

            ' As the dashboard's fp_CompleteTask fills it from the to-do row "id,number,name,project".
            Dim task As New clsEvents With {.flag_progress_done = 1, .clc_eventstatus = "Done", .ProjectNumber = "P-7", .ProjectName = "Library&amp;Archive", .ProjectID = p, .Event_Type_ID = toDo}
            Assert.True(task.SaveRecord(" " & id, ""))
            Dim row As DataRow = Rows(s, "SELECT * FROM event WHERE event_id = @p0", id)(0)
            Assert.Equal(1, CInt(row("flag_progress_done")))
            Assert.Equal("Done", row("clc_eventstatus"))
            Assert.Equal(Date.Today, CDate(row("progress_done_date")))
            Assert.Equal("P-7", row("clc_project_number"))
            Assert.Equal("Library&Archive", row("clc_project_name"))
            Assert.Equal("To Do", row("event_type"))
            Assert.Equal(s.UserId, row("modified_by_id"))
            Assert.False(New clsEvents With {.flag_progress_done = 1}.SaveRecord("-1", ""))

            ' The event list's deletes run on the request's own connection until it is closed.
            Dim cn As SqlClient.SqlConnection = clsEvents.Connection()
            Assert.Same(cn, clsEvents.Connection())
            Assert.Equal(1, mdlData.gf_ExecuteQuery(clsEvents.Connection(), "delete from event where event_id=" & id))
            clsEvents.CloseConnection(Nothing)
            Assert.Equal(ConnectionState.Closed, cn.State)
        End Using
    End Sub

    <Fact>
    Public Sub ProjectGeneral_ServicesGridSources()
        Using s As New AppSession()
            Dim p As Guid = NewProject(s), parent As Guid = Guid.NewGuid(), child As Guid = Guid.NewGuid()
            s.Exec("INSERT INTO project_phase (project_phase_id, project_id, parent_id, phase_name, sort_order) VALUES (@p0, @p2, NULL, 'Design', 1), (@p1, @p2, @p0, 'Schematic', 1), (newid(), @p2, NULL, 'Bidding', 2)", parent, child, p)
            s.Exec("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_cap) VALUES (newid(), @p0, 'Site visits', 0), (newid(), @p0, 'Drafting', 1)", p)
            s.Session("pid") = p.ToString()
            Dim pageObject As New ProjectGeneral()

            Dim top As DataView = pageObject.ff_GridSource(True, "")
            Assert.Equal({"Design", "Bidding"}, top.Cast(Of DataRowView)().Select(Function(r) CStr(r("phase_name"))).ToArray())
            Assert.Equal("1", top(0)("node_has_children") & "")
            Assert.Equal("0", top(1)("node_has_children") & "")
            ' The page's own filter for a row's children.
            Dim children As DataView = pageObject.ff_GridSource(True, "parent_id = '" & top(0)("project_phase_id").ToString & "'")
            Assert.Equal("Schematic", children(0)("phase_name"))
            Assert.Equal(child, New Guid(children(0)("project_phase_id").ToString()))

            Dim additional As DataView = pageObject.ff_GridSource(False, "")
            Assert.Equal(1, additional.Count)
            Assert.Equal("Site visits", additional(0)("job_code_name"))
            Assert.Equal(0, pageObject.ff_GridSource(False, "parent_id = '" & additional(0)("project_job_code_id").ToString & "'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub RowUpdates_FirmSettingsPhotoUseAndTeam()
        Using s As New AppSession()
            Dim firm As DataRow = Rows(s, "SELECT id, eff_control_hrs, eff_threshold FROM ol_client WHERE ol_client_id = 1")(0)
            Try
                Assert.True(New ol_client With {.eff_control_hrs = 38.5, .eff_threshold = 0.8}.Update_ol_Client(CType(firm("id"), Guid)))
                Assert.Equal(38.5, CDbl(s.Scalar("SELECT eff_control_hrs FROM ol_client WHERE id = @p0", firm("id"))))
                ' Cleared hours (UsersQuickView lists the column): NULL.
                Assert.True(New ol_client With {.ParamList = New ArrayList From {"eff_control_hrs"}, .eff_threshold = 0}.Update_ol_Client(CType(firm("id"), Guid)))
                Assert.True(IsDBNull(s.Scalar("SELECT eff_control_hrs FROM ol_client WHERE id = @p0", firm("id"))))
                Assert.Equal(0.0, CDbl(s.Scalar("SELECT eff_threshold FROM ol_client WHERE id = @p0", firm("id"))))
            Finally
                s.Exec("UPDATE ol_client SET eff_control_hrs = @p1, eff_threshold = @p2 WHERE id = @p0", firm("id"), firm("eff_control_hrs"), firm("eff_threshold"))
            End Try

            Dim doc As Guid = Guid.NewGuid()
            s.Exec("INSERT INTO document (document_id, title, flag_use) VALUES (@p0, 'Photo', 1)", doc)
            Assert.True(New Document With {.document_id = doc, .flag_use = 0}.Update_document(doc))
            Assert.Equal(0, CInt(s.Scalar("SELECT flag_use FROM document WHERE document_id = @p0", doc)))

            Dim member As Guid = Guid.NewGuid()
            s.Exec("INSERT INTO project_contact (project_contact_id, project_id, contact_id, ol_client_id, is_active) VALUES (@p0, @p1, @p2, 1, 1)", member, NewProject(s), Guid.NewGuid())
            Assert.True(New project_contact With {.project_contact_id = member, .is_active = 0}.Update_project_contact(member))
            Assert.Equal(0, CInt(s.Scalar("SELECT is_active FROM project_contact WHERE project_contact_id = @p0", member)))
            Assert.False(New project_contact With {.is_active = 1}.Update_project_contact(Guid.NewGuid()))
        End Using
    End Sub

End Class
