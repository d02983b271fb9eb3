<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Contact_Event.aspx.vb" Inherits="ElriTec.Contact_Event" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Contact events</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <%-- The designer names this form "form"; Mono can't bind that ID (Page.Form differs only in case), so it is form1. --%>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="Div_Filter" runat="server">
            <asp:Label ID="Label1" runat="server" Text="From / to" />
            <asp:TextBox ID="EventFilter_FromDate" runat="server" AutoPostBack="true" Columns="10" />
            <asp:TextBox ID="EventFilter_ToDate" runat="server" AutoPostBack="true" Columns="10" />
            Project <asp:DropDownList ID="dd_Events_projectfilter" runat="server" AutoPostBack="true" />
            Assigned <asp:DropDownList ID="dd_Assigned" runat="server" AutoPostBack="true" />
            Type <asp:DropDownList ID="dd_typefilter" runat="server" AutoPostBack="true" />
            <asp:ImageButton ID="clr_filter" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear filter" ToolTip="Clear filter" Width="16" />
            <asp:LinkButton ID="lnk_New" runat="server" Text="New event" /> |
            <asp:LinkButton ID="lnk_list" runat="server" Text="Event list" />
        </div>
        <div>
            <asp:TextBox ID="date_Entry" runat="server" Columns="10" ToolTip="Date" />
            <asp:TextBox ID="txt_Start" runat="server" Columns="8" ToolTip="Start" />
            <asp:TextBox ID="txt_hrs" runat="server" Columns="4" ToolTip="Hours" />
            <asp:TextBox ID="txt_title" runat="server" ToolTip="Title" />
            <asp:TextBox ID="txt_project" runat="server" Columns="8" ToolTip="Project number" onchange="fp_PickToHidden(this, 'Hidden_project');" />
            <asp:TextBox ID="txt_Proj_Name" runat="server" ToolTip="Project name" onchange="fp_PickToHidden(this, 'Hidden_project');" />
            <asp:TextBox ID="txt_assignedto" runat="server" ToolTip="Assigned to" />
            <asp:TextBox ID="txt_Type" runat="server" Columns="10" ToolTip="Type" onchange="fp_PickToHidden(this, 'Hidden_Type');" />
            <asp:HiddenField ID="Hidden_project" runat="server" />
            <asp:HiddenField ID="Hidden_Proj_Name" runat="server" />
            <asp:HiddenField ID="Hidden_Type" runat="server" />
            <asp:Button ID="bt_add" runat="server" Text="Add event" />
        </div>
        <%-- host:GridView: the Delete button carries the event id, which RowCommand reads (App_Code/HostGridView.vb). --%>
        <host:GridView ID="grid_event" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" AllowSorting="True">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:ImageButton ID="cmd_editEvent" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open in the calendar" Width="16" />
                        <asp:ImageButton ID="cmd_delete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" Width="16"
                            CommandName="Delete" CommandArgument='<%# Eval("Event_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="Event_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundField DataField="Date" HeaderText="Date" SortExpression="Date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="Start_time" HeaderText="Start" SortExpression="Start_time" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="duration" HeaderText="Hours" SortExpression="duration" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="Title" HeaderText="Title" SortExpression="Title" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="assigned_to" HeaderText="Created by" SortExpression="assigned_to" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="Type" HeaderText="Type" SortExpression="Type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </host:GridView>
    </form>
</body>
</html>
