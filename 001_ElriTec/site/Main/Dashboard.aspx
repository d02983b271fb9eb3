<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Dashboard.aspx.vb" Inherits="ElriTec.Dashboard" %>
<%@ Register Src="~/DateTimeRangeSelector.ascx" TagPrefix="uc" TagName="DateTimeRangeSelector" %>
<%-- Home screen. No master page: the code checks __EVENTTARGET = "btnSaveFilters", so the button's UniqueID must be
     its bare ID; the main menu is repeated here. Each widget is a div "w_<checkbox id>": the checkboxes turn widgets
     on and off (AOAjax SAVEDASHBOARDSETTINGS), [-]/[+] fold them (AOAjax SaveDashboardState, kept in
     hdnDashboardState), "Filters" opens the chart filter panel (AOAjax GETFILTERSETTINGS, saved with btnSaveFilters). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Home</title>
    <link rel="stylesheet" type="text/css" href="../Scripts/jquery-ui/themes/base/jquery-ui.min.css" />
    <script type="text/javascript" src="../Scripts/jquery.min.js"></script>
    <script type="text/javascript" src="../Scripts/jquery-ui/jquery-ui.min.js"></script>
    <style type="text/css">
        .hid { display: none; }
        .widget { border: 1px solid #aaa; margin: 4px; padding: 4px; display: inline-block; vertical-align: top; min-width: 430px; }
        .widget h3 { margin: 0 0 4px 0; font-size: 1em; }
        .widget iframe { border: 0; width: 430px; height: 270px; }
    </style>
</head>
<body>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <div id="mainMenu">
        <b id="productName">ElriTec</b> |
        <a href="Dashboard.aspx" data-page="Home" data-folder="Main">Home</a> |
        <a href="../Contact/ContactList.aspx?Page=Contact" data-page="Contact">Contacts</a> |
        <a href="../Project/ProjectList.aspx?Page=Project" data-page="Project">Projects</a> |
        <a href="../Cal/CalendarDetailView.aspx?Page=Calendar" data-page="Calendar">Calendar</a> |
        <a href="../TimeExpense/TimeAndExpense.aspx?Page=Time" data-page="Time">Time &amp; Expense</a> |
        <a href="../Billing/Billing.aspx?Page=Billing" data-page="Billing">Billing</a> |
        <a href="../ReportCenter/reports.aspx?Page=Report" data-page="Report">Reports</a> |
        <a href="../Preference/Preference.aspx?Page=Preference" data-page="Preference">Preferences</a> |
        <a href="../Default.aspx?loginaction=destroy">Log out</a>
    </div>
    <hr />
    <form id="form1" runat="server">
        <div id="info" runat="server" visible="false"><asp:Label ID="lblMainMessage" runat="server" Visible="false" /></div>

        <asp:Panel ID="pnlBottom" runat="server">
            <span id="Label5" runat="server">Show:</span>
            <asp:CheckBox ID="chkTE" runat="server" Text="Time &amp; Expense" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkAandM" runat="server" Text="Appointments" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkToDo" runat="server" Text="To Do's" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkNews" runat="server" Text="News" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkContacts" runat="server" Text="Contacts" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkProjects" runat="server" Text="Projects" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkProjectsPerformance" runat="server" Text="Project Performance" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkInvoicing" runat="server" Text="Invoicing" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkProfitability" runat="server" Text="Profitability" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkAR" runat="server" Text="Accounts Receivable" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkRealization" runat="server" Text="Realization" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkTEChart" runat="server" Text="T&amp;E Chart" onclick="fp_DashboardWidget(this)" />
            <asp:CheckBox ID="chkHours" runat="server" Text="Hours" onclick="fp_DashboardWidget(this)" />
        </asp:Panel>

        <div id="w_chkTE" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkTE')">[-]</a> <span id="lblcurrentform" runat="server">Time &amp; Expense</span></h3>
            <asp:TextBox ID="txt_TEDate" runat="server" AutoPostBack="true" />
            <asp:LinkButton ID="lnk_NewTE" runat="server" Text="New" OnClientClick="location.href='../TimeExpense/TimeAndExpense.aspx?Page=Time&amp;destinationpage=Time';return false;" />
            <asp:LinkButton ID="lnk_ListTE" runat="server" Text="List" />
            <asp:LinkButton ID="lnk_FindTE" runat="server" Text="Find" OnClientClick="location.href='../Search/TimeSearch.aspx?Page=Time';return false;" />
            <div class="w_body">
                <asp:GridView ID="grid_TimeAndExpense_Dashboard" runat="server" AutoGenerateColumns="false" AllowSorting="true">
                    <Columns>
                        <asp:BoundField DataField="time_expense_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="project_number" />
                        <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" />
                        <asp:BoundField DataField="hours" HeaderText="Hours" SortExpression="hours" />
                        <asp:BoundField DataField="total_with_tax" HeaderText="Expense" SortExpression="total_with_tax" />
                    </Columns>
                </asp:GridView>
                <div id="divInfoTE" runat="server">No slips for this date.</div>
                <asp:Label ID="lblTotalsTE" runat="server" Text="Totals: hours" />
                <asp:Label ID="lblTotalHrs" runat="server" Text="0" />
                <asp:Label ID="lblTotalExp" runat="server" Text="0" />
            </div>
        </div>

        <div id="w_chkAandM" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkAandM')">[-]</a> <span id="Label2" runat="server">Appointments &amp; Milestones</span></h3>
            <asp:TextBox ID="txt_AandM" runat="server" AutoPostBack="true" />
            <asp:LinkButton ID="lnk_NewAppointment" runat="server" Text="New" OnClientClick="location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&amp;page=Calendar';return false;" />
            <asp:LinkButton ID="lnk_ListAppointment" runat="server" Text="List" OnClientClick="location.href='../Cal/EventList.aspx?page=Calendar';return false;" />
            <asp:LinkButton ID="lnk_FindAppointment" runat="server" Text="Find" OnClientClick="location.href='../Search/CalendarEventSearch.aspx?page=Calendar';return false;" />
            <div class="w_body">
                <asp:GridView ID="grid_Appointments_Dashboard" runat="server" AutoGenerateColumns="false" AllowSorting="true">
                    <Columns>
                        <asp:BoundField DataField="event_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundField DataField="start_datetime" HeaderText="Time" SortExpression="E.start_datetime" DataFormatString="{0:t}" />
                        <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="p.project_number" />
                        <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="p.project_name" />
                        <asp:BoundField DataField="name" HeaderText="Subject" SortExpression="E.name" />
                    </Columns>
                </asp:GridView>
                <div id="divInfoAppointments" runat="server">No appointments or milestones for this date.</div>
                <asp:Label ID="lblTotalEvents" runat="server" Text="Total:" />
                <asp:Label ID="lblTotalEventsDisplay" runat="server" />
            </div>
        </div>

        <div id="w_chkToDo" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkToDo')">[-]</a> <span id="Label1" runat="server">To Do's</span></h3>
            <asp:TextBox ID="txt_TodoDate" runat="server" AutoPostBack="true" />
            <asp:LinkButton ID="lnk_NewToDo" runat="server" Text="New" OnClientClick="location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&amp;page=Calendar';return false;" />
            <asp:LinkButton ID="lnk_ListToDo" runat="server" Text="List" OnClientClick="location.href='../ListForms/TaskList.aspx?page=Calendar';return false;" />
            <asp:LinkButton ID="lnk_FindToDo" runat="server" Text="Find" OnClientClick="location.href='../Search/ChecklistTaskSearch.aspx?page=Calendar';return false;" />
            <div class="w_body">
                <asp:GridView ID="grid_ToDo_Dashboard" runat="server" AutoGenerateColumns="false" AllowSorting="true">
                    <Columns>
                        <asp:BoundField DataField="event_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="p.project_number" />
                        <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="p.project_name" />
                        <asp:BoundField DataField="name" HeaderText="To Do" SortExpression="E.name" />
                        <asp:BoundField DataField="project_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:TemplateField HeaderText="Done">
                            <ItemTemplate><asp:CheckBox ID="chk_Status" runat="server" /></ItemTemplate>
                        </asp:TemplateField>
                    </Columns>
                </asp:GridView>
                <div id="divInfoToDo" runat="server">No open to-dos.</div>
                <asp:Label ID="lblTotalsToDo" runat="server" Text="Total:" />
                <asp:Label ID="lblTotalsToDoDisplay" runat="server" />
            </div>
        </div>

        <div id="w_chkNews" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkNews')">[-]</a> News and updates</h3>
            <div class="w_body">
                <asp:DataList ID="DL_NewsAndUpdates" runat="server">
                    <ItemTemplate><%# Eval("_News") %></ItemTemplate>
                </asp:DataList>
            </div>
        </div>

        <div id="w_chkContacts" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkContacts')">[-]</a> <span id="Label7" runat="server">My Contacts</span></h3>
            <asp:LinkButton ID="LinkButton1" runat="server" Text="New" OnClientClick="location.href='../Contact/ContactEdit.aspx?Page=Contact';return false;" />
            <asp:LinkButton ID="LinkButton3" runat="server" Text="List" OnClientClick="location.href='../Contact/ContactList.aspx?Page=Contact';return false;" />
            <asp:LinkButton ID="LinkButton2" runat="server" Text="Find" OnClientClick="location.href='../Search/ContactSearch.aspx?Page=Contact';return false;" />
            <div class="w_body">
                <asp:GridView ID="grid_Contacts" runat="server" AutoGenerateColumns="false" AllowSorting="true">
                    <Columns>
                        <asp:BoundField DataField="contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundField DataField="contact_name" HeaderText="Name" SortExpression="contact_name" />
                        <asp:BoundField DataField="company_name" HeaderText="Company" SortExpression="company_name" />
                    </Columns>
                </asp:GridView>
                <div id="divInfoContacts" runat="server">No contacts in your list.</div>
            </div>
        </div>

        <div id="w_chkProjects" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkProjects')">[-]</a> <span id="Label8" runat="server">My Projects</span></h3>
            <asp:LinkButton ID="LinkButton4" runat="server" Text="New" OnClientClick="location.href='../Project/ProjectAddNewProject.aspx?Page=Project';return false;" />
            <asp:LinkButton ID="LinkButton6" runat="server" Text="List" OnClientClick="location.href='../Project/ProjectList.aspx?Page=Project';return false;" />
            <asp:LinkButton ID="LinkButton5" runat="server" Text="Find" OnClientClick="location.href='../Search/ProjectSearch.aspx?Page=Project';return false;" />
            <div class="w_body">
                <asp:GridView ID="grid_Projects" runat="server" AutoGenerateColumns="false" AllowSorting="true">
                    <Columns>
                        <asp:BoundField DataField="project_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundField DataField="project_number" HeaderText="Project #" SortExpression="P.project_number" />
                        <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="P.project_name" />
                        <asp:BoundField DataField="description" HeaderText="Type" SortExpression="v.description" />
                    </Columns>
                </asp:GridView>
                <div id="divInfoProjects" runat="server">No active projects.</div>
            </div>
        </div>

        <div id="w_chkProjectsPerformance" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkProjectsPerformance')">[-]</a> <span id="Label10" runat="server">Project Performance</span>
                <a href="#" onclick="return fp_ShowChartFilters('00000000-0000-0000-0000-000000000000', 'hdnFilters_ProjPerformance')">Filters</a></h3>
            <div class="w_body">
                <asp:GridView ID="grid_project_performance" runat="server" AutoGenerateColumns="false" AllowSorting="true">
                    <Columns>
                        <asp:BoundField DataField="project_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundField DataField="project_name" HeaderText="Project" SortExpression="project_name" />
                        <asp:BoundField DataField="iNetAmountCash" HeaderText="Received" SortExpression="iNetAmountCash" />
                        <asp:BoundField DataField="iTotalCost" HeaderText="Cost" SortExpression="iTotalCost" />
                        <asp:BoundField DataField="iProfitCash" HeaderText="Profit" SortExpression="iProfitCash" />
                        <asp:BoundField DataField="iPctProfitCash" HeaderText="Profit %" SortExpression="iPctProfitCash" DataFormatString="{0:P0}" />
                    </Columns>
                </asp:GridView>
            </div>
        </div>

        <div id="w_chkInvoicing" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkInvoicing')">[-]</a> <span id="Label3" runat="server">Invoicing</span>
                <a href="#" onclick="return fp_ShowChartFilters('DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D', 'hdnFilters_Invoicing')">Filters</a></h3>
            <div id="frameInv" runat="server" class="w_body"><iframe data-src="Invoicing.aspx"></iframe></div>
        </div>
        <div id="w_chkProfitability" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkProfitability')">[-]</a> <span id="Label4" runat="server">Profitability</span>
                <a href="#" onclick="return fp_ShowChartFilters('969EA518-5D3C-4FC1-AAF7-629D435A1206', 'hdnFilters_Profitability')">Filters</a></h3>
            <div id="frameProfitability" runat="server" class="w_body"><iframe data-src="Profitability.aspx"></iframe></div>
        </div>
        <div id="w_chkAR" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkAR')">[-]</a> <span id="Label6" runat="server">Accounts Receivable</span>
                <a href="#" onclick="return fp_ShowChartFilters('3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', 'hdnFilters_AR')">Filters</a></h3>
            <div id="frameAR" runat="server" class="w_body"><iframe data-src="AccountsReceivable.aspx"></iframe></div>
        </div>
        <div id="w_chkRealization" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkRealization')">[-]</a> <span id="Label9" runat="server">Realization</span>
                <a href="#" onclick="return fp_ShowChartFilters('1987C174-A270-481B-851C-950A984BC779', 'hdnFilters_Realization')">Filters</a></h3>
            <div id="frameRealization" runat="server" class="w_body"><iframe data-src="Realisation.aspx"></iframe></div>
        </div>
        <div id="w_chkTEChart" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkTEChart')">[-]</a> <span id="Label12" runat="server">Time &amp; Expense</span>
                <a href="#" onclick="return fp_ShowChartFilters('281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'hdnFilters_TE')">Filters</a></h3>
            <div id="frameTE" runat="server" class="w_body"><iframe data-src="TimeExpense.aspx"></iframe></div>
        </div>
        <div id="w_chkHours" class="widget">
            <h3><a href="#" onclick="return fp_FoldWidget('w_chkHours')">[-]</a> <span id="Label11" runat="server">Hours</span>
                <a href="#" onclick="return fp_ShowChartFilters('8F517A2F-664D-493F-8126-39B14DEEB9BE', 'hdnFilters_Hrs')">Filters</a></h3>
            <div id="frameHR" runat="server" class="w_body"><iframe data-src="HumanResources.aspx"></iframe></div>
        </div>

        <div id="div5" runat="server" class="widget" style="display:none">
            <h3>Chart filters</h3>
            <asp:Label ID="lblDateRange" runat="server" Text="Date range:" />
            <uc:DateTimeRangeSelector ID="ChartsDateRange" runat="server" />
            <br /><asp:CheckBox ID="chkExcludeCM" runat="server" Text="Exclude current month" />
            <br /><asp:Label ID="lblPrincipal" runat="server" Text="Principal / users:" />
            <asp:TextBox ID="txtPrincipal" runat="server" ReadOnly="true" />
            <asp:CheckBoxList ID="chkPrincipal" runat="server" RepeatDirection="Horizontal" />
            <asp:CheckBoxList ID="chkPrincipalPP" runat="server" RepeatDirection="Horizontal" />
            <br /><asp:Label ID="lblDepartment" runat="server" Text="Departments:" />
            <asp:TextBox ID="txtDepartment" runat="server" ReadOnly="true" />
            <asp:CheckBoxList ID="chkDepartment" runat="server" RepeatDirection="Horizontal" />
            <br /><asp:CheckBox ID="chkActiveProjects" runat="server" Text="Only active projects I am a member of" />
            <br /><asp:Label ID="Label13" runat="server" Text="Charge:" />
            <asp:RadioButtonList ID="rdlCharge" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="0" Text="All" Selected="True" />
                <asp:ListItem Value="1" Text="Charge" />
                <asp:ListItem Value="2" Text="No Charge" />
            </asp:RadioButtonList>
            <asp:Label ID="Label14" runat="server" Text="Reimbursable:" />
            <asp:RadioButtonList ID="rdlReimbursable" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="0" Text="All" Selected="True" />
                <asp:ListItem Value="1" Text="Reimbursable" />
                <asp:ListItem Value="2" Text="Non-Reimbursable" />
            </asp:RadioButtonList>
            <asp:Button ID="btnSaveFilters" runat="server" Text="Filter" UseSubmitBehavior="false" />
            <input type="button" value="Cancel" onclick="document.getElementById('<%= div5.ClientID %>').style.display='none'" />
        </div>

        <asp:HiddenField ID="hdnDashboardState" runat="server" />
        <asp:HiddenField ID="hdnFilters_Invoicing" runat="server" />
        <asp:HiddenField ID="hdnFilters_Profitability" runat="server" />
        <asp:HiddenField ID="hdnFilters_AR" runat="server" />
        <asp:HiddenField ID="hdnFilters_TE" runat="server" />
        <asp:HiddenField ID="hdnFilters_Hrs" runat="server" />
        <asp:HiddenField ID="hdnFilters_Realization" runat="server" />
        <asp:HiddenField ID="hdn_charId" runat="server" />
        <asp:HiddenField ID="hndGrdSortExp" runat="server" />
        <asp:HiddenField ID="hdnFilters_ProjPerformance" runat="server" />
        <asp:HiddenField ID="hdnWaitTime" runat="server" />
        <asp:Panel ID="crInfocontainer" runat="server">
            <asp:HiddenField ID="CrDecimalSeperator" runat="server" />
            <asp:HiddenField ID="CrGroupSeperator" runat="server" />
            <asp:HiddenField ID="crTestValue" runat="server" />
            <asp:HiddenField ID="CrSymbol" runat="server" />
            <asp:HiddenField ID="AODateFormat" runat="server" />
        </asp:Panel>
    </form>
    <script type="text/javascript">fp_InitDashboard();</script>
</body>
</html>
