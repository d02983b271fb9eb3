<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="BillingLabels.aspx.vb" Inherits="ElriTec.BillingLabels" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: BillingLabels --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: BillingLabels</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="Label12" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:DataGrid ID="gridLabels" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="display_label" HeaderText="Label" SortExpression="display_label" />
                <asp:BoundColumn DataField="pref_bill_label_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Text on invoice" SortExpression="paramvalue">
                    <ItemTemplate><asp:TextBox ID="txtLabel" runat="server" Text='<%# Eval("paramvalue") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="Label13" runat="server" />
        <asp:DropDownList ID="ddCategory" runat="server" AutoPostBack="true"><asp:ListItem Value="InvoiceHeaderA">InvoiceHeaderA</asp:ListItem><asp:ListItem Value="InvoiceHeaderB">InvoiceHeaderB</asp:ListItem><asp:ListItem Value="InvoiceSlips">InvoiceSlips</asp:ListItem><asp:ListItem Value="InvoiceOutstanding">InvoiceOutstanding</asp:ListItem><asp:ListItem Value="InvoiceMatrix">InvoiceMatrix</asp:ListItem></asp:DropDownList>
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
    </form>
</body>
</html>
