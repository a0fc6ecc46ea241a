<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.ContactEdit" %>
<%-- The contact page: ?ContactId= makes that contact the session's contact and ?PanelToShow= names the panel shown below (Contact_Invoice.aspx, Contact_Transaction.aspx). Its code is the class ArchiOffice.ContactEdit (ArchiOffice/ContactEdit.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Contact</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
</head>
<body>
<form id="form1" runat="server">
    <div class="nav">
        <a href="../Home/Dashboard.aspx">Home</a>
        <a href="ContactEdit.aspx?Page=Contact&amp;PanelToShow=Contact_Invoice.aspx">Invoices</a>
        <a href="ContactEdit.aspx?Page=Contact&amp;PanelToShow=Contact_Transaction.aspx">Transactions</a>
    </div>
    <asp:Panel ID="pnlPanelToShow" runat="server" />
</form>
</body>
</html>
