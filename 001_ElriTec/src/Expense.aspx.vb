Imports System
Imports System.Data
Imports System.Collections
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Class Expense
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ls_SQL is the query buffer for fp_FillELGrid, which resets it to "SELECT" and rebuilds it on
    ''' every call, so nothing in it survives from one grid load to the next.
    ''' </summary>
    Dim dt As DataTable = Nothing, dr As DataRow = Nothing, ls_SQL As String = ""
    Dim data_set As New DataSet
    ''' <summary>
    ''' Running sum of the Total column, added to in gridEL_RowDataBound; as a page instance field
    ''' it starts at zero on each request and grows across every data row bound during that request.
    ''' </summary>
    Dim _Total As Double


    ''' <summary>
    ''' Session("ID") must match the current SessionID; on a mismatch the timeout message is written
    ''' and Response.End stops the request, so none of the setup below runs for an expired session.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' fp_SaveExpenseLog builds completion_image paths from this session value, so it is set on
        ' every load and again in Page_PreRender.
        Session("IMAGE_PATH") = "../AO_Images/"

        ' First-load order matters: StartOfWeek goes into ViewState first because
        ' fp_FillEmployeeDD calls cmdMe_Click, which reaches fp_GetWeekStartDate, and that reads
        ' ViewState("StartOfWeek") to find the week's first day.
        If Not IsPostBack Then
            ViewState("StartOfWeek") = fp_getStartOfWeek()
            fp_FillEmployeeDD()
            fp_SetExpenseLogWeek(False, True)
            lf_InitializeControls(True)

        ElseIf Request.Form(postEventSourceID) IsNot Nothing Then
            ' On a postback whose posted event source is "RunReport" (in any letter case), the
            ' report is built here; all other postbacks are left to the control event handlers.
            If Request.Form(postEventSourceID).ToUpper = "RUNREPORT" Then
                RunReport()
            End If
        End If
        ' These three steps run on every request, first load and postback alike, unlike the
        ' page-view logging below, which runs only on the first load.
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        hdnFlavour.Value = TimeLockRegLic.gs_ProdFlavorFullName
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "Expense", "")
        End If
        ' Cleared on each load and again at the start of fp_SaveExpenseLog, so it only reflects a
        ' receipt handled by gf_CreateRecipt in the current request.
        filenamechanged.Value = String.Empty
    End Sub

#Region "Functions"

    ''' <summary>
    ''' Builds one expense slip from the header controls and saves it. Each property assigned is
    ''' named in l_Array, which becomes ParamList before CreateUpdateTimeExpense. A missing or
    ''' invalid field sets lblnHasError but never stops the save; it only picks the incomplete image
    ''' for a new slip.
    ''' </summary>
    Public Sub fp_SaveExpenseLog() Handles btnNew.Click
        Try
            ' hdnBufferState is set to 0 here, in ddEmployee_SelectedIndexChanged and in
            ' txtTEWeek_TextChanged.
            hdnBufferState.Value = "0"
            Dim l_TE As New Time_Expense, l_Array As New ArrayList, lblnHasError As Boolean, l_Action As BoState
            Dim l_DT As DataTable, l_Msg As String
            filenamechanged.Value = String.Empty
            ' A blank user id, the blank dropdown entry, or text that is not a GUID ends the save
            ' silently, with no message shown. A successful TryParse also writes the id into
            ' l_TE.user_id.
            If Not String.IsNullOrEmpty(gridTE_HiddenuserID.Value) Then
                If gridTE_HiddenuserID.Value = Guid.Empty.ToString() OrElse Guid.TryParse(gridTE_HiddenuserID.Value, l_TE.user_id) = False Then
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            ' For an existing slip Hidden_TEID must hold a GUID; if it does not, Guid.Parse throws
            ' and the outer catch shows the "could not be saved" message.
            l_TE.time_expense_id = If(HiddenTE_UpdateType.Value = "NEW", Guid.NewGuid(), Guid.Parse(Hidden_TEID.Value))
            l_Array.Add("time_expense_id")

            ' Only new slips get created_by_id from the session user and charge_status_id 1; an
            ' existing slip keeps its stored values for both.
            If HiddenTE_UpdateType.Value = "NEW" Then
                l_TE.State = BoState.New
                Guid.TryParse(Session("gs_user_id").ToString, l_TE.created_by_id)
                l_Array.Add("created_by_id")
                l_TE.charge_status_id = 1
                l_Array.Add("charge_status_id")
            Else
                l_TE.State = BoState.Old
            End If

            ' For an existing slip the stored row is copied onto l_TE before any header value is
            ' applied. Later checks on rate_type_id, account_code_id and flag_receipt therefore
            ' see the values read from that row, not defaults.
            If l_TE.State = BoState.Old Then
                l_DT = Time_Expense.gf_GetTimeExpenseDetail(l_TE.time_expense_id)
                If l_DT IsNot Nothing AndAlso l_DT.Rows.Count > 0 Then TypeHelper.gf_FillObjectProperties(l_TE, l_DT(0))
            End If
            Guid.TryParse(Session("gs_user_id").ToString, l_TE.modified_by_id)
            l_Array.Add("modified_by_id")

            l_TE.ol_client_id = 1
            l_Array.Add("ol_client_id")

            ' user_id is parsed again after the stored row was loaded, so the employee posted from
            ' the form overrides the user_id that row supplied.
            Guid.TryParse(gridTE_HiddenuserID.Value, l_TE.user_id)
            l_Array.Add("user_id")
            l_TE.clc_display_user_name = ddEmployee.SelectedItem.Text
            l_Array.Add("clc_display_user_name")

            ' A phase posted from the form is parsed and its display name copied. hdnOldPhaseID
            ' holds the phase that lf_InitializeControls loaded, and it is passed along as
            ' old_phase_id. With no phase, an existing slip has its phase written as Guid.Empty
            ' with an empty name; a new slip leaves both out of l_Array.
            If Not String.IsNullOrEmpty(gridTE_HiddenPhaseHeader.Value) AndAlso gridTE_HiddenPhaseHeader.Value.Trim <> "" Then
                l_TE.phase_id = Guid.Parse(gridTE_HiddenPhaseHeader.Value)
                l_Array.Add("phase_id")
                l_TE.clc_display_phasename = txtPhaseHeader.Text
                l_Array.Add("clc_display_phasename")
                If hdnOldPhaseID.Value <> "" Then
                    l_TE.old_phase_id = Guid.Parse(hdnOldPhaseID.Value)
                End If
            Else
                lblnHasError = True
                If l_TE.State = BoState.Old Then
                    l_TE.phase_id = Guid.Empty : l_Array.Add("phase_id") : l_TE.clc_display_phasename = Nothing : l_Array.Add("clc_display_phasename")
                End If
            End If
            ' Header text is converted from the user's date format. An empty box falls back to the
            ' date part of Session("ClientDate").
            If Not String.IsNullOrEmpty(txtSlipDateheader.Text) Then
                l_TE.slip_date = AOCulture.gf_ConvertToSystemDate(txtSlipDateheader.Text)
            Else
                l_TE.slip_date = Session("ClientDate").Date
            End If
            l_Array.Add("slip_date")
            ' Type 2 is the expense slip; the grid and week summary queries select only
            ' Slip_Type_Id=2 rows.
            l_TE.slip_type_id = 2
            l_Array.Add("slip_type_id")

            ' The quantity is stored in the hours column; the grid reads it back as "Hours AS
            ' [Qty]". Text that is empty or not numeric leaves hours unset and out of l_Array.
            If txtQtyHeader.Text = "" OrElse IsNumeric(txtQtyHeader.Text) = False Then
                lblnHasError = True
            Else
                l_TE.hours = CDbl(txtQtyHeader.Text)
                l_Array.Add("hours")
            End If

            ' A rate type of 2 (only possible when read from a stored slip) is kept; any other
            ' value is forced to 1.
            If l_TE.rate_type_id <> 2 Then
                l_TE.rate_type_id = 1
                l_Array.Add("rate_type_id")
            End If

            l_TE.description = txtDescriptionHeader.Text : l_Array.Add("description")

            ' Both reimbursable flags are always written, as 1 or 0, so an unchecked box clears a
            ' value that was stored before.
            If chkNRIHeader.Checked = True Then
                l_TE.flag_reimbursable = 1
                l_Array.Add("flag_reimbursable")
            Else
                l_TE.flag_reimbursable = 0
                l_Array.Add("flag_reimbursable")
            End If
            If chkERHeader.Checked = True Then
                l_TE.flag_employee_reimbursable = 1
                l_Array.Add("flag_employee_reimbursable")
            Else
                l_TE.flag_employee_reimbursable = 0
                l_Array.Add("flag_employee_reimbursable")
            End If

            ' The job code follows the same rule as the phase: it is required for a complete slip,
            ' and an existing slip has it blanked when it is missing.
            If Not String.IsNullOrEmpty(gridTE_HiddenJobCodeHeader.Value) AndAlso gridTE_HiddenJobCodeHeader.Value.Trim <> "" Then
                l_TE.job_code_id = Guid.Parse(gridTE_HiddenJobCodeHeader.Value)
                l_Array.Add("job_code_id")
                l_TE.clc_display_jobcodename = txtJobCodeHeader.Text
                l_Array.Add("clc_display_jobcodename")
            Else
                lblnHasError = True
                If l_TE.State = BoState.Old Then l_TE.job_code_id = Guid.Empty : l_Array.Add("job_code_id") : l_TE.clc_display_jobcodename = Nothing : l_Array.Add("clc_display_jobcodename")
            End If

            l_TE.create_date = Date.Now : l_Array.Add("create_date")
            l_TE.modify_date = Date.Now : l_Array.Add("modify_date")
            ' The Cost textbox feeds bill_rate; the grid shows cost_rate under the Cost heading.
            If txtCostHeader.Text = "" OrElse IsNumeric(txtCostHeader.Text) = False Then
                lblnHasError = True
            Else
                l_TE.bill_rate = CDbl(txtCostHeader.Text)
                l_Array.Add("bill_rate")
            End If
            ' cost_rate comes from hndBrate when that parses. A parsed 0 copies bill_rate, so
            ' hndBrate "0" with cost "12.5" gives 12.5. When hndBrate does not parse, a new slip
            ' takes the Cost text. An existing slip does not list cost_rate, although the failed
            ' TryParse has already set it to 0 on the object.
            If Double.TryParse(hndBrate.Value, l_TE.cost_rate) Then
                If l_TE.cost_rate = 0.0 Then l_TE.cost_rate = l_TE.bill_rate
                l_Array.Add("cost_rate")
            ElseIf l_TE.State = BoState.New Then
                Double.TryParse(txtCostHeader.Text, l_TE.cost_rate)
                l_Array.Add("cost_rate")
            End If
            ' The markup lookup runs only when the posted expense type differs from the current
            ' account_code_id; the TryParse inside the condition also assigns the new id. A
            ' mark_up of "0" gives flag_markup 0 and any other value gives 1. A Nothing result
            ' leaves the flag unchanged.
            If gridEL_HiddenExpenseTypeHeader.Value.Trim <> "" Then
                If l_TE.account_code_id.ToString <> gridEL_HiddenExpenseTypeHeader.Value AndAlso Guid.TryParse(gridEL_HiddenExpenseTypeHeader.Value, l_TE.account_code_id) = True Then
                    l_Msg = gf_ExecuteQueryScalar("SELECT isnull( mark_up,0) as mark_up FROM account_code WHERE account_code_id ='" & l_TE.account_code_id.ToString() & "'", Session("cnGlobal"))
                    If l_Msg IsNot Nothing Then l_TE.flag_markup = If(l_Msg.ToString = "0", 0, 1) : l_Array.Add("flag_markup")
                End If

                ' Parsed again whether or not the lookup ran. Text that is not a GUID throws here
                ' and ends in the outer catch.
                l_TE.account_code_id = Guid.Parse(gridEL_HiddenExpenseTypeHeader.Value)
                l_Array.Add("account_code_id")
            Else
                lblnHasError = True
            End If
            ' The hidden project value, the slip and l_Array are passed together; a False return
            ' only marks the slip incomplete.
            If TimeAndExpense.gf_setProjectInfo(gridTE_HiddenProjectHeader.Value, l_TE, l_Array) = False Then
                lblnHasError = True
            End If

            ' Tax is applied before SetTotals and the job-code rate step. The total read at 193
            ' and 195 is the value l_TE holds after these calls.
            TEDetail.ApplyTax(l_TE)
            l_Array.Add("tax_method") : l_Array.Add("tax1") : l_Array.Add("tax2") : l_Array.Add("flag_tax1") : l_Array.Add("flag_tax2")

            TEDetail.SetTotals(l_TE)
            l_Array.Add("total") : l_Array.Add("total_with_tax")
            Time1.gf_SetJobCodeRate(l_TE, l_Array, False, True, False)


            ' Expense slips carry no time, so the time display columns are written as 0 and
            ' clc_exp_total copies total.
            l_TE.clc_slip_code = txtExpenseTypeHeader.Text : l_Array.Add("clc_slip_code")
            l_TE.clc_time_hours = 0 : l_Array.Add("clc_time_hours")
            l_TE.clc_time_total = 0 : l_Array.Add("clc_time_total")
            l_TE.clc_exp_total = l_TE.total : l_Array.Add("clc_exp_total")

            ' A zero or negative total marks the slip incomplete, but it is still saved.
            If l_TE.total <= 0 Then
                lblnHasError = True
            End If

            ' Only new slips get a completion image; an existing slip keeps its stored image even
            ' when its errors change.
            If HiddenTE_UpdateType.Value = "NEW" Then
                If lblnHasError = True Then
                    l_TE.completion_image = Session("IMAGE_PATH") & "slip_incomplete.png"
                    l_Array.Add("completion_image")
                Else
                    l_TE.completion_image = Session("IMAGE_PATH") & "slip_complete.png"
                    l_Array.Add("completion_image")
                End If
            End If

            l_TE.ParamList = l_Array
            l_TE.modify_date = Date.Now
            ' State is captured before CreateUpdateTimeExpense so the confirmation text chooses
            ' between "Saved" and "Updated" from the slip's state at the time of the save.
            l_Action = l_TE.State

            ' If the slip has a stored receipt and the receipt name field is now empty, the stored
            ' file is deleted and the flag and name are cleared. If a new file is uploaded over an
            ' existing receipt, the old file is deleted first. The last argument is False for a
            ' new slip and True otherwise.
            If l_TE.flag_receipt = 1 AndAlso String.IsNullOrEmpty(hdnreceiptName.Value) Then
                'delete the existing receipt
                TEDetail.lf_DeleteRecipt(l_TE.project_id.ToString(), l_TE.clc_display_receipt_attached, If(l_TE.State = BoState.New, False, True))
                l_TE.flag_receipt = 0 : l_Array.Add("flag_receipt")
                l_TE.clc_display_receipt_attached = Nothing : l_Array.Add("clc_display_receipt_attached")
            ElseIf l_TE.flag_receipt = 1 AndAlso Not String.IsNullOrEmpty(hdnreceiptName.Value) AndAlso floadreceipt.HasFile Then
                'delete the old attachment
                TEDetail.lf_DeleteRecipt(l_TE.project_id.ToString(), l_TE.clc_display_receipt_attached, If(l_TE.State = BoState.New, False, True))
            End If
            ' Any uploaded file is attached. gf_CreateRecipt also receives lnkrcpt,
            ' filenamechanged and l_Array.
            If floadreceipt.HasFile Then
                TEDetail.gf_CreateRecipt(l_TE, lnkrcpt, floadreceipt, filenamechanged, l_Array, False)
            End If

            ' A new slip has create_date set again just before saving. The first argument to
            ' CreateUpdateTimeExpense is False for an insert and True for an update.
            If HiddenTE_UpdateType.Value = "NEW" Then
                l_TE.create_date = Now
                l_TE.CreateUpdateTimeExpense(False, False)
            Else
                l_TE.CreateUpdateTimeExpense(True, False)
            End If

            ' After saving, the week summary is recalculated and the header is reset without
            ' prefill. The grid is reloaded for the saved slip's own date, so that day's slips are
            ' shown.
            fp_SetWeekDayHeadings()
            fp_FillWeekSummary()

            lf_InitializeControls(False)

            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & If(l_Action = BoState.New, "Expense Slip Saved Successfully.", "Expense Slip Updated Successfully.") & "','MID'); </script>")
            fp_FillELGrid(l_TE.slip_date)
        Catch ex As Exception
            ' Every failure in the save path, including a Guid.Parse exception, ends here with
            ' only the generic message shown.
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Expense Slip could not be saved.','MID'); </script>")
        End Try
    End Sub

    ''' <summary>
    ''' Resets the header for entering a new slip. With loadpreviourecord True and the user's
    ''' flag_prefilledTE preference on, it copies the slip date, project, phase, job code and flags
    ''' from the employee's last expense slip. With the preference on and loadpreviourecord False,
    ''' it exits after the id reset, so the earlier project and phase stay and only the Finally
    ''' fields are cleared.
    ''' </summary>
    Private Sub lf_InitializeControls(Optional loadpreviourecord As Boolean = False)
        Try
            gridTE_HiddenuserID.Value = ddEmployee.SelectedValue
            HiddenTE_UpdateType.Value = "NEW"
            Hidden_TEID.Value = ""
            Hidden_modified_by_id.Value = ""
            Dim lastSlip As Time_Expense = Nothing
            ' gf_GetUserPrefSetting is called again at each use (up to three times in one call),
            ' not cached.
            If loadpreviourecord AndAlso TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).flag_prefilledTE = True Then
                lastSlip = Time_Expense.gf_GetUserLastTESlip(Guid.Parse(ddEmployee.SelectedValue), 2)
                If lastSlip IsNot Nothing Then
                    txtSlipDateheader.Text = AOCulture.gf_ApplyDateFormat(lastSlip.slip_date.ToString)
                End If

            ElseIf TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).flag_prefilledTE = True Then
                Exit Sub
            End If

            ' With no previous slip every hidden header id is blank. hdnOldPhaseID copies the
            ' phase so a later save can report the phase it started from.
            gridTE_HiddenPhaseHeader.Value = If(lastSlip IsNot Nothing, lastSlip.phase_id.ToString, "")
            hdnOldPhaseID.Value = gridTE_HiddenPhaseHeader.Value
            gridTE_HiddenProjectHeader.Value = If(lastSlip IsNot Nothing, lastSlip.project_id.ToString, "")
            gridTE_HiddenJobCodeHeader.Value = If(lastSlip IsNot Nothing, lastSlip.job_code_id.ToString, "")
            Hidden_Tax1.Value = 0
            Hidden_Tax2.Value = 0

            txtJobCodeHeader.Text = If(lastSlip IsNot Nothing, lastSlip.clc_display_jobcodename, "")
            txtPhaseHeader.Text = If(lastSlip IsNot Nothing, lastSlip.clc_display_phasename, "")
            If lastSlip IsNot Nothing Then
                ' The user's display format replaces the [Project_name] and [Project_Number]
                ' tokens. If only colons remain, the project name is used instead: the format
                ' "[Project_Number]:[Project_name]" with both values Nothing reduces to ":", which
                ' falls back to the name.
                Dim value As String = Time_Expense.gf_GetProjectDisplayListFormat(TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).time_project_vl_format_Code)
                If value.Length > 0 Then
                    value = value.Replace("[Project_name]", lastSlip.clc_project_name)
                    value = value.Replace("[Project_Number]", lastSlip.clc_project_number)
                    If value.ToString.Replace(":", "").Length > 0 Then
                        txtProjectHeader.Text = value
                    Else
                        txtProjectHeader.Text = If(lastSlip IsNot Nothing, lastSlip.clc_project_name, "")
                    End If
                Else
                    txtProjectHeader.Text = lastSlip.clc_project_name
                End If
            Else
                txtProjectHeader.Text = ""
            End If

            ' The integer result of If is converted to Boolean, so 1 checks the box and 0 clears
            ' it.
            chkNRIHeader.Checked = If(lastSlip IsNot Nothing AndAlso lastSlip.flag_reimbursable = 1, 1, 0)
            chkERHeader.Checked = If(lastSlip IsNot Nothing AndAlso lastSlip.flag_employee_reimbursable = 1, 1, 0)

            gridTE_HiddenuserID.Value = ddEmployee.SelectedValue
        Catch ex As Exception
        Finally
            ' Runs on every path, including the early Exit Sub and any exception, so the expense
            ' type, description, quantity and cost are always emptied.
            txtExpenseTypeHeader.Text = "" : gridEL_HiddenExpenseTypeHeader.Value = ""
            txtDescriptionHeader.Text = "" : txtQtyHeader.Text = ""
            txtCostHeader.Text = ""
        End Try
    End Sub


    ''' <summary>
    ''' Binds the employees returned for the current user. Without all three of view_all,
    ''' view_hours_all and edit_all, the first employee is selected. With all three, a blank entry
    ''' is inserted at index 0, and selecting it removes the employee filter from the grid and
    ''' summary queries.
    ''' </summary>
    Private Sub fp_FillEmployeeDD()
        Try
            Dim dt As New DataTable
            dt = TEDetail.gf_GetTEEmployees(Session("gs_user_id").ToString)
            ddEmployee.DataSource = dt
            ddEmployee.DataTextField = "User_Logon"
            ddEmployee.DataValueField = "User_ID"
            ddEmployee.DataBind()
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False OrElse _
               Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False OrElse _
               Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_all") = False Then
                ddEmployee.SelectedIndex = -1
                ddEmployee.SelectedIndex = 0
            Else
                ddEmployee.SelectedIndex = -1
                ddEmployee.Items.Insert(0, New ListItem("", Guid.Empty.ToString))
            End If
            Dim hassession As Boolean = False
            If Session("TEselectedEmpID") IsNot Nothing Then hassession = True
            ' When an employee was remembered in Session("TEselectedEmpID"), cmdMe_Click selects
            ' that employee instead of the logged-in user.
            cmdMe_Click(Nothing, Nothing, hassession)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' When pIsCurrentWeek is False, the week moves 7 days forward or back from
    ''' ViewState("ELWeek"). When it is True, the anchor is Session("TEWeekBegin") if that parses as
    ''' a date, otherwise the client's date. The anchor is then moved back to the first day of its
    ''' week.
    ''' </summary>
    Private Sub fp_SetExpenseLogWeek(ByRef pAddWeek As Boolean, ByRef pIsCurrentWeek As Boolean)
        Dim ldt_Date, ldt_Date1 As System.DateTime
        Try
            If pIsCurrentWeek = False Then
                If pAddWeek = True Then
                    ldt_Date = DateAdd(DateInterval.Day, 7, CType(Me.ViewState("ELWeek"), Date))
                Else
                    ldt_Date = DateAdd(DateInterval.Day, -7, CType(Me.ViewState("ELWeek"), Date))
                End If
            Else
                If Session("TEWeekBegin") IsNot Nothing AndAlso Date.TryParse(Session("TEWeekBegin").ToString, ldt_Date) Then
                Else
                    ldt_Date = Session("ClientDate").Date
                End If
            End If

            ldt_Date1 = fp_GetWeekStartDate(ldt_Date, Me.ViewState("StartOfWeek"))

            ' Week text takes the form of an abbreviated day name, abbreviated month, day number
            ' and year. It is stored in Session("TEWeekBegin") and parsed back by Date.TryParse on
            ' the next current-week call.
            txtTEWeek.Text = ldt_Date1.DayOfWeek.ToString.Substring(0, 3) & ", " & ldt_Date1.ToString("MMM") & " " & ldt_Date1.Day & ", " & ldt_Date1.Year
            Session("TEWeekBegin") = txtTEWeek.Text
            fp_SetWeekDayHeadings()
            fp_FillWeekSummary()
            ' Reloads the grid for the day currently held in HiddenContextDayDate, or for the
            ' whole week.
            cmdOneDay_Click(Nothing, Nothing)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When pDayContext is left at its default, the grid covers ViewState("ELWeek") through the 7
    ''' days after it (end excluded). Otherwise it covers only the given day.
    ''' </summary>
    Private Sub fp_FillELGrid(Optional ByRef pDayContext As Date = Nothing)
        Dim dt As DataTable
        Dim lblnEmptyRow As Boolean
        Try
            Dim l_SQLCmd As SqlClient.SqlCommand
            Dim l_SQLDA As SqlClient.SqlDataAdapter

            ls_SQL = "SELECT  "
            ls_SQL += "time_expense.time_expense_id as time_expense_id,time_expense.modified_by_id,time_expense.phase_id,time_expense.project_id,time_expense.job_code_id,account_code_id,"
            ls_SQL += "CONVERT(VARCHAR(10),Slip_Date,101) AS Slip_Date,Initials AS EmpName,p.project_number as clc_project_number,p.project_name as  clc_project_name,pp.phase_name as clc_display_phasename  , pjc.job_code_name  as  job_code_name ,'Expense' as  slip_type_id ,clc_slip_code AS [Expense Type],Description, isnull(flag_reimbursable,0)  AS [NRI],isnull(flag_employee_reimbursable,0) AS [ER], Hours AS [Qty],cost_rate AS [Cost],Time_Expense.bill_rate,total,"
            ls_SQL += "REPLACE(REPLACE (Completion_Image,'media:///','../AO_Images/'),'IMAGE_PATH','../AO_Images/') AS Completion_Image,tax1,tax2,  "
            ls_SQL += " isnull(flag_receipt,0) as flag_receipt,clc_display_receipt_attached ,"
            ls_SQL += "  Time_Expense.user_id,User_Table.initials "
            ls_SQL += " From Time_Expense  left JOIN User_Table ON Time_Expense.user_id = User_Table.user_id   left join project_phase pp on time_expense.phase_id=pp.project_phase_id    left join project_job_code pjc on time_expense.job_code_id=pjc.project_job_code_id    left join project_task pt on time_expense.task_id=pt.project_task_id   left JOIN project p on p.project_id=time_expense.project_id WHERE  Slip_Type_Id=2 "

            ' The employee filter is added only when a real employee is selected; the @EmpID
            ' parameter is always added, even when the query does not use it.
            If Not ddEmployee.SelectedValue = Guid.Empty.ToString Then ls_SQL += " And Time_Expense.user_id=@EmpID  "

            Dim l_Date As Date
            ' If ViewState("ELWeek") is missing or does not parse, l_Date stays at the default
            ' date, and the week range starts there.
            Date.TryParse(ViewState("ELWeek"), l_Date)
            l_SQLCmd = CType(Session("cnGlobal"), SqlClient.SqlConnection).CreateCommand
            l_SQLCmd.Parameters.Add(New SqlClient.SqlParameter("@sDate", SqlDbType.DateTime)).Value = l_Date
            l_SQLCmd.Parameters.Add(New SqlClient.SqlParameter("@eDate", SqlDbType.DateTime)).Value = l_Date.AddDays(7)
            l_SQLCmd.Parameters.AddWithValue("@EmpID", ddEmployee.SelectedValue)

            If pDayContext = Nothing Then
                ls_SQL += " And Slip_Date  >= @sDate AND Slip_Date < @eDate "
            Else
                ' In single-day mode slip_date is cut to its date part (via CONVERT style 107) and
                ' compared with the text from gf_GetMeDate.
                ls_SQL += " AND Convert(DateTime, Convert(varchar(50), slip_date, 107))= '" & gf_GetMeDate(pDayContext) & "' "
            End If
            ls_SQL += " and  Slip_type_id=2 "

            ' Users without view_all see only their own slips, whatever employee the dropdown
            ' shows.
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False Then
                ls_SQL += " AND Time_Expense.user_id =@UserID "
                l_SQLCmd.Parameters.AddWithValue("@UserID", Session("gs_user_id").ToString)
            End If

            ls_SQL += "ORDER BY Slip_Date,Time_Expense.create_date DESC;"
            l_SQLCmd.CommandText = ls_SQL
            l_SQLDA = New SqlClient.SqlDataAdapter(l_SQLCmd)
            dt = New DataTable
            l_SQLDA.Fill(dt)

            ' With no rows, a placeholder row (NRI and ER set to 0) is inserted so the GridView
            ' binds one row and renders its columns; that row is hidden right after binding.
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                Dim dr As DataRow
                dr = dt.NewRow
                dr("NRI") = 0
                dr("ER") = 0
                dt.Rows.InsertAt(dr, 0)
                lblnEmptyRow = True
            End If
            gridEL.DataSource = dt
            gridEL.DataBind()

            If lblnEmptyRow Then
                gridEL.Rows(0).Visible = False
            End If

            Try
                lbl_EmpNameAndWeekDay.Text = ddEmployee.SelectedItem.Text
            Catch ex As Exception
            Finally
            End Try

            ' HiddenContextDayDate has the form "date*DivName". An empty value, the whole-week
            ' marker, or a value without "Div" puts today's date in the slip date box; otherwise
            ' the date part before "*" is used.
            If HiddenContextDayDate.Value = "" OrElse _
               HiddenContextDayDate.Value.Contains("#12:00:00 AM#") = True OrElse _
               HiddenContextDayDate.Value.Contains("Div") = False Then
                txtSlipDateheader.Text = AOCulture.gf_ApplyDateFormat(Today)
            Else
                txtSlipDateheader.Text = AOCulture.gf_ApplyDateFormat(Date.Parse(Split(HiddenContextDayDate.Value, "*")(0)))
            End If
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Session("slipsid") = "'1'" : Exit Sub
            End If

            If dt.Rows.Count > 0 Then
                ' The loaded rows are keyed by time_expense_id. A non-empty slipsNavigationID then
                ' replaces slipsid and clears TeFilerBY.
                Time_Expense.gf_SetSessionSlipsID(Me, dt, "time_expense_id", False, Nothing, Nothing)
                If Not String.IsNullOrEmpty(Session("slipsNavigationID").ToString) Then
                    Session("slipsid") = Session("slipsNavigationID")
                    Session("TeFilerBY") = Nothing
                End If
            End If
        Catch ex As Exception
        Finally
            ' Runs even after an exception. The footer total is a DataTable Compute sum over
            ' whatever rows were loaded, including the placeholder row.
            If dt IsNot Nothing Then txttotalexpense.Text = AOCulture.gf_ApplyCurrencyFormat(dt.Compute("sum(Total)", String.Empty).ToString())
            If dt Is Nothing Then txttotalexpense.Text = "0.00"
            dt.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' DatePart("w") gives the date's position (1 to 7) in a week that begins on pStartOfWeek, and
    ''' position minus one days are subtracted. With a Monday start, a Wednesday is position 3, so 2
    ''' days back gives the Monday. A result of zero or less is rolled into the previous month by
    ''' DateSerial. The method also stores ELWeek and the week start of ClientDate
    ''' (StartOfWeekToday).
    ''' </summary>
    Private Function fp_GetWeekStartDate(ByVal pDate As Date, Optional ByVal pStartOfWeek As Microsoft.VisualBasic.FirstDayOfWeek = Microsoft.VisualBasic.FirstDayOfWeek.Sunday) As System.DateTime
        Try
            fp_GetWeekStartDate = DateSerial(Year(pDate), Month(pDate), (Day(pDate) - DatePart("w", pDate, pStartOfWeek) + 1))
            Me.ViewState("ELWeek") = fp_GetWeekStartDate
            Me.ViewState("StartOfWeekToday") = DateSerial(Year(CDate(Session("ClientDate"))), Month(CDate(Session("ClientDate"))), (Day(CDate(Session("ClientDate"))) - DatePart("w", Session("ClientDate"), pStartOfWeek) + 1))
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Fills the seven day labels with ELWeek plus 0 to 6 days. The day names come from each date's
    ''' DayOfWeek, so with a Monday start "Sun_Date" holds a Monday.
    ''' </summary>
    Private Sub fp_SetWeekDayHeadings()
        Dim l_Date2 As Date = Nothing
        Try
            Dim lstr_MyDiv As String = ""
            '----------
            '' Set Date Arrangement in WeekCalendar
            '----------

            Me.Sun_Date.Text = Me.ViewState("ELWeek")
            lblSunday.Text = CDate(Sun_Date.Text).DayOfWeek.ToString()

            Me.Mon_Date.Text = DateAdd(DateInterval.Day, 1, CDate(Me.ViewState("ELWeek")))
            lblMonday.Text = CDate(Mon_Date.Text).DayOfWeek.ToString()

            Me.Tue_Date.Text = DateAdd(DateInterval.Day, 2, CDate(Me.ViewState("ELWeek")))
            lblTuesday.Text = CDate(Tue_Date.Text).DayOfWeek.ToString()

            Me.Wed_Date.Text = DateAdd(DateInterval.Day, 3, CDate(Me.ViewState("ELWeek")))
            lblWednesday.Text = CDate(Wed_Date.Text).DayOfWeek.ToString()

            Me.Thu_Date.Text = DateAdd(DateInterval.Day, 4, CDate(Me.ViewState("ELWeek")))
            lblThursday.Text = CDate(Thu_Date.Text).DayOfWeek.ToString()

            Me.Fri_Date.Text = DateAdd(DateInterval.Day, 5, CDate(Me.ViewState("ELWeek")))
            lblFriday.Text = CDate(Fri_Date.Text).DayOfWeek.ToString()

            Me.Sat_Date.Text = DateAdd(DateInterval.Day, 6, CDate(Me.ViewState("ELWeek")))
            lblSaturday.Text = CDate(Sat_Date.Text).DayOfWeek.ToString()

            Dim ldt_CurrentDate As Date

            ' In the current week today is highlighted. In any other week the day at the same
            ' offset from the week start is used: if today is the third day of its week, the third
            ' day of the shown week is chosen. The match against each label's short-date text then
            ' gives the div name and l_Date2.
            If CDate(Me.ViewState("ELWeek")) <> CDate(Me.ViewState("StartOfWeekToday")) Then
                ldt_CurrentDate = DateAdd(DateInterval.Day, Math.Abs((CDate(Me.ViewState("StartOfWeekToday")) - CDate(Session("ClientDate")).Date).Days), CDate(Me.ViewState("ELWeek")))
            Else
                ldt_CurrentDate = Session("ClientDate").Date

            End If

            If Sun_Date.Text = ldt_CurrentDate.Date.ToShortDateString Then
                lstr_MyDiv = "Sun_Div1"
                Date.TryParse(Sun_Date.Text, l_Date2)
            ElseIf Mon_Date.Text = ldt_CurrentDate.Date.ToShortDateString Then
                lstr_MyDiv = "Mon_Div1"
                Date.TryParse(Mon_Date.Text, l_Date2)
            ElseIf Tue_Date.Text = ldt_CurrentDate.Date.ToShortDateString Then
                lstr_MyDiv = "Tue_Div1"
                Date.TryParse(Tue_Date.Text, l_Date2)
            ElseIf Wed_Date.Text = ldt_CurrentDate.Date.ToShortDateString Then
                lstr_MyDiv = "Wed_Div1"
                Date.TryParse(Wed_Date.Text, l_Date2)
            ElseIf Thu_Date.Text = ldt_CurrentDate.Date.ToShortDateString Then
                lstr_MyDiv = "Thu_Div1"
                Date.TryParse(Thu_Date.Text, l_Date2)
            ElseIf Fri_Date.Text = ldt_CurrentDate.Date.ToShortDateString Then
                lstr_MyDiv = "Fri_Div1"
                Date.TryParse(Fri_Date.Text, l_Date2)
            ElseIf Sat_Date.Text = ldt_CurrentDate.Date.ToShortDateString Then
                lstr_MyDiv = "Sat_Div1"
                Date.TryParse(Sat_Date.Text, l_Date2)
            End If
            '------------------------------------------------
            If String.IsNullOrEmpty(HiddenContextDayDate.Value) OrElse (HiddenContextDayDate.Value.Contains("Div") = False OrElse IsPostBack = False) Then
                HiddenContextDayDate.Value = AOCulture.gf_ApplyDateFormat(l_Date2.ToShortDateString) & "*" & lstr_MyDiv
            End If
            ' Display formatting runs last, after the comparisons above have matched against the
            ' labels' short-date text.
            AOCulture.gf_ApplyFormat(AOCulture.Format.Date, CType(Sun_Date, Control), CType(Mon_Date, Control), CType(Tue_Date, Control), CType(Wed_Date, Control), CType(Thu_Date, Control), CType(Fri_Date, Control), CType(Sat_Date, Control))
        Catch ex As Exception
        End Try
    End Sub

    '---------------------------------------------------------------------------
    '' Calculate Expense in WeekCalendar at Summary level
    '---------------------------------------------------------------------------
    Private Sub fp_FillWeekSummary()
        Dim dt As DataTable
        Dim SQL As String
        Try

            ' Returns one row holding the week total and one CASE-filtered sum per day label. The
            ' INNER JOIN to Project leaves out slips without a project, so these figures can
            ' differ from the grid's LEFT JOIN results.
            SQL = "SELECT SUM(Total) AS Total_Expense,"

            SQL += "SUM(CASE WHEN Convert(datetime, CONVERT(varchar(50),slip_date,107))='" & AOCulture.gf_ConvertToSystemDate(Sun_Date.Text).ToString & "' THEN  Total ELSE 0 END ) AS Sun_Expense,"
            SQL += "SUM(CASE WHEN Convert(datetime, CONVERT(varchar(50),slip_date,107))='" & AOCulture.gf_ConvertToSystemDate(Mon_Date.Text).ToString & "' THEN  Total ELSE 0 END ) AS Mon_Expense,"
            SQL += "SUM(CASE WHEN Convert(datetime, CONVERT(varchar(50),slip_date,107))='" & AOCulture.gf_ConvertToSystemDate(Tue_Date.Text).ToString & "' THEN  Total ELSE 0 END ) AS Tue_Expense,"
            SQL += "SUM(CASE WHEN Convert(datetime, CONVERT(varchar(50),slip_date,107))='" & AOCulture.gf_ConvertToSystemDate(Wed_Date.Text).ToString & "' THEN  Total ELSE 0 END ) AS Wed_Expense,"
            SQL += "SUM(CASE WHEN Convert(datetime, CONVERT(varchar(50),slip_date,107))='" & AOCulture.gf_ConvertToSystemDate(Thu_Date.Text).ToString & "' THEN  Total ELSE 0 END ) AS Thu_Expense,"
            SQL += "SUM(CASE WHEN Convert(datetime, CONVERT(varchar(50),slip_date,107))='" & AOCulture.gf_ConvertToSystemDate(Fri_Date.Text).ToString & "' THEN  Total ELSE 0 END ) AS Fri_Expense,"
            SQL += "SUM(CASE WHEN Convert(datetime, CONVERT(varchar(50),slip_date,107))='" & AOCulture.gf_ConvertToSystemDate(Sat_Date.Text).ToString & "' THEN  Total ELSE 0 END ) AS Sat_Expense "
            SQL += "FROM Time_Expense INNER JOIN Project ON Project.Project_ID=Time_Expense.Project_ID WHERE Slip_Type_Id=2 "
            If Not ddEmployee.SelectedValue = Guid.Empty.ToString Then SQL += "  AND Time_Expense.user_id='" & ddEmployee.SelectedValue.Replace("'", "''") & "'  "

            ' The week range runs from ELWeek up to, but not including, 7 days later, the same
            ' span fp_FillELGrid uses in week mode.
            SQL += "  And Convert(datetime, CONVERT(varchar(50),slip_date,107)) >= '" & Me.ViewState("ELWeek") & "' AND Convert(datetime, CONVERT(varchar(50),slip_date,107)) < '" & DateAdd("d", 7, Me.ViewState("ELWeek")) & "'"


            dt = gf_GetDataTable2(Session("cnGlobal"), SQL)

            If dt IsNot Nothing Then
                ' A sum that is DBNull (no matching rows) or zero shows "-"; any other sum is
                ' shown in the user's currency format inside the link markup.
                Me.Exp_Ent_Total.Text = If(dt.Rows(0)("Total_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Total_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Total_Expense")) & "</Font> </a>", "-"), "-")
                Me.Exp_Ent_SUN.Text = If(dt.Rows(0)("Sun_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Sun_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Sun_Expense")) & "</Font> </a>", "-"), "-")
                Me.Exp_Ent_MON.Text = If(dt.Rows(0)("Mon_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Mon_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Mon_Expense")) & "</Font> </a>", "-"), "-")
                Me.Exp_Ent_TUE.Text = If(dt.Rows(0)("Tue_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Tue_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Tue_Expense")) & "</Font> </a>", "-"), "-")
                Me.Exp_Ent_Wed.Text = If(dt.Rows(0)("Wed_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Wed_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Wed_Expense")) & "</Font> </a>", "-"), "-")
                Me.Exp_Ent_THU.Text = If(dt.Rows(0)("Thu_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Thu_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Thu_Expense")) & "</Font> </a>", "-"), "-")
                Me.Exp_Ent_FRI.Text = If(dt.Rows(0)("Fri_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Fri_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Fri_Expense")) & "</Font> </a>", "-"), "-")
                Me.Exp_Ent_SAT.Text = If(dt.Rows(0)("Sat_Expense") IsNot System.DBNull.Value, IIf(dt.Rows(0)("Sat_Expense") <> 0, "<a href'> <Font Color='Black'>" & AOCulture.gf_ApplyCurrencyFormat(dt.Rows(0)("Sat_Expense")) & "</Font> </a>", "-"), "-")
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Header cells get a "Sort by &lt;heading&gt;" tooltip. Each data row adds its Total to _Total
    ''' (DBNull counts as 0), copies its id into the slipid hidden field, and hides the attachment
    ''' icon unless flag_receipt is "1".
    ''' </summary>
    Private Sub gridEL_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridEL.RowDataBound
        Dim i As Integer
        Dim l_Row As DataRowView
        If e.Row.RowType = DataControlRowType.Header Then
            For i = 0 To gridEL.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & gridEL.Columns(i).HeaderText
            Next
        End If
        Try
            If e.Row.RowType = DataControlRowType.DataRow Then
                l_Row = e.Row.DataItem
                _Total += If(l_Row("Total") IsNot DBNull.Value, l_Row("Total"), 0)
                CType(e.Row.FindControl("slipid"), HiddenField).Value = l_Row("time_expense_id").ToString
                If l_Row("flag_receipt").ToString <> "1" Then e.Row.FindControl("imgHasAtchmnt").Visible = False
            End If
        Catch ex As Exception
            'Do nothing
        End Try
    End Sub
#End Region
#Region "Events"

    ''' <summary>
    ''' Changing the employee resets to the week stored in TEWeekBegin and remembers the choice in
    ''' the session, so fp_FillEmployeeDD restores it on the next first load. The header is then
    ''' prefilled for that employee.
    ''' </summary>
    Private Sub ddEmployee_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddEmployee.SelectedIndexChanged
        hdnBufferState.Value = 0
        fp_SetExpenseLogWeek(False, True)
        gridTE_HiddenuserID.Value = ddEmployee.SelectedValue
        Session("TEselectedEmpID") = ddEmployee.SelectedValue
        lf_InitializeControls(True)
    End Sub

    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles MyBase.PreRender
        Try
            Session("IMAGE_PATH") = "../AO_Images/"
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After the delete, the week summary and the grid are refreshed for the selected day, or for
    ''' the whole week when the marker is set, and the header is reset without prefill.
    ''' </summary>
    Private Sub fp_DeleteTE(ByRef pTEID As Guid)
        Try
            Time_Expense.DeleteTE(pTEID)
            fp_SetWeekDayHeadings()
            fp_FillWeekSummary()
            If Not String.IsNullOrEmpty(HiddenContextDayDate.Value) AndAlso HiddenContextDayDate.Value.Contains("#12:00:00 AM#") = False Then
                fp_FillELGrid(AOCulture.gf_ConvertToSystemDate(Split(HiddenContextDayDate.Value, "*")(0)))
            Else
                fp_FillELGrid()
            End If
            lf_InitializeControls(False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The delete command needs a GUID CommandArgument; any other value throws and is ignored by
    ''' the catch. The download command reads the slip's receipt fields and acts on the first row
    ''' whose receipt path is not empty.
    ''' </summary>
    Private Sub gridEL_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridEL.RowCommand
        Dim l_Str As String
        Try
            If e.CommandName = "fp_DeleteTE" Then
                l_Str = e.CommandArgument
                fp_DeleteTE(Guid.Parse(l_Str))
            ElseIf e.CommandName = "fp_DownloadReciptTE" Then
                Dim l_SlipID As Guid
                If Guid.TryParse(CStr(e.CommandArgument), l_SlipID) = False Then Exit Sub
                Dim dtSlip As DataTable = TypeHelper.gf_GetDataTable("SELECT project_id, isnull(flag_receipt,0) as flag_receipt,clc_display_receipt_attached from time_expense where time_expense_id='" & l_SlipID.ToString & "'")
                Dim lstr_FullPath As String
                For Each drSlip In dtSlip.Rows
                    lstr_FullPath = TEDetail.gf_GetReciptPath(drSlip("clc_display_receipt_attached").ToString(), drSlip("project_id").ToString())
                    If Not String.IsNullOrEmpty(lstr_FullPath) Then
                        ' In HOST mode the file is sent through the Response. Otherwise a startup
                        ' script passes the JavaScript-encoded path to fp_LaunchDoc.
                        If Session("Mode") = "HOST" Then
                            Document.gf_DownloadFile(Response, lstr_FullPath)
                        Else
                            ClientScript.RegisterStartupScript(Me.Page.GetType(), "OpenDoc", "<script>fp_LaunchDoc('" & HttpUtility.JavaScriptStringEncode(lstr_FullPath) & "');</script>")
                        End If
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdOneDay_Click(sender As Object, e As System.EventArgs) Handles cmdOneDay.Click
        Dim lDte As Date
        Try
            ' HiddenContextDayDate must contain "*". If it does not, indexing part (1) throws
            ' after the grid has already been filled, and the heading is left unchanged.
            If Split(HiddenContextDayDate.Value, "*")(0) IsNot Nothing AndAlso Split(HiddenContextDayDate.Value, "*")(0).Trim <> "#12:00:00 AM#".Trim Then
                lDte = AOCulture.gf_ConvertToSystemDate(Split(HiddenContextDayDate.Value, "*")(0))
                fp_FillELGrid(lDte)
                fp_ColorCodeWeeKDays(Split(HiddenContextDayDate.Value, "*")(1))
            Else
                fp_FillELGrid()
                fp_ColorCodeWeeKDays(Split(HiddenContextDayDate.Value, "*")(1))
            End If

        Catch ex As Exception
            'Do nothing
        End Try
    End Sub

    Private Sub fp_ColorCodeWeeKDays(ByRef pWeekDivSelected As String)
        Dim lDte As Date
        Try
            ' Trimming the last character turns a name such as "Mon_Div1" into "MON_DIV", so the
            ' total column is skipped. An empty div name makes Substring throw, and the catch
            ' leaves the heading as it was.
            If Split(HiddenContextDayDate.Value, "*").Length > 0 And pWeekDivSelected.ToUpper.Substring(0, pWeekDivSelected.Length - 1) <> "TOTAL_DIV" Then
                If Split(HiddenContextDayDate.Value, "*")(0) = "#12:00:00 AM#" Then
                    lbl_EmpNameAndWeekDay.Text = If(ddEmployee.SelectedValue = Guid.Empty.ToString(), "All", ddEmployee.SelectedItem.Text)
                Else
                    lDte = AOCulture.gf_ConvertToSystemDate(Split(HiddenContextDayDate.Value, "*")(0))
                    ' Set Heading
                    lbl_EmpNameAndWeekDay.Text = If(ddEmployee.SelectedValue = Guid.Empty.ToString(), "All", ddEmployee.SelectedItem.Text) & " - " & _
                                                 lDte.DayOfWeek().ToString() & ", " & _
                                                 lDte.ToString("MMMM") & " " & _
                                                 lDte.Day & "," & _
                                                 lDte.Year
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' fp_SetExpenseLogWeek already reloads the grid using the old selection. setSeletctedDate then
    ''' moves the selection to the same day column in the new week, and the second cmdOneDay_Click
    ''' loads that day.
    ''' </summary>
    Protected Sub cmdNextWeek_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdNextWeek.Click
        fp_SetExpenseLogWeek(True, False)
        setSeletctedDate()
        cmdOneDay_Click(Nothing, Nothing)

    End Sub

    Protected Sub cmdThisWeek_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdThisWeek.Click
        ' Setting TEWeekBegin to the client's date makes the current-week branch anchor on today
        ' rather than on the week last viewed.
        Session("TEWeekBegin") = Session("ClientDate").Date
        fp_SetExpenseLogWeek(False, True)
        setSeletctedDate()

        cmdOneDay_Click(Nothing, Nothing)
    End Sub

    Protected Sub cmdPreviousWeek_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdPreviousWeek.Click
        fp_SetExpenseLogWeek(False, False)
        setSeletctedDate()
        cmdOneDay_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The typed text is parsed with DateTime.Parse; text that does not parse throws, and the catch
    ''' leaves the page unchanged. Here TEWeekBegin is stored as a Date, while fp_SetExpenseLogWeek
    ''' stores text; the reader calls ToString and TryParse, which accepts either.
    ''' </summary>
    Protected Sub txtTEWeek_TextChanged(sender As Object, e As EventArgs) Handles txtTEWeek.TextChanged
        Dim ldt_date As DateTime, ldtDate1 As DateTime
        Try
            hdnBufferState.Value = 0
            ldt_date = DateTime.Parse(txtTEWeek.Text)

            ldtDate1 = fp_GetWeekStartDate(ldt_date, Me.ViewState("StartOfWeek"))

            txtTEWeek.Text = ldtDate1.DayOfWeek.ToString.Substring(0, 3) & ", " & ldtDate1.Day & " " & ldtDate1.ToString("MMM") & ", " & ldtDate1.Year

            Session("TEWeekBegin") = Date.Parse(txtTEWeek.Text)
            fp_SetWeekDayHeadings()
            fp_FillWeekSummary()
            fp_FillELGrid()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the logged-in user, or the remembered employee when hassession is True. If that
    ''' value is not in the list, FindByValue returns Nothing and the catch stops the rest. Only the
    ''' button path (hassession False) writes the selection back to the session.
    ''' </summary>
    Protected Sub cmdMe_Click(sender As Object, e As EventArgs, Optional ByVal hassession As Boolean = False) Handles cmdMe.Click
        Dim l_Str As String
        Try
            l_Str = Session("gs_user_id").ToString

            If hassession = True Then l_Str = Session("TEselectedEmpID").ToString

            ddEmployee.SelectedIndex = -1
            ddEmployee.Items.FindByValue(l_Str).Selected = True
            fp_SetExpenseLogWeek(False, True)
            'Assign to hidden variable
            gridTE_HiddenuserID.Value = l_Str
            lf_InitializeControls(True)
            If hassession = False Then Session("TEselectedEmpID") = ddEmployee.SelectedValue
        Catch ex As Exception
        End Try
    End Sub

    Private Sub setSeletctedDate()
        Dim dayDivSelected As String
        Dim newSelectedDay As String = Nothing

        ' Maps the selected div name to its day label, whose text fp_SetWeekDayHeadings has
        ' already changed for the new week. The same column therefore gives the new date.
        ' TOTAL_DIV gives the whole-week marker, and an unknown name leaves the value unchanged.
        dayDivSelected = Split(HiddenContextDayDate.Value, "*")(1)

        Select Case dayDivSelected.ToUpper.Substring(0, dayDivSelected.Length - 1)
            Case "SUN_DIV"
                newSelectedDay = CType(Sun_Div1.FindControl("Sun_Date"), Label).Text
            Case "MON_DIV"
                newSelectedDay = CType(Mon_Div1.FindControl("Mon_Date"), Label).Text
            Case "TUE_DIV"
                newSelectedDay = CType(Tue_Div1.FindControl("Tue_Date"), Label).Text
            Case "WED_DIV"
                newSelectedDay = CType(Wed_Div1.FindControl("Wed_Date"), Label).Text
            Case "THU_DIV"
                newSelectedDay = CType(Thu_Div1.FindControl("Thu_Date"), Label).Text
            Case "FRI_DIV"
                newSelectedDay = CType(Fri_Div1.FindControl("Fri_Date"), Label).Text
            Case "SAT_DIV"
                newSelectedDay = CType(Sat_Div1.FindControl("Sat_Date"), Label).Text
            Case "TOTAL_DIV"
                newSelectedDay = "#12:00:00 AM#"
        End Select

        If Not String.IsNullOrEmpty(newSelectedDay) Then
            HiddenContextDayDate.Value = newSelectedDay & "*" & dayDivSelected
        End If

    End Sub

    ''' <summary>
    ''' Builds the report's selection formula: an optional employee clause plus an inclusive 7-day
    ''' slip date range. A week starting on day 10 of a month gives Date(y, m, 10) through Date(y,
    ''' m, 16).
    ''' </summary>
    Private Sub RunReport()

        Dim isAW_Report As Integer = 1
        Dim awReportName As String = "Expense Card"
        Dim ParameterNames(0), ParameterValues(0) As String
        Dim l_DTDate As Date, l_FinalFilterStr As String = "", l_ReportSessionName As String = "", l_ComparisonStr As String
        Try

            If Not String.IsNullOrEmpty(ddEmployee.SelectedValue) And Not ddEmployee.SelectedValue = "00000000-0000-0000-0000-000000000000" Then
                l_FinalFilterStr = "{Report_DataTable.USERID}=""" & ddEmployee.SelectedValue & """ AND "

            End If
            l_DTDate = Date.Parse(AOCulture.gf_ConvertToSystemDate(txtTEWeek.Text))
            l_FinalFilterStr &= "({Report_DataTable.SLIPDATE}>=Date(" & l_DTDate.Year & ", " & l_DTDate.Month & ", " & l_DTDate.Day & ")"
            l_DTDate = l_DTDate.AddDays(6)
            l_FinalFilterStr &= " AND {Report_DataTable.SLIPDATE}<=Date(" & l_DTDate.Year & ", " & l_DTDate.Month & ", " & l_DTDate.Day & "))"

            l_ReportSessionName = "ReportDocument_" & awReportName

            ' l_ComparisonStr is set only when an employee is selected; otherwise it is passed to
            ' PrintReport as Nothing.
            If Not String.IsNullOrEmpty(ddEmployee.SelectedValue) And Not ddEmployee.SelectedValue = "00000000-0000-0000-0000-000000000000" Then
                l_ComparisonStr = " te.user_id='" & ddEmployee.SelectedValue.ToString.Replace("'", "''") & "'  AND  "

            End If

            ParameterNames(0) = "selectedUser" : ParameterValues(0) = """" & ddEmployee.SelectedItem.Text & """"
            ' An empty return from PrintReport counts as success, and the popup opens only when a
            ' "ReportDocument_Expense Card" entry exists in the session.
            If report.PrintReport(awReportName, CShort(isAW_Report), l_FinalFilterStr, l_ComparisonStr, ParameterNames, ParameterValues, False, "", "") = String.Empty Then
                'if there are no errors open report in a pop up window
                If Session(l_ReportSessionName) IsNot Nothing Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(l_ReportSessionName) & "','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function fp_getStartOfWeek()

        Dim StartOfWeekSQL As String

        ' Reads the start-of-week day number for the session's client. An empty result, and in VB
        ' a Nothing result too, becomes 1, which is FirstDayOfWeek.Sunday when fp_GetWeekStartDate
        ' uses it.
        StartOfWeekSQL = "SELECT start_of_week_day_number FROM invoice_defaults WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        fp_getStartOfWeek = gf_ExecuteQueryScalar(StartOfWeekSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
        If fp_getStartOfWeek = "" Then
            fp_getStartOfWeek = 1
        End If
    End Function

#End Region
    ''' <summary>
    ''' Needs a project GUID and a receipt name that is a bare file name. A name that
    ''' Path.GetFileName would change, such as one with a folder part, or "." or "..", stops here
    ''' before any path is built.
    ''' </summary>
    Protected Sub lnkrcpt_Click(sender As Object, e As System.EventArgs) Handles lnkrcpt.Click
        Try
            If String.IsNullOrEmpty(gridTE_HiddenProjectHeader.Value) Then Exit Sub
            Dim l_ProjectID As Guid
            If Guid.TryParse(gridTE_HiddenProjectHeader.Value, l_ProjectID) = False Then Exit Sub
            Dim lstr_ReceiptName As String = hdnreceiptName.Value
            If String.IsNullOrEmpty(lstr_ReceiptName) OrElse lstr_ReceiptName = "." OrElse lstr_ReceiptName = ".." OrElse _
               System.IO.Path.GetFileName(lstr_ReceiptName) <> lstr_ReceiptName Then Exit Sub
            Dim lstr_FullPath As String = TEDetail.gf_GetReciptPath(lstr_ReceiptName, gridTE_HiddenProjectHeader.Value)
            If Not String.IsNullOrEmpty(lstr_FullPath) Then
                ClientScript.RegisterStartupScript(Me.Page.GetType(), "OpenDoc", "<script>fp_LaunchDoc('" & HttpUtility.JavaScriptStringEncode(lstr_FullPath) & "');</script>")
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
