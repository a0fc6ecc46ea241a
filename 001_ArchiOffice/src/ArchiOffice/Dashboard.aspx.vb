' Holds the server-side state of an ASP.NET dashboard page: one Protected WithEvents field per
' server control, plus three private fields for data access. ASP.NET fills each control field when
' a control with the same ID is declared on the page, so renaming a field or an ID breaks that
' link. WithEvents lets event handlers in other parts of this partial class attach with Handles
' clauses. The private fields are set up when the page object is built. Because ASP.NET builds a
' new page object for each request, none of these fields keeps its value from one postback to the
' next.
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.Hosting
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Data

Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The field's type must match the control declared under this ID, or ASP.NET fails when it
    ''' assigns the field at page build time.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents info As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMainMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label5 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' The values of these check boxes come back from the posted form on each postback, so their
    ''' state survives round trips without extra code here.
    ''' </summary>
    Protected WithEvents chkTE As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAandM As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkToDo As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkNews As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkContacts As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkProjects As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkProjectsPerformance As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkInvoicing As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkProfitability As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAR As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkRealization As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkTEChart As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkHours As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' DataList and GridView fields keep their rows between postbacks only through view state;
    ''' otherwise they must be bound again on each request.
    ''' </summary>
    Protected WithEvents DL_NewsAndUpdates As Global.System.Web.UI.WebControls.DataList
    Protected WithEvents Label7 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents LinkButton1 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton3 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents grid_Contacts As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents divInfoContacts As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txt_AandM As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnk_NewAppointment As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnk_ListAppointment As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnk_FindAppointment As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents grid_Appointments_Dashboard As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents divInfoAppointments As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblTotalEvents As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalEventsDisplay As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Chart controls from System.Web.UI.DataVisualization.Charting render as images, so series and
    ''' points must be filled on the server before rendering.
    ''' </summary>
    Protected WithEvents Invoicing_Chart As Global.System.Web.UI.DataVisualization.Charting.Chart
    Protected WithEvents Label6 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents AR_Chart As Global.System.Web.UI.DataVisualization.Charting.Chart
    Protected WithEvents Label11 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chart_Hrs As Global.System.Web.UI.DataVisualization.Charting.Chart
    Protected WithEvents Label12 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chart_time_expense As Global.System.Web.UI.DataVisualization.Charting.Chart
    Protected WithEvents txt_TEDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblcurrentform As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnk_NewTE As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnk_ListTE As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnk_FindTE As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents grid_TimeAndExpense_Dashboard As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents divInfoTE As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblTotalsTE As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalHrs As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalExp As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label8 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents LinkButton4 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton6 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton5 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents grid_Projects As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents divInfoProjects As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txt_TodoDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnk_NewToDo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnk_ListToDo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnk_FindToDo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents grid_ToDo_Dashboard As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents divInfoToDo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblTotalsToDo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalsToDoDisplay As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Profitability_Chart As Global.System.Web.UI.DataVisualization.Charting.Chart
    Protected WithEvents Label9 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Realization_Chart As Global.System.Web.UI.DataVisualization.Charting.Chart
    Protected WithEvents Label10 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents LinkButton7 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton8 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton9 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents grid_project_performance As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents div5 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblDateRange As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' This field names its type without the Global-qualified path used by its neighbours, so the
    ''' name resolves through the ArchiOffice namespace and the imports above.
    ''' </summary>
    Protected WithEvents ChartsDateRange As DateTimeRangeSelector
    Protected WithEvents chkExcludeCM As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblPrincipal As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPrincipal As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' CheckBoxList allows several checked items, so readers must scan Items for Selected entries;
    ''' SelectedValue gives only the first one.
    ''' </summary>
    Protected WithEvents chkPrincipal As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents chkDepartment As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents lblDepartment As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDepartment As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkActiveProjects As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label13 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' RadioButtonList allows one selection, and SelectedValue is an empty string when nothing is
    ''' chosen.
    ''' </summary>
    Protected WithEvents rdlCharge As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents Label14 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rdlReimbursable As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents btnSaveFilters As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Hidden fields send their Value to the browser and get it back on postback as a plain string.
    ''' Any structured state kept here must be turned into text and parsed again on the server.
    ''' </summary>
    Protected WithEvents hdnDashboardState As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Each chart has its own hidden field, so each chart's value is posted back separately from
    ''' the others.
    ''' </summary>
    Protected WithEvents hdnFilters_Invoicing As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFilters_Profitability As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFilters_AR As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFilters_TE As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFilters_Hrs As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFilters_Realization As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Like the fields above it, this holds only a string. Code that reads it must handle an empty
    ''' value on the first request, before anything has set it.
    ''' </summary>
    Protected WithEvents hdn_charId As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hndGrdSortExp As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents crInfocontainer As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' These hidden fields likewise carry plain string values in both directions. Server code that
    ''' parses them must expect whatever the browser posts back.
    ''' </summary>
    Protected WithEvents CrDecimalSeperator As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents CrGroupSeperator As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents crTestValue As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents CrSymbol As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents AODateFormat As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Created once for each page object, and so once for each request, when the constructor runs
    ''' the field initializers.
    ''' </summary>
    Private sqlNative As New SQLNative
    ''' <summary>
    ''' Starts as Nothing and is not shared across requests. Code that reads it before assigning it
    ''' must check for Nothing.
    ''' </summary>
    Private f_dt As DataTable = Nothing
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so string operations on it work before it is
    ''' assigned.
    ''' </summary>
    Private f_sql As String = ""

    ''' <summary>
    ''' The body is empty, but VB runs the field initializers above inside it, right after the base
    ''' Page constructor. That is when sqlNative is created.
    ''' </summary>
    Public Sub New()
    End Sub

End Class

End Namespace
