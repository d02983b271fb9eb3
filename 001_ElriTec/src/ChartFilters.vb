' Persists and reloads a user's chart filter settings in the chartFilters table, using the
' SqlConnection stored in the session under "cnGlobal". The caller fills the properties and then
' calls saveChartFilters. That method either updates the row matching the user, chart and form
' name, or inserts a new one through a command builder. LoadFilterData reads the Dashboard row for
' the session user and a chart id back into a chartRTFilters object. It turns a named range into
' dates and comma lists into lists, and sets hasFilters when anything is found.
Imports System.Data.SqlClient
Imports System.Web
Public Class ChartFilters
    'Save Chart Filters
    Private _chart_filter_id As Guid
    Public Property chart_filter_id() As Guid
        Get
            Return _chart_filter_id
        End Get
        Set(ByVal value As Guid)
            _chart_filter_id = value
        End Set
    End Property

    Private _user_id As Guid
    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal value As Guid)
            _user_id = value
        End Set
    End Property

    Private _ol_client_id As Integer
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property

    Private _chart_id As Guid
    Public Property chart_id() As Guid
        Get
            Return _chart_id
        End Get
        Set(ByVal value As Guid)
            _chart_id = value
        End Set
    End Property


    Private _datefrom As Nullable(Of DateTime)
    Public Property datefrom() As Nullable(Of DateTime)
        Get
            Return _datefrom
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _datefrom = value
        End Set
    End Property

    Private _dateto As Nullable(Of DateTime)
    Public Property dateto() As Nullable(Of DateTime)
        Get
            Return _dateto
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _dateto = value
        End Set
    End Property

    Private _employee As String
    Public Property employee() As String
        Get
            Return _employee
        End Get
        Set(ByVal value As String)
            _employee = value
        End Set
    End Property
    Private _formName As String
    Public Property formName() As String
        Get
            Return _formName
        End Get
        Set(ByVal value As String)
            _formName = value
        End Set
    End Property
    Private _flagExcludeCurMonth As Integer
    Public Property flagExcludeCurMonth() As Integer
        Get
            Return _flagExcludeCurMonth
        End Get
        Set(ByVal value As Integer)
            _flagExcludeCurMonth = value
        End Set
    End Property

    Private _chargeStatus As Integer
    Public Property chargeStatus() As Integer
        Get
            Return _chargeStatus
        End Get
        Set(ByVal value As Integer)
            _chargeStatus = value
        End Set
    End Property

    Private _reimbStatus As Integer
    Public Property reimbStatus() As Integer
        Get
            Return _reimbStatus
        End Get
        Set(ByVal value As Integer)
            _reimbStatus = value
        End Set
    End Property

    Private _departments As String
    Public Property departments() As String
        Get
            Return _departments
        End Get
        Set(ByVal value As String)
            _departments = value
        End Set
    End Property

    Private _flagActiveProjects As Integer
    Public Property flagActiveProjects() As Integer
        Get
            Return _flagActiveProjects
        End Get
        Set(ByVal value As Integer)
            _flagActiveProjects = value
        End Set
    End Property

    Private _filterRange As String
    Public Property filterRange() As String
        Get
            Return _filterRange
        End Get
        Set(ByVal value As String)
            _filterRange = value
        End Set
    End Property
    ''' <summary>
    ''' The adapter, data set and command builder are public and are replaced on every
    ''' saveChartFilters call, so after a save they still hold the last query and its rows.
    ''' </summary>
    Public _da_ChartFilter As SqlDataAdapter = Nothing
    Public _ds_ChartFilter As DataSet = Nothing
    Public _dt_ChartFilter As DataTable = Nothing
    Public cb_chartFilter As SqlCommandBuilder = Nothing
    'Function to save chart filters.
    Public Function saveChartFilters(ByVal sUser_id As String, ByVal sChartID As String) As Boolean

        ' The form name is compared upper-cased, so formName must be set before the call, because
        ' ToUpper on a Nothing formName throws. The select uses the string arguments, while the
        ' row is filled from the properties.
        Dim str_chart_filter As String = "SELECT * FROM chartFilters WHERE user_id = @user_id AND chart_id = @chart_id and upper(form_Name)=@form_name"

        _da_ChartFilter = New SqlDataAdapter(str_chart_filter, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _da_ChartFilter.SelectCommand.Parameters.AddWithValue("@user_id", sUser_id & "")
        _da_ChartFilter.SelectCommand.Parameters.AddWithValue("@chart_id", sChartID & "")
        _da_ChartFilter.SelectCommand.Parameters.AddWithValue("@form_name", _formName.ToUpper())
        _ds_ChartFilter = New DataSet
        _da_ChartFilter.Fill(_ds_ChartFilter)
        ' When Update runs, the command builder derives the INSERT and UPDATE commands from this
        ' SELECT. Updating an existing row needs a primary key the builder can read from the
        ' table.
        cb_chartFilter = New SqlCommandBuilder(_da_ChartFilter)
        Dim dr_chartfilter As DataRow

        ' Only the first matching row is edited. When there is none, a detached new row is built
        ' and attached after editing.
        If _ds_ChartFilter.Tables(0).Rows.Count > 0 Then
            dr_chartfilter = _ds_ChartFilter.Tables(0).Rows(0)
        Else
            dr_chartfilter = _ds_ChartFilter.Tables(0).NewRow
        End If

        dr_chartfilter.BeginEdit()

        ' Comparing a Guid to Nothing compares it to Guid.Empty, so an empty id leaves the column
        ' unchanged.
        If Not _chart_filter_id = Nothing Then
            dr_chartfilter("chart_filter_id") = _chart_filter_id
        End If
        ' For strings, = Nothing also matches an empty string, so a blank range is not written.
        If Not _filterRange = Nothing Then
            dr_chartfilter("filter_range") = _filterRange
        End If
        If Not _user_id = Nothing Then
            dr_chartfilter("user_id") = _user_id
        End If

        ' Nothing for an Integer is 0, so a client id of 0 is not written.
        If Not _ol_client_id = Nothing Then
            dr_chartfilter("ol_client_id") = _ol_client_id
        End If

        ' Unlike the other ids, chart_id is always written: an empty Guid falls to the ElseIf and
        ' is stored as Guid.Empty.
        If Not _chart_id = Nothing Then
            dr_chartfilter("chart_id") = _chart_id
        ElseIf _chart_id = Guid.Empty Then
            dr_chartfilter("chart_id") = Guid.Empty
        End If

        ' Both dates are always written, and an unset value clears the stored date to DBNull.
        If Not _datefrom.HasValue Then
            dr_chartfilter("datefrom") = DBNull.Value
        Else
            dr_chartfilter("datefrom") = _datefrom
        End If
        If Not _dateto.HasValue Then
            dr_chartfilter("dateto") = DBNull.Value
        Else
            dr_chartfilter("dateto") = _dateto
        End If

        ' Nothing Is tests only for a null reference, so an empty form name, employee list or
        ' department list is still written and clears that column.
        If Not Nothing Is _formName Then
            dr_chartfilter("form_name") = _formName
        End If

        If Not Nothing Is _employee Then

            dr_chartfilter("userfilter") = _employee

        End If

        ' IsNumeric is true for any Integer, so these four flags are always written, including 0.
        If IsNumeric(_flagExcludeCurMonth) Then
            dr_chartfilter("flagExcludeCurMonth") = _flagExcludeCurMonth
        End If

        If IsNumeric(_reimbStatus) Then
            dr_chartfilter("reimbStatus") = _reimbStatus
        End If

        If IsNumeric(_chargeStatus) Then
            dr_chartfilter("chargeStatus") = _chargeStatus
        End If

        If Not Nothing Is _departments Then
            dr_chartfilter("departmentfilter") = _departments
        End If

        If IsNumeric(_flagActiveProjects) Then
            dr_chartfilter("flagActiveProjects") = _flagActiveProjects
        End If

        dr_chartfilter.EndEdit()
        ' The count is still zero for a new row because NewRow does not attach it. Adding the row
        ' here makes Update issue an INSERT rather than an UPDATE.
        If _ds_ChartFilter.Tables(0).Rows.Count <= 0 Then
            _ds_ChartFilter.Tables(0).Rows.Add(dr_chartfilter)
        End If


        ' Update sends the changed row through the builder's commands. Errors propagate, so True
        ' means the update completed.
        _da_ChartFilter.Update(_ds_ChartFilter)
        Return True
    End Function

    'Function to load chart filters based on Chart ID.
    Public Function LoadFilterData(ByVal chart_id As String) As chartRTFilters
        Dim chartFilters As chartRTFilters = New chartRTFilters
        chartFilters.hasFilters = False

        ' Only rows saved with form name Dashboard are read, and the user id comes from the
        ' session rather than from the user_id property.
        Dim SQL As String = "SELECT * FROM ChartFilters where user_id = '" & HttpContext.Current.Session("gs_user_id").ToString() & "' AND " & _
                            " form_name='Dashboard' AND " & _
                            " chart_id = '" & chart_id.ToString().Replace("'", "''") & "'"
        Dim results As DataTable = New DataTable
        results = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), SQL)

        ' Only the first row is used. With no row, the returned object keeps hasFilters False and
        ' its default values.
        If results IsNot Nothing AndAlso results.Rows.Count > 0 Then

            ' Appending an empty string turns DBNull into "". An empty, Custom or -None- range
            ' therefore falls back to the stored dates, while any other range text is passed to
            ' gp_selStaticDate and the resulting dates are converted with AOCulture.
            If results.Rows(0).Item("filter_range") & "" <> "" AndAlso results.Rows(0).Item("filter_range") & "" <> "Custom" AndAlso results.Rows(0).Item("filter_range") & "" <> "-None-" Then
                Dim rangeFrom As DateTime
                Dim rangeTo As DateTime
                Call gp_selStaticDate(results.Rows(0).Item("filter_range") & "", rangeFrom, rangeTo)
                chartFilters.fromDate = AOCulture.gf_ConvertToSystemDate(rangeFrom)
                chartFilters.toDate = AOCulture.gf_ConvertToSystemDate(rangeTo)
                chartFilters.hasFilters = True
            Else
                ' With filter_range Custom, a stored dateFrom and a null dateTo, only fromDate is
                ' set, but hasFilters still becomes True.
                If results.Rows(0).Item("dateFrom") & "" <> "" Then
                    chartFilters.fromDate = CDate(results.Rows(0).Item("dateFrom"))
                    chartFilters.hasFilters = True
                End If
                If results.Rows(0).Item("dateTo") & "" <> "" Then
                    chartFilters.toDate = CDate(results.Rows(0).Item("dateTo"))
                    chartFilters.hasFilters = True
                End If
            End If

            'Dashboard filter page does not show the checkbox checked when the user leaves the filter page without clicking the 'filter' button
            If results.Rows(0).Item("flagExcludeCurMonth") & "" <> "" AndAlso results.Rows(0).Item("flagExcludeCurMonth") & "" <> "0" Then
                ' A stored empty value or 0 leaves excludeCurrMonth at its default and does not
                ' count as a filter.
                chartFilters.excludeCurrMonth = results.Rows(0).Item("flagExcludeCurMonth")
                chartFilters.hasFilters = True
            End If

            Dim userfilter As String = ""
            userfilter = results.Rows(0).Item("userfilter") & ""
            If userfilter <> "" Then
                ' Each comma-separated entry is added once. For userfilter "a,b,c" the loop runs
                ' three times and principal becomes "3 User(s) Selected", or "3 Principal(s)
                ' Selected" for the chart ids named in the condition.
                For i As Integer = 0 To userfilter.Split(",").Length - 1
                    Try
                        ' The fixed ids are compared with chart_id upper-cased, so letter case
                        ' does not matter. An exception while adding an entry is caught and that
                        ' entry is skipped, yet hasFilters is still set.
                        If chart_id.ToString().ToUpper() = "00000000-0000-0000-0000-000000000000" Or chart_id.ToString().ToUpper() = "DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D" Or chart_id.ToString().ToUpper() = "969EA518-5D3C-4FC1-AAF7-629D435A1206" Or chart_id.ToString().ToUpper() = "3B3B98B5-875A-40C0-8699-CFB5E29BA0A7" Then
                            chartFilters.principal = userfilter.Split(",").Length.ToString() & " Principal(s) Selected"
                            If chartFilters.listPrincipal Is Nothing Then chartFilters.listPrincipal = New List(Of String)
                            chartFilters.listPrincipal.Add(userfilter.Split(",")(i))
                        Else
                            chartFilters.principal = userfilter.Split(",").Length.ToString() & " User(s) Selected"
                            If chartFilters.listUsers Is Nothing Then chartFilters.listUsers = New List(Of String)
                            chartFilters.listUsers.Add(userfilter.Split(",")(i))
                        End If
                    Catch ex As Exception

                    End Try
                    chartFilters.hasFilters = True
                Next

            End If

            Dim departmentfilter As String = ""
            departmentfilter = results.Rows(0).Item("departmentfilter") & ""
            If departmentfilter <> "" Then
                ' The department text and list are built the same way: "x,y" gives "2
                ' Department(s) Selected" and two entries. This list is always created fresh
                ' rather than only when it is missing.
                chartFilters.department = departmentfilter.Split(",").Length.ToString() & " Department(s) Selected"
                chartFilters.listDepartment = New List(Of String)
                For i As Integer = 0 To departmentfilter.Split(",").Length - 1
                    chartFilters.listDepartment.Add(departmentfilter.Split(",")(i))
                    chartFilters.hasFilters = True
                Next
            End If

            'Dashboard filter page does not show the checkbox checked when the user leaves the filter page without clicking the 'filter' button
            If results.Rows(0).Item("flagActiveProjects") & "" <> "" AndAlso results.Rows(0).Item("flagActiveProjects") & "" <> "0" Then
                ' Same rule as the exclude flag: an empty value or 0 leaves activeProjects unset.
                chartFilters.activeProjects = results.Rows(0).Item("flagActiveProjects")
                chartFilters.hasFilters = True
            End If

            ' Charge status is read only when the lower-cased chart_id occurs within the literal
            ' holding two ids, and reimbursement status only for the first of them. Neither one
            ' sets hasFilters.
            If "281cd783-2a42-4f31-adab-7f29cc6c61ca 8f517a2f-664d-493f-8126-39b14deeb9be".Contains(chart_id.ToLower()) Then
                If results.Rows(0).Item("ChargeStatus") IsNot Nothing Then
                    chartFilters.chargeStatus = results.Rows(0).Item("ChargeStatus")
                End If
                If "281cd783-2a42-4f31-adab-7f29cc6c61ca".Contains(chart_id.ToLower()) Then
                    If results.Rows(0).Item("reimbStatus") IsNot Nothing Then
                        chartFilters.reimbStatus = results.Rows(0).Item("reimbStatus")
                    End If
                End If
            End If
        End If
        ' The object is returned in every case, even when no row was found.
        Return chartFilters
    End Function

End Class
