<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="BillingSearch.aspx.vb" Inherits="ElriTec.BillingSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Invoice search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Invoice search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="Invoice search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelBillingSearch" runat="server">
                <asp:Label ID="Label10" runat="server" Text="Invoice date" />
                <uc:DateTimeRangeSelector ID="drsinvoice_date" runat="server" />
                <br />
                <asp:Label ID="Label24" runat="server" Text="Flag accounting export" />
                <asp:CheckBox ID="chkflag_accounting_export" runat="server" Text="Flag accounting export" />
                <br />
                <asp:Label ID="Label13" runat="server" Text="Invoice number" />
                <asp:TextBox ID="txtinvoice_number" runat="server" />
                <br />
                <asp:Label ID="Label1" runat="server" Text="Invoice method" />
                <asp:TextBox ID="txtinvoice_method" runat="server" />
                <br />
                <asp:Label ID="Label2" runat="server" Text="" />
                <asp:Label ID="Label3" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_ft" runat="server" />
                <br />
                <asp:Label ID="Label8" runat="server" Text="Project leader" />
                <asp:TextBox ID="txtproject_leader_id_fm" runat="server" />
                <br />
                <asp:Label ID="Label9" runat="server" Text="Originator" />
                <asp:TextBox ID="txtoriginator_id_fm" runat="server" />
                <br />
                <asp:Label ID="Label11" runat="server" Text="Principle" />
                <asp:TextBox ID="txtprinciple_id_fm" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_name_ft" runat="server" />
                <br />
                <asp:Label ID="Label4" runat="server" Text="Contact name" />
                <asp:TextBox ID="txtcontact_name_fm" runat="server" />
                <br />
                <asp:Label ID="Label6" runat="server" Text="Days past due" />
                <asp:TextBox ID="txtclc_days_past_due" runat="server" />
                <br />
                <asp:Label ID="Label5" runat="server" Text="Outstanding" />
                <asp:CheckBox ID="chkclc_outstanding" runat="server" Text="Outstanding" />
                <br />
                <asp:HiddenField ID="hdnproject_leader_id_fm" runat="server" />
                <asp:HiddenField ID="hdnoriginator_id_fm" runat="server" />
                <asp:HiddenField ID="hdnprinciple_id_fm" runat="server" />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="panel1" runat="server">
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
    </form>
</body>
</html>
