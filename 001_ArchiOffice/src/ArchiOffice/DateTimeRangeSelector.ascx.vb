Imports System.Globalization

Namespace ArchiOffice

''' <summary>
''' A date range: a list of ranges (-None-, Custom and the named ranges gp_selStaticDate knows) and
''' the from / to dates, shown in the user's date format. Choosing a named range (in the list or
''' through ddRange) fills both dates; -None- clears them; typing or setting a date makes the range
''' Custom. The markup (DateTimeRangeSelector.ascx) holds ddlRange, txtFromDate and txtToDate.
''' </summary>
Partial Public Class DateTimeRangeSelector
    Inherits System.Web.UI.UserControl

    Public Enum DateType
        FromDate
        ToDate
    End Enum

    Public Const gc_None As String = "-None-"
    Public Const gc_Custom As String = "Custom"

    ''' <summary>The named ranges, in list order.</summary>
    Public Shared ReadOnly gs_NamedRanges As String() = {
        "Today", "Yesterday", "This Week", "Last Week", "This Month", "Last Month",
        "This Quarter", "Last Quarter", "This Year", "Last Year", "Year to Date"}

    Protected WithEvents ddlRange As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtFromDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtToDate As Global.System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        lp_FillRanges()
    End Sub

    ''' <summary>The range's name ("-None-", "Custom" or a named range). A name not in the list makes it Custom.</summary>
    Public Property ddRange As String
        Get
            lp_FillRanges()
            Return If(ddlRange.SelectedItem Is Nothing, gc_None, ddlRange.SelectedValue)
        End Get
        Set(ByVal value As String)
            Dim lo_Item As ListItem
            lp_FillRanges()
            value = If(value, "").Trim()
            lo_Item = ddlRange.Items.FindByValue(If(value = "", gc_None, value))
            If lo_Item Is Nothing Then lo_Item = ddlRange.Items.FindByValue(gc_Custom)
            ddlRange.ClearSelection()
            lo_Item.Selected = True
            If lo_Item.Value <> gc_None AndAlso lo_Item.Value <> gc_Custom Then ddlRange_SelectedIndexChanged(ddlRange, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>The first day of the range; Nothing when none is given.</summary>
    Public Property FromDate As Date?
        Get
            Return lf_ReadDate(txtFromDate.Text)
        End Get
        Set(ByVal value As Date?)
            lp_WriteDate(txtFromDate, value)
        End Set
    End Property

    ''' <summary>The last day of the range; Nothing when none is given.</summary>
    Public Property ToDate As Date?
        Get
            Return lf_ReadDate(txtToDate.Text)
        End Get
        Set(ByVal value As Date?)
            lp_WriteDate(txtToDate, value)
        End Set
    End Property

    ''' <summary>Clears one of the dates; with both cleared the range is -None-.</summary>
    Public Sub lf_Clear(ByVal pe_Type As DateType)
        If pe_Type = DateType.FromDate Then txtFromDate.Text = "" Else txtToDate.Text = ""
        If txtFromDate.Text.Trim() = "" AndAlso txtToDate.Text.Trim() = "" Then ddRange = gc_None
    End Sub

    Private Sub ddlRange_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRange.SelectedIndexChanged
        Dim ld_From As Date
        Dim ld_To As Date
        Try
            Select Case ddlRange.SelectedValue
                Case gc_None
                    txtFromDate.Text = ""
                    txtToDate.Text = ""
                Case gc_Custom
                Case Else
                    mdlGlobalProcs.gp_selStaticDate(ddlRange.SelectedValue, ld_From, ld_To)
                    txtFromDate.Text = lf_FormatDate(ld_From)
                    txtToDate.Text = lf_FormatDate(ld_To)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFromDate.TextChanged, txtToDate.TextChanged
        If ddlRange.SelectedValue = gc_None AndAlso (txtFromDate.Text.Trim() <> "" OrElse txtToDate.Text.Trim() <> "") Then ddRange = gc_Custom
    End Sub

    Private Sub lp_FillRanges()
        If ddlRange.Items.Count > 0 Then Exit Sub
        ddlRange.Items.Add(New ListItem(gc_None, gc_None))
        ddlRange.Items.Add(New ListItem(gc_Custom, gc_Custom))
        For Each ls_Range As String In gs_NamedRanges
            ddlRange.Items.Add(New ListItem(ls_Range, ls_Range))
        Next
    End Sub

    Private Sub lp_WriteDate(ByVal po_Box As TextBox, ByVal pd_Value As Date?)
        If pd_Value.HasValue AndAlso pd_Value.Value <> Date.MinValue Then
            po_Box.Text = lf_FormatDate(pd_Value.Value)
            If ddRange = gc_None Then ddRange = gc_Custom
        Else
            po_Box.Text = ""
        End If
    End Sub

    ''' <summary>A date in the user's date format.</summary>
    Private Shared Function lf_FormatDate(ByVal pd_Value As Date) As String
        Return AOCulture.gf_ApplyDateFormat(pd_Value.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
    End Function

    ''' <summary>A date typed in the user's date format; Nothing for none or text that is no date.</summary>
    Private Shared Function lf_ReadDate(ByVal ps_Text As String) As Date?
        Dim ld_Value As Date
        ps_Text = If(ps_Text, "").Trim()
        If ps_Text = "" Then Return Nothing
        Try
            If Date.TryParseExact(AOCulture.gf_ConvertToSystemDate(ps_Text), "MM/dd/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, ld_Value) Then Return ld_Value
        Catch ex As Exception
        End Try
        If Date.TryParse(ps_Text, CultureInfo.InvariantCulture, DateTimeStyles.None, ld_Value) Then Return ld_Value.Date
        Return Nothing
    End Function

End Class

End Namespace
