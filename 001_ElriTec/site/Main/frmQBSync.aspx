<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmQBSync.aspx.vb" Inherits="ElriTec.frmQBSync" %>
<%-- QuickBooks sync launcher: the page records the user as the sync user (AOSTABLE / settings AOQB_SYNC USER_ID) and
     hands the connection to the desktop QuickBooks sync utility (hdnConnection); each link names what to send or get. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - QuickBooks Sync</title>
</head>
<body>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <form id="form1" runat="server">
        <asp:Label ID="lblSmartMatch" runat="server" Text="Send to QuickBooks" />
        <ul>
            <li><asp:LinkButton ID="lnkEmpSend" runat="server" OnClientClick="return fp_QBSync(this);">Employees</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkVendSet" runat="server" OnClientClick="return fp_QBSync(this);">Vendors</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkClientsSend" runat="server" OnClientClick="return fp_QBSync(this);">Clients</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkProjectsSend" runat="server" OnClientClick="return fp_QBSync(this);">Projects</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkJobCodesSend" runat="server" OnClientClick="return fp_QBSync(this);">Job codes</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkAccountCodesSend" runat="server" OnClientClick="return fp_QBSync(this);">Account codes</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkTimeEntriesSend" runat="server" OnClientClick="return fp_QBSync(this);">Time entries</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkInvoicesSend" runat="server" OnClientClick="return fp_QBSync(this);">Invoices</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkPaymentSend" runat="server" OnClientClick="return fp_QBSync(this);">Payments</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkSendAll" runat="server" OnClientClick="return fp_QBSync(this);">Send all</asp:LinkButton></li>
        </ul>
        <asp:Label ID="lblSyncSet" runat="server" Text="Get from QuickBooks" />
        <ul>
            <li><asp:LinkButton ID="lnkEmpGet" runat="server" OnClientClick="return fp_QBSync(this);">Employees</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkVendGet" runat="server" OnClientClick="return fp_QBSync(this);">Vendors</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkClientsGet" runat="server" OnClientClick="return fp_QBSync(this);">Clients</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkProjectsGet" runat="server" OnClientClick="return fp_QBSync(this);">Projects</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkJobCodesGet" runat="server" OnClientClick="return fp_QBSync(this);">Job codes</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkAccountCodesGet" runat="server" OnClientClick="return fp_QBSync(this);">Account codes</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkTimeEntriesGet" runat="server" OnClientClick="return fp_QBSync(this);">Time entries</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkExpenseEntriesGet" runat="server" OnClientClick="return fp_QBSync(this);">Expense entries</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkInvoicesGet" runat="server" OnClientClick="return fp_QBSync(this);">Invoices</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkPaymentGet" runat="server" OnClientClick="return fp_QBSync(this);">Payments</asp:LinkButton></li>
            <li><asp:LinkButton ID="lnkGetAll" runat="server" OnClientClick="return fp_QBSync(this);">Get all</asp:LinkButton></li>
        </ul>
        <a id="lnkGethelp" runat="server" href="#" onclick="return fp_QBSync(this);">Help</a>
        <asp:HiddenField ID="hdnConnection" runat="server" />
    </form>
</body>
</html>
