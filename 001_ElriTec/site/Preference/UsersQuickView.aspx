<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersQuickView.aspx.vb" Inherits="ElriTec.UsersQuickView" EnableEventValidation="false" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Preferences > Users > Quick view: chargeable, non-chargeable and internal hours against the required hours of the range; thresholds; print. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Quick view</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server">
            <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="__doPostBack('lnkSave','');return false;" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Label ID="lblTitle" runat="server" Text="Staff quick view" />
        <asp:Panel ID="pnlMain" runat="server">
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
            <div id="divEmployeeQuickView" runat="server">
                <asp:DataGrid ID="gridEmployeeQuickView" runat="server" AutoGenerateColumns="False" AllowSorting="True">
                    <Columns>
                        <asp:BoundColumn DataField="UserName" HeaderText="User" SortExpression="UserName" />
                        <asp:BoundColumn DataField="CHrs" HeaderText="Chargeable" SortExpression="CHrs" DataFormatString="{0:N2}" />
                        <asp:BoundColumn DataField="NCHrs" HeaderText="Non-chargeable" SortExpression="NCHrs" DataFormatString="{0:N2}" />
                        <asp:BoundColumn DataField="IHrs" HeaderText="Internal" SortExpression="IHrs" DataFormatString="{0:N2}" />
                        <asp:BoundColumn DataField="THrs" HeaderText="Total" SortExpression="THrs" DataFormatString="{0:N2}" />
                        <asp:BoundColumn DataField="RequiredHrs" HeaderText="Required" SortExpression="RequiredHrs" DataFormatString="{0:N2}" />
                        <asp:TemplateColumn HeaderText="Efficiency" SortExpression="Efficiency"><ItemTemplate><asp:Label ID="lblWKEfficiency" runat="server" Text='<%# String.Format("{0:P0}", Eval("Efficiency")) %>' /></ItemTemplate></asp:TemplateColumn>
                    </Columns>
                </asp:DataGrid>
            </div>
            <asp:Label ID="Label2" runat="server" Text="Efficiency" />
            <asp:Label ID="Label3" runat="server" Text="Average of last week" />
            <asp:Label ID="Label4" runat="server" Text="" />
            <asp:TextBox ID="txtWeekEfficiency" runat="server" /><br />
            <asp:Panel ID="pnlTextBoxes" runat="server">
                <asp:Label ID="Label5" runat="server" Text="Control hours" />
                <asp:TextBox ID="txtControlHours" runat="server" /><br />
                <asp:Label ID="Label1" runat="server" Text="Efficiency threshold (%)" />
                <asp:TextBox ID="txtEfficiencyThreshold" runat="server" /><br />
            </asp:Panel>
            <asp:Label ID="lbldate" runat="server" Text="Slip dates" />
            <uc:DateTimeRangeSelector ID="drsslip_date" runat="server" />
            <asp:HiddenField ID="hdnRange" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
