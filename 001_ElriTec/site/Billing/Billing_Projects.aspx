<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Billing_Projects.aspx.vb" Inherits="ElriTec.Billing_Projects" %>
<%-- Billing tab "Projects": billable projects with their slips and invoice totals; generate invoices for the checked rows. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Billing - projects</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:Label ID="Label3" runat="server" Text="Invoice method" />
            <asp:DropDownList ID="ddlinvmethod" runat="server" AutoPostBack="true">
                <asp:ListItem Value="" Text="" /><asp:ListItem>Hourly Rate</asp:ListItem><asp:ListItem>Stipulated Sum</asp:ListItem>
                <asp:ListItem>Percent of Construction</asp:ListItem><asp:ListItem>Multiple of DSE/DPE</asp:ListItem><asp:ListItem>Unit Cost</asp:ListItem>
            </asp:DropDownList>
            <asp:Label ID="Label5" runat="server" Text="Project status" />
            <asp:DropDownList ID="ddlProjectStatus" runat="server" AutoPostBack="true">
                <asp:ListItem>All</asp:ListItem><asp:ListItem>Active</asp:ListItem><asp:ListItem>Pending</asp:ListItem><asp:ListItem>Completed</asp:ListItem>
            </asp:DropDownList>
            <asp:Label ID="Label6" runat="server" Text="Slips" />
            <asp:DropDownList ID="ddlslipStatus" runat="server" AutoPostBack="true">
                <asp:ListItem Value="" Text="All" /><asp:ListItem Value="Unbilled">Unbilled</asp:ListItem><asp:ListItem Value="hold">On hold</asp:ListItem>
                <asp:ListItem Value="UnApproved">Unapproved</asp:ListItem><asp:ListItem Value="incomplete">Incomplete</asp:ListItem>
            </asp:DropDownList>
        </div>
        <div>
            <asp:Label ID="Label1" runat="server" Text="Client" /> <asp:DropDownList ID="ddlclients" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label4" runat="server" Text="Party chief" /> <asp:DropDownList ID="ddlleader" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label2" runat="server" Text="Principal" /> <asp:DropDownList ID="ddlprincipal" runat="server" AutoPostBack="true" />
        </div>
        <div>
            Slips from <asp:TextBox ID="startTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdclearfromdate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            to <asp:TextBox ID="toTxt" runat="server" AutoPostBack="true" Columns="10" />
            <asp:ImageButton ID="cmdcleartodate" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Clear" Width="16" />
            Rows <asp:DropDownList ID="ddlrowsno" runat="server" AutoPostBack="true">
                <asp:ListItem>15</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem>
            </asp:DropDownList>
            <asp:LinkButton ID="lnkList" runat="server" Text="List" />
        </div>
        <asp:GridView ID="projectsGrd" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="15">
            <Columns>
                <asp:TemplateField HeaderStyle-CssClass="hid" ItemStyle-CssClass="hid"><ItemTemplate><asp:Label ID="hdnpid" runat="server" Text='<%# Eval("PROJID") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="Contact_Name" HeaderText="Client" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Number" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="LASTINVDATE" HeaderText="Last invoice" SortExpression="LASTINVDATE" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="Unbilled" HeaderText="Unbilled slips" SortExpression="Unbilled" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="hold" HeaderText="On hold" SortExpression="hold" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Select"><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" onclick="fp_SelectRow(this)" /><asp:HiddenField ID="hdnSltd" runat="server" /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Last amount" SortExpression="LASTINVAMNT" HeaderStyle-CssClass="textalignright gridHeaderNoSort"><ItemTemplate><asp:Label ID="lblLastInvAmt" runat="server" Text='<%# Eval("LASTINVAMNT", "{0:0.00}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="invoice_method" HeaderText="Method" SortExpression="invoice_method" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Invoiced" SortExpression="TINV" HeaderStyle-CssClass="textalignright gridHeaderNoSort"><ItemTemplate><asp:Label ID="lblTotalInvAmt" runat="server" Text='<%# Eval("TINV", "{0:0.00}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Paid" SortExpression="TPAID" HeaderStyle-CssClass="textalignright gridHeaderNoSort"><ItemTemplate><asp:Label ID="lblPaidAmt" runat="server" Text='<%# Eval("TPAID", "{0:0.00}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Balance" SortExpression="BAL" HeaderStyle-CssClass="textalignright gridHeaderNoSort"><ItemTemplate><asp:Label ID="lblTotalPaidAmt" runat="server" Text='<%# Eval("BAL", "{0:0.00}") %>' /></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="flag_draft" HeaderText="Draft" HeaderStyle-CssClass="hid" ItemStyle-CssClass="hid" />
            </Columns>
        </asp:GridView>
        <div>
            Page totals: last invoices <asp:Label ID="lblPInvTotals" runat="server" />, invoiced <asp:Label ID="lblPinvoicedTodate" runat="server" />,
            paid <asp:Label ID="lblPTotalPaid" runat="server" />, balance <asp:Label ID="lblPBalanceDue" runat="server" />
        </div>
        <div>
            <asp:Label ID="lblNoPro" runat="server" /> projects: last invoices <asp:Label ID="lblInvTotals" runat="server" />, invoiced <asp:Label ID="lblinvoicedTodate" runat="server" />,
            paid <asp:Label ID="lblTotalPaid" runat="server" />, balance <asp:Label ID="lblBalanceDue" runat="server" />
        </div>
        <div>
            Invoice date <asp:TextBox ID="txtInvoiceDate" runat="server" Columns="10" />
            <asp:CheckBox ID="chkPreview" runat="server" Text="Preview" />
            <asp:Button ID="btnGenerateInvoice" runat="server" Text="Generate invoices" OnClientClick="if (document.getElementById('hdnCanCreateInv').value == 'False') { ShowSecurityMessage('create_invoice', 'Billing'); return false; }" />
        </div>
        <asp:HiddenField ID="hdnConfirm" runat="server" />
        <asp:HiddenField ID="hdnCanCreateInv" runat="server" />
        <asp:HiddenField ID="hdninvoicedate" runat="server" />
    </form>
</body>
</html>
