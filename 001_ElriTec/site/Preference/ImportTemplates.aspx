<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ImportTemplates.aspx.vb" Inherits="ElriTec.ImportTemplates" %>
<%-- Preferences: ImportTemplates --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ImportTemplates</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:SqlDataSource ID="SQLDS" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:Label ID="Label12" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Label ID="Label13" runat="server" />
        <asp:DropDownList ID="ddType" runat="server" AutoPostBack="true"><asp:ListItem Value="00000001-0000-0000-0000-000000000000">Contacts</asp:ListItem><asp:ListItem Value="00000002-0000-0000-0000-000000000000">Projects</asp:ListItem></asp:DropDownList>
        <asp:Label ID="Label14" runat="server" />
        <asp:DropDownList ID="ddTemplate" runat="server" AutoPostBack="true"></asp:DropDownList>
        <asp:Label ID="Label15" runat="server" />
        <asp:TextBox ID="txtTitle" runat="server" />
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:Label ID="Label16" runat="server" />
        <asp:TextBox ID="txtDescription" runat="server" />
        <asp:Label ID="Label17" runat="server" />
        <asp:ImageButton ID="btnAddTemplate" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddTemplate" ToolTip="btnAddTemplate" />
        <asp:ImageButton ID="btnRunTemplate" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnRunTemplate" ToolTip="btnRunTemplate" />
        <asp:ImageButton ID="btnRemoveTempalte" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnRemoveTempalte" ToolTip="btnRemoveTempalte" />
        <asp:Panel ID="pnlSource" runat="server"></asp:Panel>
        <asp:Label ID="Label18" runat="server" />
        <asp:ImageButton ID="btnDuplicateDestFields" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnDuplicateDestFields" ToolTip="btnDuplicateDestFields" />
        <asp:ImageButton ID="btnLoadSourceFields" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnLoadSourceFields" ToolTip="btnLoadSourceFields" />
        <asp:ImageButton ID="btnDeleteNonMatched" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnDeleteNonMatched" ToolTip="btnDeleteNonMatched" />
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:GridView ID="gridSource" runat="server" AutoGenerateColumns="false" ShowFooter="true">
            <Columns>
                <asp:BoundField DataField="import_source_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:CommandField ShowDeleteButton="true" ShowEditButton="false" />
                <asp:TemplateField HeaderText="Source field">
                    <ItemTemplate><asp:TextBox ID="txtfield_name" runat="server" Text='<%# Eval("field_name") %>' /><asp:LinkButton ID="lnkUpd" runat="server" CommandName="Update" Text="Save" /></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txtFooterDescription" runat="server" /><asp:LinkButton ID="lnkIns" runat="server" CommandName="Insert" Text="Add" /></FooterTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Panel ID="pnlDest" runat="server"></asp:Panel>
        <asp:Label ID="Label19" runat="server" />
        <asp:GridView ID="gridDest" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundField DataField="import_destination_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundField DataField="field_name" HeaderText="Destination field" />
                <asp:BoundField DataField="field_type" HeaderText="Type" />
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
