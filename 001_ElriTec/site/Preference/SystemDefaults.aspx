<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SystemDefaults.aspx.vb" Inherits="ElriTec.SystemDefaults" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: SystemDefaults --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: SystemDefaults</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:Label ID="l1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="true"><asp:ListItem Value="11">Countries</asp:ListItem><asp:ListItem Value="21">Phone Number Formats</asp:ListItem><asp:ListItem Value="10">States</asp:ListItem></asp:DropDownList>
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:Label ID="lblheader" runat="server" />
        <asp:DataGrid ID="gridDefault" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="vl_values_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Description" SortExpression="description">
                    <ItemTemplate><asp:TextBox ID="txtDescription" runat="server" Text='<%# Eval("description") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecord" ToolTip="btnAddRecord" />
        <asp:DropDownList ID="ddStartOfWeek" runat="server"><asp:ListItem Value="1">Sunday</asp:ListItem><asp:ListItem Value="2">Monday</asp:ListItem><asp:ListItem Value="3">Tuesday</asp:ListItem><asp:ListItem Value="4">Wednesday</asp:ListItem><asp:ListItem Value="5">Thursday</asp:ListItem><asp:ListItem Value="6">Friday</asp:ListItem><asp:ListItem Value="7">Saturday</asp:ListItem></asp:DropDownList>
    </form>
</body>
</html>
