<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectCheckLists.aspx.vb" Inherits="ElriTec.ProjectCheckLists" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project checklists</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:CheckBox ID="chkUseTFT" runat="server" Text="Use tasks for time" />
            <asp:CheckBox ID="chkUseCompProg" runat="server" AutoPostBack="true" Text="Use estimated completion" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
            <asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" OnClientClick="__doPostBack('','Refresh'); return false;" />
            <asp:LinkButton ID="lnkLoad" runat="server" Text="Load default tasks" />
        </div>
        <asp:GridView ID="gridCheckListTop" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:TemplateField HeaderText="Phase" SortExpression="phase_name">
                    <ItemTemplate>
                        <a href="#" onclick="fp_SelectPhase('<%# Eval("project_phase_id") %>', '<%# HttpUtility.JavaScriptStringEncode(Eval("phase_name") & "") %>'); return false;"><%# Eval("phase_name") %></a>
                        <asp:GridView ID="gridCheckListTop1" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridCheckListTopN_RowBound">
                            <Columns>
                                <asp:TemplateField><ItemTemplate>
                                    <a href="#" onclick="fp_SelectPhase('<%# Eval("project_phase_id") %>', '<%# HttpUtility.JavaScriptStringEncode(Eval("phase_name") & "") %>'); return false;"><%# Eval("phase_name") %></a>
                                    <asp:GridView ID="gridCheckListTop2" runat="server" AutoGenerateColumns="false" ShowHeader="false">
                                        <Columns><asp:TemplateField><ItemTemplate><a href="#" onclick="fp_SelectPhase('<%# Eval("project_phase_id") %>', '<%# HttpUtility.JavaScriptStringEncode(Eval("phase_name") & "") %>'); return false;"><%# Eval("phase_name") %></a></ItemTemplate></asp:TemplateField></Columns>
                                    </asp:GridView>
                                </ItemTemplate></asp:TemplateField>
                                <asp:BoundField DataField="clc_tasks_percent" HeaderText="Progress %" />
                            </Columns>
                        </asp:GridView>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="budget_hours" HeaderText="Budget hrs" SortExpression="budget_hours" DataFormatString="{0:0.##}" />
                <asp:BoundField DataField="clc_tasks_budget_hours" HeaderText="Task budget hrs" SortExpression="clc_tasks_budget_hours" DataFormatString="{0:0.##}" />
                <asp:BoundField DataField="clc_actual_hours" HeaderText="Actual hrs" SortExpression="clc_actual_hours" DataFormatString="{0:0.##}" />
                <asp:BoundField DataField="clc_tasks_percent" HeaderText="Progress %" SortExpression="clc_tasks_percent" />
                <asp:BoundField DataField="clc_tasks_percent_estimated" HeaderText="Estimated %" SortExpression="clc_tasks_percent_estimated" />
            </Columns>
        </asp:GridView>
        Totals: <asp:Label ID="lblTotBudHrs" runat="server" /> <asp:Label ID="lblTotTaskBudHrs" runat="server" /> <asp:Label ID="lblTotActHrs" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
        <asp:Panel ID="pnlCheckListsBottom" runat="server">
            <iframe id="ifBottom" name="ifBottom" style="width:100%;height:520px;border:0"></iframe>
        </asp:Panel>
        <asp:HiddenField ID="hdnSelectedPhaseId" runat="server" />
        <asp:HiddenField ID="hndParentId" runat="server" />
        <asp:Panel ID="sysInfocontainer" runat="server">
            <asp:HiddenField ID="sysDecimalSeperator" runat="server" />
            <asp:HiddenField ID="sysGroupSeperator" runat="server" />
            <asp:HiddenField ID="sysTestValue" runat="server" />
            <asp:HiddenField ID="sysSymbol" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
