Imports BQTimeLock2014Net.ChartFilters
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
Imports Microsoft.VisualBasic

Partial Public Class Realisation
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Builds a stacked column chart of monthly efficiency on every page load, split into a Charge
    ''' series and a No Charge series. It first reads the chart's three stored SQL queries (labelled
    ''' Charge, No Charge and UnionQuery) from the chart tables into ViewState. It then rewrites
    ''' their WHERE clauses by plain text replacement, using either the user's saved filters or a
    ''' default one-year date range. The union query sets one zero point per month in both series,
    ''' and two readers then fill in the values, matched by MyMonthName.
    ''' </summary>
    Private sqlNative As SQLNative
    ''' <summary>
    ''' Holds the chart definition rows only for the duration of one build; the Finally block resets
    ''' it to Nothing.
    ''' </summary>
    Dim f_dt As System.Data.DataTable = Nothing
    Dim f_sql As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        fp_BuildRealizationChart()
    End Sub

    ''' <summary>
    ''' Declared as a Function but never returns a value; it works only through ViewState and the
    ''' Realization_Chart control.
    ''' </summary>
    Private Function fp_BuildRealizationChart()
        Dim dr As SqlDataReader = Nothing
        Dim dr2 As SqlDataReader = Nothing
        sqlNative = New SQLNative
        Dim cf As New ChartFilters
        ' Loads the saved filter settings for the same chart id that the definition query below
        ' selects, so both refer to one chart.
        Dim cheking As chartRTFilters = cf.LoadFilterData("1987C174-A270-481B-851C-950A984BC779") 'Realisation
        Try

            f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id WHERE chart.chart_id='1987C174-A270-481B-851C-950A984BC779' ORDER By chart_name ASC;"
            f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)
            ViewState("dt_Realization") = f_dt
            ' Exit Try still runs the Finally block, but the chart is left with no series and no
            ' axis settings.
            If f_dt Is Nothing OrElse f_dt.Rows.Count = 0 Then Exit Try

            Dim series_Charge As New Series
            Dim series_NoCharge As New Series


            series_Charge.LegendText = "Charge"
            series_Charge.ChartType = SeriesChartType.StackedColumn
            series_Charge.Color = ColorTranslator.FromHtml("#96C440")

            series_NoCharge.LegendText = "No Charge"
            series_NoCharge.ChartType = SeriesChartType.StackedColumn
            series_NoCharge.Color = ColorTranslator.FromHtml("#28AAE6")


            ' ItemArray(2) is series_sql_query, taken by its position in the SELECT list above. If
            ' no row has a given label, indexing (0) into the empty result throws, and the Catch
            ' block rethrows it.
            ViewState("FullQuery_Charge") = f_dt.Select("series_label='Charge'")(0).ItemArray(2).ToString
            ViewState("FullQuery_NoCharge") = f_dt.Select("series_label='No Charge'")(0).ItemArray(2).ToString
            ViewState("Unionquery") = f_dt.Select("series_label='UnionQuery'")(0).ItemArray(2).ToString


            ' When the post came from btnSaveFilters, the filter rules are applied even if
            ' hasFilters is false. Otherwise, a user with no saved filters falls through to the
            ' default date range.
            If Request(postEventSourceID) IsNot Nothing AndAlso Request(postEventSourceID).Equals("btnSaveFilters") Then
                'selection makes user 
            ElseIf Not cheking.hasFilters Then
                GoTo defaultFilter ' this is only when user doesnt have chart_filters definded rather than save them show default filter  
            End If

            ' Both dates must be present and non-empty; if only one is set, no date clause is
            ' added.
            If cheking.fromDate IsNot Nothing AndAlso cheking.toDate IsNot Nothing AndAlso cheking.fromDate.ToString <> "" AndAlso cheking.toDate.ToString <> "" Then
                'converting to the Client side format before Sending to SqlQuery format 
                Dim sFromDate As String = Replace(CStr(gf_ConvertToSystemDate(cheking.fromDate)), "'", "''")
                ' Doubling single quotes keeps each date inside its SQL string literal.
                Dim sToDate As String = Replace(CStr(gf_ConvertToSystemDate(cheking.toDate)), "'", "''")

                ' The replace only matches text written exactly as "WHERE  TE.ol_client_id = 1" or
                ' "WHERE  T.ol_client_id = 1", with two spaces; any other query text is left
                ' unchanged. The new condition goes after the anchor, so the anchor is still there
                ' for the later filter steps.
                ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" & sFromDate & "' AND '" & sToDate & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" & sFromDate & "' AND '" & sToDate & "' ")
                ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" & sFromDate & "' AND '" & sToDate & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" & sFromDate & "' AND '" & sToDate & "' ")
                ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.Slip_Date BETWEEN '" & sFromDate & "' AND '" & sToDate & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.Slip_Date BETWEEN '" & sFromDate & "' AND '" & sToDate & "' ")

            End If
            ' Compares month and year as an unpadded "M-YYYY" string on both sides. For example,
            ' month 3 gives '3-' followed by the four-digit year, which matches what SQL CONVERT
            ' of MONTH and YEAR produces.
            If cheking.excludeCurrMonth Then
                'making sure the query ignores current month
                ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_Date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(T.Slip_Date))+'-'+  Convert(varchar(100),YEAR(T.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ")
                ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_Date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(T.Slip_Date))+'-'+  Convert(varchar(100),YEAR(T.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ")
                ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(TE.Slip_Date))+'-'+  Convert(varchar(100),YEAR(TE.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND CONVERT(varchar(100), MONTH(T.Slip_Date))+'-'+  Convert(varchar(100),YEAR(T.Slip_Date))  <> '" & DateTime.Now.Month & "-" & DateTime.Now.Year & "' ")

            End If
            If cheking.listPrincipal IsNot Nothing Then

                ' Builds a comma-separated list of quoted values. For example, the items A and O'B
                ' become 'A','O''B'. An empty list leaves z empty.
                Dim z As String = ""
                For Each s As String In cheking.listPrincipal
                    If z = "" Then
                        z += "'" & Replace(s, "'", "''") & "'"
                    Else
                        z += ",'" & Replace(s, "'", "''") & "'"
                    End If
                Next
                ' Uses the same two anchors as the date step; conditions added earlier sit after
                ' the anchor, so it is still found here.
                ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND   p.principle_id IN(" & z & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND p.principle_id  IN(" & z & " ) ")
                ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND   p.principle_id  IN(" & z & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND p.principle_id  IN(" & z & " ) ")
                ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND   p.principle_id  IN(" & z & " )").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND p.principle_id  IN(" & z & " ) ")

            End If
            If cheking.listDepartment IsNot Nothing Then
                Dim z As String = ""
                For Each s As String In cheking.listDepartment
                    If z = "" Then
                        z += "'" & Replace(s, "'", "''") & "'"
                    Else
                        z += ",'" & Replace(s, "'", "''") & "'"
                    End If
                Next
                ' Unlike the earlier steps, this replaces every "WHERE" in the query text, so each
                ' WHERE clause gets the department condition first. The alias P must therefore be
                ' in scope at each of them.
                ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE", "WHERE P.department  IN(" & z & " ) AND ")
                ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE", "WHERE P.department  IN(" & z & " ) AND ")
                ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE", "WHERE P.department  IN(" & z & " ) AND ")
            End If

            If cheking.activeProjects Then
                ' Also replaces every "WHERE", this time inserting a join to the session user's
                ' project memberships. Because it runs after the department step, the result reads
                ' "INNER JOIN ... WHERE P.Status = 'Active' AND  P.department IN(...) AND ...".
                ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Session("gs_user_id") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
            End If

            ' Removes any series already on the chart control so that only the two built here are
            ' shown.
            series_Charge.Points.Clear()
            series_NoCharge.Points.Clear()
            Realization_Chart.Series.Clear()

            ' Skips the default filter block when the filter steps above have run.
            GoTo ContinueChart
' Default range: from one year before today up to today, written as yyyyMMdd literals, inserted
' after the same two anchors.
defaultFilter:
            'keep in mind this is our default filter for non defined charts
            ViewState("FullQuery_Charge") = ViewState("FullQuery_Charge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' ")
            ViewState("FullQuery_NoCharge") = ViewState("FullQuery_NoCharge").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND T.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' ")
            ViewState("Unionquery") = ViewState("Unionquery").ToString.Replace("WHERE  TE.ol_client_id = 1", "WHERE  TE.ol_client_id = 1 AND TE.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' ").Replace("WHERE  T.ol_client_id = 1", "WHERE  T.ol_client_id = 1 AND  T.slip_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' ")
ContinueChart:

            '#1. Get month year data  

            Dim ds1 As DataTable

            ' The union query must return a MyMonthName column; the order of its rows sets the
            ' order of the months on the X axis.
            ds1 = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ViewState("Unionquery"))

            'get Charge data and Bind it
            If ViewState("FullQuery_Charge") IsNot Nothing Then dr = sqlNative.ExecuteSqlReader(ViewState("FullQuery_Charge"))

            ' Every month gets a zero point in both series, so point index i always lines up with
            ' row i of ds1, even for months that have no data.
            For i As Integer = 0 To ds1.Rows.Count - 1 Step 1
                'incase we are missing a month
                series_Charge.Points.AddXY(ds1.Rows(i).Item("MyMonthName"), {0})
                series_NoCharge.Points.AddXY(ds1.Rows(i).Item("MyMonthName"), {0})
            Next

            ' Finds the position of the ds1 row whose MyMonthName matches the reader row and uses
            ' it as the point index. A month missing from ds1 makes (0) throw.
            While dr.Read
                Dim index As Integer = ds1.Rows.IndexOf((ds1.Select("MyMonthName='" & dr.Item("MyMonthName") & "'"))(0))

                ' Replaces the zero placeholder with the EFFICIENCY value; the tooltip shows that
                ' value followed by "%".
                series_Charge.Points(index).SetValueY({dr.Item("EFFICIENCY")})
                series_Charge.Points(index).ToolTip = dr.Item("EFFICIENCY").ToString & "%"
            End While

            ' The Finally block closes this reader again.
            dr.Close()

            ' The No Charge values are filled the same way as the Charge values, using the same
            ' month positions from ds1.
            If ViewState("FullQuery_NoCharge") IsNot Nothing Then dr2 = sqlNative.ExecuteSqlReader(ViewState("FullQuery_NoCharge"))

            While dr2.Read
                Dim index As Integer = ds1.Rows.IndexOf((ds1.Select("MyMonthName='" & dr2.Item("MyMonthName") & "'"))(0))
                series_NoCharge.Points(index).SetValueY({dr2.Item("EFFICIENCY")})
                series_NoCharge.Points(index).ToolTip = dr2.Item("EFFICIENCY").ToString & "%"
            End While

            dr2.Close()

            ' Series are added in this order, so Charge is stacked below No Charge.
            Realization_Chart.Series.Add(series_Charge)
            Realization_Chart.Series.Add(series_NoCharge)

            ' Caps the Y axis at 100 because the values are shown as percentages.
            Realization_Chart.ChartAreas("chartArea").AxisY.Maximum = 100.0
            Realization_Chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
            Realization_Chart.ChartAreas("chartArea").AxisY.Title = "% Efficiency"
            Realization_Chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False


        Catch ex As Exception
            ' A bare Throw keeps the original stack trace.
            Throw
        Finally
            ' Runs after success, after Exit Try and after errors, closing any reader still open.
            f_dt = Nothing
            If dr IsNot Nothing Then dr.Close()
            If dr2 IsNot Nothing Then dr2.Close()

        End Try

    End Function

End Class
