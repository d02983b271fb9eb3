' Builds an accounts-receivable ageing chart on each page load: four stacked columns for the 0-30,
' 31-60, 61-90 and over-90 day buckets, with a grand total in the X-axis title. The SQL for each
' bucket comes from the chart_series rows of one chart. Those rows are fetched on the first
' request and kept in ViewState, then copied into a ViewState slot per bucket on every request.
' Saved filters, or a post from the save-filters button, are spliced into those queries and into a
' matching invoice-total clause by rewriting their WHERE keyword. Without filters, a one-year
' invoice-date window is used instead. Each query then runs, and its TOTAL goes on that bucket's
' own point.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI.DataVisualization.Charting

Public Class AccountsReceivable
    Inherits System.Web.UI.Page
    Dim sqlNative As SQLNative
    ''' <summary>
    ''' Holds the chart_series rows only long enough to store them in ViewState; the Finally block
    ''' sets it back to Nothing.
    ''' </summary>
    Dim f_dt As DataTable = Nothing
    Dim f_sql As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        fp_BuildAccountsRecievableChart()
    End Sub
    ''' <summary>
    ''' Runs on every request, both first load and postback. Any exception goes to
    ''' gp_ExceptionHandler, so the page still renders with whatever chart state had been reached.
    ''' </summary>
    Private Function fp_BuildAccountsRecievableChart()
        Dim dr As SqlDataReader = Nothing
        Dim dr_30 As SqlDataReader = Nothing
        Dim dr_60 As SqlDataReader = Nothing
        Dim dr_90 As SqlDataReader = Nothing
        sqlNative = New SQLNative()

        Dim newfilters = New ChartFilters()
        ' Filter settings saved for this chart id. hasFilters, the two dates, the two lists and
        ' the two flags on this object drive all the query rewriting below.
        Dim filterdata = newfilters.LoadFilterData("3B3B98B5-875A-40C0-8699-CFB5E29BA0A7")

        Try
            ' The series rows are read from the database only on the first load. Postbacks reuse
            ' the copy kept in ViewState, so a change to chart_series appears only on a fresh load
            ' of the page.
            If Not Page.IsPostBack Then
                f_sql = "SELECT chart.chart_id," +
                    "chart.chart_name,chart_series.series_sql_query,chart_series.series_label " +
                    "from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id " +
                    "WHERE chart.chart_id='3B3B98B5-875A-40C0-8699-CFB5E29BA0A7' ORDER By chart_name ASC;"
                f_dt = mdlData.gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)
                Me.ViewState("dt_AR") = f_dt
            End If

            If Not Me.ViewState("dt_AR") Is Nothing Then
                ' With no stored rows nothing is drawn, and the chart keeps its markup defaults.
                If Not DirectCast(Me.ViewState("dt_AR"), DataTable).Rows.Count = 0 Then

                    Dim Series1 = New Series
                    Dim Series2 = New Series
                    Dim Series3 = New Series
                    Dim Series4 = New Series
                    Dim Series5 = New Series

                    ' Filter clause for the grand-total query, built in step with the series
                    ' queries. It stays exactly "WHERE" when no filter applies, and the check
                    ' before the total query relies on that.
                    Dim sqlExtendedFilters = "WHERE"
                    Series1.LegendText = "0-30"
                    Series1.Color = ColorTranslator.FromHtml("#2F9143")
                    Series1.ChartType = SeriesChartType.StackedColumn
                    Series1.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
                    Series1.BackGradientStyle = GradientStyle.TopBottom

                    Series2.LegendText = "31-60"
                    Series2.Color = ColorTranslator.FromHtml("#3D89C8")
                    Series2.ChartType = SeriesChartType.StackedColumn
                    Series2.BackSecondaryColor = ColorTranslator.FromHtml("#28AAE6")
                    Series2.BackGradientStyle = GradientStyle.TopBottom

                    Series3.LegendText = "61-90"
                    Series3.Color = ColorTranslator.FromHtml("#E46E17")
                    Series3.ChartType = SeriesChartType.StackedColumn
                    Series3.BackSecondaryColor = Color.SandyBrown
                    Series3.BackGradientStyle = GradientStyle.TopBottom

                    Series4.LegendText = ">90"
                    Series4.Color = ColorTranslator.FromHtml("#EF3124")
                    Series4.ChartType = SeriesChartType.StackedColumn
                    Series4.BorderWidth = 5

                    ' Each bucket's SQL is column 2 (series_sql_query) of the row with that
                    ' series_label. Reloading these four keys from dt_AR on every request keeps
                    ' filters from piling up, because the rewritten queries from the last postback
                    ' are overwritten before new conditions are added. A label with no matching
                    ' row makes (0) throw, and the Catch handles it.
                    Me.ViewState("Current") = DirectCast(Me.ViewState("dt_AR"), DataTable).Select("series_label='Current'")(0).ItemArray(2).ToString
                    Me.ViewState("31-60") = DirectCast(Me.ViewState("dt_AR"), DataTable).Select("series_label='31-60'")(0).ItemArray(2).ToString
                    Me.ViewState("61-90") = DirectCast(Me.ViewState("dt_AR"), DataTable).Select("series_label='61-90'")(0).ItemArray(2).ToString
                    Me.ViewState(">90") = DirectCast(Me.ViewState("dt_AR"), DataTable).Select("series_label='>90'")(0).ItemArray(2).ToString

                    ' Filters apply when the post came from btnSaveFilters or when saved filters
                    ' exist. Otherwise the Else branch applies the default window.
                    If (Not Request(postEventSourceID) Is Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters")) OrElse filterdata.hasFilters Then

                        ' The date window needs both ends to be non-Nothing and non-empty; a
                        ' single end on its own is ignored.
                        If Not filterdata.fromDate Is Nothing Then
                            If Not filterdata.toDate Is Nothing Then
                                If Not filterdata.fromDate.ToString = "" Then
                                    If Not filterdata.toDate.ToString = "" Then
                                        ' Replace hits every occurrence of WHERE, so the condition
                                        ' goes after each WHERE in the stored query and joins the
                                        ' existing conditions with AND. Each later filter does the
                                        ' same, so conditions stack at the front. After the date
                                        ' and month filters, for example, the clause reads WHERE
                                        ' <month> AND <dates> AND <original conditions>.
                                        Me.ViewState("Current") = Me.ViewState("Current").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(filterdata.fromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(filterdata.toDate) & "' AND ")
                                        Me.ViewState("31-60") = Me.ViewState("31-60").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(filterdata.fromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(filterdata.toDate) & "' AND ")
                                        Me.ViewState("61-90") = Me.ViewState("61-90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(filterdata.fromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(filterdata.toDate) & "' AND ")
                                        Me.ViewState(">90") = Me.ViewState(">90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(filterdata.fromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(filterdata.toDate) & "' AND ")
                                        ' The total clause gets the same condition: from "WHERE"
                                        ' it becomes "WHERE I.invoice_date BETWEEN 'from' AND 'to'
                                        ' AND ".
                                        sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(filterdata.fromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(filterdata.toDate) & "' AND ")
                                    End If
                                End If
                            End If
                        End If

                        If filterdata.excludeCurrMonth = True Then
                            ' Drops invoices whose month-year equals the current one. Both sides
                            ' are built as month, dash, year with no zero padding. In March, for
                            ' example, the literal is 3- followed by the four-digit year, which
                            ' matches the CONVERT of MONTH and YEAR.
                            Me.ViewState("Current") = Me.ViewState("Current").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                            Me.ViewState("31-60") = Me.ViewState("31-60").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                            Me.ViewState("61-90") = Me.ViewState("61-90").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                            Me.ViewState(">90") = Me.ViewState(">90").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                            sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' AND ")
                        End If

                        If Not filterdata.listPrincipal Is Nothing Then
                            ' Builds a quoted, comma-separated list and doubles any single quote
                            ' inside an item. Two items a and b'c give 'a','b''c'.
                            Dim results As String = ""
                            For Each item In filterdata.listPrincipal
                                If results = "" Then
                                    results = results + "'" + Replace(item, "'", "''") + "'"
                                Else
                                    results = results + ",'" + Replace(item, "'", "''") + "'"
                                End If
                            Next
                            Me.ViewState("Current") = Me.ViewState("Current").ToString.Replace("WHERE", "WHERE " & " p.principle_id " & " IN(" & results & " ) AND ")
                            Me.ViewState("31-60") = Me.ViewState("31-60").ToString.Replace("WHERE", "WHERE " & " p.principle_id " & " IN(" & results & " ) AND ")
                            Me.ViewState("61-90") = Me.ViewState("61-90").ToString.Replace("WHERE", "WHERE " & " p.principle_id " & " IN(" & results & " ) AND ")
                            Me.ViewState(">90") = Me.ViewState(">90").ToString.Replace("WHERE", "WHERE " & " p.principle_id " & " IN(" & results & " ) AND ")
                            ' The total query reads only from invoice I, so the first
                            ' project-based filter must also add the left join to project p. The
                            ' series queries receive only the condition.
                            sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", "left join project p on p.project_id=i.project_id WHERE " & " p.principle_id " & " IN(" & results & " ) AND ")
                        End If

                        If Not filterdata.listDepartment Is Nothing Then
                            Dim results As String = ""
                            For Each item In filterdata.listDepartment
                                If results = "" Then
                                    results = results + "'" + Replace(item, "'", "''") + "'"
                                Else
                                    results = results + ",'" + Replace(item, "'", "''") + "'"
                                End If
                            Next
                            Me.ViewState("Current") = Me.ViewState("Current").ToString.Replace("WHERE", "WHERE " & " P.department " & " IN(" & results & " ) AND ")
                            Me.ViewState("31-60") = Me.ViewState("31-60").ToString.Replace("WHERE", "WHERE " & " P.department " & " IN(" & results & " ) AND ")
                            Me.ViewState("61-90") = Me.ViewState("61-90").ToString.Replace("WHERE", "WHERE " & " P.department " & " IN(" & results & " ) AND ")
                            Me.ViewState(">90") = Me.ViewState(">90").ToString.Replace("WHERE", "WHERE " & " P.department " & " IN(" & results & " ) AND ")
                            ' Adds the project join only if the principal filter has not already
                            ' added it, so p is joined once.
                            If filterdata.listPrincipal Is Nothing Then
                                sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", " left join project p on p.project_id=i.project_id WHERE " & " P.department " & " IN(" & results & " ) AND ")
                            Else
                                sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", "WHERE " & " P.department " & " IN(" & results & " ) AND ")
                            End If
                        End If

                        If filterdata.activeProjects = True Then
                            ' Quotes in the session user id are doubled before the id goes into
                            ' the SQL literal.
                            Dim safeUserId As String = Convert.ToString(Session("gs_user_id")).Replace("'", "''")
                            ' Here the replacement puts an INNER JOIN to PROJECT_MEMBER in front
                            ' of WHERE. This limits rows to projects the current user belongs to
                            ' whose status is Active. As the last rewrite, the join lands after
                            ' any left join added above and before the stacked conditions.
                            Me.ViewState("Current") = Me.ViewState("Current").ToString.Replace("WHERE", "" _
                       & "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & safeUserId & "' AND PM.Project_ID=P.Project_ID " _
                       & " WHERE P.Status = 'Active' AND ")
                            Me.ViewState("31-60") = Me.ViewState("31-60").ToString.Replace("WHERE", "" _
                           & "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & safeUserId & "' AND PM.Project_ID=P.Project_ID " _
                           & " WHERE P.Status = 'Active' AND ")
                            Me.ViewState("61-90") = Me.ViewState("61-90").ToString.Replace("WHERE", "" _
                           & "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & safeUserId & "' AND PM.Project_ID=P.Project_ID " _
                           & " WHERE P.Status = 'Active' AND ")
                            Me.ViewState(">90") = Me.ViewState(">90").ToString.Replace("WHERE", "" _
                           & "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & safeUserId & "' AND PM.Project_ID=P.Project_ID " _
                           & " WHERE P.Status = 'Active' AND ")

                            ' Adds the project join only when neither list filter has added it.
                            If filterdata.listPrincipal Is Nothing AndAlso filterdata.listDepartment Is Nothing Then
                                sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", " left join project p on p.project_id=i.project_id" _
                                     & "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & safeUserId & "' " _
                                     & "AND PM.Project_ID=P.Project_ID " _
                                     & " WHERE P.Status = 'Active' AND ")
                            Else
                                sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", "" _
                                     & "  INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & safeUserId & "' " _
                                     & "AND PM.Project_ID=P.Project_ID " _
                                     & " WHERE P.Status = 'Active' AND ")
                            End If
                        End If

                        Series1.Points.Clear()
                        Series2.Points.Clear()
                        Series3.Points.Clear()
                        Series4.Points.Clear()

                        ' Only the filtered path clears the chart's series collection before the
                        ' four series built here are added.
                        AR_Chart.Series.Clear()
                    Else
                        ' Default window runs from the same day one year back to today, written as
                        ' yyyyMMdd literals.
                        Me.ViewState("Current") = Me.ViewState("Current").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Date.Today).ToString("yyyyMMdd") & "' AND '" & Date.Today.ToString("yyyyMMdd") & "' AND ")
                        Me.ViewState("31-60") = Me.ViewState("31-60").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Date.Today).ToString("yyyyMMdd") & "' AND '" & Date.Today.ToString("yyyyMMdd") & "' AND ")
                        Me.ViewState("61-90") = Me.ViewState("61-90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Date.Today).ToString("yyyyMMdd") & "' AND '" & Date.Today.ToString("yyyyMMdd") & "' AND ")
                        Me.ViewState(">90") = Me.ViewState(">90").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Date.Today).ToString("yyyyMMdd") & "' AND '" & Date.Today.ToString("yyyyMMdd") & "' AND ")
                        sqlExtendedFilters = sqlExtendedFilters.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Date.Today).ToString("yyyyMMdd") & "' AND '" & Date.Today.ToString("yyyyMMdd") & "' AND ")
                    End If

                    ' Every series gets one zero-valued point for each of the four bucket labels,
                    ' in this order, so point index n belongs to bucket n on the X axis. Each
                    ' series later fills in only its own index, so each stacked column shows one
                    ' coloured segment.
                    Dim arraySeries = New System.Collections.ArrayList()
                    arraySeries.Add("0-30")
                    arraySeries.Add("31-60")
                    arraySeries.Add("61-90")
                    arraySeries.Add(">90")

                    Dim Series_count As Integer
                    For Series_count = 0 To arraySeries.Count - 1
                        Series1.Points.AddXY(arraySeries(Series_count), New Object() {0})
                        Series2.Points.AddXY(arraySeries(Series_count), New Object() {0})
                        Series3.Points.AddXY(arraySeries(Series_count), New Object() {0})
                        Series4.Points.AddXY(arraySeries(Series_count), New Object() {0})
                    Next

                    ' Runs the rewritten Current query. If it returns several rows, the last TOTAL
                    ' wins; with no rows, the point stays at 0. The tooltip shows the amount in
                    ' currency format with two decimals.
                    dr = sqlNative.ExecuteSqlReader(Me.ViewState("Current"))
                    While dr.Read()
                        Series1.Points(0).SetValueY(New Object() {dr("TOTAL")})
                        Series1.Points(0).ToolTip = AOCulture.gf_ApplyCurrencyFormat(dr("TOTAL"), 2)
                    End While
                    dr.Close()

                    ' Same pattern for 31-60 at index 1; 61-90 and over-90 follow at indexes 2 and
                    ' 3.
                    dr_30 = sqlNative.ExecuteSqlReader(Me.ViewState("31-60"))
                    While dr_30.Read()
                        Series2.Points(1).SetValueY(New Object() {dr_30("TOTAL")})
                        Series2.Points(1).ToolTip = AOCulture.gf_ApplyCurrencyFormat(dr_30("TOTAL"), 2)
                    End While
                    dr_30.Close()

                    ' 61-90 bucket: the result lands on point 2 of Series3 only.
                    dr_60 = sqlNative.ExecuteSqlReader(Me.ViewState("61-90"))
                    While dr_60.Read()
                        Series3.Points(2).SetValueY(New Object() {dr_60("TOTAL")})
                        Series3.Points(2).ToolTip = AOCulture.gf_ApplyCurrencyFormat(dr_60("TOTAL"), 2)
                    End While
                    dr_60.Close()

                    ' Over-90 bucket: the result lands on point 3 of Series4 only.
                    dr_90 = sqlNative.ExecuteSqlReader(Me.ViewState(">90"))
                    While dr_90.Read()
                        Series4.Points(3).SetValueY(New Object() {dr_90("TOTAL")})
                        Series4.Points(3).ToolTip = AOCulture.gf_ApplyCurrencyFormat(dr_90("TOTAL"), 2)
                    End While
                    dr_90.Close()

                    ' Series are added in bucket order, which sets their stacking and legend
                    ' order.
                    AR_Chart.Series.Add(Series1)
                    AR_Chart.Series.Add(Series2)
                    AR_Chart.Series.Add(Series3)
                    AR_Chart.Series.Add(Series4)

                    ' Closes the total clause. With no filter, the whole clause is just the
                    ' finalized check. Otherwise the clause already ends in AND, so appending
                    ' flag_finalized=1 completes it, for example WHERE <dates> AND
                    ' flag_finalized=1.
                    If sqlExtendedFilters = "WHERE" Then
                        sqlExtendedFilters = "where flag_finalized=1"
                    Else
                        sqlExtendedFilters = sqlExtendedFilters + "  flag_finalized=1"
                    End If

                    ' Sums invoice_remaining over the filtered, finalized invoices, rounded to two
                    ' places. It returns 0 instead of NULL when no invoice matches.
                    Dim total = mdlData.gf_ExecuteQueryScalar("SELECT CASE WHEN ROUND(SUM(invoice_remaining),2) IS NULL THEN 0 ELSE ROUND(SUM(invoice_remaining),2) END AS TOTAL FROM invoice I  " + sqlExtendedFilters, Session("cnGlobal"))

                    ' A non-numeric result is shown as a zero total before currency formatting.
                    If Not IsNumeric(total) Then total = "0"
                    total = AOCulture.gf_ApplyCurrencyFormat(total, 2)
                    AR_Chart.ChartAreas("chartArea").AxisX.Title = "Total Receivables: " + total
                    ' The Y-axis title uses the culture's currency symbol.
                    AR_Chart.ChartAreas("chartArea").AxisY.Title = AOCulture.gf_getCurrencySymbol() + " Invoiced"
                    ' Vertical grid lines are turned off so the four columns stand apart.
                    AR_Chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
                End If
            End If
        Catch ex As Exception
            ' The error is logged and the chart keeps any series already added.
            gp_ExceptionHandler(ex)
        Finally
            ' Readers are closed here too, so one that was open when an exception hit is not left
            ' holding the connection. The Catch logs the error and leaves the chart as far as it got.
            f_dt = Nothing
            If dr IsNot Nothing Then dr.Close()
            If dr_30 IsNot Nothing Then dr_30.Close()
            If dr_60 IsNot Nothing Then dr_60.Close()
            If dr_90 IsNot Nothing Then dr_90.Close()
        End Try

    End Function


End Class
