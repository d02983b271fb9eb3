<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersHR.aspx.vb" Inherits="ElriTec.UsersHR" EnableEventValidation="false" %>
<%-- Preferences > Users > HR: the user list (select a row with ">"), the filter, "new user" (btnNew) and the selected user's settings. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - HR</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:HiddenField ID="hdnCurrentDate" runat="server" />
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
        <div id="divHRUsers" runat="server">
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
        <asp:Image ID="imgPicture" runat="server" AlternateText="Picture" ImageUrl="" />
        <asp:Label ID="lblHRDetails" runat="server" />
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="__doPostBack('lnkSave','');return false;" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:LinkButton ID="lnkAge" runat="server" Text="Age" />
        <asp:Label ID="lblUserName" runat="server" />
        <asp:TextBox ID="txtNumber" runat="server" /><br />
        <asp:Label ID="lblNumber" runat="server" Text="Employee #" />
        <asp:TextBox ID="txtSDate" runat="server" /><br />
        <asp:TextBox ID="txtEDate" runat="server" /><br />
        <asp:TextBox ID="txtSSN" runat="server" /><br />
        <asp:DropDownList ID="ddStatus" runat="server"><asp:ListItem Text="Active" Value="Active" /><asp:ListItem Text="On Leave" Value="On Leave" /><asp:ListItem Text="Terminated" Value="Terminated" /></asp:DropDownList><br />
        <asp:TextBox ID="txtBDate" runat="server" /><br />
        <asp:TextBox ID="txtAge" runat="server" /><br />
        <asp:Label ID="lblSDate" runat="server" Text="Start date" />
        <asp:Label ID="lblEDate" runat="server" Text="End date" />
        <asp:Label ID="lblSSN" runat="server" Text="SSN" />
        <asp:Label ID="lblStatus" runat="server" Text="Status" />
        <asp:Label ID="lblBirthDate" runat="server" Text="Birth date" />
        <asp:Label ID="lblPhoto" runat="server" Text="Photo" />
        <asp:TextBox ID="txtBio" runat="server" /><br />
        <asp:TextBox ID="txtComments" runat="server" /><br />
        <asp:Label ID="lblBio" runat="server" Text="Bio" />
        <asp:Label ID="lblComments" runat="server" Text="Comments" />
        <asp:ImageButton ID="cmdAddPhoto" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add Photo" OnClientClick="fp_ShowPanel('pnlAddPicture', true);return false;" />
        <asp:ImageButton ID="cmdDeletePhoto" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Delete Photo" />
        <asp:Image ID="cmdShowLogonPanel" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Show Logon Panel" onclick="fp_ShowPanel('divPnlLogon', true)" ToolTip="Logon" />
        <asp:Label ID="lbLogon" runat="server" Text="Logon" />
        <asp:HiddenField ID="txtUserHRID" runat="server" />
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
        <div id="divPnlLogon" runat="server" style="display:none;border:1px solid #999;padding:4px">
            <asp:TextBox ID="txtUserNamePnl" runat="server" /><br />
            <asp:Label ID="Label15" runat="server" Text="Login name" />
            <asp:TextBox ID="txtLogonPnl" runat="server" /><br />
            <asp:Label ID="Label2" runat="server" Text="Password" />
            <asp:TextBox ID="txtPasswordPnl" runat="server" TextMode="Password" /><br />
            <asp:Label ID="Label16" runat="server" Text="Initials" />
            <asp:TextBox ID="txtInitialsPnl" runat="server" /><br />
            <asp:Label ID="Label17" runat="server" Text="Workgroup" />
            <asp:DropDownList ID="ddSecurityGroupPnl" runat="server" /><br />
            <asp:Button ID="btnOKPnl" runat="server" Text="OK" />
            <asp:Button ID="btnCancelPnl" runat="server" Text="Cancel" OnClientClick="fp_ShowPanel('divPnlLogon', false);return false;" />
        </div>
        <asp:HiddenField ID="hdnSecChk" runat="server" />
        <asp:HiddenField ID="hdnUserDetails" runat="server" />
        <asp:HiddenField ID="hdnSelRowId" runat="server" />
        <asp:HiddenField ID="hdngridUserUpdated" runat="server" Value="False" />
        <asp:Panel ID="pnlAddPicture" runat="server" style="display:none">
            <asp:FileUpload ID="fuPicture" runat="server" />
            <asp:Button ID="cmdAddPicture" runat="server" Text="Add" />
            <asp:Button ID="cmdCancelPicture" runat="server" Text="Cancel" OnClientClick="fp_ShowPanel('pnlAddPicture', false);return false;" />
        </asp:Panel>
    </form>
</body>
</html>
