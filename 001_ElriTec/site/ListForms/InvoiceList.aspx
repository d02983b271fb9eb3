<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="InvoiceList.aspx.vb" Inherits="ElriTec.InvoiceList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Invoices found by Search/BillingSearch.aspx (requestFromSearch), or all invoices; the row button opens the invoice
     (Billing/InvoiceDetail.aspx), "Find" quick-searches the list, "Print list" prints it. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Invoices</title>
    <style type="text/css">.hid { display: none; }</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="location.href='../Search/BillingSearch.aspx';return false;" /> |
        <asp:LinkButton ID="lnkrefind" runat="server" Text="Refind" OnClientClick="location.href='../Search/BillingSearch.aspx?Refined=true';return false;" /> |
        <asp:LinkButton ID="lnkFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="lnkPrintInvoicelist" runat="server" Text="Print list" /> |
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="grdInvoices" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" EmptyDataText="No invoices found.">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:ImageButton ID="cmd_copyitem" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" CommandName="Select" />
                        <asp:HiddenField ID="invoiceid" runat="server" Value='<%# Eval("invoice_id").ToString() %>' />
                        <asp:HiddenField ID="hdnuserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="invoice_number" HeaderText="Invoice No." SortExpression="invoice_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project No." SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="contact_name" HeaderText="Contact" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_leader_name" HeaderText="Project leader" SortExpression="clc_leader_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="AMT" HeaderText="Amount" SortExpression="AMT" DataFormatString="{0:N2}" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:GridView>
        <asp:Label ID="lblInvoiceTot" runat="server" Text="Total" />
        <asp:TextBox ID="txtSumTotalInvoice" runat="server" ReadOnly="true" />
        <asp:HiddenField ID="hdnInvId" runat="server" />
    </form>
</body>
</html>
