<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="BillingAccounting.aspx.vb" Inherits="ElriTec.BillingAccounting" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: BillingAccounting --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: BillingAccounting</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="Label12" runat="server" />
        <asp:DropDownList ID="DDList" runat="server" AutoPostBack="true"><asp:ListItem Value="expense">Expense codes</asp:ListItem><asp:ListItem Value="other">Other codes</asp:ListItem></asp:DropDownList>
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <asp:DataGrid ID="gridOther" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="account_code_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="name" HeaderText="Name" SortExpression="name" />
                <asp:TemplateColumn HeaderText="Code" SortExpression="code">
                    <ItemTemplate><asp:TextBox ID="txtcode" runat="server" Text='<%# Eval("code") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Delete"><ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" CommandName="Delete" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:DataGrid ID="gridExpense" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="account_code_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Name" SortExpression="name">
                    <ItemTemplate><asp:TextBox ID="txtname" runat="server" Text='<%# Eval("name") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Code" SortExpression="code">
                    <ItemTemplate><asp:TextBox ID="txtcode" runat="server" Text='<%# Eval("code") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Price" SortExpression="default_amount">
                    <ItemTemplate><asp:TextBox ID="txtPrice" runat="server" Text='<%# Eval("default_amount") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Quantity" SortExpression="default_quantity">
                    <ItemTemplate><asp:TextBox ID="txtQuantity" runat="server" Text='<%# Eval("default_quantity") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Employee reimbursable"><ItemTemplate><asp:CheckBox ID="chkEmpReimb" runat="server" Checked='<%# Not IsDBNull(Eval("emp_reimbursable")) AndAlso CBool(Eval("emp_reimbursable")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Mark-up"><ItemTemplate><asp:CheckBox ID="chkMarkup" runat="server" Checked='<%# Not IsDBNull(Eval("mark_up")) AndAlso CBool(Eval("mark_up")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Cost rate" SortExpression="cost_rate">
                    <ItemTemplate><asp:TextBox ID="txtCostRate" runat="server" Text='<%# Eval("cost_rate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Delete"><ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" CommandName="Delete" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="IsUsed" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
        <asp:ImageButton ID="btnAddRecord" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAddRecord" ToolTip="btnAddRecord" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:HiddenField ID="hdnDecimalSeparator" runat="server" />
        <asp:HiddenField ID="hdnTemp" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server"></asp:Panel>
        <asp:HiddenField ID="CrSymbol" runat="server" />
        <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
        <asp:HiddenField ID="CrGroupSeperator" runat="server" />
        <asp:HiddenField ID="crTestValue" runat="server" />
    </form>
</body>
</html>
