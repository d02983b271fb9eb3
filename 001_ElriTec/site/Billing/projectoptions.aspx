<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectOptions.aspx.vb" Inherits="ElriTec.ProjectOptions" %>
<%-- Project billing sub-tab "Options": invoice method and its figures, adjustments, expenses, terms, tax, invoice format and output;
     new invoice (dates, number) creates a draft; view, delete, finalize (also with retainer) the draft. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project billing options</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } fieldset { margin: 4px 0; }</style>
</head>
<body onload="fp_OptionsInit()">
    <form id="form1" runat="server">
        <div>
            <asp:LinkButton ID="NewInvLnk" runat="server" Text="New invoice" OnClientClick="return fp_OptionsNewInvoice();" /> |
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" /> |
            <asp:LinkButton ID="lnkViewDraft" runat="server" Text="View draft" /> |
            <asp:LinkButton ID="lnkDelDraft" runat="server" Text="Delete draft" OnClientClick="return confirm('Delete the draft invoice?');" /> |
            <asp:LinkButton ID="lnkFinDraft" runat="server" Text="Finalize draft" /> |
            <asp:LinkButton ID="lnkFinRetDraft" runat="server" Text="Finalize draft with retainer" /> |
            <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="Invoice list" OnClientClick="parent.parent.location='../ListForms/InvoiceList.aspx?Page=Billing';return false;" /> |
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="parent.parent.location='../Search/BillingSearch.aspx?Page=Billing';return false;" />
        </div>
        <fieldset><legend>Invoice method</legend>
            <asp:DropDownList ID="InvoiceMethodLst" runat="server" onchange="fp_SetVal('hdnInvMethod', this.value)">
                <asp:ListItem Value="HourlyRate" Text="Hourly Rate" /><asp:ListItem Value="ss" Text="Stipulated Sum" /><asp:ListItem Value="poc" Text="Percent of Construction" />
                <asp:ListItem Value="mod/DPE" Text="Multiple of DSE/DPE" /><asp:ListItem Value="UnitCost" Text="Unit Cost" />
            </asp:DropDownList>
            <div>Hourly: <asp:CheckBox ID="hourlyCapChk" runat="server" Text="Cap" /> <asp:Label ID="lblAmt" runat="server" Text="amount" /> <asp:TextBox ID="hourlyAmountTxb" runat="server" Columns="8" /></div>
            <div>Stipulated sum: <asp:Label ID="Label6" runat="server" Text="fee" /> <asp:TextBox ID="ssamountTxb" runat="server" Columns="8" /></div>
            <div>Percent of construction: <asp:Label ID="lblpercnt" runat="server" Text="percent" /> <asp:TextBox ID="pocPercentTxb" runat="server" Columns="6" />
                <asp:Label ID="Label1" runat="server" Text="construction value" /> <asp:TextBox ID="pocValueTxb" runat="server" Columns="10" />
                <asp:Label ID="Label2" runat="server" Text="fee" /> <asp:TextBox ID="pocfeeTxb" runat="server" Columns="10" ReadOnly="true" /></div>
            <div>DSE/DPE: <asp:CheckBox ID="modcapChk" runat="server" Text="Cap" /> <asp:Label ID="modAmountlbl" runat="server" Text="amount" /> <asp:TextBox ID="modAmountTxb" runat="server" Columns="8" />
                <asp:Label ID="Label7" runat="server" Text="multiple" /> <asp:TextBox ID="modrateTxb" runat="server" Columns="5" />
                <asp:Label ID="Label34" runat="server" Text="of" /> <asp:DropDownList ID="modLst" runat="server"><asp:ListItem>DSE</asp:ListItem><asp:ListItem>DPE</asp:ListItem></asp:DropDownList></div>
            <div>Unit cost: <asp:Label ID="lblunitcostl" runat="server" Text="size" /> <asp:TextBox ID="unitcostsizeTxb" runat="server" Columns="6" />
                <asp:DropDownList ID="unitcostsizeLst" runat="server"><asp:ListItem>Sq Ft</asp:ListItem><asp:ListItem>Sq M</asp:ListItem><asp:ListItem>Units</asp:ListItem></asp:DropDownList>
                <asp:Label ID="Label8" runat="server" Text="rate" /> <asp:TextBox ID="unitcostrateTxb" runat="server" Columns="6" />
                <asp:DropDownList ID="unitcostRateLst" runat="server"><asp:ListItem>Sq Ft</asp:ListItem><asp:ListItem>Sq M</asp:ListItem><asp:ListItem>Units</asp:ListItem></asp:DropDownList>
                <asp:Label ID="Label9" runat="server" Text="amount" /> <asp:TextBox ID="unitcostamountTxb" runat="server" Columns="10" onchange="fp_SetVal('hdnUCAmt', this.value)" /></div>
        </fieldset>
        <fieldset><legend>Phases (fixed fee)</legend>
        <asp:Label ID="dollarPast" runat="server" /> / <asp:Label ID="dollarCurrent" runat="server" />
        <asp:GridView ID="ProjectPhaseGrd" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %>
                    <asp:HiddenField ID="hdnphaseid" runat="server" Value='<%# Eval("project_phase_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded_for_billing") %>' />
                    <asp:HiddenField ID="hdnActPerc" runat="server" Value='<%# Eval("ActPerc") %>' /><asp:HiddenField ID="hdnActHrs" runat="server" Value='<%# Eval("FeeExp") %>' />
                    <asp:HiddenField ID="hdnPastPercent" runat="server" Value='<%# Eval("clc_invoiced_percent") %>' /><asp:HiddenField ID="hdnlastinvoiced" runat="server" Value='<%# Eval("clc_invoiced_fees_fixed") %>' />
                    <asp:HiddenField ID="hdnremamt" runat="server" Value='<%# Eval("clc_invoiced_fees_remaining") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="percentagelbl" runat="server" Text='<%# Convert.ToString(Eval("clc_budget_percent")) & " %" %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="budget_fees_fixed" HeaderText="Budget" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="actualpercentlbl" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Eval("ActPerc") * 100) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="FeeExp" HeaderText="Actual" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Past %"><ItemTemplate><asp:Label ID="lblPastPercent" runat="server" Text='<%# If(IsDBNull(Eval("clc_invoiced_percent")), "", Convert.ToString(Eval("clc_invoiced_percent") * 100) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_invoiced_fees_fixed" HeaderText="Past" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Current %"><ItemTemplate><asp:TextBox ID="txtcurrpct" runat="server" Columns="5" Text='<%# If(IsDBNull(Eval("invoice_bill_percent")), "", Convert.ToString(Eval("invoice_bill_percent") * 100)) %>' data-budget='<%# Eval("budget_fees_fixed") %>' onchange="fp_PhaseCurrPct(this)" />
                    <asp:HiddenField ID="hdncurrinvpct" runat="server" Value='<%# Eval("invoice_bill_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Current"><ItemTemplate><asp:TextBox ID="txtcurramt" runat="server" Columns="8" Text='<%# Eval("invoice_bill_fees") %>' onchange="fp_PhaseCurrAmt(this)" />
                    <asp:HiddenField ID="hdncurramt" runat="server" Value='<%# Eval("invoice_bill_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_invoiced_fees_remaining" HeaderText="Remaining" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Show"><ItemTemplate><asp:CheckBox ID="showchkbox" runat="server" Checked='<%# Convert.ToString(Eval("flag_show_on_invoice")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="ProjectPhaseGrd1" runat="server" AutoGenerateColumns="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %>
                    <asp:HiddenField ID="hdnphaseid" runat="server" Value='<%# Eval("project_phase_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded_for_billing") %>' />
                    <asp:HiddenField ID="hdnActPerc" runat="server" Value='<%# Eval("ActPerc") %>' /><asp:HiddenField ID="hdnActHrs" runat="server" Value='<%# Eval("FeeExp") %>' />
                    <asp:HiddenField ID="hdnPastPercent" runat="server" Value='<%# Eval("clc_invoiced_percent") %>' /><asp:HiddenField ID="hdnlastinvoiced" runat="server" Value='<%# Eval("clc_invoiced_fees_fixed") %>' />
                    <asp:HiddenField ID="hdnremamt" runat="server" Value='<%# Eval("clc_invoiced_fees_remaining") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="percentagelbl" runat="server" Text='<%# Convert.ToString(Eval("clc_budget_percent")) & " %" %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="budget_fees_fixed" HeaderText="Budget" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="actualpercentlbl" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Eval("ActPerc") * 100) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="FeeExp" HeaderText="Actual" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Past %"><ItemTemplate><asp:Label ID="lblPastPercent" runat="server" Text='<%# If(IsDBNull(Eval("clc_invoiced_percent")), "", Convert.ToString(Eval("clc_invoiced_percent") * 100) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_invoiced_fees_fixed" HeaderText="Past" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Current %"><ItemTemplate><asp:TextBox ID="txtcurrpct" runat="server" Columns="5" Text='<%# If(IsDBNull(Eval("invoice_bill_percent")), "", Convert.ToString(Eval("invoice_bill_percent") * 100)) %>' data-budget='<%# Eval("budget_fees_fixed") %>' onchange="fp_PhaseCurrPct(this)" />
                    <asp:HiddenField ID="hdncurrinvpct" runat="server" Value='<%# Eval("invoice_bill_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Current"><ItemTemplate><asp:TextBox ID="txtcurramt" runat="server" Columns="8" Text='<%# Eval("invoice_bill_fees") %>' onchange="fp_PhaseCurrAmt(this)" />
                    <asp:HiddenField ID="hdncurramt" runat="server" Value='<%# Eval("invoice_bill_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_invoiced_fees_remaining" HeaderText="Remaining" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Show"><ItemTemplate><asp:CheckBox ID="showchkbox" runat="server" Checked='<%# Convert.ToString(Eval("flag_show_on_invoice")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField><ItemTemplate><asp:GridView ID="ProjectPhaseGrd2" runat="server" AutoGenerateColumns="False" OnRowDataBound="ProjectPhaseGrdN_RowBound">
            <Columns>
                <asp:TemplateField HeaderText="Phase"><ItemTemplate><%# Eval("phase_name") %>
                    <asp:HiddenField ID="hdnphaseid" runat="server" Value='<%# Eval("project_phase_id") %>' /><asp:HiddenField ID="hdnExpanded" runat="server" Value='<%# Eval("node_expanded_for_billing") %>' />
                    <asp:HiddenField ID="hdnActPerc" runat="server" Value='<%# Eval("ActPerc") %>' /><asp:HiddenField ID="hdnActHrs" runat="server" Value='<%# Eval("FeeExp") %>' />
                    <asp:HiddenField ID="hdnPastPercent" runat="server" Value='<%# Eval("clc_invoiced_percent") %>' /><asp:HiddenField ID="hdnlastinvoiced" runat="server" Value='<%# Eval("clc_invoiced_fees_fixed") %>' />
                    <asp:HiddenField ID="hdnremamt" runat="server" Value='<%# Eval("clc_invoiced_fees_remaining") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Budget %"><ItemTemplate><asp:Label ID="percentagelbl" runat="server" Text='<%# Convert.ToString(Eval("clc_budget_percent")) & " %" %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="budget_fees_fixed" HeaderText="Budget" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Actual %"><ItemTemplate><asp:Label ID="actualpercentlbl" runat="server" Text='<%# If(IsDBNull(Eval("ActPerc")), "", Convert.ToString(Eval("ActPerc") * 100) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="FeeExp" HeaderText="Actual" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Past %"><ItemTemplate><asp:Label ID="lblPastPercent" runat="server" Text='<%# If(IsDBNull(Eval("clc_invoiced_percent")), "", Convert.ToString(Eval("clc_invoiced_percent") * 100) & " %") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_invoiced_fees_fixed" HeaderText="Past" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Current %"><ItemTemplate><asp:TextBox ID="txtcurrpct" runat="server" Columns="5" Text='<%# If(IsDBNull(Eval("invoice_bill_percent")), "", Convert.ToString(Eval("invoice_bill_percent") * 100)) %>' data-budget='<%# Eval("budget_fees_fixed") %>' onchange="fp_PhaseCurrPct(this)" />
                    <asp:HiddenField ID="hdncurrinvpct" runat="server" Value='<%# Eval("invoice_bill_percent") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Current"><ItemTemplate><asp:TextBox ID="txtcurramt" runat="server" Columns="8" Text='<%# Eval("invoice_bill_fees") %>' onchange="fp_PhaseCurrAmt(this)" />
                    <asp:HiddenField ID="hdncurramt" runat="server" Value='<%# Eval("invoice_bill_fees") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="clc_invoiced_fees_remaining" HeaderText="Remaining" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Show"><ItemTemplate><asp:CheckBox ID="showchkbox" runat="server" Checked='<%# Convert.ToString(Eval("flag_show_on_invoice")) = "1" %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>

        <div>Totals: budget <asp:TextBox ID="txtTotBudPerc" runat="server" Columns="5" ReadOnly="true" /> <asp:TextBox ID="txtTotBudStip" runat="server" Columns="8" ReadOnly="true" />
            actual <asp:TextBox ID="txtTotActPerc" runat="server" Columns="5" ReadOnly="true" /> <asp:TextBox ID="txtTotActFee" runat="server" Columns="8" ReadOnly="true" />
            past <asp:TextBox ID="txtTotPastPerc" runat="server" Columns="5" ReadOnly="true" /> <asp:TextBox ID="txtTotPastAmt" runat="server" Columns="8" ReadOnly="true" />
            current <asp:TextBox ID="txtTotCurrPerc" runat="server" Columns="5" ReadOnly="true" /> <asp:TextBox ID="txtTotCurrAmt" runat="server" Columns="8" ReadOnly="true" />
            remaining <asp:TextBox ID="txtTotRem" runat="server" Columns="8" ReadOnly="true" /></div>
        </fieldset>
        <asp:Panel ID="divadjustment" runat="server" GroupingText="Adjustments">
            <div>Hourly: <asp:Label ID="Label10" runat="server" Text="Adjustment" />
                <asp:DropDownList ID="hourlySlpAdjLst" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Each slip" /><asp:ListItem Value="2" Text="Invoice total" /></asp:DropDownList>
                <asp:Label ID="lblhAdj" runat="server" Text="by" /> <asp:DropDownList ID="hourlyAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList>
                <asp:TextBox ID="hourlyAdjTxb" runat="server" Columns="6" />
                <asp:Label ID="lblHlyAppTo" runat="server" Text="apply to" /> <asp:DropDownList ID="hourlyApplytoLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList>
                <asp:Label ID="lblHlyDesc" runat="server" Text="description" /> <asp:TextBox ID="hourlyAdjDescTxb" runat="server" /></div>
            <div>DSE/DPE: <asp:Label ID="Label13" runat="server" Text="Adjustment" />
                <asp:DropDownList ID="modAdjLst" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Each slip" /><asp:ListItem Value="2" Text="Invoice total" /></asp:DropDownList>
                <asp:Label ID="Label5" runat="server" Text="by" /> <asp:DropDownList ID="modAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList>
                <asp:TextBox ID="modAdjVal" runat="server" Columns="6" />
                <asp:Label ID="lblModAppTo" runat="server" Text="apply to" /> <asp:DropDownList ID="modApplytoLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList>
                <asp:Label ID="lblModDesc" runat="server" Text="description" /> <asp:TextBox ID="modAdjDescTxb" runat="server" /></div>
            <div>Percent of construction: <asp:Label ID="Label15" runat="server" Text="Adjustment" />
                <asp:DropDownList ID="pocAdjLst" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Each slip" /><asp:ListItem Value="2" Text="Invoice total" /></asp:DropDownList>
                <asp:Label ID="Label16" runat="server" Text="by" /> <asp:DropDownList ID="pocAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList>
                <asp:TextBox ID="pocAdjTxb" runat="server" Columns="6" />
                <asp:Label ID="lblPocAppTo" runat="server" Text="apply to" /> <asp:DropDownList ID="pocApplyLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList>
                <asp:Label ID="lblPocDesc" runat="server" Text="description" /> <asp:TextBox ID="pocDescTxb" runat="server" /></div>
            <div>Stipulated sum: <asp:Label ID="Label17" runat="server" Text="Adjustment" />
                <asp:DropDownList ID="ssAdjLst" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Each slip" /><asp:ListItem Value="2" Text="Invoice total" /></asp:DropDownList>
                <asp:Label ID="Label19" runat="server" Text="by" /> <asp:DropDownList ID="ssAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList>
                <asp:TextBox ID="ssAdjTxb" runat="server" Columns="6" />
                <asp:Label ID="lblSSAppTo" runat="server" Text="apply to" /> <asp:DropDownList ID="ssApplytoLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList>
                <asp:Label ID="lblSSDesc" runat="server" Text="description" /> <asp:TextBox ID="ssAdjDescTxb" runat="server" /></div>
            <div>Unit cost: <asp:Label ID="Label4" runat="server" Text="Adjustment" />
                <asp:DropDownList ID="ucAdjLst" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Each slip" /><asp:ListItem Value="2" Text="Invoice total" /></asp:DropDownList>
                <asp:Label ID="Label21" runat="server" Text="by" /> <asp:DropDownList ID="unitcostAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList>
                <asp:TextBox ID="unitcostAdjTxt" runat="server" Columns="6" />
                <asp:Label ID="lblUCtAppTo" runat="server" Text="apply to" /> <asp:DropDownList ID="unitcostApplyLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList>
                <asp:Label ID="lblUCDes" runat="server" Text="description" /> <asp:TextBox ID="unitcostDescTxt" runat="server" /></div>
        </asp:Panel>
        <asp:Panel ID="divinvoice" runat="server" GroupingText="Expenses and statement">
            <asp:Label ID="lblexp" runat="server" Text="Expense markup" /> <asp:DropDownList ID="pmarkupLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList>
            <asp:TextBox ID="expmarkupTxb" runat="server" Columns="6" />
            <asp:Label ID="Label23" runat="server" Text="Optional report" /> <asp:DropDownList ID="cmbShow" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Slips" /><asp:ListItem Value="2" Text="Project summary" /></asp:DropDownList>
            <asp:CheckBox ID="includeStatementChk" runat="server" Text="Include statement" /> <asp:CheckBox ID="showretainerChk" runat="server" Text="Show retainer" />
            <asp:CheckBox ID="showfeeCalculationChk" runat="server" Text="Show fee calculation" />
        </asp:Panel>
        <asp:Panel ID="divintrest" runat="server" GroupingText="Terms and interest">
            <asp:Label ID="Label24" runat="server" Text="Payment terms" /> <asp:DropDownList ID="ddlpaymentterm" runat="server" />
            <asp:Label ID="Label25" runat="server" Text="Interest terms" /> <asp:DropDownList ID="ddlInterestTerm" runat="server" />
            <asp:Label ID="Label26" runat="server" Text="Annual rate" /> <asp:TextBox ID="txtannualrate" runat="server" Columns="6" /> <asp:CheckBox ID="chkompoundintrest" runat="server" Text="Compound" />
        </asp:Panel>
        <asp:Panel ID="divtax" runat="server" GroupingText="Tax">
            <asp:Label ID="Label29" runat="server" Text="Tax" />
            <asp:DropDownList ID="ddlTaxType" runat="server"><asp:ListItem Value="no_tax" Text="No tax" /><asp:ListItem Value="flat_rate" Text="Flat rate" /><asp:ListItem Value="two_rates" Text="Two rates" /><asp:ListItem Value="slip_specific" Text="Slip specific" /></asp:DropDownList>
            <asp:Label ID="lblCstmTaxPST" runat="server" Text="Rate 1 %" /> <asp:TextBox ID="txtapplyPST" runat="server" Columns="6" />
            <asp:Label ID="lblCstmTaxGST" runat="server" Text="Rate 2 %" /> <asp:TextBox ID="txtapplyGST" runat="server" Columns="6" />
            <asp:Label ID="lblTimeTax" runat="server" Text="Time %" /> <asp:TextBox ID="txtTimeTxt" runat="server" Columns="6" />
            <asp:Label ID="lblExpTax" runat="server" Text="Expenses %" /> <asp:TextBox ID="txtExpTxt" runat="server" Columns="6" />
            <asp:Button ID="btntaxdone" runat="server" Text="Save tax" />
            <div id="div_TEGrid" runat="server">
                <asp:GridView ID="gridDetails" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:TemplateField HeaderText="Job code"><ItemTemplate><%# Eval("job_code_name") %><asp:HiddenField ID="jcid" runat="server" Value='<%# Eval("project_job_code_id") %>' /></ItemTemplate></asp:TemplateField>
                        <asp:TemplateField HeaderText="Rate %"><ItemTemplate><asp:TextBox ID="txtRate" runat="server" Columns="6" Text='<%# Convert.ToDouble(Eval("tax_slipspecific_rate")) * 100 %>' /></ItemTemplate></asp:TemplateField>
                        <asp:TemplateField HeaderText="Rate 1"><ItemTemplate><asp:CheckBox ID="chkPST" runat="server" Checked='<%# Convert.ToString(Eval("tax_tworates_userate1")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                        <asp:TemplateField HeaderText="Rate 2"><ItemTemplate><asp:CheckBox ID="chkGST" runat="server" Checked='<%# Convert.ToString(Eval("tax_tworates_userate2")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                    </Columns>
                </asp:GridView>
            </div>
        </asp:Panel>
        <asp:Panel ID="divinvoiceformat" runat="server" GroupingText="Invoice format">
            <asp:Label ID="lbl" runat="server" Text="Summarize by" />
            <asp:DropDownList ID="invoicesummarizebyLst" runat="server"><asp:ListItem Value="0" Text="Project" /><asp:ListItem Value="1" Text="Phase" /><asp:ListItem Value="2" Text="Job code" /></asp:DropDownList>
            <div><asp:Label ID="Label27" runat="server" Text="Time" /> <asp:CheckBox ID="invoicetimeslipChk" runat="server" Text="Invoice time slips" />
                <asp:DropDownList ID="invoicetimeslipLst" runat="server"><asp:ListItem Value="0" Text="Detail" /><asp:ListItem Value="1" Text="Summary" /></asp:DropDownList>
                <asp:CheckBox ID="showhoursChk" runat="server" Text="Show hours" /> <asp:CheckBox ID="showrateChk" runat="server" Text="Show rate" /> <asp:CheckBox ID="showTaskForTime" runat="server" Text="Show task" /></div>
            <div><asp:Label ID="Label28" runat="server" Text="Expenses" /> <asp:CheckBox ID="invoiceexpenceChk" runat="server" Text="Invoice expense slips" />
                <asp:DropDownList ID="invoiceexpenceLst" runat="server"><asp:ListItem Value="0" Text="Detail" /><asp:ListItem Value="1" Text="Summary" /></asp:DropDownList>
                <asp:CheckBox ID="showquntyrateChk" runat="server" Text="Show quantity and rate" /></div>
            <div><asp:RadioButton ID="showprojectbalanceRdo" runat="server" GroupName="balance" Text="Show project balance" /> <asp:RadioButton ID="showinvoicetotalRdo" runat="server" GroupName="balance" Text="Show invoice total" /></div>
            <div><asp:Label ID="Label30" runat="server" Text="Title" /> <asp:TextBox ID="invoicetitleTxt" runat="server" />
                <asp:Label ID="Label37" runat="server" Text="Message" /> <asp:TextBox ID="invoicemessageTxt" runat="server" Columns="40" /> <asp:CheckBox ID="displayattopChk" runat="server" Text="at top" /></div>
        </asp:Panel>
        <asp:Panel ID="divinvoiceoutput" runat="server" GroupingText="Output">
            <asp:Label ID="formatin" runat="server" Text="Template" /> <asp:DropDownList ID="invoicetemplateLst" runat="server" />
            <asp:Label ID="lbo" runat="server" Text="Output" /> <asp:RadioButton ID="VwrRdo" runat="server" GroupName="output" Text="Viewer" />
            <asp:RadioButton ID="PdfRdo" runat="server" GroupName="output" Text="PDF" /> <asp:RadioButton ID="rtfRdo" runat="server" GroupName="output" Text="RTF" />
        </asp:Panel>
        <div id="divRetainer" runat="server">Retainer available <asp:TextBox ID="txtRetAvail" runat="server" Columns="8" ReadOnly="true" /> invoice <asp:TextBox ID="txtInvAmt" runat="server" Columns="8" ReadOnly="true" />
            apply <asp:TextBox ID="txtRetApply" runat="server" Columns="8" /> balance <asp:TextBox ID="txtInvBal" runat="server" Columns="8" ReadOnly="true" /></div>
        <div id="divNewInvoice" style="display:none; border:1px solid #888; padding:4px">
            <asp:Label ID="Label38" runat="server" Text="Slips from" /> <asp:TextBox ID="cutofstartdateTxt" runat="server" Columns="10" onchange="fp_SetVal('hdncutofstartdate', this.value)" />
            <asp:Label ID="Label39" runat="server" Text="to" /> <asp:TextBox ID="cutofenddateTxt" runat="server" Columns="10" onchange="fp_SetVal('hdncutofenddate', this.value)" />
            <asp:Label ID="Label41" runat="server" Text="Invoice date" /> <asp:TextBox ID="invoicedateTxt" runat="server" Columns="10" onchange="fp_SetVal('hdninvoicedate', this.value)" />
            <asp:Label ID="Label3" runat="server" Text="Number" /> <asp:TextBox ID="txtInvNum" runat="server" Columns="8" onchange="fp_SetVal('hdnCustInvNo', this.value)" />
            <asp:Label ID="Label40" runat="server" Text="" />
            <asp:Button ID="btnContinue" runat="server" Text="Create draft" />
            <asp:Button ID="invoicecancelBtn" runat="server" Text="Cancel" OnClientClick="return fp_OptionsCancelNewInvoice();" />
        </div>
        <asp:Panel ID="pnlMsgbox" runat="server" style="display:none"><asp:Label ID="lblBugMsg" runat="server" />
            <asp:Button ID="pnlBtnChange" runat="server" Text="Change" OnClientClick="return false;" /><asp:Button ID="pnlBtnBudget" runat="server" Text="Budget" OnClientClick="return false;" /><asp:Button ID="pnlBtnCancel" runat="server" Text="Cancel" OnClientClick="return false;" /></asp:Panel>
        <asp:HiddenField ID="hdnBudFeeType" runat="server" />
        <asp:HiddenField ID="hdnInvMethod" runat="server" />
        <asp:HiddenField ID="hdnInvTimeLst" runat="server" />
        <asp:HiddenField ID="hdnInvExpLst" runat="server" />
        <asp:HiddenField ID="hdnoptNew" runat="server" />
        <asp:HiddenField ID="hdnTaxArr" runat="server" />
        <asp:HiddenField ID="hdnSelTab" runat="server" />
        <asp:HiddenField ID="hdnProjType" runat="server" />
        <asp:HiddenField ID="hdnDraftInvNo" runat="server" />
        <asp:HiddenField ID="hdnMode" runat="server" />
        <asp:HiddenField ID="hdnPermitted" runat="server" />
        <asp:HiddenField ID="hdnDraftExists" runat="server" />
        <asp:HiddenField ID="hdnHelper" runat="server" />
        <asp:HiddenField ID="hdnUCAmt" runat="server" />
        <asp:HiddenField ID="hdnInvNo" runat="server" />
        <asp:HiddenField ID="hdnCustInvNo" runat="server" />
        <asp:HiddenField ID="hdncutofstartdate" runat="server" />
        <asp:HiddenField ID="hdncutofenddate" runat="server" />
        <asp:HiddenField ID="hdninvoicedate" runat="server" />
        <asp:HiddenField ID="hdnDetectChanges" runat="server" />
    </form>
</body>
</html>
