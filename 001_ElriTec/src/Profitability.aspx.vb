Option Explicit On

Imports System.Web.UI.DataVisualization.Charting
Imports System.Data.SqlClient
Imports System.Drawing


Public Class Profitability
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Opens the readers for the gross and cost queries. It is created again on every call to
    ''' fp_BuildProfitabilityChart.
    ''' </summary>
    Private sqlNative As SQLNative
    ''' <summary>
    ''' Holds the chart-definition rows that are loaded on the first request. It is set back to
    ''' Nothing once the chart is built, so the rows carry over between requests only through
    ''' ViewState.
    ''' </summary>
    Private f_dt As DataTable = Nothing
    Private f_sql As String = ""

    ''' <summary>
    ''' The chart is rebuilt on every request, postbacks included. Series are not kept between
    ''' requests; only the stored query text is.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        fp_BuildProfitabilityChart()
    End Sub

    ''' <summary>
    ''' Pipeline: load the saved filters, get the three stored queries, rewrite their WHERE clauses
    ''' to match the filters, use the union query as the month axis, and then fill the gross, cost
    ''' and profit series.
    ''' </summary>
    Private Function fp_BuildProfitabilityChart()

        Dim drExt As SqlDataReader = Nothing
        Dim drSales As SqlDataReader = Nothing
        Dim drCost As SqlDataReader = Nothing
        sqlNative = New SQLNative

        Dim objFilters As New ChartFilters
        ' The filters are read on every request, keyed by the same chart id that the definition
        ' query uses. A save-filters postback therefore sees the values that were just stored.
        Dim f_Filters As chartRTFilters = objFilters.LoadFilterData("969EA518-5D3C-4FC1-AAF7-629D435A1206") ' load the filters from database

        Try
            ' The chart definition is queried only on the first GET. Postbacks reuse the DataTable
            ' kept in ViewState.
            If Not Page.IsPostBack Then
                f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id" _
                        & " WHERE chart.chart_id='969EA518-5D3C-4FC1-AAF7-629D435A1206' " _
                        & " ORDER By chart_name ASC;"

                f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)
                Me.ViewState("dt_Profit") = f_dt
            End If

            ' Nothing is drawn when no definition rows exist. The method then runs only its
            ' Finally block.
            If Not Me.ViewState("dt_Profit") Is Nothing AndAlso DirectCast(Me.ViewState("dt_Profit"), System.Data.DataTable).Rows.Count <> 0 Then

                Dim seriesSales As New Series        'this is the ready chart
                Dim seriescost As New Series
                Dim profitDiference As New Series

                seriesSales.LegendText = "Gross"
                seriesSales.ChartType = SeriesChartType.Column
                seriesSales.Color = System.Drawing.ColorTranslator.FromHtml("#2F9143")
                seriesSales.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
                seriesSales.BackGradientStyle = GradientStyle.TopBottom

                seriescost.LegendText = "Cost"
                seriescost.Color = System.Drawing.Color.Red
                seriescost.ChartType = SeriesChartType.Column

                profitDiference.LegendText = "Profit"
                profitDiference.Color = System.Drawing.ColorTranslator.FromHtml("#3D89C8")
                profitDiference.ChartType = SeriesChartType.Line
                profitDiference.BorderWidth = 5

                ' Each query is copied fresh from the stored table on every request, so the filter
                ' rewrites below never pile up across postbacks. ItemArray(2) is series_sql_query,
                ' the third selected column. If no row has the given label, (0) throws and the
                ' handler takes over.
                Me.ViewState("FullQueryGross") = DirectCast(Me.ViewState("dt_Profit"), System.Data.DataTable).Select("series_label='Gross'")(0).ItemArray(2).ToString
                Me.ViewState("FullQueryCost") = DirectCast(Me.ViewState("dt_Profit"), System.Data.DataTable).Select("series_label='Cost'")(0).ItemArray(2).ToString
                Me.ViewState("Unionquery") = DirectCast(Me.ViewState("dt_Profit"), System.Data.DataTable).Select("series_label='UnionQuery'")(0).ItemArray(2).ToString

                ' When the postback came from btnSaveFilters, the filters are applied even if
                ' hasFilters is False. Otherwise, with no saved filters, control jumps to the
                ' default one-year range.
                If Not Request(postEventSourceID) Is Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters") Then

                ElseIf f_Filters.hasFilters = False Then
                    GoTo NOFILTERS
                End If

                ' Replace swaps every "WHERE" in the text and appends " AND ", so the original
                ' conditions still follow. For example, "...WHERE x=1" becomes "...WHERE
                ' I.invoice_date BETWEEN 'a' AND 'b' AND x=1". The union query is matched on its
                ' exact client-id prefixes, spacing included. If the stored SQL differs, nothing
                ' is inserted.
                If Not f_Filters.fromDate Is Nothing AndAlso Not f_Filters.toDate Is Nothing AndAlso f_Filters.fromDate.ToString <> "" AndAlso f_Filters.toDate.ToString <> "" Then
                    Me.ViewState("FullQueryGross") = Me.ViewState("FullQueryGross").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & gf_ConvertToSystemDate(f_Filters.fromDate) & _
                                                                                "' AND '" & gf_ConvertToSystemDate(f_Filters.toDate) & "' AND ")
                    Me.ViewState("FullQueryCost") = Me.ViewState("FullQueryCost").ToString.Replace("WHERE", "WHERE TE.slip_date BETWEEN '" & gf_ConvertToSystemDate(f_Filters.fromDate) & _
                                                                                "' AND '" & gf_ConvertToSystemDate(f_Filters.toDate) & "' AND ")
                    Me.ViewState("Unionquery") = Me.ViewState("Unionquery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND I.invoice_date BETWEEN '" & gf_ConvertToSystemDate(f_Filters.fromDate) & _
                                                                                "' AND '" & gf_ConvertToSystemDate(f_Filters.toDate) & "'  AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND  TE.slip_date BETWEEN '" & gf_ConvertToSystemDate(f_Filters.fromDate) & _
                                                                                "' AND '" & gf_ConvertToSystemDate(f_Filters.toDate) & "' AND ")

                End If
                ' The month-year strings match because neither side is zero-padded.
                ' DateTime.Now.Month gives 3 for March, and CONVERT(varchar, MONTH()) also gives
                ' 3, so both sides read "3-" plus the year. In the cost query the condition is
                ' wrapped in parentheses.
                If f_Filters.excludeCurrMonth Then
                    Me.ViewState("FullQueryGross") = Me.ViewState("FullQueryGross").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+" & _
                                                                                    "  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                    Me.ViewState("FullQueryCost") = Me.ViewState("FullQueryCost").ToString.Replace("WHERE", "WHERE (CONVERT(varchar(100), MONTH(TE.slip_date))+'-'+" & _
                                                                                    "  Convert(varchar(100),YEAR(TE.slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "') AND  ")
                    Me.ViewState("Unionquery") = Me.ViewState("Unionquery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+" & _
                                                                                    "  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_date))+'-'+" & _
                                                                                    "  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                End If

                If Not f_Filters.listPrincipal Is Nothing Then
                    Dim principle_idList As String = ""
                    ' Builds a quoted, comma-separated list and doubles any embedded single
                    ' quotes. The ids A and O'B become 'A','O''B'.
                    For Each principle_id As String In f_Filters.listPrincipal

                        If principle_idList = "" Then
                            principle_idList += "'" & Replace(principle_id, "'", "''") & "'"
                        Else
                            principle_idList += ",'" & Replace(principle_id, "'", "''") & "'"
                        End If

                    Next
                    Me.ViewState("FullQueryGross") = Me.ViewState("FullQueryGross").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" + principle_idList + " ) AND ")
                    Me.ViewState("FullQueryCost") = Me.ViewState("FullQueryCost").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" + principle_idList + " ) AND ")
                    ' Unlike the date filters, this rewrites every WHERE in the union query, not
                    ' just the client-id prefixed ones.
                    Me.ViewState("Unionquery") = Me.ViewState("Unionquery").ToString.Replace("WHERE", "WHERE  p.principle_id  IN(" + principle_idList + " ) AND ")

                End If
                If Not f_Filters.listDepartment Is Nothing Then
                    Dim depList As String = ""
                    ' Same quoting scheme as the principal list, but over department names.
                    For Each department As String In f_Filters.listDepartment

                        If depList = "" Then
                            depList += "'" & Replace(department, "'", "''") & "'"
                        Else
                            depList += ",'" & Replace(department, "'", "''") & "'"
                        End If
                    Next
                    Me.ViewState("FullQueryGross") = Me.ViewState("FullQueryGross").ToString.Replace("WHERE", "WHERE  P.department  IN(" + depList + " ) AND ")
                    Me.ViewState("FullQueryCost") = Me.ViewState("FullQueryCost").ToString.Replace("WHERE", "WHERE  P.department  IN(" + depList + " ) AND ")
                    Me.ViewState("Unionquery") = Me.ViewState("Unionquery").ToString.Replace("WHERE", "WHERE  P.department  IN(" + depList + " ) AND ")
                End If
                ' The INNER JOIN is inserted just before each WHERE. Only Active projects that
                ' have the session user as a PROJECT_MEMBER remain.
                If f_Filters.activeProjects Then
                    Me.ViewState("FullQueryGross") = Me.ViewState("FullQueryGross").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                    Me.ViewState("FullQueryCost") = Me.ViewState("FullQueryCost").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                    Me.ViewState("Unionquery") = Me.ViewState("Unionquery").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")

                End If
                ' The series were created empty in this call. Clearing the chart's Series
                ' collection ensures that only the three series built below are shown. The
                ' NOFILTERS path jumps past these lines.
                seriesSales.Points.Clear()
                seriescost.Points.Clear()
                profitDiference.Points.Clear()
                Profitability_Chart.Series.Clear()
                ' Skips the default date range, which applies only when no filters are set.
                GoTo FILTERED
NOFILTERS:
                ' The default window runs from one year before today through today. Dates are
                ' written as invariant yyyyMMdd text.
                Me.ViewState("FullQueryGross") = Me.ViewState("FullQueryGross").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & _
                                                                        "' AND '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND ")
                Me.ViewState("FullQueryCost") = Me.ViewState("FullQueryCost").ToString.Replace("WHERE", "WHERE TE.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & _
                                                                            "' AND '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND ")
                Me.ViewState("Unionquery") = Me.ViewState("Unionquery").ToString.Replace("WHERE  I.ol_client_id = 1 AND", "WHERE  I.ol_client_id = 1 AND I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & _
                                                                            "' AND '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND ").Replace("WHERE TE.ol_client_id = 1 AND", "WHERE TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & _
                                                                            "' AND '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND ")
FILTERED:

                ' The union query's rows define the X axis, one per MyMonthName. Every later
                ' lookup resolves a month to its row index in this table.
                Dim dtmonths As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), CStr(Me.ViewState("Unionquery")))
                Dim rowindex As Int32

                ' Each series gets one zero point per month, in the same order. Point i then means
                ' the same month in all three series, and months with no data stay at 0.
                For i As Int32 = 0 To dtmonths.Rows.Count - 1
                    seriesSales.Points.AddXY(dtmonths.Rows(i).Item("MyMonthName"), New Object() {0})
                    seriescost.Points.AddXY(dtmonths.Rows(i).Item("MyMonthName"), New Object() {0})
                    profitDiference.Points.AddXY(dtmonths.Rows(i).Item("MyMonthName"), New Object() {0})
                Next i

                drExt = sqlNative.ExecuteSqlReader(CStr(Me.ViewState("FullQueryGross")))                               'here goes with the simples sql
                While drExt.Read

                    ' Finds the row index of this result's month. A month missing from dtmonths
                    ' makes Select return no rows, and (0) throws.
                    rowindex = dtmonths.Rows.IndexOf(dtmonths.Select("MyMonthName='" & drExt.Item("MyMonthName") & "'")(0))
                    seriesSales.Points(rowindex).SetValueY(New Object() {drExt.Item("MyRevenue")})
                    seriesSales.Points(rowindex).ToolTip = gf_ApplyCurrencyFormat(drExt.Item("MyRevenue"), 2)     'this is the simple tooltip

                End While
                drExt.Close()

                ' Despite its name, drSales reads the cost query.
                drSales = sqlNative.ExecuteSqlReader(CStr(Me.ViewState("FullQueryCost")))                                           ' add the cost from global $
                While drSales.Read

                    rowindex = dtmonths.Rows.IndexOf(dtmonths.Select("MyMonthName='" & drSales.Item("MyMonthName") & "'")(0))
                    seriescost.Points(rowindex).SetValueY(New Object() {drSales.Item("TOTALCOST")})
                    ' Concatenating "" turns a DBNull TOTALCOST into an empty string before
                    ' formatting. The gross tooltip does not do this.
                    seriescost.Points(rowindex).ToolTip = gf_ApplyCurrencyFormat(drSales.Item("TOTALCOST") & "", 2)                    'add tooltip to cost

                End While
                drSales.Close()

                ' Profit for each month is gross minus cost, using the aligned indexes. A month
                ' with 1000 gross and 400 cost plots 600. A month with only cost plots a negative
                ' value.
                For i As Int32 = 0 To dtmonths.Rows.Count - 1                                                                        ' calc per month the profit
                    profitDiference.Points(i).SetValueY(New Object() {seriesSales.Points(i).YValues(0) - seriescost.Points(i).YValues(0)})
                    profitDiference.Points(i).ToolTip = gf_ApplyCurrencyFormat(seriesSales.Points(i).YValues(0) - seriescost.Points(i).YValues(0), 2)
                Next

                ' A line needs at least two points, so a single month is shown as a column with no
                ' border.
                If dtmonths.Rows.Count = 1 Then         ' condition to change from line to column profits
                    profitDiference.ChartType = SeriesChartType.Column
                    profitDiference.BorderWidth = 0
                End If


                Profitability_Chart.Series.Add(seriesSales)
                Profitability_Chart.Series.Add(seriescost)
                Profitability_Chart.Series.Add(profitDiference)

                ' Assumes the page's chart declares a chart area named "chartArea". The Y title
                ' takes its currency symbol from gf_getCurrencySymbol.
                Profitability_Chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                Profitability_Chart.ChartAreas("chartArea").AxisY.Title = gf_getCurrencySymbol() & " Amount"
                Profitability_Chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False

                f_dt = Nothing
            End If

        Catch ex As Exception
            ' Any exception, including the failed lookups above, goes to gp_ExceptionHandler. The
            ' chart is left with whatever was added before the failure.
            gp_ExceptionHandler(ex)
        Finally
            ' The readers are closed here even when an exception stopped the loops. On the normal
            ' path drExt and drSales were already closed above, and closing them again here does
            ' no harm.
            f_dt = Nothing
            If drExt IsNot Nothing Then drExt.Close()
            If drSales IsNot Nothing Then drSales.Close() : drSales = Nothing
            If drCost IsNot Nothing Then drCost.Close()
        End Try
    End Function

End Class
