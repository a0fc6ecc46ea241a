<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.Contact_Transaction" %>
<%-- The contact page's transactions panel: the contact's payments, credits, retainers and refunds with totals, balance and refund link; project and date filters, paging, sorting. Its code is the class ArchiOffice.Contact_Transaction (ArchiOffice/Contact_Transaction.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Transactions</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
    <script type="text/javascript" src="../Scripts/Panels.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <div id="Div_Notes_filter" runat="server" class="toolbar">
        <asp:Label ID="Label1" runat="server" Text="From" />
        <asp:TextBox ID="TransFilter_FromDate" runat="server" AutoPostBack="true" Columns="10" />
        <asp:Label ID="Label2" runat="server" Text="To" />
        <asp:TextBox ID="TransFilter_ToDate" runat="server" AutoPostBack="true" Columns="10" />
        <asp:ImageButton ID="clr_filter" runat="server" ImageUrl="../Images/clear.svg" AlternateText="Clear dates" ToolTip="Clear dates" />
        <asp:Label ID="Label3" runat="server" Text="Project" />
        <asp:DropDownList ID="dd_Transaction_projectfilter" runat="server" AutoPostBack="true" />
        <asp:LinkButton ID="lnkList" runat="server" Text="List" OnClientClick="__doPostBack('Transaction', ''); return false;" />
        <a href="#" onclick="return CT_NewTransaction();">New transaction</a>
    </div>
    <asp:DataGrid ID="grid_Transaction" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true" PageSize="10" CssClass="grid">
        <Columns>
            <asp:TemplateColumn>
                <ItemTemplate>
                    <asp:HiddenField ID="hdntransid" runat="server" Value='<%# Eval("Transaction_id") %>' />
                    <asp:HiddenField ID="hndprojectid" runat="server" Value='<%# Eval("project_id") %>' />
                    <asp:ImageButton ID="cmdEdit" runat="server" ImageUrl="../Images/open.svg" AlternateText="Edit" ToolTip="Edit the transaction" />
                </ItemTemplate>
                <FooterTemplate>
                    <asp:LinkButton ID="lnkrefund" runat="server" Text="Refund" Visible="false" OnClientClick="return CT_Refund();" />
                </FooterTemplate>
            </asp:TemplateColumn>
            <asp:BoundColumn DataField="trans_no" HeaderText="No." SortExpression="trans_no" />
            <asp:BoundColumn DataField="transaction_date" HeaderText="Date" SortExpression="transaction_date" DataFormatString="{0:MM/dd/yyyy}" />
            <asp:BoundColumn DataField="project_name" HeaderText="Project" SortExpression="project_name" />
            <asp:TemplateColumn HeaderText="Notes" SortExpression="notes">
                <ItemTemplate><%# Eval("notes") %></ItemTemplate>
                <FooterTemplate>Balance: <asp:Label ID="lnkrefundAmount" runat="server" /></FooterTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Payment" SortExpression="PAYMENT">
                <ItemTemplate><%# Eval("PAYMENT", "{0:N2}") %></ItemTemplate>
                <FooterTemplate><asp:TextBox ID="txtpayment" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Credit" SortExpression="CREDIT">
                <ItemTemplate><%# Eval("CREDIT", "{0:N2}") %></ItemTemplate>
                <FooterTemplate><asp:TextBox ID="txtCredit" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Retainer" SortExpression="RETAINER">
                <ItemTemplate><%# Eval("RETAINER", "{0:N2}") %></ItemTemplate>
                <FooterTemplate><asp:TextBox ID="txtRetainer" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Refund" SortExpression="REFUND">
                <ItemTemplate><%# Eval("REFUND", "{0:N2}") %></ItemTemplate>
                <FooterTemplate><asp:TextBox ID="txtRefund" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
            </asp:TemplateColumn>
        </Columns>
        <PagerStyle Mode="NumericPages" />
    </asp:DataGrid>

    <div id="divAssignProject" class="dialog">
        <div class="title">New transaction for the project</div>
        <asp:DropDownList ID="ddlAssignProject" runat="server" />
        <div class="buttons">
            <asp:Button ID="btnProjectOk" runat="server" Text="OK" OnClientClick="return CT_OpenTransaction(document.getElementById('ddlAssignProject').value);" />
            <asp:Button ID="btnProjectCancel" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divAssignProject');" />
        </div>
    </div>
    <asp:HiddenField ID="hdn_project_Id" runat="server" />
    <asp:HiddenField ID="hdnCanCreateTran" runat="server" />
    <asp:HiddenField ID="hdnrefunmsg" runat="server" />
    <asp:HiddenField ID="hdnrefundamount" runat="server" />
    <asp:HiddenField ID="hdncontactid" runat="server" />
</form>
</body>
</html>
