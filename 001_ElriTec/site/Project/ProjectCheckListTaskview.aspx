<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectCheckListTaskView.aspx.vb" Inherits="ElriTec.ProjectCheckListTaskView" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Checklist task</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="Checklisttaskview" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:LinkButton ID="lnkdelete" runat="server" Text="Delete task" OnClientClick="return confirm('Are you sure you want to delete this task?');" />
            <asp:ImageButton ID="cmd_delete" runat="server" AlternateText="Delete" OnClientClick="return confirm('Are you sure you want to delete this task?');" />
            <asp:LinkButton ID="lnkToDo" runat="server" Text="Create to-do" />
            <asp:LinkButton ID="lnkViewToDo" runat="server" Text="View to-do" />
            <asp:CheckBox ID="chkbox" runat="server" AutoPostBack="true" Text="To-do" />
        </div>
        <div>
            Project <asp:TextBox ID="txtProject" runat="server" ReadOnly="true" />
            Phase <asp:TextBox ID="txtPhase" runat="server" ReadOnly="true" />
            Type <asp:TextBox ID="txttype" runat="server" ReadOnly="true" />
            Task <asp:TextBox ID="txtTask" runat="server" />
            <asp:Label ID="Label7" runat="server" Text="Status" /> <asp:Label ID="lblStatus" runat="server" onclick="fp_ToggleTaskStatus(this);" />
        </div>
        <asp:Label ID="Label9" runat="server" Text="Start" /> <asp:Label ID="Label10" runat="server" Text="End" /> <asp:Label ID="Label11" runat="server" Text="Hours" /> <asp:Label ID="Label12" runat="server" Text="Amount" />
        <asp:Panel ID="pnlbudget" runat="server"><asp:Label ID="Label1" runat="server" Text="Budget" />
            <asp:TextBox ID="txtstart" runat="server" /> <asp:TextBox ID="txtend" runat="server" /> <asp:TextBox ID="txthrs" runat="server" /> <asp:TextBox ID="txtamount" runat="server" />
        </asp:Panel>
        <asp:Panel ID="pnlactual" runat="server"><asp:Label ID="Label2" runat="server" Text="Actual" />
            <asp:TextBox ID="txtactstart" runat="server" /> <asp:TextBox ID="txtactend" runat="server" /> <asp:TextBox ID="txtacthrs" runat="server" /> <asp:TextBox ID="txtactamt" runat="server" />
        </asp:Panel>
        <asp:Panel ID="pnlvariance" runat="server"><asp:Label ID="Label3" runat="server" Text="Variance" /> <asp:Label ID="lblVarStDays" runat="server" /> <asp:Label ID="lblVarEndDays" runat="server" />
            <asp:TextBox ID="txtvstrat" runat="server" /> <asp:TextBox ID="txtvsend" runat="server" /> <asp:TextBox ID="txtvhrs" runat="server" /> <asp:TextBox ID="txtvamt" runat="server" />
        </asp:Panel>
        <div>
            <asp:Label ID="lblactual" runat="server" Text="Progress" /> <asp:TextBox ID="txtactual" runat="server" ReadOnly="true" />
            <asp:Label ID="lblestimated" runat="server" Text="Estimated" /> <asp:TextBox ID="txtestimated" runat="server" />
            <asp:Label ID="Label4" runat="server" Text="Description" /> <asp:TextBox ID="txtdescription" runat="server" TextMode="MultiLine" />
            <asp:Label ID="Label5" runat="server" /> <asp:Label ID="Label6" runat="server" /> <asp:Label ID="Label8" runat="server" /> <asp:Label ID="Label13" runat="server" />
            <asp:Label ID="Label14" runat="server" /> <asp:Label ID="Label15" runat="server" /> <asp:Label ID="Label16" runat="server" /> <asp:Label ID="Label17" runat="server" />
        </div>
        <asp:Label ID="lblMessage" runat="server" />
        <asp:Label ID="lblcontact" runat="server" Text="Contacts" />
        <asp:GridView ID="gridcontact" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkAssign" runat="server" Checked='<%# Eval("chk") = 1 %>' /><asp:HiddenField ID="hdnPTCId" runat="server" Value='<%# Eval("project_task_contact_id") %>' /><asp:Label ID="lblContact_id" runat="server" CssClass="hid" Text='<%# Eval("contact_id") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Contact"><ItemTemplate><asp:Label ID="lblContact" runat="server" Text='<%# Eval("contact_name") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="contact_role" HeaderText="Role" />
            </Columns>
        </asp:GridView>
        <asp:Label ID="lblprojteam" runat="server" Text="Team" />
        <asp:GridView ID="gridprojectteam" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:CheckBox ID="chkprjAssign" runat="server" Checked='<%# Eval("chk") = 1 %>' /><asp:Label ID="lbluser_id" runat="server" CssClass="hid" Text='<%# Eval("user_id") %>' /><asp:Label ID="lblproject_task_user_id" runat="server" CssClass="hid" Text='<%# Eval("project_task_user_id") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Team member"><ItemTemplate><asp:Label ID="lblemployee" runat="server" Text='<%# Eval("clc_user_name") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="member_role" HeaderText="Role" />
            </Columns>
        </asp:GridView>
        <asp:Button ID="btdone" runat="server" Text="Done" />
        <asp:HiddenField ID="hdnStatus" runat="server" />
        <asp:HiddenField ID="hdnlabelChgd" runat="server" Value="false" />
        <asp:HiddenField ID="hdnNewDate" runat="server" />
        <asp:HiddenField ID="hdnPhaseId" runat="server" />
        <asp:HiddenField ID="hdnEventTODOID" runat="server" />
        <asp:HiddenField ID="hdnEventTOIDexits" runat="server" />
        <asp:HiddenField ID="hdnActualEndDate" runat="server" />
        <asp:HiddenField ID="hdnVarianceEndDate" runat="server" />
        <asp:HiddenField ID="hdnDelTask" runat="server" />
        <asp:Panel ID="pnldelete" runat="server" style="display:none">
            Delete the to-do of this task?
            <asp:Button ID="btnDelToDo" runat="server" Text="Delete to-do" />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" OnClientClick="document.getElementById('pnldelete').style.display='none'; return false;" />
        </asp:Panel>
    </form>
</body>
</html>
