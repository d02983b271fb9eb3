<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectRoles.aspx.vb" Inherits="ElriTec.ProjectRoles" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectRoles --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ProjectRoles</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="l1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddList" runat="server" AutoPostBack="true"><asp:ListItem Value="4">Project Member Roles</asp:ListItem><asp:ListItem Value="5">Project Contact Roles</asp:ListItem></asp:DropDownList>
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridRoles" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="15">
            <Columns>
                <asp:BoundColumn DataField="vl_values_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Role" SortExpression="description">
                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecord" ToolTip="btnAddRecord" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
    </form>
</body>
</html>
