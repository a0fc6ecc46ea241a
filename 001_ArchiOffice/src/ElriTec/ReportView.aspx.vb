' Serves report documents held in session state, either inside the Crystal viewer or as a redirect
' to a PDF, RTF or CSV file under ReportExport whose name comes from the report's file path plus
' the session user id. Each report shown is added to a per-session ArrayList, "ReportObjects",
' which holds at most ten live entries. The report's slot number is written to lblReportIndex, so
' viewer navigation and refresh postbacks can bind the same document again through
' fp_ReLinkReport. A request carrying IsClosing closes and disposes the slot named by its ID. For
' invoice review, InitCrystalViewer loads a template, applies the session's database logon and
' builds a record selection formula, then stores the document as crReportDocument.
#Region "Imports..."

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Collections.Generic
Imports System.IO
Imports System.Web

#End Region

Namespace ElriTec
Partial Public Class ReportView
    Inherits System.Web.UI.Page

#Region "Page Load..."

    ''' <summary>
    ''' Handles every request for the page: the closing case releases a stored report, and every
    ''' other case picks a session document by ViewOption and either binds it to the viewer or
    ''' redirects to an export file.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session's stored ID must match the current SessionID. If it does not, an expiry
        ' message is written and Response.End stops the request, so nothing below runs.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields pass the product flavor and product mode to client script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' This runs on every request from that caller, postbacks and closing requests included, so
        ' a fresh crReportDocument is built each time.
        If Session("CalledFrom") = "Billing/InvReview.aspx" Then
            InitCrystalViewer()
        End If
        ' In the closing case, ID is the slot index that was earlier written to lblReportIndex. A
        ' missing list, a non-numeric ID or an out-of-range index lands in the Catch, which still
        ' disposes the viewer.
        If Request.QueryString("IsClosing") IsNot Nothing Then
            Try
                Page.ClientScript.RegisterClientScriptBlock(GetType(ReportView), "ExpWinScript", "<script language=Javascript> window.close();</script>")
                Dim SID As String = Request("ID")
                Dim Report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim ReportList As New ArrayList()
                ReportList = CType(Session.Item("ReportObjects"), ArrayList)
                Report = CType(ReportList.Item(CInt(SID)), CrystalDecisions.CrystalReports.Engine.ReportDocument)
                If Report IsNot Nothing Then
                    Report.Close()
                    Report.Dispose()

                End If
                ' The slot is set to Nothing rather than removed, so the indexes held by other
                ' open report windows still point at their own documents.
                ReportList(CInt(SID)) = Nothing
                Session.Item("ReportObjects") = ReportList
                CrystalReportViewer1.Dispose()
            Catch
                CrystalReportViewer1.Dispose()
            End Try
        Else
            ' Every other request shows the full viewer toolbar at 100% zoom with no tool panel.
            CrystalReportViewer1.DisplayToolbar = True
            CrystalReportViewer1.HasPrintButton = True
            CrystalReportViewer1.HasExportButton = True
            CrystalReportViewer1.HasDrillUpButton = True
            CrystalReportViewer1.HasDrilldownTabs = True
            CrystalReportViewer1.HasRefreshButton = True
            CrystalReportViewer1.HasSearchButton = True
            CrystalReportViewer1.HasGotoPageButton = True
            CrystalReportViewer1.HasPageNavigationButtons = True
            CrystalReportViewer1.HasZoomFactorList = True
            CrystalReportViewer1.DisplayStatusbar = True
            CrystalReportViewer1.EnableDrillDown = True
            CrystalReportViewer1.Zoom(100)
            CrystalReportViewer1.ToolPanelView = CrystalDecisions.[Web].ToolPanelViewType.None
            ' Invoice documents are stored under "InvoicePDF" plus the invoice id. SessionName is
            ' used as the id only when it is numeric, so SessionName=42 gives the key
            ' "InvoicePDF42", and a missing or non-numeric value gives plain "InvoicePDF".
            If Session("CalledFrom") = "Invoices" Then
                Dim InvID As String
                If Request.QueryString("SessionName") IsNot Nothing AndAlso IsNumeric(Request.QueryString("SessionName")) = True Then
                    InvID = Request.QueryString("SessionName")
                Else
                    InvID = ""
                End If

                Select Case Session("ViewOption")
                    Case "PDF"
                        Response.Clear()
                        Response.ContentType = "Application/pdf"
                        ' If nothing is stored under the invoice key, nothing is written here, and
                        ' execution goes on to the key removal and the checks after the branch.
                        If HttpContext.Current.Session("InvoicePDF" & InvID) IsNot Nothing Then
                            Dim pdfFileName As String = System.IO.Path.GetFileName(CType(Session("InvoicePDF" & InvID),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                            ' On either side of the custom-folder test, the current report is
                            ' registered in ReportObjects before the redirect. Redirect ends the
                            ' response, so the registration at the end of Page_Load does not run a
                            ' second time.
                            If CType(Session("InvoicePDF" & InvID), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                ' The export name replaces ".rpc" with "_" plus the user id and
                                ' the new extension. For example, "Invoice A.rpc" with user 7
                                ' becomes "../ReportExport/Invoice A_7.pdf". A name without ".rpc"
                                ' is passed through unchanged.
                                Response.Redirect("../ReportExport/" & pdfFileName.Replace(".rpc", "_" & HttpContext.Current.Session("gs_user_id") & ".pdf"))
                            Else
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                Response.Redirect("../ReportExport/" & pdfFileName.Replace(".rpc", "_" & HttpContext.Current.Session("gs_user_id") & ".pdf"))
                            End If
                        End If

                    Case "RTF"
                        Response.Clear()
                        Response.ContentType = "Application/rtf"

                        If HttpContext.Current.Session("InvoicePDF" & InvID) IsNot Nothing Then
                            Dim rtf As String = System.IO.Path.GetFileName(CType(Session("InvoicePDF" & InvID),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                            If CType(Session("InvoicePDF" & InvID), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                Response.Redirect("../ReportExport/" & rtf.Replace(".rpc", "_" & HttpContext.Current.Session("gs_user_id") & ".rtf"))
                            Else
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                Response.Redirect("../ReportExport/" & rtf.Replace(".rpc", "_" & HttpContext.Current.Session("gs_user_id") & ".rtf"))
                            End If
                        End If
                    ' When no invoice document is stored, the viewer shows crReportDocument.
                    ' Otherwise it shows the invoice document and also records it as
                    ' currentReport, so the registration below picks that document first.
                    Case Else
                        If CType(Session("InvoicePDF" & InvID), CrystalDecisions.CrystalReports.Engine.ReportDocument) Is Nothing Then
                            CrystalReportViewer1.ReportSource = CType(HttpContext.Current.Session("crReportDocument"), ReportDocument)
                        Else
                            CrystalReportViewer1.ReportSource = CType(HttpContext.Current.Session("InvoicePDF" & InvID), ReportDocument)
                            Session("currentReport") = Session("InvoicePDF" & InvID)
                        End If
                End Select
                ' The invoice key is cleared after use, so a later request with the same id finds
                ' nothing under it and, in the viewer case, falls back to crReportDocument.
                Session.Remove("InvoicePDF" & InvID)
            Else
                ' For every other caller, SessionName is itself the session key of the document. A
                ' missing key makes the CType give Nothing, and the FilePath access then throws.
                Select Case Session("ViewOption")
                    Case "PDF"
                        Response.Clear()
                        Response.ContentType = "Application/pdf"
                        Dim pdfFileName As String = System.IO.Path.GetFileName(CType(Session(Request.QueryString("SessionName")),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                        If CType(Session(Request.QueryString("SessionName")),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            ' In this branch ".rpt" is replaced. For example, "Sales.rpt" for user
                            ' u1 redirects to "../ReportExport/Sales_u1.pdf".
                            Response.Redirect("../ReportExport/" & pdfFileName.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".pdf"))
                        Else
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            Response.Redirect("../ReportExport/" & pdfFileName.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".pdf"))
                        End If
                    ' VIEWER binds the named document directly and does not redirect.
                    Case "VIEWER"
                        CrystalReportViewer1.ReportSource = CType(Session(Request.QueryString("SessionName")), ReportDocument)
                    Case "RTF"
                        Response.Clear()
                        Response.ContentType = "Application/rtf"
                        Dim rtfFileName As String = System.IO.Path.GetFileName(CType(Session(Request.QueryString("SessionName")),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                        If CType(Session(Request.QueryString("SessionName")),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            Response.Redirect("../ReportExport/" & rtfFileName.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".rtf"))
                        Else
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            Response.Redirect("../ReportExport/" & rtfFileName.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".rtf"))
                        End If
                    ' EXPORT sends an xls content type, but the redirect target takes the ".csv"
                    ' extension.
                    Case "EXPORT"
                        Response.Clear()
                        Response.ContentType = "Application/xls"
                        Dim csvFileName As String = System.IO.Path.GetFileName(CType(Session(Request.QueryString("SessionName")),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                        If CType(Session(Request.QueryString("SessionName")),
                                                                CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            Response.Redirect("../ReportExport/" & csvFileName.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".csv"))
                        Else
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            Response.Redirect("../ReportExport/" & csvFileName.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".csv"))
                        End If
                End Select
            End If
            ' When currentReport exists but its ReportSource is Nothing, the user gets an alert,
            ' the viewer is disposed and registration is skipped.
            If Session("currentReport") IsNot Nothing AndAlso CType(HttpContext.Current.Session("currentReport"), ReportDocument).ReportSource Is Nothing Then
                Dim strExcepMsgReportObjNull As String = "This Page has lost the report connection.Please enable downloads in your browser\'s security settings and try again."
                Page.ClientScript.RegisterClientScriptBlock(GetType(ReportView), "InfoAlert", "<script language=Javascript> alert('" & strExcepMsgReportObjNull & "');</script>")
                CrystalReportViewer1.Dispose()
                Exit Sub
            End If
            ' Registration happens only on first load, with currentReport taking precedence over
            ' crReportDocument. Later postbacks bind again through the index kept in
            ' lblReportIndex.
            If Page.IsPostBack = False Then
                If Session("currentReport") IsNot Nothing Then
                    fp_AddSessionArray("currentReport")
                ElseIf Session("crReportDocument") IsNot Nothing Then
                    fp_AddSessionArray("crReportDocument")
                End If
            End If
        End If
    End Sub

#End Region

#Region "To Initialize the Report Template."

    ''' <summary>
    ''' Loads an invoice template, applies the session logon, combines the template's selection
    ''' formula with a caller-specific filter, and publishes the result as crReportDocument and as
    ''' the viewer source. It returns False when the template cannot be loaded or any later step
    ''' throws; otherwise it returns True.
    ''' </summary>
    Private Function InitCrystalViewer() As Boolean
        Try
            Dim objRpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim crTableLogOnInfos As New CrystalDecisions.Shared.TableLogOnInfos
            Dim crTableLogOnInfo As New CrystalDecisions.Shared.TableLogOnInfo
            Dim crConnectionInfo As New CrystalDecisions.Shared.ConnectionInfo
            Dim strFileName As String
            Dim strExistingFormula As String
            Dim strAppendFormula As String
            ' For these two callers, the file name is taken from Report_Name before the template
            ' choice below.
            If Session.Item("CalledFrom") = "Billing\InvReview.aspx" Or Session.Item("CalledFrom") = "Billing\BReview.aspx" Then
                Session.Item("s_FileName") = Session.Item("Report_Name")
            End If
            strFileName = Session.Item("s_FileName")
            Try
                ' The comparison ignores case. "stipulated sum" selects Stipulated Sum.rpt and any
                ' other name selects Invoice A.rpt. If s_FileName is Nothing, ToString throws, and
                ' the inner Catch disposes the document and returns False.
                If Session("s_FileName").ToString().ToLower() = "stipulated sum" Then
                    Session("s_FileName") = GetCorrectPath(Request.PhysicalApplicationPath, "\Stipulated Sum.rpt")
                Else
                    Session("s_FileName") = GetCorrectPath(Request.PhysicalApplicationPath, "\Invoice A.rpt")
                End If

                ' When GetCorrectPath found no file, the path is empty, Load throws, and the Catch
                ' below returns False.
                objRpt.Load(Session.Item("s_FileName"))
            Catch strExcepLoadObjectReport As Exception
                objRpt.Dispose()
                Return False
            End Try
            Dim strMessage As String = ""

            ' The logon is applied before the formula is read or changed.
            Call Use_in_proc_RAS(objRpt, strMessage)

            ' The review filter matches one invoice number, quoted as a string. For example,
            ' IR_InvNum "INV-5" gives {invoice.invoice_number}='INV-5'.
            If Session("CalledFrom") = "Billing/InvReview.aspx" Then
                Session.Item("TempCalledFrom") = "Billing/InvReview.aspx"
                strExistingFormula = objRpt.RecordSelectionFormula.Trim
                strAppendFormula = "{invoice.invoice_number}='" & Session.Item("IR_InvNum") & "'"
            ElseIf Session("CalledFrom") = "Billing\BR.aspx" Then
                strExistingFormula = objRpt.RecordSelectionFormula.Trim
                If Session.Item("BR_TEDProjectID") IsNot Nothing Then
                    ' A trailing comma is dropped before the id list goes into IN[...]. For
                    ' example, "3,7," becomes {Project.ProjectID} IN[3,7]. When BR_TEDProjectID is
                    ' absent, no filter is appended.
                    If Session("BR_TEDProjectID").ToString().EndsWith(",") Then
                        Session("BR_TEDProjectID") = Session("BR_TEDProjectID").ToString().Substring(0, Session("BR_TEDProjectID").ToString().Length - 1)
                    End If
                    strAppendFormula = "{Project.ProjectID} IN[" & Session("BR_TEDProjectID") & "]"
                End If
            Else
                ' No filter is appended here. strAppendFormula stays Nothing, which VB string
                ' comparison treats as equal to "", so only the existing-formula case below can
                ' apply.
                strExistingFormula = objRpt.RecordSelectionFormula.ToString
            End If
            ' The three blocks exclude one another, and when both formulas are empty the
            ' template's formula is left as it was. A side not already starting with "(" is
            ' wrapped, so "{a}=1" and "{b}=2" become "({a}=1) AND ({b}=2)".
            If strExistingFormula <> "" And strAppendFormula <> "" Then
                If strExistingFormula <> "" Then
                    strExistingFormula = strExistingFormula.Trim
                    If Not (strExistingFormula.StartsWith("(")) Then
                        strExistingFormula = "(" + strExistingFormula & ")"
                    End If
                End If
                If strAppendFormula <> "" Then
                    strAppendFormula = strAppendFormula.Trim
                    If Not strAppendFormula.StartsWith("(") Then
                        strAppendFormula = "(" + strAppendFormula + ")"
                    End If
                End If
                ' When both filters exist, both must hold.
                objRpt.RecordSelectionFormula = strExistingFormula & " AND " & strAppendFormula
            End If

            ' With only the template's formula present, it is wrapped if needed and written back.
            If strExistingFormula <> "" And strAppendFormula = "" Then
                If strExistingFormula <> "" Then
                    strExistingFormula = strExistingFormula.Trim
                    If Not (strExistingFormula.StartsWith("(")) Then
                        strExistingFormula = "(" + strExistingFormula & ")"
                    End If
                End If
                objRpt.RecordSelectionFormula = strExistingFormula
            End If
            ' With only the caller's filter present, that filter becomes the whole selection
            ' formula.
            If strExistingFormula = "" And strAppendFormula <> "" Then
                If strAppendFormula <> "" Then
                    strAppendFormula = strAppendFormula.Trim
                    If Not strAppendFormula.StartsWith("(") Then
                        strAppendFormula = "(" + strAppendFormula + ")"
                    End If
                End If
                objRpt.RecordSelectionFormula = strAppendFormula
            End If
            ' Page_Load registers this stored document and falls back to it in the invoice viewer
            ' case.
            Session.Item("crReportDocument") = objRpt
            CrystalReportViewer1.EnableViewState = True
            CrystalReportViewer1.ReportSource = objRpt
            If System.Globalization.CultureInfo.CurrentCulture.Name = "en-AU" Or System.Globalization.CultureInfo.CurrentCulture.Name = "en-NZ" Then
            End If
        Catch excepLoadObjectReport As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Looks only in the immediate subfolders of RootDir, not RootDir itself or anything deeper,
    ''' and returns the first folder path plus FileName that exists. For example, root "C:\App\"
    ''' with a subfolder "Reports" gives "C:\App\Reports\Invoice A.rpt". FileName is appended
    ''' directly, so it must begin with a backslash. A missing root or no match returns
    ''' String.Empty.
    ''' </summary>
    Private Function GetCorrectPath(ByVal RootDir As String, ByVal FileName As String) As String
        Dim ReturnValue As String = ""
        If (System.IO.Directory.Exists(RootDir)) Then
            Dim bOK As Boolean = False
            For Each Value As String In System.IO.Directory.GetDirectories(RootDir)
                ReturnValue = Value & FileName
                bOK = System.IO.File.Exists(ReturnValue)
                If bOK Then
                    Exit For
                End If
            Next
            If bOK Then
                Return ReturnValue
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' This gives every table of the report the database logon of this session (server, database,
    ''' user and password). Any error is returned in pMessage, which is empty otherwise.
    ''' </summary>
    Private Sub Use_in_proc_RAS(ByVal pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef pMessage As String)
        Try
            ' One logon object, filled from the session values, is applied to each table in turn.
            Dim crTableLogOnInfo As New CrystalDecisions.Shared.TableLogOnInfo
            crTableLogOnInfo.ConnectionInfo.ServerName = Session.Item("gs_ServerName")
            crTableLogOnInfo.ConnectionInfo.DatabaseName = Session.Item("gs_InitialCatalog")
            crTableLogOnInfo.ConnectionInfo.UserID = Session.Item("gs_saUID")
            crTableLogOnInfo.ConnectionInfo.Password = Session.Item("gs_saPWD")
            For iTable As Integer = 0 To pReport.Database.Tables.Count - 1
                pReport.Database.Tables(iTable).ApplyLogOnInfo(crTableLogOnInfo)
            Next
            pMessage = ""
        Catch excepLogOn As Exception
            pMessage = excepLogOn.Message
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Adds the document stored under the session key pSession to the end of ReportObjects and
    ''' writes its slot number to lblReportIndex.
    ''' </summary>
    Private Sub fp_AddSessionArray(ByRef pSession As String)

        '**************************************************************
        '  Description: Different sessions' object save (10 Maximum)
        '  Parameters: pSession - Session Variable 
        '  Returns: nil
        '**************************************************************--*/
        Dim iLoop As Integer
        Dim iCount As Integer
        Dim iIndex As Integer
        Dim objRptList As ArrayList
        If Session.Item("ReportObjects") IsNot Nothing Then
            objRptList = CType(Session.Item("ReportObjects"), ArrayList)
        Else
            objRptList = New ArrayList
        End If

        ' Only live slots are counted; slots set to Nothing by closing or trimming do not count
        ' toward the limit.
        For iLoop = 0 To objRptList.Count - 1
            If objRptList(iLoop) IsNot Nothing Then
                iCount += 1
            End If
        Next

        ' At exactly ten live documents, the five oldest live ones are closed and disposed first.
        ' Entries are only ever appended, so the earliest slots hold the oldest documents.
        If iCount = 10 Then
            fp_RemoveSessionArray(objRptList, 5)
        End If
        ' The new slot is always the current list length, and freed slots are never reused. For
        ' example, twelve slots with ten live gives index 12 after trimming.
        iIndex = objRptList.Count

        objRptList.Add(CType(Session(pSession), ReportDocument))
        lblReportIndex.Text = CStr(iIndex)
        iIndex = iIndex + 1
        ' The list is written back so a newly created list is kept in the session.
        Session.Item("ReportObjects") = objRptList

    End Sub

    ''' <summary>
    ''' Walks the list from the start and, while pLimit is above zero, closes and disposes each live
    ''' document, sets its slot to Nothing and counts pLimit down. Slots that are already Nothing
    ''' are skipped and not counted.
    ''' </summary>
    Private Sub fp_RemoveSessionArray(ByRef sArray As ArrayList, ByRef pLimit As Integer)

        '**************************************************************
        '  Description: Dispose Report object
        '  Returns: nil
        '**************************************************************--*/


        Dim iLoop As Integer
        Dim objReport As ReportDocument

        For iLoop = 0 To sArray.Count - 1
            If pLimit <> 0 Then
                objReport = New ReportDocument
                objReport = CType(sArray(iLoop), ReportDocument)
                If objReport IsNot Nothing Then
                    objReport.Close()
                    objReport.Dispose()
                    sArray.Item(iLoop) = Nothing
                    pLimit = pLimit - 1
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Binds the viewer again to the document whose slot index lblReportIndex carries across
    ''' postbacks. If that slot was cleared by closing or trimming, the viewer source is Nothing and
    ''' the user is told to reopen the report. Any exception, such as an empty label or a missing
    ''' list, is caught and ignored.
    ''' </summary>
    Protected Sub fp_ReLinkReport()
        Try
            Dim ReportIndex As String = lblReportIndex.Text
            Dim Report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim ReportList As New ArrayList()
            ReportList = CType(Session.Item("ReportObjects"), ArrayList)
            Report = CType(ReportList.Item(CInt(ReportIndex)), CrystalDecisions.CrystalReports.Engine.ReportDocument)
            CrystalReportViewer1.ReportSource = Report
            If CrystalReportViewer1.ReportSource Is Nothing Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(ReportView), "Alert Message", "<script language=Javascript> alert('Your session was expired. Please reopen your Report/Invoice.' ); </script>")
            End If
        Catch
        End Try
    End Sub

#Region " Sub routines dummy..."
    Protected Sub CrystalReportViewer1_DataBinding(ByVal sender As Object, ByVal e As EventArgs) Handles CrystalReportViewer1.DataBinding
    End Sub

    ''' <summary>
    ''' Each page move binds the viewer again to the stored document through fp_ReLinkReport.
    ''' </summary>
    Private Sub CrystalReportViewer1_Navigate(ByVal source As Object, ByVal e As CrystalDecisions.Web.NavigateEventArgs) Handles CrystalReportViewer1.Navigate
        fp_ReLinkReport()
    End Sub

    ''' <summary>
    ''' A refresh binds the viewer again to the stored document through fp_ReLinkReport.
    ''' </summary>
    Private Sub CrystalReportViewer1_ReportRefresh(ByVal source As Object, ByVal e As CrystalDecisions.Web.ViewerEventArgs) Handles CrystalReportViewer1.ReportRefresh
        fp_ReLinkReport()
    End Sub

#End Region

End Class
End Namespace
