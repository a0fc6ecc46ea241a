<%@ Control Language="C#" %>
<%-- The links between the list pages and back to the home screen (plain links, no code). --%>
<div class="nav">
    <a href="../Home/Dashboard.aspx">Home</a>
    <a href="../Cal/EventList.aspx?page=Calendar">Events</a>
    <a href="../Cal/CalendarFilter.aspx?page=Calendar">Find events</a>
    <a href="../TimeExpense/TEList.aspx?page=Time">Time &amp; expense slips</a>
    <a href="../ListForms/InvoiceList.aspx?page=Billing">Invoices</a>
    <a href="../Preferences/UsersQuickView.aspx">Employee performance</a>
</div>
