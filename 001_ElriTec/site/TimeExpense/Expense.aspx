<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Expense.aspx.vb" Inherits="ElriTec.Expense" %>
<%-- "Expense" tab of TimeAndExpense.aspx: the weekly expense card of one employee. A click on a day shows that day's
     slips (HiddenContextDayDate, then cmdOneDay); the entry row adds an expense slip, with a receipt file (btnNew). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Expense card</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } #tblWeek td { border: 1px solid #ccc; vertical-align: top; padding: 2px 6px; cursor: pointer; }</style>
</head>
<body>
    <form id="ExpenseCard" runat="server">
        <asp:HiddenField ID="hdnBufferState" runat="server" />
        <asp:Label ID="Lbl_Emp" runat="server" Text="Employee:" />
        <asp:DropDownList ID="ddEmployee" runat="server" AutoPostBack="true" />
        <asp:Button ID="cmdMe" runat="server" Text="Me" />
        <asp:Label ID="Label17" runat="server" Text="Week of:" />
        <asp:TextBox ID="txtTEWeek" runat="server" AutoPostBack="true" />
        <asp:ImageButton ID="cmdPreviousWeek" runat="server" AlternateText="&lt; Previous week" />
        <asp:ImageButton ID="cmdThisWeek" runat="server" AlternateText="This week" />
        <asp:ImageButton ID="cmdNextWeek" runat="server" AlternateText="Next week &gt;" />
        <asp:Button ID="cmdOneDay" runat="server" Text="Show day" CssClass="hid" />
        <asp:Panel ID="pnlContainer" runat="server">
            <table id="tblWeek">
                <tr>
                    <td><div id="Total_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="Label15" runat="server" Text="Week" /></div></td>
                    <td><div id="Sun_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="lblSunday" runat="server" /><br /><asp:Label ID="Sun_Date" runat="server" /></div></td>
                    <td><div id="Mon_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="lblMonday" runat="server" /><br /><asp:Label ID="Mon_Date" runat="server" /></div></td>
                    <td><div id="Tue_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="lblTuesday" runat="server" /><br /><asp:Label ID="Tue_Date" runat="server" /></div></td>
                    <td><div id="Wed_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="lblWednesday" runat="server" /><br /><asp:Label ID="Wed_Date" runat="server" /></div></td>
                    <td><div id="Thu_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="lblThursday" runat="server" /><br /><asp:Label ID="Thu_Date" runat="server" /></div></td>
                    <td><div id="Fri_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="lblFriday" runat="server" /><br /><asp:Label ID="Fri_Date" runat="server" /></div></td>
                    <td><div id="Sat_Div1" runat="server" onclick="fp_TimeDay(this.id)"><asp:Label ID="lblSaturday" runat="server" /><br /><asp:Label ID="Sat_Date" runat="server" /></div></td>
                </tr>
                <tr>
                    <td><div id="Total_Div4" runat="server"><asp:Label ID="Exp_Ent_Total" runat="server" /></div></td>
                    <td><div id="Sun_Div4" runat="server"><asp:Label ID="Exp_Ent_SUN" runat="server" /></div></td>
                    <td><div id="Mon_Div4" runat="server"><asp:Label ID="Exp_Ent_MON" runat="server" /></div></td>
                    <td><div id="Tue_Div4" runat="server"><asp:Label ID="Exp_Ent_TUE" runat="server" /></div></td>
                    <td><div id="Wed_Div4" runat="server"><asp:Label ID="Exp_Ent_Wed" runat="server" /></div></td>
                    <td><div id="Thu_Div4" runat="server"><asp:Label ID="Exp_Ent_THU" runat="server" /></div></td>
                    <td><div id="Fri_Div4" runat="server"><asp:Label ID="Exp_Ent_FRI" runat="server" /></div></td>
                    <td><div id="Sat_Div4" runat="server"><asp:Label ID="Exp_Ent_SAT" runat="server" /></div></td>
                </tr>
            </table>
        </asp:Panel>
        <h3><asp:Label ID="lbl_EmpNameAndWeekDay" runat="server" /> <asp:Label ID="lbldate" runat="server" /></h3>
        <table>
            <tr>
                <th><asp:Label ID="Label19" runat="server" Text="Date" /></th>
                <th><asp:Label ID="Label21" runat="server" Text="Project" /></th>
                <th><asp:Label ID="Label23" runat="server" Text="Phase" /></th>
                <th><asp:Label ID="Label9" runat="server" Text="Job code" /></th>
                <th><asp:Label ID="Label25" runat="server" Text="Expense type" /></th>
                <th><asp:Label ID="Label10" runat="server" Text="Description" /></th>
                <th><asp:Label ID="Label27" runat="server" Text="NRI" /></th>
                <th><asp:Label ID="Label29" runat="server" Text="ER" /></th>
                <th><asp:Label ID="Label11" runat="server" Text="Qty / Cost" /></th>
                <th>Receipt</th>
                <th></th>
            </tr>
            <tr>
                <td><asp:TextBox ID="txtSlipDateheader" runat="server" Columns="10" /></td>
                <td><asp:TextBox ID="txtProjectHeader" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'gridTE_HiddenProjectHeader', 'PROJECT_AJAX', document.getElementById('gridTE_HiddenuserID').value, '')" /></td>
                <td><asp:TextBox ID="txtPhaseHeader" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'gridTE_HiddenPhaseHeader', 'Project_Phase_ajax', document.getElementById('gridTE_HiddenProjectHeader').value, '')" /></td>
                <td><asp:TextBox ID="txtJobCodeHeader" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'gridTE_HiddenJobCodeHeader', 'ProjectJob_Code_ajax', document.getElementById('gridTE_HiddenPhaseHeader').value, '')" /></td>
                <td><asp:TextBox ID="txtExpenseTypeHeader" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'gridEL_HiddenExpenseTypeHeader', 'Account_Code_ajax', '', '')" /></td>
                <td><asp:TextBox ID="txtDescriptionHeader" runat="server" /></td>
                <td><asp:CheckBox ID="chkNRIHeader" runat="server" /></td>
                <td><asp:CheckBox ID="chkERHeader" runat="server" /></td>
                <td><asp:TextBox ID="txtQtyHeader" runat="server" Columns="4" /> x <asp:TextBox ID="txtCostHeader" runat="server" Columns="6" /></td>
                <td>
                    <asp:FileUpload ID="floadreceipt" runat="server" onchange="document.getElementById('hdnreceiptName').value = this.value;" />
                    <asp:ImageButton ID="imgAtchRecipt" runat="server" AlternateText="Attach" OnClientClick="document.getElementById('floadreceipt').click(); return false;" />
                    <asp:LinkButton ID="lnkrcpt" runat="server" />
                    <asp:Image ID="cmd_DeleteRecipt" runat="server" AlternateText="Remove" onclick="document.getElementById('hdnreceiptName').value = ''; document.getElementById('lnkrcpt').innerHTML = '';" />
                </td>
                <td><asp:ImageButton ID="btnNew" runat="server" AlternateText="Save" /></td>
            </tr>
        </table>
        <asp:GridView ID="gridEL" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="50">
            <Columns>
                <asp:BoundField DataField="Slip_Date" HeaderText="Date" />
                <asp:BoundField DataField="EmpName" HeaderText="Employee" />
                <asp:BoundField DataField="clc_project_name" HeaderText="Project" />
                <asp:BoundField DataField="clc_display_phasename" HeaderText="Phase" />
                <asp:BoundField DataField="job_code_name" HeaderText="Job code" />
                <asp:BoundField DataField="Expense Type" HeaderText="Expense type" />
                <asp:BoundField DataField="Description" HeaderText="Description" />
                <asp:BoundField DataField="Qty" HeaderText="Qty" />
                <asp:BoundField DataField="bill_rate" HeaderText="Rate" />
                <asp:BoundField DataField="total" HeaderText="Total" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Status">
                    <ItemTemplate><img src='<%# Eval("Completion_Image") %>' alt='<%# System.IO.Path.GetFileNameWithoutExtension(Eval("Completion_Image").ToString()).Replace("slip_", "") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:HiddenField ID="slipid" runat="server" />
                        <asp:ImageButton ID="imgHasAtchmnt" runat="server" AlternateText="Receipt" CommandName="fp_DownloadReciptTE" CommandArgument='<%# Eval("time_expense_id") %>' />
                        <a href="#" onclick='return fp_TEOpenSlip("<%# Eval("time_expense_id") %>")'>Open</a>
                        <asp:LinkButton ID="cmdDelete" runat="server" Text="Delete" CommandName="fp_DeleteTE" CommandArgument='<%# Eval("time_expense_id") %>' OnClientClick="return confirm('Delete this slip?');" />
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Label ID="lbltotaltxt" runat="server" Text="Total:" /> <asp:TextBox ID="txttotalexpense" runat="server" ReadOnly="true" Columns="10" />

        <asp:HiddenField ID="hdnFlavour" runat="server" />
        <asp:HiddenField ID="HiddenContextDayDate" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenProjectHeader" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenPhaseHeader" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenJobCodeHeader" runat="server" />
        <asp:HiddenField ID="gridEL_HiddenExpenseTypeHeader" runat="server" />
        <asp:HiddenField ID="Hidden_TEID" runat="server" />
        <asp:HiddenField ID="Hidden_modified_by_id" runat="server" />
        <asp:HiddenField ID="HiddenTE_UpdateType" runat="server" />
        <asp:HiddenField ID="Hidden_Tax1" runat="server" />
        <asp:HiddenField ID="Hidden_Tax2" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenuserID" runat="server" />
        <asp:HiddenField ID="filenamechanged" runat="server" />
        <asp:HiddenField ID="hdnreceiptName" runat="server" />
        <asp:HiddenField ID="hndBrate" runat="server" />
        <asp:HiddenField ID="hdnReceiptPath" runat="server" />
        <asp:HiddenField ID="txtTEWeek_HdenValue" runat="server" />
        <asp:HiddenField ID="pnumber" runat="server" />
        <asp:HiddenField ID="pname" runat="server" />
        <asp:HiddenField ID="hdnOldPhaseID" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server">
            <asp:HiddenField ID="CrSymbol" runat="server" />
            <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
            <asp:HiddenField ID="CrGroupSeperator" runat="server" />
            <asp:HiddenField ID="crTestValue" runat="server" />
            <asp:HiddenField ID="AODateFormat" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
