<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TransactionItemLine.aspx.vb" Inherits="ElriTec.TransactionItemLine" %>
<%-- Item lines of the transaction held in session (Session("transObj")) and the amount applied. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Transaction items</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="TransactionDetailFrm" runat="server">
        <asp:GridView ID="transItemDetailGrd" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateField HeaderText="Type">
                    <ItemTemplate><asp:Label ID="transtypeLbl" runat="server" Text='<%# Eval("trans_type") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="TInvoice_Number" HeaderText="Invoice" />
                <asp:TemplateField HeaderText="Project">
                    <ItemTemplate><asp:Label ID="projectnameLbl" runat="server" Text='<%# Eval("_tProjectName") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Notes">
                    <ItemTemplate><asp:Label ID="notesLbl" runat="server" Text='<%# Eval("notes") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="amount" HeaderText="Amount" DataFormatString="{0:N2}" />
            </Columns>
        </asp:GridView>
        <div>Applied <asp:TextBox ID="amountappliedTxt" runat="server" ReadOnly="true" Columns="12" /></div>
    </form>
</body>
</html>
