<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectCheckListsFilters.aspx.vb" Inherits="ElriTec.ProjectCheckListsFilters" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Checklist tasks</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:Label ID="lnkPhaseName" runat="server" /> <asp:Label ID="lblPhase" runat="server" CssClass="hid" />
            Type <asp:DropDownList ID="cmbType" runat="server" AutoPostBack="true" />
            Responsible <asp:DropDownList ID="cmbResp" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label1" runat="server" Text="Status" /> <asp:DropDownList ID="cmbStatus" runat="server" AutoPostBack="true" />
        </div>
        <div>
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
            <asp:LinkButton ID="lnkMain" runat="server" Text="Add main task" />
            <asp:LinkButton ID="lnkSub" runat="server" Text="Add sub task" />
            <asp:LinkButton ID="lnkMoveUp" runat="server" Text="Move up" />
            <asp:LinkButton ID="lnkMoveDown" runat="server" Text="Move down" />
        </div>
        <asp:GridView ID="gridCheckListBottom" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="50" AllowSorting="true">
            <Columns>
                <asp:TemplateField HeaderText="Task">
                    <ItemTemplate>
                        <asp:HiddenField ID="hdntaskid" runat="server" Value='<%# Trim(Eval("project_task_id") & "") %>' />
                        <asp:HiddenField ID="hdnStatus" runat="server" />
                        <asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' />
                        <a href="#" onclick="fp_SelectTask('<%# Trim(Eval("project_task_id") & "") %>', '<%# Eval("sort_order") %>', '<%# Trim(Eval("parent_id") & "") %>'); return false;"><%# Eval("task") %></a>
                        <asp:GridView ID="gridCheckListBottom1" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridCheckListBottomN_RowBound"><Columns>                <asp:TemplateField HeaderText="Task">
                    <ItemTemplate>
                        <asp:HiddenField ID="hdntaskid" runat="server" Value='<%# Trim(Eval("project_task_id") & "") %>' />
                        <asp:HiddenField ID="hdnStatus" runat="server" />
                        <asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' />
                        <a href="#" onclick="fp_SelectTask('<%# Trim(Eval("project_task_id") & "") %>', '<%# Eval("sort_order") %>', '<%# Trim(Eval("parent_id") & "") %>'); return false;"><%# Eval("task") %></a>
                        <asp:GridView ID="gridCheckListBottom2" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridCheckListBottomN_RowBound"><Columns>                <asp:TemplateField HeaderText="Task">
                    <ItemTemplate>
                        <asp:HiddenField ID="hdntaskid" runat="server" Value='<%# Trim(Eval("project_task_id") & "") %>' />
                        <asp:HiddenField ID="hdnStatus" runat="server" />
                        <asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' />
                        <a href="#" onclick="fp_SelectTask('<%# Trim(Eval("project_task_id") & "") %>', '<%# Eval("sort_order") %>', '<%# Trim(Eval("parent_id") & "") %>'); return false;"><%# Eval("task") %></a>
                        
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Start"><ItemTemplate><asp:TextBox ID="txtStartDate" runat="server" Text='<%# Eval("budget_start_date", "{0:d}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget hrs"><ItemTemplate><asp:TextBox ID="txtBudHours" runat="server" Text='<%# Eval("budget_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_actual_hours" HeaderText="Actual hrs" DataFormatString="{0:0.##}" />
                <asp:TemplateField HeaderText="Status"><ItemTemplate><asp:Label ID="txtStatus" runat="server" Text='<%# Eval("status") %>' onclick="fp_ToggleTaskStatus(this);" /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:ImageButton ID="cmd_copyitem" runat="server" AlternateText="Open" OnClientClick="return false;" /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:ImageButton ID="cmd_delete" runat="server" AlternateText="Delete" CommandName="deleterow" CommandArgument='<%# Trim(Eval("project_task_id") & "") %>' /></ItemTemplate></asp:TemplateField></Columns></asp:GridView>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Start"><ItemTemplate><asp:TextBox ID="txtStartDate" runat="server" Text='<%# Eval("budget_start_date", "{0:d}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget hrs"><ItemTemplate><asp:TextBox ID="txtBudHours" runat="server" Text='<%# Eval("budget_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_actual_hours" HeaderText="Actual hrs" DataFormatString="{0:0.##}" />
                <asp:TemplateField HeaderText="Status"><ItemTemplate><asp:Label ID="txtStatus" runat="server" Text='<%# Eval("status") %>' onclick="fp_ToggleTaskStatus(this);" /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:ImageButton ID="cmd_copyitem" runat="server" AlternateText="Open" OnClientClick="return false;" /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:ImageButton ID="cmd_delete" runat="server" AlternateText="Delete" CommandName="deleterow" CommandArgument='<%# Trim(Eval("project_task_id") & "") %>' /></ItemTemplate></asp:TemplateField></Columns></asp:GridView>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Start"><ItemTemplate><asp:TextBox ID="txtStartDate" runat="server" Text='<%# Eval("budget_start_date", "{0:d}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget hrs"><ItemTemplate><asp:TextBox ID="txtBudHours" runat="server" Text='<%# Eval("budget_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_actual_hours" HeaderText="Actual hrs" DataFormatString="{0:0.##}" />
                <asp:TemplateField HeaderText="Status"><ItemTemplate><asp:Label ID="txtStatus" runat="server" Text='<%# Eval("status") %>' onclick="fp_ToggleTaskStatus(this);" /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:ImageButton ID="cmd_copyitem" runat="server" AlternateText="Open" OnClientClick="return false;" /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:ImageButton ID="cmd_delete" runat="server" AlternateText="Delete" CommandName="deleterow" CommandArgument='<%# Trim(Eval("project_task_id") & "") %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        Totals: <asp:Label ID="lblTotBudHrs" runat="server" /> <asp:Label ID="lblTotActHrs" runat="server" />
        <asp:GridView ID="grdTaskType" runat="server" AutoGenerateColumns="false" Visible="false">
            <Columns><asp:BoundField DataField="description" HeaderText="Task type" /></Columns>
        </asp:GridView>
        <asp:Button ID="btnDone" runat="server" Text="Done" Visible="false" />
        <asp:HiddenField ID="hdnSelectedTaskId" runat="server" />
        <asp:HiddenField ID="hdnParentId" runat="server" />
        <asp:HiddenField ID="hdnPhaseId" runat="server" />
        <asp:HiddenField ID="hdnSortOrder" runat="server" />
        <asp:HiddenField ID="hdnNewTaskID" runat="server" />
        <asp:HiddenField ID="hdnPhaseHasChild" runat="server" />
        <asp:HiddenField ID="hdnSubLimit" runat="server" />
        <asp:HiddenField ID="hdnUsedinTE" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
        <asp:Panel ID="sysInfocontainer" runat="server">
            <asp:HiddenField ID="sysDecimalSeperator" runat="server" />
            <asp:HiddenField ID="sysGroupSeperator" runat="server" />
            <asp:HiddenField ID="sysTestValue" runat="server" />
            <asp:HiddenField ID="sysSymbol" runat="server" />
        </asp:Panel>
        <script type="text/javascript">fp_CheckTaskLimits();</script>
    </form>
</body>
</html>
