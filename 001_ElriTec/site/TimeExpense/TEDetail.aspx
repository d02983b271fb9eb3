<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TEDetail.aspx.vb" Inherits="ElriTec.TEDetail" %>
<%-- "Time & Charges" tab of TimeAndExpense.aspx (?SlipID= opens a slip): one time or expense slip, saved with
     Add/Update (cmdAddUpdate) or Save (saveBtn); "Save & New" posts btnsaveNew. Approval (chkrequireApproval) shows for
     saved slips of projects that require it. The grid lists the day's slips; a row posts selctrowid with its index. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Time &amp; Charges</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } td { vertical-align: top; } #gridDetails tr { cursor: pointer; }</style>
</head>
<body onload="fp_TEDetailInit()">
    <form id="TeDeailForm" runat="server">
        <div id="Main" runat="server">
            <asp:Button ID="cmdAddUpdate" runat="server" Text="Add / Update" />
            <asp:Button ID="saveBtn" runat="server" Text="Save" />
            <input type="button" value="Save &amp; New" onclick="__doPostBack('btnsaveNew', '')" />
            <asp:Label ID="lblcurrent" runat="server" /> <asp:Label ID="lblresult" runat="server" />
            <div id="Div_EditableFields" runat="server">
                <asp:Panel ID="pnlTextFields" runat="server">
                    <table>
                        <tr>
                            <td><asp:Label ID="Label1" runat="server" Text="Employee" /></td>
                            <td><asp:TextBox ID="txtEmpName" runat="server" ReadOnly="true" />
                                <asp:DropDownList ID="ddlteemployee" runat="server" onchange="fp_TEDetailEmployee(this)" /></td>
                            <td><asp:Image ID="imgSlipstatus" runat="server" /> <asp:Label ID="lblTEStatus" runat="server" />
                                <asp:Label ID="lblStatus" runat="server" /> <asp:Label ID="lblInvoiceNumber" runat="server" />
                                <a id="lnkslipstatus" runat="server" href="#" onclick="__doPostBack('markasbilled', ''); return false;">Mark billed / unbilled</a></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label3" runat="server" Text="Project" /></td>
                            <td><asp:TextBox ID="txtProjectName" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'HiddenProjectName', 'PROJECT_AJAX', document.getElementById('HiddenEmpName').value, '', false, function () { fp_TEDetailTax(); fp_TEDetailRate('PROJECT'); })" /></td>
                            <td>
                                <asp:Panel ID="pnlApprovedcontrols" runat="server">
                                    <asp:CheckBox ID="chkrequireApproval" runat="server" Text="Approved" AutoPostBack="true" />
                                    <asp:Label ID="lblApprovedBy" runat="server" />
                                </asp:Panel>
                            </td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label4" runat="server" Text="Phase" /></td>
                            <td><asp:TextBox ID="txtPhaseName" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'HiddenPhaseName', 'Project_Phase_ajax', document.getElementById('HiddenProjectName').value, '')" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label13" runat="server" Text="Job code" /></td>
                            <td><asp:TextBox ID="txtJobCodeName" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'HiddenJobCodeName', 'ProjectJob_Code_ajax', document.getElementById('HiddenPhaseName').value, '', false, function () { fp_TEDetailTax(); fp_TEDetailRate('JOBCODE'); })" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label5" runat="server" Text="Task" /></td>
                            <td><asp:TextBox ID="txttask" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'Hiddentask', 'ProjectJob_Task', document.getElementById('HiddenPhaseName').value, '', true); document.getElementById('Hiddenusertaskfortask').value = '1';" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label6" runat="server" Text="Date" /></td>
                            <td><asp:TextBox ID="txtDate" runat="server" /></td>
                            <td><asp:RadioButton ID="optTime" runat="server" GroupName="TEType" Text="Time" Checked="true" onclick="fp_TEDetailTax()" />
                                <asp:RadioButton ID="optExpense" runat="server" GroupName="TEType" Text="Expense" onclick="fp_TEDetailTax()" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="lblRole_Exp_Type" runat="server" Text="Role / Expense type" /></td>
                            <td><asp:DropDownList ID="ddRole" runat="server" /> <asp:DropDownList ID="ddExpenseType" runat="server" onchange="fp_TEDetailRate('ACCOUNTCODE')" /></td>
                            <td><asp:CheckBox ID="chkClientNR" runat="server" Text="Client non-reimbursable" />
                                <asp:CheckBox ID="chkApplymarkup" runat="server" Text="Apply markup" />
                                <asp:CheckBox ID="chkER" runat="server" Text="Employee reimbursable" />
                                <asp:CheckBox ID="chkEPO" runat="server" Text="Employee paid out" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label8" runat="server" Text="Hours used" /></td>
                            <td><asp:Label ID="lblHrsUsed" runat="server" /> <asp:Label ID="Label9" runat="server" Text="remaining" /> <asp:Label ID="lblHrsRemaining" runat="server" /></td>
                        </tr>
                        <tr>
                            <td colspan="3">
                                <div id="div_Timer" runat="server">
                                    <asp:Label ID="Label11" runat="server" Text="Start" /> <asp:TextBox ID="txtStartTime" runat="server" Columns="8" onchange="document.getElementById('HiddenStartTime').value = this.value" />
                                    <asp:Label ID="Label12" runat="server" Text="End" /> <asp:TextBox ID="txtEndTime" runat="server" Columns="8" onchange="document.getElementById('HiddenEndTime').value = this.value" />
                                    <asp:ImageButton ID="cmd_Timer" runat="server" AlternateText="Timer" OnClientClick="return false;" />
                                    <asp:ImageButton ID="cmd_Clear" runat="server" AlternateText="Clear" OnClientClick="document.getElementById('txtStartTime').value = ''; document.getElementById('txtEndTime').value = ''; return false;" />
                                </div>
                                <div id="div_Receipt" runat="server">
                                    <asp:Label ID="Label7" runat="server" Text="Receipt" />
                                    <asp:LinkButton ID="lnkrcpt" runat="server" />
                                    <asp:FileUpload ID="floadreceipt" runat="server" onchange="document.getElementById('hdnreceiptName').value = this.value;" />
                                    <asp:ImageButton ID="imgbtnattachrcpt" runat="server" AlternateText="Attach" OnClientClick="document.getElementById('floadreceipt').click(); return false;" />
                                    <asp:ImageButton ID="imgbtnclearrecipt" runat="server" AlternateText="Remove" OnClientClick="document.getElementById('hdnreceiptName').value = ''; return false;" />
                                </div>
                            </td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="lblTimedisplay" runat="server" Text="Hours" /><asp:Label ID="labExpenseDisplay" runat="server" /> <asp:Label ID="lblHrs_Units" runat="server" /></td>
                            <td><asp:TextBox ID="txtHours" runat="server" Columns="6" />
                                <asp:Label ID="Label14" runat="server" Text="x rate" /> <asp:TextBox ID="txtRate" runat="server" Columns="8" />
                                = <asp:Label ID="lblAmount" runat="server" /></td>
                            <td><asp:Label ID="Label15" runat="server" Text="Rate type" /> <asp:DropDownList ID="ddRateType" runat="server" />
                                <asp:Label ID="Label16" runat="server" Text="With tax" /> <asp:Label ID="lblTotalWithTax" runat="server" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label17" runat="server" Text="Charge status" /></td>
                            <td><asp:DropDownList ID="ddChargeStatus" runat="server" /></td>
                            <td>Cost rate <asp:TextBox ID="txtusercostrate" runat="server" Columns="8" onchange="document.getElementById('hiddeniscostrate').value = this.value; document.getElementById('hiddeniscostratechanged').value = '1';" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label19" runat="server" Text="Description" /></td>
                            <td colspan="2"><asp:TextBox ID="txtDescription" runat="server" Columns="60" /></td>
                        </tr>
                        <tr>
                            <td><asp:Label ID="Label21" runat="server" Text="Notes" /></td>
                            <td colspan="2"><asp:TextBox ID="txtNotes" runat="server" Columns="60" /></td>
                        </tr>
                    </table>
                </asp:Panel>
                <asp:Panel ID="pnlsliptax" runat="server">
                    <asp:Label ID="Label30" runat="server" Text="Tax" /> <asp:DropDownList ID="ddlTaxType" runat="server" />
                    <asp:Label ID="lblCstmTaxPST" runat="server" /> <asp:CheckBox ID="chkapplyPST" runat="server" />
                    <asp:Label ID="Label32" runat="server" Text="%" /> <asp:TextBox ID="txtapplyPST" runat="server" Columns="5" />
                    <asp:Label ID="Label2" runat="server" />
                    <asp:Label ID="lblCstmTaxGST" runat="server" /> <asp:CheckBox ID="chkapplyGST" runat="server" />
                    <asp:Label ID="Label33" runat="server" Text="%" /> <asp:TextBox ID="txtapplyGST" runat="server" Columns="5" />
                    <br /><asp:Label ID="Lbel" runat="server" Text="Amount" /> <asp:Label ID="lblExt" runat="server" />
                    <asp:Label ID="lblCstmPSTBtm" runat="server" /> <asp:Label ID="lblCalTax1" runat="server" />
                    <asp:Label ID="lblCstmGSTBtm" runat="server" /> <asp:Label ID="lblCalTax2" runat="server" />
                    <asp:Label ID="Label28" runat="server" Text="Tax total" /> <asp:Label ID="lblCalcTaxTotal" runat="server" />
                </asp:Panel>
            </div>
        </div>
        <div id="TE_Entries" runat="server">
            <asp:Label ID="Label22" runat="server" Text="Employee" /> <asp:DropDownList ID="ddEmployee" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label24" runat="server" Text="Project" /> <asp:DropDownList ID="ddProject" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label23" runat="server" Text="Day" /> <asp:TextBox ID="txtGridDate" runat="server" AutoPostBack="true" />
            <asp:ImageButton ID="cmdPrevDayGrid" runat="server" AlternateText="&lt;" />
            <asp:ImageButton ID="cmdTodaytDayGrid" runat="server" AlternateText="Today" />
            <asp:ImageButton ID="cmdNextDayGrid" runat="server" AlternateText="&gt;" />
            <div id="div_TEGrid" runat="server">
                <asp:GridView ID="gridDetails" runat="server" AutoGenerateColumns="false" DataKeyNames="TEID">
                    <Columns>
                        <asp:BoundField DataField="TE_Type" HeaderText="Type" />
                        <asp:BoundField DataField="Project" HeaderText="Project" />
                        <asp:TemplateField HeaderText="Hours">
                            <ItemTemplate><div id="div_Hrs" runat="server" onclick='<%# "fp_TEDetailSelectRow(" & Container.DataItemIndex & ")" %>'><%# Eval("Hours") %></div></ItemTemplate>
                        </asp:TemplateField>
                        <asp:BoundField DataField="total" HeaderText="Total" DataFormatString="{0:0.00}" />
                    </Columns>
                </asp:GridView>
            </div>
            Hours <asp:TextBox ID="txttotalhours" runat="server" ReadOnly="true" Columns="6" />
            Expenses <asp:TextBox ID="txtexptotal" runat="server" ReadOnly="true" Columns="8" />
        </div>
        <asp:HiddenField ID="hdnreceiptName" runat="server" />
        <asp:HiddenField ID="pnumber" runat="server" />
        <asp:HiddenField ID="pname" runat="server" />
        <asp:HiddenField ID="hdnReceiptPath" runat="server" />
        <asp:HiddenField ID="hdnempRate" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
        <asp:HiddenField ID="hdnOldPhaseID" runat="server" />
        <asp:HiddenField ID="hdncurrentID" runat="server" />
        <asp:HiddenField ID="hdnIDcollection" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
        <asp:HiddenField ID="hdnServiceType" runat="server" />
        <asp:HiddenField ID="Hidden_TEID" runat="server" />
        <asp:HiddenField ID="HiddenProjectName" runat="server" />
        <asp:HiddenField ID="HiddenPhaseName" runat="server" />
        <asp:HiddenField ID="HiddenJobCodeName" runat="server" />
        <asp:HiddenField ID="Hiddentask" runat="server" />
        <asp:HiddenField ID="HiddenEmpName" runat="server" />
        <asp:HiddenField ID="HiddenStartTime" runat="server" />
        <asp:HiddenField ID="HiddenEndTime" runat="server" />
        <asp:HiddenField ID="HiddenIndexWanted" runat="server" />
        <asp:HiddenField ID="_EmployeeLIst" runat="server" />
        <asp:HiddenField ID="Hiddenstate" runat="server" />
        <asp:HiddenField ID="datastate" runat="server" />
        <asp:HiddenField ID="HiddenEntryType" runat="server" />
        <asp:HiddenField ID="hiddeniscostratechanged" runat="server" />
        <asp:HiddenField ID="hiddeniscostrate" runat="server" />
        <asp:HiddenField ID="hiddeneditable" runat="server" />
        <asp:HiddenField ID="HiddenField1" runat="server" />
        <asp:HiddenField ID="Hiddenusertaskfortask" runat="server" />
        <asp:HiddenField ID="hiddenHoursUsed" runat="server" />
        <asp:HiddenField ID="hiddenHoursRemaining" runat="server" />
        <asp:HiddenField ID="HiddenTimerRoundToMinutes" runat="server" />
        <asp:HiddenField ID="filenamechanged" runat="server" />
        <asp:HiddenField ID="rowid" runat="server" />
        <asp:HiddenField ID="HiddentxtEmpName" runat="server" />
        <asp:HiddenField ID="taxParams" runat="server" />
        <asp:HiddenField ID="hdninvoicid" runat="server" />
        <asp:HiddenField ID="hdninvoiceno" runat="server" />
        <asp:HiddenField ID="hdntax_method" runat="server" />
        <asp:HiddenField ID="hdntax_rate1" runat="server" />
        <asp:HiddenField ID="hdntax_rate2" runat="server" />
        <asp:HiddenField ID="hdntax_rate_exp" runat="server" />
        <asp:HiddenField ID="hdntax_rate_time" runat="server" />
        <asp:HiddenField ID="hdnprojecttaxdetail" runat="server" />
        <asp:HiddenField ID="hdnPSTGST" runat="server" />
    </form>
</body>
</html>
