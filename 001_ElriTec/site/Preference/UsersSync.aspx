<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UserSync.aspx.vb" Inherits="ElriTec.UsersSync" EnableEventValidation="false" %>
<%-- Preferences > Users > Sync: the user list (select a row with ">"), the filter, "new user" (btnNew) and the selected user's settings. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Sync</title>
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
        <div id="divSyncFilterUsers" runat="server">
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
        <asp:Label ID="lblSync" runat="server" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:Label ID="lblUserName" runat="server" />
        <asp:Label ID="lblType" runat="server" Text="Signature type" />
        <asp:Panel ID="pnlScratch" runat="server">
            <asp:Label ID="Label2" runat="server" Text="Scratch folder" />
            <asp:TextBox ID="txtScratchFolder" runat="server" /><br />
            <asp:ImageButton ID="btnScratchPathMac" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Scratch Path Mac" />
        </asp:Panel>
        <asp:Label ID="lblMACEmailClient" runat="server" Text="Mac e-mail client" />
        <asp:Label ID="lblMACContactsClient" runat="server" Text="Mac contacts client" />
        <asp:Label ID="lblMACEventClient" runat="server" Text="Mac events client" />
        <asp:Label ID="lblPCClient" runat="server" Text="PC client" />
        <asp:Label ID="lblOutLookFolder" runat="server" Text="Outlook folder" />
        <asp:Label ID="lblEmailSig" runat="server" Text="E-mail signature" />
        <asp:DropDownList ID="ddType" runat="server"><asp:ListItem Text="Text" Value="Text" /><asp:ListItem Text="HTML" Value="HTML" /></asp:DropDownList><br />
        <asp:TextBox ID="txtLastSyncContacts" runat="server" /><br />
        <asp:TextBox ID="txtLastSyncEmails" runat="server" /><br />
        <asp:TextBox ID="txtLastSyncEvents" runat="server" /><br />
        <asp:TextBox ID="txtOutlookFolder" runat="server" /><br />
        <asp:CheckBox ID="chkArchive" runat="server" Text="Archive" /><br />
        <asp:CheckBox ID="chkUploadAtt" runat="server" Text="Upload Att" /><br />
        <asp:CheckBox ID="chkUseSync" runat="server" Text="Use Sync" /><br />
        <asp:CheckBox ID="chkSyncContacts" runat="server" Text="Sync Contacts" /><br />
        <asp:ImageButton ID="cmdContactSync" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Contact Sync" />
        <asp:ImageButton ID="cmdOutlookButton" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Outlook Button" />
        <asp:CheckBox ID="chkSyncEmails" runat="server" Text="Sync Emails" /><br />
        <asp:CheckBox ID="chkSyncEvents" runat="server" Text="Sync Events" /><br />
        <asp:ImageButton ID="cmdEmailSync" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Email Sync" />
        <asp:ImageButton ID="cmdEventSync" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Event Sync" />
        <asp:TextBox ID="txtEmailSignature" runat="server" /><br />
        <asp:CheckBox ID="chkOutlook" runat="server" Text="Outlook" /><br />
        <asp:Panel ID="Panel1" runat="server">
            <asp:CheckBox ID="chkEntourageEvent" runat="server" Text="Entourage Event" /><br />
            <asp:CheckBox ID="chkiCalEvent" runat="server" Text="i Cal Event" /><br />
        </asp:Panel>
        <asp:Panel ID="Panel2" runat="server">
            <asp:CheckBox ID="chkEntourageContacts" runat="server" Text="Entourage Contacts" /><br />
            <asp:CheckBox ID="chkAddrBookContacts" runat="server" Text="Addr Book Contacts" /><br />
        </asp:Panel>
        <asp:Panel ID="Panel3" runat="server">
            <asp:CheckBox ID="chkEntourageEmail" runat="server" Text="Entourage Email" /><br />
            <asp:CheckBox ID="chkAppleMailEmail" runat="server" Text="Apple Mail Email" /><br />
        </asp:Panel>
        <asp:HiddenField ID="txtUserSyncOptionsID" runat="server" />
        <asp:HiddenField ID="hdncontactsync" runat="server" />
        <asp:HiddenField ID="hdnemailsync" runat="server" />
        <asp:HiddenField ID="hdneventsync" runat="server" />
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
    </form>
</body>
</html>
