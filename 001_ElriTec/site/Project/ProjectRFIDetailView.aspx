<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectRFIDetailView.aspx.vb" Inherits="ElriTec.ProjectRFIDetailView" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>RFI</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="TransactionDetailFrm" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:LinkButton ID="LnkDel" runat="server" Text="Delete RFI" OnClientClick="return confirm('Are you sure you want to delete this RFI?');" />
            <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="My list" PostBackUrl="../ListForms/RFIList.aspx" />
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" PostBackUrl="../Search/RFISearch.aspx" />
        </div>
        <div>
            <asp:Label ID="Label9" runat="server" Text="From" /> <asp:TextBox ID="txtfilterRFIFrom" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label7" runat="server" Text="To" /> <asp:TextBox ID="txtfilterRFITo" runat="server" AutoPostBack="true" />
        </div>
        <asp:DataGrid ID="gridRFI" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="rfi_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="create_date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="By" />
                <asp:HyperLinkColumn DataTextField="description" HeaderText="Description" DataNavigateUrlField="rfi_id" DataNavigateUrlFormatString="javascript:RefreshbottomGrid('','{0}')" />
            </Columns>
        </asp:DataGrid>
        <asp:RadioButtonList ID="creditaccountlst" runat="server" Visible="false" />
        <iframe id="ifBottom" name="ifBottom" data-page="ProjectRFIDetail.aspx" data-key="RFI_ID" style="width:100%;height:520px;border:0"></iframe>
        <asp:HiddenField ID="hidden1" runat="server" />
        <asp:HiddenField ID="hdnDelRfi" runat="server" />
        <asp:HiddenField ID="hdnDelRfiall" runat="server" />
        <asp:HiddenField ID="hdn_RFIID" runat="server" />
        <asp:HiddenField ID="hdnModule" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
