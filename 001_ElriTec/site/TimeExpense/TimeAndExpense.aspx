<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TimeAndExpense.aspx.vb" Inherits="ElriTec.TimeAndExpense" %>
<%-- Time & Expense container: the tabs Time (Time1.aspx), Expense, TEDetail and TEFilter open in the frame iframeTE;
     pagename names the tab to show, TEID the slip that TEDetail opens. Duplicate and Delete act on the slip TEDetail
     last showed (Session "_timeExpObj"). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>ElriTec - Time &amp; Expense</title>
    <style type="text/css">.tabOn { font-weight: bold; text-decoration: underline; }</style>
</head>
<body onload="fp_TEInit()">
    <script type="text/javascript" src="../Masterpage.js"></script>
    <div id="mainMenu">
        <b id="productName">ElriTec</b> |
        <a href="../Main/Dashboard.aspx" data-page="Home">Home</a> |
        <a href="../Contact/ContactList.aspx?Page=Contact" data-page="Contact">Contacts</a> |
        <a href="../Project/ProjectList.aspx?Page=Project" data-page="Project">Projects</a> |
        <a href="../Cal/CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a> |
        <a href="TimeAndExpense.aspx?Page=Time" data-page="Time" data-folder="TimeExpense">Time &amp; Expense</a> |
        <a href="../Billing/Billing.aspx?Page=Billing" data-page="Billing">Billing</a> |
        <a href="../ReportCenter/reports.aspx?Page=Report" data-page="Report">Reports</a> |
        <a href="../Preference/Preference.aspx?Page=Preference" data-page="Preference">Preferences</a> |
        <a href="../Default.aspx?loginaction=destroy">Log out</a>
    </div>
    <hr />
    <form id="form1" runat="server">
        <asp:Panel ID="pnlMain" runat="server">
            <asp:Panel ID="divUpdateGroup" runat="server" style="display:inline">
                <asp:LinkButton ID="Linkduplicate" runat="server" Text="Duplicate" /> |
                <asp:LinkButton ID="lnkdelete" runat="server" Text="Delete" OnClientClick="return confirm('Delete this slip?');" /> |
            </asp:Panel>
            <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="List" OnClientClick="location.href='TEList.aspx?Page=Time';return false;" /> |
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="location.href='../Search/TimeSearch.aspx?Page=Time';return false;" /> |
            <asp:LinkButton ID="lnkrefind" runat="server" Text="Refind" OnClientClick="location.href='../Search/TimeSearch.aspx?Page=Time';return false;" /> |
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="window.frames['iframeTE'].__doPostBack('RunReport','');return false;" />
        </asp:Panel>
        <asp:Panel ID="pnlTabBox" runat="server">
            <asp:Panel ID="Time" runat="server" style="display:inline"><a href="#" onclick="return fp_TETab('Time')">Time</a></asp:Panel> |
            <asp:Panel ID="Expense" runat="server" style="display:inline"><a href="#" onclick="return fp_TETab('Expense')">Expense</a></asp:Panel> |
            <asp:Panel ID="TEDetail" runat="server" style="display:inline"><a href="#" onclick="return fp_TETab('TEDetail')">Time &amp; Charges</a></asp:Panel> |
            <asp:Panel ID="TEFilter" runat="server" style="display:inline"><a href="#" onclick="return fp_TETab('TEFilter')">Filter</a></asp:Panel>
        </asp:Panel>
        <asp:HiddenField ID="TEID" runat="server" />
        <asp:Panel ID="panel_details" runat="server">
            <iframe id="iframeTE" runat="server" name="iframeTE" style="width:100%;height:700px;border:0"></iframe>
        </asp:Panel>
        <asp:HiddenField ID="hdnsec" runat="server" />
        <asp:HiddenField ID="pagename" runat="server" />
        <asp:HiddenField ID="hdnloginusrid" runat="server" />
        <asp:HiddenField ID="hdnsource" runat="server" />
        <asp:HiddenField ID="projctnamedisplayFormat" runat="server" />
        <asp:HiddenField ID="hdnFlavour" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
