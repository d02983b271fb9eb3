<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="RFISearch.aspx.vb" Inherits="ElriTec.RFISearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- RFI search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>RFI search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="RFI search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelRFISearch" runat="server">
                <asp:Label ID="lblprojNo" runat="server" Text="projNo" />
                <asp:Label ID="lblProjNm" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblContact" runat="server" Text="Contact" />
                <asp:TextBox ID="txtcontact_id_ft" runat="server" />
                <br />
                <asp:Label ID="lbldateRec" runat="server" Text="Date received" />
                <uc:DateTimeRangeSelector ID="drsdate_received" runat="server" />
                <br />
                <asp:Label ID="lblDueDate" runat="server" Text="Due date" />
                <uc:DateTimeRangeSelector ID="drsclc_due_date" runat="server" />
                <br />
                <asp:Label ID="lblDateRet" runat="server" Text="Date returned" />
                <uc:DateTimeRangeSelector ID="drsdate_returned" runat="server" />
                <br />
                <asp:Label ID="lbldesc" runat="server" Text="Description" />
                <asp:TextBox ID="txtdescription" runat="server" />
                <br />
                <asp:Label ID="lblCreatedate" runat="server" Text="Createdate" />
                <asp:Label ID="lbyCreatedBy" runat="server" Text="Create date" />
                <asp:TextBox ID="txtcreate_date" runat="server" />
                <br />
                <asp:TextBox ID="txtcreated_by_id" runat="server" />
                <br />
                <asp:Label ID="lblModifDate" runat="server" Text="ModifDate" />
                <asp:Label ID="lblModifBy" runat="server" Text="Modify date" />
                <asp:TextBox ID="txtmodify_date" runat="server" />
                <br />
                <asp:TextBox ID="txtmodified_by_id" runat="server" />
                <br />
                <asp:HiddenField ID="hdncontact_id_ft" runat="server" />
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
