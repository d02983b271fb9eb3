<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ContactSearch.aspx.vb" Inherits="ElriTec.ContactSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Contact search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Contact search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="Label7" runat="server" Text="Contact search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="panelContactSearch" runat="server">
            </asp:Panel>
            <asp:Panel ID="contact_panel" runat="server">
                <asp:Label ID="lblname" runat="server" Text="Contact name" />
                <asp:TextBox ID="txtcontact_name" runat="server" />
                <br />
                <asp:Label ID="lblcompany" runat="server" Text="Company name" />
                <asp:TextBox ID="txtcompany_name" runat="server" />
                <br />
                <asp:Label ID="lbltitle" runat="server" Text="Job title" />
                <asp:TextBox ID="txtjob_title" runat="server" />
                <br />
                <asp:Label ID="lbltype" runat="server" Text="Contact type" />
                <asp:TextBox ID="txtcontact_type" runat="server" />
                <br />
                <asp:Label ID="lblacct" runat="server" Text="Account number" />
                <asp:TextBox ID="txtaccount_number" runat="server" />
                <br />
                <asp:Label ID="lblterms" runat="server" Text="Terms" />
                <asp:TextBox ID="txtterms" runat="server" />
                <br />
                <asp:CheckBox ID="chkclc_flag_active" runat="server" Text="Flag active" />
                <br />
                <asp:CheckBox ID="chkflag_for_search_ft" runat="server" Text="Flag for search" />
                <br />
                <asp:CheckBox ID="chkflag_lock" runat="server" Text="Flag lock" />
                <br />
                <asp:Label ID="lblcustomlist" runat="server" Text="Contactdescription" />
                <asp:TextBox ID="txtcontactdescription_fm" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Address_panel" runat="server">
                <asp:Label ID="lbladdname" runat="server" Text="Salutation" />
                <asp:TextBox ID="txtsalutation_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtfirst_name_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtmiddle_initial_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtlast_name_ft" runat="server" />
                <br />
                <asp:Label ID="lbladdcompany" runat="server" Text="Company name" />
                <asp:TextBox ID="txtcompany_name_ft" runat="server" />
                <br />
                <asp:Label ID="lbladd1" runat="server" Text="Address1" />
                <asp:TextBox ID="txtaddress1_ft" runat="server" />
                <br />
                <asp:Label ID="lbladd2" runat="server" Text="Address2" />
                <asp:TextBox ID="txtaddress2_ft" runat="server" />
                <br />
                <asp:Label ID="lblcity" runat="server" Text="City" />
                <asp:TextBox ID="txtcity_ft" runat="server" />
                <br />
                <asp:Label ID="lblstate" runat="server" Text="State" />
                <asp:TextBox ID="txtstate_ft" runat="server" />
                <br />
                <asp:Label ID="lblzip" runat="server" Text="Zip" />
                <asp:TextBox ID="txtzip_ft" runat="server" />
                <br />
                <asp:Label ID="lblcountry" runat="server" Text="Country" />
                <asp:TextBox ID="txtcountry_ft" runat="server" />
                <br />
                <asp:CheckBox ID="chkdirectory_flag_ft" runat="server" Text="Directory flag" />
                <br />
                <asp:CheckBox ID="chkbilling_flag_ft" runat="server" Text="Billing flag" />
                <br />
                <asp:CheckBox ID="chkmailing_flag_ft" runat="server" Text="Mailing flag" />
                <br />
                <asp:CheckBox ID="chksync_flag_ft" runat="server" Text="Sync flag" />
                <br />
            </asp:Panel>
            <asp:Panel ID="comm_Panel" runat="server">
                <asp:TextBox ID="txtcommunication_type_id_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtdescription_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtextension_ft" runat="server" />
                <br />
                <asp:Label ID="lblmisc" runat="server" Text="misc" />
                <asp:Label ID="lblcomments" runat="server" Text="Misc comments" />
                <asp:TextBox ID="txtmisc_comments" runat="server" />
                <br />
                <asp:Label ID="lblkeywords" runat="server" Text="Misc keywords" />
                <asp:TextBox ID="txtmisc_keywords" runat="server" />
                <br />
                <asp:Label ID="lblsecure" runat="server" Text="Notes secure" />
                <asp:TextBox ID="txtnotes_secure_ft" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="created_Panel" runat="server">
                <asp:Label ID="lblcreated" runat="server" Text="User name" />
                <asp:TextBox ID="txtclc_user_name_fm" runat="server" />
                <br />
                <asp:Label ID="lblmodified" runat="server" Text="Contact user name" />
                <asp:TextBox ID="modcontact_clc_user_name_fm" runat="server" />
                <br />
                <uc:DateTimeRangeSelector ID="drscreate_date_ft" runat="server" />
                <br />
                <uc:DateTimeRangeSelector ID="drsmodify_date_ft" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="Project_details" runat="server">
                <asp:Label ID="lblproj" runat="server" Text="Project number" />
                <asp:TextBox ID="txtProject_number_fm" runat="server" />
                <br />
                <asp:TextBox ID="txtProject_name_fm" runat="server" />
                <br />
                <asp:Label ID="lbltypeprj0" runat="server" Text="Project type" />
                <asp:TextBox ID="txtproject_type_id_fm" runat="server" />
                <br />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="panel1" runat="server">
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
        <asp:HiddenField ID="hndcomtype" runat="server" />
    </form>
</body>
</html>
