<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmbillingdefaults.aspx.vb" Inherits="ElriTec.BillingDefaults" EnableEventValidation="false" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: frmbillingdefaults --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>ElriTec - Preferences: frmbillingdefaults</title>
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
        <asp:Label ID="Label1" runat="server" />
        <asp:TextBox ID="txtInvNo" runat="server" />
        <asp:ImageButton ID="imgMAC" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgMAC" ToolTip="imgMAC" />
        <asp:Label ID="Label3" runat="server" />
        <asp:DropDownList ID="ddPaymentTerms" runat="server"></asp:DropDownList>
        <asp:Label ID="Label2" runat="server" />
        <asp:CheckBox ID="chkSlipRequire" runat="server" Text="chkSlipRequire" />
        <asp:CheckBox ID="chkShowBillingHeaderFooter" runat="server" Text="chkShowBillingHeaderFooter" />
        <asp:Label ID="Label4" runat="server" />
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:RadioButton ID="optShowProjectBalance" runat="server" GroupName="grpBalance" Text="optShowProjectBalance" />
        <asp:RadioButton ID="optShowInvoiceTotal" runat="server" GroupName="grpBalance" Text="optShowInvoiceTotal" />
        <asp:Label ID="Label5" runat="server" />
        <asp:TextBox ID="txtExpenseMarkup" runat="server" />
        <asp:Label ID="Label6" runat="server" />
        <asp:TextBox ID="txtTimerRound" runat="server" />
        <asp:DropDownList ID="ddExpenseMarkup" runat="server"><asp:ListItem Value="0">Percent</asp:ListItem><asp:ListItem Value="1">Amount</asp:ListItem></asp:DropDownList>
        <asp:Label ID="Label7" runat="server" />
        <asp:TextBox ID="txtBillingEfficiency" runat="server" />
        <asp:Label ID="Label8" runat="server" />
        <asp:DropDownList ID="ddBillingPeriod" runat="server"><asp:ListItem Value="">(none)</asp:ListItem><asp:ListItem Value="Weekly">Weekly</asp:ListItem><asp:ListItem Value="Semi-monthly">Semi-monthly</asp:ListItem><asp:ListItem Value="Monthly">Monthly</asp:ListItem><asp:ListItem Value="Quarterly">Quarterly</asp:ListItem></asp:DropDownList>
        <asp:Label ID="Label9" runat="server" />
        <asp:DropDownList ID="ddInvoiceTemplate" runat="server"></asp:DropDownList>
        <asp:Label ID="Label10" runat="server" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:RadioButton ID="optViewer" runat="server" GroupName="grpOutput" Text="optViewer" />
        <asp:RadioButton ID="optPDF" runat="server" GroupName="grpOutput" Text="optPDF" />
        <asp:RadioButton ID="optRTF" runat="server" GroupName="grpOutput" Text="optRTF" />
        <asp:Label ID="Label11" runat="server" />
        <asp:ImageButton ID="ImgPC" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="ImgPC" ToolTip="ImgPC" />
        <asp:TextBox ID="txtInvoicePathPC" runat="server" />
        <asp:ImageButton ID="imgInvNumber" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgInvNumber" ToolTip="imgInvNumber" />
        <asp:TextBox ID="txtInvoicePathMAC" runat="server" />
        <asp:Label ID="Label13" runat="server" />
    </form>
</body>
</html>
