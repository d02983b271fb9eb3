<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectAddress.aspx.vb" Inherits="ElriTec.ProjectAddress" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project details</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlbox" runat="server"></asp:Panel>
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:TextBox ID="txtPrjNo" runat="server" onchange="fp_CheckProjectDuplicate(this);" />
        <asp:Panel ID="divProjectDetail" runat="server"></asp:Panel>
        <asp:Panel ID="pnlProjectDetail" runat="server"></asp:Panel>
        <asp:Label ID="Label1" runat="server" />
        <asp:Label ID="Label14" runat="server" />
        <asp:TextBox ID="txtPrjName" runat="server" onchange="fp_CheckProjectDuplicate(this);" />
        <asp:Label ID="Label15" runat="server" />
        <asp:DropDownList ID="ddPrjType" runat="server" />
        <asp:Label ID="lblDepartment" runat="server" />
        <asp:TextBox ID="txtDepartment" runat="server" />
        <asp:Label ID="Label17" runat="server" />
        <asp:DropDownList ID="ddPrjStatus" runat="server" />
        <asp:Label ID="Label20" runat="server" />
        <asp:Panel ID="Panel5" runat="server"></asp:Panel>
        <asp:RadioButton ID="radBillable" runat="server" GroupName="grpKind" Text="Billable" />
        <asp:RadioButton ID="radRFP" runat="server" GroupName="grpKind" Text="RFP" />
        <asp:RadioButton ID="radInternal" runat="server" GroupName="grpKind" Text="Internal" />
        <asp:Panel ID="pnlAddress" runat="server"></asp:Panel>
        <asp:Button ID="btnUseBillingClient" runat="server" Text="Use Billing Client" />
        <asp:TextBox ID="txtAddress1" runat="server" />
        <asp:Label ID="Label7" runat="server" />
        <asp:TextBox ID="txtAddress2" runat="server" />
        <asp:TextBox ID="txtCity" runat="server" />
        <asp:TextBox ID="txtState" runat="server" />
        <asp:TextBox ID="txtCountry" runat="server" />
        <asp:Label ID="Label2" runat="server" />
        <asp:Label ID="Label3" runat="server" />
        <asp:Label ID="Label5" runat="server" />
        <asp:Label ID="Label6" runat="server" />
        <asp:TextBox ID="txtZip" runat="server" />
        <asp:Label ID="Label4" runat="server" />
        <asp:Panel ID="pnlKeyPeople" runat="server"></asp:Panel>
        <asp:LinkButton ID="btnBillingClient" runat="server" Text="Billing Client" />
        <asp:TextBox ID="txtBillClient" runat="server" />
        <asp:Button ID="btnReassign" runat="server" Text="Reassign" />
        <asp:Label ID="Label10" runat="server" />
        <asp:TextBox ID="txtOriginator" runat="server" onchange="fp_PickToHidden(this, 'HiddenOriginator');" />
        <asp:ImageButton ID="cmdClearOriginator" runat="server" AlternateText="Clear Originator" />
        <asp:Label ID="Label19" runat="server" />
        <asp:TextBox ID="txtPrincipal" runat="server" onchange="fp_PickToHidden(this, 'HiddenPrincipal');" />
        <asp:ImageButton ID="cmdClearPrincipal" runat="server" AlternateText="Clear Principal" />
        <asp:Label ID="Label18" runat="server" />
        <asp:TextBox ID="txtProjectLeader" runat="server" onchange="fp_PickToHidden(this, 'HiddenProjectLeader');" />
        <asp:ImageButton ID="cmdClearLeader" runat="server" AlternateText="Clear Leader" />
        <asp:LinkButton ID="lnkhelp" runat="server" Text="help" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
        <asp:LinkButton ID="lnkbtnAssignEmployee" runat="server" Text="Assign Employee" />
        <asp:LinkButton ID="btnAssignTeam" runat="server" Text="Assign Team" />
        <asp:LinkButton ID="btnupdaterates" runat="server" Text="updaterates" />
        <asp:DataGrid ID="grid" runat="server" Width="400px" AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
            <Columns>
                <asp:BoundColumn DataField="project_member_id" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="Member" />
                <asp:BoundColumn DataField="user_id" />
                <asp:BoundColumn DataField="user_logon" HeaderText="Logon" />
                <asp:BoundColumn DataField="sort_order" />
                <asp:TemplateColumn HeaderText="Role">
                    <ItemTemplate><asp:TextBox ID="txtRole" runat="server" Text='<%# Eval("member_role") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Bill rate">
                    <ItemTemplate><asp:TextBox ID="txtBillRate" runat="server" Text='<%# Eval("bill_rate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Approves slips">
                    <ItemTemplate><asp:CheckBox ID="chkFlagApproveslips" runat="server" Checked='<%# Val(Eval("flag_approve_slips") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Active">
                    <ItemTemplate><asp:CheckBox ID="chkFlagActive" runat="server" Checked='<%# Val(Eval("flag_active") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
                <asp:ButtonColumn Text="Move" CommandName="Moveupdown" />
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" AlternateText="Delete" CommandName="Delete" /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:LinkButton ID="lnkbtnSavePhases" runat="server" Text="Save Phases" />
        <asp:LinkButton ID="linkAddMainphase" runat="server" Text="Add Mainphase" />
        <asp:LinkButton ID="linkAddChildPhase" runat="server" Text="Add Child Phase" />
        <asp:LinkButton ID="lnkbtnDeletePhases" runat="server" Text="Delete Phases" />
        <asp:LinkButton ID="lnkPhaseMoveup" runat="server" Text="Phase Moveup" />
        <asp:LinkButton ID="lnkPhaseMoveDown" runat="server" Text="Phase Move Down" />
        <asp:Panel ID="pnlphaseTop" runat="server"></asp:Panel>
        <asp:Label ID="labelphasetemp" runat="server" />
        <img id="cmdLoadDefaults" runat="server" alt="Load Defaults" />
        <asp:Label ID="labelphasemail" runat="server" />
        <asp:ImageButton ID="cmdAddRoot" runat="server" AlternateText="Add Root" />
        <asp:Label ID="labelphasesub" runat="server" />
        <asp:ImageButton ID="cmdAddChild" runat="server" AlternateText="Add Child" />
        <asp:Label ID="Label11" runat="server" />
        <asp:ImageButton ID="imgbtnDeletePhases" runat="server" AlternateText="Delete Phases" />
        <asp:ImageButton ID="imgbtnSavePhases" runat="server" AlternateText="Save Phases" />
        <asp:TextBox ID="txtPhaseDetails" runat="server" />
        <asp:TextBox ID="txtBudgetHrs" runat="server" />
        <asp:CheckBox ID="chkCap" runat="server" Text="Cap" />
        <asp:Label ID="Label12" runat="server" />
        <asp:TextBox ID="txtParentPhase" runat="server" />
        <asp:ImageButton ID="cmdClearPhaseParent" runat="server" AlternateText="Clear Phase Parent" />
        <asp:Label ID="Label8" runat="server" />
        <asp:CheckBox ID="chkActive" runat="server" Text="Active" />
        <asp:CheckBox ID="chkHourly" runat="server" Text="Hourly" />
        <asp:DataGrid ID="gridCheckList" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="project_phase_job_code_id" />
                <asp:BoundColumn DataField="project_job_code_id" />
                <asp:TemplateColumn HeaderText="Assigned">
                    <ItemTemplate><asp:CheckBox ID="chkAssignedFlag" runat="server" Checked='<%# Val(Eval("assigned_flag") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="job_code_name" HeaderText="Job code" />
            </Columns>
        </asp:DataGrid>
        <host:TreeView ID="treeviewPhases" runat="server" ShowCheckBoxes="None" />
        <asp:LinkButton ID="lnkbtnSaveJobcodes" runat="server" Text="Save Jobcodes" />
        <asp:LinkButton ID="linkAddMainJobcode" runat="server" Text="Add Main Jobcode" />
        <asp:LinkButton ID="linkAddChildJobcode" runat="server" Text="Add Child Jobcode" />
        <asp:LinkButton ID="lnkbtnDeleteJobcodes" runat="server" Text="Delete Jobcodes" />
        <asp:LinkButton ID="lnkJobCodeMoveup" runat="server" Text="Job Code Moveup" />
        <asp:LinkButton ID="lnkJobCodeMovedown" runat="server" Text="Job Code Movedown" />
        <asp:Label ID="label9" runat="server" />
        <img id="Img1" runat="server" alt="Img1" />
        <asp:Label ID="label16" runat="server" />
        <asp:ImageButton ID="ImageButton2" runat="server" AlternateText="Image Button2" />
        <asp:Label ID="label23" runat="server" />
        <asp:ImageButton ID="ImageButton3" runat="server" AlternateText="Image Button3" />
        <asp:Label ID="Label24" runat="server" />
        <asp:ImageButton ID="ImageButton4" runat="server" AlternateText="Image Button4" />
        <asp:LinkButton ID="LinkButton13" runat="server" Text="Link Button13" />
        <asp:ImageButton ID="ImageButton5" runat="server" AlternateText="Image Button5" />
        <asp:LinkButton ID="LinkButton14" runat="server" Text="Link Button14" />
        <asp:TextBox ID="txtJobCodeDetails" runat="server" />
        <asp:TextBox ID="txtBillRate" runat="server" />
        <asp:RadioButton ID="radBasic" runat="server" GroupName="grpBill" Text="Basic" />
        <asp:Label ID="Label25" runat="server" />
        <asp:TextBox ID="txtJobcodeParent" runat="server" />
        <asp:ImageButton ID="cmdClearJobCodeParent" runat="server" AlternateText="Clear Job Code Parent" />
        <asp:Label ID="Label26" runat="server" />
        <asp:CheckBox ID="chkJovcodeActive" runat="server" Text="Jovcode Active" />
        <asp:RadioButton ID="radAdditional" runat="server" GroupName="grpBill" Text="Additional" />
        <asp:DataGrid ID="DataGrid1" runat="server" />
        <host:TreeView ID="treeviewJobCodes" runat="server" ShowCheckBoxes="All" />
        <div id="divJobcodes" runat="server"></div>
        <asp:Panel ID="pnlJobCodesTop" runat="server"></asp:Panel>
        <asp:Label ID="lbljobtemp" runat="server" />
        <asp:Label ID="lbljobmain" runat="server" />
        <asp:ImageButton ID="cmdAddRootJobcode" runat="server" AlternateText="Add Root Jobcode" />
        <asp:Label ID="lbljobsub" runat="server" />
        <asp:ImageButton ID="cmdAddChildJobcode" runat="server" AlternateText="Add Child Jobcode" />
        <asp:Panel ID="pnlJobcodestreeview" runat="server"></asp:Panel>
        <asp:Panel ID="pnljobcodesctrls" runat="server"></asp:Panel>
        <asp:ImageButton ID="btnDeleteJobcodes" runat="server" AlternateText="Delete Jobcodes" />
        <asp:ImageButton ID="imgbtnSaveJobcodes" runat="server" AlternateText="Save Jobcodes" />
        <asp:Label ID="Label111" runat="server" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:Label ID="Label13" runat="server" />
        <asp:Label ID="Label21" runat="server" />
        <asp:Label ID="Label22" runat="server" />
        <asp:DropDownList ID="ddlEmployees" runat="server" />
        <asp:Button ID="btnOk" runat="server" Text="Add member" OnClientClick="document.getElementById('hdn_EmpId').value = document.getElementById('ddlEmployees').value;" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:DropDownList ID="ddlTeam" runat="server" />
        <asp:Button ID="btnTeamOk" runat="server" Text="Add team" OnClientClick="document.getElementById('hdn_TeamId').value = document.getElementById('ddlTeam').value;" />
        <asp:Button ID="btnTeamCancel" runat="server" Text="Team Cancel" />
        <asp:DataGrid ID="grid_active" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="clc_user_name" HeaderText="Member" />
                <asp:BoundColumn DataField="flag_active" HeaderText="Active" />
            </Columns>
        </asp:DataGrid>
        <asp:ImageButton ID="imgInfoActive" runat="server" AlternateText="img Info Active" />
        <asp:Button ID="btnActive" runat="server" Text="Active" />
        <asp:Button ID="btniInactive" runat="server" Text="i Inactive" />
        <asp:Button ID="btnActiveCancel" runat="server" Text="Active Cancel" />
        <asp:DropDownList ID="ddlprojectPhase" runat="server" />
        <asp:Button ID="btnPhaseOk" runat="server" Text="Add phases" />
        <asp:Button ID="btnPhaseCancel" runat="server" Text="Phase Cancel" />
        <asp:ListBox ID="listJobcodes" runat="server" />
        <asp:Button ID="btnjobcodeOk" runat="server" Text="Add job codes" OnClientClick="document.getElementById('hdn_jobcode').value = document.getElementById('listJobcodes').value;" />
        <asp:Button ID="btnjobcodeCancel" runat="server" Text="jobcode Cancel" />
        <asp:Image ID="Image2" runat="server" AlternateText="Image2" />
        <asp:Button ID="btnOkInfo" runat="server" Text="Ok Info" />
        <asp:Image ID="Image1" runat="server" AlternateText="Image1" />
        <asp:Button ID="btnYes" runat="server" Text="Yes" />
        <asp:Button ID="btnNo" runat="server" Text="No" />
        <asp:Button ID="btnCancelProjectChange" runat="server" Text="Cancel Project Change" />
        <asp:HiddenField ID="hdnPanelToShow" runat="server" />
        <asp:HiddenField ID="hdn_phase" runat="server" />
        <asp:HiddenField ID="hdn_jobcode" runat="server" />
        <asp:HiddenField ID="hdnParentPhaseId" runat="server" />
        <asp:HiddenField ID="hdnParentJojcodeId" runat="server" />
        <asp:HiddenField ID="hdn_EmpId" runat="server" />
        <asp:HiddenField ID="hdn_TeamId" runat="server" />
        <asp:HiddenField ID="hdnCreatePhase" runat="server" />
        <asp:HiddenField ID="hdnDeletePhase" runat="server" />
        <asp:HiddenField ID="hdnJobCodeCreate" runat="server" />
        <asp:HiddenField ID="hdnCanAssignTeam" runat="server" />
        <asp:HiddenField ID="hdnTabSelected" runat="server" />
        <asp:HiddenField ID="hdnStoredProjectData" runat="server" />
        <asp:HiddenField ID="hdnSortOrderFirst" runat="server" />
        <asp:HiddenField ID="hdnSortOrderSecond" runat="server" />
        <asp:HiddenField ID="hdnSelectedPhaseNodeSortOrder" runat="server" />
        <asp:HiddenField ID="hdnSelectedJobNodeSortOrder" runat="server" />
        <asp:HiddenField ID="hdnpreVal" runat="server" />
        <asp:HiddenField ID="hdnPhaseJobcodeSlips" runat="server" />
        <asp:HiddenField ID="HiddenDepartment" runat="server" />
        <asp:HiddenField ID="HiddentxtCountry" runat="server" />
        <asp:HiddenField ID="HiddenOriginator" runat="server" />
        <asp:HiddenField ID="HiddenPrincipal" runat="server" />
        <asp:HiddenField ID="HiddenProjectLeader" runat="server" />
        <asp:HiddenField ID="hdnActiveInactive" runat="server" />
        <asp:HiddenField ID="hdnProjectType" runat="server" />
        <asp:HiddenField ID="hdnProjectTypeId" runat="server" />
        <asp:HiddenField ID="hdnDeleteJobCode" runat="server" />
        <asp:HiddenField ID="hdnUpdateProjectNo" runat="server" />
        <asp:HiddenField ID="hdnUpdateProjectName" runat="server" />
        <asp:HiddenField ID="hdnProjectNameNumber" runat="server" />
        <asp:HiddenField ID="hdnTaskReq" runat="server" />
        <asp:HiddenField ID="hdnPhaseScrollPos" runat="server" />
        <asp:HiddenField ID="hdnJobScrollPos" runat="server" />
    </form>
</body>
</html>
