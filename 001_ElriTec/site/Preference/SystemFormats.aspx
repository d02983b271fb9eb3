<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SystemFormats.aspx.vb" Inherits="ElriTec.SystemFormats" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: SystemFormats --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: SystemFormats</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:Panel ID="Panel5" runat="server"></asp:Panel>
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddPhoneNumberFormat" runat="server"></asp:DropDownList>
        <asp:Label ID="Label1" runat="server" />
        <asp:Button ID="btnUpdate" runat="server" Text="btnUpdate" />
        <asp:CheckBox ID="chkUnformatted" runat="server" Text="chkUnformatted" />
        <asp:CheckBox ID="chkSplitExtension" runat="server" Text="chkSplitExtension" />
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddDateFormat" runat="server"><asp:ListItem Value="MM/dd/yyyy">MM/DD/YYYY</asp:ListItem><asp:ListItem Value="dd/MM/yyyy">DD/MM/YYYY</asp:ListItem></asp:DropDownList>
        <asp:Label ID="Label3" runat="server" />
        <asp:Panel ID="Panel3" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddCurrencyFormat" runat="server"></asp:DropDownList>
        <asp:DropDownList ID="ddCurrencySample" runat="server"></asp:DropDownList>
        <asp:Label ID="Label2" runat="server" />
        <asp:Label ID="lblSampleCurrencyFormat" runat="server" />
        <asp:Panel ID="Panel6" runat="server"></asp:Panel>
        <asp:Label ID="Label5" runat="server" />
        <asp:Button ID="btnrestoreDefault" runat="server" Text="btnrestoreDefault" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddTimeFormat" runat="server"><asp:ListItem Value="hh:mm tt">12 hour</asp:ListItem><asp:ListItem Value="HH:mm">24 hour</asp:ListItem></asp:DropDownList>
        <asp:Label ID="Label4" runat="server" />
        <asp:Label ID="Label12" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
    </form>
</body>
</html>
