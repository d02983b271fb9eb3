<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="EventList.aspx.vb" Inherits="ElriTec.EventList" %>
<!DOCTYPE html>
<html>
<head>
    <title>Events</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } .dlg { display: none; position: fixed; top: 30%; left: 30%; background: #fff; border: 1px solid #888; padding: 10px; z-index: 100; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="mainMenu">
            <a href="../Main/Dashboard.aspx">Home</a> |
            <a href="../Contact/ContactList.aspx?Page=Contact">Contacts</a> |
            <a href="../Project/ProjectList.aspx?Page=Project">Projects</a> |
            <a href="CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a>
        </div>
        <div>
            <asp:TextBox ID="txtFind" runat="server" />
            <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
            <asp:LinkButton ID="lnkCreateEvent" runat="server" Text="New" OnClientClick="location.href='CalendarDetailView.aspx?Page=Calendar&amp;SelectedTab=EventDetails'; return false;" /> |
            <asp:LinkButton ID="LnkBtnCalendarView" runat="server" Text="Calendar" OnClientClick="location.href='CalendarDetailView.aspx?Page=Calendar&amp;SelectedTab=Calendar'; return false;" /> |
            <asp:LinkButton ID="lnkMyList" runat="server" Text="My list" OnClientClick="location.href='EventList.aspx?Page=Calendar&amp;List=MyList'; return false;" /> |
            <asp:LinkButton ID="lnkList" runat="server" Text="All" OnClientClick="location.href='EventList.aspx?Page=Calendar'; return false;" /> |
            <asp:LinkButton ID="LinkButton5" runat="server" Text="Find" OnClientClick="location.href='../Search/CalendarEventSearch.aspx?Page=Calendar'; return false;" /> |
            <asp:LinkButton ID="LinkButton6" runat="server" Text="Filter" OnClientClick="location.href='CalendarDetailView.aspx?Page=Calendar&amp;SelectedTab=CalendarFilter'; return false;" /> |
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
            <asp:LinkButton ID="lnkPrintEventlist" runat="server" Text="Print list" />
        </div>
        <asp:DataGrid ID="gridEventList" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="25" AllowSorting="True">
            <Columns>
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="cmd_copyitem" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" CommandArgument="SelectRow" />
                        <asp:HiddenField ID="hdnEventId" runat="server" Value='<%# Eval("event_id") %>' />
                        <asp:HiddenField ID="hdnFlagRptId" runat="server" Value='<%# Eval("event_recurrence_id").ToString() %>' />
                        <asp:HiddenField ID="hdncreatedbyid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="start_dateTime" HeaderText="Date" SortExpression="start_dateTime" DataFormatString="{0:g}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="name" HeaderText="Event" SortExpression="name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="event_type" HeaderText="Type" SortExpression="event_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_eventstatus" HeaderText="Status" SortExpression="clc_eventstatus" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="duration" HeaderText="Hours" SortExpression="duration" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_project_number" HeaderText="Project #" SortExpression="clc_project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_project_name" HeaderText="Project" SortExpression="clc_project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_assigned_user" HeaderText="User" SortExpression="clc_assigned_user" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_assigned_contact" HeaderText="Contact" SortExpression="clc_assigned_contact" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="imgDuplicateButton" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Copy" ToolTip="Copy" />
                        <asp:ImageButton ID="imgDeleteButton" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" CommandArgument="DeleteRow" OnClientClick="return false;" />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <div id="panel_details" class="dlg">
            <asp:Label ID="lblTextDesc" runat="server" Text="Delete this event only, or the whole series?" /><br />
            <asp:Button ID="cmdPnlDeleteCurrentEvent" runat="server" Text="This event" />
            <asp:Button ID="cmdPnlDeletewholeSeries" runat="server" Text="Whole series" />
            <asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" OnClientClick="document.getElementById('panel_details').style.display='none'; return false;" />
        </div>
        <asp:HiddenField ID="hiddenEventID" runat="server" />
        <asp:HiddenField ID="hiddenEventRecurrenceID" runat="server" />
        <asp:HiddenField ID="hdndeleteEvent" runat="server" />
        <asp:HiddenField ID="hdndeleteEventothers" runat="server" />
    </form>
</body>
</html>
