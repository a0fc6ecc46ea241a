<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.ProjectDetailView" %>
<%-- The project page: ?pid= makes that project the session's project and ?PanelToShow= names the panel shown below (ProjectGeneral.aspx, ProjectSlipsFilters.aspx?stype=T or E). Its code is the class ArchiOffice.ProjectDetailView (ArchiOffice/ProjectDetailView.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
</head>
<body>
<form id="form1" runat="server">
    <div class="nav">
        <a href="../Home/Dashboard.aspx">Home</a>
        <a href="ProjectDetailView.aspx?page=Project&amp;PanelToShow=ProjectGeneral.aspx">General</a>
        <a href="ProjectDetailView.aspx?page=Project&amp;PanelToShow=ProjectSlipsFilters.aspx%3Fstype%3DT">Time slips</a>
        <a href="ProjectDetailView.aspx?page=Project&amp;PanelToShow=ProjectSlipsFilters.aspx%3Fstype%3DE">Expense slips</a>
    </div>
    <asp:Panel ID="pnlPanelToShow" runat="server" />
</form>
</body>
</html>
