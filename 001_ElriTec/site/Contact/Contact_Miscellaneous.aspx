<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Contact_Miscellaneous.aspx.vb" Inherits="ElriTec.Contact_Miscellaneous" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Contact miscellaneous</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <asp:Panel ID="pnlTB" runat="server">
            <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" Width="16" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        </asp:Panel>
        <div id="DivMisc" runat="server">
            <table>
                <tr><td><asp:Label ID="lblComments" runat="server" Text="Comments" /></td><td><asp:TextBox ID="txt_Comments" runat="server" TextMode="MultiLine" Rows="3" Columns="40" /></td>
                    <td rowspan="6">
                        <asp:Panel ID="pnlLogo" runat="server">
                            <asp:Image ID="LogoPic" runat="server" Width="120" AlternateText="" /><br />
                            <asp:ImageButton ID="ImgAddMain" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add picture" ToolTip="Add picture" Width="16"
                                OnClientClick="fp_ContactMiscUpload('UploadDoc', '');return false;" />
                            <asp:ImageButton ID="ImgDeleteMain" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete picture" ToolTip="Delete picture" Width="16" />
                        </asp:Panel>
                    </td></tr>
                <tr><td><asp:Label ID="lblKeywords" runat="server" Text="Keywords" /></td><td><asp:TextBox ID="txt_Keywords" runat="server" /></td></tr>
                <tr><td><asp:Label ID="lblReferred" runat="server" Text="Referred by" /></td><td><asp:TextBox ID="txt_Referred" runat="server" /></td></tr>
                <tr><td><asp:Label ID="lblAcct" runat="server" Text="Account" /></td><td><asp:TextBox ID="txt_Acct" runat="server" /></td></tr>
                <tr><td><asp:Label ID="lblAssignedTo" runat="server" Text="Assigned to" /></td>
                    <td><asp:TextBox ID="txt_AssignedTo" runat="server" /></td></tr>
                <tr><td><asp:Label ID="lblTerms" runat="server" Text="Terms" /></td><td><asp:TextBox ID="txt_Terms" runat="server" onchange="fp_PickToHidden(this, 'Hidden_Terms');" /> <asp:Label ID="lbl_Days" runat="server" Text="days" /></td></tr>
            </table>
        </div>
        <div id="DivTitle" runat="server">
            <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="New" Width="16" Visible="false" />
            <asp:TextBox ID="txt_Title" runat="server" Visible="false" />
            <asp:TextBox ID="txt_Description" runat="server" Visible="false" />
            <asp:Label ID="Label1" runat="server" Text="Secure notes" Visible="false" />
            <asp:TextBox ID="txt_SecurityNotes" runat="server" Visible="false" />
            <asp:Image ID="ImgLineItemPic" runat="server" Visible="false" />
            <asp:ImageButton ID="ImgAddLineItem" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add with picture" ToolTip="Add the new field with a picture" Width="16"
                OnClientClick="fp_ContactMiscUpload('UploadLineItemPic', '');return false;" />
            <asp:ImageButton ID="bnnSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add" ToolTip="Add the new field" Width="16" />
        </div>
        <asp:GridView ID="gridContactMiscellaneous" runat="server" AutoGenerateColumns="False" ShowFooter="True">
            <Columns>
                <asp:BoundField DataField="contacts_misc_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateField HeaderText="Field">
                    <ItemTemplate><asp:TextBox ID="txt_Title" runat="server" Text='<%# Eval("field_name") %>' /></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txt_TitleFooter" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Value">
                    <ItemTemplate><asp:TextBox ID="txt_Description" runat="server" Text='<%# Eval("field_value") %>' /></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txt_DescriptionFooter" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Secure notes">
                    <ItemTemplate><asp:TextBox ID="txt_SecurityNotes" runat="server" Text='<%# Eval("notes_secure") %>' /></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txt_SecurityNotesFooter" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Picture">
                    <ItemTemplate>
                        <asp:Image ID="LogoPicLineItem" runat="server" Width="40" AlternateText="" />
                        <asp:ImageButton ID="btnNewUpdate" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Change picture" ToolTip="Change picture" Width="16" />
                        <asp:ImageButton ID="btnDelete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete picture" ToolTip="Delete picture" Width="16" />
                    </ItemTemplate>
                    <FooterTemplate><asp:Image ID="LogoPicFooter" runat="server" Visible="false" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:LinkButton ID="cmdUpdateRow" runat="server" CommandName="UpdateRow" CommandArgument='<%# Container.DataItemIndex %>' Text="Save" />
                        <asp:LinkButton ID="cmdDeleteRow" runat="server" CommandName="deleterow" Text="Delete" OnClientClick="return confirm('Delete this field?');" />
                    </ItemTemplate>
                    <FooterTemplate><asp:LinkButton ID="cmdInsert" runat="server" CommandName="Insert" Text="Add" /></FooterTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div class="hid">
            <asp:FileUpload ID="fileUploaddocument" runat="server" onchange="fp_ContactMiscUploadGo();" />
            <asp:Button ID="btnCancel" runat="server" OnClientClick="return false;" />
        </div>
        <asp:HiddenField ID="Hidden_Terms" runat="server" />
        <asp:HiddenField ID="hdn_imgpath" runat="server" />
        <asp:HiddenField ID="hdnAssignedToID" runat="server" />
        <asp:HiddenField ID="hdnBufferState" runat="server" />
    </form>
</body>
</html>
