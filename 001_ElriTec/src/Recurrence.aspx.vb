Imports BQTimeLock2014Net
Imports Jayrock.Json.Conversion
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Data

''' <summary>
''' Code-behind for a popup that edits one event's recurrence. On first load it reads any existing
''' event_recurrence row into the pattern controls (daily, weekly, monthly, yearly) and the range
''' controls (no end, end after N, end by date). On save it stores a recurrence entry through
''' clsEvents. GenerateEventOcurrences then copies the master event row once per occurrence and
''' moves the master onto the first occurrence. ViewState("ls_recurrence_id") carries the existing
''' recurrence id between load, delete and regenerate.
''' </summary>
Public Class Recurrence
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Ordinal selector for the first-to-last choices. getStartDay treats the value as how many
    ''' earlier matches to skip, so First (0) means the first match. Last (4) asks for a fifth
    ''' match, which is pulled back a week when it spills into the next month.
    ''' </summary>
    Public Enum Start
        First
        Second
        Third
        Fourth
        Last
    End Enum
    ''' <summary>
    ''' The first seven members have the same numbers as System.DayOfWeek (Sunday = 0 to Saturday =
    ''' 6), so getStartDay compares a date's DayOfWeek with pType directly. Day = 7, WeekDay = 8 and
    ''' WeekendDay = 9 select the non-weekday rules. The string code "9" passed on by
    ''' RetrieveCalc_Monthly_Date becomes WeekendDay here.
    ''' </summary>
    Public Enum Type
        Sunday
        Monday
        Tuesday
        Wednesday
        Thursday
        Friday
        Saturday
        Day
        WeekDay
        WeekendDay
    End Enum
    Dim fb_Check As Boolean
    Dim fb_ValueChanged As Boolean
    Public Shared dt_EndDate As DateTime
    Dim fdt_startDate As DateTime
    Dim fdt_EndDate As DateTime
    ''' <summary>
    ''' Maps an ordinal index 0 to 4 to its English word; any other index falls back to "First".
    ''' </summary>
    Public Function WhichWeek(ByVal iWhichWeek As Integer) As String
        Select Case iWhichWeek
            Case 0
                Return "First "
            Case 1
                Return "Second"
            Case 2
                Return "Third"
            Case 3
                Return "Fourth"
            Case 4
                Return "Last"
            Case Else
                Return "First"
        End Select
    End Function

    ''' <summary>
    ''' Returns the English month name whatever the current culture is. DateTime.Month is always 1
    ''' to 12, so the result always comes from one of the twelve named cases.
    ''' </summary>
    Public Function WhichMonth(ByVal Month As DateTime) As String
        Select Case Month.Month
            Case 1
                Return "January"
            Case 2
                Return "February"
            Case 3
                Return "March"
            Case 4
                Return "April"
            Case 5
                Return "May"
            Case 6
                Return "June"
            Case 7
                Return "July"
            Case 8
                Return "August"
            Case 9
                Return "September"
            Case 10
                Return "October"
            Case 11
                Return "November"
            Case 12
                Return "December"
            Case Else
                Return "January"
        End Select
    End Function
    ''' <summary>
    ''' Runs on every request, but only the session check and client setup run on postbacks. The
    ''' control setup below runs on the first request only; after that the controls keep their state
    ''' through ViewState, and the CheckedChanged handlers switch panels.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A mismatch between the stored "ID" and the live session id is treated as an expired
        ' session. The message is written and Response.End stops the request, so none of the setup
        ' below runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot) : Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        AOCulture.gf_AddDateFormatInfo(Me)

        ' First request only: query-string values seed Session and the controls, and then a stored
        ' recurrence, if there is one, overrides the defaults.
        If IsPostBack = False Then
            Session("dt_EndDate") = Nothing
            txtDate.Text = Session("ClientDate").Date
            ' Request.QueryString returns Nothing for a missing key, and in VB Nothing compares
            ' equal to "". So an absent or empty StartTime or EndTime falls back to the 10:00 AM /
            ' 10:30 AM defaults.
            Session("StartTime") = If(Request.QueryString("StartTime") = "", "10:00 AM", Request.QueryString("StartTime"))
            Session("EndTime") = If(Request.QueryString("EndTime") = "", "10:30 AM", Request.QueryString("EndTime"))
            ' The id is kept in ViewState here, but the database calls in this class read
            ' Request.Params("event_id") or Request.QueryString("Event_id") directly. The query
            ' string must therefore keep carrying it on postbacks.
            ViewState("recEvent_id") = Request.QueryString("Event_id")
            Dim FP_arr(2) As String
            FP_arr(0) = Session("StartTime")
            FP_arr(1) = Session("EndTime")
            FP_ControlAttributes()
            ' Fills both time dropdowns before any SelectedValue is assigned, so the assignments
            ' that follow have items to match.
            gp_PopulateValueListWithTimes(DDStartTime, DDEndTime, FP_arr)
            ' Must run before the ViewState("ls_recurrence_id") test below, because this call is
            ' what sets that key. It also selects times from the event row, which the two
            ' Session-based assignments then overwrite.
            fp_RetreiveEventsRespectiveRecurrenceAttached()
            DDStartTime.SelectedValue = Session("StartTime")
            DDEndTime.SelectedValue = Session("EndTime")
            chkIsRecurring.Style.Add("display", "none")
            ' Concatenating with "" turns a Nothing ViewState entry into "", so both a missing and
            ' an empty id hide the remove link. Only an event already tied to a recurrence offers
            ' removal.
            If ViewState("ls_recurrence_id") & "" <> "" Then
                lnkRemoveRecurrence.Style.Add("display", "block")
            Else
                lnkRemoveRecurrence.Style.Add("display", "none")
            End If
            PnlPattern.Enabled = True : PnlRange.Enabled = True : PnlDaily.Enabled = True : PnlWeekly.Enabled = True
            PnlMonthly.Enabled = True : PnlYearly.Enabled = True
            txtStartTime.Text = Session("StartTime")
            txtEndTime.Text = Session("EndTime")
            ' Duration arrives from the query string and is made read-only in the browser.
            ' GenerateEventOcurrences writes this text into the duration column; on the master row
            ' it uses 0 when the text is not numeric.
            TxtHrs.Text = Request.QueryString("duration")
            ' Replaces the ClientDate value assigned above, so the pDate query value is the one
            ' that counts. The weekday tick and the yearly defaults below read this converted
            ' text.
            txtDate.Text = AOCulture.gf_ConvertToSystemDate(Request.QueryString("pDate"))
            TxtHrs.Attributes.Add("readonly", "readonly")
            ' The text is converted implicitly to Date and the matching day box is ticked. This
            ' adds to any days restored from a stored weekly pattern, since fp_set_DayOfWeek never
            ' clears a box.
            fp_set_DayOfWeek(txtDate.Text)
            ' When no yearly recurrence was restored, the yearly month lists and day default to
            ' the event date, or to today if the text does not parse. A restored yearly pattern
            ' keeps its own values.
            If optYearlyPattern.Checked = False Then
                Dim tDate As DateTime

                Try
                    tDate = CDate(txtDate.Text)
                Catch ex As Exception
                    tDate = Now
                End Try

                cmbMonthEvery.SelectedValue = tDate.Month
                cmbMonth2.SelectedValue = tDate.Month
                txtYearly.Text = tDate.Day
            End If
            AOCulture.gf_ApplyFormat(AOCulture.Format.date, txtDate)
        End If
    End Sub
    ''' <summary>
    ''' Builds a 96-row single-column table of times in 15-minute steps and binds it to both time
    ''' dropdowns. Each half-day starts with the four 12:xx rows and then runs 01:00 to 11:45, so
    ''' the order is 12:00 AM to 11:45 AM, then 12:00 PM to 11:45 PM. Any exception is caught and
    ''' ignored.
    ''' </summary>
    Private Sub PopulateValueListWithTimes()
        Try
            Dim dt As New DataTable
            Dim ds As New DataSet
            Dim dr As DataRow
            Dim i As Integer
            Dim ctr As Integer = 0
            dr = dt.NewRow
            dt.Columns.Add("Time")
            For ampmtrue = 0 To 1
                For i = 12 To 12
                    For ii = 0 To 59 Step 15
                        Select Case ampmtrue
                            Case 0
                                ' Format(i, "00") pads the hour and minute to two digits, giving
                                ' values such as "01:15 AM" and "12:45 PM".
                                dr.Item(0) = Trim(Format(i, "00") + ":" + Format(ii, "00") + " AM")
                            Case 1
                                dr.Item(0) = Trim(Format(i, "00") + ":" + Format(ii, "00") + " PM")
                        End Select
                        ' A fresh row is created after each Add because adding the same DataRow to
                        ' a table twice throws.
                        dt.Rows.Add(dr)
                        dr = dt.NewRow

                    Next ii
                Next
                For i = 1 To 11
                    For ii = 0 To 59 Step 15
                        Select Case ampmtrue
                            Case 0
                                dr.Item(0) = Trim(Format(i, "00") + ":" + Format(ii, "00") + " AM")
                            Case 1
                                dr.Item(0) = Trim(Format(i, "00") + ":" + Format(ii, "00") + " PM")
                        End Select

                        dt.Rows.Add(dr)
                        dr = dt.NewRow
                    Next ii
                Next
            Next
            ds.Tables.Add(dt)
            DDStartTime.DataSource = dt
            DDStartTime.DataBind()
            DDEndTime.DataSource = dt
            DDEndTime.DataBind()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Ticks day boxes from a string read left to right, Sunday first: a "1" at position t ticks
    ''' that day, so "0100010" ticks Monday and Friday. Other characters leave the box as it is, so
    ''' this only ever adds ticks, and positions past seven match no case.
    ''' </summary>
    Public Sub fp_set_iDayOfWeek(ByVal strDate As String)
        Dim t As Integer
        For t = 1 To Len(strDate)
            If Mid(strDate, t, 1) = 1 Then
                Select Case t
                    Case 1
                        ChkSun.Checked = True
                    Case 2
                        ChkMon.Checked = True
                    Case 3
                        ChkTue.Checked = True
                    Case 4
                        ChkWed.Checked = True
                    Case 5
                        ChkThu.Checked = True
                    Case 6
                        ChkFri.Checked = True
                    Case 7
                        ChkSat.Checked = True
                End Select
            Else
                Select Case t
                    Case 6
                    Case 7
                    Case 1
                    Case 2
                    Case 3
                    Case 4
                    Case 5
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Attaches the client-side NumericOnly keypress filter to the five count fields: weekly
    ''' interval, monthly day, both monthly intervals and yearly day. Their text is later converted
    ''' with CInt during generation.
    ''' </summary>
    Sub FP_ControlAttributes()
        txtWeekly.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtDay.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMonthly.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMonthly2.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtYearly.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
    End Sub
    ''' <summary>
    ''' Clears every pattern radio button. Each pattern handler calls this and then re-checks its
    ''' own button, so exactly one pattern is checked afterwards, and fp_insertRecurringDetails
    ''' dispatches on it.
    ''' </summary>
    Sub ResetAllPattern_options()
        optDailypattern.Checked = False
        optWeeklyPattern.Checked = False
        optYearlyPattern.Checked = False
        optMonthlyPattern.Checked = False
        optYearlyPattern.Checked = False
    End Sub
    ''' <summary>
    ''' Only records that something changed; the same Session flag is set by almost every option
    ''' handler on this page.
    ''' </summary>
    Protected Sub optEveryWeekly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEveryWeekly.CheckedChanged
        Session("fb_ValueChanged") = True
    End Sub
    ''' <summary>
    ''' optEveryMonthly and optTheMonthly clear each other on the server. The save tests
    ''' optEveryMonthly first and treats anything else as the Nth-weekday form, so it sees one
    ''' consistent choice.
    ''' </summary>
    Protected Sub optEveryMonthly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEveryMonthly.CheckedChanged
        Session("fb_ValueChanged") = True
        optTheMonthly.Checked = False
    End Sub
    Protected Sub optTheMonthly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTheMonthly.CheckedChanged
        Session("fb_ValueChanged") = True
        optEveryMonthly.Checked = False
    End Sub
    ''' <summary>
    ''' Each day box sets Session("fb_Check") to True when ticked but never back to False when
    ''' unticked. Only ff_CheckWeekSelected recomputes it from all seven boxes.
    ''' </summary>
    Protected Sub ChkSun_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkSun.CheckedChanged
        If ChkSun.Checked = True Then
            Session("fb_Check") = True
        End If
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub ChkMon_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkMon.CheckedChanged
        If ChkMon.Checked = True Then
            Session("fb_Check") = True
        End If
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub ChkTue_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkTue.CheckedChanged
        If ChkTue.Checked = True Then
            Session("fb_Check") = True
        End If
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub ChkWed_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkWed.CheckedChanged
        If ChkWed.Checked = True Then
            Session("fb_Check") = True
        End If
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub ChkThu_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkThu.CheckedChanged
        If ChkThu.Checked = True Then
            Session("fb_Check") = True
        End If
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub ChkFri_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkFri.CheckedChanged
        If ChkFri.Checked = True Then
            Session("fb_Check") = True

        End If
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub ChkSat_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkSat.CheckedChanged
        If ChkSat.Checked = True Then
            Session("fb_Check") = True
        End If
        Session("fb_ValueChanged") = True
    End Sub

    ''' <summary>
    ''' Same pairing as the monthly options: choosing the fixed-date yearly form clears the
    ''' weekday-ordinal form, and the save tests optEveryYearly first.
    ''' </summary>
    Protected Sub optEveryYearly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEveryYearly.CheckedChanged
        optTheYearly.Checked = False
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub optTheYearly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTheYearly.CheckedChanged
        optEveryYearly.Checked = False
        Session("fb_ValueChanged") = True
    End Sub
    ''' <summary>
    ''' Returns True and leaves Session("fb_Check") True when at least one of the seven day boxes is
    ''' ticked, checking Saturday first and then Sunday to Friday. Only when none is ticked does it
    ''' set the flag to False and return False; the checking order does not change the result.
    ''' </summary>
    Private Function ff_CheckWeekSelected() As Boolean
        ff_CheckWeekSelected = True
        If ChkSat.Checked = True Then
            Session("fb_Check") = True
        Else : If ChkSun.Checked = True Then
                Session("fb_Check") = True
            Else : If ChkMon.Checked = True Then
                    Session("fb_Check") = True
                Else : If ChkTue.Checked = True Then
                        Session("fb_Check") = True
                    Else : If ChkWed.Checked = True Then
                            Session("fb_Check") = True
                        Else : If ChkThu.Checked = True Then
                                Session("fb_Check") = True
                            Else : If ChkFri.Checked = True Then
                                    Session("fb_Check") = True
                                Else
                                    Session("fb_Check") = False
                                    Return (False)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Maps the trimmed ordinal text of the monthly combo (pCmbType = 1) or the yearly combo (any
    ''' other value) to 10, 20, 30, 40 or 50, ignoring case; " third " gives 30. Text outside the
    ''' five words leaves the Integer result at its default 0.
    ''' </summary>
    Private Function ff_getSelectedDayTypeValue(ByVal pCmbType As Integer) As Integer
        Dim ls_DayType As String
        If pCmbType = 1 Then
            ls_DayType = Trim(Me.cmbDayTypeMonthly.Text)
        Else
            ls_DayType = Trim(Me.cmbDayTypeYearly.Text)
        End If
        Select Case UCase(ls_DayType)
            Case "FIRST"
                ff_getSelectedDayTypeValue = 10
            Case "SECOND"
                ff_getSelectedDayTypeValue = 20
            Case "THIRD"
                ff_getSelectedDayTypeValue = 30
            Case "FOURTH"
                ff_getSelectedDayTypeValue = 40
            Case "LAST"
                ff_getSelectedDayTypeValue = 50
        End Select

    End Function
    ''' <summary>
    ''' Maps the trimmed day text of the monthly (pCmbType = 1) or yearly combo to a code: Day 1,
    ''' Weekday 2, Weekend Day 3 (with the space), then Sunday 4 through Saturday 10. Unknown text
    ''' gives 0. These codes differ from the Type enum, where Sunday is 0, so the two numberings
    ''' must not be mixed.
    ''' </summary>
    Private Function ff_getSelectedDayValue(ByVal pCmbType As Integer) As Integer
        Dim ls_DayType As String
        If pCmbType = 1 Then
            ls_DayType = Trim(Me.cmbDayMonthly.Text)
        Else
            ls_DayType = Trim(Me.cmbDayYearly.Text)
        End If
        Select Case UCase(ls_DayType)
            Case "DAY"
                ff_getSelectedDayValue = 1
            Case "WEEKDAY"
                ff_getSelectedDayValue = 2
            Case "WEEKEND DAY"
                ff_getSelectedDayValue = 3
            Case "SUNDAY"
                ff_getSelectedDayValue = 4
            Case "MONDAY"
                ff_getSelectedDayValue = 5
            Case "TUESDAY"
                ff_getSelectedDayValue = 6
            Case "WEDNESDAY"
                ff_getSelectedDayValue = 7
            Case "THURSDAY"
                ff_getSelectedDayValue = 8
            Case "FRIDAY"
                ff_getSelectedDayValue = 9
            Case "SATURDAY"
                ff_getSelectedDayValue = 10

        End Select

    End Function
    ''' <summary>
    ''' Converts an English month name in any letter case to 1 to 12; any other text, including
    ''' month names in other languages, gives 0.
    ''' </summary>
    Private Function ff_getSelectedMonthValue(ByVal strMonth As String) As Integer

        Select Case UCase(strMonth)
            Case "JANUARY"
                ff_getSelectedMonthValue = 1
            Case "FEBRUARY"
                ff_getSelectedMonthValue = 2
            Case "MARCH"
                ff_getSelectedMonthValue = 3
            Case "APRIL"
                ff_getSelectedMonthValue = 4
            Case "MAY"
                ff_getSelectedMonthValue = 5
            Case "JUNE"
                ff_getSelectedMonthValue = 6
            Case "JULY"
                ff_getSelectedMonthValue = 7
            Case "AUGUST"
                ff_getSelectedMonthValue = 8
            Case "SEPTEMBER"
                ff_getSelectedMonthValue = 9
            Case "OCTOBER"
                ff_getSelectedMonthValue = 10
            Case "NOVEMBER"
                ff_getSelectedMonthValue = 11
            Case "DECEMBER"
                ff_getSelectedMonthValue = 12

        End Select

    End Function
    ''' <summary>
    ''' Returns an Object: a Date when CDate can read the value with the current culture, otherwise
    ''' the input unchanged. Callers therefore cannot assume the result is a Date.
    ''' </summary>
    Function CCDate(ByVal ndate)
        Try
            Dim provider As New Globalization.CultureInfo("en-US", True)
            CCDate = CDate(ndate)
        Catch ex As Exception
            CCDate = ndate
        End Try
    End Function

    ''' <summary>
    ''' Shows the daily panel, hides the other three, and makes daily the single checked pattern. It
    ''' is also called directly when a stored daily recurrence is restored or no recurrence exists.
    ''' That is why it keeps a restored every-weekday choice and defaults to every-N-days only when
    ''' that option is not set.
    ''' </summary>
    Protected Sub optDaily_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optDailypattern.CheckedChanged
        PnlDaily.Visible = True
        PnlWeekly.Visible = False
        PnlMonthly.Visible = False
        PnlYearly.Visible = False
        Session("fb_ValueChanged") = True
        ResetAllPattern_options()
        optDailypattern.Checked = True
        If optEveryWeekDay.Checked = False Then
            optEveryDaily.Checked = True
        End If

    End Sub
    ''' <summary>
    ''' Copies the daily panel's top and left inline styles so the weekly panel appears in the same
    ''' place, then shows it alone. A restored weekly pattern also passes through here, so
    ''' optEveryWeekly always ends up checked.
    ''' </summary>
    Protected Sub optWeekly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optWeeklyPattern.CheckedChanged
        PnlWeekly.Style.Add("top", PnlDaily.Style("top").ToString())
        PnlWeekly.Style.Add("left", PnlDaily.Style("left").ToString())
        PnlWeekly.Visible = True
        PnlDaily.Visible = False
        PnlMonthly.Visible = False
        PnlYearly.Visible = False
        optEveryWeekly.Checked = True
        Session("fb_ValueChanged") = True
        ResetAllPattern_options()
        optWeeklyPattern.Checked = True

    End Sub

    ''' <summary>
    ''' Ticks the one day box matching the date's weekday and leaves the other boxes as they were.
    ''' The Function declares no return value, so it returns Nothing.
    ''' </summary>
    Function fp_set_DayOfWeek(ByVal dDate As Date)
        Select Case dDate.DayOfWeek
            Case System.DayOfWeek.Sunday
                ChkSun.Checked = True
                Exit Select
            Case System.DayOfWeek.Monday
                ChkMon.Checked = True
                Exit Select
            Case System.DayOfWeek.Tuesday
                ChkTue.Checked = True
                Exit Select
            Case System.DayOfWeek.Wednesday
                ChkWed.Checked = True
                Exit Select
            Case System.DayOfWeek.Thursday
                ChkThu.Checked = True
                Exit Select
            Case System.DayOfWeek.Friday
                ChkFri.Checked = True
                Exit Select
            Case System.DayOfWeek.Saturday
                ChkSat.Checked = True
                Exit Select
        End Select
    End Function
    ''' <summary>
    ''' Positions and shows the monthly panel like the weekly handler. The every/the sub-option is
    ''' left alone, so a restored Nth-weekday choice survives.
    ''' </summary>
    Protected Sub optMonthly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optMonthlyPattern.CheckedChanged
        PnlMonthly.Style.Add("top", PnlDaily.Style("top").ToString())
        PnlMonthly.Style.Add("left", PnlDaily.Style("left").ToString())
        PnlDaily.Visible = False
        PnlWeekly.Visible = False
        PnlMonthly.Visible = True
        PnlYearly.Visible = False

        Session("fb_ValueChanged") = True
        Dim bl_Checked As Boolean = optTheMonthly.Checked
        Session("fb_ValueChanged") = True
        ResetAllPattern_options()
        optMonthlyPattern.Checked = True

    End Sub
    ''' <summary>
    ''' Same layout switch for the yearly panel. The yearly month and day defaults come from
    ''' Page_Load or the restored row, not from here.
    ''' </summary>
    Protected Sub optYearly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optYearlyPattern.CheckedChanged
        PnlYearly.Style.Add("top", PnlDaily.Style("top").ToString())
        PnlYearly.Style.Add("left", PnlDaily.Style("left").ToString())

        PnlDaily.Visible = False
        PnlWeekly.Visible = False
        PnlMonthly.Visible = False
        PnlYearly.Visible = True

        Session("fb_ValueChanged") = True
        ResetAllPattern_options()
        optYearlyPattern.Checked = True

    End Sub
    ''' <summary>
    ''' The three range options are kept mutually exclusive on the server: each handler clears all
    ''' three through ResetAllRange_options and re-checks its own. fp_insertRecurringDetails tests
    ''' them in the order no end, end after, end by.
    ''' </summary>
    Protected Sub optNoEnd_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optNoEnd.CheckedChanged
        Call ResetAllRange_options()
        optNoEnd.Checked = True
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub optEndAfter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEndAfter.CheckedChanged
        Call ResetAllRange_options()
        optEndAfter.Checked = True
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub optEndBy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEndBy.CheckedChanged
        Call ResetAllRange_options()
        optEndBy.Checked = True
        Session("fb_ValueChanged") = True
    End Sub
    Sub ResetAllRange_options()
        optNoEnd.Checked = False : optEndAfter.Checked = False : optEndBy.Checked = False
    End Sub
    ''' <summary>
    ''' The two daily sub-options are set against each other because the save branches on
    ''' optEveryDaily alone and treats anything else as the weekday form.
    ''' </summary>
    Protected Sub optEveryDaily_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEveryDaily.CheckedChanged
        optEveryDaily.Checked = True
        optEveryWeekDay.Checked = False
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub optEveryWeekDay_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEveryWeekDay.CheckedChanged
        optEveryWeekDay.Checked = True
        optEveryDaily.Checked = False
        Session("fb_ValueChanged") = True
    End Sub
    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_insertRecurringDetails()
    End Sub
    ''' <summary>
    ''' Removes the whole series and detaches this event (pRemove = True), then reloads the opener
    ''' window so it shows the change, and closes the popup.
    ''' </summary>
    Private Sub lnkRemoveRecurrence_Click(sender As Object, e As System.EventArgs) Handles lnkRemoveRecurrence.Click
        fpDeleteRecurrence(True)
        ClientScript.RegisterStartupScript(Page.GetType, "closeme", "<script> window.opener.document.location.reload();window.close()</script>")
    End Sub
    ''' <summary>
    ''' This function checks if event is recurring or not,if so it removes the child events from recurrence and deletes the record from the event_recurrence table based on the event_recurrence_id
    ''' </summary>
    ''' <param name="pRemove">If true, it will unlink it from the main event;if false, it will only delete the child recurrence</param>
    ''' <remarks></remarks>
    Public Sub fpDeleteRecurrence(ByVal pRemove As Boolean)
        ' Clears a stored series around its master event in a fixed order: sibling rows in
        ' user_sync_event and event first, then the event_recurrence row, and with pRemove the
        ' master's own link last.
        Dim ls_SQLstmt As String = String.Empty
        'Add to SyncDeletedItems before removing recurring entries

        gpAddIn_sync_deleted_items(ViewState("ls_recurrence_id"), True, Request.Params("event_id"), False, False)
        ' Removes sync rows for every event of the series except the master. ff_SqlId turns a
        ' non-numeric id into the literal NULL, and a comparison with NULL matches no row, so such
        ' an id makes this delete remove nothing.
        ls_SQLstmt = "DELETE FROM user_sync_event where event_id in(select event_id from event where event_recurrence_id='" & ViewState("ls_recurrence_id") & "'"
        ls_SQLstmt &= " and event_id <> " & ff_SqlId(Request.Params("event_id")) & ")"
        gf_ExecuteQuery(clsEvents.Connection(), ls_SQLstmt)
        ls_SQLstmt = "  Delete from event where event_Recurrence_id='{" & ViewState("ls_recurrence_id") & "}' "
        ls_SQLstmt &= " and event_id <> " & ff_SqlId(Request.Params("event_id"))
        ' The event_recurrence row is deleted only when the sibling delete's scalar result is
        ' anything other than "0".
        If gf_ExecuteQueryScalar(ls_SQLstmt, clsEvents.Connection()) <> "0" Then
            ls_SQLstmt = "delete from event_recurrence where event_recurrence_id='{" & ViewState("ls_recurrence_id") & "}'"
            gf_ExecuteQueryScalar(ls_SQLstmt, clsEvents.Connection())
        End If

        ' pRemove = False is the regenerate path used by GenerateEventOcurrences. There the master
        ' keeps its recurrence id until the new id is written over it.
        If pRemove Then
            ls_SQLstmt = "UPDATE event SET event_Recurrence_id = NULL WHERE event_id = " & ff_SqlId(Request.Params("event_id"))
            gf_ExecuteQuery(clsEvents.Connection(), ls_SQLstmt)
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the link handler, which ignores its arguments, so both buttons run the same
    ''' save.
    ''' </summary>
    Protected Sub ImageBtnSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageBtnSave.Click
        lnkSave_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Saves the dialog. It works out the series start and end strings from the range option and
    ''' stores the recurrence through clsEvents.InsertRecurrenceEntry for the checked pattern. Only
    ''' when that reports success does it generate the occurrences and copy the master's attendees
    ''' to them. On failure the popup either asks through the page's fpAsk script or just closes.
    ''' </summary>
    Private Sub fp_insertRecurringDetails()
        ' Both dates are converted to the system format before any IsDate or CDate call below
        ' reads them. They are formatted back for display at the end of the method.
        txtDate.Text = AOCulture.gf_ConvertToSystemDate(txtDate.Text)
        txtDateRangeEndBy.Text = AOCulture.gf_ConvertToSystemDate(txtDateRangeEndBy.Text)

        Dim endDate As String
        Dim iType As Integer
        Dim StartDate As String
        Dim bl_Inserted As Boolean = False
        Dim ls_StartDateTimeString As String
        Dim ll_NewStartDateString, ls_NewStartDateString As String
        Dim ll_NewEndDate As DateTime
        Dim ls_ApplyToRecurring As String

        Dim li_RangeType As Integer
        ' A "Yes" in the hidden field is consumed once: it is reset to "No" and the
        ' apply-to-recurring value is blanked. Otherwise the isRecurring query value is used, with
        ' String.Concat turning a missing value into "". The value "Ask" decides which failure
        ' script runs below.
        If String.Concat(HiddenOverwriteRecurrence.Value, "") = "Yes" Then
            HiddenOverwriteRecurrence.Value = "No"
            ls_ApplyToRecurring = ""
        Else
            ls_ApplyToRecurring = String.Concat(Request.QueryString("isRecurring"), "")
        End If
        Dim fb_saveDate As Object = Nothing
        Dim li_Occurences As Integer = 0
        Dim objEvents As New clsEvents

        ' The master's stored end supplies the end day. An empty result, from no row or NULL,
        ' falls back to the start date text.
        endDate = gf_ExecuteQueryScalar("select end_datetime from event where event_id=" & ff_SqlId(Request.Params("event_id")) & "", clsEvents.Connection())
        If endDate = "" Then
            endDate = txtDate.Text
        End If

        ' An unreadable start date is replaced with January 1 of the current year, so the CDate
        ' calls that follow still succeed.
        If IsDate(txtDate.Text) = False Then txtDate.Text = "01/01/" & Now.Year
        StartDate = txtDate.Text & " " & txtStartTime.Text

        ' VB names ignore case, so EndDate is the same local as endDate. It now holds the end day
        ' followed by the chosen end time, such as " 10:30 AM". Converting a Date to String drops
        ' a midnight time part, so only the date comes before the time text.
        EndDate = CDate(endDate).Date & " " & txtEndTime.Text
        ls_StartDateTimeString = String.Empty
        ls_NewStartDateString = String.Empty
        ll_NewStartDateString = String.Empty
        '1.No End Date
        If optNoEnd.Checked = True Then
            ls_NewStartDateString = StartDate
            ll_NewEndDate = New DateTime(DateTime.Now.Year + 1, 12, 31)
            ll_NewStartDateString = ll_NewEndDate & " " & txtEndTime.Text
            li_RangeType = 1
        ElseIf optEndAfter.Checked = True Then
            'Occurences
            ls_NewStartDateString = StartDate
            ' End after N: both bounds come from the master row. The occurrence count travels
            ' separately as txtEndAfter.Text.
            ll_NewStartDateString = EndDate
            li_RangeType = 2
        ElseIf optEndBy.Checked = True Then
            'date range end by
            ls_NewStartDateString = StartDate
            ' End by: the end-by day plus the end time becomes the series end, and EndDate is
            ' overwritten with the same value so the separate end argument agrees. If no range
            ' option is checked, both strings stay empty and li_RangeType stays 0, which gives
            ' GenerateEventOcurrences a loop count of 0.
            ll_NewEndDate = txtDateRangeEndBy.Text
            ll_NewStartDateString = ll_NewEndDate.Date & " " & txtEndTime.Text
            li_RangeType = 3
            EndDate = ll_NewStartDateString     'For the case where "events Prior to  Recurring Date are updated" if value not change it is updating ALL 
        End If

        ' Daily every N days: pattern type 1 with txtDailyFrequency as the step. Whatever
        ' ls_StartDateTimeString holds after InsertRecurrenceEntry is passed on as the recurrence
        ' id. GenerateEventOcurrences parses it as a Guid, and hdnRepeating stores it.
        If optDailypattern.Checked = True Then
            iType = 1
            If optEveryDaily.Checked = True Then
                bl_Inserted = objEvents.InsertRecurrenceEntry(optDailypattern.Text, txtDailyFrequency.Text, 1, 0, 0, ls_NewStartDateString, ll_NewStartDateString, li_RangeType, txtEndAfter.Text, ll_NewStartDateString, ls_StartDateTimeString, txtStartTime.Text, txtEndTime.Text, "", "", ls_ApplyToRecurring)
                If bl_Inserted = True Then
                    GenerateEventOcurrences(Request.Params("event_id"), ls_StartDateTimeString, txtEndAfter.Text, txtDailyFrequency.Text, li_RangeType, ls_NewStartDateString, ll_NewStartDateString, 1, "Daily", "0")
                End If
            Else
                ' Daily every weekday (type 2): the range strings are set again from the same
                ' sources, and for end by the raw end-by text is used without the end time.
                ' GenerateEventOcurrences forces a one-day step for this type and skips Saturdays
                ' and Sundays.
                If optEndAfter.Checked = True Then
                    ls_NewStartDateString = StartDate : ll_NewStartDateString = EndDate : li_RangeType = 2
                ElseIf optEndBy.Checked = True Then
                    ls_NewStartDateString = StartDate : ll_NewStartDateString = txtDateRangeEndBy.Text : li_RangeType = 3
                End If
                bl_Inserted = objEvents.InsertRecurrenceEntry(optDailypattern.Text, txtDailyFrequency.Text, 2, 0, 0, ls_NewStartDateString, ll_NewStartDateString, li_RangeType, txtEndAfter.Text, EndDate, ls_StartDateTimeString, txtStartTime.Text, txtEndTime.Text, "", "", ls_ApplyToRecurring)
                If bl_Inserted = True Then
                    GenerateEventOcurrences(Request.Params("event_id"), ls_StartDateTimeString, txtEndAfter.Text, txtDailyFrequency.Text, li_RangeType, ls_NewStartDateString, ll_NewStartDateString, 2, "Daily", "0")
                End If
            End If
        ElseIf optWeeklyPattern.Checked = True Then
            ' Weekly days are stored as DayOfWeek digits, Sunday = 0, each followed by a newline;
            ' ticking Monday and Wednesday gives "1", newline, "3", newline. The restore checks
            ' the string with Contains for each box's digit. Generation uses Contains with each
            ' date's DayOfWeek, which VB converts to the same digit.
            Dim ls_bitmapWeekDay As String
            ls_bitmapWeekDay = (IIf(ChkSun.Checked = True, 0 & Environment.NewLine, "")) & (IIf(ChkMon.Checked = True, 1 & Environment.NewLine, "")) & (IIf(ChkTue.Checked = True, 2 & Environment.NewLine, "")) & (IIf(ChkWed.Checked = True, 3 & Environment.NewLine, "")) & (IIf(ChkThu.Checked = True, 4 & Environment.NewLine, "")) & (IIf(ChkFri.Checked = True, 5 & Environment.NewLine, "")) & (IIf(ChkSat.Checked = True, 6 & Environment.NewLine, ""))
            bl_Inserted = objEvents.InsertRecurrenceEntry(optWeeklyPattern.Text, txtWeekly.Text, 2, ls_bitmapWeekDay, 0, ls_NewStartDateString, ll_NewStartDateString, li_RangeType, txtEndAfter.Text, EndDate, ls_StartDateTimeString, txtStartTime.Text, txtEndTime.Text, "", "", ls_ApplyToRecurring)
            If bl_Inserted = True Then
                GenerateEventOcurrences(Request.Params("event_id"), ls_StartDateTimeString, txtEndAfter.Text, txtDailyFrequency.Text, li_RangeType, ls_NewStartDateString, ll_NewStartDateString, 2, "Weekly", "0")
            End If
        ElseIf optMonthlyPattern.Checked = True Then
            ' Monthly on a fixed day: txtDay is the day of the month, also passed as the qualifier
            ' for generation, and txtMonthly is the interval in months.
            If optEveryMonthly.Checked = True Then
                bl_Inserted = objEvents.InsertRecurrenceEntry(optMonthlyPattern.Text, txtMonthly.Text, 1, "", txtDay.Text, ls_NewStartDateString, ll_NewStartDateString, li_RangeType, txtEndAfter.Text, EndDate, ls_StartDateTimeString, txtStartTime.Text, txtEndTime.Text, txtDay.Text, "", ls_ApplyToRecurring)
                If bl_Inserted = True Then
                    GenerateEventOcurrences(Request.Params("event_id"), ls_StartDateTimeString, txtEndAfter.Text, txtMonthly.Text, li_RangeType, ls_NewStartDateString, ll_NewStartDateString, 1, "Monthly", txtDay.Text)
                End If
            Else
                ' Monthly on the Nth weekday: the day combo value goes in the same argument slot
                ' as the weekly day list, and the ordinal combo value in the next one. That
                ' matches where the restore reads them back, from days_of_week and qualifier.
                bl_Inserted = objEvents.InsertRecurrenceEntry(optMonthlyPattern.Text, txtMonthly2.Text, 2, cmbDayMonthly.SelectedValue, cmbDayTypeMonthly.SelectedValue, ls_NewStartDateString, ll_NewStartDateString, li_RangeType, txtEndAfter.Text, EndDate, ls_StartDateTimeString, txtStartTime.Text, txtEndTime.Text, txtDay.Text, "", ls_ApplyToRecurring)
                If bl_Inserted = True Then
                    GenerateEventOcurrences(Request.Params("event_id"), ls_StartDateTimeString, txtEndAfter.Text, txtMonthly.Text, li_RangeType, ls_NewStartDateString, ll_NewStartDateString, 2, "Monthly", txtDay.Text)
                End If
            End If
        ElseIf optYearlyPattern.Checked = True Then
            ' Yearly on a fixed date: the interval is fixed at 1 and cmbMonthEvery's value goes in
            ' the day-list slot, from which days_of_week is restored. Generation takes the month
            ' from cmbMonthEvery's index, not its value.
            If optEveryYearly.Checked = True Then
                bl_Inserted = objEvents.InsertRecurrenceEntry(optYearlyPattern.Text, 1, 1, cmbMonthEvery.SelectedValue, cmbMonthEvery.SelectedValue, ls_NewStartDateString, ll_NewStartDateString, li_RangeType, txtEndAfter.Text, EndDate, ls_StartDateTimeString, txtStartTime.Text, txtEndTime.Text, txtYearly.Text, cmbMonth2.SelectedValue, ls_ApplyToRecurring)
                If bl_Inserted = True Then
                    GenerateEventOcurrences(Request.Params("event_id"), ls_StartDateTimeString, txtEndAfter.Text, txtMonthly.Text, li_RangeType, ls_NewStartDateString, ll_NewStartDateString, 1, "Yearly", txtYearly.Text)
                End If
            Else
                ' Yearly on the Nth weekday of a month: the day and ordinal combos are used as in
                ' the monthly form, with cmbMonth2 for the month. Generation recomputes the day
                ' for each year.
                bl_Inserted = objEvents.InsertRecurrenceEntry(optYearlyPattern.Text, 1, 2, cmbDayYearly.SelectedValue, cmbDayTypeYearly.SelectedValue, ls_NewStartDateString, ll_NewStartDateString, li_RangeType, txtEndAfter.Text, EndDate, ls_StartDateTimeString, txtStartTime.Text, txtEndTime.Text, txtYearly.Text, cmbMonth2.SelectedValue, ls_ApplyToRecurring)
                If bl_Inserted = True Then
                    GenerateEventOcurrences(Request.Params("event_id"), ls_StartDateTimeString, txtEndAfter.Text, txtYearly.Text, li_RangeType, ls_NewStartDateString, ll_NewStartDateString, 2, "Yearly", txtYearly.Text)
                End If
            End If
        End If
        ' bl_Inserted stays False both when no pattern is checked and when the insert reports
        ' failure.
        If bl_Inserted = False Then
            If ls_ApplyToRecurring = "Ask" Then
                ClientScript.RegisterStartupScript(Page.GetType, "closeme", "<script> fpAsk(); </script>")
            Else
                ClientScript.RegisterStartupScript(Page.GetType, "closeme", "<script> window.close()</script>")

            End If
        Else
            ' Success path: every other event sharing the master's recurrence id gets a copy of
            ' each of the master's attendee rows, each with a new Guid id; 5 sibling events and 2
            ' attendees insert 10 rows. The WHERE 1=2 query only loads the table schema, from
            ' which SqlCommandBuilder builds the INSERT that Update uses.
            hdnRepeating.Value = ls_StartDateTimeString.ToString()
            Dim conn As SqlConnection = DirectCast(Current.Session("cnGlobal"), SqlConnection)
            Dim dt_Attendee As DataTable = gf_GetDataTable2(conn, "SELECT * FROM event_attendee WHERE event_id = " & ff_SqlId(Request.QueryString("Event_id")) & ";")
            conn = DirectCast(Current.Session("cnGlobal"), SqlConnection)
            Dim dt_Recurring As DataTable = gf_GetDataTable2(conn, "SELECT event_id FROM event WHERE event_id <> " & ff_SqlId(Request.QueryString("Event_id")) & " AND event_recurrence_id = (SELECT event_recurrence_id FROM event WHERE event_id = " & ff_SqlId(Request.QueryString("Event_id")) & " );")
            If Not dt_Attendee Is Nothing And Not dt_Recurring Is Nothing Then
                If dt_Attendee.Rows.Count > 0 And dt_Recurring.Rows.Count > 0 Then
                    Dim _Data_Adapter As SqlDataAdapter = Nothing
                    Dim dt As New DataTable
                    Dim _Command_Builder As SqlCommandBuilder = Nothing
                    _Data_Adapter = New SqlDataAdapter("SELECT * FROM event_attendee WHERE 1=2", DirectCast(Current.Session("cnGlobal"), SqlConnection))
                    _Data_Adapter.Fill(dt)
                    _Command_Builder = New SqlCommandBuilder(_Data_Adapter)
                    _Data_Adapter.InsertCommand = _Command_Builder.GetInsertCommand()
                    Dim dr As DataRow
                    Dim row As Object
                    For Each row In dt_Recurring.Rows
                        For Each r In dt_Attendee.Rows
                            dr = dt.NewRow()
                            dr("event_attendee_id") = Guid.NewGuid().ToString()
                            dr("event_id") = row("event_id")
                            dr("user_id") = r("user_id")
                            dr("contact_id") = r("contact_id")
                            dr("description") = r("description")
                            dr("clc_user_name") = r("clc_user_name")
                            dr("ol_client_id") = r("ol_client_id")
                            dr("clc_event_conflict") = r("clc_event_conflict")
                            dt.Rows.Add(dr)
                        Next
                    Next
                    _Data_Adapter.Update(dt)

                End If
            End If

            ClientScript.RegisterStartupScript(Page.GetType, "closeme", "<script> Save(); window.opener.document.location.reload();window.close()</script>")
        End If
        AOCulture.gf_ApplyFormat(AOCulture.Format.date, txtDate)
        AOCulture.gf_ApplyFormat(AOCulture.Format.date, txtDateRangeEndBy)
    End Sub
    ''' <summary>
    ''' Turns the saved recurrence into event rows. It clears any previous series, moves the
    ''' master's start to an anchor date, then makes ctr passes, each copying the master row into a
    ''' new row with pattern-specific dates. The first qualifying date is not inserted; it is kept
    ''' in strstartDate and written back onto the master at the end, so the master becomes the first
    ''' occurrence. All new rows go in with one adapter Update.
    ''' </summary>
    Sub GenerateEventOcurrences(ByVal pEvent_id As Integer, ByVal ls_Recurrence_Id As String, ByVal pNo_of_occurrences As Integer, ByVal pDaillyDayFrequency As String, ByVal pRangeType As Integer, ByVal pEvent_StarDateTime As String, ByVal pEvent_EndDateTime As String, ByVal pDaillyPatterntype As String, Optional ByVal pOption_isDailly_isWeekly_isMonthly_isYearly As String = "Daily", Optional ByVal pQualifier As String = "0")
        ' An existing series is deleted while the master stays linked (pRemove = False). A
        ' first-time series on an event that has rows in user_sync_event is recorded as a sync
        ' deletion first.
        If ViewState("ls_recurrence_id") & "" <> "" Then
            fpDeleteRecurrence(False)
        Else
            If ff_IsOutlookSyncedItem(pEvent_id.ToString()) Then
                gpAddIn_sync_deleted_items(pEvent_id, False, "", True, False)
            End If
        End If
        Dim startDate1 As Date
        Dim objEvent As New clsEvents
        Dim MonthlyStartDate As Date
        Dim YearlyStartDate As Date
        Dim ctr As Integer = 0
        Dim strquery As String = String.Empty
        Dim strstartDate As String
        Dim StartDateCount As Date
        Dim StartDate As Date
        Dim dr As DataRow
        Dim iDaysadd As Integer
        Dim rowCount As Integer
        ' ctr is the number of loop passes. For end after it is the occurrence count. For no end
        ' and end by it is floor(days from start to end / step) + 1, where the step is the daily
        ' frequency, 7, 30 or 365 depending on which pattern option is checked: every 2 days
        ' across 10 days gives 6, and monthly across 90 days gives 4. A daily frequency of 0 gives
        ' an infinite quotient whose conversion to Integer throws. Any other range type leaves ctr
        ' at 0.
        Select Case pRangeType
            Case 2
                ctr = pNo_of_occurrences 'txtEndAfter.Text                
            Case 1, 3
                iDaysadd = 1
                Select Case True
                    Case optDailypattern.Checked
                        iDaysadd = pDaillyDayFrequency
                        ctr = Math.Floor((CDate(pEvent_EndDateTime).Date - CDate(pEvent_StarDateTime).Date).Days / iDaysadd) + 1
                    Case optWeeklyPattern.Checked
                        iDaysadd = 7
                        ctr = Math.Floor((CDate(pEvent_EndDateTime).Date - CDate(pEvent_StarDateTime).Date).Days / iDaysadd) + 1
                    Case optMonthlyPattern.Checked
                        iDaysadd = 30
                        ctr = Math.Floor((CDate(pEvent_EndDateTime).Date - CDate(pEvent_StarDateTime).Date).Days / iDaysadd) + 1
                    Case optYearlyPattern.Checked
                        iDaysadd = 365
                        ctr = Math.Floor((CDate(pEvent_EndDateTime).Date - CDate(pEvent_StarDateTime).Date).Days / iDaysadd) + 1
                End Select
        End Select
        ' The master's start is moved to an anchor before it is copied. The anchor is the event
        ' date for daily, the Sunday of its week for weekly (Wednesday the 10th becomes Sunday the
        ' 7th), the 1st of the month for monthly, and January 1 for yearly.
        StartDate = New Date()
        Try
            strstartDate = ""
            ' StartDateCount keeps the real event date, so weekly scanning never produces days
            ' before it even though the scan starts from the anchor Sunday.
            StartDateCount = CDate(txtDate.Text)
            Select Case pOption_isDailly_isWeekly_isMonthly_isYearly & ""
                Case "Daily"
                    StartDate = CDate(txtDate.Text)
                Case "Weekly"
                    StartDate = CDate(txtDate.Text)
                    StartDate = StartDate.AddDays(-CInt(StartDate.DayOfWeek))
                Case "Monthly"
                    StartDate = CDate(txtDate.Text)
                    StartDate = StartDate.AddDays(-(StartDate.Day - 1))
                Case "Yearly"
                    StartDate = CDate(txtDate.Text)
                    StartDate = StartDate.AddDays(-(StartDate.Day - 1))
                    StartDate = StartDate.AddMonths(-(StartDate.Month - 1))
            End Select
            ' Links the master to the new recurrence (the id in braces), marks it repeating, and
            ' stores the times, a numeric duration or 0, and the anchor start. This must run
            ' before the schema load below, because every generated row is copied from the master
            ' as it is now stored.
            strquery = " update event set event_recurrence_id='{" & ls_Recurrence_Id & "}',flag_repeating_event= 1,"
            strquery += " start_time='" & ff_SqlText(txtStartTime.Text) & "',end_time='" & ff_SqlText(txtEndTime.Text) & "',"
            strquery += (" duration=" & If(IsNumeric(TxtHrs.Text), TxtHrs.Text, 0) & " ")
            strquery += " ,start_datetime= '" & gf_GetMeDate(StartDate) & "' "
            strquery += " where event_id=" & ff_SqlId(Request.Params("event_id")) & ""
            gf_ExecuteQuery(clsEvents.Connection(), strquery)

            ' Loads the master row into objEvent._dt_Events. Each pass copies its ItemArray into a
            ' new row, so every column not set explicitly is inherited from the master.
            objEvent.Get_EventsTable_Schema("SELECT * FROM Event WHERE event_id=" & ff_SqlId(Request.Params("event_id")) & "")
            rowCount = 0
            For n As Integer = 0 To ctr - 1
                dr = objEvent._dt_Events.NewRow
                dr.ItemArray = objEvent._dt_Events.Rows(0).ItemArray
                ' startDate1 is an unset Date on the first pass and is then seeded from the
                ' master's updated start_datetime; after that each pattern advances it.
                If startDate1 = CDate("#12:00:00 AM#") Then startDate1 = dr("start_datetime")
                Select Case pOption_isDailly_isWeekly_isMonthly_isYearly & ""
                    Case "Daily"

                        ' Weekday form: the step is forced to 1 day. When the current day is
                        ' Friday, Saturday or Sunday, the next row jumps to Monday (+3, +2 or +1)
                        ' and the pass ends. Monday to Thursday fall through to the normal one-day
                        ' step, so rows run Monday to Friday, for example Thursday, then Friday,
                        ' then Monday.
                        If pDaillyPatterntype = "2" Then
                            pDaillyDayFrequency = 1
                            If (startDate1.DayOfWeek = DayOfWeek.Friday Or startDate1.DayOfWeek = DayOfWeek.Saturday Or startDate1.DayOfWeek = DayOfWeek.Sunday) And optEveryWeekDay.Checked = True Then
                                Dim inc As Int16
                                If startDate1.DayOfWeek = DayOfWeek.Friday Then
                                    inc = 3
                                ElseIf startDate1.DayOfWeek = DayOfWeek.Saturday Then
                                    inc = 2
                                ElseIf startDate1.DayOfWeek = DayOfWeek.Sunday Then
                                    inc = 1
                                End If
                                dr("start_datetime") = (startDate1.AddDays(inc).ToShortDateString() & " ") + txtStartTime.Text
                                dr("end_datetime") = (startDate1.AddDays(inc).ToShortDateString() & " ") + txtEndTime.Text
                                dr("event_date") = startDate1.AddDays(inc)
                                dr("create_date") = startDate1.AddDays(inc)
                                dr("start_time") = txtStartTime.Text
                                dr("end_time") = txtEndTime.Text
                                dr("duration") = TxtHrs.Text
                                dr("modify_date") = Now()
                                dr("flag_repeating_event") = 1
                                dr("event_recurrence_id") = System.Guid.Parse(ls_Recurrence_Id)
                                startDate1 = startDate1.AddDays(inc)
                                ' Past the end date the loop stops, except for end after, where
                                ' only ctr limits the count. On the first pass the Monday found
                                ' becomes the master's date instead of a new row.
                                If startDate1 > CDate(pEvent_EndDateTime) AndAlso pRangeType <> 2 Then Exit For
                                If strstartDate <> "" Then
                                    objEvent._dt_Events.Rows.Add(dr)
                                Else
                                    strstartDate = startDate1.ToShortDateString()
                                End If
                                Continue For
                            End If
                        End If
                        ' From the second pass on, a row is added at startDate1 plus the step
                        ' unless that day is past the end (not checked for end after). The first
                        ' pass only records the anchor as the master's date and does not advance.
                        ' So every 2 days from the 10th with 3 occurrences yields the 10th
                        ' (master), the 12th and the 14th.
                        If strstartDate <> "" Then
                            If startDate1.AddDays(pDaillyDayFrequency).Date > CDate(pEvent_EndDateTime).Date AndAlso pRangeType <> 2 Then Exit For
                            dr("start_datetime") = (startDate1.AddDays(pDaillyDayFrequency).ToShortDateString() & " ") + txtStartTime.Text
                            dr("end_datetime") = (startDate1.AddDays(pDaillyDayFrequency).ToShortDateString() & " ") + txtEndTime.Text
                            dr("event_date") = startDate1.AddDays(pDaillyDayFrequency)
                            dr("create_date") = startDate1.AddDays(pDaillyDayFrequency)
                            dr("start_time") = txtStartTime.Text
                            dr("end_time") = txtEndTime.Text
                            dr("duration") = If(IsNumeric(TxtHrs.Text), TxtHrs.Text, 0)
                            dr("modify_date") = Now()
                            dr("flag_repeating_event") = 1
                            dr("event_recurrence_id") = System.Guid.Parse(ls_Recurrence_Id)
                            objEvent._dt_Events.Rows.Add(dr)
                        Else
                            strstartDate = StartDate
                            Continue For
                        End If
                        startDate1 = startDate1.AddDays(pDaillyDayFrequency)
                    Case "Weekly"
                        ' Each weekly pass covers one calendar week from Sunday. The selected days
                        ' are re-read from the stored recurrence on every pass, using the
                        ' recurrence id already copied into dr.
                        Dim strSelectedWeekDay As String = "select days_of_week from event_recurrence where event_recurrence_id='{" & dr("event_recurrence_id").ToString & "}'"
                        Dim ls_SelectedWeekDay As String = gf_ExecuteQueryScalar(strSelectedWeekDay, clsEvents.Connection())
                        Dim WeekStartCount As Date
                        ' The next week's Sunday is carried between passes in
                        ' ViewState("DayOfWeekNow_asper_recurrence"). The first pass, with the key
                        ' empty, starts from startDate1, and the Finally block clears the key so
                        ' the next call starts fresh.
                        If IsNothing(ViewState("DayOfWeekNow_asper_recurrence")) Then
                            WeekStartCount = startDate1
                        Else
                            WeekStartCount = ViewState("DayOfWeekNow_asper_recurrence")
                        End If
                        Dim StartDateWeek As DateTime = DateAdd("D", WeekStartCount.DayOfWeek * -1, WeekStartCount)
                        Dim CurrentDateWeek As DateTime = StartDateWeek
                        Dim bLastWeek As Boolean = True
                        Dim aDay As Integer
                        ' A day is produced when it is on or after both startDate1 and the real
                        ' event date, is a selected weekday, and the range still allows it. For
                        ' end by the day must not be past the end; for end after fewer than ctr
                        ' days must have been produced. Example: Monday and Wednesday, event on
                        ' Wednesday the 10th, 3 occurrences. Week one gives the 10th (master),
                        ' week two the 15th and 17th, week three nothing.
                        For aDay = 0 To 6
                            If pRangeType = 3 Then
                                bLastWeek = CurrentDateWeek <= CDate(pEvent_EndDateTime)
                            Else
                                If pRangeType = 2 Then
                                    If rowCount >= ctr Then
                                        bLastWeek = False
                                    Else
                                        bLastWeek = True
                                    End If
                                Else
                                    bLastWeek = True
                                End If
                            End If

                            If (CurrentDateWeek >= startDate1 And CurrentDateWeek >= StartDateCount And bLastWeek AndAlso ls_SelectedWeekDay.Contains(CDate(CurrentDateWeek).DayOfWeek)) Then
                                If strstartDate <> "" Then
                                    Dim rWeekDays As DataRow = objEvent._dt_Events.NewRow()
                                    rWeekDays.ItemArray = objEvent._dt_Events.Rows(0).ItemArray
                                    rWeekDays("start_datetime") = (CurrentDateWeek.ToShortDateString() & " ") + txtStartTime.Text
                                    rWeekDays("end_datetime") = (CurrentDateWeek.ToShortDateString() & " ") + txtEndTime.Text
                                    rWeekDays("event_date") = CurrentDateWeek
                                    rWeekDays("create_date") = CurrentDateWeek
                                    rWeekDays("start_time") = txtStartTime.Text
                                    rWeekDays("end_time") = txtEndTime.Text
                                    rWeekDays("duration") = TxtHrs.Text
                                    rWeekDays("modify_date") = Now()
                                    rWeekDays("flag_repeating_event") = 1
                                    rWeekDays("event_recurrence_id") = System.Guid.Parse(ls_Recurrence_Id)
                                    objEvent._dt_Events.Rows.Add(rWeekDays)
                                Else
                                    strstartDate = CurrentDateWeek
                                End If
                                ' rowCount also counts the date kept for the master, so end after
                                ' N totals N events including the master.
                                rowCount += 1
                            End If
                            CurrentDateWeek = CurrentDateWeek.AddDays(1)
                        Next
                        'Generating next week 

                        If strstartDate = "" Then
                            ' Until a first day is found, the pass does not count towards ctr
                            ' because n is stepped back. The loop stops instead when no weekday is
                            ' selected or an end-by week is already past the end, which keeps it
                            ' from running without end.
                            If (ls_SelectedWeekDay & "").Trim() = "" OrElse (pRangeType = 3 AndAlso CurrentDateWeek > CDate(pEvent_EndDateTime)) Then Exit For
                            n -= 1
                        End If
                        ' The next pass starts txtWeekly weeks after this week's Sunday; every 2
                        ' weeks from Sunday the 7th jumps to Sunday the 21st.
                        ViewState("DayOfWeekNow_asper_recurrence") = StartDateWeek.AddDays(7 * CInt(txtWeekly.Text))
                        startDate1 = startDate1.AddDays(pDaillyDayFrequency)
                    Case "Monthly"
                        ' The first monthly date is the qualifier day in the month that lies one
                        ' interval after the series start month, at the start's time. A start in
                        ' March with every 1 month on day 15 gives April 15, which becomes the
                        ' master's date. A qualifier larger than that month's length makes the
                        ' Date constructor throw.
                        If MonthlyStartDate = CDate("#12:00:00 AM#") Then

                            MonthlyStartDate = ff_AddMonths(CDate(pEvent_StarDateTime).Year, CDate(pEvent_StarDateTime).Month, If(pDaillyPatterntype = "1", Me.txtMonthly.Text, Me.txtMonthly2.Text))
                            MonthlyStartDate = New Date(MonthlyStartDate.Year, MonthlyStartDate.Month, CInt(pQualifier), CDate(pEvent_StarDateTime).Hour, CDate(pEvent_StarDateTime).Minute, CDate(pEvent_StarDateTime).Second)
                        End If
                        If pDaillyPatterntype = "1" Then
                            If strstartDate <> "" Then
                                dr("start_datetime") = (MonthlyStartDate.ToShortDateString() & " ") & txtStartTime.Text
                                dr("end_datetime") = (MonthlyStartDate.ToShortDateString() & " ") & txtEndTime.Text
                                dr("event_date") = MonthlyStartDate
                                dr("create_date") = MonthlyStartDate
                                dr("start_time") = txtStartTime.Text
                                dr("end_time") = txtEndTime.Text
                                dr("duration") = TxtHrs.Text
                                dr("modify_date") = Now()
                                dr("flag_repeating_event") = 1
                                dr("event_recurrence_id") = System.Guid.Parse(ls_Recurrence_Id)
                                objEvent._dt_Events.Rows.Add(dr)
                            Else
                                strstartDate = MonthlyStartDate
                            End If
                            ' Later dates move by the interval in months and then to the qualifier
                            ' day clamped to the month's length. For day 31 monthly: Jan 31, then
                            ' Feb 28 (AddMonths already clamps, AddDays adds 0), then Mar 28 plus
                            ' 3 days, giving Mar 31.
                            MonthlyStartDate = MonthlyStartDate.AddMonths(CInt(pDaillyDayFrequency))
                            MonthlyStartDate = MonthlyStartDate.AddDays(Math.Min(CInt(pQualifier), DateTime.DaysInMonth(MonthlyStartDate.Year, MonthlyStartDate.Month)) - MonthlyStartDate.Day)
                        ElseIf pDaillyPatterntype = "2" Then
                            Dim firstDay_2ndDay_3rd As Integer
                            Dim fdate As Date
                            fdate = New DateTime
                            ' The ordinal comes from the combo's index, used as the Start
                            ' position. When the day combo value is "4", it is replaced by the
                            ' number of such weekdays in the current month from ff_findNoOfDay,
                            ' for example 5 in a month with five Thursdays.
                            ' RetrieveCalc_Monthly_Date then resolves the actual date.
                            firstDay_2ndDay_3rd = Me.cmbDayTypeMonthly.SelectedIndex
                            If Me.cmbDayMonthly.SelectedValue = "4" Then
                                firstDay_2ndDay_3rd = ff_findNoOfDay(MonthlyStartDate, Me.cmbDayMonthly.SelectedValue)
                            End If
                            fdate = RetrieveCalc_Monthly_Date(Me.cmbDayMonthly.SelectedValue, MonthlyStartDate, firstDay_2ndDay_3rd)
                            If strstartDate <> "" Then
                                dr("start_datetime") = (fdate.ToShortDateString() & " ") + txtStartTime.Text
                                dr("end_datetime") = (fdate.ToShortDateString() & " ") + txtEndTime.Text
                                dr("event_date") = fdate
                                dr("create_date") = fdate
                                dr("start_time") = txtStartTime.Text
                                dr("end_time") = txtEndTime.Text
                                dr("duration") = TxtHrs.Text
                                dr("modify_date") = Now()
                                dr("flag_repeating_event") = 1
                                dr("event_recurrence_id") = System.Guid.Parse(ls_Recurrence_Id)
                                objEvent._dt_Events.Rows.Add(dr)
                            Else
                                strstartDate = fdate
                            End If
                            ' Advances by txtMonthly2 months; the next pass resolves the ordinal
                            ' again inside the new month.
                            MonthlyStartDate = MonthlyStartDate.AddMonths(CInt(txtMonthly2.Text))
                        End If
                    Case "Yearly"
                        If pDaillyPatterntype = "1" Then

                            ' The first fixed-date occurrence takes its month from cmbMonthEvery's
                            ' position (index + 1) and its day from txtYearly. If the series
                            ' start's month is later than that month, the year moves to the next
                            ' one; otherwise the start's year is kept, without comparing days. A
                            ' start in October with March chosen gives March of the next year.
                            If YearlyStartDate = CDate("#12:00:00 AM#") Then
                                Dim pYeat As Integer
                                Dim i As Date = CDate(pEvent_StarDateTime)
                                If i.Month > cmbMonthEvery.SelectedIndex + 1 Then
                                    pYeat = CDate(pEvent_StarDateTime).Year + 1
                                Else
                                    i = CDate(pEvent_StarDateTime)
                                    pYeat = i.Year
                                End If
                                Dim pMonth As Integer = cmbMonthEvery.SelectedIndex + 1
                                Dim pDay As Integer = CInt(txtYearly.Text)
                                i = CDate(pEvent_StarDateTime)
                                YearlyStartDate = New Date(pYeat, pMonth, pDay, i.Hour, CDate(pEvent_StarDateTime).Minute, CDate(pEvent_StarDateTime).Second)
                            End If

                            If strstartDate <> "" Then
                                dr("start_datetime") = (YearlyStartDate.ToShortDateString() & " ") + txtStartTime.Text
                                dr("end_datetime") = (YearlyStartDate.ToShortDateString() & " ") + txtEndTime.Text
                                dr("event_date") = YearlyStartDate
                                dr("create_date") = YearlyStartDate
                                dr("start_time") = txtStartTime.Text
                                dr("end_time") = txtEndTime.Text
                                dr("duration") = TxtHrs.Text
                                dr("modify_date") = Now()
                                dr("flag_repeating_event") = 1
                                dr("event_recurrence_id") = System.Guid.Parse(ls_Recurrence_Id)
                                objEvent._dt_Events.Rows.Add(dr)
                            Else
                                strstartDate = YearlyStartDate
                            End If
                            ' Each later pass adds exactly one year; AddYears turns Feb 29 into
                            ' Feb 28 in a non-leap year, and the series stays on the 28th from
                            ' then on.
                            YearlyStartDate = YearlyStartDate.AddYears(1)
                        ElseIf pDaillyPatterntype = "2" Then
                            ' Nth-weekday yearly: the first year is chosen as for the fixed date.
                            ' The day comes from getStartDay, with the ordinal combo's index as
                            ' the Start value and the day combo's value as the Type, counted from
                            ' the 1st of the chosen month.
                            If YearlyStartDate = CDate("#12:00:00 AM#") Then
                                Dim pYeat, pMonth As Integer
                                Dim pDate As DateTime = CDate(pEvent_StarDateTime)
                                If pDate.Month > cmbMonth2.SelectedIndex + 1 Then
                                    pYeat = CDate(pEvent_StarDateTime).Year + 1
                                Else
                                    pDate = CDate(pEvent_StarDateTime)
                                    pYeat = pDate.Year
                                End If
                                pMonth = cmbMonth2.SelectedIndex + 1

                                Dim pDay As Integer = getStartDay(Me.cmbDayTypeYearly.SelectedIndex, Me.cmbDayYearly.SelectedValue, New Date(pYeat, pMonth, 1))
                                pDate = CDate(pEvent_StarDateTime)
                                YearlyStartDate = New Date(pYeat, pMonth, pDay, pDate.Hour, CDate(pEvent_StarDateTime).Minute, CDate(pEvent_StarDateTime).Second)
                            Else
                                ' Later passes keep the year already advanced by AddYears but
                                ' recompute the day, because the same ordinal weekday falls on a
                                ' different date each year.
                                Dim pYeat, nextDay, next_Month As Integer
                                pYeat = YearlyStartDate.Year
                                next_Month = cmbMonth2.SelectedIndex + 1
                                nextDay = getStartDay(Me.cmbDayTypeYearly.SelectedIndex, Me.cmbDayYearly.SelectedValue, New Date(pYeat, next_Month, 1))
                                YearlyStartDate = New Date(pYeat, next_Month, nextDay, CDate(pEvent_StarDateTime).Hour, CDate(pEvent_StarDateTime).Minute, CDate(pEvent_StarDateTime).Second)
                            End If
                            If strstartDate <> "" Then
                                dr("start_datetime") = (YearlyStartDate.ToShortDateString() & " ") + txtStartTime.Text
                                dr("end_datetime") = (YearlyStartDate.ToShortDateString() & " ") + txtEndTime.Text
                                dr("event_date") = YearlyStartDate
                                dr("create_date") = YearlyStartDate
                                dr("start_time") = txtStartTime.Text
                                dr("end_time") = txtEndTime.Text
                                dr("duration") = TxtHrs.Text
                                dr("modify_date") = Now()
                                dr("flag_repeating_event") = 1
                                dr("event_recurrence_id") = System.Guid.Parse(ls_Recurrence_Id)
                                objEvent._dt_Events.Rows.Add(dr)
                            Else
                                strstartDate = YearlyStartDate
                            End If
                            YearlyStartDate = YearlyStartDate.AddYears(1)
                        End If
                End Select

            Next
            ' Inserts every row added during the loop in one Update call through objEvent's
            ' adapter.
            objEvent._da_Events.Update(objEvent._dt_Events)
            ' Only when rows exist and the master has a search-sync row for the current user (a
            ' non-zero count) are sync options added for every other event in the series.
            If Not objEvent._dt_Events Is Nothing AndAlso Not objEvent._dt_Events.Rows.Count <= 0 Then
                Dim queryString As String = "SELECT COUNT(*) FROM user_sync_event usc WHERE usc.event_id=" & ff_SqlId(Request.Params("event_id")) & " and usc.user_id='" & Session("gs_user_id").ToString() & "' and usc.flag_for_search=1"
                Dim cnt As String = gf_ExecuteQueryScalar(queryString, clsEvents.Connection())
                If Not cnt = "0" And Not cnt = "" Then
                    queryString = "SELECT event_id FROM event WHERE event_id <> " & ff_SqlId(Request.Params("event_id")) & " AND event_recurrence_id in (select event_recurrence_id from event e WHERE e.event_id='" & ff_SqlId(Request.Params("event_id")) & "')"
                    Dim dt_Events As DataTable = TypeHelper.gf_GetDataTable(queryString)
                    For Each rowE As Object In dt_Events.Rows
                        pref_User_functions.gf_AddUpdateUserSyncOptions(New Guid(Session("gs_user_id").ToString()), rowE("event_id").ToString(), UserSync.[event], 1)
                    Next
                    'Checks if there is records available in event table with event_recurrence_id and updating the event_recurrence table record with updated range type and number_of_occurrences if range type is No End Date(1)
                    If Not dt_Events Is Nothing AndAlso Not dt_Events.Rows.Count <= 0 AndAlso pRangeType = 1 Then
                        ' The count includes the master, since it shares the recurrence id, so the
                        ' stored number of occurrences equals the total events in the series.
                        queryString = "update event_recurrence set range_type=2 ,number_of_occurrences=(select count(*) from event where event.event_recurrence_id='" & ls_Recurrence_Id & "') where event_recurrence_id='" & ls_Recurrence_Id & "'"
                        gf_ExecuteQueryScalar(queryString, clsEvents.Connection())
                    End If

                End If
            End If
            ' Moves the master onto the first qualifying occurrence found in the loop, with the
            ' chosen start and end times. strstartDate holds that date as text in the current
            ' culture, and CDate reads it back with the same culture.
            If strstartDate <> "" Then
                strquery = "update event set "
                strquery += " start_time='" & ff_SqlText(txtStartTime.Text) & "'"
                strquery += " ,end_time='" & ff_SqlText(txtEndTime.Text) & "'"
                strquery += " ,event_date= '" & gf_GetMeDate(CDate(strstartDate).ToShortDateString()) & " " & ff_SqlText(txtStartTime.Text) & "' "
                strquery += " ,start_datetime= '" & gf_GetMeDate(CDate(strstartDate).ToShortDateString()) & " " & ff_SqlText(txtStartTime.Text) & "' "
                strquery += " ,end_datetime= '" & gf_GetMeDate(CDate(strstartDate).ToShortDateString()) & " " & ff_SqlText(txtEndTime.Text) & "' "
                strquery += " where event_id=" & ff_SqlId(Request.Params("event_id")) & ""
                gf_ExecuteQuery(clsEvents.Connection(), strquery)
            End If

        Catch ex As Exception
            ' The exception is rethrown unchanged; the Finally block still clears the carried week
            ' start.
            Throw
        Finally
            Me.ViewState("DayOfWeekNow_asper_recurrence") = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Keeps ids numeric inside concatenated SQL: the trimmed text is returned only if it parses as
    ''' a Long. " 42 " gives "42", while "", Nothing or "12a" give the literal NULL.
    ''' </summary>
    Private Function ff_SqlId(ByVal pValue As String) As String
        Dim ll_Id As Long
        If Long.TryParse((pValue & "").Trim(), ll_Id) Then Return ll_Id.ToString()
        Return "NULL"
    End Function
    ''' <summary>
    ''' Doubles each single quote so the text stays one SQL string literal, turning it's into it''s;
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Function ff_SqlText(ByVal pValue As String) As String
        Return (pValue & "").Replace("'", "''")
    End Function
    ''' <summary>
    ''' Counts how many days in the given date's month fall on the weekday named by DW. Enum.Parse
    ''' accepts a name or a number, so "4" means Thursday. A 31-day month starting on a Thursday
    ''' gives 5, and any parse error gives 0.
    ''' </summary>
    Private Function ff_findNoOfDay(ByVal day As Date, ByVal DW As String) As Integer
        Try
            Dim i As Integer = 0
            Dim nCount As Integer
            Dim nDayofWeek As DayOfWeek = [Enum].Parse(GetType(DayOfWeek), DW)
            Dim tDay As Date
            nCount = 0
            While i < DateTime.DaysInMonth(day.Year, day.Month)
                tDay = New Date(day.Year, day.Month, i + 1)
                If tDay.DayOfWeek = nDayofWeek Then nCount += 1
                i += 1
            End While
            ff_findNoOfDay = nCount
        Catch ex As Exception
            Return 0
        End Try
    End Function
    'this function is checking if the current item is being Synchronized with outlook
    Private Function ff_IsOutlookSyncedItem(ByVal eID As String) As Boolean
        ' Returns True when the event has at least one row in user_sync_event. An empty result or
        ' any error counts as False.
        Try
            Dim res_Count As String = ""
            res_Count = gf_ExecuteQueryScalar("select COUNT(*) from event e inner join user_sync_event usp on e.event_id=usp.event_id where e.event_id=" & eID.Trim(), clsEvents.Connection())
            If Not String.IsNullOrEmpty(res_Count) AndAlso Integer.Parse(res_Count) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ' takes the type of startDay ex. 1st day,2ndday of the selected dayoftheWeek. ex. c.Last,a.First,b.second
    Private Function RetrieveCalc_Monthly_Date(ByVal pDay As String, ByVal pDate As Date, Optional ByVal pType As Integer = 1) As Date
        ' Resolves one monthly date inside pDate's month from a day code and an ordinal pType. "7"
        ' gives day pType + 1, or the last day when pType is 4. "8" moves pDate to the day of its
        ' Sunday-based week whose index equals pType. "9" asks getStartDay for the weekend-day
        ' rule, and "0" to "6" find the Nth Sunday to Saturday. An unknown code returns the Date
        ' default.
        Dim mDate As Date
        Select Case pDay
            Case "7"
                mDate = New DateTime(pDate.Year, pDate.Month, pType + 1, pDate.Hour, pDate.Minute, pDate.Second)
                If pType = 4 Then
                    mDate = New DateTime(pDate.Year, pDate.Month, 1, pDate.Hour, pDate.Minute, pDate.Second)
                    mDate = mDate.AddDays(System.DateTime.DaysInMonth((mDate.Year), mDate.Month) - 1)
                End If
            Case "8"
                mDate = New DateTime
                ' A Wednesday (index 3) with pType 1 moves back two days to that week's Monday.
                mDate = pDate.AddDays(pType - Convert.ToDouble(pDate.DayOfWeek))
            Case "9"
                mDate = New DateTime(pDate.Year, pDate.Month, CInt((getStartDay(pType, CInt(pDay), pDate))), pDate.Hour, pDate.Minute, pDate.Second)
            Case "0" 'sun
                mDate = ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(pDate, DayOfWeek.Sunday, pType)
            Case "1" 'mon
                mDate = ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(pDate, DayOfWeek.Monday, pType)
            Case "2" 'tue
                mDate = ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(pDate, DayOfWeek.Tuesday, pType)
            Case "3" 'wed
                mDate = ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(pDate, DayOfWeek.Wednesday, pType)
            Case "4" 'thur
                mDate = ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(pDate, DayOfWeek.Thursday, pType)
            Case "5" 'fri
                mDate = ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(pDate, DayOfWeek.Friday, pType)
            Case "6" 'sat
                mDate = ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(pDate, DayOfWeek.Saturday, pType)
        End Select
        Return mDate
    End Function
    ' this function is created in order to Create one function for All Days of Week in order to Fet First,Sec..,Last etc... Of the Month
    Private Function ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime(ByVal pDate As DateTime, ByVal pDayName As DayOfWeek, ByVal pOptionFirst2ndLast As Integer) As DateTime
        ' Finds the Nth occurrence of pDayName in pDate's month, scanning from the 1st. At each
        ' match fDate moves forward (by iDay on early matches, by 7 once iDay reaches 14), and
        ' later scans count from the moved fDate. It stops when iCount reaches pOptionFirst2ndLast
        ' + 1. In a month starting on Wednesday, the second Monday is reached at the 6th and then
        ' the 13th. For 4 (last), a fifth step that lands past the month end is pulled back 7
        ' days.
        ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime = pDate
        Dim iCount As Integer = 0
        Dim fDate As New DateTime(ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime.Year, ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime.Month, 1, pDate.Hour, pDate.Minute, pDate.Second)
        Dim sDate As DateTime
        For iDay = 0 To System.DateTime.DaysInMonth(fDate.Year, fDate.Month)
            sDate = fDate.AddDays(iDay)
            If sDate.DayOfWeek = pDayName Then
                fDate = fDate.AddDays(IIf(iDay >= 14, 7, iDay))
                iCount += 1
                If iCount = pOptionFirst2ndLast + 1 Then Exit For
            End If
        Next
        If fDate.Month <> pDate.Month Then fDate = fDate.AddDays(-7)
        ff_Get_Ist2ndthirdndLast_SunMonTueWedThuFriSat_DateTime = fDate
    End Function
    ''' <summary>
    ''' Restores the dialog from the database on first load. It stores the event's recurrence id in
    ''' ViewState and selects the stored start and end times. When an event_recurrence row exists,
    ''' it sets the range option, counts, pattern and sub-options, then calls the matching pattern
    ''' handler so the right panel is shown.
    ''' </summary>
    Private Sub fp_RetreiveEventsRespectiveRecurrenceAttached()
        Dim ds_Recurrence_ID As String
        ds_Recurrence_ID = gf_ExecuteQueryScalar("select event_Recurrence_id from event where event_id =" & ff_SqlId(Request.Params("Event_id")) & "", clsEvents.Connection())
        ViewState("ls_recurrence_id") = ds_Recurrence_ID
        Dim sql As String
        Dim dt_recurrence As DataTable
        ' The id is wrapped in braces in the query. dt_recurrence stays Nothing when the event has
        ' no recurrence, which sends the code to the daily default at the end.
        If ViewState("ls_recurrence_id") & "" <> "" Then
            sql = "Select * from event_recurrence where event_Recurrence_id='{" & ViewState("ls_recurrence_id") & "}'"
            dt_recurrence = gf_GetDataTable2(clsEvents.Connection(), sql)
        End If
        DDStartTime.SelectedValue = gf_ExecuteQueryScalar("select start_time from event where event_id=" & ff_SqlId(Request.Params("Event_id")) & "", clsEvents.Connection())
        DDEndTime.SelectedValue = gf_ExecuteQueryScalar("select end_time from event where event_id=" & ff_SqlId(Request.Params("Event_id")) & "", clsEvents.Connection())
        If Not IsNothing(dt_recurrence) AndAlso Not dt_recurrence.Rows.Count = 0 Then
            ' range_Type 1, 2 and 3 select no end, end after and end by; any other value leaves
            ' all three unchecked.
            optNoEnd.Checked = dt_recurrence.Rows(0)("range_Type").ToString().Equals("1")
            optEndAfter.Checked = dt_recurrence.Rows(0)("range_Type").ToString().Equals("2")
            optEndBy.Checked = (dt_recurrence.Rows(0)("range_Type").ToString().Equals("3"))
            If optEndBy.Checked Then
                txtDateRangeEndBy.Text = dt_recurrence.Rows(0)("Stop_DateTime") & ""
            End If
            txtEndAfter.Text = dt_recurrence.Rows(0)("number_of_occurrences") & ""

            ' The pattern column is compared in lower case, so any capitalisation of daily,
            ' weekly, monthly or yearly is recognised; any other value calls no pattern handler.
            Select Case dt_recurrence.Rows(0)("pattern").ToString().ToLower()
                Case "daily"
                    optDailypattern.Checked = True
                    txtDailyFrequency.Text = dt_recurrence.Rows(0)("frequency")
                    optEveryDaily.Checked = dt_recurrence.Rows(0)("pattern_Type").ToString().Equals("1")
                    optEveryWeekDay.Checked = dt_recurrence.Rows(0)("pattern_Type").ToString().Equals("2")
                    optDaily_CheckedChanged(Nothing, Nothing)
                Case "weekly"
                    optWeeklyPattern.Checked = True
                    txtWeekly.Text = dt_recurrence.Rows(0)("frequency")
                    optEveryWeekly.Checked = dt_recurrence.Rows(0)("pattern_Type").ToString().Equals("2")
                    Dim chkArr As CheckBox() = New CheckBox() {ChkSun, ChkMon, ChkTue, ChkWed, ChkThu, ChkFri, ChkSat}
                    Dim i As Integer
                    For i = 0 To chkArr.Length - 1
                        ' Each box is ticked when its index digit (Sunday = 0) appears in the
                        ' stored days_of_week text, which the save writes as newline-separated
                        ' digits.
                        chkArr(i).Checked = dt_recurrence.Rows(0)("days_of_week").ToString().Contains(i.ToString())
                    Next
                    optWeekly_CheckedChanged(Nothing, Nothing)
                Case "monthly"
                    optMonthlyPattern.Checked = True
                    Dim cn As New Boolean
                    cn = True

                    ' cn is True, so each test reduces to whether pattern_Type equals "1" or "2".
                    ' Any other value leaves the monthly sub-options and fields untouched.
                    If cn = dt_recurrence.Rows(0)("pattern_Type").ToString().Equals("1") Then
                        optEveryMonthly.Checked = True
                        optTheMonthly.Checked = False
                        txtDay.Text = dt_recurrence.Rows(0)("qualifier")
                        txtMonthly.Text = dt_recurrence.Rows(0)("frequency")
                    ElseIf cn = dt_recurrence.Rows(0)("pattern_Type").ToString().Equals("2") Then
                        optEveryMonthly.Checked = False
                        optTheMonthly.Checked = True
                        cmbDayTypeMonthly.SelectedValue = dt_recurrence.Rows(0)("qualifier")
                        cmbDayMonthly.SelectedValue = dt_recurrence.Rows(0)("days_of_week")
                        txtMonthly2.Text = dt_recurrence.Rows(0)("frequency") & ""
                    End If
                    optMonthly_CheckedChanged(Nothing, Nothing)
                Case "yearly"
                    optYearlyPattern.Checked = True
                    Dim cn As New Boolean
                    cn = True
                    If cn = dt_recurrence.Rows(0)("pattern_Type").ToString().Equals("1") Then
                        optEveryYearly.Checked = True
                        optTheYearly.Checked = False
                        ' For the fixed-date yearly form the month is read from days_of_week,
                        ' matching the save, which passes cmbMonthEvery's value in that slot.
                        cmbMonthEvery.SelectedValue = dt_recurrence.Rows(0)("days_of_week")
                        txtYearly.Text = dt_recurrence.Rows(0)("DayofMonth") & ""
                    ElseIf cn = dt_recurrence.Rows(0)("pattern_Type").ToString().Equals("2") Then
                        optEveryYearly.Checked = False
                        optTheYearly.Checked = True
                        cmbDayTypeYearly.SelectedValue = dt_recurrence.Rows(0)("qualifier")
                        cmbDayYearly.SelectedValue = dt_recurrence.Rows(0)("days_of_week")
                        cmbMonth2.SelectedValue = dt_recurrence.Rows(0)("MonthofYear") & ""

                    End If
                    optYearly_CheckedChanged(Nothing, Nothing)
            End Select
        Else
            optDaily_CheckedChanged(optDailypattern, EventArgs.Empty)
        End If
    End Sub
    Protected Sub LnkReturn_Click(sender As Object, e As EventArgs) Handles LnkReturn.Click
        ' Closes the popup without saving or reloading the opener.
        ClientScript.RegisterStartupScript(Page.GetType, "closeme", "<script> window.close();</script>")
    End Sub
    ''' <summary>
    ''' Returns, as an Object, the day of the month for an ordinal rule in pDate's month. pDate must
    ''' be the 1st for the WeekDay and WeekendDay rules, whose Last branches add the month's length
    ''' minus one to reach the last day. Their counting loops also start from pDate.
    ''' </summary>
    Private Function getStartDay(ByVal pstart As Start, ByVal pType As Type, ByVal pDate As Date) As Object
        Dim iDays As Int16
        Select Case (pType)
            ' Walks forward from the 1st, counting each matching weekday it passes, and stops on a
            ' match once pstart matches lie behind it. A month starting on Wednesday gives the 6th
            ' for First Monday and the 13th for Second Monday. Last looks for a fifth match and
            ' steps back a week when that lands in the next month (day 7 or less).
            Case Type.Sunday, Type.Monday, Type.Tuesday, Type.Wednesday, Type.Thursday, Type.Friday, Type.Saturday
                pDate = New Date(pDate.Year, pDate.Month, 1)
                Dim weekDay As Boolean = (pDate.DayOfWeek = pType)

                While (Not weekDay) Or iDays < pstart
                    If weekDay Then iDays += 1
                    pDate = DateAdd(DateInterval.Day, 1, pDate)
                    weekDay = (pDate.DayOfWeek = pType)
                End While
                If pstart = Start.Last AndAlso pDate.Day <= 7 Then pDate = DateAdd(DateInterval.Day, -7, pDate)

            Case Type.Day
                ' Last day returns the month's length; otherwise the result is pDate's day plus
                ' pstart, so Third (2) from the 1st gives 3.
                If pstart = Start.Last Then Return System.DateTime.DaysInMonth(pDate.Year, pDate.Month)
                While iDays < pstart
                    pDate = DateAdd(DateInterval.Day, 1, pDate)
                    iDays += 1
                End While
            Case Type.WeekDay
                ' Last weekday: from the month's last day, step back over Saturday and Sunday, so
                ' a month ending on Sunday the 30th gives Friday the 28th.
                If pstart = Start.Last Then
                    ''get last day of the month and go back until a week day
                    pDate = DateAdd(DateInterval.Day, System.DateTime.DaysInMonth(pDate.Year, pDate.Month) - 1, pDate)
                    While (pDate.DayOfWeek = DayOfWeek.Saturday) Or (pDate.DayOfWeek = DayOfWeek.Sunday)
                        pDate = DateAdd(DateInterval.Day, -1, pDate)
                    End While
                Else
                    ' Nth weekday: only Monday to Friday are counted, and the walk stops on a
                    ' weekday once pstart weekdays lie behind it. A month starting on Saturday
                    ' gives Monday the 3rd for First and Tuesday the 4th for Second.
                    While (pDate.DayOfWeek = DayOfWeek.Saturday) Or (pDate.DayOfWeek = DayOfWeek.Sunday) Or iDays < pstart
                        If (pDate.DayOfWeek <> DayOfWeek.Saturday) And (pDate.DayOfWeek <> DayOfWeek.Sunday) Then iDays += 1
                        pDate = DateAdd(DateInterval.Day, 1, pDate)
                    End While
                End If
            Case Type.WeekendDay
                ' Weekend-day rules mirror the weekday ones, with Saturday and Sunday as the
                ' counted days. Last steps back to the latest Saturday or Sunday. A month starting
                ' on Wednesday gives Saturday the 4th for First and Sunday the 5th for Second.
                If pstart = Start.Last Then
                    ''get last day of the month and go back until a weekEnd day
                    pDate = DateAdd(DateInterval.Day, System.DateTime.DaysInMonth(pDate.Year, pDate.Month) - 1, pDate)
                    While ((pDate.DayOfWeek <> DayOfWeek.Saturday) And (pDate.DayOfWeek <> DayOfWeek.Sunday))
                        pDate = DateAdd(DateInterval.Day, -1, pDate)
                    End While
                Else
                    While (((pDate.DayOfWeek = DayOfWeek.Saturday) Or (pDate.DayOfWeek = DayOfWeek.Sunday)) = False) Or iDays < pstart
                        If pDate.DayOfWeek = DayOfWeek.Saturday Or pDate.DayOfWeek = DayOfWeek.Sunday Then iDays += 1
                        pDate = DateAdd(DateInterval.Day, 1, pDate)
                    End While
                End If
        End Select
        Return pDate.Day
    End Function
    ''' <summary>
    ''' Returns the 1st of the month pAddNum months after pYear/pMonth with at most one year
    ''' rollover, so November plus 3 gives February of the next year. pMonth + pAddNum must be at
    ''' most 24 for the month to stay within 1 to 12.
    ''' </summary>
    Private Function ff_AddMonths(ByVal pYear As Integer, ByVal pMonth As Integer, ByVal pAddNum As Int16) As DateTime
        If pMonth + pAddNum > 12 Then
            pYear += 1
            pMonth = pMonth + pAddNum - 12
        End If
        Dim tcpAddMonthDate As New DateTime(pYear, pMonth, 1)
        Return tcpAddMonthDate
    End Function

End Class
