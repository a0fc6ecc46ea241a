' Plain stand-in for the report viewer web control of Crystal Reports (CrystalDecisions.Web); it is
' not the real library. Only the members the web application uses. It renders the report in
' ReportSource as plain HTML: a toolbar (Refresh and page navigation, which post back and raise
' ReportRefresh and Navigate), the report's title (its file name), a table of its formula fields
' and their values, a table of the selected rows, and a status line with the number of records.
' Like the real viewer it does not keep its report across postbacks: the page sets ReportSource
' on every request.

Imports System.Collections.Generic
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Web

    Public Delegate Sub NavigateEventHandler(ByVal source As Object, ByVal e As NavigateEventArgs)
    Public Delegate Sub RefreshEventHandler(ByVal source As Object, ByVal e As ViewerEventArgs)

    Public Class ViewerEventArgs
        Inherits EventArgs
    End Class

    Public Class NavigateEventArgs
        Inherits ViewerEventArgs
    End Class

    Public Enum ToolPanelViewType
        None = 0
    End Enum

    Public Class CrystalReportViewer
        Inherits WebControl
        Implements IPostBackEventHandler

        Private _zoom As Integer = 100

        Public Event Navigate As NavigateEventHandler
        Public Event ReportRefresh As RefreshEventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        ''' <summary>The report to show: a ReportDocument.</summary>
        Public Property ReportSource As Object

        Public Property DisplayToolbar As Boolean = True
        ''' <summary>
        ''' Of these switches the stub reads only DisplayToolbar, HasRefreshButton,
        ''' HasPageNavigationButtons and DisplayStatusbar; the print, export, drill, search,
        ''' go-to-page and zoom-list flags, EnableDrillDown and ToolPanelView change nothing here,
        ''' unlike the real viewer, which shows or hides those parts.
        ''' </summary>
        Public Property HasPrintButton As Boolean = True
        Public Property HasExportButton As Boolean = True
        Public Property HasDrillUpButton As Boolean = True
        Public Property HasDrilldownTabs As Boolean = True
        Public Property HasRefreshButton As Boolean = True
        Public Property HasSearchButton As Boolean = True
        Public Property HasGotoPageButton As Boolean = True
        Public Property HasPageNavigationButtons As Boolean = True
        Public Property HasZoomFactorList As Boolean = True
        Public Property DisplayStatusbar As Boolean = True
        Public Property EnableDrillDown As Boolean = True
        Public Property ToolPanelView As ToolPanelViewType

        ''' <summary>Sets the zoom in percent; rendered as the data-zoom attribute.</summary>
        Public Sub Zoom(ByVal zoomFactor As Integer)
            _zoom = zoomFactor
        End Sub

        ''' <summary>A disposed viewer shows no report.</summary>
        Public Overrides Sub Dispose()
            ReportSource = Nothing
            MyBase.Dispose()
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Page.ClientScript.ValidateEvent(UniqueID, eventArgument)
            If eventArgument = "Refresh" Then
                RaiseEvent ReportRefresh(Me, New ViewerEventArgs())
            ElseIf eventArgument IsNot Nothing AndAlso eventArgument.StartsWith("Navigate", StringComparison.Ordinal) Then
                ' Navigation moves no page here, since the report renders as one page, and these
                ' event arguments carry no page numbers, unlike the real NavigateEventArgs with
                ' CurrentPageNumber and NewPageNumber.
                RaiseEvent Navigate(Me, New NavigateEventArgs())
            End If
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute("data-zoom", _zoom.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim report As ReportDocument = TryCast(ReportSource, ReportDocument)
            If DisplayToolbar Then RenderToolbar(writer)
            If report Is Nothing Then Return

            Dim columns As DataColumn() = Nothing
            Dim rows As List(Of DataRow)
            Try
                rows = report.SelectedRows(columns)
            Catch ex As Exception
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "report-error")
                writer.RenderBeginTag(HtmlTextWriterTag.Div)
                writer.WriteEncodedText(ex.Message)
                writer.RenderEndTag()
                Return
            End Try

            writer.AddAttribute(HtmlTextWriterAttribute.Class, "report-title")
            writer.RenderBeginTag(HtmlTextWriterTag.H2)
            writer.WriteEncodedText(report.Title)
            writer.RenderEndTag()

            If report.DataDefinition.FormulaFields.Count > 0 Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "report-formulas")
                writer.RenderBeginTag(HtmlTextWriterTag.Table)
                For Each f As FormulaFieldDefinition In report.DataDefinition.FormulaFields
                    writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                    writer.RenderBeginTag(HtmlTextWriterTag.Th)
                    writer.WriteEncodedText(f.Name)
                    writer.RenderEndTag()
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.WriteEncodedText(f.DisplayText)
                    writer.RenderEndTag()
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            End If

            writer.AddAttribute(HtmlTextWriterAttribute.Class, "report-rows")
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            For Each c As DataColumn In columns
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.WriteEncodedText(c.ColumnName)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            For Each r As DataRow In rows
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                For Each c As DataColumn In columns
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.WriteEncodedText(ReportDocument.CellText(r(c)))
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()

            If DisplayStatusbar Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "report-status")
                writer.RenderBeginTag(HtmlTextWriterTag.Div)
                writer.WriteEncodedText("Records: " & rows.Count)
                writer.RenderEndTag()
            End If
        End Sub

        ''' <summary>Refresh, and First / Previous / Next / Last (the report is one page).</summary>
        Private Sub RenderToolbar(ByVal writer As HtmlTextWriter)
            If Not HasRefreshButton AndAlso Not HasPageNavigationButtons Then Return
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "report-toolbar")
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            If HasRefreshButton Then RenderToolbarLink(writer, "Refresh", "Refresh")
            If HasPageNavigationButtons Then
                For Each name As String In New String() {"First", "Previous", "Next", "Last"}
                    RenderToolbarLink(writer, name, "Navigate" & name)
                Next
            End If
            writer.RenderEndTag()
        End Sub

        Private Sub RenderToolbarLink(ByVal writer As HtmlTextWriter, ByVal text As String, ByVal argument As String)
            If Page IsNot Nothing Then
                writer.AddAttribute(HtmlTextWriterAttribute.Href, Page.ClientScript.GetPostBackClientHyperlink(Me, argument, True))
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.A)
            writer.WriteEncodedText(text)
            writer.RenderEndTag()
            writer.Write(" ")
        End Sub

    End Class

End Namespace
