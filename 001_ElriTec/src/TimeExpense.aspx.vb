Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Web

Imports System.Data
Imports System.Data.SqlClient
Public Class TimeExpense
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Built fresh on every chart build; it runs each series query and hands back an open reader,
    ''' while the chart definitions and the month list are read through the session connection
    ''' instead.
    ''' </summary>
    Private f_sqlNative As SQLNative
    ''' <summary>
    ''' Holds the chart definition rows, with columns chart_id, chart_name, series_sql_query and
    ''' series_label in that order. It is cached in Session("dt_TE") because a new page instance,
    ''' with this field reset, serves each request.
    ''' </summary>
    Private f_dt As DataTable = Nothing
    ''' <summary>
    ''' Text of the definition query, which is built and run only on the first, non-postback load.
    ''' </summary>
    Private f_sql As String = ""
    ''' <summary>
    ''' The chart is rebuilt on every request, postbacks included, so changed filters show up as
    ''' soon as the page returns.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        fp_BuildTimeExpenseChart()
    End Sub
    ''' <summary>
    ''' Fills chart_time_expense with five column series (Charge, No Charge, Internal, Reimb,
    ''' Non-Reimb) plotted over a shared month axis. Each series query is SQL text stored in the
    ''' database and rewritten here with filter conditions before it runs.
    ''' </summary>
    Private Function fp_BuildTimeExpenseChart()

        f_sqlNative = New SQLNative

        Const chartID As String = "281CD783-2A42-4F31-ADAB-7F29CC6C61CA"

        ' Save the filter data into the RT Filters object
        Dim chartFtrs As New ChartFilters
        ' Saved filters for this one chart ID; their hasFilters flag decides below whether the
        ' default one-year range is used.
        Dim fltrs As chartRTFilters = chartFtrs.LoadFilterData(chartID)
        ' Declared outside the Try so the Catch can close whichever reader is still open when an
        ' error occurs.
        Dim rdr As SqlClient.SqlDataReader = Nothing
        Try
            ' The comparison upper-cases the flavor name first, so it ignores case. Any other
            ' flavor leaves the chart empty.
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "ENTERPRISE" Then
                If Page.IsPostBack = False Then


                    f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id WHERE chart.chart_id='" & chartID & "' ORDER By chart_name ASC;"
                    ' One row per stored series. The Select calls further down need a row for each
                    ' of six labels: UnionQuery, Charge, No Charge, Reimb. - Expenses, Non-Reimb.
                    ' - Expenses and Internal.
                    f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), f_sql)

                    Session("dt_TE") = f_dt
                End If
                ' Postbacks rely on the Session copy. If it is absent or has no rows, the function
                ' returns and no series are added.
                If Session("dt_TE") Is Nothing OrElse CType(Session("dt_TE"), DataTable).Rows.Count = 0 Then
                    Exit Function
                Else
                    f_dt = CType(Session("dt_TE"), DataTable)

                End If
                Dim fees_charge As New System.Web.UI.DataVisualization.Charting.Series
                Dim fees_No_charge As New System.Web.UI.DataVisualization.Charting.Series
                Dim fees_Reimb As New System.Web.UI.DataVisualization.Charting.Series
                Dim fees_Non_Reimb As New System.Web.UI.DataVisualization.Charting.Series
                Dim fees_Internal As New System.Web.UI.DataVisualization.Charting.Series

                fees_charge.LegendText = "Charge"

                fees_charge.ChartType = DataVisualization.Charting.SeriesChartType.Column
                fees_charge.Color = System.Drawing.ColorTranslator.FromHtml("#2F9143")
                fees_charge.BackSecondaryColor = System.Drawing.ColorTranslator.FromHtml("#96C440")
                fees_charge.BackGradientStyle = System.Web.UI.DataVisualization.Charting.GradientStyle.TopBottom
                fees_No_charge.LegendText = "No Charge"
                fees_No_charge.Color = Drawing.Color.Red
                fees_No_charge.ChartType = DataVisualization.Charting.SeriesChartType.Column
                fees_Internal.LegendText = "Internal"
                fees_Internal.ChartType = DataVisualization.Charting.SeriesChartType.Column
                fees_Internal.Color = System.Drawing.ColorTranslator.FromHtml("#3D89C8")
                fees_Internal.BackSecondaryColor = System.Drawing.ColorTranslator.FromHtml("#28AAE6")
                fees_Internal.BackGradientStyle = System.Web.UI.DataVisualization.Charting.GradientStyle.TopBottom

                fees_Reimb.LegendText = "Reimb"
                fees_Reimb.ChartType = DataVisualization.Charting.SeriesChartType.Column
                fees_Reimb.Color = System.Drawing.ColorTranslator.FromHtml("#00d300")

                fees_Non_Reimb.LegendText = "Non-Reimb"
                fees_Non_Reimb.Color = System.Drawing.ColorTranslator.FromHtml("#E46E17")
                fees_Non_Reimb.ChartType = DataVisualization.Charting.SeriesChartType.Column

                Dim sql_select_charge As String
                Dim sql_select_noCharge As String
                Dim sql_select_Reimb As String
                Dim sql_select_NonReimb As String
                Dim sql_select_Internal As String
                Dim sql_select_Union As String
                Dim sql_where As String = "WHERE"

                ' ItemArray(2) is series_sql_query, the third column of the definition query. If a
                ' label has no row, Select returns an empty array, indexing (0) throws, and the
                ' Catch handles it.
                sql_select_Union = f_dt.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString
                sql_select_charge = f_dt.Select("series_label='Charge'")(0).ItemArray(2).ToString
                sql_select_noCharge = f_dt.Select("series_label='No Charge'")(0).ItemArray(2).ToString
                sql_select_Reimb = f_dt.Select("series_label='Reimb. - Expenses'")(0).ItemArray(2).ToString
                sql_select_NonReimb = f_dt.Select("series_label='Non-Reimb. - Expenses'")(0).ItemArray(2).ToString
                sql_select_Internal = f_dt.Select("series_label='Internal'")(0).ItemArray(2).ToString

                ' Three routes: a postback raised by btnSaveFilters always applies the saved
                ' filters, even when there are none. Any other postback, or a first load, falls
                ' back to the default range when no filters are saved.
                If Request(postEventSourceID) IsNot Nothing Then

                    If Not Request(postEventSourceID).Equals("btnSaveFilters") Then     '-- if the filter should be editted

                        If Not fltrs.hasFilters Then
                            GoTo SetDefaultRequirements
                        End If

                    End If
                Else

                    ' first time load - default to bringing back past year of data
                    If Not fltrs.hasFilters Then
                        GoTo SetDefaultRequirements
                    End If

                End If


                '// define FROM date filter
                If fltrs.fromDate IsNot Nothing AndAlso fltrs.toDate IsNot Nothing Then
                    ' Both dates must be present and non-empty; a lone from or to date adds no
                    ' date condition at all.
                    If fltrs.fromDate.ToString <> "" AndAlso fltrs.toDate.ToString <> "" Then
                        sql_where = "WHERE TE.Slip_Date BETWEEN '" & Replace(CStr(AOCulture.gf_ConvertToSystemDate(fltrs.fromDate)), "'", "''") & "' AND '" & Replace(CStr(AOCulture.gf_ConvertToSystemDate(fltrs.toDate)), "'", "''") & "' AND "
                        ' String.Replace is case-sensitive and swaps every "WHERE" in the query
                        ' text, subqueries included, so each condition is inserted right after
                        ' each WHERE keyword. For example, "... WHERE X=1" becomes "... WHERE
                        ' TE.Slip_Date BETWEEN 'a' AND 'b' AND X=1". The replacement text is not
                        ' scanned again, so the new WHERE is not doubled.
                        sql_select_charge = sql_select_charge.Replace("WHERE", sql_where)
                        sql_select_noCharge = sql_select_noCharge.Replace("WHERE", sql_where)
                        sql_select_Union = sql_select_Union.Replace("WHERE", sql_where)
                        sql_select_Reimb = sql_select_Reimb.Replace("WHERE", sql_where)
                        sql_select_NonReimb = sql_select_NonReimb.Replace("WHERE", sql_where)
                        sql_select_Internal = sql_select_Internal.Replace("WHERE", sql_where)
                    End If
                End If

                '// define user filtering
                If fltrs.listUsers IsNot Nothing Then
                    Dim userFilter As String = ""
                    ' Joins the IDs into a quoted, comma-separated list with embedded quotes
                    ' doubled. Users u1 and o'k give 'u1','o''k'.
                    For Each usr As String In fltrs.listUsers

                        If userFilter = "" Then
                            userFilter = userFilter & "'" & Replace(usr, "'", "''") & "'"
                        Else
                            userFilter = userFilter & ",'" & Replace(usr, "'", "''") & "'"
                        End If

                    Next
                    ' Because this Replace runs after the date filter, the user condition lands
                    ' ahead of it: WHERE TE.User_ID IN(...) AND TE.Slip_Date BETWEEN ... AND X=1.
                    ' The text assumes each stored query uses the alias TE.
                    sql_where = "WHERE TE.User_ID  IN(" & userFilter & " ) AND "
                    sql_select_Union = sql_select_Union.Replace("WHERE", sql_where)
                    sql_select_charge = sql_select_charge.Replace("WHERE", sql_where)
                    sql_select_noCharge = sql_select_noCharge.Replace("WHERE", sql_where)
                    sql_select_Reimb = sql_select_Reimb.Replace("WHERE", sql_where)
                    sql_select_NonReimb = sql_select_NonReimb.Replace("WHERE", sql_where)
                    sql_select_Internal = sql_select_Internal.Replace("WHERE", sql_where)
                End If
                '// define department filtering
                If fltrs.listDepartment IsNot Nothing Then
                    Dim deptFilter As String = ""
                    For Each dept As String In fltrs.listDepartment

                        If deptFilter = "" Then
                            deptFilter = deptFilter & "'" & Replace(dept, "'", "''") & "'"
                        Else
                            deptFilter = deptFilter & ",'" & Replace(dept, "'", "''") & "'"
                        End If

                    Next
                    ' Same stacking as the user filter. The condition refers to alias P, so every
                    ' stored query must join a table under that alias.
                    sql_where = "WHERE  P.department  IN(" & deptFilter & " ) AND "
                    sql_select_Union = sql_select_Union.Replace("WHERE", sql_where)
                    sql_select_charge = sql_select_charge.Replace("WHERE", sql_where)
                    sql_select_noCharge = sql_select_noCharge.Replace("WHERE", sql_where)
                    sql_select_Reimb = sql_select_Reimb.Replace("WHERE", sql_where)
                    sql_select_NonReimb = sql_select_NonReimb.Replace("WHERE", sql_where)
                    sql_select_Internal = sql_select_Internal.Replace("WHERE", sql_where)
                End If

                ' Series are cleared here only on the saved-filter path; the GoTo jumps below skip
                ' these lines.
                fees_charge.Points.Clear()
                fees_No_charge.Points.Clear()
                fees_No_charge.Points.Clear()
                fees_Reimb.Points.Clear()
                fees_Non_Reimb.Points.Clear()
                fees_Internal.Points.Clear()

                chart_time_expense.Series.Clear()

                ' Jumps past the default date range, so saved filters and the default range never
                ' both apply.
                GoTo ApplyCommonFilters
SetDefaultRequirements:         '// default object requirements

                ' Default window runs from one year before today through today. The dates use
                ' invariant yyyyMMdd with no separators, so SQL Server reads them the same under
                ' any server culture.
                sql_where = "WHERE TE.Slip_Date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND "

                sql_select_Union = sql_select_Union.Replace("WHERE", sql_where)
                sql_select_charge = sql_select_charge.Replace("WHERE", sql_where)
                sql_select_noCharge = sql_select_noCharge.Replace("WHERE", sql_where)
                sql_select_Reimb = sql_select_Reimb.Replace("WHERE", sql_where)
                sql_select_NonReimb = sql_select_NonReimb.Replace("WHERE", sql_where)
                sql_select_Internal = sql_select_Internal.Replace("WHERE", sql_where)

' Both routes meet here. The active-project and current-month options apply on top of either saved
' or default filters.
ApplyCommonFilters:
                If fltrs.activeProjects Then
                    ' This replacement puts an INNER JOIN before the WHERE, limiting rows to
                    ' projects where the session user is a member and P.Status is Active. It only
                    ' yields valid SQL when each WHERE directly follows the FROM/JOIN part of its
                    ' query.
                    sql_where = " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND "
                    sql_select_Union = sql_select_Union.Replace("WHERE", sql_where)
                    sql_select_charge = sql_select_charge.Replace("WHERE", sql_where)
                    sql_select_noCharge = sql_select_noCharge.Replace("WHERE", sql_where)
                    sql_select_Reimb = sql_select_Reimb.Replace("WHERE", sql_where)
                    sql_select_NonReimb = sql_select_NonReimb.Replace("WHERE", sql_where)
                    sql_select_Internal = sql_select_Internal.Replace("WHERE", sql_where)
                End If

                If fltrs.excludeCurrMonth Then                   '// add current month exclusion
                    ' Builds "month-year" strings on both sides with no leading zero, for example
                    ' 3-Y for month 3 of year Y. This matches SQL's MONTH and YEAR output
                    ' converted to varchar, so only rows from the current calendar month are
                    ' dropped.
                    sql_where = "WHERE CONVERT(varchar(100), MONTH(te.slip_date))+'-'+  Convert(varchar(100),YEAR(te.slip_date))  <> '" & System.DateTime.Now.Month & "-" & System.DateTime.Now.Year() & "' AND "
                    sql_select_Union = sql_select_Union.Replace("WHERE", sql_where)
                    sql_select_charge = sql_select_charge.Replace("WHERE", sql_where)
                    sql_select_noCharge = sql_select_noCharge.Replace("WHERE", sql_where)
                    sql_select_Reimb = sql_select_Reimb.Replace("WHERE", sql_where)
                    sql_select_NonReimb = sql_select_NonReimb.Replace("WHERE", sql_where)
                    sql_select_Internal = sql_select_Internal.Replace("WHERE", sql_where)
                End If


                ' The union query supplies the x-axis: one row per month, read through the
                ' MyMonthName column.
                Dim dt As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), sql_select_Union)
                ' Every series gets a zero point for every month in the same order, so a row index
                ' in dt is also a point index in each series. Months with no data for a series
                ' stay at zero.
                For i As Integer = 0 To dt.Rows.Count - 1
                    fees_charge.Points.AddXY(dt.Rows(i).Item("MyMonthName"), 0)
                    fees_No_charge.Points.AddXY(dt.Rows(i).Item("MyMonthName"), 0)
                    fees_Reimb.Points.AddXY(dt.Rows(i).Item("MyMonthName"), 0)
                    fees_Non_Reimb.Points.AddXY(dt.Rows(i).Item("MyMonthName"), 0)
                    fees_Internal.Points.AddXY(dt.Rows(i).Item("MyMonthName"), 0)
                Next


                ' display charting data only if a charge status was selected by the filter
                If fltrs.chargeStatus = chartRTFilters.ChargeCats.Charge OrElse fltrs.chargeStatus = chartRTFilters.ChargeCats.All Then

                    ' Charge and No Charge run only when the charge-status filter selects them or
                    ' All; otherwise those series keep their zero points.
                    rdr = f_sqlNative.ExecuteSqlReader(sql_select_charge)
                    Dim row_index As Integer
                    While rdr.Read
                        ' Finds the reader's month in dt, quoting it with Chr(39), and uses that
                        ' row's position as the point index. A month missing from the union result
                        ' makes (0) throw into the Catch.
                        row_index = dt.Rows.IndexOf(dt.Select("MyMonthName=" & Chr(39) & rdr("MyMonthName") & Chr(39) & "")(0))
                        fees_charge.Points(row_index).SetValueY(rdr("FEES"))
                        ' The tooltip shows the same FEES value passed through
                        ' gf_ApplyCurrencyFormat with 2 as its second argument.
                        fees_charge.Points(row_index).ToolTip = AOCulture.gf_ApplyCurrencyFormat(rdr("FEES"), 2)
                    End While
                    ' Close the reader
                    rdr.Close()
                End If
                If fltrs.chargeStatus = chartRTFilters.ChargeCats.NoCharge OrElse fltrs.chargeStatus = chartRTFilters.ChargeCats.All Then
                    rdr = f_sqlNative.ExecuteSqlReader(sql_select_noCharge)
                    While rdr.Read
                        Dim row_index As Integer
                        row_index = dt.Rows.IndexOf(dt.Select("MyMonthName=" & Chr(39) & rdr("MyMonthName") & Chr(39) & "")(0))
                        fees_No_charge.Points(row_index).SetValueY(rdr("FEES"))
                        fees_No_charge.Points(row_index).ToolTip = AOCulture.gf_ApplyCurrencyFormat(rdr("FEES"), 2)
                    End While
                    ' Close the reader
                    rdr.Close()

                End If
                'Internal 
                rdr = f_sqlNative.ExecuteSqlReader(sql_select_Internal)
                ' Internal has no filter check, so its query runs on every build that reaches this
                ' point.
                While rdr.Read
                    Dim row_index As Integer
                    row_index = dt.Rows.IndexOf(dt.Select("MyMonthName=" & Chr(39) & rdr("MyMonthName") & Chr(39) & "")(0))
                    fees_Internal.Points(row_index).SetValueY(rdr("FEES"))
                    fees_Internal.Points(row_index).ToolTip = AOCulture.gf_ApplyCurrencyFormat(rdr("FEES"), 2)
                End While
                ' Close the reader
                rdr.Close()

                ' The reimbursement filter gates the two expense series the same way the charge
                ' filter gates fees: Reimbursable, NonReimbursable or All.
                If fltrs.reimbStatus = chartRTFilters.ReimbCats.Reimbursable OrElse fltrs.reimbStatus = chartRTFilters.ReimbCats.All Then

                    rdr = f_sqlNative.ExecuteSqlReader(sql_select_Reimb)
                    While rdr.Read
                        Dim row_index As Integer
                        row_index = dt.Rows.IndexOf(dt.Select("MyMonthName=" & Chr(39) & rdr("MyMonthName") & Chr(39) & "")(0))
                        fees_Reimb.Points(row_index).SetValueY(rdr("FEES"))
                        fees_Reimb.Points(row_index).ToolTip = AOCulture.gf_ApplyCurrencyFormat(rdr("FEES"), 2)
                    End While
                    ' Close the reader
                    rdr.Close()

                End If

                If fltrs.reimbStatus = chartRTFilters.ReimbCats.NonReimbursable OrElse fltrs.reimbStatus = chartRTFilters.ReimbCats.All Then
                    rdr = f_sqlNative.ExecuteSqlReader(sql_select_NonReimb)
                    While rdr.Read
                        Dim row_index As Integer
                        row_index = dt.Rows.IndexOf(dt.Select("MyMonthName=" & Chr(39) & rdr("MyMonthName") & Chr(39) & "")(0))
                        fees_Non_Reimb.Points(row_index).SetValueY(rdr("FEES"))

                        fees_Non_Reimb.Points(row_index).ToolTip = AOCulture.gf_ApplyCurrencyFormat(rdr("FEES"), 2)
                    End While
                    ' Close the reader
                    rdr.Close()
                End If


                ' add all charting series
                chart_time_expense.Series.Add(fees_charge)
                ' Series are added in the order Charge, No Charge, Internal, Reimb, Non-Reimb, and
                ' the chart uses this order for drawing and for the legend.
                chart_time_expense.Series.Add(fees_No_charge)
                chart_time_expense.Series.Add(fees_Internal)
                chart_time_expense.Series.Add(fees_Reimb)
                chart_time_expense.Series.Add(fees_Non_Reimb)

                chart_time_expense.ChartAreas("chartArea").AxisX.Title = "Month/Year"
                ' The y-axis title starts with the currency symbol from AOCulture, matching the
                ' currency format used in the tooltips.
                chart_time_expense.ChartAreas("chartArea").AxisY.Title = AOCulture.gf_getCurrencySymbol & " Amount"

                chart_time_expense.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False


            End If
        Catch ex As Exception
            ' Closes any reader left open by an error in the middle of a loop. Closing a
            ' SqlDataReader that is already closed does nothing, so this is harmless after a
            ' normal Close.
            If Not rdr Is Nothing Then rdr.Close()
            ' Errors are passed to gp_ExceptionHandler rather than rethrown, so the page still
            ' renders, with whatever series were added before the failure.
            gp_ExceptionHandler(ex)
        Finally
        End Try

    End Function


End Class
