<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="CalendarEventSearch.aspx.vb" Inherits="ElriTec.CalendarEventSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Event search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Event search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="Event search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelCalEventSearch" runat="server">
                <asp:Label ID="Label10" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_fm" runat="server" />
                <br />
                <asp:Label ID="Label12" runat="server" Text="Start datetime" />
                <uc:DateTimeRangeSelector ID="drsstart_datetime" runat="server" />
                <br />
                <asp:Label ID="Label1" runat="server" Text="Project name" />
                <asp:TextBox ID="txtproject_name_fm" runat="server" />
                <br />
                <asp:Label ID="Label2" runat="server" Text="Name" />
                <asp:TextBox ID="txtname" runat="server" />
                <br />
                <asp:Label ID="Label3" runat="server" Text="Name" />
                <asp:TextBox ID="txtname_fm" runat="server" />
                <br />
                <asp:Label ID="Label4" runat="server" Text="Duration" />
                <asp:TextBox ID="txtduration" runat="server" />
                <br />
                <asp:Label ID="Label5" runat="server" Text="Created by" />
                <asp:TextBox ID="txtcreated_by_id" runat="server" />
                <br />
                <asp:Label ID="Label6" runat="server" Text="Eventstatus" />
                <asp:TextBox ID="txtclc_eventstatus" runat="server" />
                <br />
                <asp:Label ID="Label8" runat="server" Text="Description" />
                <asp:TextBox ID="txtdescription" runat="server" />
                <br />
                <asp:Label ID="Label9" runat="server" Text="Flag for search" />
                <asp:CheckBox ID="chkflag_for_search_ft" runat="server" Text="Flag for search" />
                <br />
                <asp:Label ID="Label11" runat="server" Text="User name" />
                <asp:TextBox ID="txtclc_user_name_ft" runat="server" />
                <br />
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
