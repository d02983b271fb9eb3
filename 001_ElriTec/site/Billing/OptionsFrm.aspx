<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="OptionsFrm.aspx.vb" Inherits="ElriTec.OptionsFrm" %>
<%-- Invoice options and generation form (the older variant of the project's billing options): method, adjustments, tax,
     format and output; continue creates a draft; view, delete, finalize the draft. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Invoice options</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body onload="fp_OptionsInit()">
    <form id="form1" runat="server">
        <div>InvoiceMethodLst: <asp:DropDownList ID="InvoiceMethodLst" runat="server" onchange="fp_SetVal('hdnInvMethod', this.value)">
                <asp:ListItem Value="HourlyRate" Text="Hourly Rate" /><asp:ListItem Value="ss" Text="Stipulated Sum" /><asp:ListItem Value="poc" Text="Percent of Construction" />
                <asp:ListItem Value="mod/DPE" Text="Multiple of DSE/DPE" /><asp:ListItem Value="UnitCost" Text="Unit Cost" />
            </asp:DropDownList></div>
        <div><asp:CheckBox ID="hourlyCapChk" runat="server" Text="Cap" /></div>
        <asp:Label ID="lblAmt" runat="server" />
        <div>hourlyAmountTxb: <asp:TextBox ID="hourlyAmountTxb" runat="server" Columns="8" /></div>
        <div>hourlySlpAdjLst: <asp:DropDownList ID="hourlySlpAdjLst" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Each slip" /><asp:ListItem Value="2" Text="Invoice total" /></asp:DropDownList></div>
        <asp:Label ID="lblhAdj" runat="server" />
        <div>hourlyAdjbyLst: <asp:DropDownList ID="hourlyAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList></div>
        <div>hourlyAdjTxb: <asp:TextBox ID="hourlyAdjTxb" runat="server" Columns="6" /></div>
        <asp:Label ID="Label3" runat="server" />
        <div>hourlyApplytoLst: <asp:DropDownList ID="hourlyApplytoLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList></div>
        <div>hourlyAdjDescTxb: <asp:TextBox ID="hourlyAdjDescTxb" runat="server" /></div>
        <div>ssamountTxb: <asp:TextBox ID="ssamountTxb" runat="server" Columns="8" /></div>
        <div>ssAdjbyLst: <asp:DropDownList ID="ssAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList></div>
        <div>ssAdjTxb: <asp:TextBox ID="ssAdjTxb" runat="server" Columns="6" /></div>
        <div>ssApplytoLst: <asp:DropDownList ID="ssApplytoLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList></div>
        <div>ssAdjDescTxb: <asp:TextBox ID="ssAdjDescTxb" runat="server" /></div>
        <div><asp:CheckBox ID="modcapChk" runat="server" Text="Cap" /></div>
        <asp:Label ID="modAmountlbl" runat="server" />
        <div>modAmountTxb: <asp:TextBox ID="modAmountTxb" runat="server" Columns="8" /></div>
        <div>modrateTxb: <asp:TextBox ID="modrateTxb" runat="server" Columns="5" /></div>
        <div>modLst: <asp:DropDownList ID="modLst" runat="server"><asp:ListItem>DSE</asp:ListItem><asp:ListItem>DPE</asp:ListItem></asp:DropDownList></div>
        <div>modAdjLst: <asp:DropDownList ID="modAdjLst" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Each slip" /><asp:ListItem Value="2" Text="Invoice total" /></asp:DropDownList></div>
        <asp:Label ID="TextBox2" runat="server" />
        <div>modAdjbyLst: <asp:DropDownList ID="modAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList></div>
        <div>modAdjVal: <asp:TextBox ID="modAdjVal" runat="server" Columns="6" /></div>
        <div>modApplytoLst: <asp:DropDownList ID="modApplytoLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList></div>
        <div>modAdjDescTxb: <asp:TextBox ID="modAdjDescTxb" runat="server" /></div>
        <div>pocPercentTxb: <asp:TextBox ID="pocPercentTxb" runat="server" Columns="6" /></div>
        <div>pocValueTxb: <asp:TextBox ID="pocValueTxb" runat="server" Columns="10" /></div>
        <div>pocfeeTxb: <asp:TextBox ID="pocfeeTxb" runat="server" Columns="10" ReadOnly="true" /></div>
        <div>pocAdjbyLst: <asp:DropDownList ID="pocAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList></div>
        <div>pocAdjTxb: <asp:TextBox ID="pocAdjTxb" runat="server" Columns="6" /></div>
        <div>pocApplyLst: <asp:DropDownList ID="pocApplyLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList></div>
        <div>pocDescTxb: <asp:TextBox ID="pocDescTxb" runat="server" /></div>
        <div>unitcostsizeTxb: <asp:TextBox ID="unitcostsizeTxb" runat="server" Columns="6" /></div>
        <div>unitcostsizeLst: <asp:DropDownList ID="unitcostsizeLst" runat="server"><asp:ListItem>Sq Ft</asp:ListItem><asp:ListItem>Sq M</asp:ListItem><asp:ListItem>Units</asp:ListItem></asp:DropDownList></div>
        <div>unitcostrateTxb: <asp:TextBox ID="unitcostrateTxb" runat="server" Columns="6" /></div>
        <div>unitcostRateLst: <asp:DropDownList ID="unitcostRateLst" runat="server"><asp:ListItem>Sq Ft</asp:ListItem><asp:ListItem>Sq M</asp:ListItem><asp:ListItem>Units</asp:ListItem></asp:DropDownList></div>
        <div>unitcostamountTxb: <asp:TextBox ID="unitcostamountTxb" runat="server" Columns="10" onchange="fp_SetVal('hdnUCAmt', this.value)" /></div>
        <div>unitcostAdjbyLst: <asp:DropDownList ID="unitcostAdjbyLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList></div>
        <div>unitcostAdjTxt: <asp:TextBox ID="unitcostAdjTxt" runat="server" Columns="6" /></div>
        <div>unitcostApplyLst: <asp:DropDownList ID="unitcostApplyLst" runat="server"><asp:ListItem Value="0" Text="Time" /><asp:ListItem Value="1" Text="Expenses" /><asp:ListItem Value="2" Text="Total" /></asp:DropDownList></div>
        <div>unitcostDescTxt: <asp:TextBox ID="unitcostDescTxt" runat="server" /></div>
        <div>pmarkupLst: <asp:DropDownList ID="pmarkupLst" runat="server"><asp:ListItem Value="0" Text="%" /><asp:ListItem Value="1" Text="$" /></asp:DropDownList></div>
        <div>expmarkupTxb: <asp:TextBox ID="expmarkupTxb" runat="server" Columns="6" /></div>
        <div>cmbShow: <asp:DropDownList ID="cmbShow" runat="server"><asp:ListItem Value="0" Text="None" /><asp:ListItem Value="1" Text="Slips" /><asp:ListItem Value="2" Text="Project summary" /></asp:DropDownList></div>
        <div><asp:CheckBox ID="includeStatementChk" runat="server" Text="Include statement" /></div>
        <div><asp:CheckBox ID="showretainerChk" runat="server" Text="Show retainer" /></div>
        <div><asp:CheckBox ID="showfeeCalculationChk" runat="server" Text="Show fee calculation" /></div>
        <asp:RadioButton ID="showprojectbalanceRdo" runat="server" GroupName="balance" Text="showprojectbalance" />
        <asp:RadioButton ID="showinvoicetotalRdo" runat="server" GroupName="balance" Text="showinvoicetotal" />
        <asp:RadioButton ID="PdfRdo" runat="server" GroupName="output" Text="Pdf" />
        <asp:RadioButton ID="rtfRdo" runat="server" GroupName="output" Text="rtf" />
        <div><asp:Button ID="ViewDraftBtn" runat="server" Text="View draft" /></div>
        <div><asp:Button ID="DeleteDraftBtn" runat="server" Text="Delete draft" /></div>
        <div><asp:Button ID="FinalizeBtn" runat="server" Text="Finalize draft" /></div>
        <div><asp:LinkButton ID="lnkhelp" runat="server" Text="Help" /></div>
        <a id="lnkSaveInvOpts" runat="server" href="#">Save options</a>
        <div><asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="parent.parent.location='../Search/BillingSearch.aspx?Page=Billing';return false;" /></div>
        <div><asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="Invoice list" OnClientClick="parent.parent.location='../ListForms/InvoiceList.aspx?Page=Billing';return false;" /></div>
        <div>invoicetitleTxt: <asp:TextBox ID="invoicetitleTxt" runat="server" /></div>
        <div><asp:CheckBox ID="displayattopChk" runat="server" Text="at top" /></div>
        <div>invoicemessageTxt: <asp:TextBox ID="invoicemessageTxt" runat="server" Columns="40" /></div>
        <div><asp:Button ID="intrestBtn" runat="server" Text="Interest" /></div>
        <div><asp:Button ID="taxBtn" runat="server" Text="Tax" /></div>
        <div><asp:Button ID="invoiceformatBtn" runat="server" Text="Format" /></div>
        <asp:Label ID="formatin" runat="server" />
        <div>invoicetemplateLst: <asp:DropDownList ID="invoicetemplateLst" runat="server" /></div>
        <asp:Label ID="Label14" runat="server" />
        <div>cutofstartdateTxt: <asp:TextBox ID="cutofstartdateTxt" runat="server" Columns="10" onchange="fp_SetVal('hdncutofstartdate', this.value)" /></div>
        <asp:Label ID="Label11" runat="server" />
        <div>cutofenddateTxt: <asp:TextBox ID="cutofenddateTxt" runat="server" Columns="10" onchange="fp_SetVal('hdncutofenddate', this.value)" /></div>
        <asp:Label ID="Label12" runat="server" />
        <asp:Label ID="Label13" runat="server" />
        <div>invoicedateTxt: <asp:TextBox ID="invoicedateTxt" runat="server" Columns="10" onchange="fp_SetVal('hdninvoicedate', this.value)" /></div>
        <div><asp:Button ID="invoicecancelBtn" runat="server" Text="Cancel" OnClientClick="return fp_OptionsCancelNewInvoice();" /></div>
        <div><asp:Button ID="ContinueBtn" runat="server" Text="Create draft" /></div>
        <asp:HiddenField ID="hdncutofstartdate" runat="server" />
        <asp:HiddenField ID="hdncutofenddate" runat="server" />
        <asp:HiddenField ID="hdninvoicedate" runat="server" />
        <asp:Panel ID="pnlsliptax" runat="server"></asp:Panel>
        <div>ddlTaxType: <asp:DropDownList ID="ddlTaxType" runat="server"><asp:ListItem Value="no_tax" Text="No tax" /><asp:ListItem Value="flat_rate" Text="Flat rate" /><asp:ListItem Value="two_rates" Text="Two rates" /><asp:ListItem Value="slip_specific" Text="Slip specific" /></asp:DropDownList></div>
        <asp:Label ID="lblCstmTaxPST" runat="server" />
        <div>txtapplyPST: <asp:TextBox ID="txtapplyPST" runat="server" Columns="6" /></div>
        <asp:Label ID="lblCstmTaxGST" runat="server" />
        <div>txtapplyGST: <asp:TextBox ID="txtapplyGST" runat="server" Columns="6" /></div>
        <div id="div_TEGrid" runat="server"><asp:GridView ID="gridDetails" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:TemplateField HeaderText="Job code"><ItemTemplate><%# Eval("job_code_name") %><asp:HiddenField ID="jcid" runat="server" Value='<%# Eval("project_job_code_id") %>' /></ItemTemplate></asp:TemplateField>
                        <asp:TemplateField HeaderText="Rate %"><ItemTemplate><asp:TextBox ID="txtRate" runat="server" Columns="6" Text='<%# Convert.ToDouble(Eval("tax_slipspecific_rate")) * 100 %>' /></ItemTemplate></asp:TemplateField>
                        <asp:TemplateField HeaderText="Rate 1"><ItemTemplate><asp:CheckBox ID="chkPST" runat="server" Checked='<%# Convert.ToString(Eval("tax_tworates_userate1")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                        <asp:TemplateField HeaderText="Rate 2"><ItemTemplate><asp:CheckBox ID="chkGST" runat="server" Checked='<%# Convert.ToString(Eval("tax_tworates_userate2")) = "1" %>' /></ItemTemplate></asp:TemplateField>
                    </Columns>
                </asp:GridView></div>
        <div><asp:Button ID="btntaxdone" runat="server" Text="Save tax" /></div>
        <div><asp:Button ID="btntaxOk" runat="server" Text="OK" /></div>
        <asp:Panel ID="pnlMsgbox" runat="server"></asp:Panel>
        <asp:Label ID="lblBugMsg" runat="server" />
        <div><asp:Button ID="pnlBtnChange" runat="server" Text="Change" OnClientClick="return false;" /></div>
        <div><asp:Button ID="pnlBtnBudget" runat="server" Text="Budget" OnClientClick="return false;" /></div>
        <div><asp:Button ID="pnlBtnCancel" runat="server" Text="Cancel" OnClientClick="return false;" /></div>
        <asp:HiddenField ID="hdnBudFeeType" runat="server" />
        <asp:HiddenField ID="hdnInvMethod" runat="server" />
    </form>
</body>
</html>
