<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DocumentsSearch.aspx.vb" Inherits="ElriTec.DocumentsSearch" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Document search form: each field is named after the column it searches (Search.vb builds the criteria from the fields inside
     the panels of pnlmain); "Search" shows the hits in the list, "Extend"/"Reduce" widen or narrow the last result. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Document search</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PanelTop" runat="server">
            <asp:Label ID="lblheadin" runat="server" Text="Document search" Font-Bold="true" />
            <asp:Label ID="Label7" runat="server" Text="Document search" Font-Bold="true" />
            <asp:Button ID="Button1" runat="server" Text="Clear" OnClientClick="fp_SearchClear();return false;" />
            <asp:Button ID="Button2" runat="server" Text="Cancel" OnClientClick="history.back();return false;" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        </asp:Panel>
        <asp:Panel ID="pnlmain" runat="server">
            <asp:Panel ID="leftPanelSubmittalssSearch" runat="server">
                <asp:Label ID="lblProjNo" runat="server" Text="ProjNo" />
                <asp:Label ID="lblProjNm" runat="server" Text="Project number" />
                <asp:TextBox ID="txtproject_number_ft" runat="server" />
                <br />
                <asp:TextBox ID="txtproject_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblContact" runat="server" Text="Contact name" />
                <asp:TextBox ID="txtcontact_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblViewedBy" runat="server" Text="User name" />
                <asp:TextBox ID="txtclc_user_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblTitle" runat="server" Text="Title" />
                <asp:TextBox ID="txttitle" runat="server" />
                <br />
                <asp:Label ID="lblDesc" runat="server" Text="Description" />
                <asp:TextBox ID="txtdescription" runat="server" />
                <br />
                <asp:Label ID="lblFindPath" runat="server" Text="File path" />
                <asp:TextBox ID="txtclc_file_path" runat="server" />
                <br />
                <asp:Label ID="lblFileNm" runat="server" Text="FileNm" />
                <asp:Label ID="lblFileExt" runat="server" Text="FileExt" />
                <asp:Label ID="lblFileType" runat="server" Text="File name" />
                <asp:TextBox ID="txtfile_name" runat="server" />
                <br />
                <asp:TextBox ID="txtclc_file_ext" runat="server" />
                <br />
                <asp:TextBox ID="txtclc_file_type" runat="server" />
                <br />
                <asp:Label ID="lblCreateDate" runat="server" Text="CreateDate" />
                <asp:Label ID="lblBy" runat="server" Text="Create date" />
                <asp:TextBox ID="txtcreate_date" runat="server" />
                <br />
                <asp:TextBox ID="txtcclc_user_name_ft" runat="server" />
                <br />
                <asp:Label ID="lblModDate" runat="server" Text="ModDate" />
                <asp:Label ID="lblModifBy" runat="server" Text="Modify date" />
                <asp:TextBox ID="txtmodify_date" runat="server" />
                <br />
                <asp:TextBox ID="txtmclc_user_name_ft" runat="server" />
                <br />
            </asp:Panel>
            <asp:Panel ID="rightPanelDocumentssSearch" runat="server">
                <asp:Label ID="LblEmail" runat="server" Text="LblEmail" />
                <asp:Label ID="lblSentOn" runat="server" Text="Email sent on" />
                <asp:TextBox ID="txtemail_sent_on_ft" runat="server" />
                <br />
                <asp:Label ID="lblTo" runat="server" Text="Email to" />
                <asp:TextBox ID="txtemail_to_ft" runat="server" />
                <br />
                <asp:Label ID="lblFrom" runat="server" Text="Email from" />
                <asp:TextBox ID="txtemail_from_ft" runat="server" />
                <br />
                <asp:Label ID="lblCC" runat="server" Text="Email cc" />
                <asp:TextBox ID="txtemail_cc_ft" runat="server" />
                <br />
                <asp:Label ID="lblBCC" runat="server" Text="Email bcc" />
                <asp:TextBox ID="txtemail_bcc_ft" runat="server" />
                <br />
                <asp:Label ID="lblSub" runat="server" Text="Email subject" />
                <asp:TextBox ID="txtemail_subject_ft" runat="server" />
                <br />
                <asp:Label ID="lblBody" runat="server" Text="Email text body" />
                <asp:TextBox ID="txtemail_text_body_ft" runat="server" />
                <br />
                <asp:Label ID="lblAttached" runat="server" Text="Filename original" />
                <asp:TextBox ID="txtfilename_original_ft" runat="server" />
                <br />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="bottomPanel" runat="server">
            <asp:Button ID="btnextend" runat="server" Text="Extend" />
            <asp:Button ID="btnreduce" runat="server" Text="Reduce" />
            <asp:Button ID="btnsearch" runat="server" Text="Search" />
        </asp:Panel>
        <asp:Panel ID="crInfocontainer" runat="server" />
    </form>
</body>
</html>
