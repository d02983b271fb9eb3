<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="NotesSearch.aspx.vb" Inherits="ElriTec.NotesSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Notes search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Notes search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="Notes search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelNotesSearch" runat="server">
                <asp:Label ID="lblProjNo" runat="server" Text="ProjNo" />
                <asp:Label ID="lblProjNm" runat="server" Text="ProjNm" />
                <asp:Label ID="lblProjType" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_name_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtclc_note_type" runat="server" />
                <br />
                <asp:Label ID="lblContact" runat="server" Text="Contact" />
                <asp:TextBox ID="txtcontact_id_ft" runat="server" />
                <br />
                <asp:Label ID="lblDesc" runat="server" Text="Note comment" />
                <asp:TextBox ID="txtnote_comment" runat="server" />
                <br />
                <asp:Label ID="lblCreatedDate" runat="server" Text="Create date" />
                <uc:DateTimeRangeSelector ID="drscreate_date" runat="server" />
                <br />
                <asp:Label ID="lblModifdate" runat="server" Text="Modify date" />
                <uc:DateTimeRangeSelector ID="drsmodify_date" runat="server" />
                <br />
                <asp:Label ID="lblCreatedBy" runat="server" Text="User name" />
                <asp:TextBox ID="txtclc_user_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblModifBy" runat="server" Text="Modified by" />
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
