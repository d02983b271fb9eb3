<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ReportView.aspx.vb" Inherits="ElriTec.ReportView" %>
<%@ Register Assembly="CrystalDecisions" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<%-- Report viewer popup: shows the report document kept in the session under ?SessionName=; for PDF, RTF and
     Export the code redirects to the file written in ../ReportExport/. Opened under two spellings
     (ReportView.aspx, Reportview.aspx: a symlink). Closing the window tells the page (IsClosing, ID = the report's
     index in lblReportIndex), which closes the report document. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Report</title>
</head>
<body onunload="fp_ReportViewClosing();">
    <script type="text/javascript" src="../Masterpage.js"></script>
    <form id="form1" runat="server">
        <asp:Label ID="lblReportIndex" runat="server" style="display: none;" />
        <CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
