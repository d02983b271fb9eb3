<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersDetails.aspx.vb" Inherits="ElriTec.UsersDetails" EnableEventValidation="false" %>
<%-- Preferences > Users > Details: the user list (select a row with ">"), the filter, "new user" (btnNew) and the selected user's settings. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Details</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="hdnUserID" runat="server" />
        <asp:HiddenField ID="phone_format" runat="server" />
        <asp:HiddenField ID="phone_format_flag" runat="server" />
        <asp:HiddenField ID="phone_ext" runat="server" />
        <asp:HiddenField ID="hdnSelRowId" runat="server" />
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
        <div id="divFilterUsers" runat="server">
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
        <asp:Label ID="lblPrivileges" runat="server" />
        <%-- Mono can't bind the ID "ScriptManager" (ambiguous with a Page member): its field stays empty. --%><asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="lblUserName" runat="server" />
        <asp:LinkButton ID="lnkAssignContact" runat="server" Text="Assign Contact" />
        <asp:LinkButton ID="lnkGotoContact" runat="server" Text="Goto Contact" />
        <asp:LinkButton ID="cmdSave" runat="server" Text="Save" />
        <asp:UpdatePanel ID="UpdatePanelUserDetails" runat="server"><ContentTemplate>
            <asp:DropDownList ID="ddType" runat="server" AutoPostBack="true" /><br />
            <asp:Label ID="lblNameSecondary" runat="server" Text="Salutation / first / last / middle" />
            <asp:TextBox ID="txt_salutation" runat="server" placeholder="Salutation" ToolTip="Salutation" /><br />
            <asp:TextBox ID="txt_firstname" runat="server" placeholder="First name" ToolTip="First name" /><br />
            <asp:TextBox ID="txt_lastname" runat="server" placeholder="Last name" ToolTip="Last name" /><br />
            <asp:TextBox ID="txt_middleintial" runat="server" placeholder="Middle initial" ToolTip="Middle initial" /><br />
            <asp:Label ID="lblTitle" runat="server" Text="Title" />
            <asp:TextBox ID="txt_title" runat="server" /><br />
            <asp:Label ID="lblAddress1" runat="server" Text="Address 1" />
            <asp:TextBox ID="txt_address1" runat="server" /><br />
            <asp:Label ID="lblAddress2" runat="server" Text="Address 2" />
            <asp:TextBox ID="txt_address2" runat="server" /><br />
            <asp:Label ID="lblCity" runat="server" Text="City" />
            <asp:TextBox ID="txt_city" runat="server" /><br />
            <asp:Label ID="lblState" runat="server" Text="State" />
            <asp:TextBox ID="txt_state" runat="server" /><br />
            <asp:Label ID="lblZip" runat="server" Text="Zip" />
            <asp:TextBox ID="txt_zip" runat="server" /><br />
            <asp:Label ID="lblCountry" runat="server" Text="Country" />
            <asp:TextBox ID="txt_country" runat="server" /><br />
            <asp:CheckBox ID="chkPrincipal" runat="server" Text="Principal" /><br />
            <div id="divCommunication" runat="server">
                <asp:GridView ID="gridContactCommunication" runat="server" AutoGenerateColumns="False" ShowFooter="True">
                    <%-- Hidden by style, not Visible=False: a GridView keeps no text of invisible fields over a post-back. --%>
                    <Columns>
                        <asp:BoundField DataField="communication_type_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                        <asp:BoundField DataField="communication_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                        <asp:TemplateField HeaderText="Type">
                            <ItemTemplate><asp:ImageButton ID="cmd_CommType" runat="server" OnClientClick="return false;" /><asp:DropDownList ID="ddCommunication" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddCommunication_SelectedIndexChanged" /><asp:HiddenField ID="hdnSystemId" runat="server" Value='<%# Eval("system_type_id") %>' /></ItemTemplate>
                            <FooterTemplate><asp:DropDownList ID="ddCommunicationFooter" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddCommunicationFooter_SelectedIndexChanged" /></FooterTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField HeaderText="Number / address">
                            <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /></ItemTemplate>
                            <FooterTemplate><asp:TextBox ID="txtDescriptionTypeFooter" runat="server" /></FooterTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField HeaderText="Ext."><ItemTemplate><asp:TextBox ID="txtExtension" runat="server" Text='<%# Eval("extension") %>' Width="50px" /></ItemTemplate></asp:TemplateField>
                        <asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDeleteComm" runat="server" CommandName="deleterow" Text="Delete" /></ItemTemplate></asp:TemplateField>
                        <asp:BoundField DataField="sort_order" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                        <asp:BoundField DataField="shuffle" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                        <asp:BoundField DataField="item_image" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                        <asp:BoundField DataField="system_type_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                    </Columns>
                </asp:GridView>
                <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add Record" />
                <asp:Label ID="lblCommunications" runat="server" Text="Communications" />
                <asp:ImageButton ID="btnNewComm" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="New Comm" />
            </div>
        </ContentTemplate></asp:UpdatePanel>
        <asp:Label ID="Label2" runat="server" Text="Projects" />
        <asp:Image ID="btnAssignProject" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Assign Project" onclick="fp_ShowPanel('pnlAssignProject', true)" ToolTip="Assign projects" />
        <asp:UpdatePanel ID="UpdatePanelProjectGrid" runat="server"><ContentTemplate>
            <div id="divProjectsUsers" runat="server">
                <asp:DataGrid ID="gridProject" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:BoundColumn DataField="project_member_id" Visible="False" />
                        <asp:BoundColumn DataField="project_name" HeaderText="Project" />
                        <asp:TemplateColumn HeaderText="Role"><ItemTemplate><asp:TextBox ID="txtRole" runat="server" Text='<%# Eval("member_role") %>' onchange="fp_PickToHidden(this, 'HiddenRole');" /><asp:HiddenField ID="HiddenRole" runat="server" Value='<%# Eval("role_id") %>' /></ItemTemplate></asp:TemplateColumn>
                        <asp:TemplateColumn HeaderText="Active"><ItemTemplate><asp:CheckBox ID="chkActive" runat="server" Checked='<%# ff_IsNull(Eval("flag_active")) %>' /></ItemTemplate></asp:TemplateColumn>
                        <asp:ButtonColumn CommandName="Delete" Text="Remove" />
                    </Columns>
                </asp:DataGrid>
            </div>
        </ContentTemplate></asp:UpdatePanel>
        <div id="divUserAdd" runat="server">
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
        </div>
        <asp:Panel ID="pnlAssignProject" runat="server" style="display:none;border:1px solid #999;padding:4px">
            <asp:Panel ID="Panel2" runat="server">
                <asp:RadioButton ID="radProjectType" runat="server" Text="all projects of a type" GroupName="aptype" onclick="fp_ShowPanel('pnlListProject', false);fp_ShowPanel('pnlListProjectTypes', true)" /><br />
                <asp:RadioButton ID="radProject" runat="server" Text="a project" GroupName="aptype" onclick="fp_ShowPanel('pnlListProject', true);fp_ShowPanel('pnlListProjectTypes', false)" /><br />
                <asp:Label ID="lblCaption" runat="server" Text="Add the user to" />
                <asp:Button ID="btnAPOK" runat="server" Text="OK" />
                <asp:Button ID="btnAPCancel" runat="server" Text="Cancel" OnClientClick="fp_ShowPanel('pnlAssignProject', false);return false;" />
            </asp:Panel>
            <asp:Panel ID="pnlListProject" runat="server">
                <asp:DropDownList ID="ddListProject" runat="server" onchange="fp_SetVal('hdnType','Project');fp_SetVal('hdnProjectSelected',this.value)" /><br />
            </asp:Panel>
            <asp:Panel ID="pnlListProjectTypes" runat="server" style="display:none">
                <asp:DropDownList ID="ddListProjectTypes" runat="server" onchange="fp_SetVal('hdnType','Type');fp_SetVal('hdnProjectSelected',this.options[this.selectedIndex].text)" /><br />
            </asp:Panel>
        </asp:Panel>
        <asp:HiddenField ID="hdnSecChk" runat="server" />
        <asp:HiddenField ID="hdnUserDetails" runat="server" />
        <asp:HiddenField ID="hdnType" runat="server" />
        <asp:HiddenField ID="hdnProjectSelected" runat="server" />
        <asp:HiddenField ID="hdngridUserUpdated" runat="server" Value="False" />
    </form>
</body>
</html>
