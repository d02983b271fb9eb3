<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectBillingInvoicesetting.aspx.vb" Inherits="ElriTec.ProjectBillingInvoicesetting" %>
<%-- Invoice layout settings: summarize by, time slips (show hours, rate), expense slips (quantity and rate). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Invoice settings</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <div><asp:Label ID="lbl" runat="server" Text="Summarize by" />
            <asp:DropDownList ID="invoicesummarizebyLst" runat="server"><asp:ListItem Value="0" Text="Project" /><asp:ListItem Value="1" Text="Phase" /><asp:ListItem Value="2" Text="Job code" /></asp:DropDownList></div>
        <div><asp:Label ID="Label1" runat="server" Text="Time" /> <asp:CheckBox ID="invoicetimeslipChk" runat="server" Text="Invoice time slips" />
            <asp:DropDownList ID="nvoicetimeslipLst" runat="server"><asp:ListItem Value="0" Text="Detail" /><asp:ListItem Value="1" Text="Summary" /></asp:DropDownList>
            <asp:CheckBox ID="showhoursChk" runat="server" Text="Show hours" /> <asp:CheckBox ID="showrateChk" runat="server" Text="Show rate" /></div>
        <div><asp:Label ID="Label2" runat="server" Text="Expenses" /> <asp:CheckBox ID="invoiceexpenceChk" runat="server" Text="Invoice expense slips" />
            <asp:DropDownList ID="invoiceexpenceLst" runat="server"><asp:ListItem Value="0" Text="Detail" /><asp:ListItem Value="1" Text="Summary" /></asp:DropDownList>
            <asp:CheckBox ID="showquntyrateChk" runat="server" Text="Show quantity and rate" /></div>
    </form>
</body>
</html>
