<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TransactionSearch.aspx.vb" Inherits="ElriTec.TransactionSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Transaction search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Transaction search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="Transaction search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="p" runat="server">
                <asp:Label ID="Label10" runat="server" Text="Transaction date" />
                <uc:DateTimeRangeSelector ID="drstransaction_date" runat="server" />
                <br />
                <asp:Label ID="Label24" runat="server" Text="Flag exported to accounting" />
                <asp:CheckBox ID="chkflag_exported_to_accounting" runat="server" Text="Flag exported to accounting" />
                <br />
                <asp:Label ID="Label13" runat="server" Text="Amount" />
                <asp:TextBox ID="txtamount" runat="server" />
                <br />
                <asp:Label ID="Label2" runat="server" Text="" />
                <asp:Label ID="Label3" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_name_ft" runat="server" />
                <br />
                <asp:Label ID="Label4" runat="server" Text="Contact name" />
                <asp:TextBox ID="txtcontact_name_fm" runat="server" />
                <br />
                <asp:Label ID="Label5" runat="server" Text="Transaction type" />
                <asp:TextBox ID="txtclc_transaction_type" runat="server" />
                <br />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="panel1" runat="server">
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
        <asp:HiddenField ID="hdnrequistfrom" runat="server" />
    </form>
</body>
</html>
