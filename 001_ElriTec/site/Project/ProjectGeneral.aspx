<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectGeneral.aspx.vb" Inherits="ElriTec.ProjectGeneral" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project general</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <%-- The tab's popups (award, publication, team member) call refreshPage on close. The tab's code binds its grids
         when it is first loaded and has no post-back for them, so the tab is loaded again. --%>
    <script type="text/javascript">function refreshPage() { window.location.href = window.location.href; }</script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="Label1" runat="server" />
        <asp:TextBox ID="txtNotes" runat="server" />
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:Label ID="Label2" runat="server" />
        <asp:DataGrid ID="GridCustomfield" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="10">
            <Columns>
                <asp:TemplateColumn Visible="false">
                    <ItemTemplate><asp:Label ID="lblid" runat="server" Text='<%# Eval("pref_project_custom_field_id") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="field_name" HeaderText="Field" />
                <asp:TemplateColumn HeaderText="Value">
                    <ItemTemplate><asp:TextBox ID="txtfieldvalue" runat="server" Text='<%# Eval("field_value") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlData" runat="server"></asp:Panel>
        <asp:Panel ID="pnlData1" runat="server"></asp:Panel>
        <asp:Label ID="lblDiscShort" runat="server" />
        <asp:TextBox ID="txtDiscShort" runat="server" />
        <asp:Label ID="lblDiscLong" runat="server" />
        <asp:TextBox ID="txtDiscLong" runat="server" />
        <asp:Panel ID="pnlGridTeam" runat="server"></asp:Panel>
        <asp:Panel ID="pnlteamTop" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridTeam" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="project_member_id" HeaderText="Id" />
                <asp:HyperLinkColumn DataTextField="clc_user_name" HeaderText="Member" DataNavigateUrlField="project_member_id" DataNavigateUrlFormatString="ProjectTeamDetailView.aspx?pass_id={0}" Target="_blank" />
                <asp:BoundColumn DataField="member_role" HeaderText="Role" />
                <asp:TemplateColumn HeaderText="Use for proposal">
                    <ItemTemplate><asp:CheckBox ID="chkFlagUse" runat="server" Checked='<%# Val(Eval("flag_use_for_proposal") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="Panel3" runat="server"></asp:Panel>
        <div id="Panel7" runat="server"></div>
        <asp:LinkButton ID="lnkChangeFolder" runat="server" Text="Change Folder" />
        <asp:DataGrid ID="gridProjectPhoto" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="document_id" HeaderText="Id" />
                <asp:BoundColumn DataField="Title" HeaderText="Title" />
                <asp:BoundColumn DataField="file_unc_path" HeaderText="File" />
                <asp:TemplateColumn HeaderText="Use">
                    <ItemTemplate><asp:CheckBox ID="chkFlagUse" runat="server" Checked='<%# Val(Eval("flag_use") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:Image ID="lnkEditDoc" runat="server" AlternateText="Open" /> <asp:Image ID="cmd_deleteDoc" runat="server" AlternateText="Delete" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlData2" runat="server"></asp:Panel>
        <asp:ImageButton ID="imgbtnSaveData" runat="server" AlternateText="Save Data" />
        <asp:Label ID="lblDateStart" runat="server" />
        <asp:TextBox ID="txtDateStarted" runat="server" />
        <asp:Label ID="lblComplete" runat="server" />
        <asp:TextBox ID="txtComplete" runat="server" />
        <asp:Label ID="lblConstrCost" runat="server" />
        <asp:TextBox ID="txtConstrCost" runat="server" />
        <asp:Label ID="lblUnits" runat="server" />
        <asp:Label ID="lblSiteArea" runat="server" />
        <asp:TextBox ID="txtSiteArea" runat="server" />
        <asp:TextBox ID="txtSiteAreaUnits" runat="server" />
        <asp:Label ID="lblBuildArea" runat="server" />
        <asp:TextBox ID="txtBuildArea" runat="server" />
        <asp:TextBox ID="txtBuildAreaUnits" runat="server" />
        <asp:Label ID="lblMisc" runat="server" />
        <asp:TextBox ID="txtMisc" runat="server" />
        <asp:Panel ID="panelPublication" runat="server"></asp:Panel>
        <asp:Panel ID="Panel5" runat="server"></asp:Panel>
        <asp:LinkButton ID="lnkbtnNewPublication" runat="server" Text="New Publication" OnClientClick="return _Open_Popup_Window('ProjectPublicationDetailView.aspx', undefined, 1080, 600);" />
        <asp:DataGrid ID="gridPublications" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="project_publication_id" HeaderText="Id" />
                <asp:TemplateColumn HeaderText="Publication">
                    <ItemTemplate><asp:TextBox ID="txtPublicationName" runat="server" Text='<%# Eval("publication_name") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Year">
                    <ItemTemplate><asp:TextBox ID="txtPublicationYear" runat="server" Text='<%# Eval("publication_year") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Use">
                    <ItemTemplate><asp:CheckBox ID="chkFlagUse" runat="server" Checked='<%# Val(Eval("flag_use") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="lnkEdit" runat="server" AlternateText="Open" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
                <asp:ButtonColumn Text="Delete" CommandName="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlGridAwards" runat="server"></asp:Panel>
        <asp:LinkButton ID="lnkbtnAwards" runat="server" Text="Awards" OnClientClick="return _Open_Popup_Window('ProjectAwardDetailView.aspx', undefined, 1080, 600);" />
        <asp:DataGrid ID="gridAward" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="project_award_id" HeaderText="Id" />
                <asp:TemplateColumn HeaderText="Award">
                    <ItemTemplate><asp:TextBox ID="txtAwardName" runat="server" Text='<%# Eval("name") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Year">
                    <ItemTemplate><asp:TextBox ID="txtAwardYear" runat="server" Text='<%# Eval("award_year") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Use">
                    <ItemTemplate><asp:CheckBox ID="chkFlagUse" runat="server" Checked='<%# Val(Eval("flag_use") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="lnkEdit" runat="server" AlternateText="Open" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
                <asp:ButtonColumn Text="Delete" CommandName="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:LinkButton ID="lnkProjectPhotos" runat="server" Text="Project Photos" />
        <asp:TextBox ID="txtFolder" runat="server" />
        <asp:Panel ID="pnlQuickview" runat="server"></asp:Panel>
        <asp:Label ID="lblProjNo" runat="server" />
        <asp:TextBox ID="txtProjNo" runat="server" />
        <asp:Label ID="lblProjName" runat="server" />
        <asp:TextBox ID="txtProjName" runat="server" />
        <asp:LinkButton ID="lnkBillingClient" runat="server" Text="Billing Client" />
        <asp:TextBox ID="txtBillingClient" runat="server" />
        <asp:Label ID="lblTotalCostToDate" runat="server" />
        <asp:TextBox ID="txtTotalCostToDate" runat="server" />
        <asp:Label ID="lblNetBillPlusMarkup" runat="server" />
        <asp:TextBox ID="txtNetBillPlusMarkup" runat="server" />
        <asp:Label ID="viewType" runat="server" />
        <asp:RadioButton ID="radioAccured" runat="server" GroupName="grpView" Text="io Accured" />
        <asp:RadioButton ID="radioCash" runat="server" GroupName="grpView" Text="io Cash" />
        <asp:Label ID="lblTotalAccuredProfit" runat="server" />
        <asp:TextBox ID="txtTotalAccuredProfit" runat="server" />
        <asp:Label ID="lblProfitability" runat="server" />
        <asp:TextBox ID="txtProfitability" runat="server" />
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
        <asp:GridView ID="gridBasicServices" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundField DataField="phase_name" HeaderText="Service" /><asp:BoundField DataField="TotalHours" HeaderText="Hours" /><asp:BoundField DataField="clc_qv_cost" HeaderText="Cost" /><asp:BoundField DataField="clc_qv_billed" HeaderText="Billed" /><asp:BoundField DataField="clc_qv_remaining" HeaderText="Remaining" />
                <asp:TemplateField><ItemTemplate>
                    <asp:GridView ID="gridBasicServices1" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridBasicServicesN_RowBound">
                        <Columns>
                            <asp:BoundField DataField="phase_name" HeaderText="Service" /><asp:BoundField DataField="TotalHours" HeaderText="Hours" /><asp:BoundField DataField="clc_qv_cost" HeaderText="Cost" /><asp:BoundField DataField="clc_qv_billed" HeaderText="Billed" /><asp:BoundField DataField="clc_qv_remaining" HeaderText="Remaining" />
                            <asp:TemplateField><ItemTemplate>
                                <asp:GridView ID="gridBasicServices2" runat="server" AutoGenerateColumns="false" ShowHeader="false"><Columns><asp:BoundField DataField="phase_name" HeaderText="Service" /><asp:BoundField DataField="TotalHours" HeaderText="Hours" /><asp:BoundField DataField="clc_qv_cost" HeaderText="Cost" /><asp:BoundField DataField="clc_qv_billed" HeaderText="Billed" /><asp:BoundField DataField="clc_qv_remaining" HeaderText="Remaining" /></Columns></asp:GridView>
                            </ItemTemplate></asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                </ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:GridView ID="gridAdditionalServices" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundField DataField="Job_Code" HeaderText="Service" /><asp:BoundField DataField="TotalHours" HeaderText="Hours" /><asp:BoundField DataField="clc_qv_cost" HeaderText="Cost" /><asp:BoundField DataField="clc_qv_billed" HeaderText="Billed" /><asp:BoundField DataField="clc_qv_remaining" HeaderText="Remaining" />
                <asp:TemplateField><ItemTemplate>
                    <asp:GridView ID="gridAdditionalServices1" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="gridAddlServicesN_RowBound">
                        <Columns>
                            <asp:BoundField DataField="Job_Code" HeaderText="Service" /><asp:BoundField DataField="TotalHours" HeaderText="Hours" /><asp:BoundField DataField="clc_qv_cost" HeaderText="Cost" /><asp:BoundField DataField="clc_qv_billed" HeaderText="Billed" /><asp:BoundField DataField="clc_qv_remaining" HeaderText="Remaining" />
                            <asp:TemplateField><ItemTemplate>
                                <asp:GridView ID="gridAdditionalServices2" runat="server" AutoGenerateColumns="false" ShowHeader="false"><Columns><asp:BoundField DataField="Job_Code" HeaderText="Service" /><asp:BoundField DataField="TotalHours" HeaderText="Hours" /><asp:BoundField DataField="clc_qv_cost" HeaderText="Cost" /><asp:BoundField DataField="clc_qv_billed" HeaderText="Billed" /><asp:BoundField DataField="clc_qv_remaining" HeaderText="Remaining" /></Columns></asp:GridView>
                            </ItemTemplate></asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                </ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Label ID="lblBCostToDate" runat="server" />
        <asp:Label ID="lblBBilledToDate" runat="server" />
        <asp:Label ID="lblBTotalBilled" runat="server" />
        <asp:Label ID="lblATotTotalHours" runat="server" />
        <asp:Label ID="lblATotBudHours" runat="server" />
        <asp:Label ID="lblATotOverBudHours" runat="server" />
        <asp:Panel ID="pnlCharts" runat="server"></asp:Panel>
        <asp:Panel ID="panelChartsContainer" runat="server"></asp:Panel>
        <asp:Panel ID="pnlSF330" runat="server"></asp:Panel>
        <asp:Panel ID="pnlFunctionCodes" runat="server"></asp:Panel>
        <asp:Panel ID="pnlDiscTop" runat="server"></asp:Panel>
        <asp:LinkButton ID="linkbtnAddFunctioncodes" runat="server" Text="btn Add Functioncodes" />
        <asp:ImageButton ID="btnAddFunctionCodes" runat="server" AlternateText="Add Function Codes" />
        <asp:DataGrid ID="gridFunctionCodes" runat="server" Width="400px" AutoGenerateColumns="false" AllowPaging="true" PageSize="10" ShowFooter="true">
            <Columns>
                <asp:BoundColumn DataField="project_function_code_id" HeaderText="Id" />
                <asp:TemplateColumn HeaderText="Code">
                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' onchange="fp_PickToHidden(this, 'HiddenDescription');" /><asp:HiddenField ID="HiddenDescription" runat="server" Value='<%# Eval("vl_values_id") %>' /></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txtFooterDescription" runat="server" onchange="fp_PickToHidden(this, 'HiddenFooterDescription');" /><asp:HiddenField ID="HiddenFooterDescription" runat="server" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:LinkButton ID="lnkUpdate" runat="server" Text="Save" CommandName="Update" /> <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" CommandName="Delete" /></ItemTemplate>
                    <FooterTemplate><asp:LinkButton ID="lnkInsert" runat="server" Text="Add" CommandName="Insert" /></FooterTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlProfileCodes" runat="server"></asp:Panel>
        <asp:Panel ID="pnlExperienceTop" runat="server"></asp:Panel>
        <div id="lblcurrentform" runat="server"></div>
        <asp:Panel ID="pnlMain" runat="server"></asp:Panel>
        <asp:Panel ID="pnlInfo" runat="server"></asp:Panel>
        <asp:Panel ID="pnlInfoprjcontacts" runat="server"></asp:Panel>
        <asp:Panel ID="pncontactsTop" runat="server"></asp:Panel>
        <asp:LinkButton ID="linkbtnAddContacts" runat="server" Text="btn Add Contacts" OnClientClick="fpRedirect('../Contact/ContactList.aspx?AddContact=y&_setTab=ProjectGeneral&Page=Contact'); return false;" />
        <asp:DataGrid ID="gridInfoprjcontacts" runat="server" Width="400px" AutoGenerateColumns="false" AllowPaging="true" PageSize="10">
            <Columns>
                <asp:BoundColumn DataField="project_contact_id" HeaderText="Id" />
                <asp:TemplateColumn HeaderText="Default">
                    <ItemTemplate><asp:CheckBox ID="chkIsDefault" runat="server" Checked='<%# Val(Eval("is_default") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="sort_order" HeaderText="Order" />
                <asp:TemplateColumn HeaderText="Contact">
                    <ItemTemplate><asp:LinkButton ID="linkbtnContact_Name" runat="server" Text='<%# Eval("contact_name") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="contact_id" HeaderText="Contact id" />
                <asp:TemplateColumn HeaderText="Role">
                    <ItemTemplate><asp:TextBox ID="txtContactMemberRole" runat="server" Text='<%# Eval("contact_role") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Active">
                    <ItemTemplate><asp:CheckBox ID="chkFlagActive" runat="server" Checked='<%# Val(Eval("is_active") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
                <asp:ButtonColumn Text="Move" CommandName="Moveupdown" />
                <asp:ButtonColumn Text="Delete" CommandName="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlInfoprjmilestones" runat="server"></asp:Panel>
        <asp:Panel ID="pnlmilestoneTop" runat="server"></asp:Panel>
        <asp:LinkButton ID="lnkbtnAddMilestones" runat="server" Text="Add Milestones" />
        <asp:DataGrid ID="gridInfoprjMilestone" runat="server" Width="400px" AutoGenerateColumns="false" AllowPaging="true" PageSize="10">
            <Columns>
                <asp:TemplateColumn HeaderText="Date">
                    <ItemTemplate><asp:TextBox ID="txtdate" runat="server" Text='<%# Eval("event_date", "{0:MM/dd/yyyy}") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Milestone">
                    <ItemTemplate><asp:TextBox ID="txtname" runat="server" Text='<%# Eval("name") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Status">
                    <ItemTemplate><asp:TextBox ID="txtEventStatus" runat="server" Text='<%# Eval("clc_eventstatus") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="cmd_EditMilestone" runat="server" AlternateText="Open" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="event_id" HeaderText="Id" />
                <asp:ButtonColumn Text="Save" CommandName="Update" />
                <asp:ButtonColumn Text="Delete" CommandName="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlMisc" runat="server"></asp:Panel>
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" AlternateText="Save" />
        <asp:LinkButton ID="lnkSaveMisc" runat="server" Text="Save Misc" />
        <asp:LinkButton ID="lnkAddProfileCodes" runat="server" Text="Add Profile Codes" />
        <asp:ImageButton ID="btnAddProfileCodes" runat="server" AlternateText="Add Profile Codes" />
        <asp:HiddenField ID="HiddenSelectedItem" runat="server" />
        <asp:HiddenField ID="HiddenPrev_prj_contact_id" runat="server" />
        <asp:HiddenField ID="HiddenContactMemberRole" runat="server" />
        <asp:HiddenField ID="HiddenEventStatus" runat="server" />
        <asp:HiddenField ID="hdnproject_id" runat="server" />
        <asp:DataGrid ID="gridProfileCodes" runat="server" Width="400px" AutoGenerateColumns="false" AllowPaging="true" PageSize="10" ShowFooter="true">
            <Columns>
                <asp:BoundColumn DataField="project_profile_code_id" HeaderText="Id" />
                <asp:TemplateColumn HeaderText="Code">
                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' onchange="fp_PickToHidden(this, 'HiddenDescription');" /><asp:HiddenField ID="HiddenDescription" runat="server" Value='<%# Eval("vl_values_id") %>' /></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txtFooterDescription" runat="server" onchange="fp_PickToHidden(this, 'HiddenFooterDescription');" /><asp:HiddenField ID="HiddenFooterDescription" runat="server" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:LinkButton ID="lnkUpdate" runat="server" Text="Save" CommandName="Update" /> <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" CommandName="Delete" /></ItemTemplate>
                    <FooterTemplate><asp:LinkButton ID="lnkInsert" runat="server" Text="Add" CommandName="Insert" /></FooterTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="Label12" runat="server" />
        <asp:DropDownList ID="ddlMilestones" runat="server" />
        <asp:Label ID="Label13" runat="server" />
        <asp:TextBox ID="txtMilestones" runat="server" />
        <asp:Button ID="btnAddAllMilestone" runat="server" Text="Add all milestones" />
        <asp:Button ID="btnAddMilestones" runat="server" Text="Add milestone" OnClientClick="var d = document.getElementById('ddlMilestones'); document.getElementById('hdnMilestoneId').value = d.value; document.getElementById('hdnddlMilestoneName').value = d.selectedIndex == -1 ? '' : d.options[d.selectedIndex].text; document.getElementById('hdntxtMilestoneName').value = document.getElementById('txtMilestones').value;" />
        <asp:Button ID="btnCancelMilestone" runat="server" Text="Cancel Milestone" />
        <asp:TreeView ID="tvProjectStructure" runat="server" ShowCheckBoxes="None" />
        <asp:Button ID="btnOk" runat="server" Text="Ok" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        <asp:DataGrid ID="grid_active" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="contact_name" HeaderText="Contact" />
                <asp:BoundColumn DataField="is_active" HeaderText="Active" />
            </Columns>
        </asp:DataGrid>
        <asp:ImageButton ID="imgInfoActive" runat="server" AlternateText="img Info Active" />
        <asp:Button ID="btnActive" runat="server" Text="Active" />
        <asp:Button ID="btniInactive" runat="server" Text="i Inactive" />
        <asp:Button ID="btnActiveCancel" runat="server" Text="Active Cancel" />
        <asp:Image ID="Image2" runat="server" AlternateText="Image2" />
        <asp:Button ID="btnOkInfo" runat="server" Text="Ok Info" />
        <asp:Image ID="Image1" runat="server" AlternateText="Image1" />
        <asp:Button ID="btnCancelDoc" runat="server" Text="Cancel Doc" />
        <asp:Button ID="btnLinkDoc" runat="server" Text="Link Doc" />
        <asp:Button ID="btnBothDoc" runat="server" Text="Both Doc" />
        <asp:HiddenField ID="hdnPanelToShow" runat="server" />
        <asp:HiddenField ID="hdnPnlName" runat="server" />
        <asp:HiddenField ID="hdnddlMilestoneName" runat="server" />
        <asp:HiddenField ID="hdntxtMilestoneName" runat="server" />
        <asp:HiddenField ID="hdnMilestoneId" runat="server" />
        <asp:HiddenField ID="hdnGeneralQV" runat="server" />
        <asp:HiddenField ID="hdnGeneralCharts" runat="server" />
        <asp:HiddenField ID="hdnChekDialogState" runat="server" />
        <asp:HiddenField ID="hdnActiveInactive" runat="server" />
        <asp:HiddenField ID="hdnDocumentId" runat="server" />
        <asp:HiddenField ID="hdnNodePath" runat="server" />
        <asp:HiddenField ID="hdnContactSortOrderFirst" runat="server" />
        <asp:HiddenField ID="hdnContactSortOrderSecond" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
        <asp:FileUpload ID="uploadPhoto" runat="server" /> <input type="button" value="Upload photo" onclick="__doPostBack('ProjectPhoto', '');" />
    </form>
</body>
</html>
