<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="BillingTax.aspx.vb" Inherits="ElriTec.BillingTax" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: BillingTax --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>ElriTec - Preferences: BillingTax</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:Label ID="Label12" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Label ID="Label1" runat="server" />
        <asp:TextBox ID="txtFederalTaxIDNo" runat="server" />
        <asp:Label ID="Label5" runat="server" />
        <asp:TextBox ID="txtStateTaxIDNo" runat="server" />
        <asp:Label ID="Label3" runat="server" />
        <asp:DropDownList ID="ddTaxMethod" runat="server" AutoPostBack="true"><asp:ListItem Value="no_tax">No tax</asp:ListItem><asp:ListItem Value="flat_rate">Flat rate</asp:ListItem><asp:ListItem Value="two_rates">Two rates</asp:ListItem><asp:ListItem Value="slip_specific">Slip specific</asp:ListItem></asp:DropDownList>
        <asp:Panel ID="pnlFlatRate" runat="server"></asp:Panel>
        <asp:TextBox ID="txtFlatRateLabel" runat="server" />
        <asp:TextBox ID="txtFlatRateRate" runat="server" />
        <asp:Label ID="Label13" runat="server" />
        <asp:Label ID="Label14" runat="server" />
        <asp:Label ID="Label15" runat="server" />
        <asp:Panel ID="pnlTwoRates" runat="server"></asp:Panel>
        <asp:Label ID="Label16" runat="server" />
        <asp:Label ID="Label17" runat="server" />
        <asp:Label ID="Label18" runat="server" />
        <asp:Label ID="Label19" runat="server" />
        <asp:TextBox ID="txtTwoRatesLabel1" runat="server" />
        <asp:TextBox ID="txtTwoRatesLabel2" runat="server" />
        <asp:TextBox ID="txtTwoRatesRate1" runat="server" />
        <asp:TextBox ID="txtTwoRatesRate2" runat="server" />
        <asp:Panel ID="pnlSlip" runat="server"></asp:Panel>
        <asp:Label ID="Label2" runat="server" />
        <asp:Label ID="Label4" runat="server" />
        <asp:Label ID="Label6" runat="server" />
        <asp:Label ID="Label7" runat="server" />
        <asp:TextBox ID="txtSlipLabel1" runat="server" />
        <asp:TextBox ID="txtSlipLabel2" runat="server" />
        <asp:TextBox ID="txtSlipRate1" runat="server" />
        <asp:TextBox ID="txtSlipRate2" runat="server" />
        <asp:CheckBox ID="chkSlipDefault1" runat="server" Text="chkSlipDefault1" />
        <asp:CheckBox ID="chkSlipDefault2" runat="server" Text="chkSlipDefault2" />
        <asp:Label ID="Label20" runat="server" />
        <asp:Panel ID="pnlGridTwoRates" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridExpense" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_job_code_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="description" HeaderText="Job code" />
                <asp:TemplateColumn HeaderText="Tax rate 1"><ItemTemplate><asp:CheckBox ID="chkTaxRate1" runat="server" Checked='<%# Not IsDBNull(Eval("use_tax_rate_1")) AndAlso CBool(Eval("use_tax_rate_1")) %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Tax rate 2"><ItemTemplate><asp:CheckBox ID="chkTaxRate2" runat="server" Checked='<%# Not IsDBNull(Eval("use_tax_rate_2")) AndAlso CBool(Eval("use_tax_rate_2")) %>' /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlGridSlip" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridSlip" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_job_code_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="description" HeaderText="Job code" />
                <asp:TemplateColumn HeaderText="Tax rate">
                    <ItemTemplate><asp:TextBox ID="txtTaxRate" runat="server" Text='<%# Eval("tax_rate_percent") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
