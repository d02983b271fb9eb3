<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="RegisterInfo.aspx.vb" Inherits="ElriTec.RegisterInfo" EnableEventValidation="false" %>
<%-- Registration info: company name, licence key and count; Validate offers the key to the licence library (TimeLockRegLic). Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Registration</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server">
            <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Panel ID="Panel1" runat="server">
            <asp:Label ID="Label2" runat="server" Text="Company name" />
            <asp:TextBox ID="txtCompanyName" runat="server" /><br />
            <asp:Label ID="Label3" runat="server" Text="Licence key" />
            <asp:TextBox ID="txtClientLicenseCode" runat="server" /><br />
            <asp:Label ID="Label4" runat="server" Text="Licence count" />
            <asp:TextBox ID="txtLicenseCount" runat="server" /><br />
            <asp:Button ID="btnValidateLicense" runat="server" Text="Validate" />
            <asp:Label ID="Label1" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
