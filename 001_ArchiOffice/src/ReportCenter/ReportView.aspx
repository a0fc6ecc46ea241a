<%@ Page Language="C#" AutoEventWireup="false" Inherits="ElriTec.ReportView" %>
<%-- The report window: shows a prepared report (SessionName: its session key) in the report viewer and keeps it among the session's open reports; closing the window closes it (IsClosing). Its code is the class ElriTec.ReportView (ElriTec/ReportView.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Report</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
</head>
<body onpagehide="ReportView_Closing();">
<form id="form1" runat="server">
    <asp:Label ID="lblReportIndex" runat="server" style="display: none" />
    <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" CssClass="report" />
</form>
</body>
</html>
