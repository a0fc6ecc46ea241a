<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.Dashboard" %>
<%@ Register Src="~/ArchiOffice/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- The home screen. Its code is the class ArchiOffice.Dashboard (ArchiOffice/Dashboard*.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Home</title>
    <link rel="stylesheet" type="text/css" href="Dashboard.css" />
    <script type="text/javascript" src="Dashboard.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
    <asp:HiddenField ID="hdnDashboardState" runat="server" />
    <asp:HiddenField ID="hdn_charId" runat="server" />
    <asp:HiddenField ID="hdnFilters_Invoicing" runat="server" />
    <asp:HiddenField ID="hdnFilters_Profitability" runat="server" />
    <asp:HiddenField ID="hdnFilters_AR" runat="server" />
    <asp:HiddenField ID="hdnFilters_TE" runat="server" />
    <asp:HiddenField ID="hdnFilters_Hrs" runat="server" />
    <asp:HiddenField ID="hdnFilters_Realization" runat="server" />
    <asp:HiddenField ID="hndGrdSortExp" runat="server" />
    <asp:Panel ID="crInfocontainer" runat="server">
        <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
        <asp:HiddenField ID="CrGroupSeperator" runat="server" />
        <asp:HiddenField ID="crTestValue" runat="server" />
        <asp:HiddenField ID="CrSymbol" runat="server" />
        <asp:HiddenField ID="AODateFormat" runat="server" />
    </asp:Panel>

    <div id="info" runat="server" class="info" visible="false">
        <asp:Label ID="lblMainMessage" runat="server" Visible="false" />
    </div>

    <asp:Panel ID="pnlBottom" runat="server" CssClass="customize">
        <span id="Label5" runat="server" class="caption">Show:</span>
        <asp:CheckBox ID="chkTE" runat="server" Text="Time &amp; Expense" data-panel="panelTE" />
        <asp:CheckBox ID="chkAandM" runat="server" Text="Appointments &amp; Milestones" data-panel="panelAandM" />
        <asp:CheckBox ID="chkToDo" runat="server" Text="To Do" data-panel="panelToDo" />
        <asp:CheckBox ID="chkNews" runat="server" Text="News" data-panel="panelNews" />
        <asp:CheckBox ID="chkContacts" runat="server" Text="Contacts" data-panel="panelContacts" />
        <asp:CheckBox ID="chkProjects" runat="server" Text="Projects" data-panel="panelProjects" />
        <asp:CheckBox ID="chkProjectsPerformance" runat="server" Text="Project Performance" data-panel="panelPerformance" />
        <asp:CheckBox ID="chkInvoicing" runat="server" Text="Invoicing" data-panel="panelInvoicing" />
        <asp:CheckBox ID="chkProfitability" runat="server" Text="Profitability" data-panel="panelProfitability" />
        <asp:CheckBox ID="chkAR" runat="server" Text="Accounts Receivable" data-panel="panelAR" />
        <asp:CheckBox ID="chkRealization" runat="server" Text="Realization" data-panel="panelRealization" />
        <asp:CheckBox ID="chkTEChart" runat="server" Text="Time &amp; Expense Chart" data-panel="panelTEChart" />
        <asp:CheckBox ID="chkHours" runat="server" Text="Hours" data-panel="panelHours" />
    </asp:Panel>

    <div class="panel" id="panelTE">
        <div class="title"><span id="lblcurrentform" runat="server">Time &amp; Expense</span>
            <asp:TextBox ID="txt_TEDate" runat="server" AutoPostBack="true" CssClass="date" />
            <asp:LinkButton ID="lnk_NewTE" runat="server" Text="New" OnClientClick="location.href='../TimeExpense/TimeAndExpense.aspx?Page=Time'; return false;" />
            <asp:LinkButton ID="lnk_ListTE" runat="server" Text="List" />
            <asp:LinkButton ID="lnk_FindTE" runat="server" Text="Find" OnClientClick="location.href='../TimeExpense/TEList.aspx?page=Time&amp;find=1'; return false;" />
        </div>
        <asp:GridView ID="grid_TimeAndExpense_Dashboard" runat="server" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid">
            <Columns>
                <asp:BoundField DataField="time_expense_id" HeaderText="ID" SortExpression="time_expense_id" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
                <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" />
                <asp:BoundField DataField="hours" HeaderText="Hours" SortExpression="hours" />
                <asp:BoundField DataField="total_with_tax" HeaderText="Expense" SortExpression="total_with_tax" />
            </Columns>
        </asp:GridView>
        <div id="divInfoTE" runat="server" class="none">There are no slips for this date.</div>
        <div class="totals"><asp:Label ID="lblTotalsTE" runat="server" Text="Totals:" />
            <asp:Label ID="lblTotalHrs" runat="server" /> <asp:Label ID="lblTotalExp" runat="server" /></div>
    </div>

    <div class="panel" id="panelAandM">
        <div class="title"><span id="Label2" runat="server">Appointments &amp; Milestones</span>
            <asp:TextBox ID="txt_AandM" runat="server" AutoPostBack="true" CssClass="date" />
            <asp:LinkButton ID="lnk_NewAppointment" runat="server" Text="New" OnClientClick="location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&amp;page=Calendar'; return false;" />
            <asp:LinkButton ID="lnk_ListAppointment" runat="server" Text="List" OnClientClick="location.href='../Cal/EventList.aspx?page=Calendar'; return false;" />
            <asp:LinkButton ID="lnk_FindAppointment" runat="server" Text="Find" OnClientClick="location.href='../Cal/CalendarFilter.aspx?page=Calendar'; return false;" />
        </div>
        <asp:GridView ID="grid_Appointments_Dashboard" runat="server" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid">
            <Columns>
                <asp:BoundField DataField="event_id" HeaderText="ID" SortExpression="event_id" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
                <asp:BoundField DataField="start_datetime" HeaderText="Start" SortExpression="start_datetime" DataFormatString="{0:t}" />
                <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" />
                <asp:BoundField DataField="name" HeaderText="Name" SortExpression="name" />
            </Columns>
        </asp:GridView>
        <div id="divInfoAppointments" runat="server" class="none">There are no appointments or milestones for this date.</div>
        <div class="totals"><asp:Label ID="lblTotalEvents" runat="server" Text="Total:" /> <asp:Label ID="lblTotalEventsDisplay" runat="server" /></div>
    </div>

    <div class="panel" id="panelToDo">
        <div class="title"><span id="Label1" runat="server">To Do</span>
            <asp:TextBox ID="txt_TodoDate" runat="server" AutoPostBack="true" CssClass="date" />
            <asp:LinkButton ID="lnk_NewToDo" runat="server" Text="New" OnClientClick="location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&amp;page=Calendar'; return false;" />
            <asp:LinkButton ID="lnk_ListToDo" runat="server" Text="List" OnClientClick="location.href='../Cal/EventList.aspx?page=Calendar'; return false;" />
            <asp:LinkButton ID="lnk_FindToDo" runat="server" Text="Find" OnClientClick="location.href='../Cal/CalendarFilter.aspx?page=Calendar'; return false;" />
        </div>
        <asp:GridView ID="grid_ToDo_Dashboard" runat="server" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid">
            <Columns>
                <asp:BoundField DataField="event_id" HeaderText="ID" SortExpression="event_id" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
                <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" />
                <asp:BoundField DataField="name" HeaderText="To Do" SortExpression="name" />
                <asp:BoundField DataField="project_id" HeaderText="Project ID" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
                <asp:TemplateField HeaderText="Done">
                    <ItemTemplate><asp:CheckBox ID="chk_Status" runat="server" /></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div id="divInfoToDo" runat="server" class="none">There is nothing to do.</div>
        <div class="totals"><asp:Label ID="lblTotalsToDo" runat="server" Text="Total:" /> <asp:Label ID="lblTotalsToDoDisplay" runat="server" /></div>
    </div>

    <div class="panel" id="panelNews">
        <div class="title">News &amp; Updates</div>
        <asp:DataList ID="DL_NewsAndUpdates" runat="server" CssClass="news">
            <ItemTemplate><asp:HyperLink ID="lnkNews" runat="server" Target="_blank" Text='<%# Eval("NewsTitle") %>' NavigateUrl='<%# Eval("NewsLink") %>' />
                <span class="newsdate"><%# Eval("NewsDate") %></span></ItemTemplate>
        </asp:DataList>
    </div>

    <div class="panel" id="panelContacts">
        <div class="title"><span id="Label7" runat="server">Contacts</span>
            <asp:LinkButton ID="LinkButton1" runat="server" Text="New" OnClientClick="location.href='../Contact/ContactEdit.aspx?Page=Contact'; return false;" />
            <asp:LinkButton ID="LinkButton3" runat="server" Text="List" OnClientClick="location.href='../Contact/ContactEdit.aspx?Page=Contact'; return false;" />
            <asp:LinkButton ID="LinkButton2" runat="server" Text="Find" OnClientClick="location.href='../Contact/ContactEdit.aspx?Page=Contact'; return false;" />
        </div>
        <asp:GridView ID="grid_Contacts" runat="server" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid">
            <Columns>
                <asp:BoundField DataField="contact_id" HeaderText="ID" SortExpression="contact_id" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
                <asp:BoundField DataField="contact_name" HeaderText="Name" SortExpression="contact_name" />
                <asp:BoundField DataField="company_name" HeaderText="Company" SortExpression="company_name" />
            </Columns>
        </asp:GridView>
        <div id="divInfoContacts" runat="server" class="none">There are no contacts.</div>
    </div>

    <div class="panel" id="panelProjects">
        <div class="title"><span id="Label8" runat="server">Projects</span>
            <asp:LinkButton ID="LinkButton4" runat="server" Text="New" OnClientClick="location.href='../Project/ProjectDetailView.aspx?page=Project'; return false;" />
            <asp:LinkButton ID="LinkButton6" runat="server" Text="List" OnClientClick="location.href='../Project/ProjectDetailView.aspx?page=Project'; return false;" />
            <asp:LinkButton ID="LinkButton5" runat="server" Text="Find" OnClientClick="location.href='../Project/ProjectDetailView.aspx?page=Project'; return false;" />
        </div>
        <asp:GridView ID="grid_Projects" runat="server" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid">
            <Columns>
                <asp:BoundField DataField="project_id" HeaderText="ID" SortExpression="project_id" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
                <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" />
                <asp:BoundField DataField="description" HeaderText="Type" SortExpression="description" />
            </Columns>
        </asp:GridView>
        <div id="divInfoProjects" runat="server" class="none">There are no active projects.</div>
    </div>

    <div class="panel" id="panelPerformance">
        <div class="title"><span id="Label10" runat="server">Project Performance</span>
            <asp:LinkButton ID="LinkButton7" runat="server" Text="New" OnClientClick="location.href='../Project/ProjectDetailView.aspx?page=Project'; return false;" />
            <asp:LinkButton ID="LinkButton8" runat="server" Text="List" OnClientClick="location.href='../Project/ProjectDetailView.aspx?page=Project'; return false;" />
            <asp:LinkButton ID="LinkButton9" runat="server" Text="Find" OnClientClick="location.href='../Project/ProjectDetailView.aspx?page=Project'; return false;" />
        </div>
        <asp:GridView ID="grid_project_performance" runat="server" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid">
            <Columns>
                <asp:BoundField DataField="project_id" HeaderText="ID" SortExpression="project_id" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
                <asp:BoundField DataField="project_name" HeaderText="Project" SortExpression="project_name" />
                <asp:BoundField DataField="ld_taxamount" HeaderText="Tax" SortExpression="ld_taxamount" />
                <asp:BoundField DataField="iTotalCost" HeaderText="Cost" SortExpression="iTotalCost" />
                <asp:BoundField DataField="iNetAmountCash" HeaderText="Cash" SortExpression="iNetAmountCash" />
                <asp:BoundField DataField="iProfitCash" HeaderText="Profit" SortExpression="iProfitCash" />
                <asp:BoundField DataField="iPctProfitCash" HeaderText="Profit %" SortExpression="iPctProfitCash" DataFormatString="{0:P0}" />
            </Columns>
        </asp:GridView>
        <div id="div5" runat="server" class="none">There are no active billable projects.</div>
    </div>

    <div class="panel chart" id="panelInvoicing">
        <div class="title"><span id="Label3" runat="server">Invoicing</span>
            <a href="#" onclick="return OpenChartFilters('Invoicing', 'DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D');">Filters</a></div>
        <asp:Chart ID="Invoicing_Chart" runat="server" Width="420" Height="260"><ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas></asp:Chart>
    </div>

    <div class="panel chart" id="panelProfitability">
        <div class="title"><span id="Label4" runat="server">Profitability</span>
            <a href="#" onclick="return OpenChartFilters('Profitability', '969EA518-5D3C-4FC1-AAF7-629D435A1206');">Filters</a></div>
        <asp:Chart ID="Profitability_Chart" runat="server" Width="420" Height="260"><ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas></asp:Chart>
    </div>

    <div class="panel chart" id="panelAR">
        <div class="title"><span id="Label6" runat="server">Accounts Receivable</span>
            <a href="#" onclick="return OpenChartFilters('AR', '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7');">Filters</a></div>
        <asp:Chart ID="AR_Chart" runat="server" Width="420" Height="260"><ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas></asp:Chart>
    </div>

    <div class="panel chart" id="panelRealization">
        <div class="title"><span id="Label9" runat="server">Realization</span>
            <a href="#" onclick="return OpenChartFilters('Realization', '1987C174-A270-481B-851C-950A984BC779');">Filters</a></div>
        <asp:Chart ID="Realization_Chart" runat="server" Width="420" Height="260"><ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas></asp:Chart>
    </div>

    <div class="panel chart" id="panelTEChart">
        <div class="title"><span id="Label12" runat="server">Time &amp; Expense</span>
            <a href="#" onclick="return OpenChartFilters('TE', '281cd783-2a42-4f31-adab-7f29cc6c61ca');">Filters</a></div>
        <asp:Chart ID="chart_time_expense" runat="server" Width="420" Height="260"><ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas></asp:Chart>
    </div>

    <div class="panel chart" id="panelHours">
        <div class="title"><span id="Label11" runat="server">Hours</span>
            <a href="#" onclick="return OpenChartFilters('Hrs', '8f517a2f-664d-493f-8126-39b14deeb9be');">Filters</a></div>
        <asp:Chart ID="chart_Hrs" runat="server" Width="420" Height="260"><ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas></asp:Chart>
    </div>

    <div id="chartFilters" class="filters" style="display: none">
        <div class="title">Chart Filters</div>
        <asp:Label ID="lblDateRange" runat="server" Text="Date Range" />
        <uc:DateTimeRangeSelector ID="ChartsDateRange" runat="server" />
        <asp:CheckBox ID="chkExcludeCM" runat="server" Text="Exclude current month" />
        <div><asp:Label ID="lblPrincipal" runat="server" Text="Principals" />
            <asp:TextBox ID="txtPrincipal" runat="server" ReadOnly="true" />
            <asp:CheckBoxList ID="chkPrincipal" runat="server" /></div>
        <div><asp:Label ID="lblDepartment" runat="server" Text="Departments" />
            <asp:TextBox ID="txtDepartment" runat="server" ReadOnly="true" />
            <asp:CheckBoxList ID="chkDepartment" runat="server" /></div>
        <asp:CheckBox ID="chkActiveProjects" runat="server" Text="My active projects only" />
        <div><asp:Label ID="Label13" runat="server" Text="Charge status" />
            <asp:RadioButtonList ID="rdlCharge" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Text="All" Value="0" Selected="True" />
                <asp:ListItem Text="Charge" Value="1" />
                <asp:ListItem Text="No-charge" Value="2" />
            </asp:RadioButtonList></div>
        <div><asp:Label ID="Label14" runat="server" Text="Reimbursable" />
            <asp:RadioButtonList ID="rdlReimbursable" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Text="All" Value="0" Selected="True" />
                <asp:ListItem Text="Reimb expenses" Value="1" />
                <asp:ListItem Text="Non-reimb expenses" Value="2" />
            </asp:RadioButtonList></div>
        <asp:Button ID="btnSaveFilters" runat="server" Text="Save" UseSubmitBehavior="false" />
        <a href="#" onclick="document.getElementById('chartFilters').style.display = 'none'; return false;">Close</a>
    </div>
</form>
</body>
</html>
