<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Billing.aspx.vb" Inherits="ElriTec.Billing" %>
<%-- Billing container: the tabs Projects, Outstanding, History and Drafts open in the frame ifBilling; hdnSelTab names the tab. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>ElriTec - Billing</title>
    <style type="text/css">.tabOn { font-weight: bold; text-decoration: underline; }</style>
</head>
<body onload="fp_BillingTab(document.getElementById('hdnSelTab').value)">
    <script type="text/javascript" src="../Masterpage.js"></script>
    <div id="mainMenu">
        <b id="productName">ElriTec</b> |
        <a href="../Main/Dashboard.aspx" data-page="Home">Home</a> |
        <a href="../Contact/ContactList.aspx?Page=Contact" data-page="Contact">Contacts</a> |
        <a href="../Project/ProjectList.aspx?Page=Project" data-page="Project">Projects</a> |
        <a href="../Cal/CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a> |
        <a href="../TimeExpense/TimeAndExpense.aspx?Page=Time" data-page="Time">Time &amp; Expense</a> |
        <a href="Billing.aspx?Page=Billing" data-page="Billing" data-folder="Billing">Billing</a> |
        <a href="../ReportCenter/reports.aspx?Page=Report" data-page="Report">Reports</a> |
        <a href="../Preference/Preference.aspx?Page=Preference" data-page="Preference">Preferences</a> |
        <a href="../Default.aspx?loginaction=destroy">Log out</a>
    </div>
    <hr />
    <form id="form1" runat="server">
        <div>
            <span id="projectsTab"><a href="#" onclick="return fp_BillingTab('projectsTab')">Projects</a></span> |
            <span id="Outstanding"><a href="#" onclick="return fp_BillingTab('Outstanding')">Outstanding</a></span> |
            <span id="History"><a href="#" onclick="return fp_BillingTab('History')">History</a></span> |
            <span id="Drafts"><a href="#" onclick="return fp_BillingTab('Drafts')">Drafts</a></span> |
            <a href="../ListForms/InvoiceList.aspx?Page=Billing">Invoice list</a> |
            <a href="../Search/BillingSearch.aspx?Page=Billing">Find</a>
        </div>
        <iframe id="ifBilling" name="ifBilling" style="width:100%;height:700px;border:0"></iframe>
        <asp:HiddenField ID="hdnSelTab" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
