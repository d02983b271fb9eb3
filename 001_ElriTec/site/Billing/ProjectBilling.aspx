<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectBilling.aspx.vb" Inherits="ElriTec.ProjectBilling" %>
<%-- Project "Billing" tab: sub-tabs Summary, Budget, Invoices, Transactions, Options in the frame ifBilling. hdnbillingtab holds
     the five privilege flags in that order ("1&1&0&1&1"); BillingTab (btnsummary, budgetBtn, InvoiceBtn, TransactionBtn, OptionsBtn,
     or Summary/Budget/Invoices/Transactions/Options) names the sub-tab to show. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project billing</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.tabOn { font-weight: bold; text-decoration: underline; }</style>
</head>
<body onload="fp_ProjectBillingInit()">
    <form id="form1" runat="server">
        <div>
            <span id="btnsummary"><a href="#" onclick="return fp_ProjectBillingTab('btnsummary')">Summary</a></span> |
            <span id="budgetBtn"><a href="#" onclick="return fp_ProjectBillingTab('budgetBtn')">Budget</a></span> |
            <span id="InvoiceBtn"><a href="#" onclick="return fp_ProjectBillingTab('InvoiceBtn')">Invoices</a></span> |
            <span id="TransactionBtn"><a href="#" onclick="return fp_ProjectBillingTab('TransactionBtn')">Transactions</a></span> |
            <span id="OptionsBtn"><a href="#" onclick="return fp_ProjectBillingTab('OptionsBtn')">Options</a></span>
        </div>
        <iframe id="ifBilling" name="ifBilling" style="width:100%;height:650px;border:0"></iframe>
        <asp:HiddenField ID="hdnbillingtab" runat="server" />
    </form>
</body>
</html>
