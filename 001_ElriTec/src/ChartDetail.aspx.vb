Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting

''' <summary>
''' Draws one chart for the project in Session("pid") and lets the user store filters for each
''' chart. Page_Load fills the lists and loads the saved filter row. ddCategory_SelectedIndexChanged
''' turns the chart name into a one-letter flag. fp_CreateCharts reads that chart's stored SQL,
''' narrows it by text replacement and binds the results to preview_chart. btnSave_Click writes the
''' posted filter values back through ChartFilters.
''' </summary>
Public Class ChartDetail : Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' hdnDateFrom through hdnExclude are only read in this class, in btnSave_Click. Nothing here
    ''' writes them, so their posted values, not the visible date, exclude and radio controls, are
    ''' what gets stored.
    ''' </summary>
    Protected WithEvents hdnDateFrom As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDateTo As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnEmp As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnChargeStatus As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnReimbStatus As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnExclude As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Holds a running count as text. fp_LoadFilterData adds one for each saved user id by passing
    ''' Value through CDbl, so Value must already parse as a number, such as "0", when a saved user
    ''' list is loaded.
    ''' </summary>
    Protected WithEvents hdn_selectedPrincipalCount As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnlactionstrip As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lbChartType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddCategory As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Every chart branch addresses a chart area named "chartArea" on this control, so that area
    ''' must exist or the first axis setting throws.
    ''' </summary>
    Protected WithEvents preview_chart As Global.System.Web.UI.DataVisualization.Charting.Chart
    Protected WithEvents dateRange As Global.ElriTec.DateTimeRangeSelector
    Protected WithEvents txtPrincipal As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkPrincipal As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents chkExcludeThisMonth As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents rdlCharge As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rdlReimbursable As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents btnSaveFilters As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' A new instance is created at the start of each fp_CreateCharts call and used there only to
    ''' open a data reader for each series query.
    ''' </summary>
    Private sqlNativeHelper As SQLNative

    ''' <summary>
    ''' On the first request this fills the user and chart lists, loads saved filters and draws the
    ''' chart. On a postback raised by btnSaveFilters it only redraws. The order matters: both lists
    ''' must be bound before fp_LoadFilterData, because it reads ddCategory.SelectedValue and looks
    ''' up saved user ids among chkPrincipal's items.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A session whose stored "ID" differs from the current SessionID gets the expiry message.
        ' Response.End stops the request, so nothing below runs for it.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields are registered on every request, postbacks included, so the client
        ' always receives the product flavor and mode.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not Page.IsPostBack Then
            ' Binding chkPrincipal before the filter load is required: FindByValue in
            ' fp_LoadFilterData can only tick users already in the list.
            fp_fillEmployeeDD()
            fp_fillCategoryDD()

            fp_LoadFilterData()

            ' The handler is called directly with Nothing arguments, which it never reads. With no
            ' event source in the request, the handler also reloads the saved filters itself
            ' before drawing.
            ddCategory_SelectedIndexChanged(Nothing, Nothing)
        End If

        'If the post event source id is not nothing, then do the following
        If Not Request.Item(postEventSourceID) Is Nothing Then
            ' ASP.NET raises the button's Click after Load, so the chart is rebuilt here from the
            ' posted control values before btnSave_Click stores them. The handler sees the same
            ' event source and skips reloading the stored row, which would overwrite the user's
            ' choices.
            If Request.Item(postEventSourceID).Equals("btnSaveFilters") Then
                ddCategory_SelectedIndexChanged(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds chkPrincipal to every row of user_table, sorted by display name, with user_id as each
    ''' item's value. That value is what the filters store and what the queries compare against
    ''' TE.User_id. An empty or missing result leaves the list unchanged.
    ''' </summary>
    Private Sub fp_fillEmployeeDD()
        Dim dtEmployees As DataTable
        Dim sql As String = ""

        sql = "SELECT user_id, clc_user_name FROM user_table ORDER BY clc_user_name ASC"

        dtEmployees = New DataTable()

        dtEmployees = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), sql)

        If Not dtEmployees Is Nothing AndAlso dtEmployees.Rows.Count > 0 Then
            chkPrincipal.DataSource = dtEmployees
            chkPrincipal.DataTextField = "clc_user_name"
            chkPrincipal.DataValueField = "user_id"
            chkPrincipal.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Lists every chart except the two dashboard charts. Their names are compared after
    ''' upper-casing, so any letter case of those two names is excluded. The display text bound here
    ''' is what ddCategory_SelectedIndexChanged matches to choose a flag.
    ''' </summary>
    Private Sub fp_fillCategoryDD()
        Dim dtChart As DataTable
        Dim sql As String = ""

        sql = "SELECT chart_id, chart_name from Chart where upper(chart_name) not in('DASHBOARD TIME AND EXPENSE','DASHBOARD HOURS') ORDER BY chart_name ASC "

        dtChart = New DataTable()

        dtChart = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), sql)
        ' With no rows, ddCategory stays empty, SelectedIndex is -1 and the change handler draws
        ' nothing.
        If Not dtChart Is Nothing AndAlso dtChart.Rows.Count > 0 Then
            ddCategory.DataTextField = "chart_name"
            ddCategory.DataValueField = "chart_id"
            ddCategory.DataSource = dtChart
            ddCategory.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Maps the selected chart's display text to a flag for fp_CreateCharts: "Hours" gives H,
    ''' "Accounts Receivable" A, "Invoiced" I, "Profitability" P and "Realization" R. Any other name
    ''' gives T. For example, "Realization" gives flag R, and the chart id goes along as the second
    ''' argument so fp_CreateCharts can load that chart's series queries.
    ''' </summary>
    Protected Sub ddCategory_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ddCategory.SelectedIndexChanged
        'Conversion of Dashboard charts into SQL-Server specific
        If ddCategory.SelectedIndex <> -1 Then

            ' Saved filters are reloaded on every selection change and on the first load. They are
            ' not reloaded on a save postback, because the posted selections are what the user
            ' just chose.
            If Not Request.Item(postEventSourceID) Is Nothing Then
                If Request.Item(postEventSourceID).Equals("btnSaveFilters") Then
                    'Filters should not be reset here
                Else
                    fp_LoadFilterData()
                End If
            Else
                fp_LoadFilterData()
            End If

            ' The string literals below are narrowed to a Char; only the first character matters
            ' to fp_CreateCharts' comparisons.
            Dim flag As Char
            If (ddCategory.SelectedItem.Text = "Hours") Then
                flag = "H"
                fp_CreateCharts(flag, ddCategory.SelectedValue)
            ElseIf (ddCategory.SelectedItem.Text = "Accounts Receivable") Then
                flag = "A"
                fp_CreateCharts(flag, ddCategory.SelectedValue)
            ElseIf (ddCategory.SelectedItem.Text = "Invoiced") Then
                flag = "I"
                fp_CreateCharts(flag, ddCategory.SelectedValue)
            ElseIf (ddCategory.SelectedItem.Text = "Profitability") Then
                flag = "P"
                fp_CreateCharts(flag, ddCategory.SelectedValue)
            ElseIf (ddCategory.SelectedItem.Text = "Realization") Then
                flag = "R"
                fp_CreateCharts(flag, ddCategory.SelectedValue)
            Else
                flag = "T"
                fp_CreateCharts(flag, ddCategory.SelectedValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads this user's saved row for the selected chart under the form name "Project Charts" and
    ''' copies it into the date range, user list, exclude box and both radio lists.
    ''' fb_HasSavedFilters ends True only when the user list, exclude flag, charge status or
    ''' reimbursement status is present. The date branches set a different ViewState key, so a row
    ''' holding only dates leaves fb_HasSavedFilters False, and fp_CreateCharts then applies no
    ''' filters on a normal load.
    ''' </summary>
    Private Sub fp_LoadFilterData()
        ' Reset first because ViewState survives postbacks: without it, switching to a chart with
        ' no saved row would keep the True left by the previous chart.
        Me.ViewState("fb_HasSavedFilters") = False

        ' Any single quote in the chart id is doubled so the value stays inside its quoted SQL
        ' literal. Only the first returned row is used below.
        Dim sql As String = "SELECT * FROM ChartFilters where user_id = '" & Session("gs_user_id").ToString & "' AND  form_name='Project Charts' AND  chart_id = '" & Replace(ddCategory.SelectedValue.ToString(), "'", "''") & "'"
        Dim dt As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), sql)
        Dim dtmFromDate As Date
        Dim dtmToDate As Date

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            'Previously Saved Daterange opens as default on form load
            If dt.Rows(0)("filter_range") & "" <> "" AndAlso dt.Rows(0)("filter_range") & "" <> "Custom" AndAlso dt.Rows(0)("filter_range") & "" <> "-None-" Then
                ' gp_selStaticDate receives the range name plus the two local dates, and the code
                ' relies on it filling dtmFromDate and dtmToDate. If it leaves them untouched,
                ' both stay at Date's default value.
                Call gp_selStaticDate(CStr(dt.Rows(0)("filter_range") & ""), dtmFromDate, dtmToDate)

                ' Each date is turned into text and back through AOCulture so the selector gets a
                ' value in the system date form.
                dateRange.FromDate = AOCulture.gf_ConvertToSystemDate(CStr(dtmFromDate))
                dateRange.ToDate = AOCulture.gf_ConvertToSystemDate(CStr(dtmToDate))
                Me.ViewState("DashBoard_HasFiltersSaved") = True
            Else
                ' Each bound is handled on its own: a missing dateFrom clears only the from-date
                ' and leaves the to-date as loaded.
                If dt.Rows(0)("dateFrom") & "" <> "" Then
                    dateRange.FromDate = CDate(dt.Rows(0)("dateFrom"))
                    Me.ViewState("DashBoard_HasFiltersSaved") = True
                Else
                    dateRange.lf_Clear(DateTimeRangeSelector.DateType.FromDate)
                End If

                If dt.Rows(0)("dateTo") & "" <> "" Then
                    dateRange.ToDate = CDate(dt.Rows(0)("dateTo"))
                    Me.ViewState("DashBoard_HasFiltersSaved") = True
                Else
                    dateRange.lf_Clear(DateTimeRangeSelector.DateType.ToDate)
                End If
            End If

            Dim NameValues As String = ""

            ' userfilter holds user ids joined by commas, the same format btnSave_Click writes.
            ' For "a,b,c" the box shows "3 Users(s) Selected". Each id found in chkPrincipal is
            ' ticked; ids no longer in the list are skipped but still counted.
            NameValues = CStr(dt.Rows(0)("userfilter") & "")
            If NameValues <> "" Then
                txtPrincipal.Text = NameValues.Split(",").Length.ToString() + " Users(s) Selected"
                For i As Integer = 0 To NameValues.Split(",").Length - 1
                    Dim liPrincipal As ListItem = chkPrincipal.Items.FindByValue(NameValues.Split(",")(i))
                    If Not liPrincipal Is Nothing Then liPrincipal.Selected = True
                    Me.ViewState("fb_HasSavedFilters") = True
                    ' The hidden counter goes up once per saved id, whether or not the id was
                    ' found. Starting from "0", a three-id filter leaves it at "3".
                    hdn_selectedPrincipalCount.Value = CDbl(hdn_selectedPrincipalCount.Value) + 1
                Next
            End If

            If dt.Rows(0)("flagExcludeCurMonth") & "" <> "" Then
                ' CBool turns the stored value into the checkbox state; btnSave_Click stores 1 or
                ' 0, so 1 checks the box and 0 clears it.
                chkExcludeThisMonth.Checked = CBool(dt.Rows(0)("flagExcludeCurMonth"))
                Me.ViewState("fb_HasSavedFilters") = True
            End If
            If dt.Rows(0)("chargeStatus") & "" <> "" Then
                ' The stored status picks a radio item by position: "0" selects the first item,
                ' "1" the second and any other non-empty value the third. The stored numbers must
                ' therefore match the item order of rdlCharge, and the same holds for
                ' rdlReimbursable below.
                If dt.Rows(0)("chargeStatus").ToString() = "0" Then
                    rdlCharge.Items(0).Selected = True
                ElseIf dt.Rows(0)("chargeStatus").ToString() = "1" Then
                    rdlCharge.Items(1).Selected = True
                Else
                    rdlCharge.Items(2).Selected = True
                End If

                Me.ViewState("fb_HasSavedFilters") = True
            End If
            If dt.Rows(0)("reimbStatus") & "" <> "" Then
                If dt.Rows(0)("reimbStatus").ToString() = "0" Then
                    rdlReimbursable.Items(0).Selected = True
                ElseIf dt.Rows(0)("reimbStatus").ToString() = "1" Then
                    rdlReimbursable.Items(1).Selected = True
                Else
                    rdlReimbursable.Items(2).Selected = True
                End If
                Me.ViewState("fb_HasSavedFilters") = True
            End If
        Else
            ' With no saved row, the exclude box, both date text boxes inside dateRange and every
            ' user tick are cleared, so nothing from the previous chart stays visible. The radio
            ' lists are not touched here.
            chkExcludeThisMonth.Checked = False
            CType(dateRange.FindControl("txtfromdate"), TextBox).Text = ""
            CType(dateRange.FindControl("txttodate"), TextBox).Text = ""
            For i As Integer = 0 To chkPrincipal.Items.Count - 1
                chkPrincipal.Items(i).Selected = False
            Next
            txtPrincipal.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Loads every series row of one chart; each row holds a SQL text in series_sql_query. The code
    ''' narrows these texts with String.Replace, which rewrites every occurrence of the anchor, so a
    ''' query with several WHERE clauses gets the condition in each. For example, "SELECT ... WHERE
    ''' X=1" with project 42 becomes "SELECT ... WHERE P.project_id = '42' AND X=1". Date, user and
    ''' exclude conditions are added only when the request is a save postback or fb_HasSavedFilters
    ''' is True.
    ''' </summary>
    Private Sub fp_CreateCharts(ByVal flag As Char, chartId As String)
        Dim sql As String = ""
        sqlNativeHelper = New SQLNative
        Dim dtChartSeries As New DataTable
        Dim dt As New DataTable

        ' The joined columns come back in the order chart_id, chart_name, series_sql_query,
        ' series_label. That is why the code below reads ItemArray(2) to get each series' SQL.
        sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id WHERE chart.chart_id='" & Replace(chartId, "'", "''") & "' ORDER By chart_name ASC;"
        dtChartSeries = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), sql)

        ' An interval of 1 puts a label under every X value, so no month is skipped when the axis
        ' is crowded.
        preview_chart.ChartAreas("chartArea").AxisX.Interval = 1

        'Conversion of Dashboard charts into SQL-Server specific
        If Not dtChartSeries Is Nothing Then
            ' A chart without series rows leaves the chart with no title and no series.
            If dtChartSeries.Rows.Count = 0 Then
                Exit Sub
            Else
                ' Invoiced uses only the first series row, whatever its label. The narrowed query
                ' is kept in ViewState("Invoiced") and then run through a reader.
                If flag = "I" Then
                    preview_chart.Titles.Add(ddCategory.SelectedItem.Text)
                    Dim series As New Series
                    ' The project condition is inserted right after WHERE first. A later replace
                    ' on "WHERE" puts its own condition in front of it, so the date filter ends up
                    ' as "WHERE I.invoice_date BETWEEN 'a' AND 'b' AND P.project_id = '42' AND
                    ' ...".
                    ViewState("Invoiced") = (dtChartSeries.Rows(0)("series_sql_query").ToString()).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")
                    ' The same test gates the filters in every branch: the request was posted by
                    ' btnSaveFilters, or fp_LoadFilterData found saved user, exclude or status
                    ' values.
                    If (Not Request.Item(postEventSourceID) Is Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("fb_HasSavedFilters")) Then
                        If dateRange.FromDate.HasValue AndAlso dateRange.ToDate.HasValue Then
                            If (dateRange.FromDate.Value.ToString <> "") AndAlso (dateRange.ToDate.Value.ToString() <> "") Then
                                ViewState("Invoiced") = ViewState("Invoiced").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                            End If
                        End If
                        series.Points.Clear()
                    End If

                    ' DataBindXY reads X from the column MyMonthName and Y from Amount, so the
                    ' stored query must return both names. The reader is closed right after
                    ' binding.
                    Dim da As Global.System.Data.SqlClient.SqlDataReader = sqlNativeHelper.ExecuteSqlReader(ViewState("Invoiced"))
                    series.Points.DataBindXY(da, "MyMonthName", da, "Amount")
                    da.Close()
                    series.Color = Drawing.Color.Green
                    series.LegendText = "Invoices"
                    ' Each point's tooltip shows its Y value formatted as currency with two
                    ' decimals.
                    For i = 0 To series.Points.Count - 1
                        series.Points(i).ToolTip = gf_ApplyCurrencyFormat(series.Points(i).YValues(0).ToString(), 2)
                    Next
                    preview_chart.Series.Add(series)

                    preview_chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                    preview_chart.ChartAreas("chartArea").AxisY.Title = gf_getCurrencySymbol() & " Invoiced"
                    preview_chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False

                ElseIf flag = "H" Then
                    preview_chart.Titles.Add(ddCategory.SelectedItem.Text)

                    Dim seriesChargeHours As New Series
                    Dim seriesNoChargeHours As New Series
                    ' ItemArray(2) is series_sql_query. Every WHERE in each of the three texts
                    ' receives the project condition.
                    ViewState("UnionQuery") = (dtChartSeries.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND  ")
                    ViewState("Charge") = (dtChartSeries.Select("series_label='Charge'")(0).ItemArray(2).ToString).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")
                    ViewState("NoCharge") = (dtChartSeries.Select("series_label='No Charge'")(0).ItemArray(2).ToString).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")

                    If (Not Request.Item(postEventSourceID) Is Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("fb_HasSavedFilters")) Then
                        If dateRange.FromDate.HasValue AndAlso dateRange.ToDate.HasValue Then
                            If (dateRange.FromDate.Value.ToString <> "") AndAlso (dateRange.ToDate.Value.ToString() <> "") Then
                                ViewState("UnionQuery") = ViewState("UnionQuery").ToString.Replace("WHERE", "WHERE TE.slip_date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ViewState("Charge") = ViewState("Charge").ToString.Replace("WHERE", "WHERE TE.slip_date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ViewState("NoCharge") = ViewState("NoCharge").ToString.Replace("WHERE", "WHERE TE.slip_date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                            End If
                        End If
                        'Executive Dashboard (Employee Filter not working)
                        If Not chkPrincipal.SelectedItem Is Nothing Then
                            Dim sPrincipalsSelected As String = ""
                            Dim sPrincipalVal As Object
                            For Each sPrincipalVal In chkPrincipal.Items
                                If sPrincipalVal.Selected Then
                                    If sPrincipalsSelected = "" Then
                                        sPrincipalsSelected += ("'" & sPrincipalVal.Value & "'")
                                    Else
                                        sPrincipalsSelected += (",'" & sPrincipalVal.Value & "'")
                                    End If

                                End If
                            Next
                            ViewState("UnionQuery") = ViewState("UnionQuery").ToString.Replace("WHERE", "WHERE  TE.User_id  IN(" & sPrincipalsSelected & " ) AND ")
                            ViewState("Charge") = ViewState("Charge").ToString.Replace("WHERE", "WHERE  TE.User_id  IN(" & sPrincipalsSelected & " ) AND ")
                            ViewState("NoCharge") = ViewState("NoCharge").ToString.Replace("WHERE", "WHERE  TE.User_id  IN(" & sPrincipalsSelected & " ) AND ")
                            seriesChargeHours.Points.Clear()
                            seriesNoChargeHours.Points.Clear()
                        End If
                    End If

                    ' dt holds one row per month from UnionQuery; its row order fixes the point
                    ' positions of both series.
                    dt = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), ViewState("UnionQuery"))

                    Dim da As Global.System.Data.SqlClient.SqlDataReader
                    Dim index As Integer

                    ' Every month gets a zero point in both series first, so both columns share
                    ' the same X positions and months without data show 0 instead of being
                    ' missing.
                    For i = 0 To dt.Rows.Count - 1
                        seriesChargeHours.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                        seriesNoChargeHours.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                    Next

                    da = sqlNativeHelper.ExecuteSqlReader(ViewState("Charge"))
                    seriesChargeHours.LegendText = "Charge"
                    seriesChargeHours.ChartType = DataVisualization.Charting.SeriesChartType.Column
                    seriesChargeHours.Color = ColorTranslator.FromHtml("#2F9143")
                    seriesChargeHours.BackGradientStyle = DataVisualization.Charting.GradientStyle.TopBottom
                    seriesChargeHours.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
                    Try
                        Do While da.Read()
                            ' The month name from the reader is looked up in dt, and that row's
                            ' position is the point index. With months Jan, Feb, Mar in dt, a
                            ' reader row "Feb" with Hours 12 sets point 1 to 12. A month absent
                            ' from UnionQuery makes Select return nothing, and (0) then throws.
                            index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))

                            seriesChargeHours.Points(index).SetValueY(da("Hours"))
                            seriesChargeHours.Points(index).ToolTip = da("Hours")
                        Loop

                    Finally
                        ' Finally closes the reader even when the month lookup throws, so the next
                        ' ExecuteSqlReader call does not meet a reader left open.
                        da.Close()
                    End Try
                    da = sqlNativeHelper.ExecuteSqlReader(ViewState("NoCharge"))

                    seriesNoChargeHours.LegendText = "No Charge"
                    seriesNoChargeHours.Color = ColorTranslator.FromHtml("#3D89C8")
                    seriesNoChargeHours.ChartType = DataVisualization.Charting.SeriesChartType.Column
                    Try
                        Do While da.Read()
                            index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))
                            seriesNoChargeHours.Points(index).SetValueY(da("Hours"))
                            seriesNoChargeHours.Points(index).ToolTip = da("Hours")
                        Loop
                    Finally
                        da.Close()
                    End Try
                    preview_chart.Series.Add(seriesChargeHours)
                    preview_chart.Series.Add(seriesNoChargeHours)
                    preview_chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                    preview_chart.ChartAreas("chartArea").AxisY.Title = "Hours"
                    preview_chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
                ElseIf flag = "R" Then
                    preview_chart.Titles.Add(ddCategory.SelectedItem.Text)
                    Dim seriesCharge As New Series
                    Dim seriesNoCharge As New Series
                    seriesCharge.LegendText = "Charge"
                    seriesCharge.ChartType = DataVisualization.Charting.SeriesChartType.StackedColumn
                    seriesCharge.Color = Drawing.Color.Green

                    seriesNoCharge.LegendText = "No Charge"
                    seriesNoCharge.Color = Drawing.Color.LimeGreen
                    seriesNoCharge.ChartType = DataVisualization.Charting.SeriesChartType.StackedColumn
                    ' The TE form filters on P.project_id and the T form on T.project_id. Because
                    ' each replacement keeps the anchor text at the front, later date and user
                    ' replacements still find it and append behind it.
                    ViewState("UnionQuery") = (dtChartSeries.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString()).Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND P.project_id = '" & Session("pid").ToString() & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.project_id = '" & Session("pid").ToString() & "'")
                    ViewState("Charge") = (dtChartSeries.Select("series_label='Charge'")(0).ItemArray(2).ToString()).Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND P.project_id = '" & Session("pid").ToString() & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.project_id = '" & Session("pid").ToString() & "'")
                    ViewState("NoCharge") = (dtChartSeries.Select("series_label='No Charge'")(0).ItemArray(2).ToString()).Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND P.project_id = '" & Session("pid").ToString() & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.project_id = '" & Session("pid").ToString() & "'")
                    If (Not Request.Item(postEventSourceID) Is Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("fb_HasSavedFilters")) Then
                        If dateRange.FromDate.HasValue AndAlso dateRange.ToDate.HasValue Then
                            If dateRange.FromDate.Value.ToString <> "" AndAlso dateRange.ToDate.Value.ToString() <> "" Then
                                ' The appended text has no trailing AND because it follows the
                                ' existing predicate. "WHERE  TE.ol_client_id = 1 GROUP BY"
                                ' becomes "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN 'a'
                                ' AND 'b' GROUP BY", and any project condition added earlier
                                ' follows the date condition.
                                ViewState("Charge") = ViewState("Charge").ToString().Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' ")
                                ViewState("NoCharge") = ViewState("NoCharge").ToString().Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' ")
                                ViewState("UnionQuery") = ViewState("UnionQuery").ToString().Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' ")
                            End If
                        End If
                        'Interactive multi select drop down for multi selection of hours by Employee in project and by Principal in Fee
                        'Executive Dashboard (Employee Filter not working)
                        If Not chkPrincipal.SelectedItem Is Nothing Then
                            Dim sPrincipalsSelected As String = ""
                            Dim sPrincipalVal As Object
                            For Each sPrincipalVal In chkPrincipal.Items
                                If sPrincipalVal.Selected Then
                                    If sPrincipalsSelected = "" Then
                                        sPrincipalsSelected += ("'" & sPrincipalVal.Value & "'")
                                    Else
                                        sPrincipalsSelected += (",'" & sPrincipalVal.Value & "'")
                                    End If
                                End If
                            Next
                            ViewState("Charge") = ViewState("Charge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND   TE.User_ID  IN(" & sPrincipalsSelected & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.User_ID  IN(" & sPrincipalsSelected & " ) ")
                            ViewState("NoCharge") = ViewState("NoCharge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND   TE.User_ID  IN(" & sPrincipalsSelected & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.User_ID  IN(" & sPrincipalsSelected & " ) ")
                            ViewState("UnionQuery") = ViewState("UnionQuery").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND   TE.User_ID  IN(" & sPrincipalsSelected & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.User_ID  IN(" & sPrincipalsSelected & " ) ")
                        End If
                        ' In this filtered path the chart's series collection is emptied, so only
                        ' the two series added below are shown.
                        seriesCharge.Points.Clear()
                        seriesNoCharge.Points.Clear()
                        preview_chart.Series.Clear()
                    End If


                    dt = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), ViewState("UnionQuery"))
                    Dim da As Global.System.Data.SqlClient.SqlDataReader
                    da = sqlNativeHelper.ExecuteSqlReader(ViewState("Charge"))
                    ' The Charge reader is opened before the zero points are added; that is
                    ' harmless because the points only depend on dt.
                    Dim index As Integer = 0

                    For i = 0 To dt.Rows.Count - 1
                        seriesCharge.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                        seriesNoCharge.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                    Next

                    Try
                        Do While da.Read()
                            index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))
                            ' Realization plots the EFFICIENCY column as a percentage, and the
                            ' tooltip adds "%". For example, 87.5 shows as "87.5%".
                            seriesCharge.Points(index).SetValueY(da("EFFICIENCY"))
                            seriesCharge.Points(index).ToolTip = CStr(da("EFFICIENCY").ToString()) + "%"
                        Loop
                    Finally
                        da.Close()
                    End Try
                    da = sqlNativeHelper.ExecuteSqlReader(ViewState("NoCharge"))
                    Try
                        Do While da.Read()
                            index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))
                            seriesNoCharge.Points(index).SetValueY(da("EFFICIENCY"))
                            seriesNoCharge.Points(index).ToolTip = CStr(da("EFFICIENCY").ToString()) + "%"
                        Loop
                    Finally
                        da.Close()
                    End Try
                    preview_chart.Series.Add(seriesCharge)
                    preview_chart.Series.Add(seriesNoCharge)

                    preview_chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                    preview_chart.ChartAreas("chartArea").AxisY.Title = "% Efficiency"
                    ' The Y axis is capped at 100, so efficiency values above 100 reach past the
                    ' top of the plot area.
                    preview_chart.ChartAreas("chartArea").AxisY.Maximum = 100
                    preview_chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False

                ElseIf flag = "T" Then
                    preview_chart.Titles.Add(ddCategory.SelectedItem.Text)
                    Dim seriesChargeTimeExp As New Series
                    Dim seriesNoChargeTimeExp As New Series
                    Dim seriesReimbTimeExp As New Series
                    Dim seriesNonReimbTimeExp As New Series

                    seriesChargeTimeExp.LegendText = "Charge"
                    seriesChargeTimeExp.ChartType = DataVisualization.Charting.SeriesChartType.Column
                    seriesChargeTimeExp.Color = ColorTranslator.FromHtml("#2F9143")
                    seriesChargeTimeExp.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
                    seriesChargeTimeExp.BackGradientStyle = DataVisualization.Charting.GradientStyle.TopBottom

                    seriesNoChargeTimeExp.LegendText = "No Charge"
                    seriesNoChargeTimeExp.Color = ColorTranslator.FromHtml("#3D89C8")
                    seriesNoChargeTimeExp.ChartType = DataVisualization.Charting.SeriesChartType.Column

                    seriesReimbTimeExp.LegendText = "Reimbursable"
                    seriesReimbTimeExp.ChartType = DataVisualization.Charting.SeriesChartType.Column
                    seriesReimbTimeExp.Color = ColorTranslator.FromHtml("#E46E17")
                    seriesReimbTimeExp.BackSecondaryColor = ColorTranslator.FromHtml("#FABF8F")
                    seriesReimbTimeExp.BackGradientStyle = DataVisualization.Charting.GradientStyle.TopBottom
                    seriesNonReimbTimeExp.LegendText = "Non-Reimbursable"
                    seriesNonReimbTimeExp.Color = Drawing.Color.Red
                    seriesNonReimbTimeExp.ChartType = DataVisualization.Charting.SeriesChartType.Column

                    ' As in Hours, the project condition is inserted right after every WHERE, and
                    ' later date and user conditions are placed in front of it.
                    ViewState("UnionQuery") = (dtChartSeries.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE p.project_id = '" & Session("pid").ToString() & "' AND  ")
                    ViewState("Charge") = (dtChartSeries.Select("series_label='Charge'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE p.project_id = '" & Session("pid").ToString() & "' AND ")
                    ViewState("NoCharge") = (dtChartSeries.Select("series_label='No Charge'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")
                    ViewState("Reimbursable") = (dtChartSeries.Select("series_label='Reimb. - Expenses'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")
                    ViewState("NonReimbursable") = (dtChartSeries.Select("series_label='Non-Reimb. - Expenses'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")

                    If (Not Request.Item(postEventSourceID) Is Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("fb_HasSavedFilters")) Then
                        If dateRange.FromDate.HasValue AndAlso dateRange.ToDate.HasValue Then
                            If dateRange.FromDate.Value.ToString <> "" AndAlso dateRange.ToDate.Value.ToString() <> "" Then
                                ViewState("Charge") = ViewState("Charge").ToString().Replace("WHERE", "WHERE TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ViewState("NoCharge") = ViewState("NoCharge").ToString().Replace("WHERE", "WHERE TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ViewState("UnionQuery") = ViewState("UnionQuery").ToString().Replace("WHERE", "WHERE TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ViewState("Reimbursable") = ViewState("Reimbursable").ToString().Replace("WHERE", "WHERE TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ViewState("NonReimbursable") = ViewState("NonReimbursable").ToString().Replace("WHERE", "WHERE TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                            End If
                        End If
                        'Executive Dashboard (Employee Filter not working)
                        If Not chkPrincipal.SelectedItem Is Nothing Then
                            Dim sPrincipalsSelected As String = ""
                            Dim sPrincipalVal As Object
                            For Each sPrincipalVal In chkPrincipal.Items
                                If sPrincipalVal.Selected Then
                                    If sPrincipalsSelected = "" Then
                                        sPrincipalsSelected += ("'" & sPrincipalVal.Value & "'")
                                    Else
                                        sPrincipalsSelected += (",'" & sPrincipalVal.Value & "'")
                                    End If

                                End If
                            Next
                            ViewState("Charge") = ViewState("Charge").ToString.Replace("WHERE", "WHERE TE.User_ID  IN(" & sPrincipalsSelected & " ) AND ")
                            ViewState("NoCharge") = ViewState("NoCharge").ToString.Replace("WHERE", "WHERE TE.User_ID  IN(" & sPrincipalsSelected & " ) AND ")
                            ViewState("UnionQuery") = ViewState("UnionQuery").ToString.Replace("WHERE", "WHERE TE.User_ID  IN(" & sPrincipalsSelected & " ) AND ")
                            ViewState("Reimbursable") = ViewState("Reimbursable").ToString.Replace("WHERE", "WHERE TE.User_ID  IN(" & sPrincipalsSelected & " ) AND ")
                            ViewState("NonReimbursable") = ViewState("NonReimbursable").ToString.Replace("WHERE", "WHERE TE.User_ID  IN(" & sPrincipalsSelected & " ) AND ")
                        End If

                        ' Clears the points of the four new series and empties the chart's series
                        ' collection before the series are added back below.
                        seriesChargeTimeExp.Points.Clear()
                        seriesNoChargeTimeExp.Points.Clear()
                        seriesNoChargeTimeExp.Points.Clear()
                        seriesReimbTimeExp.Points.Clear()
                        seriesNonReimbTimeExp.Points.Clear()
                        preview_chart.Series.Clear()
                    End If

                    dt = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), ViewState("UnionQuery"))
                    Dim index As Integer

                    For i = 0 To dt.Rows.Count - 1
                        seriesChargeTimeExp.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                        seriesNoChargeTimeExp.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                        seriesReimbTimeExp.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                        seriesNonReimbTimeExp.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                    Next

                    Dim da As Global.System.Data.SqlClient.SqlDataReader
                    ' rdlCharge decides which fee queries run: "Charge" runs only the Charge
                    ' query, "No-Charge" only No Charge, and "All" both. Both radio lists must
                    ' have a selected item, or SelectedItem.Text throws.
                    If rdlCharge.SelectedItem.Text = "Charge" OrElse rdlCharge.SelectedItem.Text = "All" Then
                        da = sqlNativeHelper.ExecuteSqlReader(ViewState("Charge"))
                        Try
                            Do While da.Read()
                                index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))
                                ' The FEES column supplies each month's value and its tooltip,
                                ' formatted as currency with two decimals.
                                seriesChargeTimeExp.Points(index).SetValueY(da("FEES"))
                                seriesChargeTimeExp.Points(index).ToolTip = gf_ApplyCurrencyFormat(da("FEES"), 2)
                            Loop
                        Finally
                            da.Close()
                        End Try
                    End If

                    If rdlCharge.SelectedItem.Text = "No-Charge" OrElse rdlCharge.SelectedItem.Text = "All" Then
                        da = sqlNativeHelper.ExecuteSqlReader(ViewState("NoCharge"))
                        Try
                            Do While da.Read()
                                index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))
                                seriesNoChargeTimeExp.Points(index).SetValueY(da("FEES"))
                                seriesNoChargeTimeExp.Points(index).ToolTip = gf_ApplyCurrencyFormat(da("FEES"), 2)
                            Loop
                        Finally
                            da.Close()
                        End Try
                    End If
                    ' rdlReimbursable works the same way, with "Reimb expenses", "Non-reimb
                    ' expenses" and "All". Only "All" runs both expense queries.
                    If rdlReimbursable.SelectedItem.Text = "Reimb expenses" OrElse rdlReimbursable.SelectedItem.Text = "All" Then
                        da = sqlNativeHelper.ExecuteSqlReader(ViewState("Reimbursable"))
                        Try
                            Do While da.Read()
                                index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))
                                seriesReimbTimeExp.Points(index).SetValueY(da("FEES"))
                                seriesReimbTimeExp.Points(index).ToolTip = gf_ApplyCurrencyFormat(da("FEES"), 2)
                            Loop
                        Finally
                            da.Close()
                        End Try
                    End If

                    If rdlReimbursable.SelectedItem.Text = "Non-reimb expenses" OrElse rdlReimbursable.SelectedItem.Text = "All" Then
                        da = sqlNativeHelper.ExecuteSqlReader(ViewState("NonReimbursable"))
                        Try
                            Do While da.Read()
                                index = CInt(dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0)))

                                seriesNonReimbTimeExp.Points(index).SetValueY(da("FEES"))
                                seriesNonReimbTimeExp.Points(index).ToolTip = gf_ApplyCurrencyFormat(da("FEES"), 2)
                            Loop
                        Finally
                            da.Close()
                        End Try
                    End If


                    preview_chart.Series.Add(seriesChargeTimeExp)
                    preview_chart.Series.Add(seriesNoChargeTimeExp)
                    preview_chart.Series.Add(seriesReimbTimeExp)
                    preview_chart.Series.Add(seriesNonReimbTimeExp)

                    preview_chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                    preview_chart.ChartAreas("chartArea").AxisY.Title = gf_getCurrencySymbol() & " Amount"
                    preview_chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
                ElseIf flag = "P" Then
                    preview_chart.Titles.Add(ddCategory.SelectedItem.Text)
                    Dim seriesGross As New Series
                    Dim seriesCost As New Series
                    Dim seriesProfit As New Series
                    seriesGross.LegendText = "Gross"
                    seriesGross.Color = Drawing.Color.Green
                    seriesGross.ChartType = DataVisualization.Charting.SeriesChartType.Column

                    seriesCost.LegendText = "Cost"
                    seriesCost.Color = Drawing.Color.Red
                    seriesCost.ChartType = DataVisualization.Charting.SeriesChartType.Column

                    seriesProfit.LegendText = "Profit"
                    seriesProfit.Color = Drawing.Color.RoyalBlue
                    seriesProfit.BorderWidth = 5
                    seriesProfit.ChartType = DataVisualization.Charting.SeriesChartType.Line
                    ViewState("Gross") = (dtChartSeries.Select("series_label='Gross'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")
                    ViewState("Cost") = (dtChartSeries.Select("series_label='Cost'")(0).ItemArray(2).ToString()).Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND ")
                    ' UnionQuery has two anchors with different spacing: "WHERE  I.ol_client_id =
                    ' 1" with two spaces and "WHERE TE.ol_client_id = 1" with one. Each gets the
                    ' project condition followed by " AND" from the following text.
                    ViewState("UnionQuery") = (dtChartSeries.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString()).Replace("WHERE  I.ol_client_id = 1", "WHERE  I.ol_client_id = 1 AND P.project_id = '" & Session("pid").ToString() & "' ").Replace("WHERE TE.ol_client_id = 1", "WHERE TE.ol_client_id = 1 AND P.project_id = '" & Session("pid").ToString() & "' ")
                    If (Not Request.Item(postEventSourceID) Is Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters")) OrElse CBool(ViewState("fb_HasSavedFilters")) Then
                        If dateRange.FromDate.HasValue AndAlso dateRange.ToDate.HasValue Then
                            If dateRange.FromDate.Value.ToString <> "" AndAlso dateRange.ToDate.Value.ToString() <> "" Then
                                ViewState("Gross") = ViewState("Gross").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ViewState("Cost") = ViewState("Cost").ToString.Replace("WHERE", "WHERE TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")
                                ' These anchors end in "= 1 AND", text that exists only because
                                ' the project condition was appended just before. The date goes
                                ' between the client predicate and the project predicate.
                                ViewState("UnionQuery") = ViewState("UnionQuery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND I.invoice_date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "'  AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND  TE.slip_date BETWEEN '" & gf_ConvertToSystemDate(dateRange.FromDate) & "' AND '" & gf_ConvertToSystemDate(dateRange.ToDate) & "' AND ")

                            End If
                        End If
                        ' The exclude box applies only in this branch and only when filters are
                        ' active. SQL builds month-year text without zero padding, matching
                        ' Date.Now.Month & "-" & Date.Now.Year. For month 3 both sides read "3-"
                        ' followed by the year, so every row of the current month is dropped.
                        If CBool(chkExcludeThisMonth.Checked) Then
                            ViewState("Gross") = ViewState("Gross").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")
                            ViewState("Cost") = ViewState("Cost").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(TE.Slip_Date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND  ")
                            ViewState("UnionQuery") = ViewState("UnionQuery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")

                        End If


                        seriesGross.Points.Clear()
                        seriesCost.Points.Clear()
                        seriesProfit.Points.Clear()
                        preview_chart.Series.Clear()
                    End If

                    Dim index As Integer
                    Dim da As Global.System.Data.SqlClient.SqlDataReader

                    ' dt again gives the month list. Gross, Cost and Profit all get one zero point
                    ' per month, so index i means the same month in all three series.
                    dt = gf_GetDataTable2(CType(Session("cnGlobal"), Global.System.Data.SqlClient.SqlConnection), ViewState("UnionQuery"))

                    For i = 0 To dt.Rows.Count - 1
                        seriesGross.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                        seriesCost.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                        seriesProfit.Points.AddXY(dt.Rows(i)("MyMonthName"), New Object() {0})
                    Next

                    da = sqlNativeHelper.ExecuteSqlReader(ViewState("Gross"))
                    Try
                        Do While da.Read()
                            index = dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0))
                            ' Gross reads MyRevenue and Cost reads TOTALCOST from their queries;
                            ' both use the same month-name lookup into dt as the other branches.
                            seriesGross.Points(index).SetValueY(da("MyRevenue"))
                            seriesGross.Points(index).ToolTip = gf_ApplyCurrencyFormat(da("MyRevenue"), 2)
                        Loop
                    Finally
                        da.Close()
                    End Try

                    da = sqlNativeHelper.ExecuteSqlReader(ViewState("Cost"))
                    Try
                        Do While da.Read()
                            index = dt.Rows.IndexOf(dt.Select("MyMonthName='" & da("MyMonthName") & "'")(0))
                            seriesCost.Points(index).SetValueY(da("TOTALCOST"))
                            seriesCost.Points(index).ToolTip = gf_ApplyCurrencyFormat(da("TOTALCOST"), 2)
                        Loop
                    Finally
                        da.Close()
                    End Try

                    For i = 0 To dt.Rows.Count - 1
                        ' Profit is each month's gross minus its cost. For example, gross 5000 and
                        ' cost 3200 give 1800, and a month with cost only shows a negative value.
                        seriesProfit.Points(i).SetValueY(seriesGross.Points(i).YValues(0) - seriesCost.Points(i).YValues(0))
                        seriesProfit.Points(i).ToolTip = gf_ApplyCurrencyFormat(seriesGross.Points(i).YValues(0) - seriesCost.Points(i).YValues(0), 2)

                    Next


                    preview_chart.Series.Add(seriesGross)
                    preview_chart.Series.Add(seriesCost)
                    preview_chart.Series.Add(seriesProfit)
                    preview_chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                    preview_chart.ChartAreas("chartArea").AxisY.Title = gf_getCurrencySymbol() & " Amount"
                    preview_chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
                Else
                    preview_chart.Titles.Add(ddCategory.SelectedItem.Text)
                    Dim series0_30 As New Series
                    Dim series31_60 As New Series
                    Dim series61_90 As New Series
                    Dim seriesOver90 As New Series

                    series0_30.LegendText = "0-30"
                    series0_30.Color = Drawing.Color.Green

                    series31_60.LegendText = "31-60"
                    series31_60.Color = Drawing.Color.Blue

                    series61_90.LegendText = "61-90"
                    series61_90.Color = Drawing.Color.SandyBrown

                    seriesOver90.LegendText = ">90"
                    seriesOver90.Color = Drawing.Color.Red
                    Dim categories As New ArrayList
                    categories.Add("0-30")
                    categories.Add("31-60")
                    categories.Add("61-90")
                    categories.Add(">90")
                    ' All four series get a zero point for each of the four bucket labels. Each
                    ' series then fills only its own bucket's position, so every bucket shows a
                    ' single colored column.
                    For i = 0 To categories.Count - 1
                        series0_30.Points.AddXY(categories(i), New Object() {0})
                        series31_60.Points.AddXY(categories(i), New Object() {0})
                        series61_90.Points.AddXY(categories(i), New Object() {0})
                        seriesOver90.Points.AddXY(categories(i), New Object() {0})
                    Next

                    Dim da As Global.System.Data.SqlClient.SqlDataReader
                    ' The Current query feeds bucket 0. If a query returns more than one row, each
                    ' later row overwrites the earlier value, so the last TOTAL wins.
                    da = sqlNativeHelper.ExecuteSqlReader(dtChartSeries.Select("series_label='Current'")(0).ItemArray(2).ToString().Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND"))
                    Do While da.Read()
                        series0_30.Points(0).SetValueY(da("TOTAL"))
                        series0_30.Points(0).ToolTip = gf_ApplyCurrencyFormat(da("TOTAL"), 2)
                    Loop
                    da.Close()

                    ' The 31-60 query writes to point 1, 61-90 to point 2 and >90 to point 3,
                    ' matching the order of the labels added to categories.
                    da = sqlNativeHelper.ExecuteSqlReader(dtChartSeries.Select("series_label='31-60'")(0).ItemArray(2).ToString().Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND"))
                    Do While da.Read()
                        series31_60.Points(1).SetValueY(da("TOTAL"))
                        series31_60.Points(1).ToolTip = gf_ApplyCurrencyFormat(da("TOTAL"), 2)
                    Loop
                    da.Close()

                    da = sqlNativeHelper.ExecuteSqlReader(dtChartSeries.Select("series_label='61-90'")(0).ItemArray(2).ToString().Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND"))
                    Do While da.Read()
                        series61_90.Points(2).SetValueY(da("TOTAL"))
                        series61_90.Points(2).ToolTip = gf_ApplyCurrencyFormat(da("TOTAL"), 2)
                    Loop
                    da.Close()

                    da = sqlNativeHelper.ExecuteSqlReader(dtChartSeries.Select("series_label='>90'")(0).ItemArray(2).ToString().Replace("WHERE", "WHERE P.project_id = '" & Session("pid").ToString() & "' AND"))
                    Do While da.Read()
                        seriesOver90.Points(3).SetValueY(da("TOTAL"))
                        seriesOver90.Points(3).ToolTip = gf_ApplyCurrencyFormat(da("TOTAL"), 2)
                    Loop
                    da.Close()

                    preview_chart.Series.Add(series0_30)
                    preview_chart.Series.Add(series31_60)
                    preview_chart.Series.Add(series61_90)
                    preview_chart.Series.Add(seriesOver90)
                    preview_chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                    preview_chart.ChartAreas("chartArea").AxisY.Title = gf_getCurrencySymbol() & " Invoiced"
                    preview_chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints a footer after the whole chart is drawn. The type test skips the per-area and
    ''' per-series paint calls, so the text is drawn once. Project number and name go at x=98, and
    ''' the print time is right-aligned: with a 600-pixel-wide chart and 150-pixel-wide text it
    ''' starts at x=450. Both lines sit 20 pixels above the bottom edge.
    ''' </summary>
    Protected Sub preview_chart_PostPaint(sender As Object, e As System.Web.UI.DataVisualization.Charting.ChartPaintEventArgs)

        ' Any exception while reading session values or drawing is caught and discarded, so the
        ' chart image still renders without the footer.
        Try
            If (TypeOf e.ChartElement Is System.Web.UI.DataVisualization.Charting.Chart) Then

                Dim printedonStr As String = "Printed on : " + DateTime.Now.ToString("MMM d, yyyy @ h:mm tt")
                e.ChartGraphics.Graphics.DrawString("Project:" & Session("pnum") & ":" & Session("pname"), SystemFonts.DefaultFont, System.Drawing.Brushes.Black, 98, e.Chart.Height.Value - 20)
                e.ChartGraphics.Graphics.DrawString(printedonStr, SystemFonts.DefaultFont, System.Drawing.Brushes.Black, e.Chart.Width.Value - e.ChartGraphics.Graphics.MeasureString(printedonStr, SystemFonts.DefaultFont).Width, e.Chart.Height.Value - 20)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a ChartFilters record from the posted values and passes it to saveChartFilters with
    ''' the user id and chart id. Guid.Parse throws unless both Session("gs_user_id") and the
    ''' selected chart value are GUID text. Charge and reimbursement status stay unset when their
    ''' hidden fields are empty.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSaveFilters.Click
        Dim chartFilter As New ChartFilters()
        If (hdnChargeStatus.Value <> "") Then
            chartFilter.chargeStatus = CInt(hdnChargeStatus.Value)
        End If
        ' Every save gets a newly generated filter id.
        chartFilter.chart_filter_id = Guid.NewGuid()
        chartFilter.user_id = Guid.Parse(Session("gs_user_id").ToString())
        chartFilter.chart_id = Guid.Parse(ddCategory.SelectedValue.ToString())
        'Save Filter
        If hdnDateFrom.Value <> "" Then
            ' An empty hidden date stores Nothing, which fp_LoadFilterData later reads back as a
            ' missing bound and clears that side of the selector.
            chartFilter.datefrom = AOCulture.gf_ConvertToSystemDate(hdnDateFrom.Value)
        Else
            chartFilter.datefrom = Nothing
        End If
        If hdnDateTo.Value <> "" Then
            chartFilter.dateto = AOCulture.gf_ConvertToSystemDate(hdnDateTo.Value)
        Else
            chartFilter.dateto = Nothing
        End If
        ' The hidden date text is copied back into the selector's text boxes so the page shows the
        ' dates that were just saved.
        CType(dateRange.FindControl("txtfromdate"), TextBox).Text = hdnDateFrom.Value
        CType(dateRange.FindControl("txttodate"), TextBox).Text = hdnDateTo.Value
        Dim sPrincipalsSelected As String = ""
        Dim i As Integer
        ' Ticked user ids are joined with plain commas and no quotes, for example "u1,u2".
        ' fp_LoadFilterData splits this same format. The employee value is left unset when nobody
        ' is ticked.
        For i = 0 To chkPrincipal.Items.Count - 1
            If chkPrincipal.Items(i).Selected Then
                If sPrincipalsSelected = "" Then
                    sPrincipalsSelected = chkPrincipal.Items(i).Value.ToString()
                Else
                    sPrincipalsSelected = sPrincipalsSelected & "," & chkPrincipal.Items(i).Value.ToString()
                End If

            End If
        Next
        If sPrincipalsSelected <> "" Then
            chartFilter.employee = sPrincipalsSelected
        End If
        chartFilter.formName = "Project Charts"
        ' The exclude flag is stored as 1 only for the text "TRUE" in any letter case, and 0
        ' otherwise. On load, CBool turns these back into checked and unchecked.
        If hdnExclude.Value.ToUpper() = "TRUE" Then
            chartFilter.flagExcludeCurMonth = 1
        Else
            chartFilter.flagExcludeCurMonth = 0
        End If
        If (hdnReimbStatus.Value <> "") Then
            chartFilter.reimbStatus = CInt(hdnReimbStatus.Value)
        End If
        chartFilter.ol_client_id = CInt(Session("gs_ol_client"))
        ' The range name comes from the selector's ddlrange list. A named range is recomputed to
        ' dates by fp_LoadFilterData, while "Custom" or "-None-" makes it use the stored dates.
        chartFilter.filterRange = CType(dateRange.FindControl("ddlrange"), DropDownList).SelectedItem.Value
        chartFilter.saveChartFilters(Session("gs_user_id").ToString(), ddCategory.SelectedValue.ToString())
    End Sub
End Class
