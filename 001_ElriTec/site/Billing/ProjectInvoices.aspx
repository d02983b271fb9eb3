<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Project_Invoices.aspx.vb" Inherits="ElriTec.ProjectInvoiceBase" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Project billing sub-tab "Invoices": the project's finalized invoices with totals; open, preview, print statements. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project invoices</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:Label ID="lbl" runat="server" Text="Client" /> <asp:TextBox ID="billingclientTxt" runat="server" ReadOnly="true" />
            From <asp:TextBox ID="invoicefromdateTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdclearfromdate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            <asp:Label ID="Label1" runat="server" Text="to" /> <asp:TextBox ID="invoicetodateTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdcleartodate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            <asp:Label ID="Label3" runat="server" Text="Rows" />
            <asp:DropDownList ID="ddlNoOfRows" runat="server" AutoPostBack="true"><asp:ListItem>15</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>50</asp:ListItem></asp:DropDownList>
            <asp:LinkButton ID="lnkList" runat="server" Text="List" />
        </div>
        <asp:GridView ID="projectinvoicesGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="15" ShowFooter="True">
            <Columns>
                <asp:TemplateField><ItemTemplate><asp:HiddenField ID="invoiceid" runat="server" Value='<%# Eval("invoice_id") %>' />
                    <asp:LinkButton ID="cmdOpen" runat="server" Text="Open" CommandName="Detail" OnClientClick='<%# "if (fp_Val(""hdnInvoice"") == ""0"") { ShowSecurityMessage(""view_invoice"", ""Projects""); return false; } window.open(""InvoiceDetail.aspx?InvoiceID=" & Eval("invoice_id").ToString() & "&ReturnPage=Project_Invoices"", ""InvoiceDetail"", ""width=900,height=700,scrollbars=1"");" %>' />
                    <a href="#" onclick="fp_SetVal('hdnSelInvId', '<%# Eval("invoice_number") %>'); document.getElementById('btngenerateInvoice').click(); return false;">Preview</a></ItemTemplate></asp:TemplateField>
                <asp:CheckBoxField DataField="FLAG" HeaderText="Paid" SortExpression="FLAG" ReadOnly="true" />
                <asp:BoundField DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:d}" />
                <asp:BoundField DataField="invoice_number" HeaderText="Number" SortExpression="invoice_number" />
                <asp:TemplateField HeaderText="Method" SortExpression="invoice_method"><ItemTemplate><asp:Label ID="invoicemethod" runat="server" Text='<%# Eval("invoice_method") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="TAX" HeaderText="Tax" SortExpression="TAX" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="CAP" HeaderText="Cap" SortExpression="CAP" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="NOCAP" HeaderText="No cap" SortExpression="NOCAP" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="EXP" HeaderText="Reimb. exp." SortExpression="EXP" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="TOTAL" HeaderText="Total" SortExpression="TOTAL" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="Balance" HeaderText="Balance" SortExpression="Balance" DataFormatString="{0:0.00}" />
                <asp:BoundField DataField="ADJUST" HeaderText="Adjustment" SortExpression="ADJUST" DataFormatString="{0:0.00}" />
                <asp:TemplateField><ItemTemplate> <asp:Image ID="lockImg" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Exported (locked)" Width="16" /><asp:Label ID="islock" runat="server" CssClass="hid" Text='<%# Eval("Lock Icon") %>' /></ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div>
            <asp:LinkButton ID="rptPrintStatement" runat="server" Text="Print statement" /> |
            <asp:LinkButton ID="rptPrintSummary" runat="server" Text="Print summary" /> |
            <asp:LinkButton ID="rptPrintClientStatement" runat="server" Text="Print client statement" />
        </div>
        <div>Total paid <asp:TextBox ID="totalpaidTxt" runat="server" ReadOnly="true" Columns="10" /> Project balance <asp:TextBox ID="projectbalanceTxt" runat="server" ReadOnly="true" Columns="10" /></div>
        <span class="hid"><asp:Button ID="btngenerateInvoice" runat="server" Text="Preview" /></span>
        <asp:HiddenField ID="hdnInvoice" runat="server" />
        <asp:HiddenField ID="hdnInvoiceEdit" runat="server" />
        <asp:HiddenField ID="hdnClientId" runat="server" />
        <asp:HiddenField ID="hdnSelInvId" runat="server" />
    </form>
</body>
</html>
