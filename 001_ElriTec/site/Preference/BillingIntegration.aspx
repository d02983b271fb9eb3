<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="BillingIntegration.aspx.vb" Inherits="ElriTec.BillingIntegration" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: BillingIntegration --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: BillingIntegration</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:Label ID="Label12" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Label ID="Label13" runat="server" />
        <asp:Panel ID="pnlAI" runat="server"></asp:Panel>
        <asp:CheckBox ID="radQB" runat="server" Text="radQB" />
        <asp:RadioButton ID="radAE" runat="server" Text="radAE" />
        <asp:Panel ID="pnlAE" runat="server"></asp:Panel>
        <asp:Label ID="Label14" runat="server" />
        <asp:DropDownList ID="ddExportType" runat="server"><asp:ListItem Value="IIF">QuickBooks IIF</asp:ListItem><asp:ListItem Value="CSV">CSV</asp:ListItem></asp:DropDownList>
        <asp:Label ID="Label1" runat="server" />
        <asp:DropDownList ID="ddAccountMemoFormat" runat="server"><asp:ListItem Value="0">Project number</asp:ListItem><asp:ListItem Value="1">Project name</asp:ListItem><asp:ListItem Value="2">Project number and name</asp:ListItem></asp:DropDownList>
        <asp:Label ID="Label2" runat="server" />
        <asp:ImageButton ID="cmdDelete" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdDelete" ToolTip="cmdDelete" />
        <asp:Label ID="Label15" runat="server" />
        <asp:TextBox ID="txtSample" runat="server" />
        <asp:Button ID="btnCompanyName" runat="server" Text="btnCompanyName" />
        <asp:Button ID="btnContactName" runat="server" Text="btnContactName" />
        <asp:Button ID="btnProjectNumber" runat="server" Text="btnProjectNumber" />
        <asp:Button ID="btnProjectName" runat="server" Text="btnProjectName" />
        <asp:Label ID="Label16" runat="server" />
        <asp:Label ID="Label17" runat="server" />
        <asp:Label ID="Label3" runat="server" />
        <asp:Label ID="Label4" runat="server" />
        <asp:Label ID="Label18" runat="server" />
        <asp:TextBox ID="txtAccountNameFormat" runat="server" />
    </form>
</body>
</html>
