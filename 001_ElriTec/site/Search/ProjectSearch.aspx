<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectSearch.aspx.vb" Inherits="ElriTec.ProjectSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Project search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Project search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label2" runat="server" Text="Project search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelProjSearch1" runat="server">
                <asp:Label ID="lblProjNo" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number" runat="server" />
                <br />
                <asp:Label ID="Label14" runat="server" Text="Project name" />
                <asp:TextBox ID="txtproject_name" runat="server" />
                <br />
                <asp:Label ID="lblProjType" runat="server" Text="Project type name" />
                <asp:TextBox ID="txtclc_project_type_name" runat="server" />
                <br />
                <asp:Label ID="lblProjStatus" runat="server" Text="Status" />
                <asp:TextBox ID="txtstatus" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Panel5" runat="server">
                <asp:CheckBox ID="chkflag_billable" runat="server" Text="Flag billable" />
                <br />
                <asp:CheckBox ID="chkflag_rfp" runat="server" Text="Flag rfp" />
                <br />
                <asp:CheckBox ID="chkflag_internal" runat="server" Text="Flag internal" />
                <br />
                <asp:Label ID="lblPrincipal" runat="server" Text="Principle" />
                <asp:TextBox ID="txtprinciple_id" runat="server" />
                <br />
                <asp:Label ID="lblProjLeader" runat="server" Text="Project leader" />
                <asp:TextBox ID="txtproject_leader_id" runat="server" />
                <br />
                <asp:Label ID="lblBillingOriginator" runat="server" Text="Originator" />
                <asp:TextBox ID="txtoriginator_id" runat="server" />
                <br />
                <asp:Label ID="lblBillingClient" runat="server" Text="Contact" />
                <asp:TextBox ID="txtcontact_id" runat="server" />
                <br />
                <asp:Label ID="lblDepartment" runat="server" Text="Department" />
                <asp:TextBox ID="txtdepartment" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="panelSearch2" runat="server">
                <asp:Label ID="lblAddress1" runat="server" Text="Project address1" />
                <asp:TextBox ID="txtproject_address1_ft" runat="server" />
                <br />
                <asp:Label ID="Label3" runat="server" Text="Project address2" />
                <asp:TextBox ID="txtproject_address2_ft" runat="server" />
                <br />
                <asp:Label ID="Label4" runat="server" Text="Project city" />
                <asp:TextBox ID="txtproject_city_ft" runat="server" />
                <br />
                <asp:Label ID="Label11" runat="server" Text="Project zip" />
                <asp:TextBox ID="txtproject_zip_ft" runat="server" />
                <br />
                <asp:Label ID="Label5" runat="server" Text="Project state" />
                <asp:TextBox ID="txtproject_state_ft" runat="server" />
                <br />
                <asp:Label ID="Label1" runat="server" Text="Project country" />
                <asp:TextBox ID="txtproject_country_ft" runat="server" />
                <br />
                <asp:Label ID="Label6" runat="server" Text="Misc" />
                <asp:TextBox ID="txtmisc_ft" runat="server" />
                <br />
                <asp:Label ID="Label7" runat="server" Text="Construction cost" />
                <asp:TextBox ID="txtconstruction_cost_ft" runat="server" />
                <br />
                <asp:Label ID="Label8" runat="server" Text="Projectfunctioncode" />
                <asp:TextBox ID="txtprojectfunctioncode_fm" runat="server" />
                <br />
                <asp:TextBox ID="txtprojectfunctiondesc_fm" runat="server" />
                <br />
                <asp:Label ID="Label9" runat="server" Text="Projectprofilecode" />
                <asp:TextBox ID="txtprojectprofilecode_fm" runat="server" />
                <br />
                <asp:TextBox ID="txtprojectprofiledesc_fm" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="panelProjSearch3" runat="server">
                <asp:Label ID="Label10" runat="server" Text="Start date" />
                <uc:DateTimeRangeSelector ID="drsstart_date_ft" runat="server" />
                <br />
                <asp:Label ID="Label22" runat="server" Text="Completion date" />
                <uc:DateTimeRangeSelector ID="drscompletion_date_ft" runat="server" />
                <br />
                <asp:Label ID="Label19" runat="server" Text="Job code name" />
                <asp:TextBox ID="txtjob_code_name_ft" runat="server" />
                <br />
                <asp:Label ID="Label12" runat="server" Text="Phase name" />
                <asp:TextBox ID="txtphase_name_ft" runat="server" />
                <br />
                <asp:Label ID="Label13" runat="server" Text="" />
                <asp:Label ID="Label18" runat="server" Text="" />
                <asp:Label ID="Label23" runat="server" Text="" />
                <asp:Label ID="Label24" runat="server" Text="Flag approve slips" />
                <asp:CheckBox ID="chkflag_approve_slips_ft" runat="server" Text="Flag approve slips" />
                <br />
                <asp:Label ID="Label25" runat="server" Text="Flag active" />
                <asp:CheckBox ID="chkflag_active_ft" runat="server" Text="Flag active" />
                <br />
                <asp:TextBox ID="txtproject_team_id_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtmember_role_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtbill_rate_ft" runat="server" />
                <br />
                <asp:Label ID="Label15" runat="server" Text="" />
                <asp:Label ID="Label16" runat="server" Text="" />
                <asp:Label ID="Label17" runat="server" Text="Is default" />
                <asp:CheckBox ID="chkis_default_ft" runat="server" Text="Is default" />
                <br />
                <asp:TextBox ID="txtcontact_id_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtcontact_role_ft" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="panelProjSearch4" runat="server">
                <asp:Label ID="Label20" runat="server" Text="Invoice method" />
                <asp:TextBox ID="txtinvoice_method_ft" runat="server" />
                <br />
                <asp:CheckBox ID="chkflag_slip_approval" runat="server" Text="Flag slip approval" />
                <br />
                <asp:Label ID="Label21" runat="server" Text="Payment terms" />
                <asp:TextBox ID="txtpayment_terms_ft" runat="server" />
                <br />
                <asp:Label ID="Label26" runat="server" Text="Interest terms" />
                <asp:TextBox ID="txtinterest_terms_ft" runat="server" />
                <br />
                <asp:CheckBox ID="chkflag_use_taks_for_time" runat="server" Text="Flag use taks for time" />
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
