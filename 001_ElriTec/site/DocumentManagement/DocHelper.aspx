<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DocHelper.aspx.vb" Inherits="ElriTec.DocHelper" %>
<%-- Opens a document: without the desktop file helper the file is sent as a download (post-back "AppletFail"
     with the file's path in hdnFURL; ?fileurl= in host mode). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Document</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="hdnFURL" runat="server" />
        <asp:HiddenField ID="hdnFileHelperMDT" runat="server" />
        <asp:HiddenField ID="hdnFileUncPath" runat="server" />
        <asp:LinkButton ID="iii" runat="server" Text="Download the document" OnClientClick="__doPostBack('AppletFail', ''); return false;" />
    </form>
</body>
</html>
