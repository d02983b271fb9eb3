<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectMiscellaneous.aspx.vb" Inherits="ElriTec.ProjectMiscellaneous" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectMiscellaneous --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ProjectMiscellaneous</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:ImageButton ID="btnUpdate" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnUpdate" ToolTip="btnUpdate" />
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:Label ID="Label1" runat="server" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridMisc" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_project_custom_field_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Field" SortExpression="field_name">
                    <ItemTemplate><asp:TextBox ID="txtfield_name" runat="server" Text='<%# Eval("field_name") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Use"><ItemTemplate><asp:CheckBox ID="chkflag_use" runat="server" Checked='<%# Not IsDBNull(Eval("flag_use")) AndAlso CBool(Eval("flag_use")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecord" ToolTip="btnAddRecord" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
    </form>
</body>
</html>
