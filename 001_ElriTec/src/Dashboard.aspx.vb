Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization


Partial Public Class Dashboard
    Inherits System.Web.UI.Page
#Region " Variables "
    Private f_sqlNative As SQLNative
    ''' <summary>
    ''' Scratch table used by fp_GetDashboardSettings for the home rows. Its Finally block sets it
    ''' back to Nothing, so it holds no data between calls.
    ''' </summary>
    Dim f_dt As DataTable = Nothing
    ''' <summary>
    ''' Scratch SQL text reused by the settings, to-do, appointment, contact, project and
    ''' performance loaders. Each one rebuilds it from the start, stores an unordered copy in
    ''' session and then appends ORDER BY, so no loader may rely on text left by another.
    ''' </summary>
    Dim f_sql As String = ""
#End Region

#Region " Procedures "

    ''' <summary>
    ''' Runs on every request. It rejects a request whose session lacks the expected id, publishes
    ''' product values to the client and resolves the client's local date into
    ''' Session("ClientDate"). On first load only, it reads settings, applies chart security and
    ''' fills every panel. fp_SetFiltersOnCharts runs last on every request, including postbacks,
    ''' because it reacts to the posted event source.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Session("ID") must equal the current session id. In a session where it was never set,
        ' the timeout message is written and Response.End stops the page, so nothing below runs.
        If (Session("ID") <> Session.SessionID) Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields hand the product flavor name and the product mode to client script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' HOST mode is tested first, so it wins over the ENGINEEROFFICE check. In any other mode
        ' gc_NewsURL keeps the value it already had.
        If Session("Mode") = "HOST" Then
            gc_NewsURL = "http://www.vendor.example/Userservice/AOONLINE_News.txt"
        ElseIf gs_ProductMode.ToString().ToUpper() = "ENGINEEROFFICE" Then
            gc_NewsURL = "http://www.vendor.example/Userservice/EO2014_News.txt"
        End If
        ' Called on every request, so the saved dashboard state is copied into hdnDashboardState
        ' on postbacks too.
        fp_GetDashboardState(hdnDashboardState)
        '  add the client date to session.
        Dim dtCurrentClient() As String
        Dim dtCurrent As DateTime
        ' The DATE value of the ClientDate cookie is a comma list ordered day, month, year, hour,
        ' minute. Seconds are always set to 0.
        If Not Request.Cookies("ClientDate") Is Nothing Then
            Try
                ' now get the date
                dtCurrentClient = (Request.Cookies("ClientDate")("DATE")).Split(",")
                If dtCurrentClient.Length > 0 Then
                    ' New DateTime takes year, month, day, hour, minute and second, so indexes 2,
                    ' 1 and 0 supply year, month and day. The strings convert to Integer
                    ' implicitly, so a value with fewer than five parts or a non-numeric part
                    ' throws here and lands in the Catch.
                    dtCurrent = New DateTime(dtCurrentClient(2), dtCurrentClient(1), dtCurrentClient(0), dtCurrentClient(3), dtCurrentClient(4), 0)
                    Session("ClientDate") = dtCurrent
                Else
                    ' dtCurrent.Now is the shared DateTime.Now reached through the variable, so
                    ' this fallback is the server's current local time.
                    Session("ClientDate") = dtCurrent.Now
                End If
            Catch ex As Exception
                ' Any failure to parse the cookie falls back to server time, not to a partial
                ' cookie value.
                Session("ClientDate") = dtCurrent.Now
            End Try
        Else
            ' Without the cookie the server's current time is used.
            Session("ClientDate") = DateTime.Now
        End If
        ' Only the first GET loads data. Postbacks keep control contents from view state instead.
        If Not Page.IsPostBack Then
            gf_AddDateFormatAndCurrencyInfo(Me)
            HttpContext.Current.Session("DetailPage") = Security.SecModules.System.ToString()
            'Security Variable for AOCHART
            Session("SecDashBoard") = Security.gf_getSecurity(Security.SecModules.Charts)
            ' if date is different change the dates on events to default date
            If gf_GetSettings(Session("gs_user_id"), "DASH_TEDate", FormatDateTime(DateTime.Now, DateFormat.ShortDate), "String") = FormatDateTime(DateTime.Now, DateFormat.ShortDate) Then
                ' The stored DASH_TEDate is compared with the server's short date, and the default
                ' passed in is that same value. The reset therefore happens both when the setting
                ' is missing and when it already equals the server's today. Both the time/expense
                ' date and the milestone date are then set to the client's date, which can differ
                ' from the server's date near midnight or across time zones.
                gf_WriteSettings(Session("gs_user_id"), "DASH_TEDate", FormatDateTime(Session("ClientDate").Date, DateFormat.ShortDate))
                gf_WriteSettings(Session("gs_user_id"), "DASH_MilestoneDate", FormatDateTime(Session("ClientDate").Date, DateFormat.ShortDate))
            End If
            ' A subscription message left in session is shown once in a dialog and then cleared,
            ' so it does not return on the next load.
            If Not Session("ReturnedSubscriptionValidationMsg") Is Nothing Then
                If Session("ReturnedSubscriptionValidationMsg") <> "" Then
                    Alert.ShowDialog(Session("ReturnedSubscriptionValidationMsg"), "alertDialog")
                    Session("ReturnedSubscriptionValidationMsg") = Nothing
                End If
            End If

            If Not Session("PatchUpdateNotificationClosed") Is Nothing Then
                ' The notification block runs only when the session flag exists and is False. A
                ' missing flag skips it entirely.
                If Session("PatchUpdateNotificationClosed") = False Then ' If the user did not click OK on Update Patch Notification button
                    '-----------Getting User who need to see patch update message
                    Dim ls_ShowPatchUpdateMessageToImploded As String = ""
                    Dim ls_ShowPatchUpdateMessageTo() As String = Nothing
                    Dim ls_UserIdToDisplayPatchNotification As String = ""
                    Dim fieldName As String = "UsersForUpdatePatchNotification"
                    ' Read with an empty user id, so this setting is not tied to one user. Its
                    ' value lists user ids separated by Chr(254) and/or semicolons, or is empty
                    ' when nobody is targeted.
                    Dim flag_sendPatchUpdateMessage As String = gf_GetSettings(ls_UserIdToDisplayPatchNotification, fieldName, "", "String")

                    If flag_sendPatchUpdateMessage.Trim() <> "" Then
                        'add "'" to id so that gf_Getsettings would work successfully 
                        flag_sendPatchUpdateMessage = "'" + flag_sendPatchUpdateMessage + "'"
                        ' Each id gets single quotes so it can be matched against the quoted
                        ' current user id later. For example, A, Chr(254), B becomes 'A','B'.
                        flag_sendPatchUpdateMessage = flag_sendPatchUpdateMessage.Replace(Chr(254), "','")
                    End If
                    Try
                        ' Semicolons become commas so both separators split the same way. An empty
                        ' value leaves the array Nothing, which sends control to the
                        ' show-to-everyone branch.
                        ls_ShowPatchUpdateMessageToImploded = Replace(flag_sendPatchUpdateMessage, ";", ",")
                        If ls_ShowPatchUpdateMessageToImploded <> "" Then
                            ls_ShowPatchUpdateMessageTo = ls_ShowPatchUpdateMessageToImploded.Split(",")
                            ' The quoted list is kept in session under
                            ' ls_ShowPatchUpdateMessageTo.
                            Session("ls_ShowPatchUpdateMessageTo") = flag_sendPatchUpdateMessage
                        End If
                        'Showing the patch update message if user is in array
                        If Not ls_ShowPatchUpdateMessageTo Is Nothing Then
                            If ls_ShowPatchUpdateMessageTo.Length > 0 Then
                                Dim thisUserId As String = "'" + Session("gs_user_id").ToString() + "'"
                                ' BinarySearch needs an array sorted with the same comparer, and
                                ' both calls use the default string comparer. A result of 0 or
                                ' more means the quoted user id is in the list.
                                Array.Sort(ls_ShowPatchUpdateMessageTo)
                                Dim UserIndex As Integer = Array.BinarySearch(ls_ShowPatchUpdateMessageTo, thisUserId)
                                If UserIndex >= 0 Then
                                    ' The update text is fetched at most once per session.
                                    ' PathMessageSelectd is set even when gp_GetUpdates returns an
                                    ' empty string, so an empty result is not retried on later
                                    ' loads.
                                    If Session("PatchUpdateMessage") Is Nothing AndAlso Session("PathMessageSelectd") Is Nothing Then
                                        Session("PatchUpdateMessage") = gp_GetUpdates(True)
                                        Session("PathMessageSelectd") = "1"
                                    End If
                                    ' The label is shown only when the cached text is non-empty.
                                    ' Otherwise both controls keep their default visibility.
                                    Me.lblMainMessage.Text = Session("PatchUpdateMessage")
                                    If Not lblMainMessage.Text = "" Then
                                        info.Visible = True
                                        lblMainMessage.Visible = True
                                    End If
                                Else
                                    ' A user who is not on the list has both the info panel and
                                    ' the label hidden.
                                    info.Visible = False
                                    lblMainMessage.Visible = False
                                End If
                            End If
                        Else
                            'no user added to config file so showing notification to every one
                            If Session("PatchUpdateMessage") Is Nothing AndAlso Session("PathMessageSelectd") Is Nothing Then
                                ' With no list configured, every user gets the same
                                ' once-per-session fetch as in the listed case.
                                Session("PatchUpdateMessage") = gp_GetUpdates(True)
                                Session("PathMessageSelectd") = "1"
                            End If
                            Me.lblMainMessage.Text = Session("PatchUpdateMessage")
                            If Not lblMainMessage.Text = "" Then
                                info.Visible = True
                                lblMainMessage.Visible = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' Order matters here. Settings first tick the panel checkboxes, then security may
            ' untick the chart boxes, and only then are the panels filled. Swapping the first two
            ' calls would let saved settings re-tick charts the user cannot use.
            fp_GetDashboardSettings()
            fp_SetSecurityForCharts()
            fp_BuildDashboard()
        End If
        ' Runs on postbacks as well, before any control event handler, since control events fire
        ' after Load.
        fp_SetFiltersOnCharts()
    End Sub
    ''' <summary>
    ''' Element 1 of the security array in Session("SecDashBoard") controls chart access. Any value
    ''' other than "1" blocks the six chart checkboxes. A Nothing entry skips the block and leaves
    ''' the boxes untouched.
    ''' </summary>
    Public Function fp_SetSecurityForCharts()
        If Not Session("SecDashBoard")(1) Is Nothing Then
            If Not Session("SecDashBoard")(1) = "1" Then
                ' The onclick shows the security message and returns false, which cancels the
                ' click in the browser so the box cannot be toggled on the client.
                chkInvoicing.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkProfitability.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkRealization.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkAR.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkTEChart.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")
                chkHours.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Use Charts on Home Screen','Charts'); return false;")

                ' Unchecking on the server matches the blocked client state, so charts the user
                ' may not use start switched off.
                chkInvoicing.Checked = False
                chkProfitability.Checked = False
                chkRealization.Checked = False
                chkAR.Checked = False
                chkTEChart.Checked = False
                chkHours.Checked = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Acts only when the postback was raised by btnSaveFilters. The hidden flags are tested in an
    ''' ElseIf chain, so the performance grid is rebuilt only when its flag is "True" and none of
    ''' the earlier flags is. Because this runs during Load, the rebuild reads the posted filter
    ''' selections before btnSaveFilters_Click saves them and rebinds the lists.
    ''' </summary>
    Public Function fp_SetFiltersOnCharts()

        If Not Request.Item(postEventSourceID) Is Nothing Then
            If Request.Item(postEventSourceID).Equals("btnSaveFilters") Then
                If hdnFilters_Invoicing.Value = "True" Then
                ElseIf hdnFilters_Profitability.Value = "True" Then
                ElseIf hdnFilters_AR.Value = "True" Then
                ElseIf hdnFilters_TE.Value = "True" Then
                ElseIf hdnFilters_Hrs.Value = "True" Then
                ElseIf hdnFilters_ProjPerformance.Value = "True" Then
                    fp_GetProjectsPerformance(lf_GetSortOrder("grid_project_performance", "iProfitCash"))
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Binds whatever NewsList.GetNews returns to the news list. It is called from
    ''' fp_BuildDashboard.
    ''' </summary>
    Public Function fp_ReadNews()
        DL_NewsAndUpdates.DataSource = NewsList.GetNews
        DL_NewsAndUpdates.DataBind()
    End Function
    Private Sub fp_GetDashboardSettings()
        Try
            ' COUNT returns an integer, so the division truncates. 120000 rows give 120000/50000 =
            ' 2, then 2 * 500 = 1000, and any count under 50000 gives 0. The result goes to a
            ' hidden field for client script.
            hdnWaitTime.Value = gf_ExecuteQueryScalar("select (COUNT(hours)/50000) * 500 FROM time_expense", Session("cnGlobal"))
            ' A Nothing or non-numeric scalar result is replaced by 0.
            If Not IsNumeric(hdnWaitTime.Value) Then
                hdnWaitTime.Value = 0
            End If
            ' Get Home settings from database 
            f_sql = "SELECT home_name,flag_system FROM home WHERE user_id='" & Session("gs_user_id") & "'"
            ' Each row of home pairs a panel name with flag_system for this user.
            f_dt = gf_GetDataTable2(Session("cnGlobal"), f_sql)

            If Not f_dt Is Nothing Then
                ' Each row sets one checkbox by its name: flag_system 1 checks it and any other
                ' value unchecks it. Names no Case matches are ignored, and panels without a row
                ' keep the checked state from the page markup. Case labels must match stored names
                ' exactly, including "ProjecctPerformance".
                For f_i = 0 To f_dt.Rows.Count - 1
                    Dim HomeName As String = f_dt.Rows(f_i).Item(0).ToString()
                    Select Case HomeName
                        Case "TimeExpense"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkTE.Checked = True
                            Else
                                chkTE.Checked = False
                            End If
                        Case "Appointments"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkAandM.Checked = True
                            Else
                                chkAandM.Checked = False
                            End If
                        Case "ToDo"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkToDo.Checked = True
                            Else
                                chkToDo.Checked = False
                            End If
                        Case "News"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkNews.Checked = True
                            Else
                                chkNews.Checked = False
                            End If
                        Case "Contacts"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkContacts.Checked = True
                            Else
                                chkContacts.Checked = False
                            End If
                        Case "Projects"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkProjects.Checked = True
                            Else
                                chkProjects.Checked = False
                            End If
                        Case "Invoicing"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkInvoicing.Checked = True
                            Else
                                chkInvoicing.Checked = False
                            End If
                        Case "Profitability"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkProfitability.Checked = True
                            Else
                                chkProfitability.Checked = False
                            End If
                        Case "Realization"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkRealization.Checked = True
                            Else
                                chkRealization.Checked = False
                            End If
                        Case "AccountsRecievable"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkAR.Checked = True
                            Else
                                chkAR.Checked = False
                            End If
                        Case "TEChart"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkTEChart.Checked = True
                            Else
                                chkTEChart.Checked = False
                            End If
                        Case "Hours"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkHours.Checked = True
                            Else
                                chkHours.Checked = False
                            End If
                        Case "ProjecctPerformance"
                            If f_dt.Rows(f_i).Item(1) = 1 Then
                                chkProjectsPerformance.Checked = True
                            Else
                                chkProjectsPerformance.Checked = False
                            End If
                    End Select

                Next
            End If

        Catch ex As Exception
        Finally
            ' Finally runs even when the query fails, so under the BASIC flavor the realization,
            ' receivables, contacts and projects boxes end up unchecked whatever the saved
            ' settings say.
            f_dt = Nothing
            'set certain checkbox (option not btpo)
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC" Then
                chkRealization.Checked = False
                chkAR.Checked = False
                chkContacts.Checked = False
                chkProjects.Checked = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Fills every dashboard panel on first load. Each grid loader gets the order saved for this
    ''' user through lf_GetSortOrder, or the literal default shown. fp_fillChartFilters runs before
    ''' fp_GetProjectsPerformance, the loader that can read those filter lists.
    ''' </summary>
    Private Sub fp_BuildDashboard()

        fp_ReadNews()

        fp_GetTimeExpenseSlips(False, lf_GetSortOrder("grid_TimeAndExpense_Dashboard", "time_expense_id ASC"))
        fp_GetAppointmentsAndMilestones(False, lf_GetSortOrder("grid_Appointments_Dashboard", "E.start_datetime ASC"))
        fp_GetToDoLists(False, lf_GetSortOrder("grid_ToDo_Dashboard", "E.event_id ASC"))
        fp_GetContacts(lf_GetSortOrder("grid_Contacts", "contact_name ASC"))
        fp_GetProjects(lf_GetSortOrder("grid_Projects", "P.project_number ASC"))
        fp_fillChartFilters()
        fp_GetProjectsPerformance(lf_GetSortOrder("grid_project_performance", "iProfitCash"))
        If Not Session("SecDashBoard")(1) Is Nothing Then
            If Not Session("SecDashBoard")(1) = "0" Then
            End If
        End If


    End Sub

    ''' <summary>
    ''' Fills three filter checkbox lists: departments named on some project, all active non-deleted
    ''' users, and the subset flagged as principals. Each item gets an ID attribute equal to its
    ''' value for client script. Any exception is swallowed, so a failure leaves the later lists
    ''' unbound.
    ''' </summary>
    Protected Sub fp_fillChartFilters()
        Try
            'to fill department 
            Dim sql As String = ""
            ' DISTINCT with LEN>0 drops repeated and empty department names. Text and value are
            ' both the department name.
            sql = "SELECT DISTINCT Department From Project where LEN(department)>0 ;"
            chkDepartment.DataSource = gf_GetDataTable(Session("cnGlobal"), sql, 0, 4, Session("MaximumRecords"), True)
            chkDepartment.DataTextField = "Department"
            chkDepartment.DataValueField = "Department"
            chkDepartment.DataBind()
            For Each itemDepartment As ListItem In chkDepartment.Items
                itemDepartment.Attributes.Add("ID", itemDepartment.Value)
            Next
            ''to fill Empoyee
            sql = "SELECT clc_user_name ,user_id From user_table where  is_active='1' and (is_deleted is null or is_deleted=0) ORDER BY clc_user_name;"
            ' Text is the user's display name and value is user_id, ordered by name.
            chkPrincipal.DataSource = gf_GetDataTable(Session("cnGlobal"), sql, 0, 4, Session("MaximumRecords"), True)
            chkPrincipal.DataTextField = "clc_user_name"
            chkPrincipal.DataValueField = "user_id"
            chkPrincipal.DataBind()
            For Each itemPrincipal As ListItem In chkPrincipal.Items
                itemPrincipal.Attributes.Add("ID", itemPrincipal.Value)
            Next
            ''to fill Empoyee
            sql = "SELECT clc_user_name ,user_id From user_table where  is_active='1' and (is_deleted is null or is_deleted=0) and principal_flag=1 ORDER BY clc_user_name;"
            ' The same user query limited to principal_flag=1. This list feeds the principal
            ' filter in the performance grid SQL.
            chkPrincipalPP.DataSource = gf_GetDataTable(Session("cnGlobal"), sql, 0, 4, Session("MaximumRecords"), True)
            chkPrincipalPP.DataTextField = "clc_user_name"
            chkPrincipalPP.DataValueField = "user_id"
            chkPrincipalPP.DataBind()
            For Each itemPrincipalPP As ListItem In chkPrincipalPP.Items
                itemPrincipalPP.Attributes.Add("ID", itemPrincipalPP.Value)
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Static page method that client script calls to mark a to-do done. args is a comma list:
    ''' event id, project number, project name, project id GUID. The to-do row handler passes cells
    ''' 0, 1, 2 and 4 of its row to CompleteToDo. A comma inside a project name shifts the later
    ''' fields, Guid.Parse throws on a malformed project id, and the SaveRecord result is not used.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Sub fp_CompleteTask(ByVal args As String)
        Dim evt As clsEvents = New clsEvents()

        Dim port() As String = args.Split(",")

        ' flag_progress_done 1, together with the event type GUID that fp_GetToDoLists filters on,
        ' means the saved event no longer meets that query's open-item test. It drops off the
        ' to-do grid on the next load.
        evt.flag_progress_done = 1
        evt.clc_eventstatus = "Done"
        evt.ProjectNumber = port(1)
        evt.ProjectName = port(2)
        evt.ProjectID = Guid.Parse(port(3))
        evt.Event_Type_ID = Guid.Parse("00000002-0000-0000-0000-000000000000")
        ' The trimmed first field is passed as the record key, with an empty string as the second
        ' argument.
        Dim tst As Boolean = evt.SaveRecord(port(0).Trim(), "")
    End Sub
    ''' <summary>
    ''' Applies one visual theme to a chart: bright pastel palette, white top-to-bottom gradient,
    ''' dark blue border and a 3D first chart area with translucent fills. Only ChartAreas(0) is
    ''' styled. On a chart with no areas the With line throws, and the Try leaves the chart-level
    ''' settings already applied.
    ''' </summary>
    Public Sub ApplyChartStyle(ByRef sender As Chart)
        Try
            sender.Palette = DataVisualization.Charting.ChartColorPalette.BrightPastel
            sender.BackSecondaryColor = Color.White
            sender.BackGradientStyle = DataVisualization.Charting.GradientStyle.TopBottom
            sender.BorderlineWidth = 2
            Dim chart_Border_color As Color
            chart_Border_color = Color.FromArgb(26, 59, 105)
            sender.BorderlineColor = chart_Border_color
            With sender.ChartAreas(0)
                ' Alpha 64 of 255 makes these fills and borders about a quarter opaque, so the
                ' chart background shows through.
                .BackColor = Color.FromArgb(64, 165, 191, 228)
                .BorderColor = Color.FromArgb(64, 64, 64, 64)

                .BorderDashStyle = ChartDashStyle.Solid
                .BackSecondaryColor = Color.White
                .ShadowColor = Color.Transparent
                .BackGradientStyle = DataVisualization.Charting.GradientStyle.TopBottom
                .Area3DStyle.Rotation = 10
                .Area3DStyle.Perspective = 10
                .Area3DStyle.Inclination = 15
                ' With IsRightAngleAxes False the area is drawn in true perspective, so the
                ' Perspective value takes effect.
                .Area3DStyle.IsRightAngleAxes = False
                .Area3DStyle.WallWidth = 0
                .Area3DStyle.IsClustered = False
                .Area3DStyle.Enable3D = True

                .AxisY.LineColor = Color.FromArgb(64, 64, 64, 64)
                ' X grid lines are transparent and Y grid lines are dashed, so only horizontal
                ' guide lines are visible.
                .AxisX.MajorGrid.LineColor = Color.Transparent

                .AxisY.MajorGrid.LineColor = Color.FromArgb(64, 64, 64, 255)
                .AxisY.MajorGrid.LineDashStyle = ChartDashStyle.Dash
            End With

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Loads the current user's time and expense slips for one day into the grid and the hours and
    ''' expense totals. With isTextChange False the day comes from the saved DASH_TEDate setting, or
    ''' the client date when none is saved. With True it comes from the text the user typed. orderBy
    ''' is appended unchanged after ORDER BY.
    ''' </summary>
    Private Function fp_GetTimeExpenseSlips(Optional ByVal isTextChange As Boolean = False, Optional ByVal orderBy As String = "time_expense_id ASC")
        Dim dt_dashBoardDate As String = gf_GetSettings(Session("gs_user_id"), "DASH_TEDate", "", "String")
        Dim TEDate As Date

        Dim dt As New DataTable
        If Not isTextChange Then
            If dt_dashBoardDate = "" Then
                txt_TEDate.Text = Session("ClientDate").Date
                TEDate = CDate(FormatDateTime(Session("ClientDate").Date, DateFormat.ShortDate))
            Else
                txt_TEDate.Text = dt_dashBoardDate
                TEDate = CDate(FormatDateTime(dt_dashBoardDate, DateFormat.ShortDate))
            End If
        Else
            ' If the typed text is not a date, TEDate keeps the default Date value and the query
            ' runs for that day.
            If IsDate(txt_TEDate.Text.Trim()) Then
                TEDate = CDate(FormatDateTime(txt_TEDate.Text, DateFormat.ShortDate))
            End If
        End If
        ' The box is rewritten in a display form with weekday, month name, day and year. The month
        ' comes first when AODateFormat is MM/DD/YYYY and the day comes first otherwise. This
        ' display text is what the next text change has to parse back.
        If IsDate(txt_TEDate.Text.Trim()) Then
            If AODateFormat.Value = "MM/DD/YYYY" Then
                txt_TEDate.Text = String.Format("{0:ddd, MMM dd,yyyy}", CDate(txt_TEDate.Text))
            Else
                txt_TEDate.Text = String.Format("{0:ddd, dd MMM,yyyy}", CDate(txt_TEDate.Text))
            End If
        End If

        Dim sql As String
        Try

            ' Rows with slip_type_id 2 get NULL hours and rows with slip_type_id 1 get a NULL
            ' total, so each SUM below counts only rows of the other types. The day is compared
            ' through its string form in the SQL text.
            sql = "SELECT TE.time_expense_id, P.project_number,P.project_name,(CASE WHEN TE.slip_type_id=2 THEN " & _
                    " NULL" & _
                    " ELSE " & _
                    " TE.hours" & _
                    " END) as hours," & _
                    "(CASE WHEN TE.slip_type_id=1 THEN " & _
                    " NULL" & _
                    " ELSE " & _
                    " TE.total" & _
                    " END) AS total_with_tax" & _
                    " FROM time_expense TE" & _
                    " INNER JOIN Project P ON P.project_id=TE.project_id" & _
                  " WHERE TE.ol_client_id =" & HttpContext.Current.Session("gs_ol_client") & " AND " & _
                  "TE.user_id= '" & HttpContext.Current.Session("gs_user_id").ToString() & "'" & _
                  " AND TE.slip_date='" & TEDate & "' "
            ' The unordered SQL is kept in session with the id column aliased ID. The shared
            ' sortGrid method appends its own ORDER BY to it, which is why ORDER BY is added here
            ' only after the copy is stored.
            Session("grid_TimeAndExpense_Dashboard_SQL") = sql.Replace("SELECT TE.time_expense_id", "SELECT TE.time_expense_id as ID")
            sql = sql & " ORDER BY " & orderBy
            dt = TypeHelper.gf_GetDataTable(sql)
            ' The source is cleared first. If the query returns Nothing the grid is not rebound
            ' and keeps its previous rows.
            grid_TimeAndExpense_Dashboard.DataSource = Nothing
            If Not dt Is Nothing Then
                grid_TimeAndExpense_Dashboard.DataSource = dt
                grid_TimeAndExpense_Dashboard.DataBind()
                If dt.Rows.Count > 0 Then
                    ' Compute's SUM skips NULLs. When every hours value is NULL it returns DBNull,
                    ' which & "" turns into "" and Val turns into 0. For example, hours 1.5, NULL
                    ' and 2.25 give 3.75.
                    lblTotalHrs.Text = FormatNumber(Val(dt.Compute("SUM(hours)", "") & ""), 2)
                    lblTotalExp.Text = AOCulture.gf_ApplyCurrencyFormat(dt.Compute("SUM(total_with_tax)", ""), 2)
                    ' With no rows the totals labels are not written at all, which is why
                    ' txt_TEDate_TextChanged zeroes them before reloading.
                    divInfoTE.Style.Add("display", "none") ' hide info
                Else
                    divInfoTE.Style.Add("display", "block")
                End If
            End If

            ' Each load appends grid:order to the hidden field. Nothing in this page clears it, so
            ' entries accumulate as the field is posted back.
            hndGrdSortExp.Value = hndGrdSortExp.Value & ",grid_TimeAndExpense_Dashboard:" & orderBy
        Catch ex As Exception
            ' Unlike the other loaders, this one shows its errors to the user in a dialog.
            Alert.ShowDialog(ex.Message, "alertDialog")
        End Try
    End Function

    ''' <summary>
    ''' Loads open to-do events where the user is an attendee and the event date is on or before the
    ''' to-do date plus the user's look-ahead days. There is no lower bound, so overdue items stay
    ''' listed. With isTextChange False the box is first reset to the client date.
    ''' </summary>
    Private Function fp_GetToDoLists(Optional ByVal isTextChange As Boolean = False, Optional ByVal orderBy As String = "E.event_id ASC")
        Dim dt As New DataTable
        If Not isTextChange Then
            txt_TodoDate.Text = FormatDateTime(Session("ClientDate").Date, DateFormat.ShortDate)
        End If
        Try
            Dim lookAheadDay As String = gf_ExecuteQueryScalar("SELECT todo_look_ahead From [user_table] WHERE user_id='" & Session("gs_user_id").ToString() & "'", Session("cnGlobal"))
            If lookAheadDay = "" Then
                lookAheadDay = 7
            End If
            ' CDate reads the box in the current culture, then gf_ConvertToSystemDate converts the
            ' result before only its date part goes into the SQL.
            Dim userShowTilldate As DateTime = AOCulture.gf_ConvertToSystemDate(CDate(txt_TodoDate.Text).AddDays(lookAheadDay))

            f_sql = "SELECT DISTINCT(E.event_id), p.project_number, p.project_name, E.name,E.project_id FROM event E " & _
            "INNER JOIN event_attendee EA ON E.event_id = EA.event_id LEFT OUTER JOIN project p ON E.project_id = p.project_id " & _
            "WHERE E.ol_client_id = " & Session("gs_ol_client") & " AND EA.user_id = '" & Session("gs_user_id").ToString() & "' AND " & _
            "E.event_type_id = '00000002-0000-0000-0000-000000000000' AND  " & _
            " (E.flag_progress_done = 0 OR (E.flag_progress_done IS NULL OR E.flag_progress_done = 0)) AND " & _
            "E.event_date <= '" & userShowTilldate.Date & "'"


            ' The search text leaves out the leading S so it matches inside SELECT. The copy
            ' stored for sortGrid has the event id aliased ID.
            Session("grid_ToDo_Dashboard_SQL") = f_sql.Replace("ELECT DISTINCT(E.event_id)", "ELECT DISTINCT(E.event_id) as ID")
            f_sql = f_sql & "  ORDER BY  " & orderBy
            grid_ToDo_Dashboard.DataSource = Nothing
            dt = gf_GetDataTable(Session("cnGlobal"), f_sql, grid_ToDo_Dashboard.PageIndex, 4, Session("MaximumRecords"), True)
            grid_ToDo_Dashboard.DataSource = dt
            grid_ToDo_Dashboard.DataBind()
            ' The count is taken from the grid's rendered rows, not from dt.
            lblTotalsToDoDisplay.Text = grid_ToDo_Dashboard.Rows.Count & " To Do(s)"
            If dt.Rows.Count > 0 Then
                divInfoToDo.Style.Add("display", "none")
            Else
                divInfoToDo.Style.Add("display", "block")
            End If

            hndGrdSortExp.Value = hndGrdSortExp.Value & ",grid_ToDo_Dashboard:" & orderBy
        Catch ex As Exception
        Finally
            dt = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads appointments and milestones for one day. It picks events of the two type GUIDs below
    ''' whose start date, time removed, equals the chosen day, where the user attends directly or
    ''' through the contact linked to the user. Day selection follows the same rules as
    ''' fp_GetTimeExpenseSlips, using DASH_MilestoneDate and txt_AandM.
    ''' </summary>
    Private Function fp_GetAppointmentsAndMilestones(Optional ByVal isTextChange As Boolean = False, Optional ByVal orderBy As String = "E.start_datetime ASC")
        Dim dt_dashBoardDate As String = gf_GetSettings(Session("gs_user_id"), "DASH_MilestoneDate", "", "String")
        Dim dtEventCalDate As Date
        Dim dt As New DataTable
        Dim myContactID As String
        If Not isTextChange Then
            If dt_dashBoardDate = "" Then
                txt_AandM.Text = Session("ClientDate").Date
                dtEventCalDate = CDate(FormatDateTime(Session("ClientDate").Date, DateFormat.ShortDate))
            Else
                txt_AandM.Text = dt_dashBoardDate
                dtEventCalDate = CDate(FormatDateTime(dt_dashBoardDate, DateFormat.ShortDate))
            End If
        Else
            If IsDate(txt_AandM.Text.Trim()) Then
                dtEventCalDate = CDate(FormatDateTime(txt_AandM.Text, DateFormat.ShortDate))
            End If
        End If
        'formatting the date in the datepicker according to control panel setting
        If IsDate(txt_AandM.Text.Trim()) Then
            If AODateFormat.Value = "MM/DD/YYYY" Then
                txt_AandM.Text = String.Format("{0:ddd, MMM dd,yyyy}", CDate(txt_AandM.Text))
            Else
                txt_AandM.Text = String.Format("{0:ddd, dd MMM,yyyy}", CDate(txt_AandM.Text))
            End If
        End If
        Try
            ' & "" turns a missing contact into an empty string, so the concatenation below never
            ' meets Nothing.
            myContactID = gf_ExecuteQueryScalar("SELECT Contact_ID FROM Contact WHERE User_id='" & Session("gs_user_id").ToString() & "'", Session("cnGlobal")) & ""

            f_sql = "SELECT DISTINCT(E.event_id), E.start_datetime, p.project_number, p.project_name, E.name FROM [event] E " & _
                    "INNER JOIN event_attendee EA  ON E.event_id = EA.event_id"
            f_sql = f_sql & " LEFT OUTER JOIN project p ON E.project_id = p.project_id" & _
                            " WHERE "
            '--- Don't show Construction Meetings for Inactive Projects
            f_sql = f_sql & " (case when event_type_id='00000001-0000-0000-0000-000000000000' and upper(p.status)<>'ACTIVE' then 0 else 1 end)=1 and "
            ' The preceding CASE drops events of type 00000001 whose project status is not ACTIVE.
            ' When the event has no project, p.status is NULL, the <> test is not true, the CASE
            ' yields 1 and the event is kept.
            f_sql = f_sql & " E.ol_client_id = " & Session("gs_ol_client") & " AND (EA.Contact_ID='" & myContactID & "' OR EA.user_id  = '" & Session("gs_user_id").ToString() & "')"
            f_sql = f_sql & " AND ((E.event_type_id = " & _
                    "'00000003-0000-0000-0000-000000000000' OR E.event_type_id = '00000001-0000-0000-0000-000000000000') " & _
                    " AND ( DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) = '" & dtEventCalDate & "')) "
            ' DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) truncates the start to midnight, so an
            ' event at any time on the chosen day matches the date-only value.
            Session("grid_Appointments_Dashboard_SQL") = f_sql.Replace("SELECT DISTINCT(E.event_id)", "SELECT DISTINCT(E.event_id) as ID")
            f_sql = f_sql & " ORDER BY " & orderBy
            grid_Appointments_Dashboard.DataSource = Nothing
            dt = gf_GetDataTable2(Session("cnGlobal"), f_sql)
            grid_Appointments_Dashboard.DataSource = dt
            grid_Appointments_Dashboard.DataBind()
            ' Counts the grid's rendered rows, in the same way as the to-do label.
            lblTotalEventsDisplay.Text = grid_Appointments_Dashboard.Rows.Count & " Events"
            If dt.Rows.Count > 0 Then
                divInfoAppointments.Style.Add("display", "none") ' hide info
            Else
                divInfoAppointments.Style.Add("display", "block")
            End If
            hndGrdSortExp.Value = hndGrdSortExp.Value & ",grid_Appointments_Dashboard:" & orderBy
        Catch ex As Exception
        Finally
            dt = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists contacts linked to the user through user_contact. DISTINCT removes repeats when a
    ''' contact is linked more than once.
    ''' </summary>
    Private Sub fp_GetContacts(Optional ByVal orderBy As String = "contact_name ASC")
        Dim dt As New DataTable
        Try
            f_sql = "SELECT DISTINCT contact.contact_id," & _
                    " contact.contact_name," & _
                    "contact.company_name" & _
                    " FROM contact" & _
                    " INNER JOIN user_contact ON contact.contact_id= user_contact.contact_id" & _
                    " WHERE " & _
                    " user_contact.user_id='" & Session("gs_user_id") & "'"
            HttpContext.Current.Session("grid_Contacts_SQL") = f_sql.Replace("SELECT DISTINCT contact.contact_id", "SELECT DISTINCT contact.contact_id as ID")
            f_sql = f_sql & " ORDER BY " & orderBy
            grid_Contacts.DataSource = Nothing
            dt = gf_GetDataTable(Session("cnGlobal"), f_sql, grid_Contacts.PageIndex, 4, Session("MaximumRecords"), True)
            grid_Contacts.DataSource = dt
            grid_Contacts.DataBind()
            If dt.Rows.Count > 0 Then
                divInfoContacts.Style.Add("display", "none") ' hide info
            Else
                divInfoContacts.Style.Add("display", "block")
            End If
            hndGrdSortExp.Value = hndGrdSortExp.Value & ",grid_Contacts:" & orderBy
        Catch ex As Exception
        Finally
            dt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Lists active projects where the user is an active member. The member row must have
    ''' ol_client_id 1, a fixed value rather than the session client id used by other loaders. The
    ''' type description comes through a LEFT JOIN, so projects without a type still appear.
    ''' </summary>
    Private Sub fp_GetProjects(Optional ByVal orderBy As String = "P.project_number ASC")
        Dim dt As New DataTable
        Try
            f_sql = "SELECT P.project_id,P.project_number, P.project_name,v.description" & _
                  " FROM Project P" & _
                  " LEFT JOIN value_lists_values V on P.project_type_id=V.vl_values_id" & _
                  " INNER JOIN project_member PM ON PM.project_id = P.project_id" & _
                  " WHERE " & _
                  vbTab & "PM.user_id = '" & Session("gs_user_id") & "' AND " & _
                  "PM.ol_client_id = 1 AND " & _
                  "PM.flag_active =1 AND " & _
                  "P.status = 'Active'"

            Session("grid_Projects_SQL") = f_sql.Replace("SELECT P.project_id", "SELECT P.project_id as ID")
            ' The SQL text ends with the closing quote of 'Active', and ORDER BY follows it with
            ' no space in between.
            f_sql = f_sql & "order By " & orderBy
            grid_Projects.DataSource = Nothing
            dt = gf_GetDataTable(Session("cnGlobal"), f_sql, grid_Projects.PageIndex, 4, Session("MaximumRecords"), True)
            grid_Projects.DataSource = dt
            grid_Projects.DataBind()
            hndGrdSortExp.Value = hndGrdSortExp.Value & ",grid_Projects:" & orderBy
            If dt.Rows.Count > 0 Then
                divInfoProjects.Style.Add("display", "none") ' hide info
            Else
                divInfoProjects.Style.Add("display", "block")
            End If
        Catch ex As Exception
        Finally
            dt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds the project performance grid only under the ENTERPRISE flavor and only for users with
    ''' the general quick-view right. Without the right, the checkbox is unchecked and blocked on
    ''' the client. The SQL carries two placeholder tokens, WHERECLAUSE and INNERJOIN, which the
    ''' filter steps replace before getData turns them into WHERE and a blank.
    ''' </summary>
    Private Sub fp_GetProjectsPerformance(Optional ByVal orderBy As String = "iProfitCash")

        If Not TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "ENTERPRISE" Then
            Exit Sub
        End If
        Dim secValue As Boolean
        secValue = Security.gf_GetOneSecurity(Security.SecModules.Projects, "access_general_quickview")
        If Not secValue Then
            ' The onclick returns false, so the box cannot be toggled in the browser.
            chkProjectsPerformance.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Access General Tab / Quick View','Project'); return false;")
            chkProjectsPerformance.Checked = False
            Exit Sub
        End If
        Dim dtp As New DataTable
        Try
            ' For each active billable project, ld_taxamount sums both invoice tax amounts.
            ' iTotalCost is cost_rate times hours over slips not marked INCOMPLETE. iNetAmountCash
            ' is payments and overpayments plus qualifying retainers minus refunds. Profit is cash
            ' - cost - tax, and the percentage is 1 - cost/(cash - tax), or 0 when cash is 0.
            ' Example: cash 10000, tax 500 and cost 6000 give profit 3500 and 1 - 6000/9500, about
            ' 0.37.
            f_sql = "Select  * from ( " & _
                        " select p.project_id,  p.project_name," & _
                        "isnull(a.ld_taxamount,0) as ld_taxamount," & _
                        "isnull(b.iTotalCost,0)as iTotalCost," & _
                        "isnull(c.iNetAmountCash,0) as iNetAmountCash ," & _
                        "(isnull(c.iNetAmountCash,0)-isnull(b.iTotalCost,0)-isnull(a.ld_taxamount,0))as iProfitCash , " & _
                        "(((case when isnull(c.iNetAmountCash,0)=0 then 1 else isnull(b.iTotalCost,0) / ( isnull(c.iNetAmountCash,0) - isnull(a.ld_taxamount,0))  end)-1)*-1) as iPctProfitCash" & _
                        " from project p " & _
                        "            Left Join" & _
                        " (SELECT project_id as projectID," & _
                         " SUM(ISNULL(tax_amount1, 0))+" & _
                         " SUM(ISNULL(tax_amount2, 0)) As ld_taxamount" & _
                            " from invoice " & _
                            " group by project_id) " & _
                         " a  on p.project_id=a.projectID" & _
                        "             Left Join " & _
                        " (SELECT project_id as projectID," & _
                        " SUM(ISNULL(ISNULL(cost_rate, 0) * ISNULL(hours, 0), 0)) as iTotalCost" & _
                         " from time_expense where upper(completion_image) not like '%INCOMPLETE%'" & _
                        " group by project_id ) b on p.project_id=b.projectID" & _
                        "            Left Join" & _
                        " (SELECT T.project_id as projectID," & _
                                 "SUM (ROUND( CASE" & _
                            " WHEN T.trans_type = 'Payment' THEN T.amount" & _
                            " WHEN T.trans_type = 'Overpayment' THEN T.amount" & _
                            " WHEN T.trans_type = 'Refund' THEN T.amount * -1" & _
                            " WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1 " & _
                            " AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0)" & _
                            " THEN T.amount ELSE NULL END ,2)) AS iNetAmountCash" & _
                          " FROM  [transaction_items] T LEFT JOIN [transaction_table] t1" & _
                          " ON t.trans_id = t1.trans_id" & _
                         " WHERE   T.ol_client_id = 1" & _
                         " group by t.project_id ) c on p.project_id=c.projectID" & _
                        " INNERJOIN WHERECLAUSE P.status = 'Active'" & _
                        " AND ISNULL(flag_billable,0) = 1) t "

            ' if user refresh or open first time dont get users here to add 
            If Not Request.Item(postEventSourceID) Is Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters") Then
            ElseIf Not CBool(ViewState("DashBoard_HasFiltersSaved")) Then
                ' Filters apply when this postback came from btnSaveFilters or when the view state
                ' flag DashBoard_HasFiltersSaved is true. Otherwise the jump skips every filter,
                ' and getData strips the tokens to give the unfiltered list.
                GoTo getData
            End If
            ' get user list
            If Not chkPrincipalPP.SelectedItem Is Nothing Then
                ' Selected principal values are single-quoted with embedded quotes doubled, so
                ' values u1 and u2 give 'u1','u2'.
                Dim userNames As String = ""
                For Each principalEmp In chkPrincipalPP.Items
                    If principalEmp.Selected Then
                        If userNames = "" Then
                            userNames += "'" & principalEmp.Value.Replace("'", "''") & "'"
                        Else
                            userNames += ",'" & principalEmp.Value.Replace("'", "''") & "'"
                        End If
                    End If
                Next principalEmp

                ' The replacement keeps WHERECLAUSE at its front, so the department step can
                ' insert another condition ahead of it. With both filters the text reads
                ' WHERECLAUSE P.department IN(...) AND P.principle_id IN(...) AND P.status ...
                ' until getData turns the token into WHERE.
                f_sql = f_sql.Replace("WHERECLAUSE", " WHERECLAUSE P.principle_id " & _
                    " IN(" & userNames & " ) AND")
            End If
            'get deparments
            If Not chkDepartment.SelectedItem Is Nothing Then
                Dim departmentName As String = ""
                For Each itemDepartment In chkDepartment.Items
                    If itemDepartment.Selected Then
                        If departmentName = "" Then
                            departmentName += "'" & itemDepartment.text.Replace("'", "''") & "'"
                        Else
                            departmentName += ",'" & itemDepartment.text.Replace("'", "''") & "'"
                        End If
                    End If
                Next itemDepartment
                ' Departments are matched by item text. fp_fillChartFilters binds text and value
                ' to the same column, so both hold the name.
                f_sql = f_sql.Replace("WHERECLAUSE", " WHERECLAUSE P.department " & _
                      " IN(" & departmentName & " ) AND")
            End If
            'get active projects
            If chkActiveProjects.Checked Then
                ' When checked, this limits rows to projects where the current user has a
                ' project_member row, by swapping the INNERJOIN token for a real join.
                f_sql = f_sql.Replace("INNERJOIN", " INNER JOIN " & _
                               "PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID ")
            End If

getData:
            ' Reached in sequence and through the GoTo alike. Any token still present becomes
            ' WHERE or a blank.
            f_sql = f_sql.Replace("WHERECLAUSE", "WHERE")
            f_sql = f_sql.Replace("INNERJOIN", " ")

            ' The copy for sortGrid swaps the outer select for project_id aliased ID. The search
            ' text must match the two spaces in the query exactly.
            Session("grid_project_performance_SQL") = f_sql.Replace("Select  * from", "Select  project_id as ID from")
            f_sql = f_sql & "order By " & orderBy
            grid_project_performance.DataSource = Nothing
            dtp = gf_GetDataTable(Session("cnGlobal"), f_sql, grid_project_performance.PageIndex, 4, Session("MaximumRecords"), True)
            grid_project_performance.DataSource = dtp
            grid_project_performance.DataBind()
            hndGrdSortExp.Value = hndGrdSortExp.Value & ",grid_project_performance:" & orderBy
            If dtp.Rows.Count > 0 Then
                ' This toggles divInfoProjects, the same block fp_GetProjects uses, so whichever
                ' loader runs last decides its visibility. In fp_BuildDashboard that is this one.
                divInfoProjects.Style.Add("display", "none") ' hide info
            Else
                divInfoProjects.Style.Add("display", "block")
            End If
        Catch ex As Exception
        Finally
            dtp = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Cell 0 holds the slip id used for the edit link on cell 1. The project name in cell 2 keeps
    ''' its full text as tooltip before being cut to 26 characters.
    ''' </summary>
    Private Sub grid_TimeAndExpense_Dashboard_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_TimeAndExpense_Dashboard.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TeDetail&id=" & e.Row.Cells(0).Text & "' ")
            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Edit Slip Details"
            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 26, True)
            ' NULL hours render blank, so only numeric text is formatted to two decimals.
            If IsNumeric(e.Row.Cells(3).Text) Then
                e.Row.Cells(3).Text = FormatNumber(e.Row.Cells(3).Text, 2)
            End If
            Dim linestal As String = e.Row.Cells(4).Text
            ' A NULL total renders as &nbsp;. Stripping it leaves blank cells alone, so only real
            ' amounts get currency format.
            linestal = linestal.Replace("&nbsp;", "")
            If Not linestal = "" Then
                e.Row.Cells(4).Text = AOCulture.gf_ApplyCurrencyFormat(FormatNumber(linestal, 2), 2)
            End If
        End If
    End Sub

    Private Sub grid_ToDo_Dashboard_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_ToDo_Dashboard.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The status checkbox calls CompleteToDo with cells 0, 1, 2 and 4, which
            ' fp_CompleteTask later reads as a comma list. This is wired before cell 2 is
            ' truncated, so the call carries the full text.
            CType(e.Row.FindControl("chk_Status"), CheckBox).Attributes.Add("onclick", "javascript: return CompleteToDo(this,'" + e.Row.Cells(0).Text + "','" + e.Row.Cells(1).Text + "','" + e.Row.Cells(2).Text + "','" + e.Row.Cells(4).Text + "');")
            e.Row.Cells(2).Attributes.Add("onclick", "javascript:window.location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & e.Row.Cells(0).Text & "&page=Calendar' ")
            e.Row.Cells(2).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(2).ToolTip = "Edit To Do's"
            ' Cell 2's tooltip is fixed text, so its full value is not kept once it is cut to 25
            ' characters. Cell 3 keeps its full text as tooltip.
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 25, True)
            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 30, True)
        End If
    End Sub

    Private Sub grid_Appointments_Dashboard_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_Appointments_Dashboard.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Links cell 2 to the event detail page by the event id in cell 0. Cells 2 to 4 are
            ' each shortened, and cells 3 and 4 keep their full text as tooltip.
            e.Row.Cells(2).Attributes.Add("onclick", "javascript:window.location.href='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & e.Row.Cells(0).Text & "&page=Calendar '")
            e.Row.Cells(2).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(2).ToolTip = "Edit Appointments / Milestones "
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 22, True)
            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 20, True)
            e.Row.Cells(4).ToolTip = e.Row.Cells(4).Text
            e.Row.Cells(4).Text = TypeHelper.TruncateString(e.Row.Cells(4).Text, 21, True)
        End If
    End Sub

    Private Sub grid_Contacts_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_Contacts.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Links the contact name to the edit page by the contact id in cell 0. Both name and
            ' company are shortened, and the company keeps its full text as tooltip.
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & e.Row.Cells(0).Text & "' ")
            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Edit Contact"
            e.Row.Cells(1).Text = TypeHelper.TruncateString(e.Row.Cells(1).Text, 27, True)
            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 34, True)

        End If
    End Sub
    Private Sub grid_Projects_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_Projects.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Number and name both link to the project detail page, with the id from cell 0 and
            ' the number and name in the query string.
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../Project/ProjectDetailView.aspx?pid=" & e.Row.Cells(0).Text &
                                          "&pnum= " & e.Row.Cells(1).Text &
                                          "&pname= " & e.Row.Cells(2).Text &
                                          "&page=Project'")
            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Edit Project"
            e.Row.Cells(1).Text = TypeHelper.TruncateString(e.Row.Cells(1).Text, 15, True)
            ' Cell 1 was already shortened above, so this second link carries the truncated
            ' project number while the first link carried the full one.
            e.Row.Cells(2).Attributes.Add("onclick", "javascript:window.location.href='../Project/ProjectDetailView.aspx?pid=" & e.Row.Cells(0).Text &
                                          "&pnum= " & e.Row.Cells(1).Text &
                                          "&pname= " & e.Row.Cells(2).Text &
                                          "&page=Project'")
            e.Row.Cells(2).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 28, True)
            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 12, True)
        End If
    End Sub

    ''' <summary>
    ''' Zeroes the totals first because the loader writes them only when rows come back. An
    ''' unparsable entry is replaced with the client date. The date is saved as DASH_TEDate so the
    ''' next first load reuses it, and the grid reloads with the default sort order rather than the
    ''' saved one.
    ''' </summary>
    Private Sub txt_TEDate_TextChanged(sender As Object, e As EventArgs) Handles txt_TEDate.TextChanged
        Try
            lblTotalExp.Text = 0
            lblTotalHrs.Text = 0
            If Not IsDate(txt_TEDate.Text) Then
                txt_TEDate.Text = Session("ClientDate").Date.ToString()
            End If


            gf_WriteSettings(Session("gs_user_id").ToString(), "DASH_TEDate", FormatDateTime(txt_TEDate.Text, DateFormat.ShortDate))
            fp_GetTimeExpenseSlips(True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the to-do list for the typed date. Unlike the other two date boxes, this date is not
    ''' saved.
    ''' </summary>
    Private Sub txt_TodoDate_TextChanged(sender As Object, e As EventArgs) Handles txt_TodoDate.TextChanged
        fp_GetToDoLists(True)
    End Sub

    Private Sub txt_AandM_TextChanged(sender As Object, e As EventArgs) Handles txt_AandM.TextChanged
        Try

            ' An unparsable entry falls back to the client date before being saved as
            ' DASH_MilestoneDate and reloaded. Errors are swallowed.
            If Not IsDate(txt_AandM.Text) Then
                txt_AandM.Text = Session("ClientDate").Date.ToString()
            End If

            gf_WriteSettings(Session("gs_user_id").ToString(), "DASH_MilestoneDate", FormatDateTime(txt_AandM.Text, DateFormat.ShortDate))
            fp_GetAppointmentsAndMilestones(True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves the chart filter choice for the chart in hdn_charId as a ChartFilters record for this
    ''' user, then refills the filter lists. Dates are stored only when a range other than -None- is
    ''' picked. Employee and department values are plain comma lists without quotes, such as u1,u2.
    ''' </summary>
    Private Sub btnSaveFilters_Click(sender As Object, e As EventArgs) Handles btnSaveFilters.Click
        Dim cf As ChartFilters
        Try
            cf = New ChartFilters
            cf.chart_filter_id = System.Guid.NewGuid
            cf.user_id = System.Guid.Parse(Session("gs_user_id").ToString)
            ' Guid.Parse throws on an empty or malformed hidden value, and the Catch then shows
            ' the message with nothing saved.
            cf.chart_id = System.Guid.Parse(hdn_charId.Value.ToString)
            If ChartsDateRange.FromDate.ToString() <> "" AndAlso ChartsDateRange.ddRange <> "-None-" Then
                cf.datefrom = gf_ConvertToSystemDate(ChartsDateRange.FromDate)
            Else
                cf.datefrom = Nothing
            End If
            If ChartsDateRange.ToDate.ToString() <> "" AndAlso ChartsDateRange.ddRange <> "-None-" Then
                cf.dateto = gf_ConvertToSystemDate(ChartsDateRange.ToDate)
            Else
                cf.dateto = Nothing
            End If
            cf.filterRange = ChartsDateRange.ddRange

            Dim empPrincipal As String = ""
            ' For this one chart id the principals come from chkPrincipalPP; for every other chart
            ' they come from chkPrincipal.
            If hdn_charId.Value.ToString.ToUpper = "00000000-0000-0000-0000-000000000000" Then
                For arrV = 0 To chkPrincipalPP.Items.Count - 1
                    If chkPrincipalPP.Items(arrV).Selected = True Then
                        If empPrincipal = "" Then
                            empPrincipal = chkPrincipalPP.Items(arrV).Value.ToString
                        Else
                            empPrincipal = empPrincipal & "," & chkPrincipalPP.Items(arrV).Value.ToString
                        End If
                    End If
                Next
            Else
                For arrV = 0 To chkPrincipal.Items.Count - 1
                    If chkPrincipal.Items(arrV).Selected = True Then
                        If empPrincipal = "" Then
                            empPrincipal = chkPrincipal.Items(arrV).Value.ToString
                        Else
                            empPrincipal = empPrincipal & "," & chkPrincipal.Items(arrV).Value.ToString
                        End If
                    End If
                Next
            End If
            If empPrincipal <> "" Then
                cf.employee = empPrincipal
            Else
                cf.employee = ""
            End If

            cf.formName = "Dashboard"
            Dim strDepartment As String = ""

            For arrV = 0 To chkDepartment.Items.Count - 1
                If chkDepartment.Items(arrV).Selected = True Then

                    If strDepartment = "" Then
                        strDepartment = chkDepartment.Items(arrV).Value.ToString
                    Else
                        strDepartment = strDepartment & "," & chkDepartment.Items(arrV).Value.ToString
                    End If


                End If
            Next
            If strDepartment <> "" Then
                cf.departments = strDepartment
            Else
                cf.departments = ""
            End If
            If chkExcludeCM.Checked Then
                cf.flagExcludeCurMonth = 1
            Else
                cf.flagExcludeCurMonth = 0
            End If
            If chkActiveProjects.Checked Then
                cf.flagActiveProjects = 1
            Else
                cf.flagActiveProjects = 0
            End If
            ' SelectedItem is Nothing when no option is picked. That throws, and the Catch shows
            ' the message instead of saving.
            cf.reimbStatus = Integer.Parse(rdlReimbursable.SelectedItem.Value.ToString)
            cf.chargeStatus = Integer.Parse(rdlCharge.SelectedItem.Value.ToString)
            cf.ol_client_id = Session("gs_ol_client")
            cf.saveChartFilters(Session("gs_user_id").ToString, hdn_charId.Value.ToString)

        Catch ex As Exception
            Alert.ShowDialog(ex.Message, "alertDialog")
        Finally
            cf = Nothing
        End Try
        ' Runs after the save, outside the Try, and rebinds all three lists from the database,
        ' which replaces the posted selections on the server. The performance grid was already
        ' rebuilt from those selections during Load.
        fp_fillChartFilters()

    End Sub

    ''' <summary>
    ''' Copies the saved DashboardState setting, trimmed, into the given hidden field for client
    ''' script. An error leaves the field unchanged.
    ''' </summary>
    Private Function fp_GetDashboardState(ByRef hdnState As HiddenField) As String
        Dim dt As New DataTable
        Try
            Dim dashboardState As String = gf_GetSettings(Session("gs_user_id"), "DashboardState", "", "String")
            hdnState.Value = dashboardState.Trim()
        Catch ex As Exception
        Finally
            dt = Nothing
        End Try
    End Function

    Private Sub lnk_ListTE_Click(sender As Object, e As EventArgs) Handles lnk_ListTE.Click
        Try
            ' get time slip got here
            Session("slipsid") = String.Join(",", (From teg In grid_TimeAndExpense_Dashboard.Rows Select "'" & teg.cells(0).text & "'").ToArray())
            Response.Redirect("../TimeExpense/TEList.aspx?page=Time")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sorts a dashboard grid for a request outside the page life cycle: ID names the grid and
    ''' SortExpression names the column. It reuses the unordered SQL the grid's loader stored under
    ''' ID_SQL, so it can only sort a grid loaded earlier in the session. The result is written as
    ''' JSON, and the choice is saved so lf_GetSortOrder applies it on the next load.
    ''' </summary>
    Public Shared Sub sortGrid(context As HttpContext)
        Try
            ' GridCollecton holds one grid:expression:direction entry per grid. The postback
            ' sortGrid uses the same session list, so both share the toggle state.
            If context.Session("GridCollecton") Is Nothing Then
                context.Session("GridCollecton") = New List(Of String)
            End If
            Dim GridCollecton As List(Of String)
            GridCollecton = context.Session("GridCollecton")
            Dim sortDir As String = "ASC"
            Dim isFound As Boolean = False
            Dim gridName As String = context.Request.QueryString("ID")
            Dim sortExpression As String = context.Request.QueryString("SortExpression")
            Dim sql As String = context.Session(gridName & "_SQL")

            If String.IsNullOrEmpty(sql) Then
                Exit Sub
            End If
            ' only plain column names may be used as a sort expression
            If sortExpression Is Nothing OrElse Not Regex.IsMatch(sortExpression, "^[A-Za-z0-9_\.\[\]]+$") Then
                ' Only letters, digits, underscore, dot and square brackets pass. P.project_number
                ' or [hours] is accepted; anything containing a space, such as a column plus a
                ' direction, is refused.
                Exit Sub
            End If
            For Each gridItem As String In GridCollecton
                If gridName = gridItem.Split(":")(0) Then
                    ' Sorting the same column again flips the direction, and a new column starts
                    ' at ASC. Example: with grid_Contacts:contact_name:ASC stored, a request for
                    ' contact_name gives DESC, while company_name gives ASC.
                    sortDir = If(gridItem.Split(":")(2) = "ASC", "DESC", "ASC")
                    If sortExpression <> gridItem.Split(":")(1) Then
                        sortDir = "ASC"
                    End If
                    GridCollecton(GridCollecton.IndexOf(gridItem)) = gridName & ":" & sortExpression & ":" & sortDir
                    isFound = True
                    Exit For
                End If
            Next
            sql = sql & " ORDER BY " & sortExpression & " " & sortDir
            Dim dt As DataTable
            dt = TypeHelper.gf_GetDataTable(sql)
            If dt Is Nothing Then
                Exit Sub
            End If
            ' A grid sorted for the first time is recorded as ASC, and only after the query has
            ' returned a table.
            If Not isFound Then
                GridCollecton.Add(gridName & ":" & sortExpression & ":ASC")
            End If
            dt.TableName = "AO"

            context.Response.ContentType = "application/json"
            Dim serializer As New JavaScriptSerializer()
            Dim rows As Dictionary(Of String, Object)
            rows = JSONHelper.DataTableToJson(dt)
            HttpContext.Current.Response.Clear()
            ' Each key/value pair of the dictionary is serialized and written on its own, one
            ' after another, with no enclosing array or separator.
            For Each row As KeyValuePair(Of String, Object) In rows
                context.Response.Write(serializer.Serialize(row))
            Next
            ' Saved under an empty owner with key userid_gridName, the key lf_GetSortOrder reads.
            gf_WriteSettings("", HttpContext.Current.Session("gs_user_ID").ToString() & "_" & gridName, sortExpression & " " & sortDir)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cells 2 to 4 are formatted as currency with no decimals, the formatted text becomes the
    ''' tooltip, and the cell is cut to 10 characters. Cell 5 only gets its text as tooltip.
    ''' </summary>
    Private Sub grid_project_performance_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_project_performance.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Cells(1).Attributes.Add("onclick", "javascript:window.location.href='../Project/ProjectDetailView.aspx?pid=" & e.Row.Cells(0).Text & "&page=Project&_setTab=ProjectGeneral&PanelToShow=pnlQuickview'")
            e.Row.Cells(1).Attributes.Add("onMouseOver", "this.style.cursor='pointer'")
            e.Row.Cells(1).ToolTip = "Show Project Performance Detail"
            e.Row.Cells(1).Text = TypeHelper.TruncateString(e.Row.Cells(1).Text, 16, True)

            e.Row.Cells(2).Text = AOCulture.gf_ApplyCurrencyFormat(e.Row.Cells(2).Text, 0)
            e.Row.Cells(2).ToolTip = e.Row.Cells(2).Text
            e.Row.Cells(2).Text = TypeHelper.TruncateString(e.Row.Cells(2).Text, 10, False)

            e.Row.Cells(3).Text = AOCulture.gf_ApplyCurrencyFormat(e.Row.Cells(3).Text, 0)
            e.Row.Cells(3).ToolTip = e.Row.Cells(3).Text
            e.Row.Cells(3).Text = TypeHelper.TruncateString(e.Row.Cells(3).Text, 10, False)


            e.Row.Cells(4).Text = AOCulture.gf_ApplyCurrencyFormat(e.Row.Cells(4).Text, 0)
            e.Row.Cells(4).ToolTip = e.Row.Cells(4).Text
            e.Row.Cells(4).Text = TypeHelper.TruncateString(e.Row.Cells(4).Text, 10, True)

            e.Row.Cells(5).ToolTip = e.Row.Cells(5).Text
        End If
    End Sub
    ''' <summary>
    ''' Server-side sorting for all six grids. Direction toggles as in the shared sortGrid, the
    ''' choice is saved for the next load, and the grid's loader reruns with expression and
    ''' direction as its order. Time/expense and appointments reload with isTextChange False, so
    ''' their day is taken again from the saved setting. The to-do grid passes True to keep the date
    ''' in its box.
    ''' </summary>
    Public Sub sortGrid(sender As Object, e As GridViewSortEventArgs) Handles grid_Contacts.Sorting, grid_Appointments_Dashboard.Sorting, grid_TimeAndExpense_Dashboard.Sorting, grid_Projects.Sorting, grid_ToDo_Dashboard.Sorting, grid_project_performance.Sorting
        Try
            If Session("GridCollecton") Is Nothing Then
                Session("GridCollecton") = New List(Of String)
            End If
            Dim GridCollecton As List(Of String)
            GridCollecton = Session("GridCollecton")
            Dim sortDir As String = "ASC"
            Dim isFound As Boolean = False
            For Each gridItem As String In GridCollecton
                If sender.ID = gridItem.Split(":")(0) Then
                    sortDir = If(gridItem.Split(":")(2) = "ASC", "DESC", "ASC")
                    If e.SortExpression <> gridItem.Split(":")(1) Then
                        sortDir = "ASC"
                    End If
                    GridCollecton(GridCollecton.IndexOf(gridItem)) = sender.ID & ":" & e.SortExpression & ":" & sortDir
                    isFound = True
                    Exit For
                End If
            Next
            gf_WriteSettings("", Session("gs_user_ID").ToString() & "_" & sender.ID, e.SortExpression & " " & sortDir)

            If sender.ID = "grid_TimeAndExpense_Dashboard" Then
                fp_GetTimeExpenseSlips(, e.SortExpression & " " & sortDir)
            ElseIf sender.ID = "grid_Appointments_Dashboard" Then
                fp_GetAppointmentsAndMilestones(, e.SortExpression & " " & sortDir)
            ElseIf sender.ID = "grid_Contacts" Then
                fp_GetContacts(e.SortExpression & " " & sortDir)
            ElseIf sender.ID = "grid_Projects" Then
                fp_GetProjects(e.SortExpression & " " & sortDir)
            ElseIf sender.ID = "grid_ToDo_Dashboard" Then
                fp_GetToDoLists(True, e.SortExpression & " " & sortDir)
            ElseIf sender.ID = "grid_project_performance" Then
                fp_GetProjectsPerformance(e.SortExpression & " " & sortDir)
            End If

            ' A grid seen for the first time is added as ASC after its reload.
            If Not isFound Then
                GridCollecton.Add(sender.ID & ":" & e.SortExpression & ":ASC")
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' PostPaint fires for several chart elements, and the type check draws only when the element
    ''' is the chart itself. The black line spans the full width 31 pixels above the bottom edge.
    ''' </summary>
    Protected Sub AR_Chart_chart_PostPaint(sender As Object, e As DataVisualization.Charting.ChartPaintEventArgs)
        Try
            ' only run this code once.
            If TypeOf e.ChartElement Is DataVisualization.Charting.Chart Then
                ' Draw line across the bottom of the chart.
                e.ChartGraphics.Graphics.DrawLine(Pens.Black, New Point(0, CInt(e.Chart.Height.Value - 31)), New Point(e.Chart.Width.Value, e.Chart.Height.Value - 31))
            End If

        Catch
        End Try

    End Sub
#End Region
#Region "Functions"


    ''' <summary>
    ''' Returns the ORDER BY text saved for this user and grid under key userid_gridName, as written
    ''' by either sortGrid. For example, user U and grid_Projects read U_grid_Projects, holding a
    ''' value such as project_name DESC. With no saved value, or on any error, sortOrder is
    ''' returned.
    ''' </summary>
    Public Function lf_GetSortOrder(ByVal gridName As String, ByVal sortOrder As String) As String
        Try
            lf_GetSortOrder = gf_GetSettings("", Session("gs_user_ID").ToString() & "_" & gridName, sortOrder, "String")
        Catch ex As Exception
            lf_GetSortOrder = sortOrder
        End Try
    End Function
#End Region
End Class
