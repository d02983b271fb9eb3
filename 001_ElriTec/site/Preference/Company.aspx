<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Company.aspx.vb" Inherits="ElriTec.Company" EnableEventValidation="false" %>
<%-- Preferences > System > Company: firm address and phone, licence check (btnValidate, through TimeLockRegLic), home logo. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Company</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server">
            <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="__doPostBack('lnkSave','');return false;" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Label ID="l1" runat="server" Text="Company" />
        <asp:Panel ID="Panel1" runat="server">
            <asp:TextBox ID="txtAddress1" runat="server" placeholder="Address 1" ToolTip="Address 1" /><br />
            <asp:TextBox ID="txtAddress2" runat="server" placeholder="Address 2" ToolTip="Address 2" /><br />
            <asp:TextBox ID="txtCity" runat="server" placeholder="City" ToolTip="City" /><br />
            <asp:TextBox ID="txtZip" runat="server" placeholder="Zip" ToolTip="Zip" /><br />
            <asp:TextBox ID="txtState" runat="server" placeholder="State" ToolTip="State" /><br />
            <asp:TextBox ID="txtCompanyName" runat="server" placeholder="Company name" ToolTip="Company name" /><br />
            <asp:TextBox ID="txtCountry" runat="server" placeholder="Country" ToolTip="Country" /><br />
            <asp:CheckBox ID="chkUseSecuredLg" runat="server" Text="Use Secured Lg" /><br />
            <asp:Label ID="Label1" runat="server" Text="Address 1" />
            <asp:Label ID="Label2" runat="server" Text="Address 2" />
            <asp:Label ID="Label3" runat="server" Text="City" />
            <asp:Label ID="Label4" runat="server" Text="State" />
            <asp:Label ID="Label5" runat="server" Text="Zip" />
            <asp:Label ID="Label6" runat="server" Text="Company name" />
            <asp:Label ID="Label13" runat="server" Text="Country" />
            <asp:Label ID="Label14" runat="server" Text="" />
        </asp:Panel>
        <asp:Panel ID="Panel2" runat="server">
            <asp:Label ID="Label8" runat="server" Text="Phone" />
            <asp:TextBox ID="txtPhone" runat="server" /><br />
            <asp:Label ID="Label9" runat="server" Text="E-mail" />
            <asp:TextBox ID="txtEmail" runat="server" /><br />
            <asp:TextBox ID="txtFax" runat="server" placeholder="Fax" ToolTip="Fax" /><br />
            <asp:HiddenField ID="phone_format" runat="server" />
            <asp:HiddenField ID="phone_format_flag" runat="server" />
            <asp:Label ID="Label12" runat="server" Text="Fax" />
        </asp:Panel>
        <asp:Panel ID="Panel3" runat="server">
            <asp:Label ID="Label10" runat="server" Text="Licence key" />
            <asp:TextBox ID="txtClientLicenseCode" runat="server" /><br />
            <asp:Label ID="Label11" runat="server" Text="Licence count" />
            <asp:TextBox ID="txtLicenseCount" runat="server" /><br />
            <asp:Button ID="btnValidate" runat="server" Text="Validate" />
        </asp:Panel>
        <asp:Panel ID="Panel4" runat="server">
            <asp:ImageButton ID="btnAddLogo" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add Logo" OnClientClick="fp_ShowPanel('pnlAddLogo', true);return false;" />
            <asp:ImageButton ID="btnRemoveLogo" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Remove Logo" />
            <asp:Image ID="imgLogo" runat="server" AlternateText="Logo" ImageUrl="" />
        </asp:Panel>
        <asp:Panel ID="pnlAddLogo" runat="server" style="display:none">
            <asp:Label ID="Label7" runat="server" Text="Logo file" />
            <asp:Button ID="cmdCancel" runat="server" Text="Cancel" OnClientClick="fp_ShowPanel('pnlAddLogo', false);return false;" />
            <asp:Button ID="cmdAddLogo" runat="server" Text="Add" />
            <input type="file" id="myFile" runat="server" />
        </asp:Panel>
        <asp:HiddenField ID="hdnBufferState" runat="server" />
    </form>
</body>
</html>
