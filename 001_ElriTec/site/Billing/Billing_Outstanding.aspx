<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Billing_Outstanding.aspx.vb" Inherits="ElriTec.Billing_Outstanding" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Billing tab "Outstanding": finalized invoices not fully paid, with their age; open, preview, make a payment. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Billing - outstanding</title>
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
            <asp:Label ID="Label5" runat="server" Text="Aging" />
            <asp:DropDownList ID="ddlaging" runat="server" AutoPostBack="true">
                <asp:ListItem Value="0" Text="All" /><asp:ListItem Value="1" Text="0-30 days" /><asp:ListItem Value="2" Text="31-60 days" />
                <asp:ListItem Value="3" Text="61-90 days" /><asp:ListItem Value="4" Text="Over 90 days" />
            </asp:DropDownList>
        </div>
        <div>
            From <asp:TextBox ID="startTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdclearfromdate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            to <asp:TextBox ID="toTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdcleartodate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            Rows <asp:DropDownList ID="ddlrowsno" runat="server" AutoPostBack="true"><asp:ListItem>15</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem></asp:DropDownList>
            <asp:LinkButton ID="lnkList" runat="server" Text="List" />
        </div>
        <asp:GridView ID="outstandingGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="15">
            <Columns>
                <asp:BoundField DataField="PID" HeaderStyle-CssClass="hid" ItemStyle-CssClass="hid" />
                <asp:BoundField DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Number" SortExpression="invoice_number" HeaderStyle-CssClass="gridHeaderNoSort"><ItemTemplate>
                    <a href="#" onclick="if (document.getElementById('hdnViewInv').value == '0') { ShowSecurityMessage('view_invoice', 'Projects'); return false; } window.open('InvoiceDetail.aspx?InvoiceID=<%# Eval("invoice_id") %>&ReturnPage=Billing_Outstanding', 'InvoiceDetail', 'width=900,height=700,scrollbars=1'); return false;"><%# Eval("invoice_number") %></a>
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="contact_name" HeaderText="Client" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="DAYSDUE" HeaderText="Days" SortExpression="DAYSDUE" HeaderStyle-CssClass="textalignright gridHeaderNoSort" />
                <asp:BoundField DataField="AMT" HeaderText="Amount" SortExpression="AMT" DataFormatString="{0:0.00}" HeaderStyle-CssClass="textalignright gridHeaderNoSort" />
                <asp:BoundField DataField="PAID" HeaderText="Paid" SortExpression="PAID" DataFormatString="{0:0.00}" HeaderStyle-CssClass="textalignright gridHeaderNoSort" />
                <asp:BoundField DataField="REMAINING" HeaderText="Balance" SortExpression="REMAINING" DataFormatString="{0:0.00}" HeaderStyle-CssClass="textalignright gridHeaderNoSort" />
                <asp:TemplateField><ItemTemplate>
                    <a href="#" onclick="__doPostBack('generateInvoice', '<%# Eval("invoice_number") %>'); return false;">Preview</a>
                    <asp:Image ID="cmd_MakePayments" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Make payment" ToolTip="Make payment" Width="16" />
                </ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div><asp:Label ID="lblNo" runat="server" /> invoices: amount <asp:Label ID="lblInvTotals" runat="server" />, paid <asp:Label ID="lblTotalPaid" runat="server" />, balance <asp:Label ID="lblBalanceDue" runat="server" /></div>
        <asp:HiddenField ID="hdnViewInv" runat="server" />
    </form>
</body>
</html>
