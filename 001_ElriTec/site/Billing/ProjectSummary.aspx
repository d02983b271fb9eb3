<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectSummary.aspx.vb" Inherits="ElriTec.ProjectSummary" %>
<%-- Project billing sub-tab "Summary": budget against actual and invoiced, by phase and by job code, with grand totals; print. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project summary</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <div>Client <asp:TextBox ID="billingclientTxt" runat="server" ReadOnly="true" /></div>
        <span>perhourtext: <asp:Label ID="lblperhourtext" runat="server" /></span>
        <div><asp:LinkButton ID="rptProjectSummary" runat="server" Text="Print project summary" /></div>
        <span>dollardhrdbudget: <asp:Label ID="dollardhrdbudget" runat="server" /></span>
        <span>dollarhours: <asp:Label ID="dollarhours" runat="server" /></span>
        <h4>Phases</h4>
        <asp:GridView ID="grdprojectPhase" runat="server" AutoGenerateColumns="False" ShowHeader="True">
            <Columns>
                <asp:BoundField DataField="phase_name" HeaderText="Phase" />
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="lblBudPer" runat="server" Text='<%# If(IsDBNull(Eval("clc_budget_percent")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("clc_budget_percent")))) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="budget_hours" HeaderText="Budget hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_rate" HeaderText="Rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="BudFeeExp" HeaderText="Budget fee" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="BudHourlyFee" HeaderText="Budget hourly" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="lblPrjActPct" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("ActPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="BasicHours" HeaderText="Actual hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActRate" HeaderText="Actual rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActFeeExp" HeaderText="Actual fee/exp" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:Label ID="lblInvPct" runat="server" Text='<%# If(IsDBNull(Eval("InvPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("InvPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="InvFeeExp" HeaderText="Invoiced fee" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvHRFee" HeaderText="Invoiced hourly" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvRem" HeaderText="Remaining" DataFormatString="{0:0.00}" />
                <asp:TemplateField><ItemTemplate><asp:GridView ID="grdprojectPhase1" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:BoundField DataField="phase_name" HeaderText="Phase" />
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="lblBudPer" runat="server" Text='<%# If(IsDBNull(Eval("clc_budget_percent")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("clc_budget_percent")))) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="budget_hours" HeaderText="Budget hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_rate" HeaderText="Rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="BudFeeExp" HeaderText="Budget fee" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="BudHourlyFee" HeaderText="Budget hourly" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="lblPrjActPct" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("ActPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="BasicHours" HeaderText="Actual hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActRate" HeaderText="Actual rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActFeeExp" HeaderText="Actual fee/exp" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:Label ID="lblInvPct" runat="server" Text='<%# If(IsDBNull(Eval("InvPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("InvPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="InvFeeExp" HeaderText="Invoiced fee" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvHRFee" HeaderText="Invoiced hourly" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvRem" HeaderText="Remaining" DataFormatString="{0:0.00}" />
                <asp:TemplateField><ItemTemplate><asp:GridView ID="grdprojectPhase2" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:BoundField DataField="phase_name" HeaderText="Phase" />
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="lblBudPer" runat="server" Text='<%# If(IsDBNull(Eval("clc_budget_percent")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("clc_budget_percent")))) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="budget_hours" HeaderText="Budget hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_rate" HeaderText="Rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="BudFeeExp" HeaderText="Budget fee" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="BudHourlyFee" HeaderText="Budget hourly" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="lblPrjActPct" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("ActPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="BasicHours" HeaderText="Actual hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActRate" HeaderText="Actual rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActFeeExp" HeaderText="Actual fee/exp" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:Label ID="lblInvPct" runat="server" Text='<%# If(IsDBNull(Eval("InvPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("InvPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="InvFeeExp" HeaderText="Invoiced fee" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvHRFee" HeaderText="Invoiced hourly" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvRem" HeaderText="Remaining" DataFormatString="{0:0.00}" />
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <span>Label1: <asp:Label ID="Label1" runat="server" /></span>
        <span>Label2: <asp:Label ID="Label2" runat="server" /></span>
        <span>Label3: <asp:Label ID="Label3" runat="server" /></span>
        <span>bHrFees: <asp:Label ID="lblbHrFees" runat="server" /></span>
        <span>Label4: <asp:Label ID="Label4" runat="server" /></span>
        <span>aPercent: <asp:Label ID="lblaPercent" runat="server" /></span>
        <span>ActHrs: <asp:Label ID="lblActHrs" runat="server" /></span>
        <span>actRate: <asp:Label ID="lblactRate" runat="server" /></span>
        <span>AFeeExp: <asp:Label ID="lblAFeeExp" runat="server" /></span>
        <span>IPercent: <asp:Label ID="lblIPercent" runat="server" /></span>
        <span>IhrsFee: <asp:Label ID="lblIhrsFee" runat="server" /></span>
        <span>IfeeExp: <asp:Label ID="lblIfeeExp" runat="server" /></span>
        <span>remain: <asp:Label ID="lblremain" runat="server" /></span>
        <span>jobCodeHourlyRadiotext: <asp:Label ID="jobCodeHourlyRadiotext" runat="server" /></span>
        <span>dollarhoursbudgetAdd: <asp:Label ID="dollarhoursbudgetAdd" runat="server" /></span>
        <span>dollarActhours: <asp:Label ID="dollarActhours" runat="server" /></span>
        <h4>Job codes</h4>
        <asp:GridView ID="grdprojectjobcode" runat="server" AutoGenerateColumns="False" ShowHeader="True">
            <Columns>
                <asp:BoundField DataField="job_code_name" HeaderText="Job code" />
                <asp:BoundField DataField="budget_hours" HeaderText="Budget hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_rate" HeaderText="Budget rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_fees" HeaderText="Budget fee" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="lblJCActPercent" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("ActPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="AddHours" HeaderText="Actual hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActRate" HeaderText="Actual rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="FeeExp" HeaderText="Actual fee" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:Label ID="lblInvPercent" runat="server" Text='<%# If(IsDBNull(Eval("InvPct")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("InvPct")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="InvFee" HeaderText="Invoiced" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvRem" HeaderText="Remaining" DataFormatString="{0:0.00}" />
                <asp:TemplateField><ItemTemplate><asp:GridView ID="grdprojectjobcode1" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="JobCodeGrdN_RowBound">
            <Columns>
                <asp:BoundField DataField="job_code_name" HeaderText="Job code" />
                <asp:BoundField DataField="budget_hours" HeaderText="Budget hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_rate" HeaderText="Budget rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_fees" HeaderText="Budget fee" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="lblJCActPercent" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("ActPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="AddHours" HeaderText="Actual hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActRate" HeaderText="Actual rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="FeeExp" HeaderText="Actual fee" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:Label ID="lblInvPercent" runat="server" Text='<%# If(IsDBNull(Eval("InvPct")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("InvPct")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="InvFee" HeaderText="Invoiced" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvRem" HeaderText="Remaining" DataFormatString="{0:0.00}" />
                <asp:TemplateField><ItemTemplate><asp:GridView ID="grdprojectjobcode2" runat="server" AutoGenerateColumns="False" ShowHeader="False" OnRowDataBound="JobCodeGrdN_RowBound">
            <Columns>
                <asp:BoundField DataField="job_code_name" HeaderText="Job code" />
                <asp:BoundField DataField="budget_hours" HeaderText="Budget hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_rate" HeaderText="Budget rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="budget_fees" HeaderText="Budget fee" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="lblJCActPercent" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("ActPerc")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="AddHours" HeaderText="Actual hours" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ActRate" HeaderText="Actual rate" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="FeeExp" HeaderText="Actual fee" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:Label ID="lblInvPercent" runat="server" Text='<%# If(IsDBNull(Eval("InvPct")), "", Convert.ToString(Math.Round(Convert.ToDouble(Eval("InvPct")) * 100)) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="InvFee" HeaderText="Invoiced" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="InvRem" HeaderText="Remaining" DataFormatString="{0:0.00}" />
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <span>jbhours: <asp:Label ID="lbljbhours" runat="server" /></span>
        <span>jbudgetrate: <asp:Label ID="lbljbudgetrate" runat="server" /></span>
        <span>jb_feeexp: <asp:Label ID="lbljb_feeexp" runat="server" /></span>
        <span>Label5: <asp:Label ID="Label5" runat="server" /></span>
        <span>jahours: <asp:Label ID="lbljahours" runat="server" /></span>
        <span>jbAvgActaulRate: <asp:Label ID="lbljbAvgActaulRate" runat="server" /></span>
        <span>jaFeeEXp: <asp:Label ID="lbljaFeeEXp" runat="server" /></span>
        <span>Label6: <asp:Label ID="Label6" runat="server" /></span>
        <span>jiFee: <asp:Label ID="lbljiFee" runat="server" /></span>
        <span>jiremain: <asp:Label ID="lbljiremain" runat="server" /></span>
        <span>GrandBPercent: <asp:Label ID="lblGrandBPercent" runat="server" /></span>
        <span>GrandBHrs: <asp:Label ID="lblGrandBHrs" runat="server" /></span>
        <span>GrandBHourRate: <asp:Label ID="lblGrandBHourRate" runat="server" /></span>
        <span>GrandBFeeExpFee: <asp:Label ID="lblGrandBFeeExpFee" runat="server" /></span>
        <span>GrandBHrFee: <asp:Label ID="lblGrandBHrFee" runat="server" /></span>
        <span>Label7: <asp:Label ID="Label7" runat="server" /></span>
        <span>GrandAHrs: <asp:Label ID="lblGrandAHrs" runat="server" /></span>
        <span>GrandAHourRate: <asp:Label ID="lblGrandAHourRate" runat="server" /></span>
        <span>GrandAFeeExp: <asp:Label ID="lblGrandAFeeExp" runat="server" /></span>
        <span>GrandInvPercent: <asp:Label ID="lblGrandInvPercent" runat="server" /></span>
        <span>GrandInvFeeExp: <asp:Label ID="lblGrandInvFeeExp" runat="server" /></span>
        <span>GrandInvHRFee: <asp:Label ID="lblGrandInvHRFee" runat="server" /></span>
        <span>GrandRem: <asp:Label ID="lblGrandRem" runat="server" /></span>
        <asp:Panel ID="sysInfocontainer" runat="server" style="display:none"></asp:Panel>
        <asp:HiddenField ID="sysDecimalSeperator" runat="server" />
        <asp:HiddenField ID="sysGroupSeperator" runat="server" />
        <asp:HiddenField ID="sysTestValue" runat="server" />
        <asp:HiddenField ID="sysSymbol" runat="server" />
        <asp:HiddenField ID="hdnviewslipvalue" runat="server" />
        <asp:HiddenField ID="hdnClientId" runat="server" />
    </form>
</body>
</html>
