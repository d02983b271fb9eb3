<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ContactEdit.aspx.vb" Inherits="ElriTec.ContactEdit" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Contact</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } .tabOn { font-weight: bold; text-decoration: underline; }</style>
</head>
<body>
    <form id="contact_detail" runat="server">
        <host:ScriptManager ID="ScriptManager_Contact" runat="server" />
        <div>
            <a href="ContactList.aspx?Page=Contact">Contacts</a> &gt;
            <asp:TextBox ID="txtContactNameFull" runat="server" ReadOnly="true" BorderStyle="None" />
            <asp:Label ID="lblcurrent" runat="server" /> <asp:Label ID="lblresult" runat="server" />
            <a href="#" onclick="navigate('P');return false;">&lt;</a> <a href="#" onclick="navigate('N');return false;">&gt;</a>
        </div>
        <asp:Panel ID="pnlBottom" runat="server">
            <asp:LinkButton ID="lnk_save" runat="server" Text="Save" OnClientClick="fp_ContactBeforeSave();" /> |
            <asp:LinkButton ID="lnknew" runat="server" Text="New" /> |
            <asp:LinkButton ID="lnkDuplicate" runat="server" Text="Duplicate" /> |
            <asp:LinkButton ID="lnkdelete" runat="server" Text="Delete" OnClientClick="return fp_ContactConfirmDelete();" /> |
            <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="List" /> |
            <asp:LinkButton ID="lnkfindall" runat="server" Text="All" OnClientClick="location.href='ContactList.aspx?Page=Contact&amp;List=FindAll';return false;" /> |
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="location.href='../Search/ContactSearch.aspx?Page=Contact';return false;" /> |
            <asp:LinkButton ID="lnkrefind" runat="server" Text="Refind" OnClientClick="location.href='../Search/ContactSearch.aspx?Page=Contact';return false;" /> |
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="window.print();return false;" />
            Envelope <asp:DropDownList ID="ddEnvelope" runat="server" /> <a href="#" onclick="fp_ContactPrintDoc('imgEnvelope');return false;">print</a>
            Label <asp:DropDownList ID="ddLabel" runat="server" /> <a href="#" onclick="fp_ContactPrintDoc('imgLabel');return false;">print</a>
        </asp:Panel>
        <asp:UpdatePanel ID="UpdatePanel_contact" runat="server">
            <ContentTemplate>
                <asp:HiddenField ID="hdnTabAddressIds" runat="server" />
                <asp:HiddenField ID="hdnTabName" runat="server" />
                <asp:HiddenField ID="hdnTabCount" runat="server" />
                <asp:HiddenField ID="hdnSelectedTab" runat="server" />
                <asp:HiddenField ID="Hidden_flag_billing" runat="server" />
                <asp:HiddenField ID="Hidden_chkbilling" runat="server" />
                <asp:HiddenField ID="Hidden_flag_mailing" runat="server" />
                <asp:HiddenField ID="Hidden_chkMailing" runat="server" />
                <asp:HiddenField ID="Hidden_flag_directory" runat="server" />
                <asp:HiddenField ID="Hidden_chkDirectory" runat="server" />
                <asp:HiddenField ID="Hidden_flag_sync" runat="server" />
                <asp:HiddenField ID="Hidden_chkSync" runat="server" />
                <asp:HiddenField ID="hdnCanLock" runat="server" />
                <asp:HiddenField ID="hdnContactFormat" runat="server" />
                <asp:HiddenField ID="hdnFormatedName" runat="server" />
                <asp:Button ID="btnUpdateTabDetail" runat="server" CssClass="hid" />
                <asp:HiddenField ID="hdnConfirmTabChange" runat="server" />
                <asp:HiddenField ID="hdnPreviousTab" runat="server" />
                <asp:HiddenField ID="hdnIsClient" runat="server" />
                <asp:HiddenField ID="hdnClc_Name_Display" runat="server" />
                <asp:HiddenField ID="hdnCurrentAddressID" runat="server" />
                <asp:HiddenField ID="hdnSortOrderFirst" runat="server" />
                <asp:HiddenField ID="hdnSortOrderSecond" runat="server" />
                <asp:HiddenField ID="hdnBufferState" runat="server" />
                <asp:HiddenField ID="hdndocPath" runat="server" />
                <div id="divtabcontent" runat="server">
                    <div id="divContactDetail" runat="server">
                        <table>
                            <tr><td><asp:LinkButton ID="lnkName" runat="server" Text="Name" OnClientClick="fp_ContactNameDialog(true);return false;" /></td>
                                <td><asp:TextBox ID="txt_name" runat="server" onchange="fp_ContactNameParts();" /></td></tr>
                            <tr><td><asp:Label ID="lblCompanyPrimary" runat="server" Text="Company" /></td><td><asp:TextBox ID="txt_company" runat="server" /></td></tr>
                            <tr><td><asp:Label ID="lblTitle" runat="server" Text="Title" /></td><td><asp:TextBox ID="txt_title" runat="server" /></td></tr>
                            <tr><td><asp:Label ID="lblType" runat="server" Text="Type" /></td>
                                <td><asp:TextBox ID="txt_type" runat="server" autocomplete="off" onkeyup="GetItems(this,event,'Contact_Types',false)" /></td></tr>
                        </table>
                        <asp:CheckBox ID="chkActive" runat="server" Text="Active (my list)" />
                        <asp:CheckBox ID="chkOutlook" runat="server" AutoPostBack="true" />
                        <asp:CheckBox ID="chkLock" runat="server" Text="Lock" />
                        <div id="divNameDialog" style="display:none">
                            <asp:Label ID="lblFN" runat="server" Text="First" /> <input type="text" id="txtFirstName" runat="server" />
                            <asp:Label ID="LblMI" runat="server" Text="Middle" /> <input type="text" id="txtMiddleName" runat="server" size="3" />
                            <asp:Label ID="LblLN" runat="server" Text="Last" /> <input type="text" id="txtLastName" runat="server" />
                            <a href="#" onclick="fp_ContactNameDialogOk();return false;">OK</a>
                            <a href="#" onclick="fp_ContactNameDialog(false);return false;">Cancel</a>
                        </div>
                        <div id="divContactCheckBoxes" runat="server">
                            <asp:GridView ID="gridContactCheckBoxes" runat="server" AutoGenerateColumns="False" ShowHeader="False" GridLines="None">
                                <Columns>
                                    <asp:BoundField DataField="contact_check_box_id" ItemStyle-CssClass="hid" />
                                    <asp:BoundField DataField="vl_values_id" ItemStyle-CssClass="hid" />
                                    <asp:TemplateField>
                                        <ItemTemplate><asp:CheckBox ID="chkIs_selected" runat="server" AutoPostBack="true" Checked='<%# Eval("is_selected").ToString() = "1" %>'
                                            Text='<%# Eval("description") %>' OnCheckedChanged="chkIs_selected_SelectedIndexChanged" /></ItemTemplate>
                                    </asp:TemplateField>
                                </Columns>
                            </asp:GridView>
                        </div>
                    </div>
                    <div id="divCommunication" runat="server">
                        <div id="addressTabsDiv" runat="server"></div>
                        <div>
                            New address tab: <select id="ddtabs" runat="server"></select> <input type="text" id="txtTabname" runat="server" maxlength="15" />
                            <a href="#" onclick="fp_ContactAddTab();return false;">add</a>
                        </div>
                        <div id="div2" runat="server">
                            <asp:HiddenField ID="phone_format" runat="server" />
                            <asp:HiddenField ID="phone_format_flag" runat="server" />
                            <asp:HiddenField ID="phone_ext" runat="server" />
                            <table>
                                <tr><td><asp:Label ID="lbl_prefix" runat="server" Text="Salutation" /></td>
                                    <td><asp:TextBox ID="txt_salutation" runat="server" autocomplete="off" onkeyup="GetItems(this,event,'Contact_Salutation',false)" /></td></tr>
                                <tr><td><asp:Label ID="lbl_firstname" runat="server" Text="First / middle" /></td>
                                    <td><asp:TextBox ID="txt_firstname" runat="server" /> <asp:TextBox ID="txt_middleintial" runat="server" Columns="3" /></td></tr>
                                <tr><td><asp:Label ID="lblNameSecondary" runat="server" Text="Last" /></td><td><asp:TextBox ID="txt_lastname" runat="server" /></td></tr>
                                <tr><td><asp:Label ID="lblCompanySecondary" runat="server" Text="Company" /></td><td><asp:TextBox ID="txt_companies" runat="server" /></td></tr>
                                <tr><td><asp:Label ID="lblAddress1" runat="server" Text="Address" /></td><td><asp:TextBox ID="txt_address1" runat="server" /></td></tr>
                                <tr><td><asp:Label ID="lblAddress2" runat="server" Text="Address 2" /></td><td><asp:TextBox ID="txt_address2" runat="server" /></td></tr>
                                <tr><td><asp:Label ID="lblCity" runat="server" Text="City" /></td><td><asp:TextBox ID="txt_city" runat="server" /></td></tr>
                                <tr><td><asp:Label ID="lblState" runat="server" Text="State" /></td>
                                    <td><asp:TextBox ID="txt_state" runat="server" autocomplete="off" onkeyup="GetItems(this,event,'State',false)" /></td></tr>
                                <tr><td><asp:Label ID="lblZip" runat="server" Text="Zip" /></td><td><asp:TextBox ID="txt_zip" runat="server" /></td></tr>
                                <tr><td><asp:Label ID="lblCountry" runat="server" Text="Country" /></td>
                                    <td><asp:TextBox ID="txt_country" runat="server" autocomplete="off" onkeyup="GetItems(this,event,'Country',false)" /></td></tr>
                            </table>
                            <asp:CheckBox ID="chkDirectory" runat="server" Text="Directory" />
                            <asp:CheckBox ID="chkBilling" runat="server" Text="Billing" />
                            <asp:CheckBox ID="chkMailing" runat="server" Text="Mailing" />
                            <asp:CheckBox ID="chkSync" runat="server" Text="Sync" />
                        </div>
                        <asp:GridView ID="gridContactCommunication" runat="server" AutoGenerateColumns="False" ShowFooter="True" ShowHeader="False">
                            <Columns>
                                <asp:BoundField DataField="communication_type_id" ItemStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                                <asp:BoundField DataField="communication_id" ItemStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                                <asp:TemplateField>
                                    <ItemTemplate>
                                        <asp:ImageButton ID="cmd_CommType" runat="server" OnClientClick="return false;" Width="16" Height="16" />
                                        <asp:HiddenField ID="hdnitemimage" runat="server" Value='<%# Eval("item_image").ToString() %>' />
                                        <asp:DropDownList ID="ddCommunication" runat="server" />
                                    </ItemTemplate>
                                    <FooterTemplate><asp:DropDownList ID="ddCommunicationFooter" runat="server" /></FooterTemplate>
                                </asp:TemplateField>
                                <asp:TemplateField>
                                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /></ItemTemplate>
                                    <FooterTemplate><a href="#" onclick="document.getElementById('btnNew').click();return false;">add</a></FooterTemplate>
                                </asp:TemplateField>
                                <asp:TemplateField>
                                    <ItemTemplate>x <asp:TextBox ID="txtExtension" runat="server" Columns="5" Text='<%# Eval("extension") %>' /></ItemTemplate>
                                </asp:TemplateField>
                                <asp:TemplateField ItemStyle-CssClass="hid" FooterStyle-CssClass="hid">
                                    <ItemTemplate><asp:HiddenField ID="hdnSystemId" runat="server" Value='<%# Eval("system_type_id").ToString() %>' /></ItemTemplate>
                                </asp:TemplateField>
                                <asp:TemplateField>
                                    <ItemTemplate><asp:ImageButton ID="cmdDeleteComm" runat="server" CommandName="deleterow" ImageUrl="~/AO_Images/btn_cancel.svg"
                                        AlternateText="Delete" ToolTip="Delete" Width="16" Height="16" OnClientClick="return confirm('Delete this communication?');" /></ItemTemplate>
                                </asp:TemplateField>
                                <asp:TemplateField>
                                    <ItemTemplate><asp:LinkButton ID="cmdMoveComm" runat="server" CommandName="Moveupdown" Text="move" ToolTip="Click a row, then the row to swap it with"
                                        OnClientClick='<%# "return fp_ContactMoveComm(""" & Eval("sort_order").ToString() & "^" & Eval("communication_id").ToString() & """);" %>' /></ItemTemplate>
                                </asp:TemplateField>
                                <asp:BoundField DataField="sort_order" ItemStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                            </Columns>
                        </asp:GridView>
                        <asp:ImageButton ID="btnNew" runat="server" CssClass="hid" ImageUrl="~/AO_Images/btn_ok.svg" />
                        <asp:ImageButton ID="btnSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save communications" ToolTip="Save communications" Visible="false" />
                    </div>
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:Panel ID="Tabs" runat="server">
            <asp:LinkButton ID="documenttab" runat="server" Text="Documents" OnClientClick="openContactDetils('Contact_Documents.aspx');return false;" /> |
            <asp:LinkButton ID="logsTab" runat="server" Text="Logs" OnClientClick="openContactDetils('Contact_Log.aspx');return false;" /> |
            <asp:LinkButton ID="eventsTab" runat="server" Text="Events" OnClientClick="openContactDetils('Contact_Event.aspx');return false;" /> |
            <asp:LinkButton ID="projectTab" runat="server" Text="Projects" OnClientClick="openContactDetils('Contact_Projects.aspx');return false;" /> |
            <asp:LinkButton ID="miscTab" runat="server" Text="Miscellaneous" OnClientClick="openContactDetils('Contact_Miscellaneous.aspx');return false;" /> |
            <asp:LinkButton ID="invoicesTab" runat="server" Text="Invoices" OnClientClick="openContactDetils('Contact_Invoice.aspx');return false;" /> |
            <asp:LinkButton ID="transactiontab" runat="server" Text="Transactions" OnClientClick="openContactDetils('Contact_Transaction.aspx');return false;" />
        </asp:Panel>
        <asp:Panel ID="pnlContainer" runat="server">
            <iframe id="ifContact" runat="server" name="ifContact" style="width:100%;height:500px;border:0"></iframe>
        </asp:Panel>
        <asp:HiddenField ID="hdncurrentID" runat="server" />
        <asp:HiddenField ID="hdnIDcollection" runat="server" />
        <asp:HiddenField ID="hdnLogTab" runat="server" />
        <asp:HiddenField ID="hdnDelContact" runat="server" />
        <asp:HiddenField ID="hdnDelConatctall" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
    <script type="text/javascript">fp_ContactEditInit();</script>
</body>
</html>
