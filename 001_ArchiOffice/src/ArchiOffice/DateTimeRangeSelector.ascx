<%@ Control Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.DateTimeRangeSelector" %>
<%-- A date range: range list and from / to dates. Its code is the class ArchiOffice.DateTimeRangeSelector (ArchiOffice/DateTimeRangeSelector.ascx.vb). --%>
<span class="dateRangeSelector">
    <asp:DropDownList ID="ddlRange" runat="server" AutoPostBack="true" CssClass="dateRange" />
    <asp:Label ID="lblFrom" runat="server" AssociatedControlID="txtFromDate" Text="From" />
    <asp:TextBox ID="txtFromDate" runat="server" Columns="10" CssClass="dateField" />
    <asp:Label ID="lblTo" runat="server" AssociatedControlID="txtToDate" Text="To" />
    <asp:TextBox ID="txtToDate" runat="server" Columns="10" CssClass="dateField" />
</span>
