<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.TEList" %>
<%@ Register Src="~/Controls/ListNav.ascx" TagPrefix="ao" TagName="ListNav" %>
<%-- The time and expense slip list: its sources (an invoice's slips, find all, the last search, slips handed over, quick find, all), totals, sort (kept per user), paging, duplicate, delete, the bulk updates, print. Its code is the class ArchiOffice.TEList (ArchiOffice/TEList.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Time &amp; Expense List</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <ao:ListNav ID="ListNav1" runat="server" />
    <h1>Time &amp; Expense List</h1>
    <div class="toolbar">
        <asp:TextBox ID="txtFind" runat="server" ToolTip="Find" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="../Images/find.svg" AlternateText="Find" ToolTip="Find" />
        <asp:LinkButton ID="LinkButton4" runat="server" Text="New slip" OnClientClick="location.href='TimeAndExpense.aspx?Page=Time'; return false;" />
        <asp:LinkButton ID="LinkButton2" runat="server" Text="Slip" OnClientClick="return ToggleMenu('menuSlip');" />
        <div id="menuSlip" class="menu">
            <asp:LinkButton ID="lnkduplicate" runat="server" Text="Duplicate the chosen slip" />
            <asp:LinkButton ID="btnDelete" runat="server" Text="Delete the chosen slip" OnClientClick="return TE_ConfirmDelete();" />
            <asp:LinkButton ID="btnDeleteAll" runat="server" Text="Delete the listed slips" OnClientClick="return confirm('Do you want to delete the listed complete or held slips?');" />
        </div>
        <asp:LinkButton ID="LinkButton1" runat="server" Text="Find" OnClientClick="return ToggleMenu('menuFind');" />
        <div id="menuFind" class="menu">
            <asp:LinkButton ID="lnkfind" runat="server" Text="Quick find" OnClientClick="document.getElementById('txtFind').focus(); return ToggleMenu('menuFind');" />
            <asp:LinkButton ID="lnkrefind" runat="server" Text="Last search" OnClientClick="location.href='TEList.aspx?page=Time&amp;requestFromSearch=1'; return false;" />
            <asp:LinkButton ID="btnfindall" runat="server" Text="Find all" />
        </div>
        <asp:LinkButton ID="LinkButton3" runat="server" Text="Update" OnClientClick="return ToggleMenu('menuUpdate');" />
        <div id="menuUpdate" class="menu">
            <asp:LinkButton ID="lnkProject" runat="server" Text="Project" />
            <asp:LinkButton ID="lnkPahse" runat="server" Text="Phase" OnClientClick="return TE_ShowPhaseJobCode('1');" />
            <asp:LinkButton ID="lnkJobCode" runat="server" Text="Job code" OnClientClick="return TE_ShowPhaseJobCode('2');" />
            <asp:LinkButton ID="lnkBoth" runat="server" Text="Phase and job code" OnClientClick="return TE_ShowPhaseJobCode('0');" />
            <asp:LinkButton ID="lnkBill" runat="server" Text="Mark billed" />
            <asp:LinkButton ID="lnkUnBill" runat="server" Text="Mark unbilled" />
            <asp:LinkButton ID="lnkApprove" runat="server" Text="Approve" />
            <asp:LinkButton ID="lnkUnApprove" runat="server" Text="Unapprove" />
            <asp:LinkButton ID="lnkBillRate" runat="server" Text="Bill rate from the project team" />
            <asp:LinkButton ID="lnkCostRate" runat="server" Text="Cost rate" OnClientClick="return lf_showDialog('divCostRate');" />
            <asp:LinkButton ID="lnkChrgStatus" runat="server" Text="Charge status" OnClientClick="return lf_showDialog('divChrgStatus');" />
            <asp:LinkButton ID="lnkReimb" runat="server" Text="Reimbursable" />
            <asp:LinkButton ID="lnkNonReimb" runat="server" Text="Non-reimbursable" />
            <asp:LinkButton ID="lnkEmpReimb" runat="server" Text="Employee reimbursable" />
            <asp:LinkButton ID="lnkEmpNonReimb" runat="server" Text="Employee non-reimbursable" />
            <asp:LinkButton ID="lnkEmpPaidOut" runat="server" Text="Paid out to the employee" />
            <asp:LinkButton ID="lnkEmpNotPaidOut" runat="server" Text="Not paid out to the employee" />
            <asp:LinkButton ID="lnkApplyMarkUP" runat="server" Text="Apply markup" />
            <asp:LinkButton ID="lnkRemoveMarkUp" runat="server" Text="Remove markup" />
        </div>
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="return ToggleMenu('menuPrint');" />
        <div id="menuPrint" class="menu"><asp:LinkButton ID="lnkPrintTElist" runat="server" Text="Slip list" /></div>
        <asp:LinkButton ID="LinkButton5" runat="server" Text="Home" OnClientClick="location.href='../Home/Dashboard.aspx'; return false;" />
    </div>
    <asp:Label ID="lblMsg" runat="server" EnableViewState="false" />
    <asp:GridView ID="gridTE" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="25" CssClass="grid" EmptyDataText="No slips.">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate><input type="radio" name="teChoice" value='<%# Eval("time_expense_id") %>' onclick="TE_Select(this);" /></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Status">
                <ItemTemplate><img src='<%# Eval("clc_completion_image") %>' alt="" /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="slip_date" HeaderText="Date" SortExpression="slip_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:TemplateField HeaderText="Project #" SortExpression="clc_project_number" HeaderStyle-CssClass="gridHeaderNoSort">
                <ItemTemplate><asp:Label ID="lblpnum" runat="server" Text='<%# Eval("clc_project_number") %>' /></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Project Name" SortExpression="clc_project_name" HeaderStyle-CssClass="gridHeaderNoSort">
                <ItemTemplate><asp:Label ID="lblpname" runat="server" Text='<%# Eval("clc_project_name") %>' /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="clc_display_phasename" HeaderText="Phase" SortExpression="clc_display_phasename" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="job_code_name" HeaderText="Job Code" SortExpression="job_code_name" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="clc_display_taskname" HeaderText="Task / Description" SortExpression="clc_display_taskname" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="slip_type_id" HeaderText="Type" SortExpression="slip_type_id" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="UserName" HeaderText="Employee" SortExpression="UserName" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:BoundField DataField="hours" HeaderText="Hours" SortExpression="hours" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
            <asp:TemplateField HeaderText="Rate" SortExpression="bill_rate" HeaderStyle-CssClass="gridHeaderNoSort">
                <ItemTemplate><asp:Label ID="lbllbillrate" runat="server" Text='<%# Eval("bill_rate", "{0:N2}") %>' /></ItemTemplate>
            </asp:TemplateField>
            <asp:TemplateField HeaderText="Ext" SortExpression="total" HeaderStyle-CssClass="gridHeaderNoSort">
                <ItemTemplate><asp:Label ID="lbllexttotal" runat="server" Text='<%# Eval("total", "{0:N2}") %>' /></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <div id="gridTETotal" class="totals"></div>
    <div class="totals">
        <asp:Label ID="lblhours" runat="server" Text="Hours" AssociatedControlID="txthours" /> <asp:TextBox ID="txthours" runat="server" ReadOnly="true" />
        <asp:Label ID="lblTime" runat="server" Text="Time" AssociatedControlID="txttime" /> <asp:TextBox ID="txttime" runat="server" ReadOnly="true" />
        <asp:Label ID="lblExpense" runat="server" Text="Expense" AssociatedControlID="txtexpense" /> <asp:TextBox ID="txtexpense" runat="server" ReadOnly="true" />
    </div>
    <asp:HiddenField ID="slipid" runat="server" />
    <asp:HiddenField ID="hdnsec" runat="server" />
    <asp:HiddenField ID="hdnUserID" runat="server" />
    <asp:HiddenField ID="hdnProjectID" runat="server" />
    <asp:HiddenField ID="hdnPhaseID" runat="server" />
    <asp:HiddenField ID="teselectedid" runat="server" />
    <asp:HiddenField ID="newProjectID" runat="server" />
    <asp:HiddenField ID="hndslipCount" runat="server" />

    <div id="divChangeProject" class="dialog">
        <div class="title">Move the listed slips to a project</div>
        <asp:DropDownList ID="ddlProject" runat="server" />
        <div class="buttons">
            <asp:Button ID="btnUpdateProject" runat="server" Text="Update" />
            <asp:Button ID="Button4" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divChangeProject');" />
        </div>
    </div>

    <div id="divPhJb" class="dialog">
        <div class="title">Phase and job code of the listed slips</div>
        <asp:Label ID="lblphjbMsg" runat="server" EnableViewState="false" />
        <div id="rowPhase"><asp:Label ID="lbltxt" runat="server" Text="Phase" AssociatedControlID="txtPhase" />
            <select id="selPhase"><option value="">(choose)</option></select>
            <asp:TextBox ID="txtPhase" runat="server" ReadOnly="true" />
            <asp:HiddenField ID="newPhaseID" runat="server" /></div>
        <div id="rowJobCode"><asp:Label ID="Label1" runat="server" Text="Job code" AssociatedControlID="txtjobCode" />
            <select id="selJobCode"><option value="">(choose)</option></select>
            <asp:TextBox ID="txtjobCode" runat="server" ReadOnly="true" />
            <asp:HiddenField ID="newJobCode" runat="server" /></div>
        <asp:HiddenField ID="hdnoptionChose" runat="server" />
        <div class="buttons">
            <asp:Button ID="btnUpdatePhJb" runat="server" Text="Update" />
            <asp:Button ID="Button3" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divPhJb');" />
        </div>
    </div>

    <div id="divbilled" class="dialog">
        <div class="title">Mark the listed slips billed</div>
        <asp:Label ID="lbInvoiceMsg" runat="server" Text="Invoice" AssociatedControlID="ddlInvoices" EnableViewState="false" />
        <asp:DropDownList ID="ddlInvoices" runat="server" />
        <div class="buttons">
            <asp:Button ID="btnMarkBilled" runat="server" Text="Mark billed" />
            <asp:Button ID="btnCancelBilled" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divbilled');" />
        </div>
    </div>

    <div id="divCostRate" class="dialog">
        <div class="title">Cost rate of the listed slips</div>
        <asp:Label ID="lbleditcostrate" runat="server" Text="Cost rate" AssociatedControlID="txtCostRate" />
        <asp:TextBox ID="txtCostRate" runat="server" />
        <asp:HiddenField ID="HiddenField1" runat="server" />
        <div class="buttons">
            <asp:Button ID="btnUpdateCoseRate" runat="server" Text="Update" />
            <asp:Button ID="Button6" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divCostRate');" />
        </div>
    </div>

    <div id="divChrgStatus" class="dialog">
        <div class="title">Charge status of the listed slips</div>
        <asp:Label ID="Label4" runat="server" Text="Charge status" AssociatedControlID="ddlchargestatus" />
        <asp:DropDownList ID="ddlchargestatus" runat="server">
            <asp:ListItem Text="Charge" Value="1" />
            <asp:ListItem Text="No charge" Value="0" />
            <asp:ListItem Text="Hold" Value="-1" />
        </asp:DropDownList>
        <div class="buttons">
            <asp:Button ID="btnUpdateUpdateChrgStatus" runat="server" Text="Update" />
            <asp:Button ID="Button9" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divChrgStatus');" />
        </div>
    </div>
</form>
</body>
</html>
