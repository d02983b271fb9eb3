' Builds the weekly time summary for the Time1 page. fp_FillWeekSummary reads one week of time
' slips and the user's required hours per weekday. It sums the hours per day into charge,
' no-charge and internal buckets and writes them into the day labels as numbers wrapped in markup.
' For each day it then calls fp_FillLabelData, which strips that same markup from the required and
' entered labels, parses the numbers back and fills that day's efficiency and remaining-hours
' labels. The two methods share state only through label text, so the markup fmtHours writes and
' the markup fp_FillLabelData strips must stay identical, and each day's entered label must be set
' before the call.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Time1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the week summary for the selected employee's time slips (every employee's for the blank
    ''' item, as the card's grid lists them) of the week starting at ViewState("TEWeek"): hours per
    ''' day and for the week split into charge, no charge (charge status 0, -1 or none) and internal
    ''' projects, hours entered, and the required hours of user_hr (req_hours1 is Sunday) with the
    ''' remaining hours and efficiency worked out by fp_FillLabelData.
    ''' </summary>
    Private Sub fp_FillWeekSummary()
        ' Any exception from here on ends the method silently: a missing ViewState week, a
        ' selected value that is not a GUID or a failed query. Labels already written keep their
        ' new text and the rest keep their old text.
        Try
            ' .Date drops the time of day so that the whole-date comparisons in the loop below
            ' match.
            Dim weekStart As Date = CDate(Me.ViewState("TEWeek")).Date
            Dim userId As Guid = Guid.Parse(ddEmployee.SelectedValue)
            Dim nativeSql As New SQLNative
            nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, userId)
            nativeSql.AddParameter("@from_date", SqlDbType.DateTime, weekStart)
            ' The range is half-open: it takes slips from midnight of weekStart up to, but not
            ' including, midnight seven days later, which is exactly the seven days shown.
            nativeSql.AddParameter("@to_date", SqlDbType.DateTime, weekStart.AddDays(7))
            ' ISNULL turns missing hours and charge status into 0, so the CDbl and CInt calls in
            ' the loop never meet DBNull. The LEFT JOIN keeps slips without a project; their type
            ' then reads as an empty string and never counts as internal. The user filter is
            ' appended only when the selected id is not Guid.Empty.
            Dim dt As DataTable = nativeSql.ExecuteSqlDatatable("SELECT te.slip_date, ISNULL(te.hours, 0) AS hours, ISNULL(te.charge_status_id, 0) AS charge_status_id, " &
                "p.project_type_display FROM time_expense te LEFT JOIN project p ON p.project_id = te.project_id " &
                "WHERE te.slip_type_id = 1" & If(userId = Guid.Empty, "", " AND te.user_id = @user_id") & " AND te.slip_date >= @from_date AND te.slip_date < @to_date;")
            ' A new SQLNative is created so the second query starts with only its own parameter.
            nativeSql = New SQLNative
            nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, userId)
            ' Only the first returned row is read below; with no row, every required value stays
            ' 0.
            Dim dtReq As DataTable = nativeSql.ExecuteSqlDatatable("SELECT req_hours1, req_hours2, req_hours3, req_hours4, req_hours5, req_hours6, req_hours7 FROM user_hr WHERE user_id = @user_id;")

            ' Each array is ordered Sunday to Saturday, and index i is filled with the totals of
            ' day weekStart + i.
            Dim lblChg() As Label = {lbl_ChgTotal_SUN, lbl_ChgTotal_MON, lbl_ChgTotal_TUE, lbl_ChgTotal_WED, lbl_ChgTotal_THU, lbl_ChgTotal_FRI, lbl_ChgTotal_SAT}
            Dim lblNonChg() As Label = {lbl_NonChgTotal_SUN, lbl_NonChgTotal_MON, lbl_NonChgTotal_TUE, lbl_NonChgTotal_WED, lbl_NonChgTotal_THU, lbl_NonChgTotal_FRI, lbl_NonChgTotal_SAT}
            Dim lblInt() As Label = {lbl_IntTotal_SUN, lbl_IntTotal_MON, lbl_IntTotal_TUE, lbl_IntTotal_WED, lbl_IntTotal_THU, lbl_IntTotal_FRI, lbl_IntTotal_SAT}
            Dim lblEntered() As Label = {Hrs_Entered_SUN, Hrs_Entered_MON, Hrs_Entered_TUE, Hrs_Entered_WED, Hrs_Entered_THU, Hrs_Entered_FRI, Hrs_Entered_SAT}
            Dim lblDay() As Label = {lblSunday, lblMonday, lblTuesday, lblWednesday, lblThursday, lblFriday, lblSaturday}
            ' Zero shows as '-'. Any other value shows with at most two decimals (8 gives '8', 7.5
            ' gives '7.5', 2.333 gives '2.33'), wrapped in black link markup. fp_FillLabelData
            ' strips exactly this wrapper to read the number back, so changing one requires
            ' changing the other. Negative values keep their minus sign.
            Dim fmtHours As Func(Of Double, String) = Function(v) If(v = 0, "-", "<a href'><Font Color='Black'>" & String.Format("{0:0.##}", v) & "</Font></a>")
            Dim weekChg, weekNonChg, weekInt, weekReq As Double

            For i As Integer = 0 To 6
                Dim slipDay As Date = weekStart.AddDays(i)
                Dim chg As Double = 0, nonChg As Double = 0, internal As Double = 0
                ' Every slip row is scanned once per day, so the table is walked seven times.
                For Each r As DataRow In dt.Rows
                    If CDate(r("slip_date")).Date <> slipDay Then Continue For
                    ' Internal projects are checked first, so an internal slip lands in the
                    ' internal bucket whatever its charge status. The match ignores case.
                    If r("project_type_display").ToString.ToUpper = "INTERNAL" Then
                        internal += CDbl(r("hours"))
                    ElseIf CInt(r("charge_status_id")) = 1 Then
                        chg += CDbl(r("hours"))
                    Else
                        nonChg += CDbl(r("hours"))
                    End If
                Next
                Dim req As Double = 0
                ' DayOfWeek runs from Sunday 0 to Saturday 6, so Sunday reads req_hours1 and
                ' Saturday reads req_hours7 whatever date weekStart falls on. Val reads the
                ' leading number of the text and gives 0 for a null column, whose text is empty.
                If dtReq IsNot Nothing AndAlso dtReq.Rows.Count > 0 Then req = Val(dtReq.Rows(0)("req_hours" & (CInt(slipDay.DayOfWeek) + 1)).ToString)
                lblChg(i).Text = fmtHours(chg)
                lblNonChg(i).Text = fmtHours(nonChg)
                lblInt(i).Text = fmtHours(internal)
                ' Entered hours must be written before fp_FillLabelData runs, because it reads
                ' this label back to compute efficiency and remaining hours.
                lblEntered(i).Text = fmtHours(chg + nonChg + internal)
                ' The day header's own text is passed upper-cased, so fp_FillLabelData can find
                ' that header again and pick the matching day's labels. The required hours go in
                ' with the same markup as the entered hours.
                fp_FillLabelData(lblDay(i).Text.ToUpper, fmtHours(req), "", "")
                weekChg += chg : weekNonChg += nonChg : weekInt += internal : weekReq += req
            Next

            Dim weekEntered As Double = weekChg + weekNonChg + weekInt
            lbl_ChgTotal.Text = fmtHours(weekChg)
            lbl_NonChgTotal.Text = fmtHours(weekNonChg)
            lbl_IntTotal.Text = fmtHours(weekInt)
            Hrs_Entered_Total.Text = fmtHours(weekEntered)
            Hrs_Req_Total.Text = fmtHours(weekReq)
            ' Remaining goes negative when more hours are entered than required, and then shows in
            ' black with a minus sign, unlike the daily figures; for example, 40 required and 42
            ' entered gives -2. A zero difference shows as '-'.
            Hrs_Rem_Total.Text = fmtHours(weekReq - weekEntered)
            ' Zero required hours shows 0.00% instead of dividing by zero. Otherwise, 36 entered
            ' of 40 required gives 90%.
            Slip_Eff_Total.Text = If(weekReq = 0, "0.00%", String.Format("{0:0.##}", weekEntered / weekReq * 100) + "%")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills one day's required, remaining and efficiency labels. It finds the day header whose
    ''' text matches pDay. In the branch for that header it writes pReqValue into the day's required
    ''' label and recovers plain numbers from the required and entered labels by stripping the plain
    ''' or bold black wrapper. It then compares the two numbers.
    ''' </summary>
    Private Sub fp_FillLabelData(ByVal pDay As String, ByVal pReqValue As String, ByVal pRemValue As String, ByVal pEff As String)

        Dim lstrHrs_Req As String
        Dim lstrHrs_Entered As String
        Dim LC As System.Web.UI.WebControls.Label()
        Dim L As Label, lstrDayLabelID As String

        LC = New Label() {lblSunday, lblMonday, lblTuesday, lblWednesday, lblThursday, lblFriday, lblSaturday}
        For Each L In LC
            ' Only the label text is upper-cased, so pDay must already be upper-case to match. If
            ' no header matches, lstrDayLabelID stays Nothing, no Case below is taken and nothing is
            ' updated. If two headers show the same day, the first in the list wins.
            If L.Text.ToUpper = pDay Then
                lstrDayLabelID = L.ID
                Exit For
            End If
        Next

        ' Each Case repeats the same steps on its own day's labels; if lstrDayLabelID matches no
        ' Case, every label stays unchanged.
        Select Case lstrDayLabelID
            Case "lblSunday"

                Hrs_Req_SUN.Text = pReqValue
                ' Only the plain and the bold black wrappers are removed, so the remaining text
                ' must be a number or '-' for the CDbl calls below to succeed. Text written by
                ' fmtHours always strips down to one of these.
                If Hrs_Req_SUN.Text.Contains("<b>") Then
                    lstrHrs_Req = Hrs_Req_SUN.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Req = Hrs_Req_SUN.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If Hrs_Entered_SUN.Text.Contains("<b>") Then
                    lstrHrs_Entered = Hrs_Entered_SUN.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Entered = Hrs_Entered_SUN.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If


                ' '-' stands for zero on either side, and a required text of '0' is excluded too,
                ' so the division below never has a zero divisor. CDbl parses with the current
                ' culture, the same culture String.Format used to write the number.
                If lstrHrs_Entered <> "-" AndAlso lstrHrs_Req <> "-" AndAlso lstrHrs_Req <> "0" Then
                    ' Efficiency is entered over required as a percentage with up to two decimals;
                    ' for example, 6 entered of 8 required gives 75%.
                    Slip_Eff_SUN.Text = String.Format("{0:0.##}", CDbl(lstrHrs_Entered) / CDbl(lstrHrs_Req) * 100) + "%"
                    ' Remaining is required minus entered. A positive result shows in bold brown
                    ' (8 - 6 gives 2), a negative one in bold green inside parentheses without its
                    ' minus (8 - 9.5 gives (1.5)), and exactly zero shows '-'.
                    Hrs_Rem_SUN.Text = CStr(IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) <> 0, IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) > 0, "<a href'><b><Font Color='Brown'>" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)) + "</Font></b></a>", "<a href'><b><Font Color='Green'>(" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)).Replace("-", "") + ")</Font></b></a>"), "-"))
                Else
                    Slip_Eff_SUN.Text = "0.00%"
                    ' Without entered or required hours, efficiency is 0.00% and remaining copies
                    ' the required label's markup as it is. For example, 8 required and nothing
                    ' entered leaves 8 remaining in black, and with nothing required, remaining
                    ' shows '-' even when hours were entered.
                    Hrs_Rem_SUN.Text = Hrs_Req_SUN.Text
                End If

            Case "lblMonday"

                Hrs_Req_MON.Text = pReqValue
                If Hrs_Req_MON.Text.Contains("<b>") Then
                    lstrHrs_Req = Hrs_Req_MON.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Req = Hrs_Req_MON.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If Hrs_Entered_MON.Text.Contains("<b>") Then
                    lstrHrs_Entered = Hrs_Entered_MON.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Entered = Hrs_Entered_MON.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If lstrHrs_Entered <> "-" AndAlso lstrHrs_Req <> "-" AndAlso lstrHrs_Req <> "0" Then

                    Slip_Eff_MON.Text = String.Format("{0:0.##}", CDbl(lstrHrs_Entered) / CDbl(lstrHrs_Req) * 100) + "%"
                    ' For example, 7.5 required and 7.5 entered gives 100%, and remaining shows
                    ' '-' because the difference is exactly zero.
                    Hrs_Rem_MON.Text = CStr(IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) <> 0, IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) > 0, "<a href'><b><Font Color='Brown'>" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)) + "</Font></b></a>", "<a href'><b><Font Color='Green'>(" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)).Replace("-", "") + ")</Font></b></a>"), "-"))
                Else
                    Slip_Eff_MON.Text = "0.00%"
                    Hrs_Rem_MON.Text = Hrs_Req_MON.Text
                End If

            Case "lblTuesday"

                Hrs_Req_TUE.Text = pReqValue
                If Hrs_Req_TUE.Text.Contains("<b>") Then
                    lstrHrs_Req = Hrs_Req_TUE.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Req = Hrs_Req_TUE.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If Hrs_Entered_TUE.Text.Contains("<b>") Then
                    lstrHrs_Entered = Hrs_Entered_TUE.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Entered = Hrs_Entered_TUE.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If lstrHrs_Entered <> "-" AndAlso lstrHrs_Req <> "-" AndAlso lstrHrs_Req <> "0" Then

                    Slip_Eff_TUE.Text = String.Format("{0:0.##}", CDbl(lstrHrs_Entered) / CDbl(lstrHrs_Req) * 100) + "%"
                    ' Green parentheses mark hours over the requirement: 8 required and 10 entered
                    ' gives 125% efficiency and (2) remaining.
                    Hrs_Rem_TUE.Text = CStr(IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) <> 0, IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) > 0, "<a href'><b><Font Color='Brown'>" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)) + "</Font></b></a>", "<a href'><b><Font Color='Green'>(" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)).Replace("-", "") + ")</Font></b></a>"), "-"))
                Else
                    Slip_Eff_TUE.Text = "0.00%"
                    Hrs_Rem_TUE.Text = Hrs_Req_TUE.Text
                End If

            Case "lblWednesday"

                Hrs_Req_WED.Text = pReqValue
                If Hrs_Req_WED.Text.Contains("<b>") Then
                    lstrHrs_Req = Hrs_Req_WED.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Req = Hrs_Req_WED.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If Hrs_Entered_WED.Text.Contains("<b>") Then
                    lstrHrs_Entered = Hrs_Entered_WED.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Entered = Hrs_Entered_WED.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If lstrHrs_Entered <> "-" AndAlso lstrHrs_Req <> "-" AndAlso lstrHrs_Req <> "0" Then
                    ' Fractions keep two decimals: 8 required and 2.5 entered gives 31.25% and a
                    ' brown remaining of 5.5.
                    Slip_Eff_Wed.Text = String.Format("{0:0.##}", CDbl(lstrHrs_Entered) / CDbl(lstrHrs_Req) * 100) + "%"
                    Hrs_Rem_WED.Text = CStr(IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) <> 0, IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) > 0, "<a href'><b><Font Color='Brown'>" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)) + "</Font></b></a>", "<a href'><b><Font Color='Green'>(" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)).Replace("-", "") + ")</Font></b></a>"), "-"))
                Else
                    Slip_Eff_Wed.Text = "0.00%"
                    Hrs_Rem_WED.Text = Hrs_Req_WED.Text
                End If

            Case "lblThursday"

                Hrs_Req_THU.Text = pReqValue
                If Hrs_Req_THU.Text.Contains("<b>") Then
                    lstrHrs_Req = Hrs_Req_THU.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Req = Hrs_Req_THU.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If Hrs_Entered_THU.Text.Contains("<b>") Then
                    lstrHrs_Entered = Hrs_Entered_THU.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Entered = Hrs_Entered_THU.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If lstrHrs_Entered <> "-" AndAlso lstrHrs_Req <> "-" AndAlso lstrHrs_Req <> "0" Then

                    ' Longer fractions are rounded by the 0.## format: 1 entered of 3 required
                    ' gives 33.33%, and remaining shows 2 in brown.
                    Slip_Eff_THU.Text = String.Format("{0:0.##}", CDbl(lstrHrs_Entered) / CDbl(lstrHrs_Req) * 100) + "%"
                    Hrs_Rem_THU.Text = CStr(IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) <> 0, IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) > 0, "<a href'><b><Font Color='Brown'>" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)) + "</Font></b></a>", "<a href'><b><Font Color='Green'>(" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)).Replace("-", "") + ")</Font></b></a>"), "-"))
                Else
                    Slip_Eff_THU.Text = "0.00%"
                    Hrs_Rem_THU.Text = Hrs_Req_THU.Text
                End If

            Case "lblFriday"

                Hrs_Req_FRI.Text = pReqValue
                If Hrs_Req_FRI.Text.Contains("<b>") Then
                    lstrHrs_Req = Hrs_Req_FRI.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Req = Hrs_Req_FRI.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If Hrs_Entered_FRI.Text.Contains("<b>") Then
                    lstrHrs_Entered = Hrs_Entered_FRI.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Entered = Hrs_Entered_FRI.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If lstrHrs_Entered <> "-" AndAlso lstrHrs_Req <> "-" AndAlso lstrHrs_Req <> "0" Then

                    Slip_Eff_FRI.Text = String.Format("{0:0.##}", CDbl(lstrHrs_Entered) / CDbl(lstrHrs_Req) * 100) + "%"
                    Hrs_Rem_FRI.Text = CStr(IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) <> 0, IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) > 0, "<a href'><b><Font Color='Brown'>" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)) + "</Font></b></a>", "<a href'><b><Font Color='Green'>(" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)).Replace("-", "") + ")</Font></b></a>"), "-"))
                Else
                    ' A day with hours entered but no required hours lands here, for example 4
                    ' hours on a Friday whose req_hours6 is 0. Efficiency then reads 0.00% and
                    ' remaining copies the '-' of the required label.
                    Slip_Eff_FRI.Text = "0.00%"
                    Hrs_Rem_FRI.Text = Hrs_Req_FRI.Text
                End If

            Case "lblSaturday"

                Hrs_Req_SAT.Text = pReqValue
                If Hrs_Req_SAT.Text.Contains("<b>") Then
                    lstrHrs_Req = Hrs_Req_SAT.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Req = Hrs_Req_SAT.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If Hrs_Entered_SAT.Text.Contains("<b>") Then
                    lstrHrs_Entered = Hrs_Entered_SAT.Text.Replace("<a href'><b><Font Color='Black'>", "").Replace("</Font></b></a>", "")
                Else
                    lstrHrs_Entered = Hrs_Entered_SAT.Text.Replace("<a href'><Font Color='Black'>", "").Replace("</Font></a>", "")
                End If

                If lstrHrs_Entered <> "-" AndAlso lstrHrs_Req <> "-" AndAlso lstrHrs_Req <> "0" Then
                    Slip_Eff_SAT.Text = String.Format("{0:0.##}", CDbl(lstrHrs_Entered) / CDbl(lstrHrs_Req) * 100) + "%"
                    ' IIf evaluates all of its arguments before choosing, so both the brown and
                    ' the green strings are built every time; only the selected one is stored.
                    Hrs_Rem_SAT.Text = CStr(IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) <> 0, _
                                                IIf(CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered) > 0, _
                                                    "<a href'><b><Font Color='Brown'>" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)) + "</Font></b></a>", _
                                                    "<a href'><b><Font Color='Green'>(" + String.Format("{0:0.##}", CDbl(lstrHrs_Req) - CDbl(lstrHrs_Entered)).Replace("-", "") + ")</Font></b></a>"), _
                                                "-"))
                Else
                    Slip_Eff_SAT.Text = "0.00%"
                    Hrs_Rem_SAT.Text = Hrs_Req_SAT.Text
                End If
        End Select

    End Sub
End Class
