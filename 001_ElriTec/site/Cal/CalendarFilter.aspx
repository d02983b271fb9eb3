<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="CalendarFilter.aspx.vb" Inherits="ElriTec.CalendarFilter" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Calendar filter</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr><td><asp:Label ID="lbl" runat="server" Text="Project" /></td>
                <td><asp:DropDownList ID="ddlProjectNo" runat="server" AutoPostBack="true" /> <asp:DropDownList ID="ddlProjectName" runat="server" AutoPostBack="true" /></td>
                <td><asp:Label ID="lbl1" runat="server" Text="User" /></td>
                <td><asp:DropDownList ID="ddlAssignedUser" runat="server" AutoPostBack="true" /></td>
                <td><asp:Label ID="lbl2" runat="server" Text="Contact" /></td>
                <td><asp:DropDownList ID="ddlAssignedContact" runat="server" AutoPostBack="true" /></td></tr>
            <tr><td><asp:Label ID="Label5" runat="server" Text="Event" /></td>
                <td><asp:TextBox ID="txtevent" runat="server" AutoPostBack="true" /></td>
                <td><asp:Label ID="Label1" runat="server" Text="Type" /></td>
                <td><asp:DropDownList ID="ddlType" runat="server" AutoPostBack="true" /></td>
                <td><asp:Label ID="Label2" runat="server" Text="Status" /></td>
                <td><asp:DropDownList ID="ddlStatus" runat="server" AutoPostBack="true" /></td></tr>
            <tr><td><asp:Label ID="Label3" runat="server" Text="From" /></td>
                <td><asp:TextBox ID="txtFromDate" runat="server" Columns="10" AutoPostBack="true" /></td>
                <td><asp:Label ID="Label4" runat="server" Text="To" /></td>
                <td><asp:TextBox ID="txtdateto" runat="server" Columns="10" AutoPostBack="true" />
                    <asp:ImageButton ID="cmdRemoveDateFilter" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Remove dates" OnClientClick="document.getElementById('txtFromDate').value=''; document.getElementById('txtdateto').value=''; __doPostBack('txtFromDate',''); return false;" /></td>
                <td>Rows</td>
                <td><asp:DropDownList ID="ddlrowsno" runat="server" AutoPostBack="true">
                        <asp:ListItem>10</asp:ListItem><asp:ListItem Selected="True">25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem>
                    </asp:DropDownList>
                    <asp:LinkButton ID="lnkList" runat="server" Text="List" OnClientClick="parent.window.location='EventList.aspx?Page=Calendar&amp;requestFromSearch=true'; return false;" /></td></tr>
        </table>
        <asp:GridView ID="grdCalendar" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="25">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate><asp:ImageButton ID="cmd_copyitem" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="event_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundField DataField="start_datetime" HeaderText="Date" SortExpression="start_datetime" DataFormatString="{0:g}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="name" HeaderText="Event" SortExpression="name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="duration" HeaderText="Hours" SortExpression="duration" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_assigned_user" HeaderText="User" SortExpression="clc_assigned_user" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_assigned_contact" HeaderText="Contact" SortExpression="clc_assigned_contact" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="event_type" HeaderText="Type" SortExpression="event_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_eventstatus" HeaderText="Status" SortExpression="clc_eventstatus" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
