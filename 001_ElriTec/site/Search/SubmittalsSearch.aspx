<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SubmittalsSearch.aspx.vb" Inherits="ElriTec.SubmittalsSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Submittal search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Submittal search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="Submittal search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="leftPanelSubmittalssSearch" runat="server">
                <asp:Label ID="lblProjNo" runat="server" Text="ProjNo" />
                <asp:Label ID="lblProjnm" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblContact" runat="server" Text="Contact" />
                <asp:TextBox ID="txtcontact_id_ft" runat="server" />
                <br />
                <asp:Label ID="lblCSI" runat="server" Text="Csi nrI" />
                <asp:TextBox ID="txtcsi_nrI" runat="server" />
                <br />
                <asp:Label ID="lblDesc" runat="server" Text="Submittal type" />
                <asp:TextBox ID="txtsubmittal_type_ft" runat="server" tablename="value_lists_values" />
                <br />
                <asp:Label ID="lblResp" runat="server" Text="Responsible user" />
                <asp:TextBox ID="txtresponsible_user_id" runat="server" />
                <br />
                <asp:Label ID="lblReffTo" runat="server" Text="Reffered to" />
                <asp:TextBox ID="txtreffered_to" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="rightPanelSubmittalssSearch" runat="server">
                <asp:Label ID="lblSubNo" runat="server" Text="SubNo" />
                <asp:Label ID="lblSubType" runat="server" Text="SubType" />
                <asp:Label ID="lblSubStatus" runat="server" Text="Submittal nr" />
                <asp:TextBox ID="txtsubmittal_nr" runat="server" />
                <br />
                <asp:TextBox ID="txtsubmittal_type_id_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtstatus_id_ft" runat="server" />
                <br />
                <asp:Label ID="lblColorSel" runat="server" Text="Color selected" />
                <asp:TextBox ID="txtcolor_selected" runat="server" />
                <br />
                <asp:Label ID="lblMatSel" runat="server" Text="Material selected" />
                <asp:TextBox ID="txtmaterial_selected" runat="server" />
                <br />
                <asp:Label ID="lblDate" runat="server" Text="Date" />
                <asp:Label ID="lblRec" runat="server" Text="Rec" />
                <asp:Label ID="lblRet" runat="server" Text="Ret" />
                <asp:Label ID="lblRef" runat="server" Text="Ref" />
                <asp:Label ID="lblRetToGC" runat="server" Text="Event date" />
                <asp:TextBox ID="txtclc_event_date" runat="server" />
                <br />
                <asp:TextBox ID="txtdate_returned" runat="server" />
                <br />
                <asp:TextBox ID="txtdate_referred" runat="server" />
                <br />
                <asp:TextBox ID="txtdate_returned_to_gc" runat="server" />
                <br />
                <asp:Label ID="lblPlanned" runat="server" Text="Planned submittal date" />
                <asp:TextBox ID="txtplanned_submittal_date" runat="server" />
                <br />
                <asp:Label ID="lblSubBy" runat="server" Text="Submitted by" />
                <asp:TextBox ID="txtsubmitted_by" runat="server" />
                <br />
                <asp:Label ID="lblComments" runat="server" Text="Comments" />
                <asp:TextBox ID="txtcomments" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Panel1" runat="server">
                <asp:Label ID="lblCrtDate" runat="server" Text="Create date" />
                <uc:DateTimeRangeSelector ID="drscreate_date" runat="server" />
                <br />
                <asp:Label ID="lblModifDt" runat="server" Text="Modify date" />
                <uc:DateTimeRangeSelector ID="drsmodify_date" runat="server" />
                <br />
                <asp:Label ID="lblCrtBy" runat="server" Text="Created by" />
                <asp:TextBox ID="txtcreated_by_id" runat="server" />
                <br />
                <asp:Label ID="lblModifBy" runat="server" Text="Modified by" />
                <asp:TextBox ID="txtmodified_by_id" runat="server" />
                <br />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="panel2" runat="server">
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
    </form>
</body>
</html>
