<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Billing_Drafts.aspx.vb" Inherits="ElriTec.Billing_Drafts" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Billing tab "Drafts": draft invoices; open, preview, finalize, print, print and finalize, delete the checked rows. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Billing - drafts</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:Label ID="Label1" runat="server" Text="Project" /> <asp:DropDownList ID="ddlprojects" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label2" runat="server" Text="Client" /> <asp:DropDownList ID="ddlclients" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label4" runat="server" Text="Principal" /> <asp:DropDownList ID="ddlprincipal" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label3" runat="server" Text="Invoice method" />
            <asp:DropDownList ID="ddlinvmethod" runat="server" AutoPostBack="true">
                <asp:ListItem Value="" Text="" /><asp:ListItem>Hourly Rate</asp:ListItem><asp:ListItem>Stipulated Sum</asp:ListItem>
                <asp:ListItem>Percent of Construction</asp:ListItem><asp:ListItem>Multiple of DSE/DPE</asp:ListItem><asp:ListItem>Unit Cost</asp:ListItem>
            </asp:DropDownList>
        </div>
        <div>
            From <asp:TextBox ID="startTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdclearfromdate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            to <asp:TextBox ID="toTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdcleartodate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            Rows <asp:DropDownList ID="ddlrowsno" runat="server"><asp:ListItem>15</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>50</asp:ListItem></asp:DropDownList>
            <asp:LinkButton ID="lnkList" runat="server" Text="List" />
        </div>
        <div>
            <asp:LinkButton ID="btnFinalizeInvoice" runat="server" Text="Finalize" OnClientClick="if (document.getElementById('hdnPrintFinalizeInvoice').value == '0') { ShowSecurityMessage('finalize_invoice', 'Projects'); return false; }" /> |
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" /> |
            <asp:LinkButton ID="lnkPrintAndFinalize" runat="server" Text="Print and finalize" OnClientClick="if (document.getElementById('hdnPrintFinalizeInvoice').value == '0') { ShowSecurityMessage('finalize_invoice', 'Projects'); return false; }" /> |
            <asp:LinkButton ID="delAll" runat="server" Text="Delete checked" OnClientClick="return confirm('Delete the checked draft invoices?');" />
        </div>
        <asp:GridView ID="draftsGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="15">
            <Columns>
                <asp:TemplateField><ItemTemplate>
                    <a href="#" onclick="if (document.getElementById('hdnViewInv').value == '0') { ShowSecurityMessage('view_invoice', 'Projects'); return false; } window.open('InvoiceDetail.aspx?InvoiceID=<%# Eval("invoice_id") %>&ReturnPage=Billing_Drafts', 'InvoiceDetail', 'width=900,height=700,scrollbars=1'); return false;">Open</a>
                    <a href="#" onclick="__doPostBack('generateInvoice', '<%# Eval("invoice_number") %>'); return false;">Preview</a>
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Number" SortExpression="invoice_number" HeaderStyle-CssClass="gridHeaderNoSort"><ItemTemplate>
                    <asp:Label ID="lblInvNo" runat="server" Text='<%# Eval("invoice_number") %>' /><asp:HiddenField ID="hdnAltInv" runat="server" Value='<%# If(IsDBNull(Eval("alt_invoice_number")), Eval("invoice_number"), Eval("alt_invoice_number")) %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="contact_name" HeaderText="Client" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Select"><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="invoice_amount" HeaderText="Amount" SortExpression="invoice_amount" DataFormatString="{0:0.00}" HeaderStyle-CssClass="textalignright gridHeaderNoSort" />
                <asp:BoundField DataField="invoice_id" HeaderStyle-CssClass="hid" ItemStyle-CssClass="hid" />
                <asp:BoundField DataField="PID" HeaderStyle-CssClass="hid" ItemStyle-CssClass="hid" />
                <asp:CommandField ShowDeleteButton="True" DeleteText="Delete" />
            </Columns>
        </asp:GridView>
        <div><asp:Label ID="lblNo" runat="server" /> draft invoices, total <asp:Label ID="lblTotals" runat="server" /></div>
        <asp:HiddenField ID="hdnPrintFinalizeInvoice" runat="server" />
        <asp:HiddenField ID="hdnViewInv" runat="server" />
    </form>
</body>
</html>
