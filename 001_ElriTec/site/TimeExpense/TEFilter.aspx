<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TEFilter.aspx.vb" Inherits="ElriTec.TEFilter" %>
<%-- "Filter" tab of TimeAndExpense.aspx: the slips that pass the filters, and bulk changes to all of them
     (Session "SLISPIDLIST"). Mark billed and change project open their dialogs from the server (lf_showDialog);
     charge status, cost rate and phase/job code open theirs in the page. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Slip filter</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } .dlg { display: none; border: 1px solid #888; background: #ffd; padding: 6px; margin: 4px 0; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:Label ID="Label3" runat="server" Text="Project #" /> <asp:DropDownList ID="ddProject" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label8" runat="server" Text="Project" /> <asp:DropDownList ID="ddProjectName" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label4" runat="server" Text="Status" /> <asp:DropDownList ID="ddStatus" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label6" runat="server" Text="Type" /> <asp:DropDownList ID="ddType" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label5" runat="server" Text="Employee" /> <asp:DropDownList ID="ddEmployee" runat="server" AutoPostBack="true" />
            <br />
            <asp:Label ID="Label1" runat="server" Text="From" /> <asp:TextBox ID="txtFromDate" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdclearfromdate" runat="server" AlternateText="x" />
            <asp:Label ID="Label2" runat="server" Text="To" /> <asp:TextBox ID="txtToDate" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdcleartodate" runat="server" AlternateText="x" />
            Rows <asp:DropDownList ID="ddlrowsno" runat="server" AutoPostBack="true">
                <asp:ListItem Value="25" /><asp:ListItem Value="50" /><asp:ListItem Value="100" />
            </asp:DropDownList>
        </div>
        <div>
            Change all listed slips:
            <asp:LinkButton ID="lnkBill" runat="server" Text="Mark billed" /> |
            <asp:LinkButton ID="lnkUnBill" runat="server" Text="Mark unbilled" /> |
            <asp:LinkButton ID="lnkApprove" runat="server" Text="Approve" /> |
            <asp:LinkButton ID="lnkUnApprove" runat="server" Text="Unapprove" /> |
            <asp:LinkButton ID="lnkChrgStatus" runat="server" Text="Charge status" OnClientClick="return lf_showDialog('divChrgStatus');" /> |
            <asp:LinkButton ID="lnkBillRate" runat="server" Text="Reset bill rate" /> |
            <asp:LinkButton ID="lnkCostRate" runat="server" Text="Cost rate" OnClientClick="return lf_showDialog('divCostRate');" /> |
            <asp:LinkButton ID="lnkProject" runat="server" Text="Project" /> |
            <asp:LinkButton ID="lnkPahse" runat="server" Text="Phase" OnClientClick="return lf_showPhJb('1');" /> |
            <asp:LinkButton ID="lnkJobCode" runat="server" Text="Job code" OnClientClick="return lf_showPhJb('2');" /> |
            <asp:LinkButton ID="lnkBoth" runat="server" Text="Phase &amp; job code" OnClientClick="return lf_showPhJb('0');" /> |
            <asp:LinkButton ID="lnkReimb" runat="server" Text="Reimbursable" /> |
            <asp:LinkButton ID="lnkNonReimb" runat="server" Text="Non reimbursable" /> |
            <asp:LinkButton ID="lnkEmpReimb" runat="server" Text="Employee reimbursable" /> |
            <asp:LinkButton ID="lnkEmpNonReimb" runat="server" Text="Employee non reimbursable" /> |
            <asp:LinkButton ID="lnkEmpPaidOut" runat="server" Text="Paid out" /> |
            <asp:LinkButton ID="lnkEmpNotPaidOut" runat="server" Text="Not paid out" /> |
            <asp:LinkButton ID="lnkApplyMarkUP" runat="server" Text="Apply markup" /> |
            <asp:LinkButton ID="lnkRemoveMarkUp" runat="server" Text="Remove markup" />
        </div>
        <div id="divbilled" class="dlg">
            <asp:Label ID="lbInvoiceMsg" runat="server" Text="Mark the listed slips as billed on invoice:" />
            <asp:DropDownList ID="ddlInvoices" runat="server" />
            <asp:Button ID="btnMarkBilled" runat="server" Text="Mark billed" />
            <asp:Button ID="btnCancelBilled" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divbilled');" />
        </div>
        <div id="divChangeProject" class="dlg">
            <asp:Label ID="lblMsg" runat="server" Text="Move the listed slips to project:" />
            <asp:DropDownList ID="ddlProject" runat="server" />
            <asp:Button ID="btnUpdateProject" runat="server" Text="Update" />
            <asp:Button ID="Button4" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divChangeProject');" />
        </div>
        <div id="divPhJb" class="dlg">
            <asp:Label ID="lblphjbMsg" runat="server" Text="Move the listed slips to" />
            <asp:Label ID="lbltxt" runat="server" Text="phase" />
            <asp:TextBox ID="txtPhase" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'newPhaseID', 'Project_Phase_ajax', document.getElementById('hdnProjectID').value, '')" />
            <asp:HiddenField ID="newPhaseID" runat="server" />
            <asp:Label ID="Label7" runat="server" Text="job code" />
            <asp:TextBox ID="txtjobCode" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'newJobCode', 'ProjectJob_Code_ajax', document.getElementById('newPhaseID').value, '')" />
            <asp:HiddenField ID="newJobCode" runat="server" />
            <asp:HiddenField ID="hdnoptionChose" runat="server" />
            <asp:Button ID="btnUpdatePhJb" runat="server" Text="Update" />
            <asp:Button ID="Button3" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divPhJb');" />
        </div>
        <div id="divCostRate" class="dlg">
            <asp:Label ID="lbleditcostrate" runat="server" Text="Cost rate of the listed slips:" />
            <asp:TextBox ID="txtCostRate" runat="server" Columns="8" />
            <asp:HiddenField ID="HiddenField1" runat="server" />
            <asp:Button ID="btnUpdateCoseRate" runat="server" Text="Update" />
            <asp:Button ID="Button6" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divCostRate');" />
        </div>
        <div id="divChrgStatus" class="dlg">
            <asp:Label ID="Label10" runat="server" Text="Charge status of the listed slips:" />
            <asp:DropDownList ID="ddlchargestatus" runat="server">
                <asp:ListItem Value="1" Text="Charge" /><asp:ListItem Value="0" Text="No Charge" /><asp:ListItem Value="-1" Text="Hold" />
            </asp:DropDownList>
            <asp:Button ID="btnUpdateUpdateChrgStatus" runat="server" Text="Update" />
            <asp:Button ID="Button9" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divChrgStatus');" />
        </div>
        <asp:GridView ID="gridTimeExpense" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PagerSettings-Visible="false">
            <Columns>
                <asp:BoundField DataField="clc_display_receipt_attached" HeaderText="Receipt" SortExpression="clc_display_receipt_attached" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField><ItemTemplate><asp:Image ID="ImgAttach" runat="server" AlternateText="receipt" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="slip_date" HeaderText="Date" SortExpression="slip_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                <asp:BoundField DataField="initials" HeaderText="Employee" SortExpression="initials" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="phase_name" HeaderText="Phase" SortExpression="phase_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="job_code_name" HeaderText="Job code" SortExpression="job_code_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="description" HeaderText="Description" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="hours" HeaderText="Hours/Qty" SortExpression="hours" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="bill_rate" HeaderText="Rate" SortExpression="bill_rate" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="total" HeaderText="Total" SortExpression="total" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="charge_status_id" HeaderText="Charge" SortExpression="charge_status_id" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Status" SortExpression="completion_image" HeaderStyle-CssClass="gridHeaderNoSort">
                    <ItemTemplate><img src='<%# Eval("completion_image").ToString().Replace("media:///", "../AO_Images/") %>' alt='<%# System.IO.Path.GetFileNameWithoutExtension(Eval("completion_image").ToString()).Replace("slip_", "") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate><a href="#" onclick='return fp_TEOpenSlip("<%# Eval("time_expense_id") %>")'>Open</a></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Repeater ID="rptPager" runat="server">
            <ItemTemplate><asp:LinkButton ID="LnkPage" runat="server" Text='<%# Eval("Text") %>' CommandArgument='<%# Eval("Value") %>' OnClick="Page_Changed" /></ItemTemplate>
        </asp:Repeater>
        <div>
            <asp:Label ID="lblhours" runat="server" Text="Hours" /> <asp:TextBox ID="txthours" runat="server" ReadOnly="true" Columns="8" />
            <asp:Label ID="lblTime" runat="server" Text="Time" /> <asp:TextBox ID="txttime" runat="server" ReadOnly="true" Columns="10" />
            <asp:Label ID="lblExpense" runat="server" Text="Expenses" /> <asp:TextBox ID="txtexpense" runat="server" ReadOnly="true" Columns="10" />
        </div>
        <asp:HiddenField ID="hdnsec" runat="server" />
        <asp:HiddenField ID="hdnUserID" runat="server" />
        <asp:HiddenField ID="hdnProjectID" runat="server" />
        <asp:HiddenField ID="hdnPhaseID" runat="server" />
        <asp:HiddenField ID="teselectedid" runat="server" />
        <asp:HiddenField ID="newProjectID" runat="server" />
        <asp:HiddenField ID="hndslipCount" runat="server" />
    </form>
</body>
</html>
