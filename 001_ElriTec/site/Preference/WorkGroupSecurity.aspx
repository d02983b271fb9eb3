<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="WorkGroupSecurity.aspx.vb" Inherits="ElriTec.WorkGroupSecurity" EnableEventValidation="false" %>
<%-- Preferences > WorkGroups > Security: the workgroups (name, default, delete when unused; btnAddRecord adds one) and the privileges of the selected one. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Workgroup security</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="Label1" runat="server" Text="Workgroups" />
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="New workgroup" OnClientClick="document.getElementById('btnAddRecord').click();return false;" />
        <asp:DataGrid ID="gridGroup" runat="server" AutoGenerateColumns="False" AllowSorting="True">
            <SelectedItemStyle BackColor="#FFFFC0" />
            <Columns>
                <asp:BoundColumn DataField="security_group_id" Visible="False" />
                <asp:ButtonColumn CommandName="Select" Text="&gt;" />
                <asp:TemplateColumn HeaderText="Name" SortExpression="name"><ItemTemplate><asp:TextBox ID="txtname" runat="server" Text='<%# Eval("name") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Default" SortExpression="is_default"><ItemTemplate><asp:CheckBox ID="chkDefault" runat="server" Checked='<%# ff_IsNull(Eval("is_default")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Delete"><ItemTemplate><asp:LinkButton ID="lnkDeleteGroup" runat="server" CommandName="Delete"><asp:Image ID="lnkDelete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" /></asp:LinkButton></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn />
                <asp:BoundColumn DataField="USG_ID" Visible="False" />
            </Columns>
        </asp:DataGrid>
        <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add workgroup" />
        <asp:Label ID="lblPrivileges" runat="server" />
        <asp:DropDownList ID="ddType" runat="server" AutoPostBack="true" /><br />
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="__doPostBack('lnkSave','');return false;" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:DataGrid ID="gridPrivilege" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:BoundColumn DataField="security_group_privilege_id" Visible="False" />
                <asp:BoundColumn DataField="name" HeaderText="Privilege" />
                <asp:TemplateColumn HeaderText="Allowed"><ItemTemplate><asp:CheckBox ID="chkAllowed" runat="server" Checked='<%# ff_IsNull(Eval("is_allowed")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="is_allowed" Visible="False" />
                <asp:BoundColumn DataField="security_privilege_id" Visible="False" />
                <asp:BoundColumn DataField="security_group_id" Visible="False" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
