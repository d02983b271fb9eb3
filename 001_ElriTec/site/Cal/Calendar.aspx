<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Calendar.aspx.vb" Inherits="ElriTec.Calendar" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Calendar</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">
        #calendar table { border-collapse: collapse; width: 100%; table-layout: fixed; }
        #calendar td, #calendar th { border: 1px solid #bbb; vertical-align: top; padding: 2px; }
        #calendar td { height: 80px; }
        #calendar .ev { display: block; background: #def; margin: 1px 0; cursor: pointer; font-size: 0.9em; overflow: hidden; }
        #calendar .other { color: #999; }
        .dlg { display: none; position: fixed; top: 15%; left: 25%; background: #fff; border: 1px solid #888; padding: 10px; z-index: 100; }
    </style>
</head>
<body id="Body1" runat="server">
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:HiddenField ID="otherfilters" runat="server" />
        <asp:HiddenField ID="advancedfilters" runat="server" />
        <asp:HiddenField ID="HIDDENdvUsers" runat="server" />
        <asp:HiddenField ID="HIDDENdvContacts" runat="server" />
        <asp:HiddenField ID="HIDDENdvStatus" runat="server" />
        <asp:HiddenField ID="postback" runat="server" />
        <asp:Panel ID="pnlMain" runat="server">
            <asp:CheckBox ID="chkShowWeekends" runat="server" Text="Show weekends" Checked="true" onclick="fp_CalRender();" />
            Go to date: <asp:TextBox ID="txtGotoDate" runat="server" Columns="10" />
            <input type="button" value="Go" onclick="fp_CalGoto();" />
            <asp:Panel ID="pnlFilters" runat="server">
                <table><tr>
                <td><asp:Panel ID="pnlCBSEvents" runat="server"><b>Types</b>
                    <asp:CheckBoxList ID="chk_events" runat="server" />
                    <asp:Panel ID="Panel5" runat="server"><asp:LinkButton ID="lnkApplyEvents" runat="server" Text="Apply" /> <asp:LinkButton ID="lnkClearEvents" runat="server" Text="Clear" /></asp:Panel>
                </asp:Panel></td>
                <td><asp:Panel ID="pblCBSProject" runat="server"><b>Projects</b>
                    <asp:CheckBoxList ID="chk_projecttype" runat="server" />
                    <asp:Panel ID="Panel1" runat="server"><asp:LinkButton ID="lnkApplyProject" runat="server" Text="Apply" /> <asp:LinkButton ID="lnkClearProject" runat="server" Text="Clear" /></asp:Panel>
                </asp:Panel></td>
                <td><asp:Panel ID="pnlCBSUsers" runat="server"><b>Users</b>
                    <asp:CheckBoxList ID="chkUsers" runat="server" />
                    <asp:Panel ID="Panel2" runat="server"><asp:LinkButton ID="lnkApplyUsers" runat="server" Text="Apply" /> <asp:LinkButton ID="lnkClearUsers" runat="server" Text="Clear" /></asp:Panel>
                </asp:Panel></td>
                <td><asp:Panel ID="pnlCBSContacts" runat="server"><b>Contacts</b>
                    <asp:CheckBoxList ID="chkContacts" runat="server" />
                    <asp:Panel ID="Panel3" runat="server"><asp:LinkButton ID="lnkApplyContacts" runat="server" Text="Apply" /> <asp:LinkButton ID="lnkClearContacts" runat="server" Text="Clear" /></asp:Panel>
                </asp:Panel></td>
                <td><asp:Panel ID="pnlCBSStatus" runat="server"><b>Project status</b>
                    <asp:CheckBoxList ID="chkStatus" runat="server" />
                    <asp:Panel ID="Panel4" runat="server"><asp:LinkButton ID="lnkApplyStatus" runat="server" Text="Apply" /> <asp:LinkButton ID="lnkClearStatus" runat="server" Text="Clear" /></asp:Panel>
                </asp:Panel></td>
                </tr></table>
            </asp:Panel>
        </asp:Panel>
        <div id="calendar" runat="server"></div>
        <div id="updatedialog" class="dlg">
            <b>Edit event</b> <span id="eventattendees"></span>
            <table>
                <tr><td>Title</td><td><input type="text" id="eventName" /></td></tr>
                <tr><td>Description</td><td><textarea id="eventDesc" rows="3" cols="40"></textarea></td></tr>
                <tr id="Tr2" runat="server"><td id="Td2" runat="server">Project / type</td><td>
                    <asp:DropDownList ID="DDprojectupdate" runat="server" /> <asp:DropDownList ID="DDtypeupdate" runat="server" /></td></tr>
                <tr><td>Start</td><td><input type="date" id="eventStart" /> <input type="time" id="eventStartTime" /></td></tr>
                <tr><td>End</td><td><input type="date" id="eventEnd" /> <input type="time" id="eventEndTime" /></td></tr>
                <tr><td>All day</td><td><input type="checkbox" id="eventAllDay" /></td></tr>
            </table>
            <input type="hidden" id="eventId" />
            <input type="button" value="Save" onclick="fp_CalUpdate();" />
            <input type="button" value="Details" onclick="fp_CalOpenDetails();" />
            <input type="button" value="Delete" onclick="fp_CalDelete('1');" />
            <input type="button" value="Delete series" id="btnDeleteSeries" onclick="fp_CalDelete('2');" />
            <input type="button" value="Close" onclick="fp_CalCloseDialogs();" />
        </div>
        <div id="addDialog" runat="server" class="dlg">
            <b>New event</b>
            <table id="Table1" runat="server">
                <tr><td>Title</td><td><input type="text" id="addEventName" /></td></tr>
                <tr><td>Description</td><td><textarea id="addEventDesc" rows="3" cols="40"></textarea></td></tr>
                <tr id="Tr1" runat="server"><td id="Td1" runat="server">Project / type</td><td>
                    <asp:DropDownList ID="DDProjectID" runat="server" /> <asp:DropDownList ID="DDType" runat="server" /></td></tr>
                <tr><td>Start</td><td><input type="date" id="addEventStart" /> <input type="time" id="addEventStartTime" /></td></tr>
                <tr><td>End</td><td><input type="date" id="addEventEnd" /> <input type="time" id="addEventEndTime" /></td></tr>
                <tr><td>All day</td><td><input type="checkbox" id="addEventAllDay" /></td></tr>
            </table>
            <input type="button" value="Add" onclick="fp_CalAdd();" />
            <input type="button" value="Cancel" onclick="fp_CalCloseDialogs();" />
        </div>
        <div id="jsonDiv" runat="server"></div>
        <input type="hidden" id="hdClient" runat="server" />
        <asp:HiddenField ID="userid" runat="server" />
        <asp:HiddenField ID="ol_client_id" runat="server" />
        <asp:HiddenField ID="HiddenField1" runat="server" />
        <asp:HiddenField ID="HiddenUserid_current" runat="server" />
        <asp:HiddenField ID="HiddenSecuritybits" runat="server" />
        <asp:HiddenField ID="HiddenLastView" runat="server" />
        <asp:HiddenField ID="HiddenStartDate" runat="server" />
        <asp:HiddenField ID="HiddenStartDateUpdate" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server">
            <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
            <asp:HiddenField ID="CrGroupSeperator" runat="server" />
            <asp:HiddenField ID="crTestValue" runat="server" />
            <asp:HiddenField ID="CrSymbol" runat="server" />
            <asp:HiddenField ID="AODateFormat" runat="server" />
        </asp:Panel>
        <asp:HiddenField ID="hdnStartofWeek" runat="server" />
    </form>
</body>
</html>
