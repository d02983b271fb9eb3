<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Preferences.aspx.vb" Inherits="ElriTec.Preference" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences shell: the left menu (groups hidden without the preferences privilege) loads each settings page into
     the frame ifPreference; the page saved last ("Group:Page", restored as sNodeText) opens first. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body onload="fp_PrefRestore()">
    <div id="mainMenu">
        <b id="productName">ElriTec</b> |
        <a href="../Main/Dashboard.aspx" data-page="Home">Home</a> |
        <a href="../Contact/ContactList.aspx?Page=Contact" data-page="Contact">Contacts</a> |
        <a href="../Project/ProjectList.aspx?Page=Project" data-page="Project">Projects</a> |
        <a href="../Cal/CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a> |
        <a href="../TimeExpense/TimeAndExpense.aspx?Page=Time" data-page="Time">Time &amp; Expense</a> |
        <a href="../Billing/Billing.aspx?Page=Billing" data-page="Billing">Billing</a> |
        <a href="../ReportCenter/reports.aspx?Page=Report" data-page="Report">Reports</a> |
        <a href="Preference.aspx?Page=Preference" data-page="Preference" data-folder="Preference">Preferences</a> |
        <a href="../Default.aspx?loginaction=destroy">Log out</a>
    </div>
    <hr />
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlMain" runat="server">
        <asp:Panel ID="pnlLeft" runat="server" style="float:left;width:200px">
            <div id="prefSystem" runat="server"><b>System</b><br /><a href="Company.aspx" target="ifPreference" onclick="fp_PrefNode('Company:Company')">Company</a><br /><a href="SystemDefaults.aspx" target="ifPreference" onclick="fp_PrefNode('Defaults:SystemDefaults')">SystemDefaults</a><br /><a href="SystemFormats.aspx" target="ifPreference" onclick="fp_PrefNode('Formats:SystemFormats')">SystemFormats</a><br /><a href="SystemInvoiceLogos.aspx" target="ifPreference" onclick="fp_PrefNode('Invoice:SystemInvoiceLogos')">SystemInvoiceLogos</a><br /><a href="SystemReportLogos.aspx" target="ifPreference" onclick="fp_PrefNode('Logos:SystemReportLogos')">SystemReportLogos</a><br /><a href="SystemPrintSetUp.aspx" target="ifPreference" onclick="fp_PrefNode('Print:SystemPrintSetUp')">SystemPrintSetUp</a><br /></div>
            <div id="prefImport" runat="server"><b>Import</b><br /><a href="ImportTemplates.aspx" target="ifPreference" onclick="fp_PrefNode('Templates:ImportTemplates')">ImportTemplates</a><br /></div>
            <div id="prefWorkGroups" runat="server"><b>WorkGroups</b><br /><a href="WorkGroupSecurity.aspx" target="ifPreference" onclick="fp_PrefNode('Security:WorkGroupSecurity')">WorkGroupSecurity</a><br /><a href="WorkGroupReports.aspx" target="ifPreference" onclick="fp_PrefNode('Reports:WorkGroupReports')">WorkGroupReports</a><br /></div>
            <div id="prefUsers" runat="server"><b><a href="#" onclick="expandUserLst();return false;">Users</a></b><div id="usrdiv" runat="server"><div id="p1" runat="server"><a href="UsersDetails.aspx" target="ifPreference" onclick="fp_PrefNode('Details:UsersDetails')">UsersDetails</a><br /><a href="UsersHR.aspx" target="ifPreference" onclick="fp_PrefNode('HR:UsersHR')">UsersHR</a><br /><a href="UsersTimeExpense.aspx" target="ifPreference" onclick="fp_PrefNode('Time:UsersTimeExpense')">UsersTimeExpense</a><br /></div><div id="userSecurity" runat="server"><a href="UsersSecurity.aspx" target="ifPreference" onclick="fp_PrefNode('Security:UsersSecurity')">UsersSecurity</a><br /></div><div id="userReports" runat="server"><a href="UsersReports.aspx" target="ifPreference" onclick="fp_PrefNode('Reports:UsersReports')">UsersReports</a><br /></div><a href="UsersOtherOptions.aspx" target="ifPreference" onclick="fp_PrefNode('Other:UsersOtherOptions')">UsersOtherOptions</a><br /><a href="UsersSync.aspx" target="ifPreference" onclick="fp_PrefNode('Sync:UsersSync')">UsersSync</a><br /><a href="UsersDashboards.aspx" target="ifPreference" onclick="fp_PrefNode('Dashboards:UsersDashboards')">UsersDashboards</a><br /><a href="UsersQuickView.aspx" target="ifPreference" onclick="fp_PrefNode('Performance:UsersQuickView')">UsersQuickView</a><br /><div id="userDefaults" runat="server"><a href="UsersDefaults.aspx" target="ifPreference" onclick="fp_PrefNode('Defaults:UsersDefaults')">UsersDefaults</a><br /></div><div id="userFormat" runat="server"><a href="UsersFormats.aspx" target="ifPreference" onclick="fp_PrefNode('Formats:UsersFormats')">UsersFormats</a><br /></div></div></div>
            <div id="prefContacts" runat="server"><b>Contacts</b><br /><a href="ContactDefaults.aspx" target="ifPreference" onclick="fp_PrefNode('Defaults:ContactDefaults')">ContactDefaults</a><br /><a href="ContactFormats.aspx" target="ifPreference" onclick="fp_PrefNode('Formats:ContactFormats')">ContactFormats</a><br /></div>
            <div id="prefProjects" runat="server"><b>Projects</b><br /><a href="ProjectDefaults.aspx" target="ifPreference" onclick="fp_PrefNode('Defaults:ProjectDefaults')">ProjectDefaults</a><br /><a href="ProjectPhasesJobCodes.aspx?ID=1" target="ifPreference" onclick="fp_PrefNode('Phases:ProjectPhasesJobCodes')">ProjectPhasesJobCodes</a><br /><a href="ProjectTasks.aspx?ID=1" target="ifPreference" onclick="fp_PrefNode('Tasks:ProjectTasks')">ProjectTasks</a><br /><a href="ProjectTeams.aspx" target="ifPreference" onclick="fp_PrefNode('Teams:ProjectTeams')">ProjectTeams</a><br /><a href="ProjectRoles.aspx" target="ifPreference" onclick="fp_PrefNode('Roles:ProjectRoles')">ProjectRoles</a><br /><a href="ProjectMilestones.aspx?ID=1" target="ifPreference" onclick="fp_PrefNode('Milestones:ProjectMilestones')">ProjectMilestones</a><br /><a href="ProjectMiscellaneous.aspx" target="ifPreference" onclick="fp_PrefNode('Miscellaneous:ProjectMiscellaneous')">ProjectMiscellaneous</a><br /><a href="ProjectSubmittals.aspx" target="ifPreference" onclick="fp_PrefNode('Submittals:ProjectSubmittals')">ProjectSubmittals</a><br /></div>
            <div id="prefRFP" runat="server"><b>RFP</b><br /><a href="ProjectSF330.aspx" target="ifPreference" onclick="fp_PrefNode('SF330:ProjectSF330')">ProjectSF330</a><br /></div>
            <div id="prefDocuments" runat="server"><b>Documents</b><br /><a href="DocumentsPaths.aspx" target="ifPreference" onclick="fp_PrefNode('Paths:DocumentsPaths')">DocumentsPaths</a><br /><a href="DocumentsTypes.aspx" target="ifPreference" onclick="fp_PrefNode('Types:DocumentsTypes')">DocumentsTypes</a><br /><a href="PreferencesTempaletesEditor.aspx" target="ifPreference" onclick="fp_PrefNode('Template:DocumentsTemplate')">DocumentsTemplate</a><br /></div>
            <div id="prefBilling" runat="server"><b>Billing</b><br /><a href="frmbillingdefaults.aspx" target="ifPreference" onclick="fp_PrefNode('Defaults:BillingDefaults')">BillingDefaults</a><br /><a href="BillingAccounting.aspx" target="ifPreference" onclick="fp_PrefNode('Accounting:BillingAccounting')">BillingAccounting</a><br /><a href="BillingTax.aspx" target="ifPreference" onclick="fp_PrefNode('Tax:BillingTax')">BillingTax</a><br /><a href="BillingLabels.aspx" target="ifPreference" onclick="fp_PrefNode('Labels:BillingLabels')">BillingLabels</a><br /><a href="BillingIntegration.aspx" target="ifPreference" onclick="fp_PrefNode('Integration:BillingIntegration')">BillingIntegration</a><br /></div>
            <div id="prefReports" runat="server"><b>Reports</b><br /><a href="ReportsCustomReports.aspx" target="ifPreference" onclick="fp_PrefNode('Reports:ReportsCustomReports')">ReportsCustomReports</a><br /><a href="ReportsCustomInvoices.aspx" target="ifPreference" onclick="fp_PrefNode('Invoices:ReportsCustomInvoices')">ReportsCustomInvoices</a><br /></div>
            <div id="prefWebAccess" runat="server"><b>WebAccess</b><br /><a href="WebAccessURLs.aspx" target="ifPreference" onclick="fp_PrefNode('URLs:WebAccessURLs')">WebAccessURLs</a><br /></div>
            <div id="prefUtility" runat="server"><b>Utility</b><br /><a href="Maintenance.aspx" target="ifPreference" onclick="fp_PrefNode('Maintenance:Maintenance')">Maintenance</a><br /><a href="SystemBackup.aspx" target="ifPreference" onclick="fp_PrefNode('Backup:SystemBackup')">SystemBackup</a><br /></div>
            </asp:Panel>
        <asp:Panel ID="pnlContainer" runat="server" style="margin-left:210px">
            <iframe id="ifPreference" name="ifPreference" runat="server" style="width:100%;height:600px;border:0"></iframe>
        </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="pnlBottom" runat="server">
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="window.frames['ifPreference'].print();return false;" />
            <asp:LinkButton ID="lnk_prev" runat="server" Text="Previous" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnk_next" runat="server" Text="Next" OnClientClick="history.forward();return false;" />
        </asp:Panel>
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
