<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SystemPrintSetUp.aspx.vb" Inherits="ElriTec.SystemPrintSetUp" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: SystemPrintSetUp --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: SystemPrintSetUp</title>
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
        <asp:Label ID="Label1" runat="server" />
        <asp:DropDownList ID="ddStandardPaper" runat="server"><asp:ListItem Value="Letter">Letter</asp:ListItem><asp:ListItem Value="Legal">Legal</asp:ListItem><asp:ListItem Value="A4">A4</asp:ListItem></asp:DropDownList>
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:Label ID="Label2" runat="server" />
        <asp:DropDownList ID="ddStandardLabel" runat="server"></asp:DropDownList>
        <asp:Panel ID="Panel3" runat="server"></asp:Panel>
        <asp:Label ID="Label3" runat="server" />
        <asp:DropDownList ID="ddStandardEnvelope" runat="server"></asp:DropDownList>
        <asp:CheckBox ID="chkReportPrint" runat="server" Text="chkReportPrint" />
        <asp:Label ID="Label12" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
