<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SystemBackup.aspx.vb" Inherits="ElriTec.SystemBackup" EnableEventValidation="false" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: SystemBackup --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: SystemBackup</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Label ID="Label1" runat="server" />
        <asp:Button ID="btnStart" runat="server" Text="btnStart" />
        <asp:CheckBox ID="chkBackupActive" runat="server" Text="chkBackupActive" />
        <asp:Label ID="Label2" runat="server" />
        <asp:TextBox ID="txtServerOS" runat="server" />
        <asp:Label ID="Label3" runat="server" />
        <asp:TextBox ID="txtBackupPath" runat="server" />
        <asp:Label ID="Label4" runat="server" />
        <asp:ImageButton ID="imgBackupPath" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgBackupPath" ToolTip="imgBackupPath" />
        <asp:Label ID="Label5" runat="server" />
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:RadioButton ID="optDaily" runat="server" GroupName="grpBackup" Text="optDaily" />
        <asp:RadioButton ID="optHourly" runat="server" GroupName="grpBackup" Text="optHourly" />
        <asp:Panel ID="pnlDaily" runat="server"></asp:Panel>
        <asp:Label ID="Label6" runat="server" />
        <asp:DropDownList ID="ddBackupHour" runat="server"></asp:DropDownList>
        <asp:Panel ID="pnlHourly" runat="server"></asp:Panel>
        <asp:Label ID="Label7" runat="server" />
        <asp:Label ID="Label9" runat="server" />
        <asp:DropDownList ID="ddFrequency" runat="server"></asp:DropDownList>
        <asp:Label ID="Label10" runat="server" />
        <asp:Label ID="Label11" runat="server" />
        <asp:Panel ID="pnlDays" runat="server"></asp:Panel>
        <asp:CheckBox ID="chkMonday" runat="server" Text="chkMonday" />
        <asp:CheckBox ID="chkTuesday" runat="server" Text="chkTuesday" />
        <asp:CheckBox ID="chkWednesday" runat="server" Text="chkWednesday" />
        <asp:CheckBox ID="chkThursday" runat="server" Text="chkThursday" />
        <asp:CheckBox ID="chkFriday" runat="server" Text="chkFriday" />
        <asp:CheckBox ID="chkSaturday" runat="server" Text="chkSaturday" />
        <asp:CheckBox ID="chkSunday" runat="server" Text="chkSunday" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddBetweenA" runat="server"></asp:DropDownList>
        <asp:DropDownList ID="ddBetweenB" runat="server"></asp:DropDownList>
        <asp:Label ID="Label8" runat="server" />
        <asp:Label ID="Label12" runat="server" />
    </form>
</body>
</html>
