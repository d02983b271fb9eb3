<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectPhaseTable.aspx.vb" Inherits="ElriTec.ProjectPhaseTable" %>
<%-- Project phase grid popup: the project's phases (nested by parent) with budget and invoiced percent; select a phase. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project phases</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="TransactionDetailFrm" runat="server">
        <div><asp:Label ID="Label1" runat="server" Text="Phases" />
            <asp:ImageButton ID="expandbtn" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Expand" Width="16" />
            <asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Collapse" Width="16" /></div>
        <asp:GridView ID="ProjectPhaseGrd" runat="server" AutoGenerateColumns="False" DataKeyNames="project_phase_id" ShowHeader="True">
            <Columns>
                <asp:CommandField ShowSelectButton="True" />
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><asp:Label ID="phasename" runat="server" Text='<%# Eval("phase_name") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="percentagelbl" runat="server" Text='<%# If(IsDBNull(Eval("clc_budget_percent")), "", Convert.ToString(Eval("clc_budget_percent", "{0:0.00}"))) %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:TextBox ID="percentInvCompletedtxt" runat="server" Columns="6" Text='<%# Eval("invoice_bill_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Current amount"><ItemTemplate><asp:TextBox ID="invcurrentamunttxt" runat="server" Columns="8" Text='<%# Eval("invoice_bill_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="ProjectPhaseGrd1" runat="server" AutoGenerateColumns="False" DataKeyNames="project_phase_id" ShowHeader="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:CommandField ShowSelectButton="True" />
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><asp:Label ID="l1phasename" runat="server" Text='<%# Eval("phase_name") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="l1percentagelbl" runat="server" Text='<%# If(IsDBNull(Eval("clc_budget_percent")), "", Convert.ToString(Eval("clc_budget_percent", "{0:0.00}"))) %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:TextBox ID="l1percentInvCompletedtxt" runat="server" Columns="6" Text='<%# Eval("invoice_bill_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Current amount"><ItemTemplate><asp:TextBox ID="l1invcurrentamunttxt" runat="server" Columns="8" Text='<%# Eval("invoice_bill_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="ProjectPhaseGrd2" runat="server" AutoGenerateColumns="False" DataKeyNames="project_phase_id" ShowHeader="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:CommandField ShowSelectButton="True" />
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><asp:Label ID="l2phasename" runat="server" Text='<%# Eval("phase_name") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="l2percentagelbl" runat="server" Text='<%# If(IsDBNull(Eval("clc_budget_percent")), "", Convert.ToString(Eval("clc_budget_percent", "{0:0.00}"))) %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Invoiced %"><ItemTemplate><asp:TextBox ID="l2percentInvCompletedtxt" runat="server" Columns="6" Text='<%# Eval("invoice_bill_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Current amount"><ItemTemplate><asp:TextBox ID="l2invcurrentamunttxt" runat="server" Columns="8" Text='<%# Eval("invoice_bill_fees") %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
