<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.EventList" %>
<%@ Register Src="~/Controls/ListNav.ascx" TagPrefix="ao" TagName="ListNav" %>
<%-- The event list: quick find, sort (kept per user), paging, open, duplicate and delete an event or its series, print. Its code is the class ArchiOffice.EventList (ArchiOffice/EventList.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Event List</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <ao:ListNav ID="ListNav1" runat="server" />
    <h1>Event List</h1>
    <div class="toolbar">
        <asp:TextBox ID="txtFind" runat="server" ToolTip="Find" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="../Images/find.svg" AlternateText="Find" ToolTip="Find" />
        <asp:LinkButton ID="lnkCreateEvent" runat="server" Text="New event" OnClientClick="location.href='CalendarDetailView.aspx?SelectedTab=EventDetails&amp;page=Calendar'; return false;" />
        <asp:LinkButton ID="LnkBtnCalendarView" runat="server" Text="Calendar" OnClientClick="location.href='Calendar.aspx?page=Calendar'; return false;" />
        <asp:LinkButton ID="lnkMyList" runat="server" Text="My list" OnClientClick="location.href='EventList.aspx?page=Calendar&amp;List=My'; return false;" />
        <asp:LinkButton ID="lnkList" runat="server" Text="All" OnClientClick="location.href='EventList.aspx?page=Calendar'; return false;" />
        <asp:LinkButton ID="LinkButton5" runat="server" Text="To do" OnClientClick="location.href='EventList.aspx?page=Calendar&amp;eType=ToDo'; return false;" />
        <asp:LinkButton ID="LinkButton6" runat="server" Text="Find events" OnClientClick="location.href='CalendarFilter.aspx?page=Calendar'; return false;" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="return ToggleMenu('menuPrint');" />
        <div id="menuPrint" class="menu"><asp:LinkButton ID="lnkPrintEventlist" runat="server" Text="Event list" /></div>
    </div>
    <asp:DataGrid ID="gridEventList" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="18" CssClass="grid">
        <Columns>
            <asp:TemplateColumn>
                <ItemTemplate>
                    <asp:HiddenField ID="hdnEventId" runat="server" Value='<%# Eval("event_id") %>' />
                    <asp:HiddenField ID="hdnFlagRptId" runat="server" Value='<%# Eval("event_recurrence_id") %>' />
                    <asp:HiddenField ID="hdncreatedbyid" runat="server" Value='<%# Eval("created_by_id") %>' />
                    <asp:ImageButton ID="cmd_copyitem" runat="server" ImageUrl="../Images/open.svg" AlternateText="Open" ToolTip="Open the event" />
                    <asp:Image ID="imgDuplicateButton" runat="server" ImageUrl="../Images/copy.svg" AlternateText="Duplicate" ToolTip="Duplicate the event" />
                    <asp:Image ID="imgDeleteButton" runat="server" ImageUrl="../Images/delete.svg" AlternateText="Delete" ToolTip="Delete the event" />
                </ItemTemplate>
            </asp:TemplateColumn>
            <asp:BoundColumn DataField="name" HeaderText="Name" SortExpression="name" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="event_type" HeaderText="Type" SortExpression="event_type" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="start_dateTime" HeaderText="Start" SortExpression="start_dateTime" DataFormatString="{0:g}" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="End_dateTime" HeaderText="End" SortExpression="End_dateTime" DataFormatString="{0:g}" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="clc_eventstatus" HeaderText="Status" SortExpression="clc_eventstatus" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="clc_project_number" HeaderText="Project #" SortExpression="clc_project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="clc_project_name" HeaderText="Project Name" SortExpression="clc_project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="clc_assigned_user" HeaderText="Assigned User" SortExpression="clc_assigned_user" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundColumn DataField="clc_assigned_contact" HeaderText="Assigned Contact" SortExpression="clc_assigned_contact" HeaderStyle-CssClass="gridHeaderNoSort" />
        </Columns>
        <PagerStyle Mode="NumericPages" />
    </asp:DataGrid>
    <div id="gridEventListTotal" class="totals"></div>

    <div id="divDeleteEvent" class="dialog">
        <div class="title">Delete Event</div>
        <asp:Label ID="lblTextDesc" runat="server" Text="Delete only this event, or every event of its series?" />
        <div class="buttons">
            <asp:Button ID="cmdPnlDeleteCurrentEvent" runat="server" Text="This event" />
            <asp:Button ID="cmdPnlDeletewholeSeries" runat="server" Text="The whole series" />
            <asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divDeleteEvent');" />
        </div>
        <asp:HiddenField ID="hiddenEventID" runat="server" />
        <asp:HiddenField ID="hiddenEventRecurrenceID" runat="server" />
        <asp:HiddenField ID="hdndeleteEvent" runat="server" />
        <asp:HiddenField ID="hdndeleteEventothers" runat="server" />
    </div>
</form>
</body>
</html>
