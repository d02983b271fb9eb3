<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectSlips.aspx.vb" Inherits="ElriTec.ProjectSlips" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project slips</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="Div_TopToolbar" runat="server">
            <asp:Label ID="lblSlipType" runat="server" Text="Slips" />
            <asp:RadioButton ID="radTime" runat="server" GroupName="stype" Text="Time" Checked="true" onclick="fp_SlipType('T');" />
            <asp:RadioButton ID="radExpense" runat="server" GroupName="stype" Text="Expense" onclick="fp_SlipType('E');" />
            <asp:CheckBox ID="chkSlipRequireApproval" runat="server" AutoPostBack="true" Text="Slips require approval" />
            <asp:LinkButton ID="lnknew" runat="server" Text="New slip" />
            <asp:LinkButton ID="lnkclearfilterleft" runat="server" Text="Clear filter" />
            <asp:LinkButton ID="lnkclearfilterright" runat="server" Text="Clear phase" OnClientClick="document.getElementById('hdnphaseid').value=''; RefreshbottomGrid(); return false;" />
        </div>
        <div id="divTime">
        <asp:GridView ID="gridEmployee" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
            <Columns>
                <asp:TemplateField HeaderText="Employee"><ItemTemplate><asp:LinkButton ID="userName" runat="server" CommandName="Select" Text='<%# Eval("clc_user_name") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="user_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundField DataField="hours" HeaderText="Hours" DataFormatString="{0:0.##}" />
                <asp:TemplateField HeaderText="Amount"><ItemTemplate><asp:Label ID="lblEmployeeTimeAmount" runat="server" Text='<%# Eval("total", "{0:0.00}") %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:GridView ID="gridHours" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
            <Columns>
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %><asp:GridView ID="gridHours1" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridHoursN_RowBound"><Columns>                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %><asp:GridView ID="gridHours2" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridHoursN_RowBound"><Columns>                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget hrs"><ItemTemplate><asp:Label ID="lblHoursTimeBudget" runat="server" Text='<%# Eval("clc_budget_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Actual hrs"><ItemTemplate><asp:Label ID="lblHoursTimeActual" runat="server" Text='<%# Eval("clc_actual_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Remaining hrs"><ItemTemplate><asp:Label ID="lblHoursTimeRem" runat="server" Text='<%# Eval("clc_variance_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_actual_fees_total" HeaderText="Fees" DataFormatString="{0:0.00}" /></Columns></asp:GridView></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget hrs"><ItemTemplate><asp:Label ID="lblHoursTimeBudget" runat="server" Text='<%# Eval("clc_budget_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Actual hrs"><ItemTemplate><asp:Label ID="lblHoursTimeActual" runat="server" Text='<%# Eval("clc_actual_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Remaining hrs"><ItemTemplate><asp:Label ID="lblHoursTimeRem" runat="server" Text='<%# Eval("clc_variance_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_actual_fees_total" HeaderText="Fees" DataFormatString="{0:0.00}" /></Columns></asp:GridView></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget hrs"><ItemTemplate><asp:Label ID="lblHoursTimeBudget" runat="server" Text='<%# Eval("clc_budget_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Actual hrs"><ItemTemplate><asp:Label ID="lblHoursTimeActual" runat="server" Text='<%# Eval("clc_actual_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Remaining hrs"><ItemTemplate><asp:Label ID="lblHoursTimeRem" runat="server" Text='<%# Eval("clc_variance_hours", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_actual_fees_total" HeaderText="Fees" DataFormatString="{0:0.00}" />
            </Columns>
        </asp:GridView>
        </div>
        <div id="divExpense" style="display:none">
        <asp:GridView ID="gridexpense" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
            <Columns>
                <asp:CommandField ShowSelectButton="true" SelectText="Show" />
                <asp:BoundField DataField="account_code_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundField DataField="clc_slip_code" HeaderText="Expense code" />
                <asp:TemplateField HeaderText="Amount"><ItemTemplate><asp:Label ID="lblEmployeeExpenseAmount" runat="server" Text='<%# Eval("total", "{0:0.00}") %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:GridView ID="gridphaseexpense" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
            <Columns>
                <asp:CommandField ShowSelectButton="true" SelectText="Show" />
                <asp:BoundField DataField="project_phase_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %><asp:GridView ID="gridphaseexpense1" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridphaseexpenseN_RowBound"><Columns>                <asp:CommandField ShowSelectButton="true" SelectText="Show" />
                <asp:BoundField DataField="project_phase_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %><asp:GridView ID="gridphaseexpense2" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridphaseexpenseN_RowBound"><Columns>                <asp:CommandField ShowSelectButton="true" SelectText="Show" />
                <asp:BoundField DataField="project_phase_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Expenses"><ItemTemplate><asp:Label ID="lblTETotal" runat="server" Text='<%# Eval("clc_expenses", "{0:0.00}") %>' /><asp:Label ID="lblHoursTimeBudget" runat="server" /><asp:Label ID="lblHoursTimeActual" runat="server" /><asp:Label ID="lblHoursTimeRem" runat="server" /></ItemTemplate></asp:TemplateField></Columns></asp:GridView></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Expenses"><ItemTemplate><asp:Label ID="lblTETotal" runat="server" Text='<%# Eval("clc_expenses", "{0:0.00}") %>' /><asp:Label ID="lblHoursTimeBudget" runat="server" /><asp:Label ID="lblHoursTimeActual" runat="server" /><asp:Label ID="lblHoursTimeRem" runat="server" /></ItemTemplate></asp:TemplateField></Columns></asp:GridView></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Expenses"><ItemTemplate><asp:Label ID="lblTETotal" runat="server" Text='<%# Eval("clc_expenses", "{0:0.00}") %>' /><asp:Label ID="lblHoursTimeBudget" runat="server" /><asp:Label ID="lblHoursTimeActual" runat="server" /><asp:Label ID="lblHoursTimeRem" runat="server" /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        </div>
        <asp:Image ID="ImageButton1" runat="server" Visible="false" /><asp:Image ID="ImageButton4" runat="server" Visible="false" />
        <asp:Label ID="lblExpenseTotal" runat="server" />
        <iframe id="ifBottom" name="ifBottom" data-page="ProjectSlipsFilters.aspx" data-key="uid" data-fields="uid:hdnuserid,Pid:hdnphaseid,stype:hdnSliptype,parentID:hdnParentID" style="width:100%;height:420px;border:0"></iframe>
        <asp:HiddenField ID="hdnuserid" runat="server" />
        <asp:HiddenField ID="hdnphaseid" runat="server" />
        <asp:HiddenField ID="hdnSliptype" runat="server" Value="T" />
        <asp:HiddenField ID="hdnParentID" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server">
            <asp:HiddenField ID="CrSymbol" runat="server" /><asp:HiddenField ID="CrDecimalSeperator" runat="server" /><asp:HiddenField ID="CrGroupSeperator" runat="server" /><asp:HiddenField ID="crTestValue" runat="server" />
        </asp:Panel>
        <asp:HiddenField ID="AODateFormat" runat="server" />
        <asp:HiddenField ID="hdnviewslipvalue" runat="server" />
        <asp:Panel ID="sysInfocontainer" runat="server">
            <asp:HiddenField ID="sysDecimalSeperator" runat="server" /><asp:HiddenField ID="sysGroupSeperator" runat="server" /><asp:HiddenField ID="sysTestValue" runat="server" /><asp:HiddenField ID="sysSymbol" runat="server" />
        </asp:Panel>
        <script type="text/javascript">fp_SlipType(document.getElementById('hdnSliptype').value);</script>
    </form>
</body>
</html>
