<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SyncOptions.aspx.vb" Inherits="ElriTec.SyncOptions" %>
<%-- Outlook/Mac sync launcher (popup; Action, ActionID, context, twoWaysync). The hidden fields hand the user's
     sync settings to the desktop sync utility; "Sync now" runs the server side of a sync through AOAjax.ashx
     (fp_SyncNow in Masterpage.js): the items of each checked kind that the utility would receive. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Sync</title>
</head>
<body>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <form id="syncoptions" runat="server">
        <asp:Panel ID="pnlsyncchkoptions" runat="server">
            <asp:Label ID="lbl1" runat="server" Text="Synchronize:" /><br />
            <asp:CheckBox ID="chkcontacts" runat="server" /><asp:Label ID="Label1" runat="server" AssociatedControlID="chkcontacts" Text="Contacts" /><br />
            <asp:CheckBox ID="chkemails" runat="server" /><asp:Label ID="Label2" runat="server" AssociatedControlID="chkemails" Text="E-mails" /><br />
            <asp:CheckBox ID="chkevents" runat="server" /><label for="chkevents">Events</label><br />
            <input type="button" id="btnSyncNow" value="Sync now" onclick="fp_SyncNow();" />
            <div id="divSyncResult"></div>
        </asp:Panel>
        <asp:Panel ID="pnlsyncmsg" runat="server">
            Sync is not turned on for your user (Preferences, Users, Sync).
        </asp:Panel>
        <asp:HiddenField ID="hdnissyncenable" runat="server" />
        <asp:HiddenField ID="hdnhdnElriTecConnection" runat="server" />
        <asp:HiddenField ID="hdnUserId" runat="server" />
        <asp:HiddenField ID="hdnaction" runat="server" />
        <asp:HiddenField ID="hdnactionID" runat="server" />
        <asp:HiddenField ID="hdncontext" runat="server" />
        <asp:HiddenField ID="hdnistwoway" runat="server" />
        <asp:HiddenField ID="hndServerTimeInfo" runat="server" />
        <asp:HiddenField ID="hdnexports" runat="server" />
        <asp:HiddenField ID="hdnattachments_contact" runat="server" />
        <asp:HiddenField ID="hdnattachments_event" runat="server" />
        <asp:HiddenField ID="hdnattachments_email" runat="server" />
        <asp:HiddenField ID="hdnappPath" runat="server" />
        <asp:HiddenField ID="hdncontactSyncID" runat="server" />
        <asp:HiddenField ID="hdneventSyncID" runat="server" />
        <asp:HiddenField ID="hdnmailSyncID" runat="server" />
        <asp:HiddenField ID="hdnapp" runat="server" />
        <asp:HiddenField ID="hdncontact" runat="server" />
        <asp:HiddenField ID="hdnevent" runat="server" />
        <asp:HiddenField ID="hdnemail" runat="server" />
        <asp:HiddenField ID="hdntask" runat="server" />
        <asp:HiddenField ID="hdnpost" runat="server" />
        <asp:HiddenField ID="hdnnote" runat="server" />
        <asp:HiddenField ID="hdndeleted" runat="server" />
        <asp:HiddenField ID="hdnLastSyncContacts" runat="server" />
        <asp:HiddenField ID="hdnLastSyncEvents" runat="server" />
        <asp:HiddenField ID="hdnLastSyncEmails" runat="server" />
        <asp:HiddenField ID="hdnContactSyncApp" runat="server" />
        <asp:HiddenField ID="hdnEventSyncApp" runat="server" />
        <asp:HiddenField ID="hdnEmailSyncApp" runat="server" />
        <asp:HiddenField ID="hdnSyncFolder" runat="server" />
        <asp:HiddenField ID="hdnFlagUploadAttachments" runat="server" />
        <asp:HiddenField ID="hdnSyncUtilityMDT" runat="server" />
        <asp:HiddenField ID="hdnAutoArchiveMails" runat="server" />
    </form>
</body>
</html>
