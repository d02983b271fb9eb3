<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Task_List.aspx.vb" Inherits="ElriTec.TaskList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Checklist tasks found by Search/ChecklistTaskSearch.aspx (requestFromSearch), or all tasks; the row button opens the
     task (Project/ProjectCheckListTaskview.aspx), the cross deletes it, "Find" quick-searches the list. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Checklist tasks</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <a href="../Search/ChecklistTaskSearch.aspx">Find</a> |
        <a href="../Search/ChecklistTaskSearch.aspx?Refined=true">Refind</a> |
        <asp:LinkButton ID="lnkbtnFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="lnkPrintTasklist" runat="server" Text="Print list" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="grddTaskList" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" EmptyDataText="No tasks found.">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:ImageButton ID="cmd_copyitem" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" />
                        <asp:ImageButton ID="cmd_delete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" CommandName="deleterow" CommandArgument='<%# Eval("project_task_id").ToString() %>' OnClientClick="return confirm('Delete this task?');" />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="project_number" HeaderText="Project No." SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="phase_name" HeaderText="Phase" SortExpression="phase_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="phase_type" HeaderText="Phase type" SortExpression="phase_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="task" HeaderText="Task" SortExpression="task" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
