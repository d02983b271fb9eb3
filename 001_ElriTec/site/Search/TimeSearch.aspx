<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TimeSearch.aspx.vb" Inherits="ElriTec.TimeSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Slip search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Slip search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label7" runat="server" Text="Slip search" Font-Bold="true" />
        <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
        <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="pnlcontrol" runat="server">
                <asp:Label ID="lblemployee" runat="server" Text="User name" />
                <asp:TextBox ID="txtclc_user_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblprojno" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_fm" runat="server" />
                <br />
                <asp:Label ID="lbprojName" runat="server" Text="Project name" />
                <asp:TextBox ID="txtproject_name_fm" runat="server" />
                <br />
                <asp:Label ID="lblPhase" runat="server" Text="Display phasename" />
                <asp:TextBox ID="txtclc_display_phasename" runat="server" />
                <br />
                <asp:Label ID="lblJobcode" runat="server" Text="Display jobcodename" />
                <asp:TextBox ID="txtclc_display_jobcodename" runat="server" />
                <br />
                <asp:Label ID="lbltask" runat="server" Text="Display taskname" />
                <asp:TextBox ID="txtclc_display_taskname" runat="server" />
                <br />
                <asp:Label ID="lbldate" runat="server" Text="Slip date" />
                <uc:DateTimeRangeSelector ID="drsslip_date" runat="server" />
                <br />
                <asp:Label ID="lbltype" runat="server" Text="Slip type" />
                <asp:RadioButtonList ID="rdoslip_type_id" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1" Text="Time" /><asp:ListItem Value="2" Text="Expense" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblrole" runat="server" Text="Employee role" />
                <asp:TextBox ID="txtemployee_role" runat="server" />
                <br />
                <asp:Label ID="lblexptype" runat="server" Text="Slip code" />
                <asp:TextBox ID="txtclc_slip_code" runat="server" />
                <br />
                <asp:Label ID="Label1" runat="server" Text="Project requires approval" />
                <asp:CheckBox ID="chkclc_project_requires_approval" runat="server" Text="Project requires approval" />
                <br />
                <asp:RadioButtonList ID="rdoflag_approved" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1" Text="Approved" /><asp:ListItem Value="0" Text="Not approved" /><asp:ListItem Value="01" Text="Both" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblappby" runat="server" Text="Approved by" />
                <asp:TextBox ID="txtapproved_by_id" runat="server" />
                <br />
                <asp:Label ID="lblhrs" runat="server" Text="Hours" />
                <asp:TextBox ID="txthours" runat="server" />
                <br />
                <asp:Label ID="lbldesc" runat="server" Text="Description" />
                <asp:TextBox ID="txtdescription" runat="server" />
                <br />
                <asp:Label ID="lblslstatus" runat="server" Text="Completion image" />
                <asp:TextBox ID="txtcompletion_image" runat="server" />
                <br />
                <asp:Label ID="lblmarkup" runat="server" Text="Flag markup" />
                <asp:RadioButtonList ID="rdoflag_markup" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1" Text="Yes" /><asp:ListItem Value="0" Text="No" /><asp:ListItem Value="-1" Text="Both" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblratetype" runat="server" Text="Rate type" />
                <asp:TextBox ID="txtrate_type_id" runat="server" />
                <br />
                <asp:Label ID="lblnonre" runat="server" Text="Flag reimbursable" />
                <asp:RadioButtonList ID="rdoflag_reimbursable" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1" Text="Yes" /><asp:ListItem Value="0" Text="No" /><asp:ListItem Value="-1" Text="Both" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblchst" runat="server" Text="Charge status" />
                <asp:TextBox ID="txtcharge_status_id" runat="server" />
                <br />
                <asp:Label ID="lblempim" runat="server" Text="Flag employee reimbursable" />
                <asp:RadioButtonList ID="rdoflag_employee_reimbursable" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1" Text="Yes" /><asp:ListItem Value="0" Text="No" /><asp:ListItem Value="-1" Text="Both" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblemppdout" runat="server" Text="Flag employee paid out" />
                <asp:RadioButtonList ID="rdoflag_employee_paid_out" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1" Text="Yes" /><asp:ListItem Value="0" Text="No" /><asp:ListItem Value="-1" Text="Both" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblprjtype" runat="server" Text="Project type name" />
                <asp:TextBox ID="txtclc_project_type_name_fm" runat="server" />
                <br />
                <asp:Label ID="prjstatus" runat="server" Text="Status" />
                <asp:TextBox ID="txtstatus_fm" runat="server" />
                <br />
                <asp:Label ID="lblchgtype" runat="server" Text="Project type display" />
                <asp:RadioButtonList ID="rdoproject_type_display_ft" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="Billable" Text="Billable" /><asp:ListItem Value="Internal" Text="Internal" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblprincipal" runat="server" Text="Principle" />
                <asp:TextBox ID="txtprinciple_id_fm" runat="server" />
                <br />
                <asp:Label ID="lblprjleader" runat="server" Text="Project" />
                <asp:TextBox ID="txtproject_id" runat="server" />
                <br />
                <asp:Label ID="lblservicetype" runat="server" Text="Flag cap" />
                <asp:RadioButtonList ID="rdoflag_cap_ft" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1" Text="Capped" /><asp:ListItem Value="0" Text="Not capped" /></asp:RadioButtonList>
                <br />
                <asp:Label ID="lblinvno" runat="server" Text="Invoice number" />
                <asp:TextBox ID="txtclc_invoice_number" runat="server" />
                <br />
                <asp:Label ID="lblinvoicest" runat="server" Text="Invoice Status" />
                <asp:TextBox ID="txt_Invoice_Status" runat="server" />
                <br />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="panel1" runat="server">
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
    </form>
</body>
</html>
