<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersDefaults.aspx.vb" Inherits="ElriTec.UsersDefaults" EnableEventValidation="false" %>
<%-- Preferences > Users > Defaults: values a new user starts with (rates, salaries, Skype, workgroup) and who is told of updates. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - User defaults</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="formUserDefaults" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server">
            <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Label ID="Label12" runat="server" Text="User defaults" />
        <asp:Panel ID="Panel1" runat="server">
            <asp:Panel ID="Panel2" runat="server">
                <asp:Label ID="Label13" runat="server" Text="Options" />
                <asp:CheckBox ID="chkAutoAssignWorkgroup" runat="server" Text="Assign the default workgroup" /><br />
                <asp:CheckBox ID="chkUseSkype" runat="server" Text="Use Skype" /><br />
            </asp:Panel>
            <asp:Panel ID="Panel3" runat="server">
                <asp:Label ID="Label14" runat="server" Text="Rates and salaries" />
                <asp:Label ID="Label15" runat="server" Text="Charge rate / cost rate" />
                <asp:Label ID="Label1" runat="server" Text="DPE salary" />
                <asp:Label ID="Label2" runat="server" Text="DSE salary" />
                <asp:Label ID="Label3" runat="server" Text="" />
                <asp:TextBox ID="txtChargeRate" runat="server" placeholder="Charge rate" ToolTip="Charge rate" /><br />
                <asp:TextBox ID="txtCostRate" runat="server" placeholder="Cost rate" ToolTip="Cost rate" /><br />
                <asp:TextBox ID="txtDPESalary" runat="server" placeholder="DPE salary" ToolTip="DPE salary" /><br />
                <asp:TextBox ID="txtDSESalary" runat="server" placeholder="DSE salary" ToolTip="DSE salary" /><br />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="pnlUpdatePatchNotification" runat="server">
            <asp:Label ID="lblPatchUpdate" runat="server" Text="Update notices for" />
            <asp:TextBox ID="txtRemindersFor" runat="server" /><br />
            <asp:ImageButton ID="Image1" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Image1" OnClientClick="fp_ShowPanel('PanEmp', true);return false;" />
            <asp:Panel ID="PanEmp" runat="server">
                <asp:DataGrid ID="gridUsersForNotification" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" Checked='<%# CStr(Eval("cSEL")) = "1" %>' onclick="fp_SetVal('CountHiddenField', document.querySelectorAll('#gridUsersForNotification input:checked').length)" /></ItemTemplate></asp:TemplateColumn>
                        <asp:BoundColumn DataField="user_logon" HeaderText="User" />
                        <asp:BoundColumn DataField="user_id" Visible="False" />
                    </Columns>
                </asp:DataGrid>
            </asp:Panel>
        </asp:Panel>
        <asp:HiddenField ID="hdnDecimalSeparator" runat="server" />
        <asp:HiddenField ID="CountHiddenField" runat="server" Value="0" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
    </form>
</body>
</html>
