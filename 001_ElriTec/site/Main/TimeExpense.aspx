<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TimeExpense.aspx.vb" Inherits="ElriTec.TimeExpense" %>
<%@ Register Assembly="System.Web.DataVisualization" Namespace="System.Web.UI.DataVisualization.Charting" TagPrefix="asp" %>
<%-- Dashboard chart widget, shown in an iframe of Dashboard.aspx; it draws from the user's saved chart filters. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Time &amp; Expense</title>
</head>
<body style="margin:0">
    <form id="form1" runat="server">
        <asp:Chart ID="chart_time_expense" runat="server" Width="420" Height="260">
            <ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas>
        </asp:Chart>
    </form>
</body>
</html>
