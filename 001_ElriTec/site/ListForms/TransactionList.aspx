<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="transactionlistf.aspx.vb" Inherits="ElriTec.TransactionListf" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Transactions found by Search/TransactionSearch.aspx (requestFromSearch), or all transactions; the row link opens the
     transaction (Billing/TransactionDetail.aspx) unless hdntransactionEdit holds a missing privilege ("0&name"). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Transactions</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <a href="../Search/TransactionSearch.aspx">Find</a> |
        <a href="../Search/TransactionSearch.aspx?Refined=true">Refind</a> |
        <asp:LinkButton ID="lnkbtnFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="lnkPrintTransactionslist" runat="server" Text="Print list" /> |
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="projecttransactionGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" EmptyDataText="No transactions found.">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate><a href="#" onclick="fp_TransactionOpen('<%# Eval("trans_id") %>');return false;"><img src="../AO_Images/btn_ok.svg" alt="Open" title="Open" /></a></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="trans_no" HeaderText="No." SortExpression="trans_no" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="transaction_date" HeaderText="Date" SortExpression="transaction_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_contact_name" HeaderText="Contact" SortExpression="clc_contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_transaction_type" HeaderText="Type" SortExpression="clc_transaction_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="notes" HeaderText="Notes" SortExpression="notes" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="amount" HeaderText="Amount" SortExpression="amount" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:GridView>
        <asp:HiddenField ID="hdntransactionEdit" runat="server" />
    </form>
</body>
</html>
