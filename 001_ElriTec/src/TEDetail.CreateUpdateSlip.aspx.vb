Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class TEDetail
    Inherits System.Web.UI.Page

#Region "Save fp_CreateUpdate_TimeExpense"

    Private Sub fp_CreateUpdate_TimeExpense(Optional ByVal setApproved As Boolean = False)
        Try
            Dim objTimeExpense As Time_Expense
            Dim _ParamList As New System.Collections.ArrayList
            Dim blnUpdate As Boolean = True
            Dim blnShowApproval As Boolean = False
            Dim blnCheckCompleted As Boolean
            Dim isaTime As Boolean
            objTimeExpense = CType(Session("_timeExpObj"), Time_Expense)

            If optTime.Checked = True Then
                isaTime = True
                _istime = True
            End If


            '---------------------------------------------- Logic for Creating or updating Time Expense table filed.
            If _timeexpenseObj.State = BoState.New Then
                blnUpdate = False
                System.Guid.TryParse(Session("gs_user_id"), objTimeExpense.created_by_id)
                _ParamList.Add("created_by_id")
            ElseIf _timeexpenseObj.State = BoState.Old Then
                blnUpdate = True
            End If
            objTimeExpense.modified_by_id = objTimeExpense.created_by_id
            _ParamList.Add("modified_by_id")
            Dim emptyGuid As System.Guid = Nothing

            '----------------------------------------------------------------------------------------------------If Condition Edit_All--------------------------------------------------------
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_all") = True OrElse (Session("gs_user_id").ToString() = Me.HiddenEmpName.Value AndAlso (objTimeExpense.State = BoState.[New] OrElse String.Equals(objTimeExpense.user_id.ToString(), Session("gs_user_id").ToString(), StringComparison.OrdinalIgnoreCase))) Then
                If objTimeExpense.State = BoState.[New] Then
                    objTimeExpense.time_expense_id = System.Guid.NewGuid()
                    _ParamList.Add("time_expense_id")
                Else
                    _ParamList.Add("time_expense_id")
                End If

                'Slip Date 
                If String.IsNullOrEmpty(Me.txtDate.Text) OrElse String.IsNullOrWhiteSpace(Me.txtDate.Text) Then
                    Me.txtDate.Text = AOCulture.gf_ApplyDateTimeFormat(DateAndTime.Today, AOCulture.Format.AODate)
                End If
                objTimeExpense.slip_date = AOCulture.gf_ConvertToSystemDate(Me.txtDate.Text)
                _ParamList.Add("slip_date")

                ' Client  OL_Client_id 
                objTimeExpense.ol_client_id = 1
                _ParamList.Add("ol_client_id")

                ' Slip type
                objTimeExpense.slip_type_id = If(Not isaTime, 2, 1)
                _ParamList.Add("slip_type_id")

                'Employee Name / User ID
                If Not Me.HiddenEmpName.Value.Trim() = "" AndAlso Me.HiddenEmpName.Value <> System.Guid.Empty.ToString() Then
                    objTimeExpense.user_id = System.Guid.Parse(Me.HiddenEmpName.Value)

                    _ParamList.Add("user_id")

                    'Display Empployee Name 
                    objTimeExpense.clc_display_user_name = Me.txtEmpName.Text
                    _ParamList.Add("clc_display_user_name")

                Else
                    blnCheckCompleted = True
                    If objTimeExpense.State = BoState.Old Then
                        objTimeExpense.user_id = System.Guid.Empty
                        _ParamList.Add("user_id")

                        'Display Empployee Name 
                        objTimeExpense.clc_display_user_name = Nothing
                        _ParamList.Add("clc_display_user_name")
                    End If
                End If

                'modifed by 
                objTimeExpense.modified_by_id = System.Guid.Parse(Session("gs_user_id"))
                _ParamList.Add("modified_by_id")

                'Event Name / Phase name  / Phase id 
                If Not Me.HiddenPhaseName.Value.Trim() = "" AndAlso Me.HiddenPhaseName.Value <> System.Guid.Empty.ToString() AndAlso Not String.IsNullOrEmpty(Me.txtPhaseName.Text) Then
                    objTimeExpense.phase_id = System.Guid.Parse(Me.HiddenPhaseName.Value)

                    _ParamList.Add("phase_id")

                    'DIsplay Display Event Name  Phase Name
                    objTimeExpense.clc_display_phasename = Me.txtPhaseName.Text
                    _ParamList.Add("clc_display_phasename")
                    If Not hdnOldPhaseID.Value = "" Then
                        objTimeExpense.old_phase_id = System.Guid.Parse(hdnOldPhaseID.Value)
                    End If
                Else
                    blnCheckCompleted = True
                    If objTimeExpense.State = BoState.Old Then
                        objTimeExpense.phase_id = emptyGuid
                        _ParamList.Add("phase_id")

                        'DIsplay Display Event Name  Phase Name
                        objTimeExpense.clc_display_phasename = ""
                        _ParamList.Add("clc_display_phasename")
                    End If
                End If

                'Task Code / Job code id
                If Not Me.HiddenJobCodeName.Value.Trim() = "" AndAlso Me.HiddenJobCodeName.Value <> System.Guid.Empty.ToString() AndAlso Not String.IsNullOrEmpty(Me.txtJobCodeName.Text) Then
                    objTimeExpense.job_code_id = System.Guid.Parse(Me.HiddenJobCodeName.Value)

                    _ParamList.Add("job_code_id")

                    'Display Job CODE Name
                    objTimeExpense.clc_display_jobcodename = Me.txtJobCodeName.Text
                    _ParamList.Add("clc_display_jobcodename")
                Else
                    blnCheckCompleted = True
                    If objTimeExpense.State = BoState.Old Then
                        objTimeExpense.job_code_id = System.Guid.Empty
                        _ParamList.Add("job_code_id")

                        'Display Job CODE Name
                        objTimeExpense.clc_display_jobcodename = ""
                        _ParamList.Add("clc_display_jobcodename")
                    End If
                End If

                'Hour 
                If Not String.IsNullOrEmpty(Me.txtHours.Text) AndAlso IsNumeric(txtHours.Text) Then
                    Decimal.TryParse(Me.txtHours.Text, objTimeExpense.hours)
                    _ParamList.Add("hours")
                Else
                    blnCheckCompleted = True
                    objTimeExpense.hours = 0
                    _ParamList.Add("hours")
                End If

                'Rate Type ID 
                objTimeExpense.rate_type_id = CInt(Me.ddRateType.SelectedValue)
                _ParamList.Add("rate_type_id")

                'Charge Stauts ID 
                objTimeExpense.charge_status_id = CInt(Me.ddChargeStatus.SelectedValue)
                _ParamList.Add("charge_status_id")


                'Description 
                objTimeExpense.description = txtDescription.Text
                _ParamList.Add("description")

                'Notes 
                objTimeExpense.notes = txtNotes.Text
                _ParamList.Add("notes")

                'Mark up 
                If objTimeExpense.job_code_id <> System.Guid.Empty Then
                    If Not String.IsNullOrEmpty(Me.hdntax_method.Value) AndAlso Not Me.hdntax_method.Value.ToUpper() = "no_tax".ToUpper() Then

                        Try
                            If Not String.IsNullOrEmpty(Me.hdntax_rate1.Value) Then
                                hdntax_rate1.Value = hdntax_rate1.Value.Replace("%", "").Trim()
                            End If
                            If Not String.IsNullOrEmpty(Me.hdntax_rate2.Value) Then
                                hdntax_rate2.Value = hdntax_rate2.Value.Replace("%", "").Trim()
                            End If
                            If Not IsNumeric(hdntax_rate1.Value) Then
                                hdntax_rate1.Value = 0
                            End If
                            If Not IsNumeric(hdntax_rate2.Value) Then
                                hdntax_rate2.Value = 0
                            End If
                            txtapplyPST.Text = hdntax_rate1.Value
                            txtapplyGST.Text = hdntax_rate2.Value
                            objTimeExpense.tax_method = hdntax_method.Value
                        Catch ex As Exception
                            txtapplyPST.Text = 0
                            txtapplyGST.Text = 0
                        End Try
                    Else
                        txtapplyPST.Text = 0
                        txtapplyGST.Text = 0
                        objTimeExpense.tax_method = "no_tax"
                        hdntax_method.Value = "no_tax"
                        txtapplyPST.Text = 0
                        txtapplyGST.Text = 0
                    End If
                Else
                    txtapplyPST.Text = 0
                    txtapplyGST.Text = 0
                    hdntax_method.Value = ""
                End If
                objTimeExpense.tax1 = CType(Me.txtapplyPST.Text, Double) / 100
                _ParamList.Add("tax1")

                objTimeExpense.tax2 = CType(Me.txtapplyGST.Text, Double) / 100
                _ParamList.Add("tax2")
                objTimeExpense.flag_tax1 = If(objTimeExpense.tax1 = 0, 0, 1)
                _ParamList.Add("flag_tax1")

                objTimeExpense.flag_tax2 = If(objTimeExpense.tax2 = 0, 0, 1)
                _ParamList.Add("flag_tax2")

                objTimeExpense.tax_method = hdntax_method.Value
                _ParamList.Add("tax_method")


                If isaTime = True AndAlso Not TimeLockRegLic.gs_ProdFlavorFullName.ToUpper() = "BASIC" Then

                    Dim parsedTime As DateTime = Nothing

                    'Start time 
                    If DateTime.TryParse(Me.HiddenStartTime.Value, parsedTime) AndAlso Not String.IsNullOrEmpty(Me.txtStartTime.Text) Then

                        objTimeExpense.start_time = CType(Me.HiddenStartTime.Value, DateTime)
                        _ParamList.Add("start_time")
                    Else
                        If objTimeExpense.State = BoState.Old Then
                            objTimeExpense.start_time = Nothing
                            _ParamList.Add("start_time")
                        End If
                    End If

                    parsedTime = Nothing

                    'End time 
                    If DateTime.TryParse(Me.HiddenEndTime.Value, parsedTime) AndAlso Not String.IsNullOrEmpty(Me.txtEndTime.Text) Then

                        objTimeExpense.end_time = CType(Me.HiddenEndTime.Value, DateTime)
                        _ParamList.Add("end_time")

                    Else
                        If objTimeExpense.State = BoState.Old Then
                            objTimeExpense.end_time = Nothing
                            _ParamList.Add("end_time")
                        End If
                    End If
                End If

                'Rate  Bill_Rate amount 
                If Not (txtRate.Text = "") Then
                    objTimeExpense.bill_rate = Convert.ToDouble(AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(txtRate.Text))

                    _ParamList.Add("bill_rate")
                Else
                    blnCheckCompleted = True
                    objTimeExpense.bill_rate = 0
                    _ParamList.Add("bill_rate")
                End If

                'Total amount and Total with Tax 
                If objTimeExpense.rate_type_id = 2 Then
                    objTimeExpense.total = objTimeExpense.bill_rate
                    _ParamList.Add("total")

                    objTimeExpense.total_with_tax = (objTimeExpense.total + objTimeExpense.tax1 * objTimeExpense.total) + (objTimeExpense.tax2 * objTimeExpense.total)
                    _ParamList.Add("total_with_tax")
                Else
                    objTimeExpense.total = objTimeExpense.hours * objTimeExpense.bill_rate
                    _ParamList.Add("total")

                    objTimeExpense.total_with_tax = (objTimeExpense.total + objTimeExpense.tax1 * objTimeExpense.total) + (objTimeExpense.tax2 * objTimeExpense.total)
                    _ParamList.Add("total_with_tax")
                End If

                ' Slip code(For Type Expense Account_Code_ID) / EmployeeRole and Role_Id
                If isaTime = False Then
                    If Me.ddExpenseType.SelectedValue = "" Then
                        If blnUpdate Then
                            objTimeExpense.account_code_id = emptyGuid
                            _ParamList.Add("account_code_id")

                            'display Slip Code 
                            objTimeExpense.clc_slip_code = Nothing
                            _ParamList.Add("clc_slip_code")
                        End If
                        blnCheckCompleted = True
                    Else
                        objTimeExpense.account_code_id = System.Guid.Parse(Me.ddExpenseType.SelectedValue)
                        _ParamList.Add("account_code_id")

                        'display Slip Code 
                        objTimeExpense.clc_slip_code = Me.ddExpenseType.SelectedItem.Text
                        _ParamList.Add("clc_slip_code")
                    End If
                Else
                    If Me.ddRole.SelectedValue = "" Then
                        If blnUpdate Then
                            objTimeExpense.employee_role = Nothing
                            _ParamList.Add("employee_role")

                            objTimeExpense.role_id = emptyGuid
                            _ParamList.Add("role_id")
                        End If
                    Else
                        Guid.TryParse(Me.ddRole.SelectedValue, objTimeExpense.role_id)
                        _ParamList.Add("role_id")

                        'display employee role
                        objTimeExpense.employee_role = Me.ddRole.SelectedItem.Text
                        _ParamList.Add("employee_role")
                    End If
                End If


                ' Mark up ?
                If chkApplymarkup.Checked Then
                    objTimeExpense.flag_markup = 1
                    _ParamList.Add("flag_markup")
                Else
                    objTimeExpense.flag_markup = 0
                    _ParamList.Add("flag_markup")
                End If

                'Reimbursement ?
                If chkClientNR.Checked AndAlso optExpense.Checked Then
                    objTimeExpense.flag_reimbursable = 1
                    _ParamList.Add("flag_reimbursable")
                Else
                    objTimeExpense.flag_reimbursable = 0
                    _ParamList.Add("flag_reimbursable")
                End If

                'EMPLOYE REIMBURSEMENT ?
                If chkER.Checked Then
                    objTimeExpense.flag_employee_reimbursable = 1
                    _ParamList.Add("flag_employee_reimbursable")
                Else
                    objTimeExpense.flag_employee_reimbursable = 0
                    _ParamList.Add("flag_employee_reimbursable")
                End If

                'EMPLOYE PAID OUT ?
                If chkEPO.Checked Then
                    objTimeExpense.flag_employee_paid_out = 1
                    _ParamList.Add("flag_employee_paid_out")
                Else
                    objTimeExpense.flag_employee_paid_out = 0
                    _ParamList.Add("flag_employee_paid_out")
                End If


                'Cost Rate
                If Not String.IsNullOrEmpty(hiddeniscostratechanged.Value) AndAlso hiddeniscostratechanged.Value = 1 AndAlso Not String.IsNullOrEmpty(hiddeniscostrate.Value) Then
                    objTimeExpense.cost_rate = Double.Parse(hiddeniscostrate.Value)
                    _ParamList.Add("cost_rate")
                Else


                    If isaTime = False AndAlso Not objTimeExpense.account_code_id = System.Guid.Empty Then
                        Dim _ExecuteScalar = gf_ExecuteQueryScalar("SELECT isnull(cost_rate,0) as cost_rate From account_code WHERE account_code_id = '" & objTimeExpense.account_code_id.ToString() & "'", Session("cnGlobal"))
                        If Not _ExecuteScalar Is Nothing AndAlso Not _ExecuteScalar.ToString() = "0" AndAlso IsNumeric(_ExecuteScalar.ToString()) Then
                            Decimal.TryParse(_ExecuteScalar.ToString(), objTimeExpense.cost_rate)
                        Else
                            objTimeExpense.cost_rate = objTimeExpense.bill_rate
                        End If
                        _ParamList.Add("cost_rate")
                    Else
                        objTimeExpense.cost_rate = gf_ExecuteQueryScalar("SELECT isnull(Cost_rate,0) FROM User_Hr WHERE User_ID='" & Me.HiddenEmpName.Value.Replace("'", "''") & "'", Session("cnGlobal"))
                        _ParamList.Add("cost_rate")
                    End If

                End If


                ' Clac total 
                objTimeExpense.clc_total = objTimeExpense.total

                _ParamList.Add("clc_total")
                If isaTime Then
                    objTimeExpense.clc_time_hours = objTimeExpense.hours

                    _ParamList.Add("clc_time_hours")

                    objTimeExpense.clc_time_total = objTimeExpense.total

                    _ParamList.Add("clc_time_total")
                Else
                    objTimeExpense.clc_exp_total = objTimeExpense.total

                    _ParamList.Add("clc_exp_total")
                End If

                If Session("IMAGE_PATH") Is Nothing Then
                    Session("IMAGE_PATH") = "../AO_Images/"
                End If

                If objTimeExpense.total = 0 Then
                    blnCheckCompleted = True
                End If

                'Task info 
                If Me.Hiddenusertaskfortask.Value.Trim() = "1" AndAlso Not String.IsNullOrEmpty(Me.Hiddentask.Value.Trim) AndAlso Not String.IsNullOrEmpty(txttask.Text) Then
                    objTimeExpense.task_id = New Guid(Me.Hiddentask.Value.Trim())
                    _ParamList.Add("task_id")

                    'load the task name 
                    objTimeExpense.clc_display_taskname = Me.txttask.Text
                    _ParamList.Add("clc_display_taskname")
                Else
                    If blnUpdate Then
                        objTimeExpense.task_id = emptyGuid
                        _ParamList.Add("task_id")

                        'display task name
                        objTimeExpense.clc_display_taskname = Nothing
                        _ParamList.Add("clc_display_taskname")
                    End If
                End If
                txttask.Text = _timeexpenseObj.clc_display_taskname

                '--------------------------------------------------------------------
                If blnUpdate Then
                    objTimeExpense.modify_date = Date.Now
                    _ParamList.Add("modify_date")
                Else

                    objTimeExpense.create_date = Date.Now
                    _ParamList.Add("create_date")

                    objTimeExpense.modify_date = Date.Now
                    _ParamList.Add("modify_date")
                End If

                'get all information from project info 

                If Not TimeAndExpense.gf_setProjectInfo(Me.HiddenProjectName.Value, objTimeExpense, _ParamList) Then
                    blnCheckCompleted = True
                End If

                'Insert and update . Complete / InComplete 
                If blnCheckCompleted Then

                    objTimeExpense.completion_image = "../AO_Images/slip_incomplete.png"
                    _ParamList.Add("completion_image")
                    imgSlipstatus.ImageUrl = "../AO_Images/slip_incomplete.png"
                    lblTEStatus.Text = "Incomplete"
                Else

                    objTimeExpense.completion_image = "../AO_Images/slip_complete.png"

                    _ParamList.Add("completion_image")
                    imgSlipstatus.ImageUrl = "../AO_Images/slip_complete.png"
                    lblTEStatus.Text = "Complete"

                    If ddChargeStatus.SelectedValue = -1 Then

                        objTimeExpense.completion_image = "../AO_Images/slip_hold.png"
                        _ParamList.Add("completion_image")
                        imgSlipstatus.ImageUrl = "../AO_Images/slip_hold.png"
                        lblTEStatus.Text = "Hold"
                    ElseIf ddChargeStatus.SelectedValue = 0 Then
                        objTimeExpense.completion_image = "../AO_Images/slip_nocharge.png"
                        _ParamList.Add("completion_image")
                        imgSlipstatus.ImageUrl = "../AO_Images/slip_nocharge.png"
                        lblTEStatus.Text = "No Charge"
                    End If
                End If


                Try
                    If Not isaTime AndAlso floadreceipt.HasFile() AndAlso Not String.IsNullOrEmpty(Me.HiddenEmpName.Value) Then
                        ' Load the Document 

                        gf_CreateRecipt(objTimeExpense, lnkrcpt, floadreceipt, filenamechanged, _ParamList, blnUpdate)
                    ElseIf blnUpdate AndAlso Not isaTime Then
                        If objTimeExpense.flag_receipt = 1 AndAlso String.IsNullOrEmpty(Me.hdnreceiptName.Value) Then

                            lf_DeleteRecipt(objTimeExpense.project_id.ToString(), lnkrcpt.Text, blnUpdate)
                            objTimeExpense.flag_receipt = 0
                            _ParamList.Add("flag_receipt")

                            objTimeExpense.clc_display_receipt_attached = Nothing
                            _ParamList.Add("clc_display_receipt_attached")
                        End If
                    ElseIf blnUpdate AndAlso isaTime Then
                        objTimeExpense.flag_receipt = 0
                        _ParamList.Add("flag_receipt")

                        objTimeExpense.clc_display_receipt_attached = Nothing
                        _ParamList.Add("clc_display_receipt_attached")
                    End If
                Catch ex As Exception
                    Throw
                End Try

                objTimeExpense.ParamList = _ParamList
                objTimeExpense.total = Math.Round(objTimeExpense.total, 3)
                objTimeExpense.total_with_tax = Math.Round(objTimeExpense.total_with_tax, 3)
                objTimeExpense.hours = Math.Round(objTimeExpense.hours, 2)
                objTimeExpense.bill_rate = Math.Round(objTimeExpense.bill_rate, 3)
                objTimeExpense.cost_rate = Math.Round(objTimeExpense.cost_rate, 3)
                '---------------------------------------------------------------------------------------------Total time_Expense complete ------------------------------
            End If

            Dim intIsApproved = If(Not setApproved OrElse Not objTimeExpense.completion_image = "../AO_Images/slip_complete.png", 0, 1)
            Dim intIsNoCharge = If(Not setApproved OrElse Not objTimeExpense.completion_image = "../AO_Images/slip_nocharge.png", 0, 1)

            If (intIsApproved Or intIsNoCharge) AndAlso Not ddChargeStatus.SelectedValue = "-1" Then
                objTimeExpense.charge_status_id = CInt(Me.ddChargeStatus.SelectedValue)
                If chkrequireApproval.Checked AndAlso objTimeExpense.charge_status_id <> "-1" Then
                    objTimeExpense.flag_approved = 1
                    objTimeExpense.completion_image = "../AO_Images/slip_approved.png"
                    setapproveby()
                End If
                objTimeExpense.approved_by_id = New Guid(Session("gs_user_id").ToString())
                objTimeExpense.approved_date = DateTime.Now

                If Not _ParamList.Contains("completion_image") Then
                    _ParamList.Add("completion_image")
                End If
                If Not _ParamList.Contains("time_expense_id") Then
                    _ParamList.Add("time_expense_id")
                End If
                If Not _ParamList.Contains("approved_by_id") Then
                    _ParamList.Add("approved_by_id")
                End If
                If Not _ParamList.Contains("approved_date") Then
                    _ParamList.Add("approved_date")
                End If
                If Not _ParamList.Contains("charge_status_id") Then
                    _ParamList.Add("charge_status_id")
                End If
                If Not _ParamList.Contains("flag_approved") Then
                    _ParamList.Add("flag_approved")
                End If

                Me.hdnBufferState.Value = "0"
            End If

            ' Now start the insert of updatd.
            Dim oTempState As BoState = objTimeExpense.State
            objTimeExpense.CreateUpdateTimeExpense(blnUpdate, False)

            If objTimeExpense.slip_type_id = 2 Then
                _istime = False
            End If

            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & If(Not oTempState = BoState.[New], " Slip Updated Successfully.", " Slip Saved Successfully.") & "','MID'); </script>")

            If blnShowApproval AndAlso objTimeExpense.completion_image.Contains("slip_complete.png") AndAlso Not objTimeExpense.charge_status_id = -1 Then
                pnlApprovedcontrols.Visible = True
                pnlApprovedcontrols.Enabled = True
            End If
            Me.Hiddenstate.Value = "SAVED"
            Me.datastate.Value = "NEW"
            Label1.Focus()

            'Reload grid to set the state of the row that was saved.
            fp_FillTEGrid("ALL")
            Dim UserTESetting As TimeAndExpense.UserTESetting
            'set session variable 
            If Not Session("UserTEPref") Is Nothing Then
                UserTESetting = CType(Session("UserTEPref"), TimeAndExpense.UserTESetting)

                UserTESetting.time_expense_slip_type = If(objTimeExpense.slip_type_id = 1, "Time", "EXPENSE")
                Session("UserTEPref") = UserTESetting

            End If

        Catch ex As Exception
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Error Message", "<script language=Javascript> alert('The slip could not be saved.'); </script>")
        Finally
            ' New page view
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "TEDetail", _timeexpenseObj.time_expense_id.ToString())
        End Try


    End Sub

#End Region

    Public Shared Sub lf_DeleteRecipt(project_id As String, receiptName As String, _IsUpdate As Boolean)
        Try

            If String.IsNullOrEmpty(receiptName) Or String.IsNullOrEmpty(project_id) Then
                Exit Sub
            End If
            receiptName = Path.GetFileName(receiptName)
            If String.IsNullOrEmpty(receiptName) Then
                Exit Sub
            End If
            Dim _ProjectFolderPath As String = TimeLockRegLic.ff_LocalPath(Document.gf_GetProjectDocPath(project_id))

            Dim _IsReceiptFolder As Boolean

            _IsReceiptFolder = Directory.Exists(_ProjectFolderPath + "/Expense_Receipts")
            If _IsReceiptFolder = False Then
                Directory.CreateDirectory(_ProjectFolderPath + "/Expense_Receipts")
            End If


            If IO.File.Exists(_ProjectFolderPath + "/Expense_Receipts/" + receiptName) Then
                IO.File.Delete(_ProjectFolderPath + "/Expense_Receipts/" + receiptName)

            End If


        Catch ex As Exception

        End Try


    End Sub

    Public Shared Sub gf_CreateRecipt(obj As Time_Expense, lnkrcpt As LinkButton, floadreceipt As FileUpload, ByRef filenamechanged As HiddenField, ByRef ParamFieldList As ArrayList, _IsUpdate As Boolean)
        Try

            lf_DeleteRecipt(obj.project_id.ToString(), lnkrcpt.Text, _IsUpdate)

            Dim DocMainPath As String = TimeLockRegLic.ff_LocalPath(Document.get_DocumentPath(obj.project_id.ToString(), 0))


            Dim _IsTEFolder As Boolean

            _IsTEFolder = Directory.Exists(DocMainPath + "/Expense_Receipts")
            If _IsTEFolder = False Then
                Directory.CreateDirectory(DocMainPath + "/Expense_Receipts")
            End If

            If Not String.IsNullOrEmpty(DocMainPath) Then

                If floadreceipt.HasFile() Then
                    Dim uploadName As String = Path.GetFileName(floadreceipt.FileName)
                    If String.IsNullOrEmpty(uploadName) Then
                        Exit Sub
                    End If
                    Dim FileName_TEDoc As String = uploadName
                    Dim strExtention As String = FileName_TEDoc.Substring(FileName_TEDoc.LastIndexOf(".") + 1)

                    DocMainPath = TimeLockRegLic.ff_LocalPath(DocMainPath.Replace("/", "\"))
                    Dim _count As Integer = 1
                    While File.Exists(DocMainPath & "/Expense_Receipts/" & FileName_TEDoc)
                        FileName_TEDoc = Path.GetFileNameWithoutExtension(uploadName) & _count.ToString() & "." & strExtention
                        filenamechanged.Value = "An Expense Receipt file with the same name already exists for this Project at:" + DocMainPath + "\Expense_Receipts.  The new Expense Receipt file  has been renamed to:[" + FileName_TEDoc + "]"
                        _count = _count + 1
                    End While
                    floadreceipt.SaveAs(DocMainPath & "/Expense_Receipts/" & FileName_TEDoc)
                    obj.flag_receipt = 1
                    ParamFieldList.Add("flag_receipt")
                    obj.clc_display_receipt_attached = FileName_TEDoc
                    ParamFieldList.Add("clc_display_receipt_attached")
                Else
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Throw

        End Try


    End Sub


    Private Sub cmdNextDayGrid_Click(sender As Object, e As ImageClickEventArgs) Handles cmdNextDayGrid.Click

        Try
            'Increase the date by 1 day
            Session("gridDate") = DateAdd(DateInterval.Day, 1, CDate(Session("gridDate")))
            'Reload grid
            fp_FillTEGrid("ALL")

            txtGridDate.Text = CDate(Session("gridDate")).DayOfWeek.ToString.Substring(0, 3) & ", " & CDate(Session("gridDate")).Day & " " & CDate(Session("gridDate")).ToString("MMM") & ", " & CDate(Session("gridDate")).Year
            If Not _timeexpenseObj Is Nothing Then
                If Not _timeexpenseObj.State = BoState.[New] Then
                    fp_InitilizeControl()
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub


End Class
