<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectDetails.aspx.vb" Inherits="ElriTec.ProjectDetails" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="Project_Detail" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlMain" runat="server"></asp:Panel>
        <asp:Panel ID="pnlBottom" runat="server"></asp:Panel>
        <asp:TextBox ID="txtprojectname" runat="server" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
        <asp:LinkButton ID="lnknew" runat="server" Text="New" />
        <asp:LinkButton ID="lnkDuplicate" runat="server" Text="Duplicate" />
        <asp:LinkButton ID="lnk_deleteProject" runat="server" Text="Delete" />
        <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="My list" />
        <asp:LinkButton ID="lnklist" runat="server" Text="List" />
        <asp:LinkButton ID="lnkfind" runat="server" Text="Find" />
        <asp:LinkButton ID="lnkrefind" runat="server" Text="Find in list" />
        <asp:Panel ID="pnlTabBox" runat="server"><asp:Panel ID="Tabs" runat="server">
        <asp:Panel ID="detailstab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('ProjectDetails.aspx','detailstab'); return false;">Details</a></asp:Panel>
        <asp:Panel ID="generalTab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('ProjectGeneral.aspx','generalTab'); return false;">General</a></asp:Panel>
        <asp:Panel ID="logsTab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('ProjectLogs.aspx','logsTab'); return false;">Logs</a></asp:Panel>
        <asp:Panel ID="documentsTab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('ProjectDocuments.aspx','documentsTab'); return false;">Documents</a></asp:Panel>
        <asp:Panel ID="eventsTab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('ProjectEvents.aspx','eventsTab'); return false;">Events</a></asp:Panel>
        <asp:Panel ID="checklistsTab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('ProjectCheckLists.aspx','checklistsTab'); return false;">Checklists</a></asp:Panel>
        <asp:Panel ID="slipstab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('ProjectSlips.aspx','slipstab'); return false;">Slips</a></asp:Panel>
        <asp:Panel ID="billingTab" runat="server" CssClass="tab"><a href="#" onclick="show_Page('../Billing/ProjectBilling.aspx','billingTab'); return false;">Billing</a></asp:Panel>
        </asp:Panel></asp:Panel>
        <asp:Panel ID="panel_details" runat="server"><iframe id="ifProject" name="ifProject" src="ProjectDetails.aspx" style="width:100%;height:700px;border:0"></iframe></asp:Panel>
        <asp:Label ID="lblcurrent" runat="server" />
        <asp:Label ID="lblresult" runat="server" />
        <asp:HiddenField ID="hdnTabName" runat="server" />
        <asp:HiddenField ID="hdnTabCount" runat="server" />
        <asp:HiddenField ID="hdnProjectName" runat="server" />
        <asp:HiddenField ID="hdnProjectNumber" runat="server" />
        <asp:HiddenField ID="hdnCanCreatProj" runat="server" />
        <asp:HiddenField ID="hdnCanDupeProj" runat="server" />
        <asp:HiddenField ID="hdnSlipsView" runat="server" />
        <asp:HiddenField ID="hdnSlipsViewHrs" runat="server" />
        <asp:HiddenField ID="hdnCanDeletePro" runat="server" />
        <asp:HiddenField ID="hdncurrentID" runat="server" />
        <asp:HiddenField ID="hdnIDcollection" runat="server" />
        <asp:HiddenField ID="hdnFromInvoice" runat="server" />
        <asp:HiddenField ID="hdnlogsTab" runat="server" />
        <asp:HiddenField ID="hdnBillinTab" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
        <asp:TextBox ID="txtNewProjectNumber" runat="server" />
        <asp:LinkButton ID="lnkCreateDuplicateProject" runat="server" Text="Create duplicate project" OnClientClick="__doPostBack('lnkCreateDuplicateProject', document.getElementById('txtNewProjectNumber').value); return false;" />
        <asp:Label ID="lblWarning" runat="server" />
    </form>
</body>
</html>
