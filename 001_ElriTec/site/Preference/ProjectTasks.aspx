<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectTasks.aspx.vb" Inherits="ElriTec.ProjectTasks" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectTasks --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ProjectTasks</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="Label1" runat="server" />
        <asp:TreeView ID="tvPhase" runat="server"></asp:TreeView>
        <asp:LinkButton ID="cmdAddRoot" runat="server" Text="cmdAddRoot" />
        <asp:LinkButton ID="cmdAddChild" runat="server" Text="cmdAddChild" />
        <asp:LinkButton ID="cmdDeleteTaskType" runat="server" Text="cmdDeleteTaskType" />
        <asp:TreeView ID="tvTask" runat="server"></asp:TreeView>
        <asp:DropDownList ID="ddTaskType" runat="server" AutoPostBack="true"></asp:DropDownList>
        <asp:LinkButton ID="cmdLoadDefaults" runat="server" Text="cmdLoadDefaults" />
        <asp:Panel ID="pnlTaskSub" runat="server"></asp:Panel>
        <asp:Label ID="Label2" runat="server" />
        <asp:Panel ID="pnlSub" runat="server"></asp:Panel>
        <asp:TextBox ID="txtTask" runat="server" />
        <asp:Label ID="lblTask" runat="server" />
        <asp:Label ID="lblTaskDetails" runat="server" />
        <asp:TextBox ID="txtTaskDetails" runat="server" />
        <asp:Panel ID="pnlSubSub" runat="server"></asp:Panel>
        <asp:Label ID="lblBillRate2" runat="server" />
        <asp:Label ID="lblHours" runat="server" />
        <asp:TextBox ID="txtHours" runat="server" />
        <asp:DataGrid ID="gridUser" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_task_user_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="user_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Assigned"><ItemTemplate><asp:CheckBox ID="chkassigned_flag" runat="server" Checked='<%# Not IsDBNull(Eval("assigned_flag")) AndAlso CBool(Eval("assigned_flag")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="clc_user_name" HeaderText="User" />
            </Columns>
        </asp:DataGrid>
        <asp:CheckBox ID="chkUse" runat="server" Text="chkUse" />
        <asp:ImageButton ID="cmdSaveAs" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSaveAs" ToolTip="cmdSaveAs" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:ImageButton ID="cmdDeleteTask" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdDeleteTask" ToolTip="cmdDeleteTask" />
        <asp:LinkButton ID="lnkDeleteTask" runat="server" Text="lnkDeleteTask" />
        <asp:Panel ID="pnlAddTaskType" runat="server"></asp:Panel>
        <asp:Label ID="Label3" runat="server" />
        <asp:TextBox ID="txtTaskTypeDesc" runat="server" />
        <asp:Button ID="btnOK" runat="server" Text="btnOK" />
        <asp:Button ID="btnCancel" runat="server" Text="btnCancel" />
    </form>
</body>
</html>
