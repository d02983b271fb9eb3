' Builds a column chart of monthly hours, split into Charge, No Charge and Internal series, on
' every page load, but only for the "ENTERPRISE" product flavor. On the first request it reads the
' chart's series definitions into a DataTable and caches it in Session("dt_HRs"); postbacks reuse
' that cache. Saved filters, or a default one-year window, are spliced into each stored query by
' replacing its "WHERE" keyword with a longer clause that ends in "AND". A union query gives the
' month rows that fix point positions, and the per-series queries then set Y values at the
' matching months.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI.DataVisualization
Imports System.Web.UI.DataVisualization.Charting



Partial Public Class HumanResources
    Inherits System.Web.UI.Page

    Private nativeSql As SQLNative

    ''' <summary>
    ''' Filled from the definition query on the first load, then always reassigned from the session
    ''' cache before use.
    ''' </summary>
    Dim f_dt As DataTable = Nothing
    Dim f_sql As String = ""

    ''' <summary>
    ''' The chart is rebuilt on postbacks too, because its series exist only when this code adds
    ''' them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        fp_BuildHoursChart()
    End Sub


    ''' <summary>
    ''' Returns 0 for other editions and Nothing otherwise. Any exception is swallowed after the
    ''' reader is closed, which leaves the chart without the new series.
    ''' </summary>
    Private Function fp_BuildHoursChart() As Object
        Dim reader As SqlDataReader = Nothing
        nativeSql = New SQLNative

        Dim filter As New ChartFilters
        Dim f As chartRTFilters

        ' Saved filter settings for the same chart id that the definition query below selects.
        f = filter.LoadFilterData("8F517A2F-664D-493F-8126-39B14DEEB9BE")

        Try
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper <> "ENTERPRISE" Then
                Return 0
            End If

            ' Only the first request hits the definition tables. If the session cache is later
            ' lost, the check below returns before drawing anything.
            If Not Page.IsPostBack Then
                f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart " &
                      "INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id " &
                      "WHERE chart.chart_id='8F517A2F-664D-493F-8126-39B14DEEB9BE' ORDER By chart_name ASC;"
                f_dt = gf_GetDataTable2(Session("cnGlobal"), f_sql)
                Session("dt_HRs") = f_dt
            End If

            If Session("dt_HRs") Is Nothing OrElse Session("dt_HRs").Rows.Count = 0 Then
                Return Nothing
            End If
            f_dt = Session("dt_HRs")


            Dim sr_Charge As New Series
            Dim sr_NoCharge As New Series
            Dim sr_Internal As New Series
            Dim sFilter As String
            sr_Charge.LegendText = "Charge"
            sr_Charge.ChartType = SeriesChartType.Column
            sr_Charge.Color = ColorTranslator.FromHtml("#2F9143")
            sr_Charge.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")
            sr_Charge.BackGradientStyle = GradientStyle.TopBottom
            sr_NoCharge.LegendText = "No Charge"
            sr_NoCharge.Color = Drawing.Color.Red
            sr_NoCharge.ChartType = SeriesChartType.Column



            sr_Internal.LegendText = "Internal"
            sr_Internal.ChartType = SeriesChartType.Column
            sr_Internal.Color = ColorTranslator.FromHtml("#3D89C8")
            sr_Internal.BackSecondaryColor = ColorTranslator.FromHtml("#28AAE6")
            sr_Internal.BackGradientStyle = GradientStyle.TopBottom

            'map series by name
            Dim s_QueryCmd As String = f_dt.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString
            Dim s_QueryCmdDollar As String = f_dt.Select("series_label='Charge'")(0).ItemArray(2).ToString
            Dim s_QueryCmdNoCharge As String = f_dt.Select("series_label='No Charge'")(0).ItemArray(2).ToString
            Dim s_QueryCmdInternal As String = f_dt.Select("series_label='Internal'")(0).ItemArray(2).ToString

            ' Every branch below overwrites this before it is used.
            Dim sFilter2 As String = "WHERE"

            ' Custom filters apply when the postback came from btnSaveFilters or stored filters
            ' exist; otherwise the default one-year window is used.
            If (Request(postEventSourceID) IsNot Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters")) OrElse f.hasFilters Then
                'set custom filters for report

                If f.fromDate IsNot Nothing AndAlso f.toDate IsNot Nothing AndAlso f.fromDate.ToString <> "" AndAlso f.toDate.ToString <> "" Then
                    ' Replace rewrites every "WHERE" (case-sensitive) in each query. Filters
                    ' stack: after this, the user filter turns "WHERE TE.Slip_Date ..." into
                    ' "WHERE TE.User_ID IN(...) AND TE.Slip_Date ...". Each stored query must
                    ' therefore use the aliases TE and P.
                    sFilter2 = "WHERE TE.Slip_Date BETWEEN '" & gf_ConvertToSystemDate(f.fromDate) & "' AND '" & gf_ConvertToSystemDate(f.toDate) & "' AND "
                    s_QueryCmdDollar = s_QueryCmdDollar.Replace("WHERE", sFilter2)
                    s_QueryCmdNoCharge = s_QueryCmdNoCharge.Replace("WHERE", sFilter2)
                    s_QueryCmd = s_QueryCmd.Replace("WHERE", sFilter2)
                    s_QueryCmdInternal = s_QueryCmdInternal.Replace("WHERE", sFilter2)
                End If

                If f.listUsers IsNot Nothing Then
                    Dim s_users As String = ""
                    ' Builds a quoted, comma-separated list with single quotes doubled, e.g. users
                    ' a and O'Neil give 'a','O''Neil'.
                    For Each user As String In f.listUsers
                        If s_users = "" Then
                            s_users &= "'" & Replace(user, "'", "''") & "'"
                        Else
                            s_users &= ",'" & Replace(user, "'", "''") & "'"
                        End If
                    Next
                    sFilter2 = "WHERE TE.User_ID  IN(" & s_users & " ) AND "
                    s_QueryCmd = s_QueryCmd.Replace("WHERE", sFilter2)
                    s_QueryCmdDollar = s_QueryCmdDollar.Replace("WHERE", sFilter2)
                    s_QueryCmdNoCharge = s_QueryCmdNoCharge.Replace("WHERE", sFilter2)

                    s_QueryCmdInternal = s_QueryCmdInternal.Replace("WHERE", sFilter2)
                End If

                ' Same list building for departments, filtered on the project alias P.
                If f.listDepartment IsNot Nothing Then
                    Dim sDept As String = ""
                    For Each dept In f.listDepartment
                        If sDept = "" Then
                            sDept &= "'" & Replace(dept, "'", "''") & "'"
                        Else
                            sDept &= ",'" & Replace(dept, "'", "''") & "'"
                        End If
                    Next
                    sFilter2 = "WHERE  P.department  IN(" & sDept & " ) AND "
                    s_QueryCmd = s_QueryCmd.Replace("WHERE", sFilter2)
                    s_QueryCmdDollar = s_QueryCmdDollar.Replace("WHERE", sFilter2)
                    s_QueryCmdNoCharge = s_QueryCmdNoCharge.Replace("WHERE", sFilter2)
                    s_QueryCmdInternal = s_QueryCmdInternal.Replace("WHERE", sFilter2)
                End If

                ' Empties the chart's series collection so that only the three series added at the
                ' end are shown.
                sr_Charge.Points.Clear()
                sr_NoCharge.Points.Clear()
                sr_Internal.Points.Clear()
                chart_Hrs.Series.Clear()
            Else
                ' set default last year
                sFilter2 = "WHERE TE.Slip_Date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' AND "
                s_QueryCmd = s_QueryCmd.Replace("WHERE", sFilter2)
                s_QueryCmdDollar = s_QueryCmdDollar.Replace("WHERE", sFilter2)
                s_QueryCmdNoCharge = s_QueryCmdNoCharge.Replace("WHERE", sFilter2)
                s_QueryCmdInternal = s_QueryCmdInternal.Replace("WHERE", sFilter2)
            End If

            ' Applies on either path. The join text is placed just before WHERE, so it lands after
            ' the query's own FROM/JOIN list and limits rows to active projects the session user
            ' belongs to.
            If f.activeProjects Then
                sFilter2 = " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND "
                s_QueryCmd = s_QueryCmd.Replace("WHERE", sFilter2)
                s_QueryCmdDollar = s_QueryCmdDollar.Replace("WHERE", sFilter2)
                s_QueryCmdNoCharge = s_QueryCmdNoCharge.Replace("WHERE", sFilter2)
                s_QueryCmdInternal = s_QueryCmdInternal.Replace("WHERE", sFilter2)
            End If

            If f.excludeCurrMonth Then
                ' Compares a "month-year" string built in SQL with the server clock's month and
                ' year, both without a leading zero (e.g. "3-" followed by the four-digit year),
                ' so rows from the current month are dropped.
                sFilter = "WHERE CONVERT(varchar(100), MONTH(te.slip_date))+'-'+  Convert(varchar(100),YEAR(te.slip_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND "
                s_QueryCmd = s_QueryCmd.Replace("WHERE", sFilter)
                s_QueryCmdDollar = s_QueryCmdDollar.Replace("WHERE", sFilter)
                s_QueryCmdNoCharge = s_QueryCmdNoCharge.Replace("WHERE", sFilter)
                s_QueryCmdInternal = s_QueryCmdInternal.Replace("WHERE", sFilter)
            End If


            ' Each row of the union result is one MyMonthName, and the row order sets the x-axis
            ' order.
            Dim dt As DataTable = gf_GetDataTable2(Session("cnGlobal"), s_QueryCmd)
            Dim fld_Hours As Integer
            Dim fld_Internal As Integer
            Dim iFld As Integer

            ' bring up axis if no data
            For iFld = 0 To dt.Rows.Count - 1
                sr_Charge.Points.AddXY(dt.Rows(iFld).Item("MyMonthName"), 0)
                sr_NoCharge.Points.AddXY(dt.Rows(iFld).Item("MyMonthName"), 0)
                sr_Internal.Points.AddXY(dt.Rows(iFld).Item("MyMonthName"), 0)
            Next

            ' The Charge series is filled only when chargeStatus is Charge or All; otherwise it
            ' keeps its zero points.
            If f.chargeStatus = chartRTFilters.ChargeCats.Charge OrElse f.chargeStatus = chartRTFilters.ChargeCats.All Then
                reader = nativeSql.ExecuteSqlReader(s_QueryCmdDollar)
                While reader.Read
                    ' Finds the dt row with the same month name and uses its index as the point
                    ' index. A month absent from the union results makes Select return no row, and
                    ' (0) throws.
                    fld_Hours = dt.Rows.IndexOf(dt.Select("MyMonthName='" & reader.Item("MyMonthName") & "'")(0))
                    ' SetValueY overwrites the seeded zero. If a month appears twice in the
                    ' reader, the later value wins.
                    sr_Charge.Points(fld_Hours).SetValueY(reader.Item("Hours"))
                    sr_Charge.Points(fld_Hours).ToolTip = reader.Item("Hours")
                End While
                reader.Close()
            End If

            If f.chargeStatus = chartRTFilters.ChargeCats.NoCharge OrElse f.chargeStatus = chartRTFilters.ChargeCats.All Then
                reader = nativeSql.ExecuteSqlReader(s_QueryCmdNoCharge)
                While reader.Read
                    fld_Hours = dt.Rows.IndexOf(dt.Select("MyMonthName='" & reader.Item("MyMonthName") & "'")(0))
                    sr_NoCharge.Points(fld_Hours).SetValueY(reader.Item("Hours"))
                    sr_NoCharge.Points(fld_Hours).ToolTip = reader.Item("Hours")
                End While
                reader.Close()
            End If


            ' Internal is filled regardless of chargeStatus and takes its values from the FEES
            ' column.
            reader = nativeSql.ExecuteSqlReader(s_QueryCmdInternal)
            While reader.Read
                fld_Internal = dt.Rows.IndexOf(dt.Select("MyMonthName='" & reader.Item("MyMonthName") & "'")(0))
                sr_Internal.Points(fld_Internal).SetValueY(reader.Item("FEES"))
                sr_Internal.Points(fld_Internal).ToolTip = reader.Item("FEES")
            End While
            reader.Close()


            ' Series are added only after all queries have succeeded, in this fixed order.
            chart_Hrs.Series.Add(sr_Charge)
            chart_Hrs.Series.Add(sr_NoCharge)
            chart_Hrs.Series.Add(sr_Internal)

            ' A chart area named "chartArea" must exist on the chart control, or this lookup fails
            ' inside the Try.
            chart_Hrs.ChartAreas("chartArea").AxisX.Title = "Month/Year"
            chart_Hrs.ChartAreas("chartArea").AxisY.Title = "Hours"
            chart_Hrs.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False
        Catch ex As Exception
            ' Closes whichever reader was open when the failure happened. No series were added yet
            ' if the failure came before the Series.Add calls.
            If Not reader Is Nothing Then reader.Close()
        End Try

        Return Nothing
    End Function

End Class
