<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersTimeExpense.aspx.vb" Inherits="ElriTec.UsersTimeExpense" EnableEventValidation="false" %>
<%-- Preferences > Users > Time & Expense: the user list (select a row with ">"), the filter, "new user" (btnNew) and the selected user's settings. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Time & Expense</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="Label1" runat="server" />
        <asp:ImageButton ID="btnGoToContact" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Go To Contact" />
        <asp:Image ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="New" onclick="fp_ShowPanel('pnlAddUser', true)" ToolTip="New user" />
        <asp:DataGrid ID="gridUser" runat="server" AutoGenerateColumns="False" DataKeyField="user_id">
            <SelectedItemStyle BackColor="#FFFFC0" />
            <Columns>
                <asp:BoundColumn DataField="user_id" Visible="False" />
                <asp:BoundColumn DataField="security_group_id" Visible="False" />
                <asp:ButtonColumn CommandName="Select" Text="&gt;"><ItemStyle CssClass="selcol" /></asp:ButtonColumn>
                <asp:TemplateColumn HeaderText="L"><ItemTemplate><asp:CheckBox ID="chkLicensed" runat="server" Checked='<%# ff_IsNull(Eval("is_licensed")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="clc_user_name" HeaderText="Name" />
                <asp:BoundColumn DataField="status" HeaderText="Status" />
                <asp:TemplateColumn HeaderText="Workgroup"><ItemTemplate><asp:DropDownList ID="ddGroup" runat="server" /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate></asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
                <asp:TemplateColumn />
                <asp:BoundColumn DataField="contact_id" Visible="False" />
                <asp:BoundColumn DataField="clc_user_name" Visible="False" />
            </Columns>
        </asp:DataGrid>
        <div id="divTimeExpensesFilterUsers" runat="server">
            <asp:CheckBox ID="chkFilter" runat="server" Text="Filter" AutoPostBack="true" /><br />
            <asp:Label ID="Label10" runat="server" Text="Name starts with / contains:" />
            <asp:TextBox ID="txtStart" runat="server" /><br />
            <asp:TextBox ID="txtContains" runat="server" /><br />
            <asp:DropDownList ID="ddFGroup" runat="server" /><br />
            <asp:Label ID="Label11" runat="server" Text="Workgroup:" />
            <asp:CheckBox ID="chkActive" runat="server" Text="Active" /><br />
            <asp:CheckBox ID="chkOnLeave" runat="server" Text="On Leave" /><br />
            <asp:CheckBox ID="chkTerminated" runat="server" Text="Terminated" /><br />
            <asp:DropDownList ID="ddOrAnd" runat="server"><asp:ListItem Text="Or" Value="OR" /><asp:ListItem Text="And" Value="AND" /></asp:DropDownList><br />
            <asp:Label ID="Label12" runat="server" />
            <asp:Label ID="Label13" runat="server" />
            <asp:Label ID="Label14" runat="server" />
        </div>
        <asp:Label ID="lblTimeExpense" runat="server" />
        <div id="timeExpDetailsUser" runat="server">
            <asp:Label ID="lblRequiredHours" runat="server" Text="Required hours (Sun..Sat, total)" />
            <asp:Label ID="lblDSESalary" runat="server" Text="DSE salary" />
            <asp:Label ID="lblDPESalary" runat="server" Text="DPE salary" />
            <asp:Label ID="lblChargeRate" runat="server" Text="Charge rate" />
            <asp:Label ID="lblCostRate" runat="server" Text="Cost rate" />
            <asp:ImageButton ID="cmdDSE" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="DSE" />
            <asp:ImageButton ID="cmdDPE" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="DPE" />
            <asp:TextBox ID="txtSunHours" runat="server" /><br />
            <asp:TextBox ID="txtMonHours" runat="server" /><br />
            <asp:TextBox ID="txtTueHours" runat="server" /><br />
            <asp:TextBox ID="txtWedHours" runat="server" /><br />
            <asp:TextBox ID="txtThuHours" runat="server" /><br />
            <asp:TextBox ID="txtFriHours" runat="server" /><br />
            <asp:TextBox ID="txtSatHours" runat="server" /><br />
            <asp:TextBox ID="txtTotalHours" runat="server" /><br />
            <asp:Label ID="lblRequiredHours0" runat="server" />
            <asp:Label ID="Label16" runat="server" />
            <asp:Label ID="Label17" runat="server" />
            <asp:Label ID="Label7" runat="server" />
            <asp:Label ID="Label2" runat="server" />
            <asp:Label ID="Label8" runat="server" />
            <asp:Label ID="Label9" runat="server" />
            <asp:Label ID="Label15" runat="server" />
            <asp:TextBox ID="txtDSESalary" runat="server" /><br />
            <asp:TextBox ID="txtDPESalary" runat="server" /><br />
            <asp:TextBox ID="txtChargeRate" runat="server" /><br />
            <asp:TextBox ID="txtCostRate" runat="server" /><br />
            <asp:CheckBox ID="chkHourly" runat="server" Text="Hourly" /><br />
            <asp:CheckBox ID="chkOverhead" runat="server" Text="Overhead" /><br />
        </div>
        <asp:Panel ID="Panel1" runat="server">
            <asp:Label ID="lblTimeExpense9" runat="server" Text="Project list shows" />
            <asp:RadioButton ID="rdName" runat="server" Text="Name" GroupName="fmt" /><br />
            <asp:RadioButton ID="rdNumber" runat="server" Text="Number" GroupName="fmt" /><br />
            <asp:RadioButton ID="rdNumberName" runat="server" Text="Number - Name" GroupName="fmt" /><br />
            <asp:RadioButton ID="rdNameNumber" runat="server" Text="Name - Number" GroupName="fmt" /><br />
        </asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="__doPostBack('lnkSave','');return false;" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:Label ID="lblUserName" runat="server" />
        <asp:CheckBox ID="chkprefilledte" runat="server" Text="Prefill new slips" /><br />
        <asp:Panel ID="pnlTEDetailOptions" runat="server">
            <asp:DropDownList ID="ddDate" runat="server"><asp:ListItem Text="Current Date" Value="Current Date" /><asp:ListItem Text="Last Slip Date" Value="Last Slip Date" /></asp:DropDownList><br />
            <asp:Label ID="lblDefaultDate" runat="server" Text="Default date" />
            <asp:Label ID="lblDefaultProject" runat="server" Text="Default project" />
            <asp:Label ID="lbldefaultEmployee" runat="server" Text="Default employee" />
            <asp:Label ID="lblDefaultType" runat="server" Text="Default type" />
            <asp:DropDownList ID="ddProject" runat="server"><asp:ListItem Text="Blank" Value="Blank" /><asp:ListItem Text="Last Project" Value="Last Project" /></asp:DropDownList><br />
            <asp:DropDownList ID="ddEmployee" runat="server"><asp:ListItem Text="Current User" Value="Current User" /><asp:ListItem Text="Blank" Value="Blank" /></asp:DropDownList><br />
            <asp:DropDownList ID="ddType" runat="server"><asp:ListItem Text="Time" Value="Time" /><asp:ListItem Text="Expense" Value="Expense" /></asp:DropDownList><br />
            <asp:Label ID="Label18" runat="server" />
        </asp:Panel>
        <asp:HiddenField ID="txtUserHRID" runat="server" />
        <asp:Panel ID="pnlAddUser" runat="server" style="display:none;border:1px solid #999;padding:4px">
            <asp:Label ID="Label3" runat="server" Text="User name" />
            <asp:TextBox ID="txtUserName" runat="server" /><br />
            <asp:Label ID="Label4" runat="server" Text="Initials" />
            <asp:TextBox ID="txtInital" runat="server" /><br />
            <asp:Label ID="Label6" runat="server" Text="Login name" />
            <asp:TextBox ID="txtLoginName" runat="server" /><br />
            <asp:Label ID="Label5" runat="server" Text="Password" />
            <asp:TextBox ID="txtPassword" runat="server" /><br />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" OnClientClick="fp_ShowPanel('pnlAddUser', false);return false;" />
            <asp:Button ID="btnDone" runat="server" Text="OK" OnClientClick="fp_AddUserDetails()" />
        </asp:Panel>
        <asp:HiddenField ID="hdnSecChk" runat="server" />
        <asp:HiddenField ID="hdnUserDetails" runat="server" />
        <asp:HiddenField ID="hdnSelRowId" runat="server" />
        <asp:HiddenField ID="hdngridUserUpdated" runat="server" Value="False" />
    </form>
</body>
</html>
