<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectTeams.aspx.vb" Inherits="ElriTec.ProjectTeams" EnableEventValidation="false" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectTeams --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ProjectTeams</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="pnlAll" runat="server"></div>
        <asp:Label ID="Label1" runat="server" />
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <div id="pnlTeamPanel" runat="server"></div>
        <asp:DataGrid ID="gridTeams" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_project_team_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Team" SortExpression="description">
                    <ItemTemplate><asp:TextBox ID="txtname" runat="server" Text='<%# Eval("description") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Active"><ItemTemplate><asp:CheckBox ID="chkis_active" runat="server" Checked='<%# Not IsDBNull(Eval("is_active")) AndAlso CBool(Eval("is_active")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Add to new projects"><ItemTemplate><asp:CheckBox ID="chkAdd" runat="server" Checked='<%# Not IsDBNull(Eval("add_to_project")) AndAlso CBool(Eval("add_to_project")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Select" Text="Members" />
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="btnAssignProject" runat="server" Text="btnAssignProject" />
        <asp:ImageButton ID="btnAddRecordTeam" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecordTeam" ToolTip="btnAddRecordTeam" />
        <asp:Label ID="lblPrivileges" runat="server" />
        <div id="pnlMemberPanel" runat="server"></div>
        <asp:DataGrid ID="gridMembers" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_project_team_member_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Member" SortExpression="clc_user_name"><ItemTemplate><asp:TextBox ID="txtMember" runat="server" Text='<%# Eval("clc_user_name") %>' onchange="fp_PickToHidden(this, 'HiddenMember'); fpSetRowChangedState(this); if (this.getAttribute('data-id')) { __doPostBack('FillBillRate', this.getAttribute('data-id')); this.removeAttribute('data-id'); }" /><asp:HiddenField ID="HiddenMember" runat="server" Value='<%# Eval("user_id") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate><FooterTemplate><asp:TextBox ID="txtFooterMember" runat="server" /></FooterTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Role" SortExpression="description"><ItemTemplate><asp:TextBox ID="txtRole" runat="server" Text='<%# Eval("description") %>' onchange="fp_PickToHidden(this, 'HiddenRole'); fpSetRowChangedState(this);" /><asp:HiddenField ID="HiddenRole" runat="server" Value='<%# Eval("role_id") %>' /></ItemTemplate><FooterTemplate><asp:TextBox ID="txtFooterRole" runat="server" /></FooterTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Billing rate" SortExpression="billing_rate">
                    <ItemTemplate><asp:TextBox ID="txtBillRate" runat="server" Text='<%# Eval("billing_rate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Approves slips"><ItemTemplate><asp:CheckBox ID="chkApprove" runat="server" Checked='<%# Not IsDBNull(Eval("flag_approve_slips")) AndAlso CBool(Eval("flag_approve_slips")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Active"><ItemTemplate><asp:CheckBox ID="chkActive" runat="server" Checked='<%# Not IsDBNull(Eval("flag_active")) AndAlso CBool(Eval("flag_active")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="btnUpdateRates" runat="server" Text="btnUpdateRates" />
        <asp:Label ID="txtTeam" runat="server" />
        <asp:ImageButton ID="btnNew2" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew2" ToolTip="btnNew2" />
        <asp:ImageButton ID="btnAddRecordMember" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecordMember" ToolTip="btnAddRecordMember" />
        <asp:LinkButton ID="lnkbtnAdd" runat="server" Text="lnkbtnAdd" />
        <asp:LinkButton ID="lnkbtnAddALLActive" runat="server" Text="lnkbtnAddALLActive" />
        <asp:LinkButton ID="lnkbtnRemoveInactive" runat="server" Text="lnkbtnRemoveInactive" />
        <asp:LinkButton ID="lnkbtnRemoveTerminated" runat="server" Text="lnkbtnRemoveTerminated" />
        <asp:LinkButton ID="lnkbtnUpdateRates" runat="server" Text="lnkbtnUpdateRates" />
        <asp:Panel ID="pnlAssignProject" runat="server"></asp:Panel>
        <asp:Label ID="lblTN" runat="server" />
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:RadioButton ID="radProjectType" runat="server" GroupName="grpAssign" Text="radProjectType" />
        <asp:RadioButton ID="radProject" runat="server" GroupName="grpAssign" Text="radProject" />
        <asp:Label ID="lblCaption" runat="server" />
        <asp:DropDownList ID="ddListProject" runat="server"></asp:DropDownList>
        <asp:DropDownList ID="ddListProjectTypes" runat="server"></asp:DropDownList>
        <asp:Button ID="btnAPOK" runat="server" Text="btnAPOK" OnClientClick="var t = document.getElementById('radProjectType').checked; fp_SetVal('hdnType', t ? 'Project Type' : 'Project'); fp_SetVal('hdnprojectLst', fp_Val(t ? 'ddListProjectTypes' : 'ddListProject'));" />
        <asp:Button ID="btnAPCancel" runat="server" Text="btnAPCancel" />
        <asp:HiddenField ID="HiddenDialog" runat="server" />
        <asp:HiddenField ID="hdnprojectLst" runat="server" />
        <asp:HiddenField ID="hdnType" runat="server" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
    </form>
</body>
</html>
