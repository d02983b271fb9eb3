<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectLogs.aspx.vb" Inherits="ElriTec.ProjectLogs" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project logs</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlMain" runat="server">
        <h3 id="lblcurrentform" runat="server"></h3>
        <a href="#" onclick="fp_ShowLogPanel('pnlNotes'); return false;">Notes</a> |
        <a href="#" onclick="fp_ShowLogPanel('pnlSubmitals'); return false;">Submittals</a> |
        <a href="#" onclick="fp_ShowLogPanel('pnlDrawing'); return false;">Drawings</a> |
        <a href="#" onclick="fp_ShowLogPanel('pnlRFI'); return false;">RFIs</a>
        </asp:Panel>

        <asp:Panel ID="pnlNotes" runat="server" CssClass="logpanel">
            <div id="Div_Notes_filter" runat="server">
                <asp:Label ID="lblFrom" runat="server" Text="From" /> <asp:TextBox ID="txtLogFrom" runat="server" />
                <asp:Label ID="lblTo" runat="server" Text="To" /> <asp:TextBox ID="txtLogTo" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="cmdCleardates" runat="server" AlternateText="Clear dates" OnClientClick="clearFilters('txtLogFrom','txtLogTo'); return false;" />
                Created by <asp:DropDownList ID="ddlCreatedBy" runat="server" onchange="__doPostBack('Notes','');" />
                Type <asp:DropDownList ID="ddlLogType" runat="server" AutoPostBack="true" />
            </div>
            <div>
                <asp:Label ID="Label6" runat="server" Text="Date" /> <asp:TextBox ID="txt_date_Entry" runat="server" />
                <asp:Label ID="Label7" runat="server" Text="Time" /> <asp:TextBox ID="txt_Start" runat="server" />
                <asp:Label ID="Label9" runat="server" Text="Type" /> <asp:TextBox ID="txtType" runat="server" onchange="fp_PickToHidden(this, 'HiddenType');" />
                <asp:Label ID="Label10" runat="server" Text="Contact" /> <asp:TextBox ID="txt_Contact_Name" runat="server" onchange="fp_PickToHidden(this, 'Hidden_Contact_Name');" />
                <asp:Label ID="Label11" runat="server" Text="Note" /> <asp:TextBox ID="txtDescription" runat="server" TextMode="MultiLine" />
                <asp:Label ID="Label12" runat="server" Text="By" /> <asp:TextBox ID="txtUserName" runat="server" />
                <asp:Button ID="bt_add" runat="server" Text="Add note" />
            </div>
            <asp:DataGrid ID="grid" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true">
                <Columns>
                    <asp:BoundColumn DataField="note_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="create_date" HeaderText="Date" SortExpression="create_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                    <asp:BoundColumn DataField="create_Time" HeaderText="Time" />
                    <asp:BoundColumn DataField="clc_user_name" HeaderText="By" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="description" HeaderText="Type" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="clc_contact_name" HeaderText="Contact" SortExpression="clc_contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="note_comment" HeaderText="Note" />
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:HiddenField ID="hdnuserid" runat="server" Value='<%# Eval("created_by_id") %>' /><asp:Image ID="btnEditNote" runat="server" AlternateText="Open" ToolTip="Open" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:ImageButton ID="cmd_deleteSlip" runat="server" CommandName="Delete" AlternateText="Delete" /></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </asp:Panel>

        <asp:Panel ID="pnlSubmitals" runat="server" CssClass="logpanel">
            <div id="Div_Submittal_filter" runat="server">
                <asp:Label ID="Label1" runat="server" Text="From" /> <asp:TextBox ID="txtFilterSubmittalFrom" runat="server" />
                <asp:Label ID="Label2" runat="server" Text="To" /> <asp:TextBox ID="txtFilterSubmittalTo" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="imgFilterSubmittalDate" runat="server" AlternateText="Clear dates" OnClientClick="clearFilters('txtFilterSubmittalFrom','txtFilterSubmittalTo'); return false;" />
                Status <asp:DropDownList ID="ddlFilterSubmittalStatus" runat="server" AutoPostBack="true" />
                Type <asp:DropDownList ID="ddlFilterSubmittalType" runat="server" AutoPostBack="true" />
                <a href="#" onclick="fp_NewLogItem('ProjectSubmittalDetailview.aspx?Page=Project&LogPage=Project&cancel=logsTab^^Submitals', 3); return false;">New submittal</a>
            </div>
            <asp:DataGrid ID="gridsubmitals" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true">
                <Columns>
                    <asp:BoundColumn DataField="submittal_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="submittal_nr" HeaderText="Number" SortExpression="submittal_nr" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="csi_nr" HeaderText="CSI" SortExpression="csi_nr" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="Type" HeaderText="Type" SortExpression="Type" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="status" HeaderText="Status" SortExpression="status" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="status_date" HeaderText="Status date" SortExpression="status_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                    <asp:BoundColumn DataField="clc_event_description" HeaderText="Description" SortExpression="clc_event_description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="event_date" HeaderText="To-do" SortExpression="event_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                    <asp:BoundColumn DataField="clc_eventstatus" HeaderText="To-do status" />
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:Image ID="cmd_EditSubmittal" runat="server" AlternateText="Open" ToolTip="Open" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:ImageButton ID="cmd_deleteSlip" runat="server" CommandName="Delete" AlternateText="Delete" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="created_by_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                </Columns>
            </asp:DataGrid>
        </asp:Panel>

        <asp:Panel ID="pnlDrawing" runat="server" CssClass="logpanel">
            <div id="Div_Drawing_filter" runat="server">
                <asp:Label ID="Label3" runat="server" Text="From" /> <asp:TextBox ID="txtFilterDrawingFrom" runat="server" />
                <asp:Label ID="Label4" runat="server" Text="To" /> <asp:TextBox ID="txtFilterDrawingTo" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="imgFilterDrawingDates" runat="server" AlternateText="Clear dates" OnClientClick="clearFilters('txtFilterDrawingFrom','txtFilterDrawingTo'); return false;" />
                Status <asp:DropDownList ID="ddlDrawingStatus" runat="server" AutoPostBack="true" />
                By <asp:DropDownList ID="ddlDrwingBy" runat="server" AutoPostBack="true" />
            </div>
            <div>
                <asp:Label ID="lbldrawingno" runat="server" Text="Drawing no." /> <asp:TextBox ID="txtdrawing_no" runat="server" />
                <asp:Label ID="lbltitle" runat="server" Text="Title" /> <asp:TextBox ID="txttitle" runat="server" />
                <asp:Label ID="lbllatestrev" runat="server" Text="Latest rev." /> <asp:TextBox ID="txtlatestrev" runat="server" />
                <asp:Label ID="lblstatus" runat="server" Text="Status" /> <asp:TextBox ID="txtstatus" runat="server" onchange="fp_PickToHidden(this, 'Hiddenstatus');" />
                <asp:Label ID="lbldate_issued" runat="server" Text="Issued" /> <asp:TextBox ID="txtdate_issued" runat="server" />
                <asp:Button ID="btnAddDrawing" runat="server" Text="Add drawing" />
            </div>
            <asp:DataGrid ID="gridDrawing" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true">
                <Columns>
                    <asp:BoundColumn DataField="drawing_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="drawing_nr" HeaderText="Drawing no." SortExpression="drawing_nr" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="title" HeaderText="Title" SortExpression="title" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="latest_revision" HeaderText="Latest rev." SortExpression="latest_revision" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="description" HeaderText="Status" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="date_issued" HeaderText="Issued" SortExpression="date_issued" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                    <asp:BoundColumn DataField="clc_user_name" HeaderText="By" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:HiddenField ID="hdndrawinguserid" runat="server" Value='<%# Eval("created_by_id") %>' /><asp:Image ID="cmd_EditDrawing" runat="server" AlternateText="Open" ToolTip="Open" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:ImageButton ID="cmd_deleteSlip" runat="server" CommandName="Delete" AlternateText="Delete" /></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </asp:Panel>

        <asp:Panel ID="pnlRFI" runat="server" CssClass="logpanel">
            <div id="Div_RFI_filter" runat="server">
                <asp:Label ID="Label5" runat="server" Text="Due from" /> <asp:TextBox ID="txtFilterRFIFrom" runat="server" />
                <asp:Label ID="Label8" runat="server" Text="To" /> <asp:TextBox ID="txtFilterRFITo" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="imgFilterRfiDate" runat="server" AlternateText="Clear dates" OnClientClick="clearFilters('txtFilterRFIFrom','txtFilterRFITo'); return false;" />
                <a href="#" onclick="fp_NewLogItem('ProjectRFIDetailview.aspx?Page=Project&LogPage=Project&cancel=logsTab^^RFI', 2); return false;">New RFI</a>
            </div>
            <asp:DataGrid ID="gridRFI" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true">
                <Columns>
                    <asp:BoundColumn DataField="rfi_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundColumn DataField="date_received" HeaderText="Received" SortExpression="date_received" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                    <asp:BoundColumn DataField="clc_due_date" HeaderText="Due" SortExpression="clc_due_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                    <asp:BoundColumn DataField="date_returned" HeaderText="Returned" SortExpression="date_returned" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                    <asp:BoundColumn DataField="clc_user_name" HeaderText="By" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundColumn DataField="description" HeaderText="Description" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:HiddenField ID="hdnRFIuserid" runat="server" Value='<%# Eval("created_by_id") %>' /><asp:Image ID="cmd_EditRfi" runat="server" AlternateText="Open" ToolTip="Open" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn>
                        <ItemTemplate><asp:ImageButton ID="cmd_deleteSlip" runat="server" CommandName="Delete" AlternateText="Delete" /></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </asp:Panel>

        <asp:HiddenField ID="hdnPanelToShow" runat="server" />
        <asp:HiddenField ID="HiddenType" runat="server" />
        <asp:HiddenField ID="Hidden_Contact_Name" runat="server" />
        <asp:HiddenField ID="HiddenNoteID" runat="server" />
        <asp:HiddenField ID="HiddenSubmittalID" runat="server" />
        <asp:HiddenField ID="HiddenDrawingID" runat="server" />
        <asp:HiddenField ID="HiddenRFIID" runat="server" />
        <asp:HiddenField ID="Hiddenstatus" runat="server" />
        <asp:HiddenField ID="hdn_Retain_ButtonFont" runat="server" />
        <asp:HiddenField ID="hd1" runat="server" />
        <asp:Button ID="btndopostback" runat="server" Text="Refresh" style="display:none" />
        <asp:HiddenField ID="hdnNew" runat="server" />
        <asp:HiddenField ID="hdnProjectIDForSBMTL" runat="server" />
        <script type="text/javascript">fp_ShowLogPanel(document.getElementById('hdnPanelToShow').value);</script>
    </form>
</body>
</html>
