<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectBugdets.aspx.vb" Inherits="ElriTec.ProjectBugdets" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Project billing sub-tab "Budget": budgets by phase (percent, hours, rate, hourly and fixed fees) and by job code; save each. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project budget</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <span>billingclientTxt: <asp:TextBox ID="billingclientTxt" runat="server" Columns="8" ReadOnly="False" /></span>
        <asp:Label ID="Label6" runat="server" />
        Rows <asp:DropDownList ID="ddlNoOfRows" runat="server"><asp:ListItem>15</asp:ListItem><asp:ListItem>25</asp:ListItem></asp:DropDownList>
        <asp:LinkButton ID="lnksavephase" runat="server" Text="Save phases" /> |
        <asp:LinkButton ID="lnksavejobcode" runat="server" Text="Save job codes" /> |
        <asp:Label ID="phasenamelbl" runat="server" />
        <asp:RadioButton ID="rdobugdethour" runat="server" GroupName="budget" Text="bugdethour" />
        <asp:RadioButton ID="rdobugdetrate" runat="server" GroupName="budget" Text="bugdetrate" />
        <asp:Label ID="Label1" runat="server" />
        <asp:Label ID="dollarhours" runat="server" />
        <asp:RadioButton ID="rdobudgetpercent" runat="server" GroupName="fee" Text="budgetpercent" />
        <asp:RadioButton ID="rdobudgetfee" runat="server" GroupName="fee" Text="budgetfee" />
        <h4>Phases</h4>
        <asp:GridView ID="GrdProjectPhase" runat="server" AutoGenerateColumns="False" ShowHeader="True">
            <Columns>
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %> <a href="#" onclick="if (confirm('Delete this phase?')) __doPostBack('deletephase', '<%# Eval("project_phase_id") %>'); return false;">Delete</a><asp:HiddenField ID="pid" runat="server" Value='<%# Eval("project_phase_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_percent", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetpercent" runat="server" Value='<%# Eval("budget_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hours"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_hours", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdethours" runat="server" Value='<%# Eval("budget_hours") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetrate" runat="server" Value='<%# Eval("budget_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hourly fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees_hourly", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetfeehourly" runat="server" Value='<%# Eval("budget_fees_hourly") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Fixed fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees_fixed", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetfeefixed" runat="server" Value='<%# Eval("budget_fees_fixed") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Flags"><ItemTemplate><asp:CheckBox ID="chkhourlyfeeflag" runat="server" Text="Hourly" Checked='<%# Convert.ToString(Eval("flag_hourly_fee")) = "1" %>' /> <asp:CheckBox ID="chkflaghourlycap" runat="server" Text="Cap" Checked='<%# Convert.ToString(Eval("flag_hourly_cap")) = "1" %>' /> <asp:CheckBox ID="chkflag_active" runat="server" Text="Active" Checked='<%# Convert.ToString(Eval("flag_active")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="GrdProjectPhase1" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %> <a href="#" onclick="if (confirm('Delete this phase?')) __doPostBack('deletephase', '<%# Eval("project_phase_id") %>'); return false;">Delete</a><asp:HiddenField ID="pid" runat="server" Value='<%# Eval("project_phase_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_percent", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetpercent" runat="server" Value='<%# Eval("budget_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hours"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_hours", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdethours" runat="server" Value='<%# Eval("budget_hours") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetrate" runat="server" Value='<%# Eval("budget_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hourly fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees_hourly", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetfeehourly" runat="server" Value='<%# Eval("budget_fees_hourly") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Fixed fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees_fixed", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetfeefixed" runat="server" Value='<%# Eval("budget_fees_fixed") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Flags"><ItemTemplate><asp:CheckBox ID="chkhourlyfeeflag" runat="server" Text="Hourly" Checked='<%# Convert.ToString(Eval("flag_hourly_fee")) = "1" %>' /> <asp:CheckBox ID="chkflaghourlycap" runat="server" Text="Cap" Checked='<%# Convert.ToString(Eval("flag_hourly_cap")) = "1" %>' /> <asp:CheckBox ID="chkflag_active" runat="server" Text="Active" Checked='<%# Convert.ToString(Eval("flag_active")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="GrdProjectPhase2" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %> <a href="#" onclick="if (confirm('Delete this phase?')) __doPostBack('deletephase', '<%# Eval("project_phase_id") %>'); return false;">Delete</a><asp:HiddenField ID="pid" runat="server" Value='<%# Eval("project_phase_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_percent", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetpercent" runat="server" Value='<%# Eval("budget_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hours"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_hours", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdethours" runat="server" Value='<%# Eval("budget_hours") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetrate" runat="server" Value='<%# Eval("budget_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hourly fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees_hourly", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetfeehourly" runat="server" Value='<%# Eval("budget_fees_hourly") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Fixed fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees_fixed", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbugdetfeefixed" runat="server" Value='<%# Eval("budget_fees_fixed") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Flags"><ItemTemplate><asp:CheckBox ID="chkhourlyfeeflag" runat="server" Text="Hourly" Checked='<%# Convert.ToString(Eval("flag_hourly_fee")) = "1" %>' /> <asp:CheckBox ID="chkflaghourlycap" runat="server" Text="Cap" Checked='<%# Convert.ToString(Eval("flag_hourly_cap")) = "1" %>' /> <asp:CheckBox ID="chkflag_active" runat="server" Text="Active" Checked='<%# Convert.ToString(Eval("flag_active")) = "1" %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:HiddenField ID="hdnInvMethod" runat="server" />
        <asp:Label ID="Label2" runat="server" />
        <span>toalpercent: <asp:TextBox ID="txttoalpercent" runat="server" Columns="8" ReadOnly="False" /></span>
        <span>totalhours: <asp:TextBox ID="txttotalhours" runat="server" Columns="8" ReadOnly="False" /></span>
        <span>totalhorrate: <asp:TextBox ID="txttotalhorrate" runat="server" Columns="8" ReadOnly="False" /></span>
        <span>fixedfeetotal: <asp:TextBox ID="txtfixedfeetotal" runat="server" Columns="8" ReadOnly="False" /></span>
        <asp:HiddenField ID="hiddenusertotalbugdetfee" runat="server" />
        <span>hourlyfeetotal: <asp:TextBox ID="txthourlyfeetotal" runat="server" Columns="8" ReadOnly="False" /></span>
        <span>budgettoalfee: <asp:TextBox ID="txtbudgettoalfee" runat="server" Columns="8" ReadOnly="False" /></span>
        <asp:Label ID="Label3" runat="server" />
        <asp:Label ID="dollarActhrs" runat="server" />
        <h4>Job codes</h4>
        <asp:GridView ID="GrdjobCodes" runat="server" AutoGenerateColumns="False" ShowHeader="True">
            <Columns>
                <asp:TemplateField HeaderText="Job code"><ItemTemplate><%# Eval("job_code_name") %> <a href="#" onclick="if (confirm('Delete this job code?')) __doPostBack('deleteJobCode', '<%# Eval("project_job_code_id") %>'); return false;">Delete</a><asp:HiddenField ID="pjcid" runat="server" Value='<%# Eval("project_job_code_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hours"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_hours", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgethours" runat="server" Value='<%# Eval("budget_hours") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetrate" runat="server" Value='<%# Eval("budget_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetfees" runat="server" Value='<%# Eval("budget_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Bill rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("bill_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetfeesrate" runat="server" Value='<%# Eval("bill_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Flags"><ItemTemplate><asp:CheckBox ID="chkflagcap" runat="server" Text="Cap" Checked='<%# Convert.ToString(Eval("flag_cap")) = "1" %>' /> <asp:CheckBox ID="chkflag_active" runat="server" Text="Active" Checked='<%# Convert.ToString(Eval("flag_active")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="GrdjobCodes1" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="JobCodeGrdN_RowBound">
            <Columns>
                <asp:TemplateField HeaderText="Job code"><ItemTemplate><%# Eval("job_code_name") %> <a href="#" onclick="if (confirm('Delete this job code?')) __doPostBack('deleteJobCode', '<%# Eval("project_job_code_id") %>'); return false;">Delete</a><asp:HiddenField ID="pjcid" runat="server" Value='<%# Eval("project_job_code_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hours"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_hours", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgethours" runat="server" Value='<%# Eval("budget_hours") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetrate" runat="server" Value='<%# Eval("budget_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetfees" runat="server" Value='<%# Eval("budget_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Bill rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("bill_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetfeesrate" runat="server" Value='<%# Eval("bill_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Flags"><ItemTemplate><asp:CheckBox ID="chkflagcap" runat="server" Text="Cap" Checked='<%# Convert.ToString(Eval("flag_cap")) = "1" %>' /> <asp:CheckBox ID="chkflag_active" runat="server" Text="Active" Checked='<%# Convert.ToString(Eval("flag_active")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="GrdjobCodes2" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="JobCodeGrdN_RowBound">
            <Columns>
                <asp:TemplateField HeaderText="Job code"><ItemTemplate><%# Eval("job_code_name") %> <a href="#" onclick="if (confirm('Delete this job code?')) __doPostBack('deleteJobCode', '<%# Eval("project_job_code_id") %>'); return false;">Delete</a><asp:HiddenField ID="pjcid" runat="server" Value='<%# Eval("project_job_code_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Hours"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_hours", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgethours" runat="server" Value='<%# Eval("budget_hours") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetrate" runat="server" Value='<%# Eval("budget_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Fee"><ItemTemplate><input type="text" size="7" value='<%# Eval("budget_fees", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetfees" runat="server" Value='<%# Eval("budget_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Bill rate"><ItemTemplate><input type="text" size="7" value='<%# Eval("bill_rate", "{0:0.##}") %>' onchange="this.nextElementSibling.value = this.value" /><asp:HiddenField ID="hiddenbudgetfeesrate" runat="server" Value='<%# Eval("bill_rate") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Flags"><ItemTemplate><asp:CheckBox ID="chkflagcap" runat="server" Text="Cap" Checked='<%# Convert.ToString(Eval("flag_cap")) = "1" %>' /> <asp:CheckBox ID="chkflag_active" runat="server" Text="Active" Checked='<%# Convert.ToString(Eval("flag_active")) = "1" %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Label ID="Label4" runat="server" />
        <span>totaljobcodehour: <asp:TextBox ID="txttotaljobcodehour" runat="server" Columns="8" ReadOnly="False" /></span>
        <span>totalavgjobcodrate: <asp:TextBox ID="txttotalavgjobcodrate" runat="server" Columns="8" ReadOnly="False" /></span>
        <span>totaljobcodefee: <asp:TextBox ID="txttotaljobcodefee" runat="server" Columns="8" ReadOnly="False" /></span>
        <asp:HiddenField ID="hdnClientId" runat="server" />
        <asp:HiddenField ID="hdnProjectId" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server" style="display:none"></asp:Panel>
        <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
        <asp:HiddenField ID="CrGroupSeperator" runat="server" />
        <asp:HiddenField ID="crTestValue" runat="server" />
        <asp:HiddenField ID="CrSymbol" runat="server" />
        <asp:HiddenField ID="AODateFormat" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
        <asp:HiddenField ID="hdnFixedFeeToo" runat="server" />
        <asp:Panel ID="sysInfocontainer" runat="server" style="display:none"></asp:Panel>
        <asp:HiddenField ID="sysDecimalSeperator" runat="server" />
        <asp:HiddenField ID="sysGroupSeperator" runat="server" />
        <asp:HiddenField ID="sysTestValue" runat="server" />
        <asp:HiddenField ID="sysSymbol" runat="server" />
        <asp:HiddenField ID="hdnviewslipvalue" runat="server" />
        <asp:HiddenField ID="NumDecimalSeperator" runat="server" />
        <asp:HiddenField ID="NumGroupSeperator" runat="server" />
    </form>
</body>
</html>
