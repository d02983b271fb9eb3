<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectList.aspx.vb" Inherits="ElriTec.ProjectList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Projects</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <div id="mainMenu">
        <b id="productName">ElriTec</b> |
        <a href="../Main/Dashboard.aspx" data-page="Home">Home</a> |
        <a href="../Contact/ContactList.aspx?Page=Contact" data-page="Contact">Contacts</a> |
        <a href="ProjectList.aspx?Page=Project" data-page="Project" data-folder="Project">Projects</a> |
        <a href="../Cal/CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a> |
        <a href="../TimeExpense/TimeAndExpense.aspx?Page=Time" data-page="Time">Time &amp; Expense</a> |
        <a href="../Billing/Billing.aspx?Page=Billing" data-page="Billing">Billing</a> |
        <a href="../ReportCenter/reports.aspx?Page=Report" data-page="Report">Reports</a> |
        <a href="../Preference/Preference.aspx?Page=Preference" data-page="Preference">Preferences</a> |
        <a href="../Default.aspx?loginaction=destroy">Log out</a>
    </div>
    <hr />
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:TextBox ID="txtFinder" runat="server" />
            <asp:ImageButton ID="cmdFind" runat="server" AlternateText="Find" />
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" />
            <asp:LinkButton ID="lnkRefind" runat="server" Text="Find in list" />
            | <asp:LinkButton ID="lnkMyList" runat="server" Text="My projects" />
            | <asp:LinkButton ID="lnkAllActive" runat="server" Text="All active" />
            | <asp:LinkButton ID="lnkAll" runat="server" Text="All" />
            | <asp:LinkButton ID="lnkPrintProject" runat="server" Text="Print" />
            | <a href="ProjectAddNewProject.aspx?p_name=Project" target="_blank">New project</a>
        </div>
        <asp:DataGrid ID="gridProject" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="15" DataKeyField="project_id">
            <Columns>
                <asp:TemplateColumn HeaderText="Number" SortExpression="project_number">
                    <ItemTemplate><asp:Label ID="lblpnum" runat="server" Text='<%# Eval("project_number") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Name" SortExpression="project_name">
                    <ItemTemplate><asp:Label ID="lblpname" runat="server" Text='<%# Eval("project_name") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="clc_project_type_name" HeaderText="Type" SortExpression="clc_project_type_name" />
                <asp:BoundColumn DataField="clc_contact_name" HeaderText="Client" SortExpression="clc_contact_name" />
                <asp:BoundColumn DataField="clc_project_leader_name" HeaderText="Project leader" SortExpression="clc_project_leader_name" />
                <asp:BoundColumn DataField="status" HeaderText="Status" SortExpression="status" />
                <asp:BoundColumn DataField="project_type_display" HeaderText="Kind" SortExpression="project_type_display" />
                <asp:TemplateColumn HeaderText="Open">
                    <ItemTemplate><asp:ImageButton ID="cmd_copyitem" runat="server" AlternateText="Open" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn HeaderText="Assign" Text="Assign" CommandName="cmdAssign" />
                <asp:TemplateColumn HeaderText="Delete">
                    <ItemTemplate><asp:ImageButton ID="cmd_deleteProject" runat="server" AlternateText="Delete" CommandName="Delete" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn HeaderText="Select" Text="Select" CommandName="Select" />
                <asp:TemplateColumn Visible="false">
                    <ItemTemplate><asp:Label ID="lblpid" runat="server" Text='<%# Eval("project_id") %>' /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
            <PagerStyle Mode="NumericPages" />
        </asp:DataGrid>
        <asp:HiddenField ID="hdnPid" runat="server" />
        <asp:HiddenField ID="hdnPnum" runat="server" />
        <asp:HiddenField ID="hdnPname" runat="server" />
        <asp:HiddenField ID="hdnCanCreatePro" runat="server" />
    </form>
</body>
</html>
