<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ChartDetail.aspx.vb" Inherits="ElriTec.ChartDetail" %>
<%@ Register Assembly="System.Web.DataVisualization" Namespace="System.Web.UI.DataVisualization.Charting" TagPrefix="asp" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Chart of the project in Session("pid"): chart choice and the user's saved "Project Charts" filters. Like the
     dashboard's filter button, btnSaveFilters posts back as __EVENTTARGET "btnSaveFilters"; its client click copies
     the visible filters into the hidden fields the code reads. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Chart detail</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="pnlactionstrip" runat="server">
            <asp:Label ID="lbChartType" runat="server" Text="Chart:" />
            <asp:DropDownList ID="ddCategory" runat="server" AutoPostBack="true" />
        </asp:Panel>
        <asp:Chart ID="preview_chart" runat="server" Width="640" Height="400" OnPostPaint="preview_chart_PostPaint">
            <ChartAreas><asp:ChartArea Name="chartArea" /></ChartAreas>
        </asp:Chart>
        <div>
            Date range: <uc:DateTimeRangeSelector ID="dateRange" runat="server" />
            <br />Users: <asp:TextBox ID="txtPrincipal" runat="server" ReadOnly="true" />
            <asp:CheckBoxList ID="chkPrincipal" runat="server" RepeatDirection="Horizontal" />
            <asp:CheckBox ID="chkExcludeThisMonth" runat="server" Text="Exclude current month" />
            <br />Charge:
            <asp:RadioButtonList ID="rdlCharge" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="0" Text="All" Selected="True" />
                <asp:ListItem Value="1" Text="Charge" />
                <asp:ListItem Value="2" Text="No-Charge" />
            </asp:RadioButtonList>
            Reimbursable:
            <asp:RadioButtonList ID="rdlReimbursable" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="0" Text="All" Selected="True" />
                <asp:ListItem Value="1" Text="Reimb expenses" />
                <asp:ListItem Value="2" Text="Non-reimb expenses" />
            </asp:RadioButtonList>
            <asp:Button ID="btnSaveFilters" runat="server" Text="Save filters" UseSubmitBehavior="false" OnClientClick="fp_ChartDetailFilters();" />
        </div>
        <asp:HiddenField ID="hdnDateFrom" runat="server" />
        <asp:HiddenField ID="hdnDateTo" runat="server" />
        <asp:HiddenField ID="hdnEmp" runat="server" />
        <asp:HiddenField ID="hdnChargeStatus" runat="server" />
        <asp:HiddenField ID="hdnReimbStatus" runat="server" />
        <asp:HiddenField ID="hdnExclude" runat="server" />
        <asp:HiddenField ID="hdn_selectedPrincipalCount" runat="server" Value="0" />
    </form>
</body>
</html>
