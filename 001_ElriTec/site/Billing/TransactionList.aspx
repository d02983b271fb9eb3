<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TransactionList.aspx.vb" Inherits="ElriTec.TransactionList" %>
<%-- Transaction items of the session's project (Session("pid")) by date range (fromdate, then the to-date as second value). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project transactions</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:GridView ID="projecttransactionGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="20">
            <Columns>
                <asp:TemplateField HeaderText="Open">
                    <ItemTemplate><a href="#" onclick="fp_TransactionOpen('<%# Eval("trans_id") %>');return false;">Open</a></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="transaction_date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundField DataField="invoice_number" HeaderText="Invoice" />
                <asp:BoundField DataField="notes" HeaderText="Notes" />
                <asp:BoundField DataField="Payment" HeaderText="Payment" DataFormatString="{0:N2}" />
                <asp:BoundField DataField="Credit" HeaderText="Credit" DataFormatString="{0:N2}" />
                <asp:BoundField DataField="Retainer" HeaderText="Retainer" DataFormatString="{0:N2}" />
                <asp:BoundField DataField="Refund" HeaderText="Refund" DataFormatString="{0:N2}" />
                <asp:TemplateField HeaderText="Locked">
                    <ItemTemplate>
                        <asp:Image ID="imglock" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" Width="14" AlternateText="Exported" />
                        <asp:Label ID="lbllock" runat="server" Text='<%# Eval("Lock") %>' style="display:none" />
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
