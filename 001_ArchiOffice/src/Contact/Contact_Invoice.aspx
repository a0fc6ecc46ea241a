<%@ Page Language="C#" AutoEventWireup="false" Inherits="ElriTec.Contact_Invoice" %>
<%-- The contact page's invoices panel: the contact's finalized invoices with totals, account and retainer balances; project and date filters, paging, sorting; generate an invoice for a project. Its code is the class ElriTec.Contact_Invoice (ElriTec/Contact_Invoice.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Invoices</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
    <script type="text/javascript" src="../Scripts/Panels.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <div class="toolbar">
        <asp:Label ID="Label1" runat="server" Text="From" />
        <asp:TextBox ID="InvoiceFilter_FromDate" runat="server" AutoPostBack="true" Columns="10" />
        <asp:Label ID="Label2" runat="server" Text="To" />
        <asp:TextBox ID="InvoiceFilter_ToDate" runat="server" AutoPostBack="true" Columns="10" />
        <asp:ImageButton ID="clr_filter" runat="server" ImageUrl="../Images/clear.svg" AlternateText="Clear dates" ToolTip="Clear dates" />
        <asp:Label ID="Label3" runat="server" Text="Project" />
        <asp:DropDownList ID="dd_Invoice_projectfilter" runat="server" AutoPostBack="true" />
        <asp:LinkButton ID="lnkList" runat="server" Text="List" />
        <asp:LinkButton ID="lnkFind" runat="server" Text="Find" />
        <asp:Button ID="btnGenerateInvoice" runat="server" Text="Generate invoice" OnClientClick="return CI_Generate();" />
    </div>
    <asp:DataGrid ID="grid_invoice" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true" PageSize="10" CssClass="grid">
        <Columns>
            <asp:BoundColumn DataField="invoice_id" HeaderText="ID" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" FooterStyle-CssClass="id" />
            <asp:TemplateColumn>
                <ItemTemplate><asp:ImageButton ID="cmd_detail" runat="server" ImageUrl="../Images/open.svg" AlternateText="Open" ToolTip="Open the invoice" /></ItemTemplate>
            </asp:TemplateColumn>
            <asp:BoundColumn DataField="invoice_number" HeaderText="Invoice #" SortExpression="invoice_number" />
            <asp:BoundColumn DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundColumn DataField="project_number" HeaderText="Project #" SortExpression="project_number" />
            <asp:TemplateColumn HeaderText="Project Name" SortExpression="project_name">
                <ItemTemplate><%# Eval("project_name") %></ItemTemplate>
                <FooterTemplate>Account balance <asp:TextBox ID="txtAcctBalValue" runat="server" ReadOnly="true" Columns="10" />
                    Retainer <asp:TextBox ID="txtRetBal" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
            <asp:BoundColumn DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" />
            <asp:TemplateColumn HeaderText="Amount" SortExpression="amount">
                <ItemTemplate><%# Eval("amount", "{0:N2}") %></ItemTemplate>
                <FooterTemplate><asp:TextBox ID="txtamount" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Paid" SortExpression="paid">
                <ItemTemplate><%# Eval("paid", "{0:N2}") %></ItemTemplate>
                <FooterTemplate><asp:TextBox ID="txtpaid" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Balance" SortExpression="balance">
                <ItemTemplate><%# Eval("balance", "{0:N2}") %></ItemTemplate>
                <FooterTemplate><asp:TextBox ID="txtbalance" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
        </Columns>
        <PagerStyle Mode="NumericPages" />
    </asp:DataGrid>

    <div id="divAssignProject" class="dialog">
        <div class="title">Generate an invoice for the project</div>
        <asp:DropDownList ID="ddlAssignProject" runat="server" />
        <div class="buttons">
            <asp:Button ID="btnProjectOk" runat="server" Text="OK" OnClientClick="return CI_ChooseProject();" />
            <asp:Button ID="btnProjectCancel" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divAssignProject');" />
        </div>
    </div>
    <asp:HiddenField ID="hdn_project_Id" runat="server" />
    <asp:HiddenField ID="hdnCanCreateInv" runat="server" />
</form>
</body>
</html>
