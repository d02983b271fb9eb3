<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="EventDetails.aspx.vb" Inherits="ElriTec.EventDetails" %>
<!DOCTYPE html>
<html>
<head>
    <title>Event details</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } .dlg { display: none; position: fixed; top: 20%; left: 25%; background: #fff; border: 1px solid #888; padding: 10px; z-index: 100; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="PnlMainPanel" runat="server">
            <asp:Label ID="lblAppointment" runat="server" Font-Bold="true" />
            <asp:Panel ID="pnlactionstrip" runat="server">
                <asp:ImageButton ID="ImageBtnSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" />
                <asp:LinkButton ID="lnkSave" runat="server" Text="Save" OnClientClick="skipWarning = true;" />
            </asp:Panel>
            <asp:Panel ID="PnlContainer" runat="server">
                <table>
                    <tr><td><asp:HyperLink ID="lblProjectID" runat="server" Text="Project" /></td>
                        <td><asp:DropDownList ID="DDProjectID" runat="server" AutoPostBack="true" />
                            <asp:DropDownList ID="ddProjectName" runat="server" AutoPostBack="true" /></td></tr>
                    <tr><td><asp:Label ID="lblEventID" runat="server" Text="Title" /></td>
                        <td><asp:TextBox ID="txtEventID" runat="server" Columns="40" /></td></tr>
                    <tr><td><asp:Label ID="lblType" runat="server" Text="Type" /></td>
                        <td><asp:DropDownList ID="DDType" runat="server" AutoPostBack="true" />
                            <asp:Image ID="imgconflict" runat="server" Visible="false" AlternateText="conflict" />
                            <asp:CheckBox ID="chkstatus" runat="server" /> <span id="lnkStatus" style="display:none"></span>
                            <asp:LinkButton ID="lnkViewSubmittal" runat="server" style="display:none" /></td></tr>
                    <tr><td><asp:Label ID="lblDate" runat="server" Text="Date" /></td>
                        <td><asp:TextBox ID="txtDate" runat="server" Columns="10" />
                            <asp:LinkButton ID="LnkRepeatEvent" runat="server" Text="Repeat..." />
                            <asp:CheckBox ID="chkOutlook" runat="server" Text="Outlook" AutoPostBack="true" /></td></tr>
                    <tr><td><asp:Label ID="lblStart" runat="server" Text="Start" /></td>
                        <td><asp:TextBox ID="txtStartTime" runat="server" Columns="8" onchange="fp_EventHours();" />
                            <asp:Label ID="lblEnd" runat="server" Text="End" /> <asp:TextBox ID="txtEndTime" runat="server" Columns="8" onchange="fp_EventHours();" />
                            <asp:CheckBox ID="ChkAllDay" runat="server" Text="All day" AutoPostBack="true" />
                            <asp:Label ID="lblHrs" runat="server" Text="Hours" /> <asp:TextBox ID="txtHrs" runat="server" Columns="5" /></td></tr>
                    <tr><td><asp:Label ID="lblNotes" runat="server" Text="Notes" /></td>
                        <td><asp:TextBox ID="txtDescription" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
                </table>
            </asp:Panel>
            <asp:Panel ID="panelDocContainer" runat="server">
                <b>Documents</b> <asp:LinkButton ID="lnkAssignDoc" runat="server" Text="Assign document" />
                <asp:DataGrid ID="grid_Documents" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:BoundColumn DataField="event_document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundColumn DataField="document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundColumn DataField="file_unc_path" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:TemplateColumn>
                            <ItemTemplate><asp:ImageButton ID="lnkEditDoc" runat="server" ImageUrl='<%# Eval("clc_file_type_icon") %>' AlternateText="Open" CommandName="cmdOpenDoc" /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:BoundColumn DataField="Title" HeaderText="Title" />
                        <asp:BoundColumn DataField="Description" HeaderText="Description" />
                        <asp:BoundColumn DataField="Date" HeaderText="Date" DataFormatString="{0:d}" />
                        <asp:BoundColumn DataField="clc_file_type" HeaderText="Type" />
                        <asp:BoundColumn DataField="clc_project_number" HeaderText="Project" />
                        <asp:TemplateColumn>
                            <ItemTemplate><asp:ImageButton ID="cmd_deleteDoc" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Remove" CommandName="Delete" /></ItemTemplate>
                        </asp:TemplateColumn>
                    </Columns>
                </asp:DataGrid>
            </asp:Panel>
            <asp:Panel ID="PnlContainer2" runat="server">
                <asp:Panel ID="Panel1" runat="server"><b>Attendees</b>
                    <asp:LinkButton ID="LnkAssignOthersC" runat="server" Text="Assign others" /></asp:Panel>
                <asp:DataGrid ID="gridEventAttendee" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:BoundColumn DataField="event_attendee_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:TemplateColumn HeaderText="Name">
                            <ItemTemplate>
                                <asp:TextBox ID="txtclc_user_name" runat="server" ReadOnly="true" Text='<%# Eval("clc_user_name") %>' />
                                <asp:HiddenField ID="hndconflict" runat="server" Value='<%# Eval("clc_event_conflict").ToString() %>' />
                                <asp:Image ID="imgconflictdate" runat="server" AlternateText="conflict" ToolTip="This attendee has another event at this time" />
                            </ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:TemplateColumn HeaderText="Note">
                            <ItemTemplate><asp:TextBox ID="txtdescription" runat="server" Text='<%# Eval("description") %>' /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:TemplateColumn>
                            <ItemTemplate><asp:LinkButton ID="lnkUpdate" runat="server" Text="Save note" CommandName="Update" /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:TemplateColumn>
                            <ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" CommandName="Delete" /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:BoundColumn DataField="IDType" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundColumn DataField="linkContact" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    </Columns>
                </asp:DataGrid>
            </asp:Panel>
            <asp:Panel ID="PnlContainer3" runat="server">
                <asp:Panel ID="Panel2" runat="server"><b>Project team</b>
                    <asp:LinkButton ID="LnkAssignTeam" runat="server" Text="Assign" />
                    <asp:ImageButton ID="btnDeleteAttendeeTeam" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Remove team attendees" OnClientClick="return confirm('Remove all team members from the attendees?');" />
                    <asp:LinkButton ID="LnkCreateSlip" runat="server" Text="Create slips" /></asp:Panel>
                <asp:DataGrid ID="gridteam_projects" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:BoundColumn DataField="user_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:TemplateColumn>
                            <ItemTemplate><asp:CheckBox ID="chkAssignTeam" runat="server" /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:TemplateColumn HeaderText="Member">
                            <ItemTemplate><asp:TextBox ID="txtuser_logon" runat="server" ReadOnly="true" Text='<%# Eval("user_logon") %>' /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:BoundColumn DataField="member_role" HeaderText="Role" />
                        <asp:BoundColumn DataField="ID" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundColumn DataField="contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundColumn DataField="EAID" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    </Columns>
                </asp:DataGrid>
            </asp:Panel>
            <asp:Panel ID="PnlContainer4" runat="server">
                <asp:Panel ID="Panel3" runat="server"><b>Project contacts</b>
                    <asp:LinkButton ID="LnkAssignProjectContact" runat="server" Text="Assign" />
                    <asp:ImageButton ID="btnDeleteAttendeeContact" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Remove contact attendees" OnClientClick="return confirm('Remove all contacts from the attendees?');" /></asp:Panel>
                <asp:DataGrid ID="gridProjectContacts" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:BoundColumn DataField="contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:TemplateColumn>
                            <ItemTemplate><asp:CheckBox ID="chkProjContact" runat="server" /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:BoundColumn DataField="clc_contact_name_display" HeaderText="Contact" />
                        <asp:BoundColumn DataField="contact_role" HeaderText="Role" />
                        <asp:BoundColumn DataField="contact_name" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundColumn DataField="EAID" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    </Columns>
                </asp:DataGrid>
            </asp:Panel>
        </asp:Panel>
        <asp:HiddenField ID="HiddenFldChkDelete" runat="server" />
        <asp:HiddenField ID="hdnEventId" runat="server" />
        <asp:HiddenField ID="HiddenChkRept" runat="server" />
        <asp:HiddenField ID="hdnChkassignuser" runat="server" />
        <asp:HiddenField ID="hdnChkdeleteall" runat="server" />
        <asp:HiddenField ID="hdnuserid" runat="server" />
        <asp:HiddenField ID="hdndeleteEventothers" runat="server" />
        <asp:HiddenField ID="hdndeleteEvent" runat="server" />
        <asp:HiddenField ID="hdnchkflag" runat="server" />
        <asp:HiddenField ID="hdnSavedEvent_id" runat="server" />
        <asp:HiddenField ID="hdnRepeating" runat="server" />
        <asp:HiddenField ID="HiddenDeleteAttendee" runat="server" />
        <asp:HiddenField ID="hdnStoreDocPath" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
        <asp:Panel ID="pnlCS" runat="server" CssClass="dlg">
            Create time slips for one team member, or for every attendee?<br />
            <asp:Button ID="cmdOne" runat="server" Text="One member" OnClientClick="return fp_CalSlips(true);" />
            <asp:Button ID="cmdAll" runat="server" Text="All attendees" OnClientClick="return fp_CalSlips(false);" />
            <asp:Button ID="cmdCancel" runat="server" Text="Cancel" OnClientClick="document.getElementById('pnlCS').style.display='none'; return false;" />
        </asp:Panel>
        <div id="dvCopyDocPath" runat="server" class="dlg">
            <asp:Label ID="Label1" runat="server" Text="Document path:" />
            <div id="pnlConver" runat="server"><div id="pnlForHide" runat="server">
                <asp:TextBox ID="txtDocPath" runat="server" Columns="60" ReadOnly="true" />
            </div></div>
            <asp:LinkButton ID="lnkClose" runat="server" Text="Close" OnClientClick="document.getElementById('dvCopyDocPath').style.display='none'; return false;" />
        </div>
    </form>
</body>
</html>
