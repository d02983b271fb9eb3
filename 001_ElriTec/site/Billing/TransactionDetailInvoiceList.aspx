<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TransactionDetailInvoiceList.aspx.vb" Inherits="ElriTec.TransactionDetailInvoiceList" %>
<%-- Frame of Billing/TransactionDetail.aspx: applies the transaction held in session (Session("transObj")) to an unpaid invoice
     or to a project (the row's index and grid posted with btnapplyamount); an applied item is taken off again with its "Remove" link. Before each post the parent copies its fields into
     transFieldspnl (fp_TransToFrame); after it, the parent takes the amounts left to apply (fp_TransFromFrame). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Apply transaction</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body onload="if (parent.fp_TransFromFrame) parent.fp_TransFromFrame(document);">
    <form id="TransactionDetailInvoiceListFrm" runat="server">
        <div>Unpaid invoices</div>
        <asp:GridView ID="projectinvoiceGrd" runat="server" AutoGenerateColumns="False" DataKeyNames="invoice_id" ShowFooter="True">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <a href="#" onclick="return fp_TransApply('projectinvoiceGrd', <%# Container.DataItemIndex %>);">Apply</a>
                        <asp:HiddenField ID="hdninvoicereaming" runat="server" Value='<%# Eval("invoice_remaining") %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="invoice_number" HeaderText="Invoice" />
                <asp:BoundField DataField="invoice_date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:TemplateField HeaderText="Amount" FooterText="">
                    <ItemTemplate><%# Eval("invoice_amount", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblinvoicetotal" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Paid">
                    <ItemTemplate><%# Eval("invoice_paid", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblpaidtotal" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Due">
                    <ItemTemplate><%# Eval("invoice_remaining", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblduetotal" runat="server" /></FooterTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div>Projects of the client</div>
        <asp:GridView ID="projectsGrd" runat="server" AutoGenerateColumns="False" DataKeyNames="project_id" ShowFooter="True">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate><a href="#" onclick="return fp_TransApply('projectsGrd', <%# Container.DataItemIndex %>);">Apply</a></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Number">
                    <ItemTemplate><asp:Label ID="projectnumberlbl" runat="server" Text='<%# Eval("project_number") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Project">
                    <ItemTemplate><asp:Label ID="projectnamelbl" runat="server" Text='<%# Eval("project_name") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Retainer balance">
                    <ItemTemplate><%# Eval("clc_project_retainer_balance", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblretainerbalance" runat="server" /></FooterTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Balance">
                    <ItemTemplate><%# Eval("clc_t_project_balance", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lblprojectbalance" runat="server" /></FooterTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div>Applied</div>
        <asp:GridView ID="transItemDetailGrd" runat="server" AutoGenerateColumns="False" DataKeyNames="transaction_item_id" ShowFooter="True">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate><asp:LinkButton ID="lnkRemove" runat="server" CommandName="Select" Text="Remove" OnClientClick="parent.fp_TransToFrame(document);" /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Type">
                    <ItemTemplate><asp:Label ID="transtypeLbl" runat="server" Text='<%# Eval("trans_type") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="TInvoice_Number" HeaderText="Invoice" />
                <asp:BoundField DataField="_tProjectnumber" HeaderText="Project" />
                <asp:TemplateField HeaderText="Amount">
                    <ItemTemplate><%# Eval("amount", "{0:N2}") %></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lbltransactiontotal" runat="server" /></FooterTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Panel ID="transFieldspnl" runat="server">
            <asp:HiddenField ID="_transAmount" runat="server" />
            <asp:HiddenField ID="_transAmountApply" runat="server" />
            <asp:HiddenField ID="_transAmountRemaing" runat="server" />
            <asp:HiddenField ID="_transNotes" runat="server" />
            <asp:HiddenField ID="_transDate" runat="server" />
            <asp:HiddenField ID="_transType" runat="server" />
            <asp:HiddenField ID="_transCreditCode" runat="server" />
            <asp:HiddenField ID="_transCreditName" runat="server" />
            <asp:HiddenField ID="_paymentToRetainer" runat="server" />
            <asp:HiddenField ID="_transAppliedAmount" runat="server" />
            <asp:HiddenField ID="_hiddenprojectbalance" runat="server" />
            <asp:HiddenField ID="_hiddenretainerbalance" runat="server" />
            <asp:HiddenField ID="rowid" runat="server" />
            <asp:HiddenField ID="gridname" runat="server" />
            <asp:HiddenField ID="hdnTransItemProjectID" runat="server" />
        </asp:Panel>
        <asp:Button ID="btnapplyamount" runat="server" Text="Apply" style="display:none" />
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
