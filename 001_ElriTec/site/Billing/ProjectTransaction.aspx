<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectTransaction.aspx.vb" Inherits="ElriTec.ProjectTransaction" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Project billing sub-tab "Transactions" (frame of ProjectBilling.aspx): the project's transaction items by date, new
     transaction, open one (privilege flags in hdntransactionsNew / hdntransactionEdit "0&name"), refund of an overpaid
     project (posted as fp_refund with the amount in hdnAmountToApply). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project transactions</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>Client <asp:TextBox ID="billingclientTxt" runat="server" ReadOnly="true" />
            <a href="#" onclick="return fp_ProjectNewTransaction();">New transaction</a>
            <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="Transaction list" /></div>
        <div>
            <asp:Label ID="lbl" runat="server" Text="From" /> <asp:TextBox ID="transactionfromdateTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdclearfromdate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="14" />
            <asp:Label ID="Label1" runat="server" Text="To" /> <asp:TextBox ID="transactiontodateTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdcleartodate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="14" />
        </div>
        <asp:GridView ID="projecttransactionGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="20" AllowSorting="True" ShowFooter="True">
            <Columns>
                <asp:TemplateField HeaderText="Edit">
                    <ItemTemplate><a href="#" onclick="fp_TransactionOpen('<%# Eval("trans_id") %>');return false;">Open</a></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="transaction_date" HeaderText="Date" SortExpression="transaction_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="invoice_number" HeaderText="Invoice" SortExpression="invoice_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="notes" HeaderText="Notes" SortExpression="notes" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Payment" SortExpression="Payment" HeaderStyle-CssClass="textalignright gridHeaderNoSort">
                    <ItemTemplate><%# Eval("Payment", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblTotalPayment" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Credit" SortExpression="Credit" HeaderStyle-CssClass="textalignright gridHeaderNoSort">
                    <ItemTemplate><%# Eval("Credit", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblTotalCredit" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Retainer" SortExpression="Retainer" HeaderStyle-CssClass="textalignright gridHeaderNoSort">
                    <ItemTemplate><%# Eval("Retainer", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblTotalRetainer" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Refund" SortExpression="Refund" HeaderStyle-CssClass="textalignright gridHeaderNoSort">
                    <ItemTemplate><%# Eval("Refund", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate>
                        <asp:Label ID="lblTotalRefund" runat="server" />
                        <asp:Label ID="lnkrefundAmount" runat="server" Visible="false" />
                        <asp:LinkButton ID="lnkrefund" runat="server" Text="Refund" Visible="false" OnClientClick="return lf_showDialog('divRefund');" />
                    </FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Locked">
                    <ItemTemplate>
                        <asp:HiddenField ID="hndlock" runat="server" Value='<%# Eval("Lock") %>' />
                        <asp:Image ID="imglock" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" Width="14" AlternateText="Exported" />
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div>Total invoiced <asp:TextBox ID="totalinvoicedTxt" runat="server" ReadOnly="true" Columns="12" />
            Total paid <asp:TextBox ID="totalpaidTxt" runat="server" ReadOnly="true" Columns="12" />
            Balance <asp:TextBox ID="projectbalanceTxt" runat="server" ReadOnly="true" Columns="12" /></div>
        <div id="divRefund" runat="server" style="display:none">
            Available <asp:TextBox ID="txtRefundAvail" runat="server" ReadOnly="true" Columns="12" />
            Refund <asp:TextBox ID="txtRefundApply" runat="server" Columns="12" onchange="fp_SetVal('txtRemaining', fp_Val('txtRefundAvail') - this.value)" />
            Remaining <asp:TextBox ID="txtRemaining" runat="server" ReadOnly="true" Columns="12" />
            <a href="#" onclick="fp_SetVal('hdnAmountToApply', fp_Val('txtRefundApply')); __doPostBack('fp_refund', ''); return false;">Refund</a>
            <a href="#" onclick="return lf_hideDialog('divRefund');">Cancel</a>
        </div>
        <asp:HiddenField ID="hdntransactionsNew" runat="server" />
        <asp:HiddenField ID="hdntransactionEdit" runat="server" />
        <asp:HiddenField ID="hdnclientid" runat="server" />
        <asp:HiddenField ID="hdnAmountToApply" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server">
            <asp:HiddenField ID="CrSymbol" runat="server" />
            <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
            <asp:HiddenField ID="CrGroupSeperator" runat="server" />
            <asp:HiddenField ID="AODateFormat" runat="server" />
            <asp:HiddenField ID="crTestValue" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
