Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class Time1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

#End Region

#Region " Global Declarations "


#End Region

#Region " Private Procedures "


    Private Sub cmdOneDay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOneDay.Click
        Try
            Dim lDateMsg As Date
            If Split(HiddenContextDayDate.Value, "*")(0) IsNot Nothing AndAlso Split(HiddenContextDayDate.Value, "*")(0).Trim <> "#12:00:00 AM#".Trim Then
                lDateMsg = AOCulture.gf_ConvertToSystemDate(Split(HiddenContextDayDate.Value, "*")(0))
                fp_FillTE_grid(lDateMsg)
                fp_ColorCodeWeeKDays(Split(HiddenContextDayDate.Value, "*")(1))
            Else
                fp_FillTE_grid(Date.MinValue)
                fp_ColorCodeWeeKDays(Split(HiddenContextDayDate.Value, "*")(1))
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub fp_ColorCodeWeeKDays(ByRef pWeekDivSelected As String)

        Try
            If Split(HiddenContextDayDate.Value, "*").Length > 0 And pWeekDivSelected.ToUpper().Substring(0, pWeekDivSelected.Length - 1) <> "TOTAL_DIV" Then
                If Split(HiddenContextDayDate.Value, "*")(0) = "#12:00:00 AM#" Then
                    lbl_EmpNameAndWeekDay.Text = If(ddEmployee.SelectedValue = Guid.Empty.ToString(), "All", ddEmployee.SelectedItem.Text)
                Else
                    Dim lDateMsg As Date = AOCulture.gf_ConvertToSystemDate(Split(HiddenContextDayDate.Value, "*")(0))

                    lbl_EmpNameAndWeekDay.Text = If(ddEmployee.SelectedValue = Guid.Empty.ToString(), "All", ddEmployee.SelectedItem.Text) & " - " &
                                                       lDateMsg.DayOfWeek.ToString() & ", " & lDateMsg.ToString("MMMM") & " " & lDateMsg.Day & "," & lDateMsg.Year

                End If
            End If

        Catch ex As Exception
        End Try
    End Sub
    Private Sub Time1_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            Session("IMAGE_PATH") = "../AO_Images/"
        Catch objException As Exception
        End Try
    End Sub

    Private Sub gridTE_RowCommand(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridTE.RowCommand
        Try
            If e.CommandName = "fp_DeleteTE" Then
                Dim lGridIDStr As String = e.CommandArgument
                fp_DeleteTE(Guid.Parse(lGridIDStr))
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub gridTE_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridTE.RowDataBound
        Try
            If e.Row.RowType = DataControlRowType.DataRow Then
                Dim lrow As Data.DataRowView = e.Row.DataItem

                _Hours += If(lrow("Hours") Is DBNull.Value, 0, lrow("Hours"))
                Dim lHiddenSlipID As HiddenField = e.Row.FindControl("SlipID")
                lHiddenSlipID.Value = lrow("time_expense_id").ToString()

            End If

        Catch ex As Exception
        End Try

    End Sub

    Private Sub fp_DeleteTE(ByRef pTEID As Guid)

        Try
            Time_Expense.DeleteTE(pTEID)
            fp_SetWeekDayHeadings()
            fp_FillWeekSummary()
            If Not String.IsNullOrEmpty(HiddenContextDayDate.Value) AndAlso Not HiddenContextDayDate.Value.Contains("#12:00:00 AM#") Then
                Dim temp As Date = AOCulture.gf_ConvertToSystemDate(Split(HiddenContextDayDate.Value, "*")(0))
                fp_FillTE_grid(temp)
            Else
                fp_FillTE_grid(Date.MinValue)
            End If
            lf_InitializeControls(False)
        Catch objException As Exception
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> alert('Time Slip could not be deleted.'); </script>")
        End Try

    End Sub

    Protected Sub cmdMe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs, Optional ByVal hassession As Boolean = False) Handles cmdMe.Click

        Try
            Dim lstrEmpID As String
            lstrEmpID = Session("gs_user_id").ToString()

            If hassession Then
                lstrEmpID = Session("TEselectedEmpID").ToString()
            End If
            ddEmployee.SelectedIndex = -1
            ddEmployee.Items.FindByValue(lstrEmpID).Selected = True
            fp_SetTimeCardWeek(False, True, IsPostBack)
            gridTE_HiddenuserID.Value = ddEmployee.SelectedValue
            lf_InitializeControls(True)
            If Not hassession Then
                Session("TEselectedEmpID") = ddEmployee.SelectedValue
            End If
        Catch ex As Exception
        End Try

    End Sub

    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnNew.Click
        Dim lrecTEDet As Time_Expense, lClearJobPhase, lIncomplete As Boolean
        Dim lNewRecord As Boolean
        Dim lArrList As ArrayList
        Dim lenumBOState As BoState
        Dim lObjOldTEDetail As DataTable

        Dim lRowOldTEDetails As Object


        Try
            hdnBufferState.Value = "0"
            lrecTEDet = New Time_Expense

            lClearJobPhase = False
            lIncomplete = False
            lArrList = New ArrayList
            If Not String.IsNullOrEmpty(gridTE_HiddenuserID.Value) Then
                If gridTE_HiddenuserID.Value = Guid.Empty.ToString() Then
                    Exit Sub
                End If

                If Not Guid.TryParse(gridTE_HiddenuserID.Value, lrecTEDet.user_id) Then
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            lrecTEDet.time_expense_id = If(HiddenTE_UpdateType.Value = "NEW", Guid.NewGuid(), Guid.Parse(Hidden_TEID.Value))
            lArrList.Add(TimeAndExpense.TEType.time_expense_id.ToString)
            lrecTEDet.ol_client_id = 1
            lArrList.Add(TimeAndExpense.TEType.ol_client_id.ToString)
            If HiddenTE_UpdateType.Value = "NEW" Then
                lrecTEDet.State = BoState.New
                lNewRecord = True
                Guid.TryParse(Session("gs_user_id").ToString(), lrecTEDet.created_by_id)
                lArrList.Add(TimeAndExpense.TEType.created_by_id.ToString)
            Else
                lrecTEDet.State = BoState.Old
            End If

            Guid.TryParse(Session("gs_user_id").ToString(), lrecTEDet.modified_by_id)
            lArrList.Add(TimeAndExpense.TEType.modified_by_id.ToString)


            If lrecTEDet.State = BoState.Old Then

                lObjOldTEDetail = Time_Expense.gf_GetTimeExpenseDetail(lrecTEDet.time_expense_id)
                For Each lRowOldTEDetails In lObjOldTEDetail.Rows
                    If Not lRowOldTEDetails Is Nothing Then
                        TypeHelper.gf_FillObjectProperties(lrecTEDet, DirectCast(lRowOldTEDetails, Data.DataRow))
                        Exit For
                    End If
                Next
                Guid.TryParse(Session("gs_user_id").ToString(), lrecTEDet.modified_by_id)
            End If

            If Not String.IsNullOrEmpty(txtSlipDateheader.Text) Then
                lrecTEDet.slip_date = AOCulture.gf_ConvertToSystemDate(txtSlipDateheader.Text)
            Else
                lrecTEDet.slip_date = Today
            End If

            lArrList.Add(TimeAndExpense.TEType.slip_date.ToString())


            If Not String.IsNullOrWhiteSpace(txtJobCodeHeader.Text) Then
                If gridTE_HiddenJobCodeHeader.Value.Trim <> "" Then
                    If lrecTEDet.job_code_id.ToString <> gridTE_HiddenJobCodeHeader.Value Then
                        lClearJobPhase = True
                    End If
                    lrecTEDet.job_code_id = Guid.Parse(gridTE_HiddenJobCodeHeader.Value)

                    lArrList.Add(TimeAndExpense.TEType.job_code_id.ToString)
                    lrecTEDet.clc_display_jobcodename = txtJobCodeHeader.Text
                    lArrList.Add(TimeAndExpense.TEType.clc_display_jobcodename.ToString())

                End If

            Else
                'Incomplete
                lIncomplete = True
                If lrecTEDet.State = BoState.Old Then
                    lrecTEDet.job_code_id = Guid.Empty
                    lArrList.Add(TimeAndExpense.TEType.job_code_id.ToString)
                    lrecTEDet.clc_display_jobcodename = Nothing
                    lArrList.Add(TimeAndExpense.TEType.clc_display_jobcodename.ToString())
                End If

            End If
            'phase
            If Not String.IsNullOrWhiteSpace(txtPhaseHeader.Text) Then
                If gridTE_HiddenPhaseHeader.Value.Trim <> "" Then
                    lrecTEDet.phase_id = Guid.Parse(gridTE_HiddenPhaseHeader.Value)
                    lArrList.Add(TimeAndExpense.TEType.phase_id.ToString)
                    lrecTEDet.clc_display_phasename = txtPhaseHeader.Text
                    lArrList.Add(TimeAndExpense.TEType.clc_display_phasename.ToString())
                    If hdnOldPhaseID.Value <> "" Then
                        lrecTEDet.old_phase_id = Guid.Parse(hdnOldPhaseID.Value)

                    End If
                End If

            Else
                'incomplete
                lIncomplete = True
                If lrecTEDet.State = BoState.Old Then
                    lrecTEDet.phase_id = Guid.Empty
                    lArrList.Add(TimeAndExpense.TEType.phase_id.ToString)
                    lrecTEDet.clc_display_phasename = Nothing
                    lArrList.Add(TimeAndExpense.TEType.clc_display_phasename.ToString())
                End If
            End If

            lrecTEDet.clc_display_user_name = ddEmployee.SelectedItem.Text
            lArrList.Add(TimeAndExpense.TEType.clc_display_user_name.ToString())
            Guid.TryParse(gridTE_HiddenuserID.Value, lrecTEDet.user_id)
            lArrList.Add(TimeAndExpense.TEType.user_id.ToString)


            lrecTEDet.slip_type_id = 1
            lArrList.Add(TimeAndExpense.TEType.slip_type_id.ToString)
            Dim dHours As Decimal
            If Not String.IsNullOrEmpty(txtHoursHeader.Text) AndAlso IsNumeric(txtHoursHeader.Text) Then
                Decimal.TryParse(txtHoursHeader.Text, dHours)
                lrecTEDet.hours = dHours
                lArrList.Add(TimeAndExpense.TEType.hours.ToString)
            Else
                lIncomplete = True
            End If
            If lrecTEDet.rate_type_id <> RateTypes.Custom_Rate Then
                lrecTEDet.rate_type_id = RateTypes.Standard_Rate
                lArrList.Add(TimeAndExpense.TEType.rate_type_id.ToString)
            End If

            If lrecTEDet.charge_status_id <> -1 Then
                If chkChargeHeader.Checked Then
                    lrecTEDet.charge_status_id = 1
                    lArrList.Add(TimeAndExpense.TEType.charge_status_id.ToString)
                Else
                    lrecTEDet.charge_status_id = 0
                    lArrList.Add(TimeAndExpense.TEType.charge_status_id.ToString)
                End If
            ElseIf lrecTEDet.charge_status_id = -1 Then
                If chkChargeHeader.Checked Then
                    lrecTEDet.charge_status_id = 1
                    lArrList.Add(TimeAndExpense.TEType.charge_status_id.ToString)

                End If

            End If
            lrecTEDet.description = txtDescriptionHeader.Text
            lArrList.Add(TimeAndExpense.TEType.description.ToString)

            lrecTEDet.create_date = DateTime.Now()
            lArrList.Add(TimeAndExpense.TEType.create_date.ToString)
            lrecTEDet.modify_date = DateTime.Now()
            lArrList.Add(TimeAndExpense.TEType.modify_date.ToString)

            If lrecTEDet.State = BoState.New Then
                lrecTEDet.cost_rate = gf_ExecuteQueryScalar("SELECT isnull(Cost_rate,0) FROM User_Hr WHERE User_ID='" + lrecTEDet.user_id.ToString + "'", CType(Session("cnGlobal"), SqlConnection))
                lArrList.Add(TimeAndExpense.TEType.cost_rate.ToString)
            End If



            lrecTEDet.clc_total = lrecTEDet.total
            lArrList.Add(TimeAndExpense.TEType.clc_total.ToString)
            lrecTEDet.clc_time_hours = lrecTEDet.hours
            lArrList.Add(TimeAndExpense.TEType.clc_time_hours.ToString)
            lrecTEDet.clc_time_total = lrecTEDet.total
            lArrList.Add(TimeAndExpense.TEType.clc_time_total.ToString)

            If Hiddenusertaskfortask.Value.Trim = "1" AndAlso Not String.IsNullOrEmpty(Hiddentask.Value.Trim()) AndAlso Not String.IsNullOrEmpty(txttask.Text) Then
                lrecTEDet.task_id = New Guid(Hiddentask.Value.Trim())
                lArrList.Add(TimeAndExpense.TEType.task_id.ToString())
                lrecTEDet.clc_display_taskname = txttask.Text
                lArrList.Add(TimeAndExpense.TEType.clc_display_taskname.ToString())
            ElseIf HiddenTE_UpdateType.Value <> "NEW" Then
                lrecTEDet.task_id = Nothing
                lArrList.Add(TimeAndExpense.TEType.task_id.ToString())
                lrecTEDet.clc_display_taskname = ""
                lArrList.Add(TimeAndExpense.TEType.clc_display_taskname.ToString())
            End If

            If HiddenTE_UpdateType.Value = "NEW" Then
                lrecTEDet.State = BoState.New
            Else
                lrecTEDet.State = BoState.Old
            End If

            If gridTE_HiddenProjectHeader.Value <> lrecTEDet.project_id.ToString Then
                lClearJobPhase = True
            End If

            'Set clc_display_projectname
            If Not TimeAndExpense.gf_setProjectInfo(gridTE_HiddenProjectHeader.Value, lrecTEDet, lArrList) Then
                lIncomplete = True
            End If

            gf_SetJobCodeRate(lrecTEDet, lArrList, lClearJobPhase, False, lIncomplete)
            If TEDetail.ApplyTax(lrecTEDet) Then
                lArrList.Add(TimeAndExpense.TEType.tax_method.ToString)
                lArrList.Add(TimeAndExpense.TEType.tax1.ToString)
                lArrList.Add(TimeAndExpense.TEType.tax2.ToString)
                lArrList.Add(TimeAndExpense.TEType.flag_tax1.ToString)
                lArrList.Add(TimeAndExpense.TEType.flag_tax2.ToString)
            End If
            TEDetail.SetTotals(lrecTEDet)
            lArrList.Add(TimeAndExpense.TEType.total.ToString)
            lArrList.Add(TimeAndExpense.TEType.total_with_tax.ToString)
            lrecTEDet.clc_total = lrecTEDet.total
            lrecTEDet.clc_time_total = lrecTEDet.total
            If lrecTEDet.total <= 0 Then
                lIncomplete = True
            End If

            If lIncomplete Then
                lrecTEDet.completion_image = Session("IMAGE_PATH") & "slip_incomplete.png"
                lArrList.Add(TimeAndExpense.TEType.completion_image.ToString)

            Else
                If lrecTEDet.charge_status_id = 1 Then
                    lrecTEDet.completion_image = Session("IMAGE_PATH") & "slip_complete.png"
                    lArrList.Add(TimeAndExpense.TEType.completion_image.ToString)
                ElseIf lrecTEDet.charge_status_id = 0 Then
                    lrecTEDet.completion_image = Session("IMAGE_PATH") & "slip_nocharge.png"
                    lArrList.Add(TimeAndExpense.TEType.completion_image.ToString)
                End If
            End If
            lrecTEDet.ParamList = lArrList

            lenumBOState = lrecTEDet.State
            If HiddenTE_UpdateType.Value = "NEW" Then
                lrecTEDet.CreateUpdateTimeExpense(False)
            Else
                lrecTEDet.CreateUpdateTimeExpense(True)
                HiddenTE_UpdateType.Value = "NEW"
            End If
            fp_SetWeekDayHeadings()
            fp_FillWeekSummary()
            lf_InitializeControls(False)
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & If(lenumBOState = BoState.New, "Time Slip Saved Successfully.", "Time Slip Updated Successfully.") & "','MID'); </script>")
            fp_FillTE_grid(lrecTEDet.slip_date)
        Catch ex As Exception
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> alert('Time Slip could not be saved.'); </script>")
        Finally

        End Try

    End Sub
    Protected Sub gridTE_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridTE.PageIndexChanging
        gridTE.PageIndex = e.NewPageIndex

        fp_FillTE_grid(Date.MinValue)
    End Sub
    Private Sub setSeletctedDate()
        Dim strSeletedValue As String
        Dim strDateText As String = Nothing
        strSeletedValue = Split(HiddenContextDayDate.Value, "*")(1)
        Select Case strSeletedValue.ToUpper().Substring(0, strSeletedValue.Length - 1)
            Case "SUN_DIV"
                strDateText = CType(Sun_Div1.FindControl("Sun_Date"), Label).Text
            Case "MON_DIV"
                strDateText = CType(Mon_Div1.FindControl("Mon_Date"), Label).Text
            Case "TUE_DIV"
                strDateText = CType(Tue_Div1.FindControl("Tue_Date"), Label).Text
            Case "WED_DIV"
                strDateText = CType(Wed_Div1.FindControl("Wed_Date"), Label).Text
            Case "THU_DIV"
                strDateText = CType(Thu_Div1.FindControl("Thu_Date"), Label).Text
            Case "FRI_DIV"
                strDateText = CType(Fri_Div1.FindControl("Fri_Date"), Label).Text
            Case "SAT_DIV"
                strDateText = CType(Sat_Div1.FindControl("Sat_Date"), Label).Text
            Case "TOTAL_DIV"
                strDateText = "#12:00:00 AM#"

        End Select
        If Not String.IsNullOrEmpty(strDateText) Then
            HiddenContextDayDate.Value = strDateText & "*" & strSeletedValue

        End If

    End Sub
    Private Sub RunReport()
        Dim iIndex As Integer = 0
        Dim sUserSelect As String
        Dim starting_slip_date As Date
        Dim sSessionName As String
        Try

            Dim sReport As String = "Time Card"

            starting_slip_date = Date.Parse(AOCulture.gf_ConvertToSystemDate(txtTEWeek.Text))


            If Not String.IsNullOrEmpty(ddEmployee.SelectedValue) And ddEmployee.SelectedValue <> Guid.Empty.ToString() Then
                sUserSelect = " te.user_id='" & Guid.Parse(ddEmployee.SelectedValue).ToString() & "' " & " AND " & " "
            End If
            sUserSelect &= " (te.slip_date >= '" & starting_slip_date & "' AND te.slip_date <= '" & starting_slip_date.AddDays(6) & "') AND "


            sSessionName = "ReportDocument_" & sReport

            If report.PrintReport(sReport, iIndex, Nothing, sUserSelect, Nothing, Nothing, False, "", "") = String.Empty AndAlso Session(sSessionName) IsNot Nothing Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" + Server.UrlEncode(sSessionName) + "','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
            End If
        Catch ex As Exception

        End Try
    End Sub
    'This should only be called onChange of the txtTEWeek
    Private Sub txtTEWeek_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTEWeek.TextChanged

        Dim lDtTEWeek As Date
        Dim lDtTEWeekBeginning As Date
        Try
            hdnBufferState.Value = 0
            lDtTEWeek = Date.Parse(AOCulture.gf_ConvertToSystemDate(txtTEWeek.Text))
            lDtTEWeekBeginning = fp_GetWeekStartDate(lDtTEWeek, ViewState("StartOfWeek"))
            txtTEWeek.Text = lDtTEWeekBeginning.DayOfWeek.ToString.Substring(0, 3) & ", " & lDtTEWeekBeginning.Day & " " & lDtTEWeekBeginning.ToString("MMM") & ", " & lDtTEWeekBeginning.Year
            Session("TEWeekBegin") = Date.Parse(txtTEWeek.Text)
            ViewState("TEWeek") = lDtTEWeekBeginning
            fp_SetWeekDayHeadings()
            fp_FillWeekSummary()
            fp_FillTE_grid(Date.MinValue)
        Catch objException As Exception
        End Try

    End Sub

    Private Function fp_getStartOfWeek()
        Dim lstrSQL As Object

        lstrSQL = "SELECT start_of_week_day_number FROM invoice_defaults WHERE ol_client_id = '" & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';"
        lstrSQL = gf_ExecuteQueryScalar(lstrSQL, CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection))
        If lstrSQL = "" Then Return 1

        Return lstrSQL

    End Function


#End Region

End Class
