<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectDefaults.aspx.vb" Inherits="ElriTec.ProjectDefaults" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectDefaults --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ProjectDefaults</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddList" runat="server" AutoPostBack="true"><asp:ListItem Value="14">Drawing Status</asp:ListItem><asp:ListItem Value="7">Note Types</asp:ListItem><asp:ListItem Value="3">Project Types</asp:ListItem></asp:DropDownList>
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridDefault" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="15">
            <Columns>
                <asp:BoundColumn DataField="vl_values_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Description" SortExpression="description">
                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecord" ToolTip="btnAddRecord" />
        <asp:Panel ID="Panel3" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:Label ID="Label1" runat="server" />
        <asp:Label ID="Label2" runat="server" />
        <asp:TextBox ID="txtProjectNumber" runat="server" />
        <asp:ImageButton ID="btnPrjNum" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnPrjNum" ToolTip="btnPrjNum" />
        <asp:Label ID="Label3" runat="server" />
        <asp:TextBox ID="txtDefaultUnit" runat="server" />
        <asp:ImageButton ID="btnDefaultUnit" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnDefaultUnit" ToolTip="btnDefaultUnit" />
        <asp:CheckBox ID="chkUseContactsAddress" runat="server" Text="chkUseContactsAddress" />
        <asp:Label ID="Label4" runat="server" />
        <asp:TextBox ID="txtDepartment" runat="server" />
        <asp:Label ID="Label5" runat="server" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
    </form>
</body>
</html>
