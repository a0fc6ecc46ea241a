<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.ProjectGeneral" %>
<%-- The project page's general panel: the photo folder (chosen from the project's document folders) and its photos with their "use" flag, the basic and additional services, the team with its active / inactive switch. Its code is the class ArchiOffice.ProjectGeneral (ArchiOffice/project_general*.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>General</title>
    <link rel="stylesheet" type="text/css" href="../Styles/Lists.css" />
    <script type="text/javascript" src="../Scripts/Lists.js"></script>
    <script type="text/javascript" src="../Scripts/Panels.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <h1>Photos</h1>
    <div class="toolbar">
        Photo folder: choose a folder, then OK.
        <asp:TreeView ID="tvProjectStructure" runat="server" ShowLines="true" />
        <asp:Button ID="btnOk" runat="server" Text="OK" />
    </div>
    <asp:DataGrid ID="gridProjectPhoto" runat="server" AutoGenerateColumns="false" CssClass="grid">
        <Columns>
            <asp:BoundColumn DataField="document_id" HeaderText="ID" HeaderStyle-CssClass="id" ItemStyle-CssClass="id" />
            <asp:BoundColumn DataField="Title" HeaderText="Title" />
            <asp:BoundColumn DataField="file_unc_path" HeaderText="File" />
            <asp:BoundColumn DataField="description" HeaderText="Description" />
            <asp:TemplateColumn HeaderText="Use">
                <ItemTemplate><asp:CheckBox ID="chkFlagUse" runat="server" Checked='<%# Convert.ToInt32(Eval("flag_use")) == 1 %>' />
                    <asp:LinkButton ID="lnkUpdate" runat="server" CommandName="Update" Text="Save" /></ItemTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn>
                <ItemTemplate><asp:Image ID="lnkEditDoc" runat="server" ImageUrl="../Images/open.svg" AlternateText="Open" ToolTip="Open the document" />
                    <asp:Image ID="cmd_deleteDoc" runat="server" ImageUrl="../Images/delete.svg" AlternateText="Delete" ToolTip="Delete the document" /></ItemTemplate>
            </asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
    <asp:HiddenField ID="hdnNodePath" runat="server" />
    <asp:HiddenField ID="hdnDocumentId" runat="server" />

    <h1>Basic services</h1>
    <asp:GridView ID="gridBasicServices" runat="server" AutoGenerateColumns="false" CssClass="grid">
        <Columns>
            <asp:TemplateField HeaderText="Phase">
                <ItemTemplate><%# Eval("phase_name") %>
                    <asp:GridView ID="gridBasicServices1" runat="server" AutoGenerateColumns="false" ShowHeader="false" CssClass="grid" OnRowDataBound="gridBasicServicesN_RowBound">
                        <Columns>
                            <asp:TemplateField><ItemTemplate><%# Eval("phase_name") %>
                                <asp:GridView ID="gridBasicServices2" runat="server" AutoGenerateColumns="false" ShowHeader="false" CssClass="grid">
                                    <Columns>
                                        <asp:BoundField DataField="phase_name" />
                                        <asp:BoundField DataField="clc_budget_fees_fixed" DataFormatString="{0:N2}" />
                                    </Columns>
                                </asp:GridView></ItemTemplate></asp:TemplateField>
                            <asp:BoundField DataField="clc_budget_fees_fixed" DataFormatString="{0:N2}" />
                        </Columns>
                    </asp:GridView></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="clc_budget_fees_fixed" HeaderText="Fee" DataFormatString="{0:N2}" />
            <asp:BoundField DataField="clc_tasks_budget_hours" HeaderText="Budget hours" DataFormatString="{0:0.##}" />
            <asp:BoundField DataField="clc_actual_hours" HeaderText="Actual hours" DataFormatString="{0:0.##}" />
            <asp:BoundField DataField="clc_tasks_percent" HeaderText="% complete" DataFormatString="{0:0.##}" />
            <asp:BoundField DataField="clc_expenses" HeaderText="Expenses" DataFormatString="{0:N2}" />
        </Columns>
    </asp:GridView>

    <h1>Additional services</h1>
    <asp:GridView ID="gridAdditionalServices" runat="server" AutoGenerateColumns="false" CssClass="grid">
        <Columns>
            <asp:TemplateField HeaderText="Job code">
                <ItemTemplate><%# Eval("job_code_name") %>
                    <asp:GridView ID="gridAdditionalServices1" runat="server" AutoGenerateColumns="false" ShowHeader="false" CssClass="grid">
                        <Columns><asp:BoundField DataField="job_code_name" /></Columns>
                    </asp:GridView></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>

    <h1>Team</h1>
    <asp:GridView ID="gridContact" runat="server" AutoGenerateColumns="false" CssClass="grid">
        <Columns>
            <asp:TemplateField>
                <ItemTemplate><input type="checkbox" class="teamMember" value='<%# Eval("project_contact_id") %>' /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="contact_name" HeaderText="Name" />
            <asp:BoundField DataField="company_name" HeaderText="Company" />
            <asp:BoundField DataField="job_title" HeaderText="Title" />
            <asp:TemplateField HeaderText="Status">
                <ItemTemplate><%# Convert.ToInt32(Eval("is_active")) == 1 ? "Active" : "Inactive" %></ItemTemplate>
            </asp:TemplateField>
        </Columns>
    </asp:GridView>
    <div class="totals">
        <asp:Button ID="btnActive" runat="server" Text="Make active" OnClientClick="return PG_TeamChoice();" OnClick="btnActive_Click" />
        <asp:Button ID="btniInactive" runat="server" Text="Make inactive" OnClientClick="return PG_TeamChoice();" OnClick="btniInactive_Click" />
    </div>
    <asp:HiddenField ID="hdnActiveInactive" runat="server" />
</form>
</body>
</html>
