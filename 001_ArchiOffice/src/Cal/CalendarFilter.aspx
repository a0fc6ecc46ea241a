<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.CalendarFilter" %>
<%@ Register Src="~/Controls/ListNav.ascx" TagPrefix="ao" TagName="ListNav" %>
<%-- Find events: the event list filtered by project, user, contact, name, type, status and dates. Its code is the class ArchiOffice.CalendarFilter (ArchiOffice/CalendarFilter.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Find Events</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <ao:ListNav ID="ListNav1" runat="server" />
    <h1>Find Events</h1>
    <table class="filters">
        <tr>
            <td><asp:Label ID="lbl" runat="server" Text="Project" /></td>
            <td><asp:DropDownList ID="ddlProjectNo" runat="server" AutoPostBack="true" />
                <asp:DropDownList ID="ddlProjectName" runat="server" AutoPostBack="true" /></td>
            <td><asp:Label ID="Label1" runat="server" Text="Type" /></td>
            <td><asp:DropDownList ID="ddlType" runat="server" AutoPostBack="true" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lbl1" runat="server" Text="Assigned user" /></td>
            <td><asp:DropDownList ID="ddlAssignedUser" runat="server" AutoPostBack="true" /></td>
            <td><asp:Label ID="Label2" runat="server" Text="Status" /></td>
            <td><asp:DropDownList ID="ddlStatus" runat="server" AutoPostBack="true" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lbl2" runat="server" Text="Assigned contact" /></td>
            <td><asp:DropDownList ID="ddlAssignedContact" runat="server" AutoPostBack="true" /></td>
            <td><asp:Label ID="Label3" runat="server" Text="From" /></td>
            <td><asp:TextBox ID="txtFromDate" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label4" runat="server" Text="To" />
                <asp:TextBox ID="txtdateto" runat="server" AutoPostBack="true" Columns="10" />
                <asp:ImageButton ID="cmdRemoveDateFilter" runat="server" ImageUrl="../Images/clear.svg" AlternateText="Clear dates" ToolTip="Clear dates" OnClientClick="return ClearDateFilter();" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="Label5" runat="server" Text="Name" /></td>
            <td><asp:TextBox ID="txtevent" runat="server" AutoPostBack="true" /></td>
            <td></td>
            <td><asp:LinkButton ID="lnkList" runat="server" Text="Event list" OnClientClick="location.href='EventList.aspx?page=Calendar'; return false;" /></td>
        </tr>
    </table>
    <asp:GridView ID="grdCalendar" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="25" CssClass="grid" EmptyDataText="No event matches the filters.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate><asp:ImageButton ID="cmd_copyitem" runat="server" ImageUrl="../Images/open.svg" AlternateText="Open" ToolTip="Open the event" /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="event_id" HeaderText="ID" SortExpression="event_id" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
            <asp:BoundField DataField="start_datetime" HeaderText="Date" SortExpression="start_datetime" DataFormatString="{0:d}" />
            <asp:BoundField DataField="name" HeaderText="Name" SortExpression="name" />
            <asp:BoundField DataField="event_type" HeaderText="Type" SortExpression="event_type" />
            <asp:BoundField DataField="clc_eventstatus" HeaderText="Status" SortExpression="clc_eventstatus" />
            <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" />
            <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" />
            <asp:BoundField DataField="clc_assigned_user" HeaderText="Assigned User" SortExpression="clc_assigned_user" />
            <asp:BoundField DataField="clc_assigned_contact" HeaderText="Assigned Contact" SortExpression="clc_assigned_contact" />
        </Columns>
    </asp:GridView>
</form>
</body>
</html>
