<%@ Page Language="C#" AutoEventWireup="false" Inherits="ElriTec.ProjectSlipsFilters" %>
<%-- The project page's slips panel: the project's time slips (?stype=T) or expense slips (?stype=E) with date, status, invoice-status and basic / additional filters and footer totals; "Slip list" opens the listed slips in the slip list. Its code is the class ElriTec.ProjectSlipsFilters (ElriTec/ProjectSlipsFilters.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Slips</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
</head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="pnlMain" runat="server">
    <div class="toolbar">
        <asp:Label ID="lbldisplayEmpName" runat="server" />
        <asp:Label ID="lbldisplayPhaseName" runat="server" />
        <span id="spanView" runat="server"><a href="../TimeExpense/TEList.aspx?page=Time" target="_top">Slip list</a></span>
    </div>
    <div class="toolbar">
        <asp:RadioButton ID="radBasic" runat="server" GroupName="services" Text="Basic" AutoPostBack="true" />
        <asp:RadioButton ID="radAdditional" runat="server" GroupName="services" Text="Additional" AutoPostBack="true" />
        <asp:RadioButton ID="radBoth" runat="server" GroupName="services" Text="Both" AutoPostBack="true" Checked="true" />
        <asp:Label ID="lblFrom" runat="server" Text="From" />
        <asp:TextBox ID="txtFrom" runat="server" Columns="10" />
        <asp:Label ID="lblTo" runat="server" Text="To" />
        <asp:TextBox ID="txtTo" runat="server" Columns="10" AutoPostBack="true" />
        <asp:ImageButton ID="cmdclearType" runat="server" ImageUrl="../Images/clear.svg" AlternateText="Clear dates" ToolTip="Clear dates"
            OnClientClick="document.getElementById('txtFrom').value = ''; document.getElementById('txtTo').value = ''; __doPostBack('txtTo', ''); return false;" />
        <asp:DropDownList ID="ddInvStatus" runat="server" AutoPostBack="true" ToolTip="Invoice status" />
        <asp:DropDownList ID="ddlStatus" runat="server" AutoPostBack="true" ToolTip="Status" />
    </div>
    <asp:DataGrid ID="gridDetails" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true" PageSize="20" CssClass="grid" OnItemDataBound="SlipTimeFooterTotals">
        <Columns>
            <asp:BoundColumn DataField="time_expense_id" HeaderText="ID" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" FooterStyle-CssClass="id" />
            <asp:BoundColumn DataField="slip_date" HeaderText="Date" SortExpression="T.slip_date" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundColumn DataField="clc_user_name" HeaderText="Employee" SortExpression="U.clc_user_name" />
            <asp:BoundColumn DataField="hours" HeaderText="Hours" SortExpression="T.hours" DataFormatString="{0:0.##}" />
            <asp:BoundColumn DataField="total" HeaderText="Amount" SortExpression="T.total" DataFormatString="{0:N2}" />
            <asp:BoundColumn DataField="clc_display_phasename" HeaderText="Phase" SortExpression="T.clc_display_phasename" />
            <asp:BoundColumn DataField="clc_display_jobcodename" HeaderText="Job Code" SortExpression="T.clc_display_jobcodename" />
            <asp:BoundColumn DataField="description" HeaderText="Description" SortExpression="description" />
            <asp:TemplateColumn HeaderText="Status">
                <ItemTemplate><asp:ImageButton ID="cmd_CompStatus" runat="server" ImageUrl='<%# Eval("Completion_Image") %>' AlternateText="Status" ToolTip='<%# Eval("Completion_Image") %>' OnClientClick="return false;" /></ItemTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn>
                <ItemTemplate><asp:ImageButton ID="cmd_EditTime" runat="server" ImageUrl="../Images/open.svg" AlternateText="Open" ToolTip="Open the slip" /></ItemTemplate>
            </asp:TemplateColumn>
        </Columns>
        <PagerStyle Mode="NumericPages" />
    </asp:DataGrid>
    <asp:DataGrid ID="gridExpense" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true" PageSize="20" CssClass="grid" OnItemDataBound="SlipExpenseFooterTotals">
        <Columns>
            <asp:BoundColumn DataField="time_expense_id" HeaderText="ID" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" FooterStyle-CssClass="id" />
            <asp:BoundColumn DataField="slip_date" HeaderText="Date" SortExpression="T.slip_date" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundColumn DataField="name" HeaderText="Account" SortExpression="A.name" />
            <asp:BoundColumn DataField="hours" HeaderText="Qty" SortExpression="T.hours" DataFormatString="{0:0.##}" />
            <asp:BoundColumn DataField="total" HeaderText="Amount" SortExpression="T.total" DataFormatString="{0:N2}" />
            <asp:BoundColumn DataField="clc_display_phasename" HeaderText="Phase" SortExpression="T.clc_display_phasename" />
            <asp:BoundColumn DataField="clc_display_jobcodename" HeaderText="Job Code" SortExpression="T.clc_display_jobcodename" />
            <asp:BoundColumn DataField="description" HeaderText="Description" SortExpression="T.description" />
            <asp:TemplateColumn HeaderText="Status">
                <ItemTemplate><asp:ImageButton ID="cmd_CompStatus" runat="server" ImageUrl='<%# Eval("Completion_Image") %>' AlternateText="Status" ToolTip='<%# Eval("Completion_Image") %>' OnClientClick="return false;" /></ItemTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn>
                <ItemTemplate><asp:ImageButton ID="cmd_EditExpense" runat="server" ImageUrl="../Images/open.svg" AlternateText="Open" ToolTip="Open the slip" /></ItemTemplate>
            </asp:TemplateColumn>
        </Columns>
        <PagerStyle Mode="NumericPages" />
    </asp:DataGrid>
    <asp:HiddenField ID="hdnviewslipvalue" runat="server" Value="true" />
    <asp:HiddenField ID="hdnTaskReq" runat="server" />
</asp:Panel>
</form>
</body>
</html>
