<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Billing_Histoyr.aspx.vb" Inherits="ElriTec.Billing_Histoyr" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Billing tab "History": finalized invoices; open, preview, print the checked rows. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Billing - history</title>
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
            <asp:Label ID="Label5" runat="server" Text="Payment" />
            <asp:DropDownList ID="ddlpaymentlst" runat="server" AutoPostBack="true"><asp:ListItem Value="0" Text="All" /><asp:ListItem Value="1" Text="Unpaid" /><asp:ListItem Value="2" Text="Fully paid" /></asp:DropDownList>
            <asp:Label ID="Label6" runat="server" Text="Exported" />
            <asp:DropDownList ID="ddlExported" runat="server" AutoPostBack="true"><asp:ListItem Value="0" Text="All" /><asp:ListItem Value="1" Text="Exported" /><asp:ListItem Value="2" Text="Not exported" /></asp:DropDownList>
            <asp:Label ID="Label7" runat="server" Text="Numbers from" /> <asp:TextBox ID="txtFrom" runat="server" AutoPostBack="true" Columns="6" />
            <asp:Label ID="Label9" runat="server" Text="to" /> <asp:TextBox ID="txtTo" runat="server" AutoPostBack="true" Columns="6" />
        </div>
        <div>
            From <asp:TextBox ID="startTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdclearfromdate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            to <asp:TextBox ID="toTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdcleartodate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            Rows <asp:DropDownList ID="ddlrowsno" runat="server" AutoPostBack="true"><asp:ListItem>15</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem></asp:DropDownList>
            <asp:LinkButton ID="lnkList" runat="server" Text="List" /> |
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print checked" />
        </div>
        <asp:GridView ID="historyGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="15">
            <Columns>
                <asp:BoundField DataField="invoice_date" HeaderText="Date" SortExpression="invoice_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Number" SortExpression="invoice_number" HeaderStyle-CssClass="gridHeaderNoSort"><ItemTemplate>
                    <a href="#" onclick="if (document.getElementById('hdnViewInv').value == '0') { ShowSecurityMessage('view_invoice', 'Projects'); return false; } window.open('InvoiceDetail.aspx?InvoiceID=<%# Eval("invoice_id") %>&ReturnPage=Billing_History', 'InvoiceDetail', 'width=900,height=700,scrollbars=1'); return false;"><asp:Label ID="lblInvNo" runat="server" Text='<%# Eval("invoice_number") %>' /></a>
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="contact_name" HeaderText="Client" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="AMT" HeaderText="Amount" SortExpression="AMT" DataFormatString="{0:0.00}" HeaderStyle-CssClass="textalignright gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Select"><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="INVREM" HeaderText="Balance" SortExpression="INVREM" DataFormatString="{0:0.00}" HeaderStyle-CssClass="textalignright gridHeaderNoSort" />
                <asp:BoundField DataField="Lock Icon" HeaderStyle-CssClass="hid" ItemStyle-CssClass="hid" />
                <asp:TemplateField><ItemTemplate>
                    <asp:Image ID="lockImg" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Exported (locked)" ToolTip="Exported (locked)" Width="16" />
                    <a href="#" onclick="__doPostBack('generateInvoice', '<%# Eval("invoice_number") %>'); return false;">Preview</a>
                </ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div><asp:Label ID="lblNo" runat="server" /> invoices: amount <asp:Label ID="lblInvTotals" runat="server" />, balance <asp:Label ID="lblBalanceDue" runat="server" /></div>
        <asp:HiddenField ID="hdnPrintFinalizeInvoice" runat="server" />
        <asp:HiddenField ID="hdnViewInv" runat="server" />
    </form>
</body>
</html>
