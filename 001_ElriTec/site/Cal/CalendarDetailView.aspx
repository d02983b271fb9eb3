<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="CalendarDetailView.aspx.vb" Inherits="ElriTec.CalendarDetailView" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Calendar</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body id="Body1" runat="server">
    <form id="EventDetailsNextPrevious" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:HiddenField ID="otherfilters" runat="server" />
        <asp:HiddenField ID="advancedfilters" runat="server" />
        <asp:HiddenField ID="postback" runat="server" />
        <asp:HiddenField ID="hdnSelectedTab" runat="server" />
        <asp:HiddenField ID="hdnEventId" runat="server" />
        <asp:HiddenField ID="hdnRepeating" runat="server" />
        <asp:HiddenField ID="hdnEventType" runat="server" />
        <div id="mainMenu">
            <a href="../Main/Dashboard.aspx">Home</a> |
            <a href="../Contact/ContactList.aspx?Page=Contact">Contacts</a> |
            <a href="../Project/ProjectList.aspx?Page=Project">Projects</a> |
            <a href="CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a>
        </div>
        <asp:Panel ID="pnlMain" runat="server">
            <asp:LinkButton ID="LnkNew" runat="server" Text="New" OnClientClick="fp_CalNew(); return false;" /> |
            <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" /> |
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="window.print(); return false;" /> |
            <asp:LinkButton ID="lnkMyList" runat="server" Text="My list" OnClientClick="location.href='EventList.aspx?Page=Calendar&amp;List=MyList'; return false;" /> |
            <asp:LinkButton ID="LinkButton3" runat="server" Text="List" OnClientClick="location.href='EventList.aspx?Page=Calendar'; return false;" /> |
            <asp:LinkButton ID="LinkButton5" runat="server" Text="&lt; Previous" OnClientClick="fp_CalNavigate('P'); return false;" />
            <asp:Label ID="lblcurrent" runat="server" />
            <asp:LinkButton ID="LinkButton6" runat="server" Text="Next &gt;" OnClientClick="fp_CalNavigate('N'); return false;" />
        </asp:Panel>
        <asp:Panel ID="pnlTabBox" runat="server">
            <asp:Panel ID="Tabs" runat="server">
                <asp:Panel ID="Calendar" runat="server" CssClass="tab"><a href="#" onclick="fp_CalTab('Calendar'); return false;">Calendar</a></asp:Panel>
                <asp:Panel ID="EventDetails" runat="server" CssClass="tab"><a href="#" onclick="fp_CalTab('EventDetails'); return false;">Event details</a></asp:Panel>
                <asp:Panel ID="CalendarFilter" runat="server" CssClass="tab"><a href="#" onclick="fp_CalTab('CalendarFilter'); return false;">Filter</a></asp:Panel>
            </asp:Panel>
        </asp:Panel>
        <iframe id="ifCalendar" name="ifCalendar" style="width:100%;height:760px;border:0"></iframe>
        <asp:Panel ID="panel_details" runat="server" style="display:none;position:fixed;top:30%;left:30%;background:#fff;border:1px solid #888;padding:10px;z-index:100">
            <asp:Label ID="lblTextDesc" runat="server" Text="Delete this event only, or the whole series?" /><br />
            <asp:Button ID="cmdPnlDeleteCurrentEvent" runat="server" Text="This event" />
            <asp:Button ID="cmdPnlDeletewholeSeries" runat="server" Text="Whole series" />
            <asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" OnClientClick="document.getElementById('panel_details').style.display='none'; return false;" />
        </asp:Panel>
        <asp:Label ID="lblresult" runat="server" />
        <asp:HiddenField ID="hdncurrentID" runat="server" />
        <asp:HiddenField ID="hdnIDcollection" runat="server" />
        <asp:HiddenField ID="hdnflagcollection" runat="server" />
        <asp:HiddenField ID="hdnuserid" runat="server" />
        <asp:HiddenField ID="hdndeleteEventothers" runat="server" />
        <asp:HiddenField ID="hdndeleteEvent" runat="server" />
        <asp:HiddenField ID="hdnEditEvent" runat="server" />
        <asp:HiddenField ID="hdnEditEventOthers" runat="server" />
    </form>
</body>
</html>
