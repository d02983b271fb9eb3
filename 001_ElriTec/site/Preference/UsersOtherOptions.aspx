<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersOtherOptions.aspx.vb" Inherits="ElriTec.UsersOtherOptions" EnableEventValidation="false" %>
<%-- Preferences > Users > Other options: the user list (select a row with ">"), the filter, "new user" (btnNew) and the selected user's settings. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Other options</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="Label1" runat="server" />
        <asp:ImageButton ID="btnGoToContact" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Go To Contact" />
        <asp:Image ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="New" onclick="fp_ShowPanel('pnlAddUser', true)" ToolTip="New user" />
        <asp:DataGrid ID="gridUser" runat="server" AutoGenerateColumns="False" DataKeyField="user_id">
            <SelectedItemStyle BackColor="#FFFFC0" />
            <Columns>
                <asp:BoundColumn DataField="user_id" Visible="False" />
                <asp:BoundColumn DataField="security_group_id" Visible="False" />
                <asp:ButtonColumn CommandName="Select" Text="&gt;"><ItemStyle CssClass="selcol" /></asp:ButtonColumn>
                <asp:TemplateColumn HeaderText="L"><ItemTemplate><asp:CheckBox ID="chkLicensed" runat="server" Checked='<%# ff_IsNull(Eval("is_licensed")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="clc_user_name" HeaderText="Name" />
                <asp:BoundColumn DataField="status" HeaderText="Status" />
                <asp:TemplateColumn HeaderText="Workgroup"><ItemTemplate><asp:DropDownList ID="ddGroup" runat="server" /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate></asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
                <asp:TemplateColumn />
                <asp:BoundColumn DataField="contact_id" Visible="False" />
                <asp:BoundColumn DataField="clc_user_name" Visible="False" />
            </Columns>
        </asp:DataGrid>
        <div id="divOtherOptionsFilterUsers" runat="server">
            <asp:CheckBox ID="chkFilter" runat="server" Text="Filter" AutoPostBack="true" /><br />
            <asp:Label ID="Label10" runat="server" Text="Name starts with / contains:" />
            <asp:TextBox ID="txtStart" runat="server" /><br />
            <asp:TextBox ID="txtContains" runat="server" /><br />
            <asp:DropDownList ID="ddFGroup" runat="server" /><br />
            <asp:Label ID="Label11" runat="server" Text="Workgroup:" />
            <asp:CheckBox ID="chkActive" runat="server" Text="Active" /><br />
            <asp:CheckBox ID="chkOnLeave" runat="server" Text="On Leave" /><br />
            <asp:CheckBox ID="chkTerminated" runat="server" Text="Terminated" /><br />
            <asp:DropDownList ID="ddOrAnd" runat="server"><asp:ListItem Text="Or" Value="OR" /><asp:ListItem Text="And" Value="AND" /></asp:DropDownList><br />
            <asp:Label ID="Label12" runat="server" />
            <asp:Label ID="Label13" runat="server" />
            <asp:Label ID="Label14" runat="server" />
        </div>
        <asp:Label ID="lblOtherOptions" runat="server" />
        <asp:DropDownList ID="ddCalendarView" runat="server"><asp:ListItem Text="Daily" Value="Daily" /><asp:ListItem Text="Weekly" Value="Weekly" /><asp:ListItem Text="Monthly" Value="Monthly" /></asp:DropDownList><br />
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="__doPostBack('lnkSave','');return false;" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:Label ID="lblCalendarView" runat="server" Text="Calendar view" />
        <asp:Label ID="lblMapWebsite" runat="server" Text="Map web site" />
        <asp:Label ID="lblTodoLookAhead" runat="server" Text="To-do look-ahead (days)" />
        <asp:Label ID="lblTimeExpense9" runat="server" />
        <asp:DropDownList ID="ddMapWebsite" runat="server" /><br />
        <asp:TextBox ID="txtTodoLookAhead" runat="server" /><br />
        <asp:CheckBox ID="chkUseSkype" runat="server" Text="Use Skype" /><br />
        <asp:CheckBox ID="chkTurnOffAutomaticUpdates" runat="server" Text="Turn off automatic updates" /><br />
        <asp:CheckBox ID="chkCalenderFilter" runat="server" Text="Calendar filter" /><br />
        <asp:Label ID="lblUserName" runat="server" />
        <asp:CheckBox ID="chkMaintainState" runat="server" Text="Maintain state" /><br />
        <asp:CheckBox ID="chkShowColorScheme" runat="server" Text="Show colour scheme" /><br />
        <asp:Panel ID="pnlAddUser" runat="server" style="display:none;border:1px solid #999;padding:4px">
            <asp:Label ID="Label3" runat="server" Text="User name" />
            <asp:TextBox ID="txtUserName" runat="server" /><br />
            <asp:Label ID="Label4" runat="server" Text="Initials" />
            <asp:TextBox ID="txtInital" runat="server" /><br />
            <asp:Label ID="Label6" runat="server" Text="Login name" />
            <asp:TextBox ID="txtLoginName" runat="server" /><br />
            <asp:Label ID="Label5" runat="server" Text="Password" />
            <asp:TextBox ID="txtPassword" runat="server" /><br />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" OnClientClick="fp_ShowPanel('pnlAddUser', false);return false;" />
            <asp:Button ID="btnDone" runat="server" Text="OK" OnClientClick="fp_AddUserDetails()" />
        </asp:Panel>
        <asp:HiddenField ID="hdnSecChk" runat="server" />
        <asp:HiddenField ID="hdnUserDetails" runat="server" />
        <asp:HiddenField ID="hdnSelRowId" runat="server" />
        <asp:HiddenField ID="hdngridUserUpdated" runat="server" Value="False" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
