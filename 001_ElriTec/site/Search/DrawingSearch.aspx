<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DrawingSearch.aspx.vb" Inherits="ElriTec.DrawingSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Drawing search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Drawing search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label7" runat="server" Text="Drawing search" Font-Bold="true" />
        <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
        <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelDrawingSearch" runat="server">
                <asp:Label ID="lblProjNo" runat="server" Text="ProjNo" />
                <asp:Label ID="lblProjNm" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_fm" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_name_fm" runat="server" />
                <br />
                <asp:Label ID="lblContact" runat="server" Text="Contact" />
                <asp:TextBox ID="txtcontact_id_ft" runat="server" />
                <br />
                <asp:Label ID="lblDateIssued" runat="server" Text="Date issued" />
                <asp:TextBox ID="txtdate_issued" runat="server" />
                <br />
                <asp:Label ID="lblStatus" runat="server" Text="Description" />
                <asp:TextBox ID="txtdescription_fm" runat="server" />
                <br />
                <asp:Label ID="lblDrawNo" runat="server" Text="Drawing nr" />
                <asp:TextBox ID="txtdrawing_nr" runat="server" />
                <br />
                <asp:Label ID="lblLatestRev" runat="server" Text="Latest revision" />
                <asp:TextBox ID="txtlatest_revision" runat="server" />
                <br />
                <asp:Label ID="lblDrawTitle" runat="server" Text="Title" />
                <asp:TextBox ID="txttitle" runat="server" />
                <br />
                <asp:Label ID="lblComments" runat="server" Text="Comments" />
                <asp:TextBox ID="txtcomments" runat="server" />
                <br />
                <asp:Label ID="lblCreateDate" runat="server" Text="CreateDate" />
                <asp:Label ID="lblBy" runat="server" Text="Create date" />
                <asp:TextBox ID="txtcreate_date" runat="server" />
                <br />
                <asp:TextBox ID="txt_created_by_id" runat="server" />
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
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
    </form>
</body>
</html>
