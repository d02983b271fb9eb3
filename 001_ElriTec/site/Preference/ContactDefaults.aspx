<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ContactDefaults.aspx.vb" Inherits="ElriTec.ContactDefaults" %>
<%-- Preferences: ContactDefaults --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ContactDefaults</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="l1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:DropDownList ID="DDList" runat="server" AutoPostBack="true"><asp:ListItem Value="2">Contact Types</asp:ListItem><asp:ListItem Value="8">Salutations</asp:ListItem><asp:ListItem Value="6">Payment Terms</asp:ListItem><asp:ListItem Value="18">Communication Types</asp:ListItem><asp:ListItem Value="19">Address Tabs</asp:ListItem><asp:ListItem Value="20">Contact Check Boxes</asp:ListItem></asp:DropDownList>
        <asp:ImageButton ID="btnUpdate" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnUpdate" ToolTip="btnUpdate" />
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:DataGrid ID="gridDefault" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="vl_values_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Description" SortExpression="description">
                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:DataGrid ID="gridCommunication" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="communication_type_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Description"><ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /><asp:HiddenField ID="hndImageType" runat="server" Value='<%# Eval("item_image") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="item_image" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Icon"><ItemTemplate><asp:ImageButton ID="imgcom" runat="server" CommandName="Icon" /></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="system_type_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Add to new contacts"><ItemTemplate><asp:CheckBox ID="chkAddFlag" runat="server" Checked='<%# Not IsDBNull(Eval("addflag")) AndAlso CBool(Eval("addflag")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Move"><ItemTemplate><asp:LinkButton ID="lnkMove" runat="server" CommandName="Moveupdown" Text="Move" ToolTip="Click the row to move, then the row to swap it with" OnClientClick="return fp_MoveRow(this, 'hdnCommTypesSortOrderFirst', 11);" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Delete"><ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" CommandName="Delete" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="inUse" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="sort_order" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
        <asp:DataGrid ID="gridAddress" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="false">
            <Columns>
                <asp:BoundColumn DataField="vl_values_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Address tab">
                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txtFooterDescription" runat="server" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="sort_order" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Add to new contacts"><ItemTemplate><asp:CheckBox ID="chkAddFlag" runat="server" Checked='<%# Not IsDBNull(Eval("addflag")) AndAlso CBool(Eval("addflag")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Move"><ItemTemplate><asp:LinkButton ID="lnkMove" runat="server" CommandName="Moveupdown" Text="Move" ToolTip="Click the row to move, then the row to swap it with" OnClientClick="return fp_MoveRow(this, 'hdnAddressTypesSortOrderFirst', 2);" /></ItemTemplate></asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecord" ToolTip="btnAddRecord" />
        <asp:HiddenField ID="hdImageId" runat="server" />
        <asp:HiddenField ID="hdClickedCommunicationId" runat="server" />
        <asp:HiddenField ID="hdnAddressTypesSortOrderFirst" runat="server" />
        <asp:HiddenField ID="hdnAddressTypesSortOrderSecond" runat="server" />
        <asp:HiddenField ID="hdnCommTypesSortOrderFirst" runat="server" />
        <asp:HiddenField ID="hdnCommTypesSortOrderSecond" runat="server" />
    </form>
</body>
</html>
