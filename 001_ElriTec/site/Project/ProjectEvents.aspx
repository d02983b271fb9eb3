<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectEvents.aspx.vb" Inherits="ElriTec.ProjectEvents" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project events</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:Label ID="Label4" runat="server" Text="User" /> <asp:DropDownList ID="ddl_FilterAssignedUser" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label5" runat="server" Text="Type" /> <asp:DropDownList ID="dd_typefilter" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label14" runat="server" Text="Contact" /> <asp:DropDownList ID="ddl_FilterAssignedContact" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label13" runat="server" Text="Status" /> <asp:DropDownList ID="dd_Statusfilter" runat="server" AutoPostBack="true" />
            From <asp:TextBox ID="EventFilter_FromDate" runat="server" AutoPostBack="true" />
            To <asp:TextBox ID="EventFilter_ToDate" runat="server" AutoPostBack="true" />
            <asp:ImageButton ID="cmdclearDates" runat="server" AlternateText="Clear dates" OnClientClick="clearFilters('EventFilter_FromDate','EventFilter_ToDate'); return false;" />
            Rows <asp:DropDownList ID="ddlrowsno" runat="server" AutoPostBack="true"><asp:ListItem>10</asp:ListItem><asp:ListItem Selected="True">20</asp:ListItem><asp:ListItem>50</asp:ListItem></asp:DropDownList>
            <asp:LinkButton ID="lnknew" runat="server" Text="New in calendar" />
            <a id="lnkcmdlist" runat="server" href="#">Event list</a>
        </div>
        <div>
            <asp:Label ID="Label6" runat="server" Text="Date" /> <asp:TextBox ID="txt_date_Entry" runat="server" />
            <asp:Label ID="Label7" runat="server" Text="Start" /> <asp:TextBox ID="txt_Start" runat="server" />
            <asp:Label ID="Label8" runat="server" Text="Hours" /> <asp:TextBox ID="txt_hrs" runat="server" />
            <asp:Label ID="Label9" runat="server" Text="Type" /> <asp:DropDownList ID="ddlType" runat="server" />
            <asp:Label ID="Label10" runat="server" Text="Title" /> <asp:TextBox ID="txt_title" runat="server" />
            <asp:Label ID="Label11" runat="server" Text="Contact" /> <asp:TextBox ID="txtcontactname" runat="server" onchange="fp_PickToHidden(this, 'Hiddencontactname');" />
            <asp:Label ID="Label12" runat="server" Text="Assigned to" /> <asp:TextBox ID="txt_assignedto" runat="server" />
            <asp:Button ID="bt_add" runat="server" Text="Add" />
        </div>
        <asp:DataGrid ID="grid_event" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true">
            <Columns>
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmd_EditEvent" runat="server" AlternateText="Open in calendar" /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="event_date" HeaderText="Date" SortExpression="event_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="event_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="start_datetime_timeonly" HeaderText="Start" SortExpression="start_datetime" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="end_datetime" HeaderText="End" />
                <asp:BoundColumn DataField="clc_duration" HeaderText="Duration" />
                <asp:BoundColumn DataField="name" HeaderText="Title" SortExpression="name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="event_type" HeaderText="Type" SortExpression="event_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_assigned_user" HeaderText="Assigned to" SortExpression="clc_assigned_user" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_assigned_contact" HeaderText="Contact" SortExpression="clc_assigned_contact" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_eventstatus" HeaderText="Status" SortExpression="clc_eventstatus" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmd_deleteEvent" runat="server" CommandName="Delete" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="created_by_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
        <asp:HiddenField ID="Hiddencontactname" runat="server" />
    </form>
</body>
</html>
