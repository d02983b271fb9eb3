<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectDocumentInfoView.aspx.vb" Inherits="ElriTec.ProjectDocumentInfoView" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Document</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="Links" runat="server">
            <asp:LinkButton ID="LnkDel" runat="server" Text="Delete document" OnClientClick="document.getElementById('divDelDoc').style.display=''; return false;" />
        </div>
        <div id="divDelDoc" style="display:none">
            Remove the link only, or the document and its file?
            <asp:Button ID="btnLinkDoc" runat="server" Text="Link only" OnClientClick="__doPostBack('Link',''); return false;" />
            <asp:Button ID="btnBothDoc" runat="server" Text="Document and file" OnClientClick="__doPostBack('Both',''); return false;" />
            <asp:Button ID="btnCancelDoc" runat="server" Text="Cancel" OnClientClick="document.getElementById('divDelDoc').style.display='none'; return false;" />
        </div>
        <div>
            <asp:Label ID="Label5" runat="server" Text="Type" /> <asp:TextBox ID="txttype" runat="server" /> <asp:ImageButton ID="ImgType" runat="server" AlternateText="Type" OnClientClick="return false;" />
            <asp:Label ID="Label22" runat="server" Text="Date" /> <asp:TextBox ID="txtdate" runat="server" />
            Title <asp:TextBox ID="txtTitle" runat="server" />
            <asp:Label ID="Label1" runat="server" Text="Path" /> <asp:Label ID="lblDocumentPath" runat="server" />
            <asp:Label ID="Label24" runat="server" Text="File" /> <asp:TextBox ID="txtDocName" runat="server" /> <asp:TextBox ID="txtdocPath" runat="server" />
            Project <asp:TextBox ID="txtprojNumber" runat="server" /> <asp:TextBox ID="txtprojName" runat="server" />
            <asp:Label ID="Label21" runat="server" Text="Description" /> <asp:TextBox ID="txtDescription" runat="server" TextMode="MultiLine" />
            <asp:Label ID="Label26" runat="server" Text="Viewed by" /> <asp:TextBox ID="txtViewBy" runat="server" />
            <asp:Label ID="Label27" runat="server" Text="Viewed on" /> <asp:TextBox ID="txtViewOn" runat="server" />
        </div>
        <div>
            <asp:Button ID="loadThumbnailBtn" runat="server" Text="Thumbnail" />
            <asp:Button ID="btnRotateLeft" runat="server" Text="Rotate left" />
            <asp:Button ID="btnRotateRight" runat="server" Text="Rotate right" />
            <asp:Button ID="btnRotateHorizontal" runat="server" Text="Flip horizontal" />
            <asp:Button ID="btnRotateVertical" runat="server" Text="Flip vertical" />
            <asp:Button ID="btnLaunch" runat="server" Text="Open file" OnClientClick="__doPostBack('DownloadFile',''); return false;" />
            <div id="imageDiv" runat="server"><asp:Image ID="imgLoadDoc" runat="server" /></div>
            <asp:Image ID="Image1" runat="server" Visible="false" />
        </div>
        <asp:Label ID="Label25" runat="server" Text="Contacts" />
        <asp:DropDownList ID="ddlprojectContact" runat="server" />
        <asp:Button ID="btnAddContact" runat="server" Text="Add contact" OnClientClick="return fp_PickContact();" />
        <asp:Button ID="btnAddAllContact" runat="server" Text="Add all" />
        <asp:Button ID="btnContactSearch" runat="server" Text="Find contact" Visible="false" />
        <asp:DataGrid ID="grd_Contacts" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="document_contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="contact_name" HeaderText="Contact" />
                <asp:BoundColumn DataField="company_name" HeaderText="Company" />
                <asp:ButtonColumn Text="Remove" CommandName="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="btnDone" runat="server" Text="Done" />
        <asp:Button ID="donBtn4" runat="server" Text="Close" OnClientClick="window.close(); return false;" />
        <asp:HiddenField ID="Hidden_Project_Name" runat="server" />
        <asp:HiddenField ID="hdn_contact" runat="server" />
        <asp:HiddenField ID="hdnCallFrom" runat="server" />
        <asp:HiddenField ID="hdnDocDel" runat="server" />
        <asp:HiddenField ID="hdnopner" runat="server" />
        <asp:HiddenField ID="hdnProject_id" runat="server" />
        <asp:HiddenField ID="hdnIsDocExists" runat="server" />
        <asp:HiddenField ID="hdnDocPath" runat="server" />
    </form>
</body>
</html>
