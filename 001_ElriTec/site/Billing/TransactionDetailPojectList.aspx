<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TransactionDetailPojectList.aspx.vb" Inherits="ElriTec.TransactionDetailPojectList" %>
<%-- Frame of Billing/TransactionDetail.aspx for a retainer: applies the transaction held in session to a project of the client
     (its retainer balance), or takes an applied item off again. The parent copies its fields in before each post
     (fp_TransToFrame) and takes the amounts left to apply afterwards (fp_TransFromFrame). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Apply retainer</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body onload="if (parent.fp_TransFromFrame) parent.fp_TransFromFrame(document);">
    <form id="TransactionDetailProjectListFrm" runat="server">
        <asp:HiddenField ID="_maintransData" runat="server" />
        <asp:HiddenField ID="_hiddenTrans" runat="server" />
        <div>Projects of the client</div>
        <asp:GridView ID="projectsGrd" runat="server" AutoGenerateColumns="False" DataKeyNames="project_id">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate><asp:LinkButton ID="lnkApplyProject" runat="server" CommandName="Select" Text="Apply" OnClientClick="parent.fp_TransToFrame(document);" /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Number">
                    <ItemTemplate><asp:Label ID="projectnumberlbl" runat="server" Text='<%# Eval("project_number") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Project">
                    <ItemTemplate><asp:Label ID="projectnamelbl" runat="server" Text='<%# Eval("project_name") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="clc_project_retainer_balance" HeaderText="Retainer balance" DataFormatString="{0:N2}" />
                <asp:BoundField DataField="clc_t_project_balance" HeaderText="Balance" DataFormatString="{0:N2}" />
            </Columns>
        </asp:GridView>
        <div>Retainer balance <asp:Label ID="lblretainerbalance" runat="server" /> Project balance <asp:Label ID="lblprojectbalance" runat="server" /></div>
        <div>Applied</div>
        <asp:GridView ID="transItemDetailGrd" runat="server" AutoGenerateColumns="False" DataKeyNames="transaction_item_id">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate><asp:LinkButton ID="lnkRemove" runat="server" CommandName="Select" Text="Remove" OnClientClick="parent.fp_TransToFrame(document);" /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="Type">
                    <ItemTemplate><asp:Label ID="transtypeLbl1" runat="server" Text='<%# Eval("trans_type") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="_tProjectnumber" HeaderText="Project" />
                <asp:BoundField DataField="amount" HeaderText="Amount" DataFormatString="{0:N2}" />
            </Columns>
        </asp:GridView>
        <div>Total <asp:Label ID="lbltransactiontotal" runat="server" /></div>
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
            <asp:HiddenField ID="hdnTransItemProjectID" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
