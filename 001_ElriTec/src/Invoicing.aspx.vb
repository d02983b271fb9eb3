Option Strict Off
Option Explicit On


Imports system.data.sqlclient
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI
Imports System.Drawing


Partial Public Class Invoicing
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created anew on each chart build and used only to run the final series query.
    ''' </summary>
    Dim sqlNative As SQLNative
    ''' <summary>
    ''' Holds the chart definition only during the first request; the Finally block clears it, and
    ''' ViewState keeps the copy that later postbacks read.
    ''' </summary>
    Private f_dt As DataTable = Nothing
    Private f_sql As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The chart is rebuilt on every request, including postbacks, because the series and query
        ' are not kept between requests.
        fp_BuildInvoicingChart()
    End Sub



    ''' <summary>
    ''' Reads the chart definition, adapts its series query to the current filters, runs it and
    ''' binds month names and amounts to one styled series; any exception is caught and ends the
    ''' build with whatever was added to the chart so far.
    ''' </summary>
    Private Function fp_BuildInvoicingChart()
        Dim objSeries As Series = New Series()

        Dim objDR As SqlDataReader = Nothing

        sqlNative = New SQLNative

        ' get the filters for the graph
        Dim filters As ChartFilters = New ChartFilters
        ' Filters are loaded for the same chart id that the definition query below selects.
        Dim currFilter As chartRTFilters = filters.LoadFilterData("DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D")

        Try
            Dim I As Integer
            ' Only the first request reads the definition from the database; postbacks rely on the
            ' DataTable stored in ViewState.
            If Not Page.IsPostBack Then

                'Build the DataTable from the Resource SQL syntax
                f_sql = "SELECT chart.chart_id,chart.chart_name,chart_series.series_sql_query,chart_series.series_label" &
                                                " from chart INNER JOIN chart_series ON chart.chart_id=chart_series.chart_id" &
                                                " WHERE chart.chart_id='DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D'" &
                                                " ORDER By chart_name ASC;"
                ' execute the sql
                f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), f_sql)

                ' set the view state
                Me.ViewState("dt_Invoices") = f_dt
            End If

            ' With no stored definition, or one with no rows, the function returns before touching
            ' the chart.
            If Me.ViewState("dt_Invoices") Is Nothing Then
                Exit Function
            ElseIf CType(Me.ViewState("dt_Invoices"), DataTable).Rows.Count = 0 Then
                Exit Function
            End If

            ' The query is reset from the stored definition on every request, so filter conditions
            ' added below never pile up across postbacks.
            Me.ViewState("FullQuery") = CType(Me.ViewState("dt_Invoices"), DataTable).Rows(0).Item("series_sql_query").ToString

            ' check whether the filter cars or settings button was pressed
            If (Request.Item(postEventSourceID) IsNot Nothing AndAlso Request.Item(postEventSourceID).Equals("btnSaveFilters")) OrElse currFilter.hasFilters Then

                ' Each filter is applied with String.Replace, which is case-sensitive and rewrites
                ' every "WHERE" in the query. Later conditions land before earlier ones, so "WHERE
                ' X" with a date filter and then a month filter becomes "WHERE <month> AND <date>
                ' AND X".
                If Not currFilter.fromDate Is Nothing AndAlso Not currFilter.toDate Is Nothing Then
                    ' Both bounds must be non-empty before a date range is added.
                    If Not currFilter.fromDate.ToString = "" AndAlso Not currFilter.toDate.ToString = "" Then
                        Me.ViewState("FullQuery") = Me.ViewState("FullQuery").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & AOCulture.gf_ConvertToSystemDate(currFilter.fromDate) & "' AND '" & AOCulture.gf_ConvertToSystemDate(currFilter.toDate) & "' AND ")
                    End If
                End If

                If currFilter.excludeCurrMonth = True Then
                    ' Month and year are compared without zero padding, so month 3 of a year gives
                    ' "3-" plus the year, which matches the CONVERT of MONTH on the SQL side.
                    Me.ViewState("FullQuery") = Me.ViewState("FullQuery").ToString.Replace("WHERE", "WHERE CONVERT(varchar(100), MONTH(I.invoice_date))+'-'+  Convert(varchar(100),YEAR(I.invoice_date))  <> '" & Date.Now.Month & "-" & Date.Now.Year & "' AND ")
                End If

                ' Check whether principal is passed and add the same to the sql
                If Not currFilter.listPrincipal Is Nothing Then
                    Dim principalString As String = ""
                    For Each strPrincipal As String In currFilter.listPrincipal
                        If principalString = "" Then
                            ' Single quotes are doubled and each value is quoted, so the values A
                            ' and O'B give 'A','O''B'.
                            principalString = principalString & "'" & Replace(strPrincipal, "'", "''") & "'"
                        Else
                            principalString = principalString & ",'" & Replace(strPrincipal, "'", "''") & "'"
                        End If
                    Next
                    Me.ViewState("FullQuery") = Me.ViewState("FullQuery").ToString.Replace("WHERE", "WHERE  P.principle_id  IN(" & principalString & " ) AND ")
                End If

                ' Check whether department is passed and add the same to the sql
                If Not currFilter.listDepartment Is Nothing Then
                    Dim dptString As String = ""
                    For Each strDpt As String In currFilter.listDepartment
                        If dptString = "" Then
                            dptString = dptString & "'" & Replace(strDpt, "'", "''") & "'"
                        Else
                            dptString = dptString & ",'" & Replace(strDpt, "'", "''") & "'"
                        End If
                    Next
                    Me.ViewState("FullQuery") = Me.ViewState("FullQuery").ToString.Replace("WHERE", "WHERE  P.department  IN(" & dptString & " ) AND ")
                End If


                ' The project member join is placed just before WHERE, so it sits ahead of every
                ' condition added earlier.
                If currFilter.activeProjects = True Then
                    ' Add the list of projects to which logged user is added as Project Member
                    Me.ViewState("FullQuery") = Me.ViewState("FullQuery").ToString.Replace("WHERE", " INNER JOIN PROJECT_MEMBER PM ON PM.user_ID='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "' AND PM.Project_ID=P.Project_ID  WHERE P.Status = 'Active' AND ")
                End If

                ' clear the exiting points
                objSeries.Points.Clear()
                ' Clearing the chart leaves the series added below as its only series on this
                ' path.
                Me.Invoicing_Chart.Series.Clear()

            Else
                ' Without a save postback or stored filters, the query covers the last year up to
                ' today, using invariant yyyyMMdd dates.
                Me.ViewState("FullQuery") = Me.ViewState("FullQuery").ToString.Replace("WHERE", "WHERE I.invoice_date BETWEEN '" & DateAdd(DateInterval.Year, -1, Today).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND ")
            End If

            ' The stored query must return MyMonthName and Amount columns for the binding below.
            If Me.ViewState("FullQuery") IsNot Nothing Then
                ' execute the query
                objDR = sqlNative.ExecuteSqlReader(Me.ViewState("FullQuery"))
            End If

            ' bind charts valus
            objSeries.Points.DataBindXY(objDR, "MyMonthName", objDR, "Amount")

            'based on the data bind the tooltip value
            For I = 0 To objSeries.Points.Count - 1
                ' Each point's tooltip shows its Y value in the current currency format with two
                ' decimals.
                objSeries.Points(I).ToolTip = AOCulture.gf_ApplyCurrencyFormat(objSeries.Points(I).YValues(0), 2)
            Next


            ' The series fills with a top-to-bottom gradient from this color to the secondary
            ' color set below.
            objSeries.Color = ColorTranslator.FromHtml("#2F9143")
            objSeries.LegendText = "Invoices"
            objSeries.BorderWidth = 2

            objSeries.BackSecondaryColor = ColorTranslator.FromHtml("#96C440")

            objSeries.BackGradientStyle = GradientStyle.TopBottom

            ' attach the series with chart
            Me.Invoicing_Chart.Series.Add(objSeries)

            ' Populate the axis title 
            Me.Invoicing_Chart.ChartAreas("chartArea").AxisX.Title = "Month/Year"
            ' The Y axis title takes the current currency symbol as its prefix.
            Me.Invoicing_Chart.ChartAreas("chartArea").AxisY.Title = AOCulture.gf_getCurrencySymbol() + " Invoiced"


            ' disable the gridline
            Me.Invoicing_Chart.ChartAreas("chartArea").AxisX.MajorGrid.Enabled = False


            ' These strings use chart keywords such as #VAL and #LABEL, which the chart fills in
            ' for each point.
            Me.Invoicing_Chart.Series(0).ToolTip = "Percent: #Amount"
            Me.Invoicing_Chart.Series(0).LegendToolTip = "Income in #LABEL  is #VAL Amount"
            Me.Invoicing_Chart.Series(0).LabelToolTip = "#Amount"


            ' Setting the reader to Nothing after closing it keeps the Finally block from closing
            ' it a second time.
            objDR.Close()
            objDR = Nothing

        Catch ex As Exception

        Finally
            ' Clearing the field leaves the only copy of the definition in ViewState.
            f_dt = Nothing
            If Not objDR Is Nothing Then
                objDR.Close()
            End If
        End Try

    End Function

End Class
