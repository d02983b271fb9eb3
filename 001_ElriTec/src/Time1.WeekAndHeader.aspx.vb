' Handles week navigation and the header entry fields of the time-slip page, plus a shared helper
' that fills role and bill rate on a Time_Expense. The four week-changing handlers (previous,
' next, this week, employee change) all go through fp_SetTimeCardWeek. It gets the week start from
' fp_GetWeekStartDate, which writes ViewState "TEWeek" and "StartOfWeekToday".
' fp_SetWeekDayHeadings reads both values, so it must run after that. lf_InitializeControls resets
' the header and can prefill it from the employee's last slip.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Math
Partial Public Class Time1
    Inherits System.Web.UI.Page

 #Region "Day Slips"

#Region "Header Event"
    ''' <summary>
    ''' Reloads the week from Session "TEWeekBegin" (pIsCurrentWeek is True), then stores the new
    ''' employee and reinitializes the header with loadpreviourecord True, so the header can be
    ''' prefilled from this employee's last slip.
    ''' </summary>
    Private Sub ddEmployee_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddEmployee.SelectedIndexChanged
        hdnBufferState.Value = 0
        fp_SetTimeCardWeek(False, True, True)
        gridTE_HiddenuserID.Value = ddEmployee.SelectedValue
        Session("TEselectedEmpID") = ddEmployee.SelectedValue
        lf_InitializeControls(True)
    End Sub
    ''' <summary>
    ''' Fills role and bill rate on obj and appends the names of the fields it sets to
    ''' ParamFieldList. Bill rate is looked up only when it is 0 or isjobcodechanged is set. The
    ''' order of sources is: job code rate, then the member's bill_rate, then the user's HR
    ''' cost_rate, then the default cost_rate, then 0.
    ''' </summary>
    Public Shared Sub gf_SetJobCodeRate(ByRef obj As Time_Expense, ByRef ParamFieldList As ArrayList, Optional ByVal isprojectchanged As Boolean = True, Optional isexpense As Boolean = False, Optional isjobcodechanged As Boolean = False)

        'When changing the project really also may come in here because of a check inflags_projectchange, this should never set the bill rate but if 
        'case a change of project will overwrite all the bill rates in all project codes

        Dim l_string_sql As String
        ' A job code rate of -1 and a rate of 0 are both treated as "no rate on the job code".
        Dim job_code_bill_rate As Decimal
        ' always resetting role id when in gf_SetJobCode.  This will allow role id to be 
        ' changed if project or member changes.
        Dim l_datatable As DataTable = Project_member.gf_GetMemberDetail(obj.user_id, obj.project_id)

        ' when projects are changed, get role id and default bill rates.
        If (isprojectchanged Or isexpense) AndAlso
            Not l_datatable Is Nothing AndAlso l_datatable.Rows.Count > 0 Then
            Dim lstring_role_id As String = l_datatable(0).Item("role_id").ToString

            ' If role_id is not a valid Guid, TryParse leaves obj.role_id as Guid.Empty.
            Guid.TryParse(lstring_role_id, obj.role_id)
            ParamFieldList.Add("role_id")

            ' get the default role id and add it to the object
            obj.employee_role = l_datatable(0).Item("member_role").ToString
            ParamFieldList.Add("employee_role")

        End If

        ' For slip type 2 no rate is looked up, but bill_rate is still listed, so the value
        ' already on obj is kept.
        If obj.slip_type_id = 2 Then
            ParamFieldList.Add("bill_rate")
            Exit Sub

        End If
        ' With no job code, bill_rate is left unchanged but is still added to ParamFieldList at
        ' the end.
        If Not obj.job_code_id = Guid.Empty Then

            job_code_bill_rate = project_job_code.gf_GetBillRate(obj.job_code_id)

            ' if bill rate is currently not set or job code rate changes, set bill rate to job code rate
            If obj.bill_rate = 0 OrElse isjobcodechanged Then
                Dim l_temp_average_cost_rate As String
                If job_code_bill_rate = -1 OrElse job_code_bill_rate = 0 Then
                    If Not l_datatable Is Nothing AndAlso l_datatable.Rows.Count > 0 Then
                        ' Here l_datatable is still the member detail from the top of the method.
                        ' Example: job code rate -1 and member bill_rate "120" give obj.bill_rate
                        ' = 120, so the query below is skipped.
                        l_temp_average_cost_rate = l_datatable(0).Item("bill_rate").ToString
                        ' if there is no average cost rate, set to 0
                        If Not Decimal.TryParse(l_temp_average_cost_rate, obj.bill_rate) Then
                            obj.bill_rate = 0
                        End If
                    End If
                Else
                    obj.bill_rate = job_code_bill_rate
                End If
                ' Get it form the resource record
                If obj.bill_rate = 0 Then
                    ' Reads the user's HR cost rate together with the preferences row where
                    ' ol_client_id = 1, as a fallback when neither the job code nor the member
                    ' gives a non-zero rate.
                    l_string_sql = " SELECT user_hr.cost_rate, preferences_user_defaults.cost_rate as default_cost_rate " &
                    "  FROM user_table as usertable, user_hr, preferences_user_defaults " &
                    "  WHERE usertable.user_id = '" & obj.user_id.ToString & "' " &
                    "  AND user_hr.user_hr_id = usertable.user_hr_id  " &
                    "  AND preferences_user_defaults.ol_client_id = 1"
                    l_datatable = TypeHelper.gf_GetDataTable(l_string_sql)

                    If Not l_datatable Is Nothing AndAlso l_datatable.Rows.Count > 0 Then
                        l_temp_average_cost_rate = l_datatable(0).Item("cost_rate").ToString
                        ' A NULL cost_rate becomes "" and fails to parse, so default_cost_rate is
                        ' tried next. Example: cost_rate NULL and default "50" give 50. A
                        ' cost_rate that parses as 0 stays 0 and does not fall back.
                        If Not Decimal.TryParse(l_temp_average_cost_rate, obj.bill_rate) Then

                            ' average cost rate is invalid or nothing; check default cost rate
                            l_temp_average_cost_rate = l_datatable(0).Item("default_cost_rate").ToString
                            If Not Decimal.TryParse(l_temp_average_cost_rate, obj.bill_rate) Then
                                obj.bill_rate = 0
                            End If
                        End If
                    End If
                End If
            End If



        End If

        ' bill_rate is listed whether or not it changed.
        ParamFieldList.Add("bill_rate")


    End Sub
    ''' <summary>
    ''' DatePart("w") gives the day's position, 1 to 7, counted from pStartOfWeek, so subtracting it
    ''' and adding 1 steps back to the first day of the week. Example: a Wednesday with a Sunday
    ''' start is position 4, so the result is 3 days earlier. DateSerial rolls zero or negative days
    ''' back into the previous month.
    ''' </summary>
    Private Function fp_GetWeekStartDate(ByVal pDate As Date, Optional ByVal pStartOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday) As Date

        Dim lWeekStartDate As Date
        lWeekStartDate = DateSerial(Year(pDate), Month(pDate), Day(pDate) - DatePart("w", pDate, pStartOfWeek, FirstWeekOfYear.Jan1) + 1)
        Me.ViewState("TEWeek") = lWeekStartDate
        ' The same calculation on Session "ClientDate" gives the start of today's week, which
        ' fp_SetWeekDayHeadings uses to find today's weekday.
        Me.ViewState("StartOfWeekToday") = DateSerial(Year(CDate(Session("ClientDate"))), Month(CDate(Session("ClientDate"))), Day(CDate(Session("ClientDate"))) - DatePart("w", Session("ClientDate"), pStartOfWeek, FirstWeekOfYear.Jan1) + 1)
        Return lWeekStartDate

    End Function
    ' Default of false for loadpreviourecord.
    ' When called by a task change this will be passed as true to enable the switch between
    ' default behaviour or area that is set from the task pick list. 
    Private Sub lf_InitializeControls(Optional ByVal loadpreviourecord As Boolean = False)

        ' There are three paths. If loadpreviourecord is set and the prefill preference is on, the
        ' last slip fills the header. If only the preference is on, just the percent-complete
        ' label is refreshed and the method exits. Otherwise every header field is cleared.
        ' Exceptions are swallowed, and the Finally block still runs on the early exit.
        Try

            Me.HiddenTE_UpdateType.Value = "NEW"
            Hidden_TEID.Value = ""
            Hidden_modified_by_id.Value = ""
            'Added loadpreviousRecord flag in if condition so that when called from PopupEdit the preference should have been set and the previous should be check in the DB
            Dim l_time_expense As Time_Expense

            l_time_expense = Nothing

            If loadpreviourecord AndAlso TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).flag_prefilledTE Then
                l_time_expense = Time_Expense.gf_GetUserLastTESlip(Guid.Parse(ddEmployee.SelectedValue), 1)
                If l_time_expense IsNot Nothing Then
                    txtSlipDateheader.Text = AOCulture.gf_ApplyDateFormat(l_time_expense.slip_date.ToString)
                End If
            ElseIf TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).flag_prefilledTE Then
                lblpercentComplete.Text = "(" & String.Format("{0:p2}", Time_Expense.gf_GetPhasePercentComplete(CStr(gridTE_HiddenProjectHeader.Value), CStr(gridTE_HiddenPhaseHeader.Value))) & ")"
                Exit Sub
            End If

            'if user dont have the preference checked then do the following

            If l_time_expense IsNot Nothing Then
                ' hdnOldPhaseID mirrors the phase so a later change can be compared against it.
                gridTE_HiddenPhaseHeader.Value = l_time_expense.phase_id.ToString()
                hdnOldPhaseID.Value = gridTE_HiddenPhaseHeader.Value
                gridTE_HiddenProjectHeader.Value = l_time_expense.project_id.ToString()
                gridTE_HiddenJobCodeHeader.Value = l_time_expense.job_code_id.ToString()
            Else
                gridTE_HiddenPhaseHeader.Value = ""
                hdnOldPhaseID.Value = ""
                gridTE_HiddenProjectHeader.Value = ""
                gridTE_HiddenJobCodeHeader.Value = ""
            End If
            Hidden_Tax1.Value = 0
            Hidden_Tax2.Value = 0


            If Not l_time_expense Is Nothing Then
                txtJobCodeHeader.Text = CStr(l_time_expense.clc_display_jobcodename)
                txtPhaseHeader.Text = CStr(l_time_expense.clc_display_phasename)
            Else
                txtJobCodeHeader.Text = ""
                txtPhaseHeader.Text = ""
            End If

            If Not l_time_expense Is Nothing Then
                ' The display format is a template with [Project_name] and [Project_Number]
                ' tokens; an empty template falls back to the plain project name.
                Dim l_strProjectDisp As String = Time_Expense.gf_GetProjectDisplayListFormat(TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).time_project_vl_format_Code)


                If l_strProjectDisp.Length > 0 Then

                    l_strProjectDisp = l_strProjectDisp.Replace("[Project_name]", l_time_expense.clc_project_name)
                    l_strProjectDisp = l_strProjectDisp.Replace("[Project_Number]", l_time_expense.clc_project_number)
                    txtProjectHeader.Text = l_strProjectDisp
                Else
                    txtProjectHeader.Text = CStr(l_time_expense.clc_project_name)

                End If
            Else
                txtProjectHeader.Text = ""
            End If

            ' Checked only when the last slip's charge_status_id is 1; with no slip it is
            ' unchecked.
            chkChargeHeader.Checked = CBool(If(l_time_expense IsNot Nothing AndAlso l_time_expense.charge_status_id = 1, 1, 0))
            ' "1" only when the last slip has a non-empty task id.
            Hiddenusertaskfortask.Value = CStr(If(Not l_time_expense Is Nothing AndAlso Not l_time_expense.task_id.ToString = Guid.Empty.ToString, 1, 0))
            gridTE_HiddenuserID.Value = ddEmployee.SelectedValue

            If l_time_expense Is Nothing Then
                lblpercentComplete.Text = ""
            Else
                lblpercentComplete.Text = "(" & String.Format("{0:p2}", Time_Expense.gf_GetPhasePercentComplete(l_time_expense.project_id.ToString, l_time_expense.phase_id.ToString)) & ")"
            End If


        Catch ex As Exception
        Finally
            'by requirement These value are always reset
            txtDescriptionHeader.Text = ""
            txttask.Text = ""
            Hiddentask.Value = ""
            txtHoursHeader.Text = ""
        End Try
    End Sub
    Protected Sub cmdPreviousWeek_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdPreviousWeek.Click
        fp_SetTimeCardWeek(False, False, True)
        setSeletctedDate()
        cmdOneDay_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' With pIsCurrentWeek False, TEWeek moves forward or back 7 days. With True, the week is taken
    ''' from Session "TEWeekBegin", or from the client date when that is missing or does not parse.
    ''' </summary>
    Private Sub fp_SetTimeCardWeek(ByRef pAddWeek As Boolean, ByRef pIsCurrentWeek As Boolean, Optional ispostbak As Boolean = True)
        Dim lWeekDate As Date

        If pIsCurrentWeek = False Then
            If pAddWeek = True Then
                lWeekDate = DateAdd(DateInterval.Day, 7, CDate(Me.ViewState("TEWeek")))
            Else
                lWeekDate = DateAdd(DateInterval.Day, -7, CDate(Me.ViewState("TEWeek")))
            End If
        Else
            If Session("TEWeekBegin") Is Nothing OrElse
                    Not Date.TryParse(Session("TEWeekBegin").ToString, lWeekDate) Then
                lWeekDate = CDate(Session("ClientDate").Date)
            End If
        End If

        Dim lstartOfWeek As Date

        ' An unset ViewState "StartOfWeek" converts to 0, which is FirstDayOfWeek.System; the
        ' Sunday default applies only when no argument is passed.
        lstartOfWeek = fp_GetWeekStartDate(lWeekDate, Me.ViewState("StartOfWeek"))

        ' The text is the abbreviated day name, day number, abbreviated month and year. It is
        ' saved to Session "TEWeekBegin" and parsed back with Date.TryParse the next time
        ' pIsCurrentWeek is True.
        txtTEWeek.Text = lstartOfWeek.DayOfWeek.ToString.Substring(0, 3) & ", " & lstartOfWeek.Day & " " & lstartOfWeek.ToString("MMM") & ", " & lstartOfWeek.Year
        Session("TEWeekBegin") = txtTEWeek.Text
        fp_SetWeekDayHeadings()
        fp_FillWeekSummary()

        cmdOneDay_Click(Nothing, Nothing)
    End Sub
    Protected Sub cmdNextWeek_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdNextWeek.Click
        fp_SetTimeCardWeek(True, False, True)
        setSeletctedDate()
        cmdOneDay_Click(Nothing, Nothing)
    End Sub
    Protected Sub cmdThisWeek_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdThisWeek.Click
        ' Setting the session to the client date makes the parse in fp_SetTimeCardWeek land in
        ' today's week.
        Session("TEWeekBegin") = Session("ClientDate").Date
        fp_SetTimeCardWeek(False, True, True)
        setSeletctedDate()
        cmdOneDay_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Fills the seven date boxes from TEWeek plus 0 to 6 days, finds the box that holds "today",
    ''' and records it in HiddenContextDayDate as "date*divname".
    ''' </summary>
    Private Sub fp_SetWeekDayHeadings()
        Dim l_todaydate As Date
        Dim lstringDiv As String
        Dim l_str_date As Date

        Try


            Sun_Date.Text = Me.ViewState("TEWeek")
            ' Sun_Date.ID contains "SUN", so this preset gives "Sun_Div1" only when the client
            ' date is a Sunday; a matching date below overrides it.
            lstringDiv = If(Sun_Date.ID.ToUpper.Contains(Session("ClientDate").DayOfWeek.ToString.Substring(0, 3).ToUpper), "Sun_Div1", "")

            lblSunday.Text = CDate(Sun_Date.Text).DayOfWeek.ToString


            Mon_Date.Text = CStr(DateAdd(DateInterval.Day, 1, CDate(Me.ViewState("TEWeek"))))
            lblMonday.Text = CDate(Mon_Date.Text).DayOfWeek.ToString

            Tue_Date.Text = CStr(DateAdd(DateInterval.Day, 2, CDate(Me.ViewState("TEWeek"))))
            lblTuesday.Text = CDate(Tue_Date.Text).DayOfWeek.ToString

            Wed_Date.Text = CStr(DateAdd(DateInterval.Day, 3, CDate(Me.ViewState("TEWeek"))))
            lblWednesday.Text = CDate(Wed_Date.Text).DayOfWeek.ToString

            Thu_Date.Text = CStr(DateAdd(DateInterval.Day, 4, CDate(Me.ViewState("TEWeek"))))
            lblThursday.Text = CDate(Thu_Date.Text).DayOfWeek.ToString

            Fri_Date.Text = CStr(DateAdd(DateInterval.Day, 5, CDate(Me.ViewState("TEWeek"))))
            lblFriday.Text = CDate(Fri_Date.Text).DayOfWeek.ToString

            Sat_Date.Text = CStr(DateAdd(DateInterval.Day, 6, CDate(Me.ViewState("TEWeek"))))
            lblSaturday.Text = CDate(Sat_Date.Text).DayOfWeek.ToString

            'Today's Date   
            If CDate(Me.ViewState("TEWeek")) <> CDate(Me.ViewState("StartOfWeekToday")) Then

                ' When another week is shown, today's offset within its own week is applied to the
                ' shown week. Example: today is 3 days after StartOfWeekToday, so the day 3 days
                ' after TEWeek is highlighted.
                l_todaydate = DateAdd(DateInterval.Day, Math.Abs((CDate(Me.ViewState("StartOfWeekToday")) - CDate(Session("ClientDate")).Date).Days), CDate(Me.ViewState("TEWeek")))
            Else
                l_todaydate = CDate(Session("ClientDate").Date)
            End If
            ' Both sides are short-date strings, because CStr of a midnight date drops the time.
            ' If no box matches, l_str_date keeps its default value.
            If Sun_Date.Text = l_todaydate.Date.ToShortDateString() Then
                lstringDiv = "Sun_Div1"
                Date.TryParse(Sun_Date.Text, l_str_date)

            ElseIf Mon_Date.Text = l_todaydate.Date.ToShortDateString() Then
                lstringDiv = "Mon_Div1"
                Date.TryParse(Mon_Date.Text, l_str_date)
            ElseIf Tue_Date.Text = l_todaydate.Date.ToShortDateString() Then
                lstringDiv = "Tue_Div1"
                Date.TryParse(Tue_Date.Text, l_str_date)
            ElseIf Wed_Date.Text = l_todaydate.Date.ToShortDateString() Then
                lstringDiv = "Wed_Div1"
                Date.TryParse(Wed_Date.Text, l_str_date)
            ElseIf Thu_Date.Text = l_todaydate.Date.ToShortDateString() Then
                lstringDiv = "Thu_Div1"
                Date.TryParse(Thu_Date.Text, l_str_date)
            ElseIf Fri_Date.Text = l_todaydate.Date.ToShortDateString() Then
                lstringDiv = "Fri_Div1"
                Date.TryParse(Fri_Date.Text, l_str_date)
            ElseIf Sat_Date.Text = l_todaydate.Date.ToShortDateString() Then
                lstringDiv = "Sat_Div1"
                Date.TryParse(Sat_Date.Text, l_str_date)
            End If
            ' On postback, a value that already holds a "Div" name is kept, so the day the user
            ' selected survives week redraws.
            If Not String.IsNullOrEmpty(HiddenContextDayDate.Value) Then
                If Not HiddenContextDayDate.Value.Contains("Div") OrElse Not Me.IsPostBack Then
                    HiddenContextDayDate.Value = AOCulture.gf_ApplyDateFormat(l_str_date.ToShortDateString) & "*" & lstringDiv
                End If
            Else
                HiddenContextDayDate.Value = AOCulture.gf_ApplyDateFormat(l_str_date.ToShortDateString) & "*" & lstringDiv
            End If

            ' Formatting is applied last because the comparisons above need the unformatted
            ' short-date text.
            AOCulture.gf_ApplyFormat(AOCulture.Format.ShortDate, Sun_Date, Mon_Date, Tue_Date, Wed_Date, Thu_Date, Fri_Date, Sat_Date)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#End Region

End Class
