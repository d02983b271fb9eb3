<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="EmailInfo.aspx.vb" Inherits="ElriTec.EmailInfo" %>
<%-- A stored e-mail (?id= its document): headers, body, its contacts (Select removes the link) and attachments
     (Select opens one). Delete posts back "Link" (remove from this project/contact) or "Both" (delete it). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>E-mail</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="lbltitle" runat="server" Text="E-mail" />
        <asp:LinkButton ID="LnkDel" runat="server" Text="Delete" OnClientClick="document.getElementById('dlgDelete').style.display = 'block'; return false;" />
        <table>
            <tr><td><asp:Label ID="lblsent" runat="server" Text="Sent" /></td><td><asp:TextBox ID="txtDate" runat="server" ReadOnly="true" /> <asp:TextBox ID="txtTime" runat="server" ReadOnly="true" /></td></tr>
            <tr><td><asp:Label ID="lblType" runat="server" Text="Type" /></td><td><asp:TextBox ID="txtType" runat="server" ReadOnly="true" /></td></tr>
            <tr><td><asp:LinkButton ID="lnkProject" runat="server" Text="Project" /></td><td><asp:TextBox ID="txtprojectnumber" runat="server" ReadOnly="true" /> <asp:TextBox ID="txtprojectName" runat="server" ReadOnly="true" /></td></tr>
            <tr><td><asp:Label ID="TO" runat="server" Text="To" /></td><td><asp:TextBox ID="txtTo" runat="server" ReadOnly="true" Width="400" /></td></tr>
            <tr><td><asp:Label ID="Label2" runat="server" Text="Cc" /></td><td><asp:TextBox ID="txtCCC" runat="server" ReadOnly="true" Width="400" /></td></tr>
            <tr><td><asp:Label ID="Label3" runat="server" Text="Bcc" /></td><td><asp:TextBox ID="txtBCC" runat="server" ReadOnly="true" Width="400" /></td></tr>
            <tr><td><asp:Label ID="Label6" runat="server" Text="From" /></td><td><asp:TextBox ID="txtFrom" runat="server" ReadOnly="true" Width="400" /></td></tr>
            <tr><td><asp:Label ID="Label4" runat="server" Text="Subject" /></td><td><asp:TextBox ID="txtsubject" runat="server" ReadOnly="true" Width="400" /></td></tr>
            <tr><td><asp:Label ID="Label5" runat="server" Text="Message" /></td><td><asp:TextBox ID="txtBody" runat="server" ReadOnly="true" TextMode="MultiLine" Rows="10" Width="400" /></td></tr>
        </table>
        <asp:LinkButton ID="lnkAssignContact" runat="server" Text="Contacts" />
        <asp:GridView ID="grd_Contacts" runat="server" AutoGenerateColumns="False" DataKeyNames="contact_id">
            <Columns>
                <asp:BoundField DataField="contact_name" HeaderText="Contact" />
                <asp:BoundField DataField="company_name" HeaderText="Company" />
                <asp:CommandField ShowSelectButton="true" SelectText="Remove" />
            </Columns>
        </asp:GridView>
        <asp:Label ID="lblattachments" runat="server" Text="Attachments" />
        <asp:GridView ID="grid_attachment" runat="server" AutoGenerateColumns="False" DataKeyNames="email_attachment_id">
            <Columns>
                <asp:ImageField DataImageUrlField="clc_image_scaled" ControlStyle-Width="16" />
                <asp:BoundField DataField="filename_original" HeaderText="File" />
                <asp:CommandField ShowSelectButton="true" SelectText="Open" />
            </Columns>
        </asp:GridView>
        <div id="dlgDelete" style="display: none;">
            <asp:Image ID="Image1" runat="server" Visible="false" />
            <asp:Button ID="btnLinkDoc" runat="server" Text="Remove link" OnClientClick="__doPostBack('Link', ''); return false;" />
            <asp:Button ID="btnBothDoc" runat="server" Text="Delete e-mail" OnClientClick="__doPostBack('Both', ''); return false;" />
            <asp:Button ID="btnCancelDoc" runat="server" Text="Cancel" OnClientClick="document.getElementById('dlgDelete').style.display = 'none'; return false;" />
        </div>
        <asp:HiddenField ID="hdnProject_id" runat="server" />
        <asp:HiddenField ID="hdnContact_id" runat="server" />
        <asp:HiddenField ID="hdnEmail_id" runat="server" />
        <asp:HiddenField ID="hdndocpath" runat="server" />
        <asp:HiddenField ID="hdnopner" runat="server" />
    </form>
</body>
</html>
