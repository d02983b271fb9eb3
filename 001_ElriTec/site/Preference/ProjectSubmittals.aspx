<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectSubmittals.aspx.vb" Inherits="ElriTec.ProjectSubmittals" EnableEventValidation="false" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: ProjectSubmittals --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ProjectSubmittals</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:DropDownList ID="ddList" runat="server" AutoPostBack="true"><asp:ListItem Value="12">Submittal Types</asp:ListItem><asp:ListItem Value="17">Submittal Status</asp:ListItem><asp:ListItem Value="23">Submittal Actions</asp:ListItem><asp:ListItem Value="13">CSI Codes</asp:ListItem></asp:DropDownList>
        <asp:LinkButton ID="btnDefaults" runat="server" Text="btnDefaults" />
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:Panel ID="pnlCSI" runat="server"></asp:Panel>
        <asp:Label ID="Label1" runat="server" />
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:RadioButton ID="opt1995" runat="server" GroupName="grpCSI" Text="opt1995" AutoPostBack="true" />
        <asp:RadioButton ID="opt2004" runat="server" GroupName="grpCSI" Text="opt2004" AutoPostBack="true" />
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridSubmittals" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="15">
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
