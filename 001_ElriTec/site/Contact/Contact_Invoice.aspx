<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Contact_Invoices.aspx.vb" Inherits="ElriTec.Contact_Invoice" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Contact invoices</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:Label ID="Label1" runat="server" Text="From" /> <asp:TextBox ID="InvoiceFilter_FromDate" runat="server" AutoPostBack="true" Columns="10" />
            <asp:Label ID="Label2" runat="server" Text="To" /> <asp:TextBox ID="InvoiceFilter_ToDate" runat="server" AutoPostBack="true" Columns="10" />
            <asp:Label ID="Label3" runat="server" Text="Project" /> <asp:DropDownList ID="dd_Invoice_projectfilter" runat="server" AutoPostBack="true" />
            <asp:ImageButton ID="clr_filter" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear filter" ToolTip="Clear filter" Width="16" />
            <asp:LinkButton ID="lnkList" runat="server" Text="Invoice list" OnClientClick="parent.window.location='../ListForms/InvoiceList.aspx?Page=Billing';return false;" /> |
            <asp:LinkButton ID="lnkFind" runat="server" Text="Find" OnClientClick="parent.window.location='../Search/BillingSearch.aspx?Page=Billing';return false;" /> |
            <asp:LinkButton ID="lnkPrintClientStatement" runat="server" Text="Print client statement" />
        </div>
        <div>
            Project: <asp:DropDownList ID="ddlAssignProject" runat="server" onchange="fp_SetVal('hdn_project_Id', this.value);" />
            <asp:Button ID="btnGenerateInvoice" runat="server" Text="Generate invoice" />
            <span class="hid"><asp:Button ID="btnProjectOk" runat="server" OnClientClick="return false;" /><asp:Button ID="btnProjectCancel" runat="server" OnClientClick="return false;" /></span>
        </div>
        <asp:DataGrid ID="grid_invoice" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" ShowFooter="True">
            <Columns>
                <asp:BoundColumn DataField="invoice_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="cmd_detail" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" Width="16" /></ItemTemplate>
                    <FooterTemplate>Account balance <asp:TextBox ID="txtAcctBalValue" runat="server" ReadOnly="true" Columns="10" />
                        Retainer <asp:TextBox ID="txtRetBal" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="invoice_number" HeaderText="Number" SortExpression="invoice_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="project_number" HeaderText="Project" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="project_name" HeaderText="Project name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateColumn HeaderText="Amount" SortExpression="amount" HeaderStyle-CssClass="gridHeaderNoSort">
                    <ItemTemplate><%# String.Format("{0:N2}", Eval("amount")) %></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txtamount" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Paid" SortExpression="paid" HeaderStyle-CssClass="gridHeaderNoSort">
                    <ItemTemplate><%# String.Format("{0:N2}", Eval("paid")) %></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txtpaid" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Balance" SortExpression="balance" HeaderStyle-CssClass="gridHeaderNoSort">
                    <ItemTemplate><%# String.Format("{0:N2}", Eval("balance")) %></ItemTemplate>
                    <FooterTemplate><asp:TextBox ID="txtbalance" runat="server" ReadOnly="true" Columns="10" /></FooterTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:HiddenField ID="hdn_project_Id" runat="server" />
        <asp:HiddenField ID="hdnCanCreateInv" runat="server" />
    </form>
</body>
</html>
