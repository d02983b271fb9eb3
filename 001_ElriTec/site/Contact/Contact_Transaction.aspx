<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Contact_Transaction.aspx.vb" Inherits="ElriTec.Contact_Transaction" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Contact transactions</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <div id="Div_Notes_filter" runat="server">
            <asp:Label ID="Label1" runat="server" Text="From" /> <asp:TextBox ID="TransFilter_FromDate" runat="server" AutoPostBack="true" Columns="10" />
            <asp:Label ID="Label2" runat="server" Text="To" /> <asp:TextBox ID="TransFilter_ToDate" runat="server" AutoPostBack="true" Columns="10" />
            <asp:Label ID="Label3" runat="server" Text="Project" /> <asp:DropDownList ID="dd_Transaction_projectfilter" runat="server" AutoPostBack="true" />
            <asp:ImageButton ID="clr_filter" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear filter" ToolTip="Clear filter" Width="16" />
            <asp:LinkButton ID="lnkList" runat="server" Text="Transaction list" OnClientClick="parent.window.location='../ListForms/TransactionList.aspx?Page=Billing';return false;" />
        </div>
        <div>
            Project: <asp:DropDownList ID="ddlAssignProject" runat="server" onchange="fp_SetVal('hdn_project_Id', this.value);" />
            <a href="#" onclick="fp_ContactNewTransaction('');return false;">New payment</a>
            <span class="hid"><asp:Button ID="btnProjectOk" runat="server" OnClientClick="return false;" /><asp:Button ID="btnProjectCancel" runat="server" OnClientClick="return false;" /></span>
        </div>
        <asp:DataGrid ID="grid_Transaction" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" ShowFooter="True">
            <Columns>
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="cmdEdit" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" Width="16" />
                        <asp:HiddenField ID="hdntransid" runat="server" Value='<%# Eval("Transaction_id").ToString() %>' />
                        <asp:HiddenField ID="hndprojectid" runat="server" Value='<%# Eval("project_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="trans_no" HeaderText="Number" SortExpression="trans_no" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="project_name" HeaderText="Project" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="transaction_date" HeaderText="Date" SortExpression="transaction_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="notes" HeaderText="Notes" SortExpression="notes" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="PAYMENT" HeaderText="Payment" SortExpression="PAYMENT" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="CREDIT" HeaderText="Credit" SortExpression="CREDIT" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="Retainer" HeaderText="Retainer" SortExpression="Retainer" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="REFUND" HeaderText="Refund" SortExpression="REFUND" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:DataGrid>
        <div>
            Totals: payment <asp:TextBox ID="txtPayment" runat="server" ReadOnly="true" Columns="10" />
            credit <asp:TextBox ID="txtCredit" runat="server" ReadOnly="true" Columns="10" />
            retainer <asp:TextBox ID="txtRetainer" runat="server" ReadOnly="true" Columns="10" />
            refund <asp:TextBox ID="txtRefund" runat="server" ReadOnly="true" Columns="10" />
        </div>
        <div>
            <asp:Label ID="lblAcctBalance" runat="server" Text="Account balance" /> <asp:Label ID="lnkrefundAmount" runat="server" />
            <asp:LinkButton ID="lnkrefund" runat="server" Text="Refund" Visible="false" OnClientClick="fp_ContactNewTransaction('&amp;Refund=' + fp_Val('hdnrefundamount'));return false;" />
        </div>
        <asp:HiddenField ID="hdn_project_Id" runat="server" />
        <asp:HiddenField ID="hdnCanCreateTran" runat="server" />
        <asp:HiddenField ID="hdnrefunmsg" runat="server" />
        <asp:HiddenField ID="hdnrefundamount" runat="server" />
        <asp:HiddenField ID="hdncontactid" runat="server" />
    </form>
</body>
</html>
