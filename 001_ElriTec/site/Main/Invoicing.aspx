<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Invoicing.aspx.vb" Inherits="ElriTec.Invoicing" %>
<%@ Register Assembly="System.Web.DataVisualization" Namespace="System.Web.UI.DataVisualization.Charting" TagPrefix="asp" %>
<%-- Dashboard chart widget, shown in an iframe of Dashboard.aspx; it draws from the user's saved chart filters. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Invoicing</title>
</head>
<body style="margin:0">
    <form id="form1" runat="server">
        <asp:Chart ID="Invoicing_Chart" runat="server" Width="420" Height="260">
            <ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas>
        </asp:Chart>
    </form>
</body>
</html>
