<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TransactionDetail.aspx.vb" Inherits="ElriTec.TransactionDetail" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Payment, retainer, credit or refund of a client (TransID=New or a trans_id; ProjectID, ContactID, Refund=amount, RQF).
     The frame ifTransItems applies it: to invoices or projects (TransactionDetailInvoiceList.aspx), a retainer to a project
     (TransactionDetailPojectList.aspx). Done with an amount left to apply first asks for the project to allocate it to. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Transaction</title>
    <link rel="stylesheet" type="text/css" href="../Scripts/jquery-ui/themes/base/jquery-ui.min.css" />
    <script type="text/javascript" src="../Scripts/jquery.min.js"></script>
    <script type="text/javascript" src="../Scripts/jquery-ui/jquery-ui.min.js"></script>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body onload="fp_TransFrame()">
    <form id="TransactionDetailFrm" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:LinkButton ID="lnklist" runat="server" Text="List" />
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="window.opener && (window.opener.location = '../Search/TransactionSearch.aspx'); window.close(); return false;" />
            <a href="#" onclick="return fp_TransDelete();">Delete</a>
        </div>
        <div>Number <asp:TextBox ID="transnoTxt" runat="server" ReadOnly="true" Columns="8" /></div>
        <div><asp:LinkButton ID="clinetLnl" runat="server" Text="Client" OnClientClick="return false;" /> <asp:TextBox ID="billingclinetTXt" runat="server" ReadOnly="true" /></div>
        <div>Date <asp:TextBox ID="transDate" runat="server" Columns="12" /></div>
        <div>Notes <asp:TextBox ID="notesTxt" runat="server" Columns="60" /></div>
        <div><asp:CheckBox ID="chkexported" runat="server" Text="Exported to accounting" /></div>
        <div>
            <asp:RadioButton ID="paymentRdo" runat="server" GroupName="transtype" Text="Payment" onclick="fp_TransType(this)" />
            <asp:RadioButton ID="retainerRdo" runat="server" GroupName="transtype" Text="Retainer" onclick="fp_TransType(this)" />
            <asp:RadioButton ID="creditRdo" runat="server" GroupName="transtype" Text="Credit" onclick="fp_TransType(this)" />
            <asp:RadioButton ID="refundRdo" runat="server" GroupName="transtype" Text="Refund" onclick="fp_TransType(this)" />
        </div>
        <div id="divCreditAccount">Credit account <asp:RadioButtonList ID="creditaccountlst" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" /></div>
        <div>Account balance <asp:TextBox ID="amountbalanceTxt" runat="server" ReadOnly="true" Columns="12" />
            Retainer balance <asp:TextBox ID="retainerbalanceTxt" runat="server" ReadOnly="true" Columns="12" /></div>
        <div>Amount <asp:TextBox ID="amountTxt" runat="server" Columns="12" onfocus="fp_TransAmountFocus(this)" onchange="fp_TransAmount(this)" />
            To apply <asp:TextBox ID="amounttoapplyTxt" runat="server" ReadOnly="true" Columns="12" />
            Remaining <asp:TextBox ID="amountremaingTxt" runat="server" ReadOnly="true" Columns="12" /></div>
        <iframe id="ifTransItems" name="ifTransItems" style="width:100%;height:470px;border:0"></iframe>
        <div><asp:Button ID="donBtn" runat="server" Text="Done" OnClientClick="return fp_TransDone();" /></div>
        <div id="divAllocate" style="display:none">
            <asp:Label ID="lbliiii" runat="server" Text="Allocate the amount left to apply to the project" />
            <asp:DropDownList ID="ddlproject" runat="server" onchange="fp_SetVal('ddlprojectname', this.value)" />
            <asp:DropDownList ID="ddlprojectname" runat="server" onchange="fp_SetVal('ddlproject', this.value)" />
            <asp:Label ID="Label1" runat="server" Text="Account" /> <asp:DropDownList ID="ddlaccountcode" runat="server" />
            <asp:Button ID="btnallocatfund" runat="server" Text="Allocate" />
            <asp:Button ID="btncancelallocation" runat="server" Text="Cancel" OnClientClick="return lf_hideDialog('divAllocate');" />
        </div>
        <asp:HiddenField ID="selectedtranstype1" runat="server" />
        <asp:HiddenField ID="hiddenamountremain" runat="server" />
        <asp:HiddenField ID="selectedtranstype" runat="server" />
        <asp:HiddenField ID="_creditAcCode" runat="server" />
        <asp:HiddenField ID="_creditAcName" runat="server" />
        <asp:HiddenField ID="_paymentToRetainer" runat="server" />
        <asp:HiddenField ID="_retainerBalance" runat="server" />
        <asp:HiddenField ID="_transAmt" runat="server" />
        <asp:HiddenField ID="_amtRemaning" runat="server" />
        <asp:HiddenField ID="hdnDelTran" runat="server" />
        <asp:HiddenField ID="hndTransactionTypeStatus" runat="server" />
        <asp:HiddenField ID="hdnclientid" runat="server" />
        <asp:HiddenField ID="hdntranProjectID" runat="server" />
        <asp:HiddenField ID="hdnRefundAmount" runat="server" />
        <asp:HiddenField ID="hdnTransactionAmount" runat="server" />
        <asp:HiddenField ID="hdnRequestFrom" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server">
            <asp:HiddenField ID="CrSymbol" runat="server" />
            <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
            <asp:HiddenField ID="CrGroupSeperator" runat="server" />
            <asp:HiddenField ID="AODateFormat" runat="server" />
            <asp:HiddenField ID="crTestValue" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
