Imports System.Data.SqlClient
Imports System.Globalization

Namespace ArchiOffice

''' <summary>
''' The firm's date and currency formats. They come from the locale preferences (preferences_locale)
''' and are kept in the format globals of mdlGlobalDeclarations (gs_dateFormat, gs_decCurrSym, ...),
''' which are read from the database the first time they are needed (while gs_dateFormat is "").
''' "System" dates are MM/dd/yyyy, the form the pages put into their SQL; "user" dates are in the
''' firm's date format.
''' </summary>
Public Class AOCulture

    Public Enum Format
        ''' <summary>A date; a time of day other than midnight is kept.</summary>
        [Date]
        ''' <summary>The date alone.</summary>
        DateOnly
        ''' <summary>The date alone; text that is not a date is cleared.</summary>
        DateTxt
    End Enum

    ''' <summary>The firm's formats as a culture: date pattern, currency symbol, separators, digits.</summary>
    Public AOCultInfo As CultureInfo
    ''' <summary>Where the currency symbol goes: 0 "$n", 1 "n$", 2 "$ n", 3 "n $".</summary>
    Public AOCultSymbPos As Integer

    Private Shared ReadOnly ms_SymbolPatterns() As String = {"$n", "n$", "$ n", "n $"}
    Private Shared ReadOnly mi_NegativePatterns() As Integer = {1, 5, 9, 8}

#Region "Culture"

    ''' <summary>
    ''' The firm's formats as an object (AOCultInfo, AOCultSymbPos).
    ''' </summary>
    Public Shared Function gf_GetAoCulture() As AOCulture
        Dim lo_culture As New AOCulture
        lo_culture.AOCultInfo = fp_Culture()
        lo_culture.AOCultSymbPos = lo_culture.AOCultInfo.NumberFormat.CurrencyPositivePattern
        Return lo_culture
    End Function

    ''' <summary>
    ''' Reads the firm's locale preferences into the format globals. Missing values keep US defaults:
    ''' MM/dd/yyyy, "$" before the amount, "." and ",", 2 decimals.
    ''' </summary>
    Friend Shared Sub gp_LoadLocalePreferences()
        Dim ls_dateFormat As String = "MM/dd/yyyy"
        Dim ls_symbol As String = "$"
        Dim ls_decimal As String = "."
        Dim ls_group As String = ","
        Dim li_places As Integer = 2
        Dim ls_position As String = "$n"
        Dim ldt_locale As DataTable = gf_GetDataTable2(fp_SessionConnection(), "SELECT TOP 1 * FROM preferences_locale")
        If ldt_locale IsNot Nothing AndAlso ldt_locale.Rows.Count > 0 Then
            Dim ldr As DataRow = ldt_locale.Rows(0)
            ' The preference is written as "MM/DD/YYYY" or "DD/MM/YYYY"; .NET wants dd and yyyy.
            ls_dateFormat = fp_Column(ldr, "date_format", ls_dateFormat).Trim().ToUpperInvariant().Replace("D", "d").Replace("Y", "y")
            ls_symbol = fp_Column(ldr, "currency_symbol", ls_symbol)
            ls_decimal = fp_Column(ldr, "decimal_separator", ls_decimal)
            ls_group = fp_Column(ldr, "group_separator", ls_group)
            li_places = CInt(Val(fp_Column(ldr, "decimal_places", li_places.ToString())))
        End If
        gp_SetFormats(ls_dateFormat, ls_symbol, ls_decimal, ls_group, li_places, ls_position)
    End Sub

    ''' <summary>
    ''' Sets the format globals. ps_position is one of "$n", "n$", "$ n", "n $"; the date format is a
    ''' .NET pattern such as "dd/MM/yyyy".
    ''' </summary>
    Friend Shared Sub gp_SetFormats(ByVal ps_dateFormat As String, ByVal ps_symbol As String, ByVal ps_decimal As String, ByVal ps_group As String, ByVal pi_places As Integer, ByVal ps_position As String)
        Dim li_position As Integer = fp_SymbolPosition(ps_position)
        gs_dateFormat = If(String.IsNullOrEmpty(ps_dateFormat), "MM/dd/yyyy", ps_dateFormat)
        gs_DateSeparator = fp_DateSeparator(gs_dateFormat)
        gs_TimeSeparator = ":"
        gs_decCurrSym = ps_symbol
        gs_decChar = ps_decimal
        gs_DecimalSeparator = ps_decimal
        gs_decGroupSep = ps_group
        gs_DecimalPlaces = Math.Max(0, Math.Min(pi_places, 10))
        gs_CurrencyFormat = ms_SymbolPatterns(li_position)
        gs_NumberFormat = "N" & gs_DecimalPlaces
        gs_BQNumberFormatInfo = fp_Culture().NumberFormat
    End Sub

#End Region

#Region "Dates"

    ''' <summary>
    ''' A date in the user's format (a String) or a Date / Date? as system text MM/dd/yyyy; "" for
    ''' Nothing, empty or text that is no date. Example with the format dd/MM/yyyy: "25/12/2013" gives
    ''' "12/25/2013".
    ''' </summary>
    Public Shared Function gf_ConvertToSystemDate(ByVal po_date As Object) As String
        Dim ld_date As Date
        If Not fp_ToDate(po_date, True, ld_date) Then Return ""
        Return ld_date.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A system date (MM/dd/yyyy, or the server's own date text) in the user's format; "" for empty
    ''' text, the text unchanged when it is no date.
    ''' </summary>
    Public Shared Function gf_ApplyDateFormat(ByVal ps_date As String) As String
        Dim ld_date As Date
        If ps_date Is Nothing OrElse ps_date.Trim() = "" Then Return ""
        If Not fp_ToDate(ps_date, False, ld_date) Then Return ps_date
        Return ld_date.ToString(fp_DateFormat(), fp_Culture())
    End Function

    ''' <summary>
    ''' Shows system dates in the text boxes in the user's format (before the page renders). Text that
    ''' already reads as a date in the user's format stays as it is.
    ''' </summary>
    Public Shared Sub gf_ApplyFormat(ByVal pe_format As Format, ByVal ParamArray ptb_boxes() As TextBox)
        Dim ld_date As Date
        For Each ltb As TextBox In ptb_boxes
            If ltb Is Nothing OrElse ltb.Text.Trim() = "" Then Continue For
            If fp_ParseExactUser(ltb.Text.Trim(), ld_date) OrElse fp_ToDate(ltb.Text, False, ld_date) Then
                ltb.Text = fp_FormatUser(ld_date, pe_format)
            ElseIf pe_format = Format.DateTxt Then
                ltb.Text = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns the user's dates in the text boxes into system dates MM/dd/yyyy (before the page reads
    ''' them); with Format.Date a time of day is kept as HH:mm.
    ''' </summary>
    Public Shared Sub gf_RemoveFormat(ByVal pe_format As Format, ByVal ParamArray ptb_boxes() As TextBox)
        Dim ld_date As Date
        For Each ltb As TextBox In ptb_boxes
            If ltb Is Nothing OrElse ltb.Text.Trim() = "" Then Continue For
            If fp_ToDate(ltb.Text, True, ld_date) Then
                ltb.Text = ld_date.ToString(If(pe_format = Format.Date AndAlso ld_date.TimeOfDay.Ticks <> 0, "MM/dd/yyyy HH:mm", "MM/dd/yyyy"), CultureInfo.InvariantCulture)
            ElseIf pe_format = Format.DateTxt Then
                ltb.Text = ""
            End If
        Next
    End Sub

#End Region

#Region "Numbers"

    ''' <summary>
    ''' An amount in the firm's currency format with pi_decimals decimals. Nothing, NULL and "" count as
    ''' 0; text that is no number is returned as it is. Example ("$" before, "." and ","):
    ''' 1234.5 gives "$1,234.50", -3 gives "-$3.00".
    ''' </summary>
    Public Shared Function gf_ApplyCurrencyFormat(ByVal po_value As Object, Optional ByVal pi_decimals As Integer = 2) As String
        Dim ld_value As Decimal
        If Not fp_ToDecimal(po_value, ld_value) Then Return po_value.ToString()
        Return ld_value.ToString("C" & Math.Max(pi_decimals, 0), fp_Culture())
    End Function

    ''' <summary>
    ''' A number with the firm's separators and pi_decimals decimals, e.g. 1234.5 gives "1,234.50".
    ''' </summary>
    Public Shared Function gf_ApplyDecimalFormat(ByVal po_value As Object, Optional ByVal pi_decimals As Integer = 2) As String
        Dim ld_value As Decimal
        If Not fp_ToDecimal(po_value, ld_value) Then Return po_value.ToString()
        Return ld_value.ToString("N" & Math.Max(pi_decimals, 0), fp_Culture())
    End Function

    Public Shared Function gf_getCurrencySymbol() As String
        Return fp_Culture().NumberFormat.CurrencySymbol
    End Function

#End Region

#Region "Pages"

    ''' <summary>
    ''' Hidden field AODateFormat with the user's date format, for the page's date scripts.
    ''' </summary>
    Public Shared Sub gf_AddDateFormatInfo(ByVal pPage As Page)
        fp_RegisterHiddenField(pPage, "AODateFormat", fp_DateFormat())
    End Sub

    ''' <summary>
    ''' Hidden fields AODateFormat, CrSymbol, CrDecimalSeperator, CrGroupSeperator and crTestValue (the
    ''' amount 1234.56 in the currency format, showing where the symbol goes).
    ''' </summary>
    Public Shared Sub gf_AddDateFormatAndCurrencyInfo(ByVal pPage As Page)
        Dim lo_numbers As NumberFormatInfo = fp_Culture().NumberFormat
        gf_AddDateFormatInfo(pPage)
        fp_RegisterHiddenField(pPage, "CrSymbol", lo_numbers.CurrencySymbol)
        fp_RegisterHiddenField(pPage, "CrDecimalSeperator", lo_numbers.CurrencyDecimalSeparator)
        fp_RegisterHiddenField(pPage, "CrGroupSeperator", lo_numbers.CurrencyGroupSeparator)
        fp_RegisterHiddenField(pPage, "crTestValue", gf_ApplyCurrencyFormat(1234.56D, 2))
    End Sub

    ''' <summary>
    ''' Records that the session's user opened a page: one row in user_module_view per user, module and
    ''' page name, holding the record last shown ("" for none), the page's address and when. Failures
    ''' are ignored, so a page never fails on it.
    ''' </summary>
    Public Shared Sub gf_SaveUserPageView(ByVal pPage As Page, ByVal pe_module As Security.SecModules, ByVal ps_viewName As String, ByVal po_recordId As Object)
        Try
            Dim lo_session As SessionState.HttpSessionState = HttpContext.Current.Session
            If lo_session Is Nothing OrElse lo_session("gs_user_id") Is Nothing Then Exit Sub
            Dim lb_close As Boolean
            Dim lcn As SqlConnection = fp_OpenConnection(lo_session("cnGlobal"), lb_close)
            Try
                Using lcmd As New SqlCommand("UPDATE user_module_view SET record_id = @record_id, page_url = @page_url, view_date = @view_date WHERE user_id = @user_id AND module_name = @module_name AND view_name = @view_name", lcn)
                    lcmd.Parameters.Add("@record_id", SqlDbType.VarChar, 50).Value = If(po_recordId Is Nothing OrElse IsDBNull(po_recordId), "", po_recordId.ToString())
                    lcmd.Parameters.Add("@view_date", SqlDbType.DateTime).Value = Now
                    lcmd.Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = New Guid(lo_session("gs_user_id").ToString())
                    lcmd.Parameters.Add("@module_name", SqlDbType.VarChar, 50).Value = pe_module.ToString()
                    lcmd.Parameters.Add("@view_name", SqlDbType.VarChar, 200).Value = If(ps_viewName, "")
                    lcmd.Parameters.Add("@page_url", SqlDbType.VarChar, 500).Value = If(pPage Is Nothing, "", pPage.AppRelativeVirtualPath & "")
                    lcmd.Parameters.Add("@ol_client_id", SqlDbType.Int).Value = CInt(Val(lo_session("gs_ol_client") & ""))
                    If lcmd.ExecuteNonQuery() = 0 Then
                        lcmd.CommandText = "INSERT INTO user_module_view (user_module_view_id, user_id, module_name, view_name, record_id, page_url, view_date, ol_client_id) VALUES (@id, @user_id, @module_name, @view_name, @record_id, @page_url, @view_date, @ol_client_id)"
                        lcmd.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                        lcmd.ExecuteNonQuery()
                    End If
                End Using
            Finally
                If lb_close Then lcn.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Private"

    ''' <summary>
    ''' The firm's formats as a culture, built from the format globals (read first when still empty).
    ''' </summary>
    Private Shared Function fp_Culture() As CultureInfo
        If String.IsNullOrEmpty(gs_dateFormat) Then gp_LoadLocalePreferences()
        Dim lo_culture As CultureInfo = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        Dim li_position As Integer = fp_SymbolPosition(gs_CurrencyFormat)
        With lo_culture.DateTimeFormat
            .ShortDatePattern = fp_DateFormat()
            .DateSeparator = If(gs_DateSeparator = "", "/", gs_DateSeparator)
            .TimeSeparator = If(gs_TimeSeparator = "", ":", gs_TimeSeparator)
        End With
        With lo_culture.NumberFormat
            .CurrencySymbol = If(gs_decCurrSym, "")
            .CurrencyDecimalSeparator = If(gs_decChar = "", ".", gs_decChar)
            .NumberDecimalSeparator = .CurrencyDecimalSeparator
            .CurrencyGroupSeparator = If(gs_decGroupSep, "")
            .NumberGroupSeparator = .CurrencyGroupSeparator
            .CurrencyDecimalDigits = gs_DecimalPlaces
            .NumberDecimalDigits = gs_DecimalPlaces
            .CurrencyPositivePattern = li_position
            .CurrencyNegativePattern = mi_NegativePatterns(li_position)
        End With
        Return lo_culture
    End Function

    Private Shared Function fp_DateFormat() As String
        If String.IsNullOrEmpty(gs_dateFormat) Then gp_LoadLocalePreferences()
        Return gs_dateFormat
    End Function

    Private Shared Function fp_FormatUser(ByVal pd_date As Date, ByVal pe_format As Format) As String
        Dim ls_pattern As String = fp_DateFormat()
        If pe_format = Format.Date AndAlso pd_date.TimeOfDay.Ticks <> 0 Then ls_pattern &= " HH:mm"
        Return pd_date.ToString(ls_pattern, fp_Culture())
    End Function

    ''' <summary>
    ''' Reads a date: user text first in the user's format (pb_userText) or first as a system date,
    ''' then in the server's own culture, then invariant. Date and Date? values are taken as they are.
    ''' </summary>
    Private Shared Function fp_ToDate(ByVal po_value As Object, ByVal pb_userText As Boolean, ByRef pd_date As Date) As Boolean
        If po_value Is Nothing OrElse IsDBNull(po_value) Then Return False
        If TypeOf po_value Is Date Then
            pd_date = CDate(po_value)
            Return True
        End If
        Dim ls_text As String = po_value.ToString().Trim()
        If ls_text = "" Then Return False
        Dim le_styles As DateTimeStyles = DateTimeStyles.AllowWhiteSpaces
        If pb_userText Then
            If fp_ParseExactUser(ls_text, pd_date) Then Return True
            If Date.TryParse(ls_text, fp_Culture(), le_styles, pd_date) Then Return True
        Else
            If Date.TryParseExact(ls_text, {"MM/dd/yyyy", "M/d/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "MM/dd/yyyy HH:mm", "M/d/yyyy H:mm", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, le_styles, pd_date) Then Return True
        End If
        If Date.TryParse(ls_text, CultureInfo.CurrentCulture, le_styles, pd_date) Then Return True
        Return Date.TryParse(ls_text, CultureInfo.InvariantCulture, le_styles, pd_date)
    End Function

    Private Shared Function fp_ParseExactUser(ByVal ps_text As String, ByRef pd_date As Date) As Boolean
        Dim ls_format As String = fp_DateFormat()
        Return Date.TryParseExact(ps_text, {ls_format, ls_format & " HH:mm", ls_format & " H:mm", ls_format & " HH:mm:ss", ls_format & " h:mm tt", ls_format & " h:mm:ss tt"}, fp_Culture(), DateTimeStyles.AllowWhiteSpaces, pd_date)
    End Function

    ''' <summary>
    ''' Reads an amount: numbers as they are; text in the server's culture, then the firm's, then
    ''' invariant. Nothing, NULL and "" read as 0.
    ''' </summary>
    Private Shared Function fp_ToDecimal(ByVal po_value As Object, ByRef pd_value As Decimal) As Boolean
        pd_value = 0D
        If po_value Is Nothing OrElse IsDBNull(po_value) Then Return True
        If TypeOf po_value Is String Then
            Dim ls_text As String = CStr(po_value).Trim()
            If ls_text = "" OrElse ls_text = "&nbsp;" Then Return True
            For Each lo_culture As CultureInfo In {CultureInfo.CurrentCulture, fp_Culture(), CultureInfo.InvariantCulture}
                If Decimal.TryParse(ls_text, NumberStyles.Currency, lo_culture, pd_value) Then Return True
            Next
            Return False
        End If
        Try
            pd_value = Convert.ToDecimal(po_value, CultureInfo.InvariantCulture)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function fp_SymbolPosition(ByVal ps_position As String) As Integer
        Dim ls_position As String = If(ps_position, "").Trim()
        Return Math.Max(0, Array.IndexOf(ms_SymbolPatterns, ls_position))
    End Function

    Private Shared Function fp_DateSeparator(ByVal ps_dateFormat As String) As String
        For Each lc_char As Char In If(ps_dateFormat, "")
            If Not Char.IsLetter(lc_char) Then Return lc_char.ToString()
        Next
        Return "/"
    End Function

    Private Shared Function fp_Column(ByVal pdr As DataRow, ByVal ps_column As String, ByVal ps_default As String) As String
        If Not pdr.Table.Columns.Contains(ps_column) OrElse IsDBNull(pdr(ps_column)) Then Return ps_default
        Dim ls_value As String = pdr(ps_column).ToString()
        Return If(ls_value.Trim() = "", ps_default, ls_value)
    End Function

    ''' <summary>
    ''' A hidden field on the page, through the ScriptManager when the page has one so partial
    ''' postbacks keep it.
    ''' </summary>
    Private Shared Sub fp_RegisterHiddenField(ByVal pPage As Page, ByVal ps_name As String, ByVal ps_value As String)
        If pPage Is Nothing Then Exit Sub
        If ScriptManager.GetCurrent(pPage) Is Nothing Then
            pPage.ClientScript.RegisterHiddenField(ps_name, ps_value)
        Else
            ScriptManager.RegisterHiddenField(pPage, ps_name, ps_value)
        End If
    End Sub

#End Region

End Class

End Namespace

Namespace ElriTec

''' <summary>
''' The AOCulture members that pages call without naming the class.
''' </summary>
Module modFormat

    Public Function gf_ConvertToSystemDate(ByVal po_date As Object) As String
        Return ArchiOffice.AOCulture.gf_ConvertToSystemDate(po_date)
    End Function

    Public Function gf_ApplyCurrencyFormat(ByVal po_value As Object, Optional ByVal pi_decimals As Integer = 2) As String
        Return ArchiOffice.AOCulture.gf_ApplyCurrencyFormat(po_value, pi_decimals)
    End Function

    Public Sub gf_SaveUserPageView(ByVal pPage As Page, ByVal pe_module As Security.SecModules, ByVal ps_viewName As String, ByVal po_recordId As Object)
        ArchiOffice.AOCulture.gf_SaveUserPageView(pPage, pe_module, ps_viewName, po_recordId)
    End Sub

End Module

End Namespace
