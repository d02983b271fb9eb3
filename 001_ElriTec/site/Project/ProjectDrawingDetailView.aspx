<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectDrawingDetailView.aspx.vb" Inherits="ElriTec.ProjectDrawingDetailView" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Drawing</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <iframe id="ifDrawing" runat="server" style="width:100%;height:640px;border:0"></iframe>
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
