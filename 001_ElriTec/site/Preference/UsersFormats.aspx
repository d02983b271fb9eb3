<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersFormats.aspx.vb" Inherits="ElriTec.UsersFormats" EnableEventValidation="false" %>
<%-- Preferences > Users > Formats: how user names are shown ({firstname} {lastname} ... built with the buttons). Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - User formats</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server">
            <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="__doPostBack('lnkSave','');return false;" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Label ID="Label12" runat="server" Text="User formats" />
        <asp:Panel ID="Panel1" runat="server">
            <asp:Label ID="Label13" runat="server" Text="User name format" />
            <asp:TextBox ID="txtUserNameFormat" runat="server" /><br />
            <asp:ImageButton ID="btnDeleteUSerFormat" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Delete USer Format" />
            <asp:Label ID="Label14" runat="server" Text="Sample" />
            <asp:TextBox ID="txtSample" runat="server" /><br />
            <asp:Button ID="btnUpdate" runat="server" Text="Show sample" />
            <asp:Label ID="Label15" runat="server" Text="Insert:" />
            <asp:Button ID="btnFirstInitial" runat="server" Text="First initial" OnClientClick="fp_SetVal('txtUserNameFormat', fp_Val('txtUserNameFormat') + '{first-initial}');return false;" />
            <asp:Button ID="btnFirstName" runat="server" Text="First name" OnClientClick="fp_SetVal('txtUserNameFormat', fp_Val('txtUserNameFormat') + '{firstname}');return false;" />
            <asp:Button ID="btnMiddleInitial" runat="server" Text="Middle initial" OnClientClick="fp_SetVal('txtUserNameFormat', fp_Val('txtUserNameFormat') + '{middle-initial}');return false;" />
            <asp:Button ID="btnLastInitial" runat="server" Text="Last initial" OnClientClick="fp_SetVal('txtUserNameFormat', fp_Val('txtUserNameFormat') + '{last-initial}');return false;" />
            <asp:Button ID="btnLastName" runat="server" Text="Last name" OnClientClick="fp_SetVal('txtUserNameFormat', fp_Val('txtUserNameFormat') + '{lastname}');return false;" />
            <asp:Label ID="Label1" runat="server" />
            <asp:Label ID="Label2" runat="server" />
            <asp:Label ID="Label3" runat="server" />
            <asp:Label ID="Label4" runat="server" />
            <asp:Label ID="Label5" runat="server" />
        </asp:Panel>
        <asp:HiddenField ID="hdnBufferState" runat="server" />
    </form>
</body>
</html>
