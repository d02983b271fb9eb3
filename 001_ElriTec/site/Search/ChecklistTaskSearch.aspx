<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ChecklistTaskSearch.aspx.vb" Inherits="ElriTec.ChecklistTaskSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Checklist task search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Checklist task search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="Checklist task search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelChklistSearch1" runat="server">
                <asp:Label ID="lblProj" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_Name_ft" runat="server" />
                <br />
                <asp:Label ID="lblPrjType" runat="server" Text="PrjType" />
            </asp:Panel>
            <asp:Panel ID="Panel5" runat="server">
                <asp:CheckBox ID="chkflag_billable_ft" runat="server" Text="Flag billable" />
                <br />
                <asp:CheckBox ID="chkflag_rfp_ft" runat="server" Text="Flag rfp" />
                <br />
                <asp:CheckBox ID="chkflag_internal_ft" runat="server" Text="Flag internal" />
                <br />
                <asp:TextBox ID="txtproject_type_id_ft" runat="server" />
                <br />
                <asp:Label ID="lblProjPhase" runat="server" Text="Phase name" />
                <asp:TextBox ID="txtphase_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblProjStatus" runat="server" Text="Status" />
                <asp:TextBox ID="txtstatus" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Panel1" runat="server">
                <asp:Label ID="Label17" runat="server" Text="" />
                <asp:Label ID="Label9" runat="server" Text="Budget start date" />
                <asp:TextBox ID="txtbudget_start_date" runat="server" />
                <br />
                <asp:TextBox ID="txtbudget_hours" runat="server" />
                <br />
                <asp:Label ID="Label8" runat="server" Text="" />
                <asp:Label ID="Label10" runat="server" Text="Budget complete date" />
                <asp:TextBox ID="txtbudget_complete_date" runat="server" />
                <br />
                <asp:TextBox ID="txtbudget_amount" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Panel2" runat="server">
                <asp:Label ID="Label12" runat="server" Text="" />
                <asp:Label ID="Label13" runat="server" Text="Actual start date" />
                <asp:TextBox ID="txtclc_actual_start_date" runat="server" />
                <br />
                <asp:TextBox ID="txtclc_actual_hours" runat="server" />
                <br />
                <asp:Label ID="Label15" runat="server" Text="" />
                <asp:Label ID="Label16" runat="server" Text="Actual complete date" />
                <asp:TextBox ID="txtclc_actual_complete_date" runat="server" />
                <br />
                <asp:TextBox ID="txtclc_actual_amount" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Panel3" runat="server">
                <asp:Label ID="Label18" runat="server" Text="" />
                <asp:Label ID="Label19" runat="server" Text="Variance start date" />
                <asp:TextBox ID="txtclc_variance_start_date" runat="server" />
                <br />
                <asp:Label ID="Label26" runat="server" Text="" />
                <asp:Label ID="Label25" runat="server" Text="Variance hours" />
                <asp:TextBox ID="txtclc_variance_hours" runat="server" />
                <br />
                <asp:Label ID="Label20" runat="server" Text="" />
                <asp:Label ID="Label21" runat="server" Text="Variance complete date" />
                <asp:TextBox ID="txtclc_variance_complete_date" runat="server" />
                <br />
                <asp:TextBox ID="txtclc_variance_amount" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Panel4" runat="server">
                <asp:Label ID="Label22" runat="server" Text="Percent complete actual" />
                <asp:TextBox ID="txtclc_percent_complete_actual" runat="server" />
                <br />
                <asp:Label ID="Label24" runat="server" Text="Percent complete estimated" />
                <asp:TextBox ID="txtclc_percent_complete_estimated" runat="server" />
                <br />
                <asp:Label ID="lblTask" runat="server" Text="Task" />
                <asp:TextBox ID="txttask" runat="server" />
                <br />
                <asp:Label ID="lblTaskType" runat="server" Text="Description" />
                <asp:TextBox ID="txtdescription_ft" runat="server" />
                <br />
                <asp:Label ID="lblCmpltBy" runat="server" Text="Completed by" />
                <asp:TextBox ID="txtcompleted_by_id" runat="server" />
                <br />
                <asp:Label ID="lblRespUser" runat="server" Text="User" />
                <asp:TextBox ID="txtuser_id_ft" runat="server" />
                <br />
                <asp:Label ID="lblRespCntct" runat="server" Text="Contact" />
                <asp:TextBox ID="txtcontact_id_ft" runat="server" />
                <br />
                <asp:Label ID="lblDescr" runat="server" Text="Task comment" />
                <asp:TextBox ID="txttask_comment" runat="server" />
                <br />
                <asp:Label ID="lblExample" runat="server" Text="Example" />
                <asp:HiddenField ID="hdncompleted_by_id" runat="server" />
                <asp:HiddenField ID="hdncontact_id_ft" runat="server" />
                <asp:HiddenField ID="hdnuser_id_ft" runat="server" />
                <asp:HiddenField ID="hdnproject_type_id" runat="server" />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="panel6" runat="server">
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
        <asp:Panel ID="crInfocontainer" runat="server" />
    </form>
</body>
</html>
