<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.InvoiceList" %>
<%@ Register Src="~/Controls/ListNav.ascx" TagPrefix="ao" TagName="ListNav" %>
<%-- The invoice list: quick find (on a search's list), find all, sort (kept per user), paging, open an invoice, print. Its code is the class ArchiOffice.InvoiceList (ArchiOffice/InvoiceList.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Invoice List</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <ao:ListNav ID="ListNav1" runat="server" />
    <h1>Invoice List</h1>
    <div class="toolbar">
        <asp:TextBox ID="txtFind" runat="server" ToolTip="Find" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="../Images/find.svg" AlternateText="Find" ToolTip="Find" />
        <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="document.getElementById('txtFind').focus(); return false;" />
        <asp:LinkButton ID="lnkrefind" runat="server" Text="Last search" OnClientClick="location.href='InvoiceList.aspx?page=Billing&amp;requestFromSearch=1'; return false;" />
        <asp:LinkButton ID="lnkFindAll" runat="server" Text="Find all" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="return ToggleMenu('menuPrint');" />
        <div id="menuPrint" class="menu"><asp:LinkButton ID="lnkPrintInvoicelist" runat="server" Text="Invoice list" /></div>
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" />
    </div>
    <asp:GridView ID="grdInvoices" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="15" CssClass="grid" EmptyDataText="No invoices.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate>
                    <asp:HiddenField ID="invoiceid" runat="server" Value='<%# Eval("invoice_id") %>' />
                    <asp:HiddenField ID="hdnuserid" runat="server" Value='<%# Eval("created_by_id") %>' />
                    <asp:ImageButton ID="cmd_copyitem" runat="server" CommandName="Select" ImageUrl="../Images/open.svg" AlternateText="Open" ToolTip="Open the invoice" />
                </ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="invoice_number" HeaderText="Invoice #" SortExpression="invoice_number" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="contact_name" HeaderText="Client" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="clc_leader_name" HeaderText="Project Leader" SortExpression="clc_leader_name" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="AMT" HeaderText="Amount" SortExpression="AMT" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
        </Columns>
    </asp:GridView>
    <div id="grdInvoicesTotal" class="totals"></div>
    <div class="totals"><asp:Label ID="lblInvoiceTot" runat="server" Text="Total" AssociatedControlID="txtSumTotalInvoice" />
        <asp:TextBox ID="txtSumTotalInvoice" runat="server" ReadOnly="true" /></div>
    <asp:HiddenField ID="hdnInvId" runat="server" />
</form>
</body>
</html>
