<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="InvoiceDetail.aspx.vb" Inherits="ElriTec.InvoiceDetail" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Invoice</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>Invoice <b><asp:Label ID="invoicenoLbl" runat="server" /></b></div>
        <div><asp:LinkButton ID="lnkSave" runat="server" Text="Save" /></div>
        <div><asp:LinkButton ID="LnkDel" runat="server" Text="Delete" OnClientClick="if (document.getElementById('hdnDelInvoice').value == '0') { ShowSecurityMessage('delete_invoice', 'Projects'); return false; } return confirm('Delete this invoice?');" /></div>
        <div><asp:LinkButton ID="lnklist" runat="server" Text="List" /></div>
        <div><asp:LinkButton ID="A2" runat="server" Text="Find" /></div>
        <div>Invoice number <asp:TextBox ID="invoicenoTxt" runat="server" /></div>
        <div>Date <asp:TextBox ID="inviceDatetxt" runat="server" /></div>
        <div>Terms (days) <asp:TextBox ID="invoiceTerm" runat="server" /></div>
        <div><asp:Label ID="Label1" runat="server" Text="Project" /></div>
        <div><asp:LinkButton ID="projectnoLnk" runat="server" Text="Project" /></div>
        <div>Project number <asp:TextBox ID="projectnoTxt" runat="server" /></div>
        <div>Project name <asp:TextBox ID="projectname" runat="server" /></div>
        <div>Remit by <asp:TextBox ID="remitdateTxt" runat="server" /></div>
        <div><asp:LinkButton ID="clinetLnl" runat="server" Text="Client" /></div>
        <div>Client name <asp:TextBox ID="cleintTxt" runat="server" /></div>
        <div>Outstanding (days) <asp:TextBox ID="outstandingforTxt" runat="server" /></div>
        <div><asp:Label ID="Label2" runat="server" Text="Invoice" /></div>
        <div>Invoice method <asp:TextBox ID="invoicemethodTxt" runat="server" /></div>
        <div>Title <asp:TextBox ID="txtTitle" runat="server" /></div>
        <div>Message <asp:TextBox ID="txtMsg" runat="server" TextMode="MultiLine" Rows="3" Columns="60" /></div>
        <div><asp:CheckBox ID="fullypaidChk" runat="server" Text="Fully paid" /></div>
        <div><asp:CheckBox ID="finalizedChk" runat="server" Text="Finalized" /></div>
        <div><asp:CheckBox ID="exportedChk" runat="server" Text="Exported" /></div>
        <div><asp:LinkButton ID="capfeeChk" runat="server" Text="Cap fees" /></div>
        <div>Cap fees <asp:TextBox ID="capfeeTxt" runat="server" /></div>
        <div>Invoice amount <asp:TextBox ID="invoiceamountTxt" runat="server" /></div>
        <div>Payments to retainer <asp:TextBox ID="paymenttoretainerTxt" runat="server" /></div>
        <div><asp:LinkButton ID="nocapfeeLnk" runat="server" Text="No-cap fees" /></div>
        <div>No-cap fees <asp:TextBox ID="nocapfeeTxt" runat="server" /></div>
        <div>Previous balance <asp:TextBox ID="previousbalanceTxt" runat="server" /></div>
        <div>Payments from retainer <asp:TextBox ID="paymentfromretainerTxt" runat="server" /></div>
        <div><asp:LinkButton ID="reimbursableLnk" runat="server" Text="Reimbursables" /></div>
        <div>Reimbursables <asp:TextBox ID="reimbursableTxt" runat="server" /></div>
        <div>Payments received <asp:TextBox ID="paymentreceivedTxt" runat="server" /></div>
        <div>Retainer refunds <asp:TextBox ID="retainerrefundTxt" runat="server" /></div>
        <div>Reimbursables markup <asp:TextBox ID="reimbursablesmarkupTxt" runat="server" /></div>
        <div>Paid from retainer <asp:TextBox ID="paymentfromretainerTxt1" runat="server" /></div>
        <div>Retainer balance <asp:TextBox ID="retainerbalanceTXt" runat="server" /></div>
        <div>Adjustments <asp:TextBox ID="totaladjustmentTXt" runat="server" /></div>
        <div>Credits <asp:TextBox ID="creditpaymentTxt" runat="server" /></div>
        <div>Interest <asp:TextBox ID="intrestTxt" runat="server" /></div>
        <div>Refunds <asp:TextBox ID="refundamountTxt" runat="server" /></div>
        <div>Tax 1 <asp:TextBox ID="taxamount1Txt" runat="server" /></div>
        <div>Account balance <asp:TextBox ID="accountbalanceTxt" runat="server" /></div>
        <div>Tax 2 <asp:TextBox ID="taxamount2Txt" runat="server" /></div>
        <div>Invoice total <asp:TextBox ID="invoiceamountTxt1" runat="server" /></div>
        <div>File <asp:TextBox ID="filenameTxt" runat="server" /></div>
        <div>Paid <asp:TextBox ID="paidamountTxt" runat="server" /></div>
        <div>Balance due <asp:TextBox ID="balancedueTxt" runat="server" /></div>
        <div>Note <asp:TextBox ID="TextBox4" runat="server" /></div>
        <div><asp:Button ID="transactionBtn" runat="server" Text="Transactions" /></div>
        <div><asp:Button ID="slipsBtn" runat="server" Text="Slips" /></div>
        <div><asp:Button ID="invoicesBtn" runat="server" Text="Preview" /></div>
        <div><asp:Button ID="doneBtn" runat="server" Text="Done" /></div>
        <asp:Panel ID="pnlInvDelMsgbox" runat="server" style="display:none"><asp:Label ID="lblDelMsg" runat="server" />
            <asp:Button ID="pnlInvBtnDelete" runat="server" Text="Delete" OnClientClick="return false;" /><asp:Button ID="pnlInvBtnCancel" runat="server" Text="Cancel" OnClientClick="return false;" /></asp:Panel>
        <asp:HiddenField ID="hdnDelInvoice" runat="server" />
        <asp:HiddenField ID="hdnRequestFrom" runat="server" />
    </form>
</body>
</html>
