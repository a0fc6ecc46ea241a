<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.UsersQuickView" %>
<%@ Register Src="~/Controls/ListNav.ascx" TagPrefix="ao" TagName="ListNav" %>
<%@ Register Src="~/ArchiOffice/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Employee performance: charged, no-charge and internal hours and the efficiency of each employee for a date range (kept per user), the rows below the firm's threshold marked; the firm's control hours and threshold; print. Its code is the class ArchiOffice.UsersQuickView (ArchiOffice/UsersQuickView.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Employee Performance</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <ao:ListNav ID="ListNav1" runat="server" />
    <asp:Panel ID="pnlTB" runat="server" CssClass="toolbar">
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="../Images/save.svg" AlternateText="Save" ToolTip="Save the control hours and the threshold" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:Label ID="lblTitle" runat="server" Text="Employee Performance" Font-Bold="true" />
    </asp:Panel>
    <div id="divMessage" class="message"></div>
    <asp:Panel ID="pnlMain" runat="server">
        <div class="filters">
            <asp:Label ID="lbldate" runat="server" Text="Date range" />
            <uc:DateTimeRangeSelector ID="drsslip_date" runat="server" />
            <a href="#" onclick="return fp_RefreshRange('drsslip_date');">Refresh</a>
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
        </div>
        <div id="divEmployeeQuickView" runat="server">
            <asp:DataGrid ID="gridEmployeeQuickView" runat="server" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid">
                <Columns>
                    <asp:BoundColumn DataField="user_id" Visible="false" />
                    <asp:BoundColumn DataField="UserName" HeaderText="Employee" SortExpression="UserName" />
                    <asp:BoundColumn DataField="CHrs" HeaderText="Charged Hours" SortExpression="CHrs" DataFormatString="{0:N2}" />
                    <asp:BoundColumn DataField="NCHrs" HeaderText="No-charge Hours" SortExpression="NCHrs" DataFormatString="{0:N2}" />
                    <asp:BoundColumn DataField="IHrs" HeaderText="Internal Hours" SortExpression="IHrs" DataFormatString="{0:N2}" />
                    <asp:BoundColumn DataField="THrs" HeaderText="Total Hours" SortExpression="THrs" DataFormatString="{0:N2}" />
                    <asp:BoundColumn DataField="RequiredHrs" HeaderText="Required Hours" SortExpression="RequiredHrs" DataFormatString="{0:N2}" />
                    <asp:TemplateColumn HeaderText="Efficiency" SortExpression="Efficiency">
                        <ItemTemplate><asp:Label ID="lblWKEfficiency" runat="server" Text='<%# Eval("Efficiency", "{0:P}") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </div>
        <div class="totals">
            <asp:Label ID="Label2" runat="server" Text="Average efficiency" AssociatedControlID="txtWeekEfficiency" />
            <asp:TextBox ID="txtWeekEfficiency" runat="server" ReadOnly="true" />
            <asp:Label ID="Label3" runat="server" Text="(charged hours / required hours;" />
            <asp:Label ID="Label4" runat="server" Text="below the threshold in red)" CssClass="below" />
        </div>
        <asp:Panel ID="pnlTextBoxes" runat="server" CssClass="totals">
            <asp:Label ID="Label5" runat="server" Text="Control hours" AssociatedControlID="txtControlHours" />
            <asp:TextBox ID="txtControlHours" runat="server" />
            <asp:Label ID="Label1" runat="server" Text="Efficiency threshold" AssociatedControlID="txtEfficiencyThreshold" />
            <asp:TextBox ID="txtEfficiencyThreshold" runat="server" />
        </asp:Panel>
        <asp:HiddenField ID="hdnRange" runat="server" />
    </asp:Panel>
</form>
</body>
</html>
