<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Time1.aspx.vb" Inherits="ElriTec.Time1" %>
<%-- "Time" tab of TimeAndExpense.aspx: the weekly time card of one employee. A click on a day shows that day's slips
     (HiddenContextDayDate = "date*div id", then cmdOneDay); the header row enters a new slip or, after Edit, updates
     the slip of that row (btnNew). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Time card</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } #tblWeek td { border: 1px solid #ccc; vertical-align: top; padding: 2px 6px; cursor: pointer; }</style>
</head>
<body>
    <form id="TimeCard" runat="server">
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
            <td><div id="Total_Div2" runat="server"><asp:Label ID="Label8" runat="server" Text="Charge" /> <asp:Label ID="lbl_ChgTotal" runat="server" /><br /><asp:Label ID="Label9" runat="server" Text="No charge" /> <asp:Label ID="lbl_NonChgTotal" runat="server" /><br /><asp:Label ID="Label10" runat="server" Text="Internal" /> <asp:Label ID="lbl_IntTotal" runat="server" /></div></td>
            <td><div id="Sun_Div2" runat="server"><asp:Label ID="lbl_ChgTotal_SUN" runat="server" /><br /><asp:Label ID="lbl_NonChgTotal_SUN" runat="server" /><br /><asp:Label ID="lbl_IntTotal_SUN" runat="server" /></div></td>
            <td><div id="Mon_Div2" runat="server"><asp:Label ID="lbl_ChgTotal_MON" runat="server" /><br /><asp:Label ID="lbl_NonChgTotal_MON" runat="server" /><br /><asp:Label ID="lbl_IntTotal_MON" runat="server" /></div></td>
            <td><div id="Tue_Div2" runat="server"><asp:Label ID="lbl_ChgTotal_TUE" runat="server" /><br /><asp:Label ID="lbl_NonChgTotal_TUE" runat="server" /><br /><asp:Label ID="lbl_IntTotal_TUE" runat="server" /></div></td>
            <td><div id="Wed_Div2" runat="server"><asp:Label ID="lbl_ChgTotal_WED" runat="server" /><br /><asp:Label ID="lbl_NonChgTotal_WED" runat="server" /><br /><asp:Label ID="lbl_IntTotal_WED" runat="server" /></div></td>
            <td><div id="Thu_Div2" runat="server"><asp:Label ID="lbl_ChgTotal_THU" runat="server" /><br /><asp:Label ID="lbl_NonChgTotal_THU" runat="server" /><br /><asp:Label ID="lbl_IntTotal_THU" runat="server" /></div></td>
            <td><div id="Fri_Div2" runat="server"><asp:Label ID="lbl_ChgTotal_FRI" runat="server" /><br /><asp:Label ID="lbl_NonChgTotal_FRI" runat="server" /><br /><asp:Label ID="lbl_IntTotal_FRI" runat="server" /></div></td>
            <td><div id="Sat_Div2" runat="server"><asp:Label ID="lbl_ChgTotal_SAT" runat="server" /><br /><asp:Label ID="lbl_NonChgTotal_SAT" runat="server" /><br /><asp:Label ID="lbl_IntTotal_SAT" runat="server" /></div></td>
                </tr>
                <tr>
            <td><div id="Total_Div3" runat="server"><asp:Label ID="Label11" runat="server" Text="Entered" /> <asp:Label ID="Hrs_Entered_Total" runat="server" /><br /><asp:Label ID="Label12" runat="server" Text="Required" /> <asp:Label ID="Hrs_Req_Total" runat="server" /><br /><asp:Label ID="Label13" runat="server" Text="Remaining" /> <asp:Label ID="Hrs_Rem_Total" runat="server" /></div></td>
            <td><div id="Sun_Div3" runat="server"><asp:Label ID="Hrs_Entered_SUN" runat="server" /><br /><asp:Label ID="Hrs_Req_SUN" runat="server" /><br /><asp:Label ID="Hrs_Rem_SUN" runat="server" /></div></td>
            <td><div id="Mon_Div3" runat="server"><asp:Label ID="Hrs_Entered_MON" runat="server" /><br /><asp:Label ID="Hrs_Req_MON" runat="server" /><br /><asp:Label ID="Hrs_Rem_MON" runat="server" /></div></td>
            <td><div id="Tue_Div3" runat="server"><asp:Label ID="Hrs_Entered_TUE" runat="server" /><br /><asp:Label ID="Hrs_Req_TUE" runat="server" /><br /><asp:Label ID="Hrs_Rem_TUE" runat="server" /></div></td>
            <td><div id="Wed_Div3" runat="server"><asp:Label ID="Hrs_Entered_WED" runat="server" /><br /><asp:Label ID="Hrs_Req_WED" runat="server" /><br /><asp:Label ID="Hrs_Rem_WED" runat="server" /></div></td>
            <td><div id="Thu_Div3" runat="server"><asp:Label ID="Hrs_Entered_THU" runat="server" /><br /><asp:Label ID="Hrs_Req_THU" runat="server" /><br /><asp:Label ID="Hrs_Rem_THU" runat="server" /></div></td>
            <td><div id="Fri_Div3" runat="server"><asp:Label ID="Hrs_Entered_FRI" runat="server" /><br /><asp:Label ID="Hrs_Req_FRI" runat="server" /><br /><asp:Label ID="Hrs_Rem_FRI" runat="server" /></div></td>
            <td><div id="Sat_Div3" runat="server"><asp:Label ID="Hrs_Entered_SAT" runat="server" /><br /><asp:Label ID="Hrs_Req_SAT" runat="server" /><br /><asp:Label ID="Hrs_Rem_SAT" runat="server" /></div></td>
                </tr>
                <tr>
            <td><div id="Total_Div4" runat="server"><asp:Label ID="Label14" runat="server" Text="Efficiency" /> <asp:Label ID="Slip_Eff_Total" runat="server" /></div></td>
            <td><div id="Sun_Div4" runat="server"><asp:Label ID="Slip_Eff_SUN" runat="server" /></div></td>
            <td><div id="Mon_Div4" runat="server"><asp:Label ID="Slip_Eff_MON" runat="server" /></div></td>
            <td><div id="Tue_Div4" runat="server"><asp:Label ID="Slip_Eff_TUE" runat="server" /></div></td>
            <td><div id="Wed_Div4" runat="server"><asp:Label ID="Slip_Eff_Wed" runat="server" /></div></td>
            <td><div id="Thu_Div4" runat="server"><asp:Label ID="Slip_Eff_THU" runat="server" /></div></td>
            <td><div id="Fri_Div4" runat="server"><asp:Label ID="Slip_Eff_FRI" runat="server" /></div></td>
            <td><div id="Sat_Div4" runat="server"><asp:Label ID="Slip_Eff_SAT" runat="server" /></div></td>
                </tr>
            </table>
        </asp:Panel>
        <h3><asp:Label ID="lbl_EmpNameAndWeekDay" runat="server" /></h3>
        <table>
            <tr>
                <th><asp:Label ID="Label1" runat="server" Text="Date" /></th>
                <th><asp:Label ID="Label19" runat="server" Text="Project" /></th>
                <th><asp:Label ID="Label21" runat="server" Text="Phase" /> <asp:Label ID="lblpercentComplete" runat="server" /></th>
                <th><asp:Label ID="Label23" runat="server" Text="Job code" /></th>
                <th><asp:Label ID="Label25" runat="server" Text="Task" /></th>
                <th><asp:Label ID="Label27" runat="server" Text="Description" /></th>
                <th><asp:Label ID="Label29" runat="server" Text="Charge" /></th>
                <th>Hours</th>
                <th></th>
            </tr>
            <tr>
                <td><asp:TextBox ID="txtSlipDateheader" runat="server" Columns="10" /></td>
                <td><asp:TextBox ID="txtProjectHeader" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'gridTE_HiddenProjectHeader', 'PROJECT_AJAX', document.getElementById('gridTE_HiddenuserID').value, '')" /></td>
                <td><asp:TextBox ID="txtPhaseHeader" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'gridTE_HiddenPhaseHeader', 'Project_Phase_ajax', document.getElementById('gridTE_HiddenProjectHeader').value, '')" /></td>
                <td><asp:TextBox ID="txtJobCodeHeader" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'gridTE_HiddenJobCodeHeader', 'ProjectJob_Code_ajax', document.getElementById('gridTE_HiddenPhaseHeader').value, '')" /></td>
                <td><asp:TextBox ID="txttask" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'Hiddentask', 'ProjectJob_Task', document.getElementById('gridTE_HiddenPhaseHeader').value, '', true); document.getElementById('Hiddenusertaskfortask').value = '1';" /></td>
                <td><asp:TextBox ID="txtDescriptionHeader" runat="server" /></td>
                <td><asp:CheckBox ID="chkChargeHeader" runat="server" /></td>
                <td><asp:TextBox ID="txtHoursHeader" runat="server" Columns="5" /></td>
                <td><asp:ImageButton ID="btnNew" runat="server" AlternateText="Save" /></td>
            </tr>
        </table>
        <asp:GridView ID="gridTE" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="50">
            <Columns>
                <asp:BoundField DataField="Slip_Date" HeaderText="Date" />
                <asp:BoundField DataField="EmpName" HeaderText="Employee" />
                <asp:BoundField DataField="clc_project_name" HeaderText="Project" />
                <asp:BoundField DataField="clc_display_phasename" HeaderText="Phase" />
                <asp:BoundField DataField="job_code_name" HeaderText="Job code" />
                <asp:BoundField DataField="Description" HeaderText="Description" />
                <asp:TemplateField HeaderText="Charge">
                    <ItemTemplate><asp:CheckBox ID="chkCharge" runat="server" Enabled="false" Checked='<%# Eval("Charge").ToString() = "1" %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="Hours" HeaderText="Hours" />
                <asp:TemplateField HeaderText="Status">
                    <ItemTemplate><img src='<%# Eval("Completion_Image") %>' alt='<%# System.IO.Path.GetFileNameWithoutExtension(Eval("Completion_Image").ToString()).Replace("slip_", "") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:HiddenField ID="SlipID" runat="server" />
                        <a href="#" onclick="return fp_TimeEditRow(this)" data-id='<%# Eval("time_expense_id") %>' data-date='<%# Eval("Slip_Date") %>'
                            data-project='<%# Eval("clc_project_name") %>' data-projectid='<%# Eval("project_id") %>' data-phase='<%# Eval("clc_display_phasename") %>'
                            data-phaseid='<%# Eval("phase_id") %>' data-jobcode='<%# Eval("job_code_name") %>' data-jobcodeid='<%# Eval("job_code_id") %>'
                            data-task='<%# Eval("clc_display_taskname") %>' data-taskid='<%# Eval("task_id") %>' data-desc='<%# Eval("tedesc") %>'
                            data-charge='<%# Eval("Charge") %>' data-hours='<%# Eval("Hours") %>'>Edit</a>
                        <a href="#" onclick='return fp_TEOpenSlip("<%# Eval("time_expense_id") %>")'>Open</a>
                        <asp:LinkButton ID="cmdDelete" runat="server" Text="Delete" CommandName="fp_DeleteTE" CommandArgument='<%# Eval("time_expense_id") %>' OnClientClick="return confirm('Delete this slip?');" />
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Label ID="lbltotaltxt" runat="server" Text="Total hours:" /> <asp:TextBox ID="txttotaltime" runat="server" ReadOnly="true" Columns="6" />

        <asp:HiddenField ID="HiddenContextDayDate" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenProjectHeader" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenPhaseHeader" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenJobCodeHeader" runat="server" />
        <asp:HiddenField ID="Hidden_TEID" runat="server" />
        <asp:HiddenField ID="Hidden_modified_by_id" runat="server" />
        <asp:HiddenField ID="gridTE_HiddenuserID" runat="server" />
        <asp:HiddenField ID="HiddenTE_UpdateType" runat="server" />
        <asp:HiddenField ID="Hidden_Tax1" runat="server" />
        <asp:HiddenField ID="Hidden_Tax2" runat="server" />
        <asp:HiddenField ID="Hiddenusertaskfortask" runat="server" />
        <asp:HiddenField ID="Hiddentask" runat="server" />
        <asp:HiddenField ID="pnumber" runat="server" />
        <asp:HiddenField ID="pname" runat="server" />
        <asp:HiddenField ID="txtTEWeek_HdenValue" runat="server" />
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
