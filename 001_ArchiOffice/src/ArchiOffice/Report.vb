Imports System.IO
Imports System.Web.HttpContext
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient

Namespace ArchiOffice
Partial Public Class report
  ''' <summary>
  ''' Row source for non-invoice templates; Load_report binds it as the document's data source
  ''' before any selection or formula text is applied.
  ''' </summary>
  Private _dsViewReport As DataView
  ''' <summary>
  ''' The Crystal document built by the latest Load_report call; every call replaces it with a new
  ''' instance, and the same object is also stored in session keys for later requests.
  ''' </summary>
  Private _rptDoc_view_report As ReportDocument
  ''' <summary>
  ''' Application-relative template path. Load_report maps it with Server.MapPath to check that it
  ''' exists, to load it and to work out the ReportExport folder and export file name.
  ''' </summary>
  Private _ReportPath As String
  ''' <summary>
  ''' Written unquoted into the SHOWDETAIL formula, so the template receives the Boolean text True
  ''' or False.
  ''' </summary>
  Private _Type As Boolean
  ''' <summary>
  ''' Wrapped in double quotes and written into the SHOWTOTALS formula as a Crystal string literal.
  ''' </summary>
  Private _Totals As String
  Private _ShowHideAdditional As Boolean
  ''' <summary>
  ''' This group field and the five after it each feed one formula in Load_report, quoted as a
  ''' string literal: EMPLOYEEORROLE, SERVICETYPE, PROJECTNAMEORNO, SHOWPHASE, SHOWJOBCODE and
  ''' SHOWEXPENSETYPE.
  ''' </summary>
  Private _EmployeeORRoleGroup As String
  Private _ServiceTypeGroup As String
  Private _ProjectNameORNumberGroup As String
  Private _PhaseGroup As String
  Private _JobCodeGroup As String
  Private _ExpenseTypeGroup As String
  ''' <summary>
  ''' Written unquoted into the EMPPAGEBREAK formula as True or False, the same way Type feeds
  ''' SHOWDETAIL.
  ''' </summary>
  Private _PageBreak As Boolean
  ''' <summary>
  ''' Chooses what Load_report does at its end. PDF, RTF and EXPORT write a per-user file under
  ''' ReportExport. Any other value, such as VIEWER set by PrintReport, only leaves the document in
  ''' session. The backing field is declared with the table-column fields further down.
  ''' </summary>
  Public Property sViewOption() As String
    Get
      Return _sViewOption
    End Get
    Set(ByVal Value As String)
      _sViewOption = Value
    End Set
  End Property
  ''' <summary>
  ''' Bound to the template only when Load_report runs with pIsInvoice False. Invoice templates read
  ''' their tables through the database logon instead.
  ''' </summary>
  Public Property dsViewReport() As DataView
    Get
      Return _dsViewReport
    End Get
    Set(ByVal Value As DataView)
      _dsViewReport = Value
    End Set
  End Property
  Public Property Type() As Boolean
    Get
      Return _Type
    End Get
    Set(ByVal Value As Boolean)
      _Type = Value
    End Set
  End Property
  Public Property PageBreak() As Boolean
    Get
      Return _PageBreak
    End Get
    Set(ByVal Value As Boolean)
      _PageBreak = Value
    End Set
  End Property
  Public Property Totals() As String
    Get
      Return _Totals
    End Get
    Set(ByVal Value As String)
      _Totals = Value
    End Set
  End Property
  ''' <summary>
  ''' Must contain a Reports folder segment once mapped, because Load_report cuts the physical path
  ''' at the first \Reports\ to find the sibling ReportExport folder.
  ''' </summary>
  Public Property ReportPath() As String
    Get
      Return _ReportPath
    End Get
    Set(ByVal Value As String)
      _ReportPath = Value
    End Set
  End Property
  Public Property ShowHideAdditional() As Boolean
    Get
      Return _ShowHideAdditional
    End Get
    Set(ByVal Value As Boolean)
      _ShowHideAdditional = Value
    End Set
  End Property
  ''' <summary>
  ''' Exposes the document Load_report creates. A value set here before the call does not survive,
  ''' because Load_report assigns a new ReportDocument to the backing field before loading.
  ''' </summary>
  Public Property RptDoc_view_report() As ReportDocument
    Get
      Return _rptDoc_view_report
    End Get
    Set(ByVal Value As ReportDocument)
      _rptDoc_view_report = Value
    End Set
  End Property
  ''' <summary>
  ''' Copied verbatim between double quotes into the EMPLOYEEORROLE formula, so the text must match
  ''' whatever the template's formulas compare it with.
  ''' </summary>
  Public Property EmployeeORRoleGroup() As String
    Get
      Return _EmployeeORRoleGroup
    End Get
    Set(ByVal Value As String)
      _EmployeeORRoleGroup = Value
    End Set
  End Property
  Public Property ServiceTypeGroup() As String
    Get
      Return _ServiceTypeGroup
    End Get
    Set(ByVal Value As String)
      _ServiceTypeGroup = Value
    End Set
  End Property
  Public Property ProjectNameORNumberGroup() As String
    Get
      Return _ProjectNameORNumberGroup
    End Get
    Set(ByVal Value As String)
      _ProjectNameORNumberGroup = Value
    End Set
  End Property
  Public Property PhaseGroup() As String
    Get
      Return _PhaseGroup
    End Get
    Set(ByVal Value As String)
      _PhaseGroup = Value
    End Set
  End Property
  Public Property JobCodeGroup() As String
    Get
      Return _JobCodeGroup
    End Get
    Set(ByVal Value As String)
      _JobCodeGroup = Value
    End Set
  End Property
  Public Property ExpenseTypeGroup() As String
    Get
      Return _ExpenseTypeGroup
    End Get
    Set(ByVal Value As String)
      _ExpenseTypeGroup = Value
    End Set
  End Property
  ''' <summary>
  ''' Loads a template, binds data and logon, applies selection and group formulas, sets paper size,
  ''' fills named formula fields and custom labels, then optionally exports to disk. It returns
  ''' False when the template file is missing and String.Empty otherwise. ls_SelectionFormula may
  ''' come back combined with the template's formula, and li_FormulaCount comes back as the
  ''' template's formula count.
  ''' </summary>
  Public Function Load_report(ByRef ls_SelectionFormula As String, ByRef li_FormulaCount As Short, ByRef ls_formulaName() As String, ByRef ls_formulaValue() As String, ByRef lb_AppendFormula As Boolean, ByVal ls_GroupBy As String, Optional ByVal pIsInvoice As Boolean = False, Optional ByRef pCurrentTableName As String = "", Optional ByRef pGroupSelection As String = "")

    Dim ls_ServerPath As String
    ' Keeps the physical template path in its own variable because the PDF, RTF and EXPORT
    ' branches at the end rewrite it into the per-user export file name, while later steps still
    ' call MapPath on ReportPath for the folder.
    ls_ServerPath = Current.Server.MapPath(ReportPath)

    Dim crtableLogoninfos As New TableLogOnInfos()
    Dim crtableLogoninfo As New TableLogOnInfo()
    Dim crConnectionInfo As New ConnectionInfo()
    Dim ls_FieldName As String = ""
    ' A new document on every call, so no formula or logon state carries over from a previous
    ' Load_report on the same instance.
    _rptDoc_view_report = New ReportDocument()
    Dim Path As New System.IO.FileInfo(Current.Server.MapPath(ReportPath))
    ' A missing template raises an alert, sets the session flag AbortTemplateLoad and returns
    ' False before anything is loaded or stored in session.
    If Path.Exists = False Then
      Alert.Show("Selected Report/Invoice Template does not exist.\nPlease make sure the file exists and then try again.")
      Current.Session("AbortTemplateLoad") = True
      Return False
    End If
    RptDoc_view_report.Load(Current.Server.MapPath(ReportPath))
    ' Non-invoice templates get their rows from the DataView. Invoice templates skip this and rely
    ' on the logon info applied to their tables below.
    If pIsInvoice = False Then
      _rptDoc_view_report.SetDataSource(dsViewReport)
      ' A template without tables only triggers an alert; loading carries on to the formulas and
      ' export steps.
      If _rptDoc_view_report.Database.Tables.Count = 0 Then
        Alert.Show("This Report cannot be previewed as it has no tables.")
      End If
    End If

    Dim crtableLogoninfos1 As New TableLogOnInfos()
    Dim crtableLogoninfo1 As New TableLogOnInfo()
    Dim crConnectionInfo1 As New ConnectionInfo()

    ' The one logon object applied below to main-report tables, in the invoice case or when a
    ' selection formula is given, and to every subreport table. Server and catalog come from the
    ' session.
    crtableLogoninfo1.ConnectionInfo.ServerName = Current.Session("gs_ServerName")
    crtableLogoninfo1.ConnectionInfo.DatabaseName = Current.Session("gs_InitialCatalog")
    If Current.Session("UseWinAuth") = 0 Then
      crtableLogoninfo1.ConnectionInfo.UserID = "admin"
      crtableLogoninfo1.ConnectionInfo.Password = "admin"
    Else
      crtableLogoninfo1.ConnectionInfo.UserID = Current.Session("gs_saUID")
      crtableLogoninfo1.ConnectionInfo.Password = Current.Session("gs_saPWD")
    End If
    crtableLogoninfo1.ConnectionInfo.UserID = Current.Session("gs_saUID")
    crtableLogoninfo1.ConnectionInfo.Password = Current.Session("gs_saPWD")

    ' For subreports

    Dim oSubRpt As ReportDocument
    Dim i As Integer

    ' Only a placeholder; inside the section walk it is overwritten by each subreport that is
    ' opened.
    oSubRpt = New ReportDocument
    Dim SectionIndex As Int32
    Dim ReportObjectIndex As Int32
    Dim Sectn As CrystalDecisions.CrystalReports.Engine.Section
    ' Invoice path: a non-empty caller formula wins. Otherwise the record selection is pinned to
    ' the session invoice number. For example, IR_InvNum 1042 gives
    ' {invoice.invoice_number}='1042'.
    If pIsInvoice Then
      If ls_SelectionFormula <> Nothing AndAlso ls_SelectionFormula <> String.Empty Then
        _rptDoc_view_report.RecordSelectionFormula = ls_SelectionFormula
      Else
        _rptDoc_view_report.RecordSelectionFormula = "{invoice.invoice_number}='" & Current.Session("IR_InvNum") & "'"
      End If
      ' Every main-report table gets the session logon, so the invoice template queries the
      ' session database directly.
      For i = 0 To _rptDoc_view_report.Database.Tables.Count - 1
        _rptDoc_view_report.Database.Tables(i).ApplyLogOnInfo(crtableLogoninfo1)
      Next
      ' The document is published under crReportDocument, with CalledFrom set to Invoices to tell
      ' the two paths apart.
      Current.Session("crReportDocument") = _rptDoc_view_report
      Current.Session("CalledFrom") = "Invoices"
    Else
      ' Report path: logon info and record selection are applied only when the caller passes a
      ' formula. With an empty formula the template keeps its own selection, and its tables get no
      ' logon here.
      Dim ls_ExistingFormula As String = ""
      Dim ls_NewFormula As String = ""
      If ls_SelectionFormula <> "" Then
        ' Append mode combines the caller's formula with the one saved in the template. The result
        ' is written back through the ByRef parameter, so the caller also sees the combined text.
        If lb_AppendFormula = True Then
          ls_NewFormula = ""
          ls_ExistingFormula = _rptDoc_view_report.DataDefinition.RecordSelectionFormula
          ls_ExistingFormula = Trim(ls_ExistingFormula) & ""
          If ls_ExistingFormula <> " " Then
            ls_NewFormula = ls_ExistingFormula & ""
            ' CR, LF and NUL characters are stripped so the template's formula can sit inside
            ' parentheses on one line after the caller's clause.
            ls_NewFormula = ls_NewFormula.Replace(vbLf, "")
            ls_NewFormula = ls_NewFormula.Replace(vbCr, "")
            ls_NewFormula = ls_NewFormula.Replace(Chr(0), "")
          End If
          If Not (Trim(ls_NewFormula) = "") And Not (Trim(ls_NewFormula) = Chr(0)) Then
            If Len(ls_SelectionFormula) > 0 Then
              ' Example: caller {p.active}=1 and template {p.type}='A' give {p.active}=1 AND
              ' ({p.type}='A' ). Only the template's part is parenthesised.
              ls_SelectionFormula = ls_SelectionFormula & " AND (" & ls_NewFormula & " )"
            Else
              ls_SelectionFormula = ls_NewFormula
            End If
          End If
        End If
        ' Logon is applied before the new selection formula is assigned, the same order the
        ' invoice branch uses.
        For i = 0 To _rptDoc_view_report.Database.Tables.Count - 1
          _rptDoc_view_report.Database.Tables(i).ApplyLogOnInfo(crtableLogoninfo1)
        Next
        _rptDoc_view_report.DataDefinition.RecordSelectionFormula = ls_SelectionFormula
      End If
      ' Both branches store the document under the same session key; only the CalledFrom tag
      ' differs.
      Current.Session("crReportDocument") = _rptDoc_view_report
      Current.Session("CalledFrom") = "Reports"
    End If
    ' The group selection is appended to the template's with a bare AND and no parentheses. For
    ' example, existing {@Total} > 0 plus {@Count} > 1 gives {@Total} > 0 AND {@Count} > 1. An
    ' empty pGroupSelection leaves the template's group formula unchanged.
    If pGroupSelection <> "" Then
      If _rptDoc_view_report.DataDefinition.GroupSelectionFormula <> "" Then
        _rptDoc_view_report.DataDefinition.GroupSelectionFormula = _rptDoc_view_report.DataDefinition.GroupSelectionFormula & " AND " & pGroupSelection
      Else
        _rptDoc_view_report.DataDefinition.GroupSelectionFormula = pGroupSelection
      End If
    End If
    ' Walks every object in every section to find subreports. Each subreport's tables take their
    ' own logon, and the main report's ApplyLogOnInfo calls above do not cover them.
    For SectionIndex = 0 To _rptDoc_view_report.ReportDefinition.Sections.Count - 1
      For ReportObjectIndex = 0 To _rptDoc_view_report.ReportDefinition.Sections(SectionIndex).ReportObjects.Count - 1
        Sectn = _rptDoc_view_report.ReportDefinition.Sections(SectionIndex)

        If Sectn.ReportObjects(ReportObjectIndex).Kind = ReportObjectKind.SubreportObject Then
          Dim sro As SubreportObject
          sro = CType(Sectn.ReportObjects(ReportObjectIndex), SubreportObject)
          ' Opens the embedded subreport by name so its Database.Tables can be reached; the
          ' returned document is scoped to this main report.
          oSubRpt = sro.OpenSubreport(sro.SubreportName)

          Dim tables As CrystalDecisions.CrystalReports.Engine.Tables = oSubRpt.Database.Tables
          For i = 0 To oSubRpt.Database.Tables.Count - 1
            oSubRpt.Database.Tables(i).ApplyLogOnInfo(crtableLogoninfo1)
          Next
        End If
        Sectn = Nothing
      Next
    Next
    ' Letter is only the initial value. The first row of preferences_printer.standard_paper
    ' replaces it, and only the exact text A4 leads to any change.
    Dim pagesize As String = "Letter"
    pagesize = gf_ExecuteQueryScalar("SELECT TOP 1 [standard_paper] FROM [preferences_printer]", Current.Session("cnGlobal"))
    If (pagesize = "A4") Then
      ' Once reached, this On Error Resume Next stays in force for the rest of the method, so
      ' later failing statements are skipped silently.
      On Error Resume Next
      ' Only Letter templates are converted. Templates already set to A4 or any other size keep
      ' their page setup and margins.
      If (_rptDoc_view_report.PrintOptions.PaperSize = PaperSize.PaperLetter) Then
        _rptDoc_view_report.PrintOptions.PaperSize = PaperSize.PaperA4
        Dim objMargins As New PageMargins
        If (_rptDoc_view_report.PrintOptions.PaperOrientation = PaperOrientation.Portrait) Then
          objMargins.bottomMargin = _rptDoc_view_report.PrintOptions.PageMargins.bottomMargin
          ' In portrait the side margins are halved and rounded by CInt with banker's rounding.
          ' For example, a left margin of 725 becomes CInt(362.5) = 362, and 720 becomes 360. Top
          ' and bottom stay as they are.
          objMargins.leftMargin = CInt(_rptDoc_view_report.PrintOptions.PageMargins.leftMargin / 2)
          objMargins.rightMargin = CInt(_rptDoc_view_report.PrintOptions.PageMargins.rightMargin / 2)
          objMargins.topMargin = _rptDoc_view_report.PrintOptions.PageMargins.topMargin
        Else
          objMargins.bottomMargin = _rptDoc_view_report.PrintOptions.PageMargins.bottomMargin
          ' In landscape the side margins are doubled instead, for example 360 becomes 720. Top
          ' and bottom are copied unchanged.
          objMargins.leftMargin = _rptDoc_view_report.PrintOptions.PageMargins.leftMargin * 2
          objMargins.rightMargin = _rptDoc_view_report.PrintOptions.PageMargins.rightMargin * 2
          objMargins.topMargin = _rptDoc_view_report.PrintOptions.PageMargins.topMargin
        End If
        ' The new margins take effect only through ApplyPageMargins. Assigning to the PageMargins
        ' values alone would not update the document.
        _rptDoc_view_report.PrintOptions.ApplyPageMargins(objMargins)
      End If
    End If

    ' Caller-supplied name/value pairs come first, matched by formula name. Both arrays need at
    ' least li_FormulaCount entries; a missing name or index fails only that statement, which On
    ' Error skips.
    If li_FormulaCount > 0 Then
      For i = 0 To (li_FormulaCount - 1)
        On Error Resume Next
        _rptDoc_view_report.DataDefinition.FormulaFields.Item(ls_formulaName(i)).Text = ls_formulaValue(i)
      Next i
    End If
    ' Suppresses errors from here to the end, including the label lookups, VerifyDatabase and the
    ' export, so a failure in any one of them leaves the rest running.
    On Error Resume Next
    ' The application culture is read once and reused by the SYMBOLPOSITION, SYMBOLCHAR,
    ' DECIMALCHAR and SEPARATORCHAR cases.
    Dim pAOCultureInfo As AOCulture = AOCulture.gf_GetAoCulture()
    Dim sOutput As String
    Dim ls_TAX1 As String
    Dim ls_TAX2 As String
    Dim FeeSummaryLabel As String
    Dim TotalInvoicedLabel As String
    Dim BudgetLabel As String
    Dim InvoicedAmountLabel As String
    Dim HoursLabel As String
    Dim FixedFeeLabel As String
    Dim TlmLabel As String
    Dim RemainingLabel As String
    Dim PreviouslyInvoicedLabel As String
    Dim CurrentInvoiceLabel As String
    Dim StipulatedLabel As String
    Dim AmountBilledLabel As String
    Dim ValueOfCompletedLabel As String
    Dim ContractAmtLabel As String
    Dim IndentLabel As String
    Dim PriorAmtLabel As String
    Dim CurrentAmtLabel As String
    Dim DateLabel As String
    Dim InvoiceLabel As String
    Dim ProjectNameLabel As String
    Dim ProjectNoLabel As String
    Dim InvoiceNoLabel As String
    Dim PleaseRemitByLabel As String
    Dim PaymentTermsLabel As String
    Dim ShowProjectBalanceLabel As String
    Dim DaysLabel As String
    Dim BillToLabel As String
    Dim ProjectDescLabel As String
    Dim InvoiceNumHdrBLabel As String
    Dim InvoiceDateLabel As String
    Dim PayDueDateLabel As String
    Dim OurProjectNoLabel As String
    Dim BalanceDueSumALabel As String
    Dim ShowInvtotallabel As String
    Dim BalanceDueSumBLabel As String
    Dim paymentsreceivedlabel As String
    Dim Adjustmentlabel As String
    Dim Accountbalancelabel As String
    Dim retainersbalancelabel As String
    Dim PaymentsFromRetainerlabel As String
    Dim PaymentsToRetainerlabel As String
    Dim SALabel As String
    Dim TotalsLabel As String
    Dim BillingSummaryLabel As String
    Dim PercentLabel As String
    Dim InterestLabel As String
    Dim ServicesTotalLabel As String
    Dim ExpensesTotalLabel As String
    Dim SubTotalLabel As String
    Dim InvoiceTotalLabel As String
    Dim PreviousBalanceLabel As String
    Dim InvoiceSlipsLabel As String
    Dim InvoiceMatrixLabel As String
    Dim IRAssocInvoicesOutstandingLabel As String
    Dim IRAssocInvOutstdInvoiceNumberLabel As String
    Dim IRAssocInvOutstdInvoiceDateLabel As String
    Dim IRAssocInvOutstdInvoiceAmountLabel As String
    Dim IRAssocInvOutstdInvoicePaidLabel As String
    Dim IRAssocInvOutstdInvoiceRemainingLabel As String
    Dim IRAssocInvOutstdCodeLabel As String
    Dim DateFormatLabel As String
    Dim ls_PercentType As String
    Dim ls_PreferLabel As String
    Dim pLabel As String
    Dim AmountRemainingLabel As String
    Dim DescriptionLabel As String
    Dim ContractAmountLabel As String
    Dim PriorAmountLabel As String
    Dim CurrentAmountLabel As String
    Dim InvoiceNumberLabel As String
    Dim InvoiceAmountLabel As String
    Dim PaidLabel As String
    Dim HrsLabel As String
    Dim QtyLabel As String
    Dim RateLabel As String
    Dim AmountLabel As String
    Dim ExtensionLabel As String
    Dim InvoiceSubTotalLabel As String
    Dim TotalLabel As String
    Dim EmployeeLabel As String
    Dim EmpLabel As String
    Dim PhaseLabel As String
    Dim TypeLabel As String
    Dim ExpenseTypeLabel As String
    Dim ProRoleLabel As String
    Dim NoChargeLabel As String
    Dim FeesLabel As String
    Dim HourlyFeesLabel As String
    Dim RefundAmountLabel As String
    Dim RetainerBalanceLabel As String
    Dim CreditPaymentLabel As String
    Dim RefundFromRetainerLabel As String
    Dim PerHourLabel As String


    ' li_FormulaCount is ByRef, so after this line the caller's variable holds the template's
    ' total formula count, not the count of pairs it passed in.
    li_FormulaCount = _rptDoc_view_report.DataDefinition.FormulaFields.Count()
    For i = 0 To (li_FormulaCount - 1)
      ' The formula name is read without braces or the @ sign and upper-cased below, so matching
      ' against the Case labels ignores case.
      ls_FieldName = DirectCast(_rptDoc_view_report.DataDefinition.FormulaFields(i), FieldDefinition).Name

      ' Each recognised name replaces the formula's text, which can overwrite a value just set
      ' from the caller's arrays above. Unrecognised names keep the template's or caller's text.
      Select Case UCase(ls_FieldName)
        Case "SHOWDETAIL"
          On Error Resume Next
          ' The Boolean is converted to the text True or False and written without quotes, so the
          ' formula evaluates as a Crystal Boolean.
          sOutput = Type
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = sOutput
        Case "EMPPAGEBREAK"
          On Error Resume Next
          sOutput = PageBreak
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = sOutput
        Case "SHOWTOTALS"
          On Error Resume Next
          sOutput = Totals
          ' Quoted so the formula returns a string. For example, Totals set to Both becomes the
          ' formula text "Both".
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & sOutput & """"
        Case "PROJECTSORTTYPE"
          On Error Resume Next
          Dim ls_PrjSrtType As String
          ' PrintReport passes Nothing here, which concatenates as empty, so the formula becomes
          ' the empty string literal.
          ls_PrjSrtType = ls_GroupBy
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_PrjSrtType & """"
        Case "EMPLOYEEORROLE"
          On Error Resume Next
          Dim ls_EmployeeORRole As String
          ls_EmployeeORRole = EmployeeORRoleGroup
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_EmployeeORRole & """"
        Case "SERVICETYPE"
          On Error Resume Next
          Dim ls_ServiceType As String
          ls_ServiceType = ServiceTypeGroup
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_ServiceType & """"
        Case "PROJECTNAMEORNO"
          On Error Resume Next
          Dim ls_ProjectNameORNumber As String
          ls_ProjectNameORNumber = ProjectNameORNumberGroup
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_ProjectNameORNumber & """"
        Case "SHOWPHASE"
          On Error Resume Next
          Dim ls_Phase As String
          ls_Phase = PhaseGroup
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_Phase & """"
        Case "SHOWJOBCODE"
          On Error Resume Next
          Dim ls_JobCode As String
          ls_JobCode = JobCodeGroup
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_JobCode & """"
        Case "SHOWEXPENSETYPE"
          On Error Resume Next
          Dim ls_ExpensesType As String
          ls_ExpensesType = ExpenseTypeGroup
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_ExpensesType & """"
        Case "STANDARDFOOTER"
          On Error Resume Next
          Dim ls_Footer As String
          ls_Footer = "ArchiOffice Standard Report Copyright © 2013 BRINOMEX Software, Inc."
          ' Every occurrence of the product name in the fixed footer text is swapped for
          ' gs_ProductMode before the text is quoted.
          ls_Footer = ls_Footer.Replace("ArchiOffice", gs_ProductMode)
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_Footer & """"
        Case "STANDARDINVFOOTER"
          On Error Resume Next
          Dim ls_Footer As String
          ls_Footer = "ArchiOffice Standard Invoice Copyright © 2013 BRINOMEX Software, Inc."
          ls_Footer = ls_Footer.Replace("ArchiOffice", gs_ProductMode)
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_Footer & """"
        Case "LBL_TAX1"
          On Error Resume Next
          ' Takes the scalar from the tax table, that is the first column of the first row
          ' returned, and quotes it as the first tax label.
          Dim ls_query As String = "select tax_label1 from tax"
          ls_TAX1 = gf_ExecuteQueryScalar(ls_query, Current.Session("cnGlobal"))
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_TAX1 & """"
        Case "LBL_TAX2"
          On Error Resume Next
          Dim ls_query As String = "select tax_label2 from tax"
          ls_TAX2 = gf_ExecuteQueryScalar(ls_query, Current.Session("cnGlobal"))
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ls_TAX2 & """"
        Case "SYMBOLPOSITION"
          'Set SymbolPosition
          On Error Resume Next
          ' The culture's symbol-position value is written as its ToString text, so the template
          ' must compare against those enum member names.
          Dim sSymbolPosition As String = pAOCultureInfo.AOCultSymbPos.ToString
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & sSymbolPosition & """"
        Case "SYMBOLCHAR"
          'Set SymbolChar
          On Error Resume Next
          ' Currency symbol, decimal and group separators come from the culture's NumberFormat,
          ' letting templates format amounts themselves instead of relying on the server culture.
          Dim sSymbolChar As String = pAOCultureInfo.AOCultInfo.NumberFormat.CurrencySymbol
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & sSymbolChar & """"
        Case "DECIMALCHAR"
          'Set DecimalSeparator
          On Error Resume Next
          Dim sSymbolChar As String = pAOCultureInfo.AOCultInfo.NumberFormat.CurrencyDecimalSeparator
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & sSymbolChar & """"
        Case "SEPARATORCHAR"
          'Set SeparatorChar
          On Error Resume Next
          Dim sSymbolChar As String = pAOCultureInfo.AOCultInfo.NumberFormat.CurrencyGroupSeparator
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & sSymbolChar & """"
        Case "LOGGEDUSERID"
          On Error Resume Next
          ' The session user id is quoted into the formula for display or filtering in the
          ' template.
          Dim sLoggedUserID As String = Current.Session("gs_user_id")
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & sLoggedUserID & """"
        Case "REPORTFILTERS"
          On Error Resume Next
          ' fp_DisplayReportFilters returns text built around embedded quote-plus-chr(10) pieces,
          ' so wrapping it in quotes here yields a valid Crystal string concatenation. If that
          ' function throws, this assignment is skipped.
          _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & fp_DisplayReportFilters(pCurrentTableName) & """"

        ' Every LBL_ case follows the same rule: look up a preference label by display name,
        ' optionally within a section, and overwrite the formula only when the lookup is not
        ' empty. Otherwise the template's default caption stays.
        Case "LBL_BILLINGSUMMARY"
          On Error Resume Next
          ' A failed or empty lookup comes back as Nothing or an empty string. Both compare equal
          ' to "" in VB, so the If below leaves the formula untouched.
          BillingSummaryLabel = fp_GetPrefCustomLabel("BillingSummary")
          If BillingSummaryLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & BillingSummaryLabel & """"
          End If

        Case "LBL_INVOICED"
          On Error Resume Next
          TotalInvoicedLabel = fp_GetPrefCustomLabel("Invoiced")
          If TotalInvoicedLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & TotalInvoicedLabel & """"
          End If
        Case "LBL_TOTALS"
          On Error Resume Next
          TotalsLabel = fp_GetPrefCustomLabel("Totals")
          If TotalsLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & TotalsLabel & """"
          End If
        Case "LBL_TOTALINVOICED"
          On Error Resume Next
          TotalInvoicedLabel = fp_GetPrefCustomLabel("TotalInvoiced")
          If TotalInvoicedLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & TotalInvoicedLabel & """"
          End If
        Case "LBL_BUDGET"
          On Error Resume Next
          BudgetLabel = fp_GetPrefCustomLabel("Budget")
          If BudgetLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & BudgetLabel & """"
          End If
        Case "LBL_INVOICEDAMOUNT"
          On Error Resume Next
          InvoicedAmountLabel = fp_GetPrefCustomLabel("InvoicedAmount")
          If InvoicedAmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoicedAmountLabel & """"
          End If
        Case "LBL_HOURS"
          On Error Resume Next
          ' The second argument restricts the lookup to one rep_section, so the same display label
          ' can carry different captions in the slips, matrix, header and outstanding-invoice
          ' sections.
          HoursLabel = fp_GetPrefCustomLabel("Hours", "InvoiceSlips")
          If HoursLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & HoursLabel & """"
          End If
        Case "LBL_FIXEDFEE"
          On Error Resume Next
          FixedFeeLabel = fp_GetPrefCustomLabel("FixedFee")
          If FixedFeeLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & FixedFeeLabel & """"
          End If
        Case "LBL_TIME&MATERIALS"
          On Error Resume Next
          ' The ampersand is part of both the formula name and the stored display label, and it is
          ' matched literally.
          TlmLabel = fp_GetPrefCustomLabel("Time&Materials")
          If TlmLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & TlmLabel & """"
          End If
        Case "LBL_REMAINING"
          On Error Resume Next
          RemainingLabel = fp_GetPrefCustomLabel("Remaining", "InvoiceMatrix")
          If RemainingLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & RemainingLabel & """"
          End If
        Case "LBL_INVOICENO"
          On Error Resume Next
          InvoiceNoLabel = fp_GetPrefCustomLabel("InvoiceNo", "InvoiceHeaderA")
          If InvoiceNoLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceNoLabel & """"
          End If
        Case "LBL_REIMBURSABLEEXPENSES"
          On Error Resume Next
          ExpensesTotalLabel = fp_GetPrefCustomLabel("ReimbursableExpenses")
          If ExpensesTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ExpensesTotalLabel & """"
          End If
        Case "LBL_BASICSERVICES"
          On Error Resume Next
          ServicesTotalLabel = fp_GetPrefCustomLabel("BasicServices")
          If ServicesTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ServicesTotalLabel & """"
          End If
        Case "LBL_ADDITIONALSERVICES"
          On Error Resume Next
          FeeSummaryLabel = fp_GetPrefCustomLabel("AdditionalServices")
          If FeeSummaryLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & FeeSummaryLabel & """"
          End If
        Case "LBL_PROJECTINVOICEMETHODTOTAL"
          On Error Resume Next
          SubTotalLabel = fp_GetPrefCustomLabel("Project Invoice Method Total")
          If SubTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & SubTotalLabel & """"
          End If
        Case "LBL_INVOICEMESSAGE"
          On Error Resume Next
          InvoiceTotalLabel = fp_GetPrefCustomLabel("InvoiceMessage")
          If InvoiceTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceTotalLabel & """"
          End If
        Case "LBL_PAGE"
          On Error Resume Next
          PreviousBalanceLabel = fp_GetPrefCustomLabel("Page")
          If PreviousBalanceLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PreviousBalanceLabel & """"
          End If
        Case "LBL_CONTINUED"
          On Error Resume Next
          paymentsreceivedlabel = fp_GetPrefCustomLabel("Continued")
          If paymentsreceivedlabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & paymentsreceivedlabel & """"
          End If
        ' The formula name includes the parenthesised hint text, so the template's formula must be
        ' named exactly LBL_IndentAddressLabel(Blankfornoindent), ignoring case.
        Case "LBL_INDENTADDRESSLABEL(BLANKFORNOINDENT)"
          On Error Resume Next
          Adjustmentlabel = fp_GetPrefCustomLabel("IndentAddressLabel(Blankfornoindent)")
          If Adjustmentlabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & Adjustmentlabel & """"
          End If
        Case "LBL_DATE"
          On Error Resume Next
          ' Same display label as LBL_DATE_SLIPS but from the InvoiceHeaderA section, which is why
          ' the two formulas can show different captions.
          DateLabel = fp_GetPrefCustomLabel("Date", "InvoiceHeaderA")
          If DateLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & DateLabel & """"
          End If
        Case "LBL_INVOICE"
          On Error Resume Next
          InvoiceLabel = fp_GetPrefCustomLabel("Invoice")
          If InvoiceLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceLabel & """"
          End If
        Case "LBL_PROJECTNAME"
          On Error Resume Next
          ProjectNameLabel = fp_GetPrefCustomLabel("ProjectName")
          If ProjectNameLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ProjectNameLabel & """"
          End If
        Case "LBL_PROJECTNO"
          On Error Resume Next
          ProjectNoLabel = fp_GetPrefCustomLabel("ProjectNo")
          If ProjectNoLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ProjectNoLabel & """"
          End If
        Case "LBL_PLEASEREMITBY"
          On Error Resume Next
          PleaseRemitByLabel = fp_GetPrefCustomLabel("PleaseRemitBy")
          If PleaseRemitByLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PleaseRemitByLabel & """"
          End If
        Case "LBL_PAYMENTTERMS"
          On Error Resume Next
          PaymentTermsLabel = fp_GetPrefCustomLabel("PAYMENTTERMS")
          If PaymentTermsLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PaymentTermsLabel & """"
          End If
        Case "LBL_SHOWPROJECTBALANCE"
          On Error Resume Next
          ShowProjectBalanceLabel = fp_GetPrefCustomLabel("ShowProjectBalance")
          If ShowProjectBalanceLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ShowProjectBalanceLabel & """"
          End If
        Case "LBL_DAYS"
          On Error Resume Next
          DaysLabel = fp_GetPrefCustomLabel("days")
          If DaysLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & DaysLabel & """"
          End If
        Case "LBL_BILLTO"
          On Error Resume Next
          BillToLabel = fp_GetPrefCustomLabel("BILLTO")
          If BillToLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & BillToLabel & """"
          End If
        Case "LBL_PROJECTDESCRIPTION"
          On Error Resume Next
          ProjectDescLabel = fp_GetPrefCustomLabel("ProjectDescription")
          If ProjectDescLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ProjectDescLabel & """"
          End If
        Case "LBL_INVOICENUMBER"
          On Error Resume Next
          ' Restricted to InvoiceHeaderB; the statement version of the invoice-number caption
          ' comes from the InvoiceOutstanding section instead.
          InvoiceNumHdrBLabel = fp_GetPrefCustomLabel("INVOICENUMBER", "InvoiceHeaderB")
          If InvoiceNumHdrBLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceNumHdrBLabel & """"
          End If
        Case "LBL_INVOICEDATE"
          On Error Resume Next
          InvoiceDateLabel = fp_GetPrefCustomLabel("INVOICEDATE")
          If InvoiceDateLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceDateLabel & """"
          End If
        Case "LBL_PAYMENTDUEDATE"
          On Error Resume Next
          PayDueDateLabel = fp_GetPrefCustomLabel("PAYMENTDUEDATE")
          If PayDueDateLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PayDueDateLabel & """"
          End If
        Case "LBL_OURPROJECTNO"
          On Error Resume Next
          OurProjectNoLabel = fp_GetPrefCustomLabel("OurProjectNo")
          If OurProjectNoLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & OurProjectNoLabel & """"
          End If
        Case "LBL_BALANCEDUE"
          On Error Resume Next
          ' BALANCEDUE exists in two header sections: this formula takes the InvoiceHeaderA
          ' caption and LBL_BALANCEDUE_HDR_B below takes the InvoiceHeaderB one.
          BalanceDueSumALabel = fp_GetPrefCustomLabel("BALANCEDUE", "InvoiceHeaderA")
          If BalanceDueSumALabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & BalanceDueSumALabel & """"
          End If
        Case "LBL_SHOWINVOICETOTAL"
          On Error Resume Next
          ShowInvtotallabel = fp_GetPrefCustomLabel("ShowInvoiceTotal")
          If ShowInvtotallabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ShowInvtotallabel & """"
          End If
        Case "LBL_BALANCEDUE_HDR_B"
          On Error Resume Next
          BalanceDueSumBLabel = fp_GetPrefCustomLabel("BALANCEDUE", "InvoiceHeaderB")
          If BalanceDueSumBLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & BalanceDueSumBLabel & """"
          End If
        Case "LBL_%"
          On Error Resume Next
          ' The display label is just the percent sign, so the preference row's display_label must
          ' be % after spaces are removed.
          PercentLabel = fp_GetPrefCustomLabel("%")
          If PercentLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PercentLabel & """"
          End If
        Case "LBL_FEESUMMARY"
          On Error Resume Next
          ValueOfCompletedLabel = fp_GetPrefCustomLabel("FeeSummary")
          If ValueOfCompletedLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ValueOfCompletedLabel & """"
          End If
        Case "LBL_PREVIOUSLYINVOICED"
          On Error Resume Next
          ContractAmtLabel = fp_GetPrefCustomLabel("PreviouslyInvoiced")
          If ContractAmtLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ContractAmtLabel & """"
          End If
        Case "LBL_CURRENTINVOICE"
          On Error Resume Next
          IndentLabel = fp_GetPrefCustomLabel("CurrentInvoice")
          If IndentLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IndentLabel & """"
          End If
        Case "LBL_REMAINING"
          On Error Resume Next
          PriorAmtLabel = fp_GetPrefCustomLabel("Remaining")
          If PriorAmtLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PriorAmtLabel & """"
          End If
        Case "LBL_PROJECTPHASE"
          On Error Resume Next
          RemainingLabel = fp_GetPrefCustomLabel("ProjectPhase")
          If RemainingLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & RemainingLabel & """"
          End If
        Case "LBL_STIPULATED"
          On Error Resume Next
          StipulatedLabel = fp_GetPrefCustomLabel("Stipulated")
          If StipulatedLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & StipulatedLabel & """"
          End If
        Case "LBL_%PHASECOMPLETED"
          On Error Resume Next
          AmountBilledLabel = fp_GetPrefCustomLabel("%phasecompleted")
          If AmountBilledLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & AmountBilledLabel & """"
          End If
        Case "LBL_AMOUNTBILLED"
          On Error Resume Next
          AmountBilledLabel = fp_GetPrefCustomLabel("Amountbilled")
          If AmountBilledLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & AmountBilledLabel & """"
          End If
        Case "LBL_%COMPLETECURRENTINV"
          On Error Resume Next
          pLabel = fp_GetPrefCustomLabel("%completecurrentinv")
          If pLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & pLabel & """"
          End If
        Case "LBL_VALUEOFCOMPLETED"
          On Error Resume Next
          ValueOfCompletedLabel = fp_GetPrefCustomLabel("Valueofcompleted")
          If ValueOfCompletedLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ValueOfCompletedLabel & """"
          End If
        Case "LBL_AMOUNTREMAINING"
          On Error Resume Next
          AmountRemainingLabel = fp_GetPrefCustomLabel("Amount remaining")
          If AmountRemainingLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & AmountRemainingLabel & """"
          End If
        Case "LBL_TOTALS"
          On Error Resume Next
          TotalsLabel = fp_GetPrefCustomLabel("Totals")
          If TotalsLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & TotalsLabel & """"
          End If
        Case "LBL_DESCRIPTION"
          On Error Resume Next
          DescriptionLabel = fp_GetPrefCustomLabel("Description")
          If DescriptionLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & DescriptionLabel & """"
          End If
        Case "LBL_CONTRACTAMOUNT"
          On Error Resume Next
          ContractAmountLabel = fp_GetPrefCustomLabel("ContractAmount")
          If ContractAmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ContractAmountLabel & """"
          End If
        Case "LBL_INDENT"
          On Error Resume Next
          IndentLabel = fp_GetPrefCustomLabel("Indent")
          If IndentLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IndentLabel & """"
          End If
        Case "LBL_PRIORAMOUNT"
          On Error Resume Next
          PriorAmountLabel = fp_GetPrefCustomLabel("PriorAmount")
          If PriorAmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PriorAmountLabel & """"
          End If
        Case "LBL_CURRENTAMOUNT"
          On Error Resume Next
          CurrentAmountLabel = fp_GetPrefCustomLabel("CurrentAmount")
          If CurrentAmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & CurrentAmountLabel & """"
          End If
        Case "LBL_INVOICENUMBER"
          On Error Resume Next
          InvoiceNumberLabel = fp_GetPrefCustomLabel("InvoiceNumber")
          If InvoiceNumberLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceNumberLabel & """"
          End If
        Case "LBL_INVOICEDATE"
          On Error Resume Next
          InvoiceDateLabel = fp_GetPrefCustomLabel("InvoiceDate")
          If InvoiceDateLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceDateLabel & """"
          End If
        Case "LBL_INVOICEAMOUNT"
          On Error Resume Next
          InvoiceAmountLabel = fp_GetPrefCustomLabel("InvoiceAmount")
          If InvoiceAmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceAmountLabel & """"
          End If
        Case "LBL_PAID"
          On Error Resume Next
          PaidLabel = fp_GetPrefCustomLabel("Paid")
          If PaidLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PaidLabel & """"
          End If
        Case "LBL_REMAINING"
          On Error Resume Next
          RemainingLabel = fp_GetPrefCustomLabel("Remaining")
          If RemainingLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & RemainingLabel & """"
          End If
        Case "LBL_HRS"
          On Error Resume Next
          HrsLabel = fp_GetPrefCustomLabel("Hrs")
          If HrsLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & HrsLabel & """"
          End If
        Case "LBL_QTY"
          On Error Resume Next
          QtyLabel = fp_GetPrefCustomLabel("Qty")
          If QtyLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & QtyLabel & """"
          End If
        Case "LBL_RATE"
          On Error Resume Next
          RateLabel = fp_GetPrefCustomLabel("Rate")
          If RateLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & RateLabel & """"
          End If
        Case "LBL_AMOUNT"
          On Error Resume Next
          AmountLabel = fp_GetPrefCustomLabel("Amount")
          If AmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & AmountLabel & """"
          End If
        Case "LBL_EXTENSION"
          On Error Resume Next
          ExtensionLabel = fp_GetPrefCustomLabel("Extension")
          If ExtensionLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ExtensionLabel & """"
          End If
        Case "LBL_INVOICESUBTOTAL"
          On Error Resume Next
          InvoiceSubTotalLabel = fp_GetPrefCustomLabel("InvoiceSubTotal")
          If InvoiceSubTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceSubTotalLabel & """"
          End If
        Case "LBL_TOTAL"
          On Error Resume Next
          TotalLabel = fp_GetPrefCustomLabel("Total")
          If TotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & TotalLabel & """"
          End If
        Case "LBL_DATE_SLIPS"
          On Error Resume Next
          DateLabel = fp_GetPrefCustomLabel("Date", "InvoiceSlips")
          If DateLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & DateLabel & """"
          End If
        Case "LBL_DESCRIPTION"
          On Error Resume Next
          DescriptionLabel = fp_GetPrefCustomLabel("Description")
          If DescriptionLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & DescriptionLabel & """"
          End If
        Case "LBL_EMPLOYEE"
          On Error Resume Next
          EmployeeLabel = fp_GetPrefCustomLabel("Employee")
          If EmployeeLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & EmployeeLabel & """"
          End If
        Case "LBL_EMP"
          On Error Resume Next
          EmpLabel = fp_GetPrefCustomLabel("Emp")
          If EmpLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & EmpLabel & """"
          End If
        Case "LBL_PHASE"
          On Error Resume Next
          PhaseLabel = fp_GetPrefCustomLabel("Phase")
          If PhaseLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PhaseLabel & """"
          End If
        Case "LBL_TYPE"
          On Error Resume Next
          TypeLabel = fp_GetPrefCustomLabel("Type")
          If TypeLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & TypeLabel & """"
          End If
        Case "LBL_EXPENSETYPE"
          On Error Resume Next
          ExpenseTypeLabel = fp_GetPrefCustomLabel("ExpenseType")
          If ExpenseTypeLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ExpenseTypeLabel & """"
          End If
        Case "LBL_PROJECTROLE"
          On Error Resume Next
          ProRoleLabel = fp_GetPrefCustomLabel("ProjectRole")
          If ProRoleLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ProRoleLabel & """"
          End If
        Case "LBL_NOCHARGE"
          On Error Resume Next
          NoChargeLabel = fp_GetPrefCustomLabel("NoCharge")
          If NoChargeLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & NoChargeLabel & """"
          End If
        Case "LBL_FEES"
          On Error Resume Next
          FeesLabel = fp_GetPrefCustomLabel("Fees")
          If FeesLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & FeesLabel & """"
          End If
        Case "LBL_HOURLYFEES"
          On Error Resume Next
          HourlyFeesLabel = fp_GetPrefCustomLabel("HourlyFees")
          If HourlyFeesLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & HourlyFeesLabel & """"
          End If
        Case "LBL_SERVICESTOTAL"
          On Error Resume Next
          ServicesTotalLabel = fp_GetPrefCustomLabel("ServicesTotal")
          If ServicesTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ServicesTotalLabel & """"
          End If
        Case "LBL_EXPENSESTOTAL"
          On Error Resume Next
          ExpensesTotalLabel = fp_GetPrefCustomLabel("ExpensesTotal")
          If ExpensesTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & ExpensesTotalLabel & """"
          End If
        Case "LBL_SUBTOTAL"
          On Error Resume Next
          SubTotalLabel = fp_GetPrefCustomLabel("SubTotal")
          If SubTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & SubTotalLabel & """"
          End If
        Case "LBL_INVOICETOTAL"
          On Error Resume Next
          InvoiceTotalLabel = fp_GetPrefCustomLabel("InvoiceTotal")
          If InvoiceTotalLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InvoiceTotalLabel & """"
          End If
        Case "LBL_PREVIOUSBALANCE"
          On Error Resume Next
          PreviousBalanceLabel = fp_GetPrefCustomLabel("PreviousBalance")
          If PreviousBalanceLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PreviousBalanceLabel & """"
          End If
        Case "LBL_PAYMENTSRECEIVED"
          On Error Resume Next
          paymentsreceivedlabel = fp_GetPrefCustomLabel("PaymentsReceived")
          If paymentsreceivedlabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & paymentsreceivedlabel & """"
          End If
        Case "LBL_ACCOUNTBALANCE"
          On Error Resume Next
          Accountbalancelabel = fp_GetPrefCustomLabel("AccountBalance")
          If Accountbalancelabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & Accountbalancelabel & """"
          End If
        Case "LBL_PAYMENTSFROMRETAINER"
          On Error Resume Next
          PaymentsFromRetainerlabel = fp_GetPrefCustomLabel("PaymentsFromRetainer")
          If PaymentsFromRetainerlabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PaymentsFromRetainerlabel & """"
          End If
        Case "LBL_PAYMENTSTORETAINER"
          On Error Resume Next
          PaymentsToRetainerlabel = fp_GetPrefCustomLabel("PaymentsToRetainer")
          If PaymentsToRetainerlabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PaymentsToRetainerlabel & """"
          End If
        Case "LBL_REFUNDAMOUNT"
          On Error Resume Next
          RefundAmountLabel = fp_GetPrefCustomLabel("RefundAmount")
          If RefundAmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & RefundAmountLabel & """"
          End If
        Case "LBL_RETAINERBALANCE"
          On Error Resume Next
          RetainerBalanceLabel = fp_GetPrefCustomLabel("RetainerBalance")
          If RetainerBalanceLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & RetainerBalanceLabel & """"
          End If
        Case "LBL_ADJUSTMENT"
          On Error Resume Next
          Adjustmentlabel = fp_GetPrefCustomLabel("Adjustment")
          If Adjustmentlabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & Adjustmentlabel & """"
          End If
        Case "LBL_CREDITPAYMENT"
          On Error Resume Next
          CreditPaymentLabel = fp_GetPrefCustomLabel("CreditPayment")
          If CreditPaymentLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & CreditPaymentLabel & """"
          End If
        Case "LBL_INTEREST"
          On Error Resume Next
          ' The interest caption may carry a <<PaymentTerms>> token that is resolved per invoice
          ' before the text is quoted.
          InterestLabel = fp_GetPrefCustomLabel("Interest")
          If InterestLabel <> "" Then
            ' get Payment Terms Versus payment_terms>>
            If InterestLabel.Contains("<<PaymentTerms>>") Then
              ' Looks up the payment-terms description through the value list joined on the
              ' invoice's payment_terms for the session invoice. Single quotes in the invoice
              ' number are doubled before concatenation.
              Dim sQuerypTerms As String = "SELECT [description], *  FROM [invoice] I  INNER JOIN [value_lists_values] vlv ON I.payment_terms=vlv.vl_values_id WHERE I.invoice_number= '" & Replace(Current.Session("IR_InvNum"), "'", "''") & "'"
              Dim ls_payTerms As String = gf_ExecuteQueryScalar(sQuerypTerms, Current.Session("cnGlobal"))
              ' Example: the caption "Interest applies after <<PaymentTerms>>" with terms Net 30
              ' becomes "Interest applies after Net 30". A caption without the token is used as
              ' stored.
              InterestLabel = InterestLabel.Replace("<<PaymentTerms>>", ls_payTerms)
            End If
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & InterestLabel & """"
          End If
        Case "LBL_REFUNDFROMRETAINER"
          On Error Resume Next
          RefundFromRetainerLabel = fp_GetPrefCustomLabel("RefundfromRetainer")
          If RefundFromRetainerLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & RefundFromRetainerLabel & """"
          End If
        Case "LBL_/HR"
          On Error Resume Next
          PerHourLabel = fp_GetPrefCustomLabel("/hr")
          If PerHourLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & PerHourLabel & """"
          End If
        Case "LBL_INVOICEOUTSTANDING_STATEMENT"
          On Error Resume Next
          ' The statement group reads all its captions from the InvoiceOutstanding section, so
          ' they stay apart from the same-named invoice captions above.
          IRAssocInvoicesOutstandingLabel = fp_GetPrefCustomLabel("OutstandingInvoices", "InvoiceOutstanding")
          If IRAssocInvoicesOutstandingLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IRAssocInvoicesOutstandingLabel & """"
          End If
        Case "LBL_INVOICENUMBER_STATEMENT"
          On Error Resume Next
          IRAssocInvOutstdInvoiceNumberLabel = fp_GetPrefCustomLabel("InvoiceNumber", "InvoiceOutstanding")
          If IRAssocInvOutstdInvoiceNumberLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IRAssocInvOutstdInvoiceNumberLabel & """"
          End If
        Case "LBL_INVOICEDATE_STATEMENT"
          On Error Resume Next
          IRAssocInvOutstdInvoiceDateLabel = fp_GetPrefCustomLabel("InvoiceDate", "InvoiceOutstanding")
          If IRAssocInvOutstdInvoiceDateLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IRAssocInvOutstdInvoiceDateLabel & """"
          End If
        Case "LBL_INVOICEAMOUNT_STATEMENT"
          On Error Resume Next
          IRAssocInvOutstdInvoiceAmountLabel = fp_GetPrefCustomLabel("InvoiceAmount", "InvoiceOutstanding")
          If IRAssocInvOutstdInvoiceAmountLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IRAssocInvOutstdInvoiceAmountLabel & """"
          End If
        Case "LBL_PAID_STATEMENT"
          On Error Resume Next
          IRAssocInvOutstdInvoicePaidLabel = fp_GetPrefCustomLabel("Paid", "InvoiceOutstanding")
          If IRAssocInvOutstdInvoicePaidLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IRAssocInvOutstdInvoicePaidLabel & """"
          End If
        Case "LBL_REMAINING_STATEMENT"
          On Error Resume Next
          IRAssocInvOutstdInvoiceRemainingLabel = fp_GetPrefCustomLabel("Remaining", "InvoiceOutstanding")
          If IRAssocInvOutstdInvoiceRemainingLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IRAssocInvOutstdInvoiceRemainingLabel & """"
          End If
        Case "LBL_CODE"
          On Error Resume Next
          IRAssocInvOutstdCodeLabel = fp_GetPrefCustomLabel("Code", "InvoiceSlips")
          If IRAssocInvOutstdCodeLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & IRAssocInvOutstdCodeLabel & """"
          End If
        Case "LBL_DATE_FORMAT"
          On Error Resume Next
          ' The date format comes from the user's locale preferences, not from pref_bill_label, so
          ' it is written without a section lookup.
          DateFormatLabel = pref_User_functions.gf_GetPreferenceLocaleValue("date_format")
          If DateFormatLabel <> "" Then
            _rptDoc_view_report.DataDefinition.FormulaFields(i).Text = """" & DateFormatLabel & """"
          End If

      End Select
    Next

    ' Checks the template's tables against the database after all logon and formula changes. Under
    ' the active On Error, a failure here does not stop the export.
    _rptDoc_view_report.VerifyDatabase()
    ' InStr is 1-based and Remove keeps everything before that index. For C:\site\Reports\X.rpt,
    ' InStr returns 8, Remove(8) keeps C:\site\, and the export folder becomes
    ' C:\site\ReportExport. Without \Reports\ in the path, Remove(0) leaves only ReportExport.
    Dim ls_TrimPath As Integer = InStr(Current.Server.MapPath(ReportPath), "\Reports\", CompareMethod.Binary)

    ' The export folder is created on demand as a sibling of Reports, so the first export on a new
    ' site does not fail on a missing directory.
    If Not Directory.Exists(Current.Server.MapPath(ReportPath).Remove(ls_TrimPath) & "ReportExport") Then Directory.CreateDirectory(Current.Server.MapPath(ReportPath).Remove(ls_TrimPath) & "ReportExport")
    Dim ReportExportFolder As New IO.DirectoryInfo(Current.Server.MapPath(ReportPath).Remove(ls_TrimPath) & "ReportExport")

    ' Only PDF, RTF and EXPORT produce a file, and the Select Case matches case-sensitively.
    Select Case sViewOption
      Case "PDF"
        ' Both template extensions are mapped to a per-user file. For example,
        ' ...\Reports\Invoice.rpt for user u1 becomes ...\Reports\Invoice_u1.pdf, which is then
        ' moved into ReportExport below.
        ls_ServerPath = ls_ServerPath.Replace(".rpt", "_" & Current.Session("gs_user_id") & ".pdf")
        ls_ServerPath = ls_ServerPath.Replace(".rpc", "_" & Current.Session("gs_user_id") & ".pdf")
        ' Custom templates are flattened into the same ReportExport folder. Checking the Custom
        ' segment first keeps it from being turned into ReportExport\Custom\.
        If ls_ServerPath.Contains("\Reports\Custom\") Then
          ls_ServerPath = ls_ServerPath.Replace("\Reports\Custom\", "\ReportExport\")
        Else
          ls_ServerPath = ls_ServerPath.Replace("\Reports\", "\ReportExport\")
        End If

        ' Permissions are applied to the folder and to the target path before the write, both of
        ' which come after the path rewrite above.
        gp_ApplyFolderPermission(ReportExportFolder)

        gp_ApplyFolderFilePermission(ls_ServerPath)

        On Error Resume Next
        ' An earlier export of the same report by the same user is deleted first, so each export
        ' replaces that user's previous file.
        If File.Exists(ls_ServerPath) Then File.Delete(ls_ServerPath)
        ' The user id in the file name keeps concurrent users of one template from overwriting
        ' each other's output.
        _rptDoc_view_report.ExportToDisk(ExportFormatType.PortableDocFormat, ls_ServerPath)
      Case "RTF"
        ls_ServerPath = ls_ServerPath.Replace(".rpt", "_" & Current.Session("gs_user_id") & ".rtf")
        ls_ServerPath = ls_ServerPath.Replace(".rpc", "_" & Current.Session("gs_user_id") & ".rtf")

        If ls_ServerPath.Contains("\Reports\Custom\") Then
          ls_ServerPath = ls_ServerPath.Replace("\Reports\Custom\", "\ReportExport\")
        Else
          ls_ServerPath = ls_ServerPath.Replace("\Reports\", "\ReportExport\")
        End If

        gp_ApplyFolderPermission(ReportExportFolder)
        gp_ApplyFolderFilePermission(ls_ServerPath)


        On Error Resume Next
        If File.Exists(ls_ServerPath) Then File.Delete(ls_ServerPath)
        _rptDoc_view_report.ExportToDisk(ExportFormatType.RichText, ls_ServerPath)
      Case "EXPORT"
        ' CSV follows the same naming and folder rules as PDF and RTF, only with a .csv extension.
        ls_ServerPath = ls_ServerPath.Replace(".rpt", "_" & Current.Session("gs_user_id") & ".csv")
        ls_ServerPath = ls_ServerPath.Replace(".rpc", "_" & Current.Session("gs_user_id") & ".csv")
        If ls_ServerPath.Contains("\Reports\Custom\") Then
          ls_ServerPath = ls_ServerPath.Replace("\Reports\Custom\", "\ReportExport\")
        Else
          ls_ServerPath = ls_ServerPath.Replace("\Reports\", "\ReportExport\")
        End If
        Dim CrExportOptions As ExportOptions
        ' Create the disk file destination options object we wln to use
        ' and specify the name of the CSV file to export to
        Dim CrDiskFileDestinationOptions As CrystalDecisions.Shared.DiskFileDestinationOptions

        CrExportOptions = New ExportOptions

        ' The disk-destination object is filled with the rewritten path below; the export reads
        ' its target from there, not from an ExportToDisk argument.
        CrDiskFileDestinationOptions = ExportOptions.CreateDiskFileDestinationOptions
        ' DoNotExport leaves the report and page header and footer sections out of the CSV, so the
        ' file holds only the detail data.
        CrExportOptions.FormatOptions = New CrystalDecisions.Shared.CharacterSeparatedValuesFormatOptions With {.ReportSectionsOption = CrystalDecisions.Shared.CsvExportSectionsOption.DoNotExport}
        CrExportOptions.ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CharacterSeparatedValues
        CrExportOptions.ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
        CrDiskFileDestinationOptions.DiskFileName = ls_ServerPath

        CrExportOptions.ExportDestinationOptions = CrDiskFileDestinationOptions

        gp_ApplyFolderPermission(ReportExportFolder)
        gp_ApplyFolderFilePermission(ls_ServerPath)

        On Error Resume Next
        If File.Exists(ls_ServerPath) Then File.Delete(ls_ServerPath)
        ' Export takes its format, destination and file name from CrExportOptions, unlike the
        ' ExportToDisk calls in the PDF and RTF branches.
        _rptDoc_view_report.Export(CrExportOptions)
    End Select


    ' Stored under currentReport whatever the view option, in addition to the crReportDocument
    ' entry set earlier.
    Current.Session("currentReport") = _rptDoc_view_report

    ' The function declares no return type, so it returns Object. Callers get False for a missing
    ' template and String.Empty here.
    Return String.Empty
  End Function
  ''' <summary>
  ''' Builds a pref_bill_label query matching display_label with its spaces removed against
  ''' pDisplayLabel, optionally narrowed by rep_section. For example, ("Date", "InvoiceSlips")
  ''' matches rows whose display_label is Date and whose section is InvoiceSlips.
  ''' </summary>
  Private Function fp_GetPrefCustomLabel(ByRef pDisplayLabel As String, Optional ByRef pSectionName As String = "") As String
    Dim sQuery As String
    Try
      ' Only a non-empty section name adds the rep_section condition. With an empty one, the first
      ' matching row from any section can be returned.
      If pSectionName <> "" Then
        sQuery = "SELECT [paramvalue] FROM [pref_bill_label] WHERE REPLACE([display_label],' ','') = '" & pDisplayLabel & "' AND rep_section='" & pSectionName & "';"
      Else
        sQuery = "SELECT [paramvalue] FROM [pref_bill_label] WHERE REPLACE([display_label],' ','') = '" & pDisplayLabel & "';"
      End If
      ' The scalar is the first column of the first matching row. Any exception is caught and the
      ' function then returns Nothing, which callers treat as no custom label.
      Return gf_ExecuteQueryScalar(sQuery, Current.Session("cnGlobal"))
    Catch ex As Exception
    End Try
  End Function
  ''' <summary>
  ''' Turns the saved search-control caption for the current search table into a Crystal string
  ''' expression listing the active filters. An empty pCurrentTableName returns an empty string at
  ''' once.
  ''' </summary>
  Private Function fp_DisplayReportFilters(Optional ByVal pCurrentTableName As String = "") As String
    ' The parameter only gates the empty case; the Select Case below switches on
    ' Search.currentTable, not on the value passed in.
    If pCurrentTableName = "" Then Return ""
    Dim ls_SearchFilters As String = Nothing
    ' Each searchable table reads a different session key holding its search control. A table not
    ' listed here leaves ls_SearchFilters Nothing, and the Replace calls below then throw.
    Select Case Search.currentTable
      Case "contact"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("ContactSearchFindControl"))
      Case "note"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("NotesSearchFindControl"))
      Case "time_expense"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("TimeSearchFindControl"))
      Case "Project"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("ProjectSearchFindControl"))
      Case "submittal"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("SubmittalsSearchFindControl"))
      Case "Invoice"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("BillingSearchControl"))
      Case "transaction_table"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("TransactionSearchFindControl"))
      Case "Document"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("DocumentSearchControl"))
      Case "event"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("CalendarSearchFindControl"))
      Case "project_task"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("TaskSearchFindControl"))
      Case "rfi"
        ls_SearchFilters = Search.gf_GetSearchControlCaption(Search.currentTable, Current.Session("RFISearchFindControl"))
    End Select

    ' The caption encodes labels and separators. ToDate and FromDate become readable words, and |.
    ' becomes a colon between field and value.
    ls_SearchFilters = ls_SearchFilters.Replace("ToDate", " To ")
    ls_SearchFilters = ls_SearchFilters.Replace("FromDate", " From ")
    ls_SearchFilters = ls_SearchFilters.Replace("|.", ": ")
    ' Each |~ record separator becomes a close-quote, + chr(10) +, open-quote sequence. Once
    ' Load_report wraps the result in quotes, every filter appears on its own line in Crystal.
    ls_SearchFilters = ls_SearchFilters.Replace("|~", """ + chr(10) + """)
    ' Remove the last table name
    ls_SearchFilters = ls_SearchFilters.Remove(ls_SearchFilters.Length - 15)
    ' Example: Name|.Smith|~City|.Paris becomes Name: Smith" + chr(10) + "City: Paris, minus its
    ' last 15 characters, then gets the Search Criteria prefix. Load_report's surrounding quotes
    ' complete the expression.
    ls_SearchFilters = "Search Criteria:"" + Chr(10) + """ & ls_SearchFilters
    Return ls_SearchFilters
  End Function

  ''' <summary>
  ''' Runs a stored report by name. It loads the report row, fills a DataSet from its sql_query with
  ''' an optional WHERE insertion, builds a filtered DataView, calls Load_report in VIEWER mode and
  ''' stores the document under a per-report session key. It returns an empty string on success or
  ''' an error message.
  ''' </summary>
  Public Shared Function PrintReport(ByVal pReportName As String, ByVal pFormulaCount As Int16, ByVal pReportSelection As String, ByVal ls_WhereClause As String, ByRef ls_formulaName() As String, ByRef ls_formulaValue() As String, ByRef lb_AppendFormula As Boolean, Optional ByRef ls_rowFilter As String = "") As String
    Dim ls_ReportName, ls_ReportID, SQLFROM, ls_SqlQuery As String
    Dim ActionReturnMsg As String
    Dim dr_ReportPath As DataRow = Nothing
    Dim report As New ArchiOffice.report
    ' Resolves the stored id from the name first; an unknown name yields the default Guid, and the
    ' lookup below then finds no row.
    ls_ReportID = GetReportID(pReportName).ToString
    Dim dtReportPath As DataTable
    ' Only the first returned row is used, and the template path is built from its name column as
    ' ../Reports/<name>.rpt.
    SQLFROM = "SELECT * FROM report WHERE report_id = '" & ls_ReportID & "';"
    dtReportPath = gf_GetDataTable2(Current.Session("cnGlobal"), SQLFROM)
    If Not dtReportPath Is Nothing Then
      If (dtReportPath.Rows.Count > 0) Then
        dr_ReportPath = dtReportPath.Rows(0)
        ls_ReportName = "../Reports/" & dr_ReportPath("name") & ".rpt"
      End If
    End If
    ' No row means no template path or query, so the method returns the not-found message before
    ' any data access.
    If dr_ReportPath Is Nothing Then Return "Selected Report/Invoice Template does not exist."

    '---For SQL query---
    ls_SqlQuery = dr_ReportPath("sql_query")
    ' The WHERE insertion runs only when a clause is passed and the stored query is not empty; an
    ' empty clause inserts nothing.
    If Not IsNothing(ls_WhereClause) AndAlso Not String.IsNullOrEmpty(ls_SqlQuery) Then
      ls_SqlQuery = dr_ReportPath("sql_query").ToString.ToUpper()
      ' The query is upper-cased as a whole, literals included, and the clause goes in right after
      ' the last WHERE with no added spaces. For example, SELECT * FROM P WHERE X=1 plus " Y=2 AND
      ' " gives SELECT * FROM P WHERE Y=2 AND X=1. Without a WHERE, the index is -1 + 5 = 4.
      ls_SqlQuery = ls_SqlQuery.Insert(ls_SqlQuery.LastIndexOf("WHERE") + 5, ls_WhereClause)
    End If
    report.ReportPath = ls_ReportName
    ' VIEWER makes Load_report skip every export branch, so the document is only stored in session
    ' for display.
    report.sViewOption = "VIEWER"
    Current.Session("ViewOption") = report.sViewOption

    Dim cSQLNative As SQLNative
    Dim dsDataSet As DataSet
    Try
      cSQLNative = New SQLNative

      dsDataSet = New DataSet
      ' The DataSet is also stored under ReportDS so later requests can reach the same rows.
      dsDataSet = cSQLNative.ExecuteSqlDataSet(ls_SqlQuery, "ReportDS")
      cSQLNative = Nothing
      Current.Session("ReportDS") = dsDataSet
    Catch ex As Exception
      ' Any data-access failure jumps to the common exit and returns the exception message instead
      ' of loading the template.
      ActionReturnMsg = ex.Message
      GoTo ReportPath_Err
    End Try
    ' The template's existence is checked here, so Load_report's own missing-file branch is not
    ' reached from this path.
    If System.IO.File.Exists(Current.Server.MapPath(ls_ReportName)) Then
      Dim view As DataView = New DataView(dsDataSet.Tables(0))
      ' An optional DataView RowFilter narrows the first result table without re-running the
      ' query.
      If ls_rowFilter <> "" Then view.RowFilter = ls_rowFilter
      report.dsViewReport = view
      ' Nothing is passed as the group-by value. pFormulaCount and pReportSelection are this
      ' method's own copies, so Load_report's ByRef rewrites do not reach PrintReport's caller.
      ' The array arguments and lb_AppendFormula are passed through by reference.
      report.Load_report(pReportSelection, pFormulaCount, ls_formulaName, ls_formulaValue, lb_AppendFormula, Nothing)
      Dim key As String = "ReportDocument_" & pReportName
      ' The key is built from the report name, so different reports loaded in one session keep
      ' separate documents.
      Current.Session(key) = report.RptDoc_view_report
      Return String.Empty
    End If
    ' Reached when the report row exists but its .rpt file is not on disk.
    ActionReturnMsg = "Selected Report/Invoice Template does not exist."
ReportPath_Err:
    Return ActionReturnMsg
  End Function

  ''' <summary>
  ''' Resets every table-column field and the report state so each new instance starts with nothing
  ''' set. Insert_report and Update_report then write only the fields assigned afterwards.
  ''' </summary>
  Sub New()
    fpSetVariableToNothing()
  End Sub

  ''' <summary>
  ''' Fields mirroring the report table's columns. Integers are nullable and Guids compare against
  ''' Nothing, so unset fields can be told apart and left out of inserts and updates.
  ''' </summary>
  Private _ol_client_id As Int32?
  Private _report_id As Guid
  Private _name As String
  Private _description As String
  Private _sort_order As Int32?
  Private _code As String
  Private _user_id As Guid
  Private _report_type As String
  Private _flag_default As Int32?
  Private _query_select As String
  Private _query_from As String
  Private _query_where As String
  Private _query_order As String
  Private _parent_id As Guid
  Private _query_order_display As String
  Private _base_table_name As String
  Private _flag_system As Int32?
  Private _output_format As String
  Private _preview_image As String
  Private _report_category_id As String
  Private _header_path As String
  Private _footer_path As String
  Private _title As String
  Private _sql_query As String
  Private _tab_id As Guid
  Private _tab_msg As String
  Private _mreports_param01 As String
  Private _mreports_param02 As String
  Private _mreports_param03 As String
  Private _mreports_param04 As String
  Private _mreports_param05 As String
  Private _mreports_param06 As String
  Private _mreports_param07 As String
  Private _mreports_param08 As String
  Private _mreports_param09 As String
  Private _embedded_eval As String
  Private _find_array_nrelements As Int32?
  Private _find_array_nrrecords As Int32?
  Private _foundset_size As Int32?
  Private _foundset_pks As String
  Private _foundset_use As Int32?
  Private _report_file_join_id As Guid
  Private _flag_public As Int32?
  Private _find_array As String
  Private _find_array_dataproviders As String
  Private _shuffle As Int32?
  Private _flag_active As Int32?
  Private _IsCustom As Int32?
  Private _sViewOption As String

  ''' <summary>
  ''' The property is Int32 over a nullable field. Reading it before a value has been set converts
  ''' an empty nullable and throws InvalidOperationException; the same holds for every Int32
  ''' property backed by an Int32? field.
  ''' </summary>
  Public Property ol_client_id() As Int32
    Get
      Return _ol_client_id
    End Get
    Set(ByVal Value As Int32)
      _ol_client_id = Value
    End Set
  End Property
  ''' <summary>
  ''' Guid fields cannot be null; Nothing gives the default Guid, which the insert and update
  ''' methods treat as not set.
  ''' </summary>
  Public Property report_id() As Guid
    Get
      Return _report_id
    End Get
    Set(ByVal Value As Guid)
      _report_id = Value
    End Set
  End Property
  Public Property name() As String
    Get
      Return _name
    End Get
    Set(ByVal Value As String)
      _name = Value
    End Set
  End Property
  Public Property description() As String
    Get
      Return _description
    End Get
    Set(ByVal Value As String)
      _description = Value
    End Set
  End Property
  Public Property sort_order() As Int32
    Get
      Return _sort_order
    End Get
    Set(ByVal Value As Int32)
      _sort_order = Value
    End Set
  End Property
  Public Property code() As String
    Get
      Return _code
    End Get
    Set(ByVal Value As String)
      _code = Value
    End Set
  End Property
  Public Property user_id() As Guid
    Get
      Return _user_id
    End Get
    Set(ByVal Value As Guid)
      _user_id = Value
    End Set
  End Property
  Public Property report_type() As String
    Get
      Return _report_type
    End Get
    Set(ByVal Value As String)
      _report_type = Value
    End Set
  End Property
  Public Property flag_default() As Int32
    Get
      Return _flag_default
    End Get
    Set(ByVal Value As Int32)
      _flag_default = Value
    End Set
  End Property
  Public Property query_select() As String
    Get
      Return _query_select
    End Get
    Set(ByVal Value As String)
      _query_select = Value
    End Set
  End Property
  Public Property query_from() As String
    Get
      Return _query_from
    End Get
    Set(ByVal Value As String)
      _query_from = Value
    End Set
  End Property
  Public Property query_where() As String
    Get
      Return _query_where
    End Get
    Set(ByVal Value As String)
      _query_where = Value
    End Set
  End Property
  Public Property query_order() As String
    Get
      Return _query_order
    End Get
    Set(ByVal Value As String)
      _query_order = Value
    End Set
  End Property
  Public Property parent_id() As Guid
    Get
      Return _parent_id
    End Get
    Set(ByVal Value As Guid)
      _parent_id = Value
    End Set
  End Property
  Public Property query_order_display() As String
    Get
      Return _query_order_display
    End Get
    Set(ByVal Value As String)
      _query_order_display = Value
    End Set
  End Property
  Public Property base_table_name() As String
    Get
      Return _base_table_name
    End Get
    Set(ByVal Value As String)
      _base_table_name = Value
    End Set
  End Property
  Public Property flag_system() As Int32
    Get
      Return _flag_system
    End Get
    Set(ByVal Value As Int32)
      _flag_system = Value
    End Set
  End Property
  Public Property output_format() As String
    Get
      Return _output_format
    End Get
    Set(ByVal Value As String)
      _output_format = Value
    End Set
  End Property
  Public Property preview_image() As String
    Get
      Return _preview_image
    End Get
    Set(ByVal Value As String)
      _preview_image = Value
    End Set
  End Property
  Public Property report_category_id() As String
    Get
      Return _report_category_id
    End Get
    Set(ByVal Value As String)
      _report_category_id = Value
    End Set
  End Property
  Public Property header_path() As String
    Get
      Return _header_path
    End Get
    Set(ByVal Value As String)
      _header_path = Value
    End Set
  End Property
  Public Property footer_path() As String
    Get
      Return _footer_path
    End Get
    Set(ByVal Value As String)
      _footer_path = Value
    End Set
  End Property
  Public Property title() As String
    Get
      Return _title
    End Get
    Set(ByVal Value As String)
      _title = Value
    End Set
  End Property
  Public Property sql_query() As String
    Get
      Return _sql_query
    End Get
    Set(ByVal Value As String)
      _sql_query = Value
    End Set
  End Property
  Public Property tab_id() As Guid
    Get
      Return _tab_id
    End Get
    Set(ByVal Value As Guid)
      _tab_id = Value
    End Set
  End Property
  Public Property tab_msg() As String
    Get
      Return _tab_msg
    End Get
    Set(ByVal Value As String)
      _tab_msg = Value
    End Set
  End Property
  Public Property mreports_param01() As String
    Get
      Return _mreports_param01
    End Get
    Set(ByVal Value As String)
      _mreports_param01 = Value
    End Set
  End Property
  Public Property mreports_param02() As String
    Get
      Return _mreports_param02
    End Get
    Set(ByVal Value As String)
      _mreports_param02 = Value
    End Set
  End Property
  Public Property mreports_param03() As String
    Get
      Return _mreports_param03
    End Get
    Set(ByVal Value As String)
      _mreports_param03 = Value
    End Set
  End Property
  Public Property mreports_param04() As String
    Get
      Return _mreports_param04
    End Get
    Set(ByVal Value As String)
      _mreports_param04 = Value
    End Set
  End Property
  Public Property mreports_param05() As String
    Get
      Return _mreports_param05
    End Get
    Set(ByVal Value As String)
      _mreports_param05 = Value
    End Set
  End Property
  Public Property mreports_param06() As String
    Get
      Return _mreports_param06
    End Get
    Set(ByVal Value As String)
      _mreports_param06 = Value
    End Set
  End Property
  Public Property mreports_param07() As String
    Get
      Return _mreports_param07
    End Get
    Set(ByVal Value As String)
      _mreports_param07 = Value
    End Set
  End Property
  Public Property mreports_param08() As String
    Get
      Return _mreports_param08
    End Get
    Set(ByVal Value As String)
      _mreports_param08 = Value
    End Set
  End Property
  Public Property mreports_param09() As String
    Get
      Return _mreports_param09
    End Get
    Set(ByVal Value As String)
      _mreports_param09 = Value
    End Set
  End Property
  Public Property embedded_eval() As String
    Get
      Return _embedded_eval
    End Get
    Set(ByVal Value As String)
      _embedded_eval = Value
    End Set
  End Property
  Public Property find_array_nrelements() As Int32
    Get
      Return _find_array_nrelements
    End Get
    Set(ByVal Value As Int32)
      _find_array_nrelements = Value
    End Set
  End Property
  Public Property find_array_nrrecords() As Int32
    Get
      Return _find_array_nrrecords
    End Get
    Set(ByVal Value As Int32)
      _find_array_nrrecords = Value
    End Set
  End Property
  Public Property foundset_size() As Int32
    Get
      Return _foundset_size
    End Get
    Set(ByVal Value As Int32)
      _foundset_size = Value
    End Set
  End Property
  Public Property foundset_pks() As String
    Get
      Return _foundset_pks
    End Get
    Set(ByVal Value As String)
      _foundset_pks = Value
    End Set
  End Property
  Public Property foundset_use() As Int32
    Get
      Return _foundset_use
    End Get
    Set(ByVal Value As Int32)
      _foundset_use = Value
    End Set
  End Property
  Public Property report_file_join_id() As Guid
    Get
      Return _report_file_join_id
    End Get
    Set(ByVal Value As Guid)
      _report_file_join_id = Value
    End Set
  End Property
  Public Property flag_public() As Int32
    Get
      Return _flag_public
    End Get
    Set(ByVal Value As Int32)
      _flag_public = Value
    End Set
  End Property
  Public Property find_array() As String
    Get
      Return _find_array
    End Get
    Set(ByVal Value As String)
      _find_array = Value
    End Set
  End Property
  Public Property find_array_dataproviders() As String
    Get
      Return _find_array_dataproviders
    End Get
    Set(ByVal Value As String)
      _find_array_dataproviders = Value
    End Set
  End Property
  Public Property shuffle() As Int32
    Get
      Return _shuffle
    End Get
    Set(ByVal Value As Int32)
      _shuffle = Value
    End Set
  End Property
  Public Property flag_active() As Int32
    Get
      Return _flag_active
    End Get
    Set(ByVal Value As Int32)
      _flag_active = Value
    End Set
  End Property
  Public Property IsCustom() As Int32
    Get
      Return _IsCustom
    End Get
    Set(ByVal Value As Int32)
      _IsCustom = Value
    End Set
  End Property


  ''' <summary>
  ''' Clears every field, including the view, template path and document. Nullable integers lose
  ''' their value and Guids return to their default, which is the state Insert_report and
  ''' Update_report read as not set.
  ''' </summary>
  Private Sub fpSetVariableToNothing()
    _ol_client_id = Nothing
    _report_id = Nothing
    _name = Nothing
    _description = Nothing
    _sort_order = Nothing
    _code = Nothing
    _user_id = Nothing
    _report_type = Nothing
    _flag_default = Nothing
    _query_select = Nothing
    _query_from = Nothing
    _query_where = Nothing
    _query_order = Nothing
    _parent_id = Nothing
    _query_order_display = Nothing
    _base_table_name = Nothing
    _flag_system = Nothing
    _output_format = Nothing
    _preview_image = Nothing
    _report_category_id = Nothing
    _header_path = Nothing
    _footer_path = Nothing
    _title = Nothing
    _sql_query = Nothing
    _tab_id = Nothing
    _tab_msg = Nothing
    _mreports_param01 = Nothing
    _mreports_param02 = Nothing
    _mreports_param03 = Nothing
    _mreports_param04 = Nothing
    _mreports_param05 = Nothing
    _mreports_param06 = Nothing
    _mreports_param07 = Nothing
    _mreports_param08 = Nothing
    _mreports_param09 = Nothing
    _embedded_eval = Nothing
    _find_array_nrelements = Nothing
    _find_array_nrrecords = Nothing
    _foundset_size = Nothing
    _foundset_pks = Nothing
    _foundset_use = Nothing
    _report_file_join_id = Nothing
    _flag_public = Nothing
    _find_array = Nothing
    _find_array_dataproviders = Nothing
    _shuffle = Nothing
    _flag_active = Nothing
    _IsCustom = Nothing
    ' Properties and collections
    _dsViewReport = Nothing
    _ReportPath = Nothing
    _rptDoc_view_report = Nothing


  End Sub
  ''' <summary>
  ''' Adapter, DataSet and command builder are kept per instance and recreated by each Insert_report
  ''' or Update_report call; the builder derives INSERT and UPDATE commands from the adapter's
  ''' SELECT.
  ''' </summary>
  Private _da_report As SqlClient.SqlDataAdapter
  Private _ds_report As DataSet
  Private _cmdBuilder As SqlClient.SqlCommandBuilder

  ''' <summary>
  ''' Inserts one report row from whichever fields are set and returns True after the adapter
  ''' update. Database errors propagate to the caller.
  ''' </summary>
  Public Function Insert_report() As Boolean
    Dim dr_report As DataRow

    ' WHERE 1=2 returns no rows but still gives the table schema, so NewRow below has every report
    ' column.
    _da_report = New SqlClient.SqlDataAdapter("SELECT * FROM report WHERE 1=2;", CType(Current.Session("cnGlobal"), SqlClient.SqlConnection))
    _ds_report = New DataSet
    _da_report.Fill(_ds_report)
    ' The command builder must be attached before Update so the adapter can generate the INSERT
    ' from the SELECT * schema.
    _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_report)

    dr_report = _ds_report.Tables(0).NewRow
    dr_report.BeginEdit()

    ' Each column is assigned only when its field is set. Unset columns stay DBNull in the new
    ' row, so the database default or NULL applies.
    If _ol_client_id Is Nothing = False Then dr_report("ol_client_id") = _ol_client_id
    ' Guid fields use <> Nothing, which compares with the default Guid, because a Guid value
    ' cannot be tested with Is Nothing.
    If _report_id <> Nothing Then dr_report("report_id") = _report_id
    If _name Is Nothing = False Then dr_report("name") = _name
    If _description Is Nothing = False Then dr_report("description") = _description
    If _sort_order Is Nothing = False Then dr_report("sort_order") = _sort_order
    If _code Is Nothing = False Then dr_report("code") = _code
    If _user_id <> Nothing Then dr_report("user_id") = _user_id
    If _report_type Is Nothing = False Then dr_report("report_type") = _report_type
    If _flag_default Is Nothing = False Then dr_report("flag_default") = _flag_default
    If _query_select Is Nothing = False Then dr_report("query_select") = _query_select
    If _query_from Is Nothing = False Then dr_report("query_from") = _query_from
    If _query_where Is Nothing = False Then dr_report("query_where") = _query_where
    If _query_order Is Nothing = False Then dr_report("query_order") = _query_order
    If _parent_id <> Nothing Then dr_report("parent_id") = _parent_id
    If _query_order_display Is Nothing = False Then dr_report("query_order_display") = _query_order_display
    If _base_table_name Is Nothing = False Then dr_report("base_table_name") = _base_table_name
    If _flag_system Is Nothing = False Then dr_report("flag_system") = _flag_system
    If _output_format Is Nothing = False Then dr_report("output_format") = _output_format
    If _preview_image Is Nothing = False Then dr_report("preview_image") = _preview_image
    If _report_category_id Is Nothing = False Then dr_report("report_category_id") = _report_category_id
    If _header_path Is Nothing = False Then dr_report("header_path") = _header_path
    If _footer_path Is Nothing = False Then dr_report("footer_path") = _footer_path
    If _title Is Nothing = False Then dr_report("title") = _title
    If _sql_query Is Nothing = False Then dr_report("sql_query") = _sql_query
    If _tab_id <> Nothing Then dr_report("tab_id") = _tab_id
    If _tab_msg Is Nothing = False Then dr_report("tab_msg") = _tab_msg
    If _mreports_param01 Is Nothing = False Then dr_report("mreports_param01") = _mreports_param01
    If _mreports_param02 Is Nothing = False Then dr_report("mreports_param02") = _mreports_param02
    If _mreports_param03 Is Nothing = False Then dr_report("mreports_param03") = _mreports_param03
    If _mreports_param04 Is Nothing = False Then dr_report("mreports_param04") = _mreports_param04
    If _mreports_param05 Is Nothing = False Then dr_report("mreports_param05") = _mreports_param05
    If _mreports_param06 Is Nothing = False Then dr_report("mreports_param06") = _mreports_param06
    If _mreports_param07 Is Nothing = False Then dr_report("mreports_param07") = _mreports_param07
    If _mreports_param08 Is Nothing = False Then dr_report("mreports_param08") = _mreports_param08
    If _mreports_param09 Is Nothing = False Then dr_report("mreports_param09") = _mreports_param09
    If _embedded_eval Is Nothing = False Then dr_report("embedded_eval") = _embedded_eval
    If _find_array_nrelements Is Nothing = False Then dr_report("find_array_nrelements") = _find_array_nrelements
    If _find_array_nrrecords Is Nothing = False Then dr_report("find_array_nrrecords") = _find_array_nrrecords
    If _foundset_size Is Nothing = False Then dr_report("foundset_size") = _foundset_size
    If _foundset_pks Is Nothing = False Then dr_report("foundset_pks") = _foundset_pks
    If _foundset_use Is Nothing = False Then dr_report("foundset_use") = _foundset_use
    If _report_file_join_id <> Nothing Then dr_report("report_file_join_id") = _report_file_join_id
    If _flag_public Is Nothing = False Then dr_report("flag_public") = _flag_public
    If _find_array Is Nothing = False Then dr_report("find_array") = _find_array
    If _find_array_dataproviders Is Nothing = False Then dr_report("find_array_dataproviders") = _find_array_dataproviders
    If _shuffle Is Nothing = False Then dr_report("shuffle") = _shuffle
    If _flag_active Is Nothing = False Then dr_report("flag_active") = _flag_active
    If _IsCustom Is Nothing = False Then dr_report("IsCustom") = _IsCustom

    dr_report.EndEdit()

    _ds_report.Tables(0).Rows.Add(dr_report)
    ' Update sends the row added above as a single INSERT through the builder-generated command.
    _da_report.Update(_ds_report)

    Return True
  End Function
  ''' <summary>
  ''' Updates an existing row by id with whichever fields are set. It returns False when no row has
  ''' that id and True after a successful update.
  ''' </summary>
  Public Function Update_report(ByVal p_id As Guid) As Boolean
    Dim dr_report As DataRow

    ' The id comes from Guid.ToString, so the quoted literal is always in Guid format.
    _da_report = New SqlClient.SqlDataAdapter("SELECT * FROM report WHERE report_id = '" & p_id.ToString & "';", CType(Current.Session("cnGlobal"), SqlClient.SqlConnection))
    _ds_report = New DataSet
    _da_report.Fill(_ds_report)
    _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_report)

    ' Zero matching rows leaves nothing to edit, so the method returns False before touching the
    ' command builder's UPDATE.
    If _ds_report.Tables(0).Rows.Count = 0 Then
      Return False            ' Cannot update a non-existing record so exit now
    End If

    dr_report = _ds_report.Tables(0).Rows(0)
    dr_report.BeginEdit()


    ' Unset fields are skipped, so this method can change columns but never set one back to NULL;
    ' the stored values stay as they are.
    If _ol_client_id Is Nothing = False Then dr_report("ol_client_id") = _ol_client_id
    If _report_id <> Nothing Then dr_report("report_id") = _report_id
    If _name Is Nothing = False Then dr_report("name") = _name
    If _description Is Nothing = False Then dr_report("description") = _description
    If _sort_order Is Nothing = False Then dr_report("sort_order") = _sort_order
    If _code Is Nothing = False Then dr_report("code") = _code
    If _user_id <> Nothing Then dr_report("user_id") = _user_id
    If _report_type Is Nothing = False Then dr_report("report_type") = _report_type
    If _flag_default Is Nothing = False Then dr_report("flag_default") = _flag_default
    If _query_select Is Nothing = False Then dr_report("query_select") = _query_select
    If _query_from Is Nothing = False Then dr_report("query_from") = _query_from
    If _query_where Is Nothing = False Then dr_report("query_where") = _query_where
    If _query_order Is Nothing = False Then dr_report("query_order") = _query_order
    If _parent_id <> Nothing Then dr_report("parent_id") = _parent_id
    If _query_order_display Is Nothing = False Then dr_report("query_order_display") = _query_order_display
    If _base_table_name Is Nothing = False Then dr_report("base_table_name") = _base_table_name
    If _flag_system Is Nothing = False Then dr_report("flag_system") = _flag_system
    If _output_format Is Nothing = False Then dr_report("output_format") = _output_format
    If _preview_image Is Nothing = False Then dr_report("preview_image") = _preview_image
    If _report_category_id Is Nothing = False Then dr_report("report_category_id") = _report_category_id
    If _header_path Is Nothing = False Then dr_report("header_path") = _header_path
    If _footer_path Is Nothing = False Then dr_report("footer_path") = _footer_path
    If _title Is Nothing = False Then dr_report("title") = _title
    If _sql_query Is Nothing = False Then dr_report("sql_query") = _sql_query
    If _tab_id <> Nothing Then dr_report("tab_id") = _tab_id
    If _tab_msg Is Nothing = False Then dr_report("tab_msg") = _tab_msg
    If _mreports_param01 Is Nothing = False Then dr_report("mreports_param01") = _mreports_param01
    If _mreports_param02 Is Nothing = False Then dr_report("mreports_param02") = _mreports_param02
    If _mreports_param03 Is Nothing = False Then dr_report("mreports_param03") = _mreports_param03
    If _mreports_param04 Is Nothing = False Then dr_report("mreports_param04") = _mreports_param04
    If _mreports_param05 Is Nothing = False Then dr_report("mreports_param05") = _mreports_param05
    If _mreports_param06 Is Nothing = False Then dr_report("mreports_param06") = _mreports_param06
    If _mreports_param07 Is Nothing = False Then dr_report("mreports_param07") = _mreports_param07
    If _mreports_param08 Is Nothing = False Then dr_report("mreports_param08") = _mreports_param08
    If _mreports_param09 Is Nothing = False Then dr_report("mreports_param09") = _mreports_param09
    If _embedded_eval Is Nothing = False Then dr_report("embedded_eval") = _embedded_eval
    If _find_array_nrelements Is Nothing = False Then dr_report("find_array_nrelements") = _find_array_nrelements
    If _find_array_nrrecords Is Nothing = False Then dr_report("find_array_nrrecords") = _find_array_nrrecords
    If _foundset_size Is Nothing = False Then dr_report("foundset_size") = _foundset_size
    If _foundset_pks Is Nothing = False Then dr_report("foundset_pks") = _foundset_pks
    If _foundset_use Is Nothing = False Then dr_report("foundset_use") = _foundset_use
    If _report_file_join_id <> Nothing Then dr_report("report_file_join_id") = _report_file_join_id
    If _flag_public Is Nothing = False Then dr_report("flag_public") = _flag_public
    If _find_array Is Nothing = False Then dr_report("find_array") = _find_array
    If _find_array_dataproviders Is Nothing = False Then dr_report("find_array_dataproviders") = _find_array_dataproviders
    If _shuffle Is Nothing = False Then dr_report("shuffle") = _shuffle
    If _flag_active Is Nothing = False Then dr_report("flag_active") = _flag_active
    If _IsCustom Is Nothing = False Then dr_report("IsCustom") = _IsCustom

    dr_report.EndEdit()

    ' Only the edited row is sent, through the UPDATE the command builder generated from the
    ' SELECT.
    _da_report.Update(_ds_report)

    Return True
  End Function
  ''' <summary>
  ''' Deletes the report row with the given id and returns True when SQLNative.ExecuteSql returns a
  ''' non-zero value.
  ''' </summary>
  Public Function Delete_report(ByVal p_id As Guid) As Boolean
    Dim ls_SQL As String
    Dim cSQLNative As SQLNative

    ls_SQL = "DELETE FROM report WHERE report_id = '" & p_id.ToString & "';"

    cSQLNative = New SQLNative

    ' The False argument is passed through to SQLNative unchanged, and the return value is
    ' compared with zero.
    Return cSQLNative.ExecuteSql(ls_SQL, False) <> 0

  End Function

  ''' <summary>
  ''' Returns the display name of a report: title for non-system custom reports, name for the
  ''' others. Single quotes in the id are doubled before the id goes into the query.
  ''' </summary>
  Public Shared Function GetReportName(ByVal rpID As String) As String
    Dim cSQLNative As New SQLNative
    ' Example: a row with flag_system 0 and IsCustom 1 returns its title; a row with flag_system 1
    ' returns name, whatever its IsCustom value.
    Dim strSql As String = "select Case WHEN flag_system=0 AND IsCustom =1 THEN title else name END AS name from report where report_id='" & Replace(rpID, "'", "''") & "';"
    Return cSQLNative.ExecuteScalar(strSql)
  End Function
  ''' <summary>
  ''' Looks up a report id by exact name, doubling single quotes in the name. When several rows
  ''' share the name, the scalar is the first row returned.
  ''' </summary>
  Public Shared Function GetReportID(ByVal ReportName As String) As Guid
    Dim cSQLNative As New SQLNative
    Dim strSql As String = "select report_id from report where name='" & Replace(ReportName, "'", "''") & "';"
    Dim resultID As Object = cSQLNative.ExecuteScalar(strSql)
    ' No match returns Nothing, which in a Guid function becomes the default Guid rather than a
    ' null reference.
    If resultID Is Nothing Then
      Return Nothing
    Else
      Return CType(resultID, Guid)
    End If
  End Function
  ''' <summary>
  ''' True when the report with this id has a name, has no sql_query and is the parent of at least
  ''' one other report row.
  ''' </summary>
  Public Shared Function fp_IsCategory(ByVal pRptID As String) As Boolean
    Dim sQuery As String
    ' The correlated subquery counts children whose parent_id points at the outer row, so a report
    ' with a query or without children counts as zero.
    sQuery = "SELECT count(report_id) FROM report R WHERE (name is not null) AND sql_query IS NULL AND"
    sQuery = sQuery & "(SELECT COUNT(*) FROM report WHERE parent_id=R.report_id) > 0 AND report_id = '" & Replace(pRptID, "'", "''") & "';"
    sQuery = gf_ExecuteQueryScalar(sQuery, Current.Session("cnGlobal"))
    ' A non-numeric or empty scalar is treated as 0, so a failed or empty lookup returns False
    ' instead of failing in CDbl.
    If Not IsNumeric(sQuery) Then
      sQuery = "0"
    End If

    ' The count is either 0 or 1 for a single id, so any positive value marks the report as a
    ' category.
    If CDbl(sQuery) > 0 Then
      fp_IsCategory = True
    Else
      fp_IsCategory = False
    End If
  End Function

End Class
End Namespace
