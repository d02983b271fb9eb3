Imports Quoting
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports System.Web.Security.AntiXss
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportSource
Imports BQTimeLock2014Net.TimeLockRegLic

Partial Public Class TEDetail
    Inherits System.Web.UI.Page
#Region "Fields..."

#End Region
#Region "Page_Load ..."
    ''' <summary>
    ''' Handles the Load event of the Page control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        hdnAOMode.Value = Session("Mode")
        Try
            'Initializing the security....
            Session("TimeExpenseSec") = Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "sd")
            pnlApprovedcontrols.Visible = False
            Session("TEselectedEmpID") = Nothing
            'Complete page load only in first time access of page
            If Not Page.IsPostBack Then
                Call lf_fillControl()  ' fill the controls on page first time access

                Call lf_SetTimerSettngs()
                Session("_timeExpObj") = New Time_Expense
                Hiddenstate.Value = "NEW"
                datastate.Value = "NEW"
                Call lf_SetTaxCustomLable()
                Dim id As Guid
                If Page.Request.QueryString.Count > 0 Then
                    _slipID = Page.Request.QueryString("SlipID")
                    _slipID = If(Not String.IsNullOrEmpty(_slipID), _slipID.Replace("'", "").Trim(), "")
                    _timeexpenseObj = CType(Session("_timeExpObj"), Time_Expense)
                    If (Not String.IsNullOrEmpty(_slipID)) Then
                        If Guid.TryParse(_slipID, id) Then
                            _slipDetail = Time_Expense.gf_GetTimeExpenseDetail(Guid.Parse(_slipID))
                            If (_slipDetail Is Nothing OrElse _slipDetail.Rows.Count = 0) Then
                                Exit Sub
                            End If
                            _row = _slipDetail.Rows(0)
                            HiddenProjectName.Value = Guid.Empty.ToString
                            Call TypeHelper.gf_FillObjectProperties(_timeexpenseObj, _row)
                            _timeexpenseObj.clc_project_name = _row("Project_Name").ToString()
                            _timeexpenseObj.clc_project_number = _row("project_number").ToString()
                            HiddenProjectName.Value = _timeexpenseObj.project_id.ToString()
                            If String.IsNullOrEmpty(_row("flag_slip_approval").ToString()) OrElse _row("flag_slip_approval").ToString() = "0" Then
                                _timeexpenseObj.clc_project_requires_approval = 0
                            Else
                                _timeexpenseObj.clc_project_requires_approval = 1
                            End If
                            _timeexpenseObj.State = BoState.Old
                            Call fp_InitilizeControl()
                        End If
                    End If
                End If
            End If
            If Page.IsPostBack AndAlso Not IsNothing(Request.Form(postEventSourceID)) Then
                If (Request.Form(postEventSourceID).Trim() = "btnsaveNew") Then
                    Call Save_Click(Nothing, Nothing, True)
                    Hiddenstate.Value = "NEW"
                    datastate.Value = "NEW"
                ElseIf (Request.Form(postEventSourceID).Trim() = "selctrowid") Then
                    Dim rwi As String
                    rwi = rowid.Value
                    If (Not IsNumeric(rwi)) Then
                        rwi = 0
                    End If

                    gridDetails.SelectRow(Convert.ToInt16(rwi))
                ElseIf Request.Form(postEventSourceID).Trim() = "markasbilled" Then
                    Call MarkSlipasBilled()
                End If
            End If
            _timeexpenseObj = CType(Session("_timeExpObj"), Time_Expense)
            Page.MaintainScrollPositionOnPostBack = True
        Catch ex As Exception
            Throw
        Finally

            AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
            JS.RegisterHiddenField("hdnFlavour", TimeLockRegLic.gs_ProdFlavorFullName)

            JS.RegisterHiddenField("hdnMode", gs_ProductMode)
            If (IsNothing(Request.Form(postEventSourceID)) OrElse (Request.Form(postEventSourceID).Trim() <> "selctrowid")) Then
                If _timeexpenseObj IsNot Nothing Then
                    If (_timeexpenseObj.State = BoState.New OrElse Page.Request.QueryString("TENew") IsNot Nothing) Then
                        Session("CslipID") = "'" & _timeexpenseObj.time_expense_id.ToString() & "'"
                        Session("slipsNavigationID") = Nothing
                    Else
                        Session("CslipID") = "'" & _timeexpenseObj.time_expense_id.ToString() & "'"
                    End If
                Else
                    Session("CslipID") = "'" & Guid.Empty.ToString() & "'"
                    Session("slipsNavigationID") = Nothing
                End If
            End If
            hdncurrentID.Value = Session("CslipID")
            If Not Session("slipsNavigationID") Is Nothing Then
                hdnIDcollection.Value = Session("slipsNavigationID")
            Else
                hdnIDcollection.Value = Session("CslipID")
            End If
            hdnIDcollection.Value = hdnIDcollection.Value & ".|" & Time_Expense.TotalSlips.ToString

            If (Not Page.IsPostBack) Then
                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "TEDetail", _timeexpenseObj.time_expense_id.ToString)
            End If
        End Try
    End Sub
#End Region
#Region "lf_fillControl..."
    ''' <summary>
    ''' lfs the fill control.
    ''' </summary>
    Private Sub lf_fillControl(Optional ByVal isBtnSaveNewClicked As Boolean = False)
        Try
            If Not isBtnSaveNewClicked Then
                Call fp_FillEmployeeDD()

                If (TimeLockRegLic.gs_ProdFlavorFullName.ToUpper() = "ENTERPRISE") Then
                    Call fp_SetGridDate()
                    Call fp_FillProjectDD()
                    Call fp_FillTEGrid("ALL")
                    If Session("DVEMP") Is Nothing Then
                        If ddEmployee.Items.FindByValue(Session("gs_user_id").ToString) IsNot Nothing Then
                            ddEmployee.Items.FindByValue(Session("gs_user_id").ToString).Selected = True
                        End If
                    End If
                Else
                    ddEmployee.Items.Clear()
                End If
                Call fp_FillRateTypeDD()
                Call fp_FillChargeTypeDD()
                Call fp_FillRolesDD()
                Call fp_FillddExpenseTypeDD()
                If (Not (Session("gridDate") Is Nothing)) AndAlso IsDate(Session("gridDate")) Then
                    txtGridDate.Text = String.Format("{0:ddd, MMM dd,yyyy}", CDate(Session("gridDate")))
                Else
                    txtGridDate.Text = String.Format("{0:ddd, MMM dd,yyyy}", DateTime.Now)
                    Session("gridDate") = Today
                End If
            Else
                Call fp_ClearControls()
            End If
            ''If TEslip is from grid then in that case we are not getting slip id 
            ''chcek whether we get slipId or not. so we need to assign the last default user selection.
            If Page.Request.QueryString("SlipID") Is Nothing OrElse Page.Request.QueryString("SlipID") = "0" OrElse Page.Request.QueryString("TENew") IsNot Nothing Then
                If TimeAndExpense.gf_GetUserPrefSetting(Me).defaultProject = "PREV" AndAlso TimeAndExpense.gf_GetUserPrefSetting(Me).hasProjectID = False Then
                    TimeAndExpense.gf_GetUserPrefSetting(Me, , True)
                ElseIf Page.Request.QueryString("TENew") IsNot Nothing Then
                    If TimeAndExpense.gf_GetUserPrefSetting(Me).defaultProject = "PREV" Then
                        TimeAndExpense.gf_GetUserPrefSetting(Me, , True)
                    End If
                End If
            End If
            If TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_date <> DateTime.MinValue Then
                txtDate.Text = String.Format("{0:ddd, MMM dd,yyyy}", TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_date)
                If _timeexpenseObj IsNot Nothing Then
                    _timeexpenseObj.slip_date = TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_date
                End If
            Else
                txtDate.Text = String.Empty
            End If
            If TimeAndExpense.gf_GetUserPrefSetting(Me).flagIsCurrentDate AndAlso Session("ClientDate") IsNot Nothing Then
                txtDate.Text = String.Format("{0:ddd, MMM dd,yyyy}", Session("ClientDate"))
                If _timeexpenseObj IsNot Nothing Then
                    _timeexpenseObj.slip_date = Session("ClientDate").Date
                End If
            End If
            Dim empID As Guid = Guid.Empty
            If TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_emp <> Guid.Empty Then
                empID = TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_emp
                Dim isDateSet As Boolean = String.IsNullOrEmpty(txtDate.Text)
                Call ddEmployee_SelectedIndexChanged(Nothing, Nothing)
                ddlteemployee.SelectedIndex = -1
                If ddlteemployee.Items.FindByValue(empID.ToString) IsNot Nothing Then
                    ddlteemployee.Items.FindByValue(empID.ToString).Selected = True
                    txtEmpName.Text = ddlteemployee.SelectedItem.Text
                    HiddenEmpName.Value = ddlteemployee.SelectedValue
                    empID = Guid.Parse(HiddenEmpName.Value.Trim())
                End If
                If (isDateSet) Then
                    txtDate.Text = String.Empty
                End If
            End If
            If TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_proj_id <> Guid.Empty Then
                HiddenProjectName.Value = TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_proj_id.ToString
                Dim obj As DataTable = TypeHelper.gf_GetDataTable("select ISNULL(flag_use_tasks_for_time, 0) as futft,project_name,project_number from project where project_id='" & HiddenProjectName.Value & "'")
                For Each j In obj.Rows
                    Hiddenusertaskfortask.Value = If(j("futft").ToString() = "1", "1", "0")
                    pname.Value = j("project_name")
                    pnumber.Value = j("project_number")
                Next
                Dim projectID As Guid
                If Guid.TryParse(HiddenProjectName.Value, projectID) Then
                    Call lf_setTaxRelatedDetail(projectID)
                    Dim resultRow As DataTable = Project_member.gf_GetMemberDetail(empID, projectID)
                    If resultRow IsNot Nothing AndAlso resultRow.Rows.Count > 0 Then
                        txtRate.Text = AOCulture.gf_ApplyCurrencyFormat(resultRow(0)(0), 3)
                        hdnempRate.Value = resultRow(0)(0)
                        If (resultRow(0)(1) IsNot DBNull.Value) Then
                            If (ddRole.Items.FindByText(resultRow(0)(1).ToString()) IsNot Nothing) Then
                                ddRole.SelectedIndex = -1
                                ddRole.Items.FindByText(resultRow(0)(1).ToString).Selected = True
                            End If
                        ElseIf (resultRow(0)(2) IsNot DBNull.Value) Then
                            ddRole.SelectedIndex = -1
                            If ddRole.Items.FindByValue(resultRow(0)(2).ToString()) IsNot Nothing Then
                                ddRole.Items.FindByValue(resultRow(0)(2).ToString()).Selected = True
                            End If
                        End If
                    End If
                End If
            End If
            If TimeAndExpense.gf_GetUserPrefSetting(Me).time_expense_slip_type.ToUpper() = "EXPENSE" Then
                optExpense.Checked = True
                _istime = False
            Else
                optExpense.Checked = False
                _istime = True
            End If
            Exit Sub
        Catch ex As Exception
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Fill Error Message", "<script language=Javascript> alert('The slip form could not be filled.'); </script>")
        End Try
    End Sub
#End Region

End Class
