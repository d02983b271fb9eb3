<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectInvoicesList.aspx.vb" Inherits="ElriTec.projectInvoicesList" %>
<%-- The project's invoices by date range (Session invoicefromdate/invoicetodate), with totals. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project invoice list</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:GridView ID="projectinvoicesGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" ShowFooter="True" DataKeyNames="invoice_id">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:ImageButton ID="selectinvoice" runat="server" CommandName="Select" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Select" Width="16" /></ItemTemplate></asp:TemplateField>
                <asp:CheckBoxField DataField="FLAG" HeaderText="Paid" ReadOnly="true" />
                <asp:BoundField DataField="invoice_date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundField DataField="invoice_number" HeaderText="Number" />
                <asp:TemplateField HeaderText="Method"><ItemTemplate><asp:Label ID="invoicemethod" runat="server" Text='<%# Eval("invoice_method") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="CAP" HeaderText="Cap" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="NOCAP" HeaderText="No cap" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="EXP" HeaderText="Expenses" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ADJUST" HeaderText="Adjustment" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="INTEREST" HeaderText="Interest" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="TAX" HeaderText="Tax" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="TOTAL" HeaderText="Total" DataFormatString="{0:0.00}" />
                <asp:TemplateField><ItemTemplate> <asp:Image ID="lockImg" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Exported (locked)" Width="16" /><asp:Label ID="islock" runat="server" CssClass="hid" Text='<%# Eval("Lock Icon") %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
