<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Contact_Log.aspx.vb" Inherits="ElriTec.Contact_Log" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Contact logs</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <a href="#" onclick="fp_ContactLogShow('div_grid_notes');return false;">Notes</a> |
            <a href="#" onclick="fp_ContactLogShow('div_grid_submittals');return false;">Submittals</a> |
            <a href="#" onclick="fp_ContactLogShow('div_grid_drawings');return false;">Drawings</a> |
            <a href="#" onclick="fp_ContactLogShow('div_grid_RFI');return false;">RFIs</a>
        </div>
        <div id="div_grid_notes" runat="server">
            <div id="Div_Notes_filter" runat="server">
                <asp:Label ID="Label1" runat="server" Text="From" /> <asp:TextBox ID="datefrom_notesflter" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label2" runat="server" Text="To" /> <asp:TextBox ID="dateTo_Notesfilter" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label3" runat="server" Text="By" /> <asp:DropDownList ID="dd_byfilter_notes" runat="server" AutoPostBack="true" />
                <asp:Label ID="Label4" runat="server" Text="Project" /> <asp:DropDownList ID="dd_projectfilter_notes" runat="server" AutoPostBack="true" />
                <asp:Label ID="Label5" runat="server" Text="Type" /> <asp:DropDownList ID="dd_typefilter_notes" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="clr_filter" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear filter" ToolTip="Clear filter" Width="16" />
            </div>
            <div>
                <asp:Label ID="lblDate" runat="server" Text="Date" /> <asp:TextBox ID="date_notes" runat="server" Columns="10" />
                <asp:Label ID="Label6" runat="server" Text="Type" /> <asp:TextBox ID="txt_type_notes" runat="server" onchange="fp_PickToHidden(this, 'Hidden_type_notes');" />
                <asp:Label ID="Label7" runat="server" Text="Project" /> <asp:TextBox ID="txt_project_notes" runat="server" Columns="8" onchange="fp_PickToHidden(this, 'Hidden_Proj_Name_notes');" />
                <asp:TextBox ID="txt_Proj_Name_notes" runat="server" onchange="fp_PickToHidden(this, 'Hidden_Proj_Name_notes');" />
                <asp:Label ID="Label9" runat="server" Text="Note" /> <asp:TextBox ID="txt_description_notes" runat="server" Columns="40" />
                <asp:Button ID="bt_add" runat="server" Text="Add note" />
            </div>
            <asp:GridView ID="grid_notes" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" AllowSorting="True">
                <Columns>
                    <asp:BoundField DataField="note_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundField DataField="project_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundField DataField="create_date" HeaderText="Date" SortExpression="create_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="clc_user_name" HeaderText="By" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="clc_note_type" HeaderText="Type" SortExpression="clc_note_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="created_by" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundField DataField="project_number" HeaderText="Project" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="note_description" HeaderText="Note" SortExpression="note_description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:ImageButton ID="cmd_EditNote" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" Width="16" />
                            <asp:ImageButton ID="cmd_delete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" Width="16"
                                CommandName="deleterow" CommandArgument='<%# Eval("note_id").ToString() %>' />
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
        </div>
        <div id="div_grid_submittals" runat="server" style="display:none">
            <div id="Div_submittals_filter" runat="server">
                <asp:Label ID="Label13" runat="server" Text="From" /> <asp:TextBox ID="dateFrom_filter_sub" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label14" runat="server" Text="To" /> <asp:TextBox ID="dateto_filter_sub" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label15" runat="server" Text="Project" /> <asp:DropDownList ID="dd_project_filter_sub" runat="server" AutoPostBack="true" />
                <asp:Label ID="Label16" runat="server" Text="Status" /> <asp:DropDownList ID="dd_Status_filter_sub" runat="server" AutoPostBack="true" />
                <asp:Label ID="Label17" runat="server" Text="Type" /> <asp:DropDownList ID="dd_type_filter_sub" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="clr_filter_submittals" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear filter" ToolTip="Clear filter" Width="16" />
            </div>
            <asp:GridView ID="grid_Submittals" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" AllowSorting="True">
                <Columns>
                    <asp:BoundField DataField="submittal_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundField DataField="event_date" HeaderText="Date" SortExpression="event_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="clc_project_number" HeaderText="Project" SortExpression="clc_project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="clc_project_name" HeaderText="Project name" SortExpression="clc_project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="csi_nr" HeaderText="CSI" SortExpression="csi_nr" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="submittal_type_id" HeaderText="Type" />
                    <asp:BoundField DataField="clc_event_description" HeaderText="Description" SortExpression="clc_event_description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:HiddenField ID="hdnsubmittaluserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                            <asp:ImageButton ID="cmd_EditSubmittal" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" Width="16" />
                            <asp:ImageButton ID="cmd_delete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" Width="16"
                                CommandName="deleterow" CommandArgument='<%# Eval("submittal_id").ToString() %>' />
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="status_id" HeaderText="Status" />
                </Columns>
            </asp:GridView>
        </div>
        <div id="div_grid_drawings" runat="server" style="display:none">
            <div id="Div_drawing_filter" runat="server">
                <asp:Label ID="Label18" runat="server" Text="From" /> <asp:TextBox ID="datefrom_filter_drawing" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label19" runat="server" Text="To" /> <asp:TextBox ID="dateto_filter_drawing" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label20" runat="server" Text="By" /> <asp:DropDownList ID="dd_by_filter_drawing" runat="server" AutoPostBack="true" />
                <asp:Label ID="Label21" runat="server" Text="Project" /> <asp:DropDownList ID="dd_project_filter_drawing" runat="server" AutoPostBack="true" />
                <asp:Label ID="Label22" runat="server" Text="Status" /> <asp:DropDownList ID="dd_Status_filter_drawing" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="clr_filter_drawing" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear filter" ToolTip="Clear filter" Width="16" />
            </div>
            <asp:GridView ID="grid_Drawings" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" AllowSorting="True">
                <Columns>
                    <asp:BoundField DataField="drawing_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundField DataField="drawing_nr" HeaderText="Drawing" SortExpression="drawing_nr" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="clc_project_number" HeaderText="Project" SortExpression="clc_project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="title" HeaderText="Title" SortExpression="title" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="description" HeaderText="Status" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="date_issued" HeaderText="Issued" SortExpression="date_issued" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:HiddenField ID="hdndrawinguserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                            <asp:ImageButton ID="cmd_EditDrawing" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" Width="16" />
                            <asp:ImageButton ID="cmd_delete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" Width="16"
                                CommandName="deleterow" CommandArgument='<%# Eval("drawing_id").ToString() %>' />
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
        </div>
        <div id="div_grid_RFI" runat="server" style="display:none">
            <div id="Div_RFI_filter" runat="server">
                <asp:Label ID="Label23" runat="server" Text="From" /> <asp:TextBox ID="datefrom_filter_RFI" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label24" runat="server" Text="To" /> <asp:TextBox ID="dateto_filter_RFI" runat="server" AutoPostBack="true" Columns="10" />
                <asp:Label ID="Label25" runat="server" Text="Project" /> <asp:DropDownList ID="dd_project_filter_RFI" runat="server" AutoPostBack="true" />
                <asp:ImageButton ID="clr_filter_RFI" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear filter" ToolTip="Clear filter" Width="16" />
            </div>
            <asp:GridView ID="grid_RFI" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" AllowSorting="True">
                <Columns>
                    <asp:BoundField DataField="rfi_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                    <asp:BoundField DataField="event_date" HeaderText="Date" SortExpression="event_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="project_number" HeaderText="Project" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="project_name" HeaderText="Project name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:BoundField DataField="description" HeaderText="Description" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:HiddenField ID="hdnrfiuserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                            <asp:ImageButton ID="cmd_EditRFI" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" Width="16" />
                            <asp:ImageButton ID="cmd_delete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" Width="16"
                                CommandName="deleterow" CommandArgument='<%# Eval("rfi_id").ToString() %>' />
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
        </div>
        <div>
            Project for new logs: <asp:DropDownList ID="ddlAssignProject" runat="server" />
            <asp:Button ID="btnProjectOk" runat="server" Text="OK" OnClientClick="return false;" />
            <asp:Button ID="btnProjectCancel" runat="server" Text="Cancel" OnClientClick="return false;" />
        </div>
        <asp:HiddenField ID="Hidden_Type" runat="server" />
        <asp:HiddenField ID="Hidden_Proj_Name_notes" runat="server" />
        <asp:HiddenField ID="Hidden_project_notes" runat="server" />
        <asp:HiddenField ID="hdn_contact" runat="server" />
        <asp:HiddenField ID="hdnShowSelectedDiv" runat="server" />
        <asp:HiddenField ID="hdnActiveProjectId" runat="server" />
        <asp:HiddenField ID="Hidden_type_notes" runat="server" />
        <asp:HiddenField ID="hdn_project_Id" runat="server" />
        <asp:HiddenField ID="hdnCanCreateNotes" runat="server" />
        <asp:HiddenField ID="hdnCanCreateSub" runat="server" />
        <asp:HiddenField ID="hdnCanCreateDra" runat="server" />
        <asp:HiddenField ID="hdnCanCreateRFi" runat="server" />
    </form>
    <script type="text/javascript">fp_ContactLogShow(document.getElementById('hdnShowSelectedDiv').value || 'div_grid_notes');</script>
</body>
</html>
