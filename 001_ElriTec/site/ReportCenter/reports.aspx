<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="Reports.aspx.vb" Inherits="ElriTec.Reports" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Report center. No master page: the code compares __EVENTTARGET with the bare IDs tvStandardReports,
     ddCustomReports and btnSaveCustomReport; the main menu is repeated here. The tree lists the standard reports
     the user may run (user_security_report); the grid the custom reports saved from the selected one (cells:
     0 id, 1 output format, 2 found-set size, 3 found-set use, 4 select, 5 name, 6 delete). "Search" opens the
     report's search form for criteria; "Run" opens ReportView.aspx (viewer) or the PDF/RTF/CSV export. The
     description is saved when it changes (ReportAjax.ashx SAVEREPORTDESCRIPTION). Event validation is off: Mono's
     TreeView does not register its node links for it. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Reports</title>
</head>
<body onload="fp_ReportsInit();">
    <script type="text/javascript" src="../Masterpage.js"></script>
    <div id="mainMenu">
        <b id="productName">ElriTec</b> |
        <a href="../Main/Dashboard.aspx" data-page="Home" data-folder="Main">Home</a> |
        <a href="../Contact/ContactList.aspx?Page=Contact" data-page="Contact">Contacts</a> |
        <a href="../Project/ProjectList.aspx?Page=Project" data-page="Project">Projects</a> |
        <a href="../Cal/CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a> |
        <a href="../TimeExpense/TimeAndExpense.aspx?Page=Time" data-page="Time">Time &amp; Expense</a> |
        <a href="../Billing/Billing.aspx?Page=Billing" data-page="Billing">Billing</a> |
        <a href="reports.aspx?Page=Report" data-page="Report" data-folder="ReportCenter">Reports</a> |
        <a href="../Preference/Preference.aspx?Page=Preference" data-page="Preference">Preferences</a> |
        <a href="../Default.aspx?loginaction=destroy">Log out</a>
    </div>
    <hr />
    <form id="form1" runat="server">
        <asp:Panel ID="pnlMain" runat="server">
            <table><tr>
            <td style="vertical-align: top; padding-right: 20px;">
                <asp:Label ID="Label1" runat="server" Text="Standard reports" Font-Bold="true" /><br />
                <asp:TreeView ID="tvStandardReports" runat="server" ExpandDepth="1" />
                <br />
                <asp:Label ID="Label2" runat="server" Text="Custom reports" Font-Bold="true" />
                <asp:DropDownList ID="ddCustomReports" runat="server" AutoPostBack="true">
                    <asp:ListItem Value="all" Text="All" />
                    <asp:ListItem Value="private" Text="My reports" />
                    <asp:ListItem Value="public" Text="Shared reports" />
                </asp:DropDownList>
                <asp:DataGrid ID="gridCustomReports" runat="server" AutoGenerateColumns="false" ShowHeader="false" DataKeyField="report_id">
                    <Columns>
                        <asp:BoundColumn DataField="report_id" Visible="false" />
                        <asp:BoundColumn DataField="output_format" Visible="false" />
                        <asp:BoundColumn DataField="foundset_size" Visible="false" />
                        <asp:BoundColumn DataField="foundset_use" Visible="false" />
                        <asp:ButtonColumn CommandName="Select" DataTextField="name" />
                        <asp:BoundColumn DataField="name" Visible="false" />
                        <asp:ButtonColumn CommandName="Delete" Text="Delete" />
                    </Columns>
                    <SelectedItemStyle BackColor="#ffffcc" />
                </asp:DataGrid>
            </td>
            <td style="vertical-align: top;">
                <asp:Label ID="lblReportName" runat="server" Font-Bold="true" /><br />
                <asp:TextBox ID="txtDescription" runat="server" TextMode="MultiLine" Rows="4" Columns="60" onchange="fp_SaveReportDescription();" />
                <asp:Image ID="imgPreview" runat="server" />
                <div id="divDisplayDetails" runat="server"><asp:Label ID="lblDisplayDetails" runat="server" /></div>

                <div id="divSortControls" runat="server">
                    <asp:Label ID="lblSortBy" runat="server" Text="Sort by:" /><br />
                    <asp:CheckBox ID="chkEmployee" runat="server" /><asp:Label ID="lblEmployee" runat="server" Text="Employee / Role" />
                    <asp:DropDownList ID="ddEmpRole" runat="server" />
                    <asp:CheckBox ID="chkPageBreak" runat="server" Text="Page break" /><br />
                    <asp:CheckBox ID="chkServiceType" runat="server" /><asp:Label ID="lblServiceType" runat="server" Text="Service Type" /><br />
                    <asp:CheckBox ID="chkProject" runat="server" /><asp:Label ID="lblProject" runat="server" Text="Project" />
                    <asp:DropDownList ID="ddProject" runat="server" />
                    <asp:CheckBox ID="chkPhase" runat="server" /><asp:Label ID="lblPhase" runat="server" Text="Phase" />
                    <asp:CheckBox ID="chkJobCode" runat="server" /><asp:Label ID="lblJobCode" runat="server" Text="Job Code" /><br />
                    <asp:CheckBox ID="chkExpenseType" runat="server" /><asp:Label ID="lblExpenseType" runat="server" Text="Expense Type" /><br />
                    <asp:Label ID="lblSortddOne" runat="server" Text="Sort:" />
                    <asp:DropDownList ID="firstSortDD" runat="server" /><br />
                    <asp:CheckBox ID="chkAddressToUse" runat="server" /><asp:Label ID="lblAddressToUse" runat="server" Text="Address to use" />
                    <asp:GridView ID="gridAddressToUse" runat="server" AutoGenerateColumns="false" ShowHeader="false">
                        <Columns>
                            <asp:TemplateField>
                                <ItemTemplate>
                                    <asp:CheckBox ID="chked" runat="server" Checked='<%# Eval("SortCheck") %>' />
                                    <asp:Label ID="lblAddressToUse" runat="server" Text='<%# Eval("SortDesc") %>' />
                                </ItemTemplate>
                            </asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                    <asp:Label ID="lblDropDownOne" runat="server" Text="Type:" />
                    <asp:DropDownList ID="ddOne" runat="server" />
                    <asp:Label ID="lblDropDownTwo" runat="server" Text="Totals:" />
                    <asp:DropDownList ID="ddTwo" runat="server" />
                </div>

                <div id="divBottom" runat="server">
                    <div id="div1" runat="server">
                        <asp:Label ID="lblRecordsInclude" runat="server" Text="Records to include:" /><br />
                        <asp:Label ID="lblAsOf" runat="server" Text="As of" />
                        <asp:TextBox ID="txtASOFDate" runat="server" Columns="12" />
                        <asp:CheckBox ID="chkShowHide" runat="server" /><asp:Label ID="lblShowHide" runat="server" /><br />
                        <asp:Label ID="lblProjectStatus" runat="server" Text="Project status" />
                        <asp:DropDownList ID="ddProjectStatus" runat="server">
                            <asp:ListItem Text="All" />
                            <asp:ListItem Text="Active" />
                            <asp:ListItem Text="InActive" />
                        </asp:DropDownList>
                        <asp:Label ID="lblDateRange" runat="server" Text="Date range" />
                        <uc:DateTimeRangeSelector ID="drsstart_date_ft" runat="server" /><br />
                        <asp:CheckBox ID="chkUseCurrentFoundSet" runat="server" Text="Use the records found by the search" />
                        <asp:Button ID="btnSearch" runat="server" Text="Search..." />
                        <asp:Label ID="lblRecordCount" runat="server" Text="0 Records found" />
                    </div>
                    <div id="div2" runat="server">
                        <asp:Label ID="lblOutputFormat" runat="server" Text="Output:" />
                        <asp:RadioButton ID="rdbViewer" runat="server" GroupName="rdbOutput" Text="Viewer" Checked="true" />
                        <asp:RadioButton ID="rdbPDF" runat="server" GroupName="rdbOutput" Text="PDF" />
                        <asp:RadioButton ID="rdbRTF" runat="server" GroupName="rdbOutput" Text="RTF" />
                        <asp:RadioButton ID="rdbExport" runat="server" GroupName="rdbOutput" Text="Export (Excel)" />
                        <br />
                        <asp:Button ID="btnSaveReport" runat="server" Text="Save as custom report..." OnClientClick="fp_ShowSaveCustomReport(true); return false;" />
                        <asp:Button ID="btnRunReport" runat="server" Text="Run report" />
                    </div>
                </div>

                <asp:Panel ID="pnlSaveCustomReport" runat="server" style="display: none; border: 1px solid #888; padding: 6px;">
                    <asp:Label ID="lblCustomName" runat="server" Text="Name" />
                    <asp:TextBox ID="txtCustomName" runat="server" />
                    <asp:CheckBox ID="chkSharedReport" runat="server" Text="Shared" />
                    <asp:Button ID="btnSaveCustomReport" runat="server" Text="Save" UseSubmitBehavior="false" OnClientClick="fp_SaveCustomReport();" />
                    <asp:Button ID="btnCancelCustomReport" runat="server" Text="Cancel" OnClientClick="fp_ShowSaveCustomReport(false); return false;" />
                </asp:Panel>
                <asp:Panel ID="crInfocontainer" runat="server" style="display: none;"><asp:HiddenField ID="AODateFormat" runat="server" /></asp:Panel>
            </td>
            </tr></table>
        </asp:Panel>
        <asp:HiddenField ID="hiddenDescriptionOldValue" runat="server" />
        <asp:HiddenField ID="hdnCustomReportName" runat="server" />
        <asp:HiddenField ID="hdnFlagPublic" runat="server" Value="0" />
        <asp:HiddenField ID="VScrollPos" runat="server" />
        <asp:HiddenField ID="hdnRunReport" runat="server" />
        <asp:HiddenField ID="hdnSaveModify" runat="server" />
        <asp:HiddenField ID="hdnShowChkShared" runat="server" />
    </form>
</body>
</html>
