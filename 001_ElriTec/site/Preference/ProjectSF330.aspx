<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectSF330.aspx.vb" Inherits="ElriTec.ProjectSF330" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectSF330 --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ProjectSF330</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddList" runat="server" AutoPostBack="true"><asp:ListItem Value="15">Project Function Codes</asp:ListItem><asp:ListItem Value="16">Project Profile Codes</asp:ListItem></asp:DropDownList>
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridSF330" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="15">
            <Columns>
                <asp:BoundColumn DataField="vl_values_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Code" SortExpression="code">
                    <ItemTemplate><asp:TextBox ID="txtCode" runat="server" Text='<%# Eval("code") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Description" SortExpression="description">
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
