<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectPhasesJobCodes.aspx.vb" Inherits="ElriTec.ProjectPhasesJobCodes" EnableEventValidation="false" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectPhasesJobCodes --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>ElriTec - Preferences: ProjectPhasesJobCodes</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:LinkButton ID="lnkbtnSavePhases" runat="server" Text="lnkbtnSavePhases" />
        <asp:LinkButton ID="linkAddMainphase" runat="server" Text="linkAddMainphase" />
        <asp:LinkButton ID="linkAddChildPhase" runat="server" Text="linkAddChildPhase" />
        <asp:LinkButton ID="lnkbtnDeletePhases" runat="server" Text="lnkbtnDeletePhases" />
        <asp:LinkButton ID="lnkPhaseMoveUp" runat="server" Text="lnkPhaseMoveUp" />
        <asp:LinkButton ID="lnkPhaseMoveDown" runat="server" Text="lnkPhaseMoveDown" />
        <asp:LinkButton ID="linkLoadDefPhases" runat="server" Text="linkLoadDefPhases" />
        <asp:Panel ID="pnlphaseTop" runat="server"></asp:Panel>
        <asp:Label ID="labelphasetemp" runat="server" />
        <img id="cmdLoadDefaults" runat="server" alt="" />
        <asp:Label ID="labelphasemail" runat="server" />
        <asp:ImageButton ID="cmdAddRoot" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdAddRoot" ToolTip="cmdAddRoot" />
        <asp:Label ID="labelphasesub" runat="server" />
        <asp:ImageButton ID="cmdAddChild" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdAddChild" ToolTip="cmdAddChild" />
        <asp:ImageButton ID="imgbtnDeletePhases" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgbtnDeletePhases" ToolTip="imgbtnDeletePhases" />
        <asp:ImageButton ID="imgbtnSavePhases" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgbtnSavePhases" ToolTip="imgbtnSavePhases" />
        <asp:Label ID="Label11" runat="server" />
        <asp:TextBox ID="txtPhaseDetails" runat="server" />
        <asp:CheckBox ID="chkActive" runat="server" Text="chkActive" />
        <asp:Label ID="Label12" runat="server" />
        <asp:TextBox ID="txtBudgetHrs" runat="server" />
        <asp:CheckBox ID="chkPhaseAdd" runat="server" Text="chkPhaseAdd" />
        <asp:CheckBox ID="chkCap" runat="server" Text="chkCap" />
        <asp:CheckBox ID="chkHourly" runat="server" Text="chkHourly" />
        <asp:Label ID="Label8" runat="server" />
        <asp:TextBox ID="txtParentPhase" runat="server" />
        <asp:ImageButton ID="cmdClearPhaseParent" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdClearPhaseParent" ToolTip="cmdClearPhaseParent" />
        <asp:DataGrid ID="gridCheckList" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_phases_job_codes_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Assigned"><ItemTemplate><asp:CheckBox ID="chkAssignedFlag" runat="server" Checked='<%# Not IsDBNull(Eval("assigned_flag")) AndAlso CBool(Eval("assigned_flag")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="description" HeaderText="Job code" />
            </Columns>
        </asp:DataGrid>
        <host:TreeView ID="treeviewPhases" runat="server"></host:TreeView>
        <asp:LinkButton ID="lnkbtnSaveJobcodes" runat="server" Text="lnkbtnSaveJobcodes" />
        <asp:LinkButton ID="linkAddMainJobcode" runat="server" Text="linkAddMainJobcode" />
        <asp:LinkButton ID="linkAddChildJobcode" runat="server" Text="linkAddChildJobcode" />
        <asp:LinkButton ID="lnkbtnDeleteJobcodes" runat="server" Text="lnkbtnDeleteJobcodes" />
        <asp:LinkButton ID="lnkJobCodeMoveUp" runat="server" Text="lnkJobCodeMoveUp" />
        <asp:LinkButton ID="lnkJobCodeMoveDown" runat="server" Text="lnkJobCodeMoveDown" />
        <asp:LinkButton ID="linkLoadDefJobcodes" runat="server" Text="linkLoadDefJobcodes" />
        <asp:ImageButton ID="ImageButton4" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="ImageButton4" ToolTip="ImageButton4" />
        <asp:LinkButton ID="LinkButton13" runat="server" Text="LinkButton13" />
        <asp:ImageButton ID="ImageButton5" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="ImageButton5" ToolTip="ImageButton5" />
        <asp:LinkButton ID="LinkButton14" runat="server" Text="LinkButton14" />
        <asp:Label ID="Label24" runat="server" />
        <asp:TextBox ID="txtJobCodeDetails" runat="server" />
        <asp:TextBox ID="txtBillRate" runat="server" />
        <asp:CheckBox ID="chkJobAdd" runat="server" Text="chkJobAdd" />
        <asp:RadioButton ID="radBasic" runat="server" GroupName="grpPhaseType" Text="radBasic" />
        <asp:Label ID="Label25" runat="server" />
        <asp:TextBox ID="txtJobcodeParent" runat="server" />
        <asp:ImageButton ID="cmdClearJobCodeParent" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdClearJobCodeParent" ToolTip="cmdClearJobCodeParent" />
        <asp:Label ID="Label26" runat="server" />
        <asp:CheckBox ID="chkJovcodeActive" runat="server" Text="chkJovcodeActive" />
        <asp:RadioButton ID="radAdditional" runat="server" GroupName="grpPhaseType" Text="radAdditional" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="description" HeaderText="Description" />
            </Columns>
        </asp:DataGrid>
        <host:TreeView ID="treeviewJobCodes" runat="server" ShowCheckBoxes="All"></host:TreeView>
        <div id="divJobcodes" runat="server"></div>
        <asp:Panel ID="pnlJobCodesTop" runat="server"></asp:Panel>
        <asp:Label ID="lbljobtemp" runat="server" />
        <asp:Label ID="lbljobmain" runat="server" />
        <asp:ImageButton ID="cmdAddRootJobcode" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdAddRootJobcode" ToolTip="cmdAddRootJobcode" />
        <asp:Label ID="lbljobsub" runat="server" />
        <asp:ImageButton ID="cmdAddChildJobcode" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdAddChildJobcode" ToolTip="cmdAddChildJobcode" />
        <asp:Panel ID="pnlJobcodestreeview" runat="server"></asp:Panel>
        <asp:Panel ID="pnljobcodesctrls" runat="server"></asp:Panel>
        <asp:ImageButton ID="btnDeleteJobcodes" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnDeleteJobcodes" ToolTip="btnDeleteJobcodes" />
        <asp:ImageButton ID="imgbtnSaveJobcodes" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgbtnSaveJobcodes" ToolTip="imgbtnSaveJobcodes" />
        <asp:Label ID="Label111" runat="server" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:Label ID="Label13" runat="server" />
        <asp:Label ID="Label21" runat="server" />
        <asp:Label ID="Label22" runat="server" />
        <asp:DropDownList ID="ddlprojectPhase" runat="server"></asp:DropDownList>
        <asp:Button ID="btnPhaseOk" runat="server" Text="btnPhaseOk" />
        <asp:Button ID="btnPhaseCancel" runat="server" Text="btnPhaseCancel" />
        <asp:ListBox ID="listJobcodes" runat="server"></asp:ListBox>
        <asp:Button ID="btnjobcodeOk" runat="server" Text="btnjobcodeOk" />
        <asp:Button ID="btnjobcodeCancel" runat="server" Text="btnjobcodeCancel" />
        <asp:HiddenField ID="hdn_phase" runat="server" />
        <asp:HiddenField ID="hdn_jobcode" runat="server" />
        <asp:HiddenField ID="hdnParentPhaseId" runat="server" />
        <asp:HiddenField ID="hdnParentJojcodeId" runat="server" />
        <asp:HiddenField ID="hdnCreatePhase" runat="server" />
        <asp:HiddenField ID="hdnDeletePhase" runat="server" />
        <asp:HiddenField ID="hdnJobCodeCreate" runat="server" />
        <asp:HiddenField ID="hdnDecimalSeparator" runat="server" />
        <asp:HiddenField ID="hdnPhaseScrollPos" runat="server" />
        <asp:HiddenField ID="hdnJobScrollPos" runat="server" />
    </form>
</body>
</html>
