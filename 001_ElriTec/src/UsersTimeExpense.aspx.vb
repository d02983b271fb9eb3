Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Globalization.CultureInfo

Imports BQTimeLock2014Net.TimeLockRegLic
Imports BQTimeLock2014Net.TimeLockRegLic.WebRegLicense
Imports System.Data.SqlClient
Imports ElriTec.AOCulture
''' <summary>
''' Code-behind page that lists users in a filtered grid and edits the time and expense settings of
''' the selected user. The selected row's index and user id are kept in session keys, and the group
''' list is kept in ViewState, so the grid and the detail panel stay in step across postbacks.
''' </summary>
Public Class UsersTimeExpense
    Inherits System.Web.UI.Page

#Region "Declarations"
#End Region
#Region "User Form Events"
    ''' <summary>
    ''' On first load, restores the filter controls from session and fills the group list before the
    ''' first grid refresh. On postbacks, dispatches custom client events by their event source
    ''' name.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '== CHECK IF SESSION EXPIRED ==
        If Session("ID") <> Session.SessionID Then
            'ELSE IF SESSION EXPIRED, MAKE THE PAGE REDIRECT
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Exposes the product flavor and mode to client script as hidden fields.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)

        If Not IsPostBack Then
            ' Appending "" turns a missing (Nothing) session entry into "", so each control is
            ' only overwritten when a value was saved for it earlier.
            If Session("gridUser_Filter_txtStartText") & "" <> "" Then txtStart.Text = Session("gridUser_Filter_txtStartText")
            If Session("gridUser_Filter_ddOrAnd") & "" <> "" Then ddOrAnd.SelectedValue = Session("gridUser_Filter_ddOrAnd")
            If Session("gridUser_Filter_txtContains") & "" <> "" Then txtContains.Text = Session("gridUser_Filter_txtContains")
            If Session("gridUser_Filter_chkActive") & "" <> "" Then chkActive.Checked = Session("gridUser_Filter_chkActive")
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            If Session("gridUser_Filter_chkTerminated") & "" <> "" Then chkTerminated.Checked = Session("gridUser_Filter_chkTerminated")
            If Session("gridUser_Filter_ddFGroup") & "" <> "" Then
                ' The Guid.Empty string is the value of the blank first item that
                ' fp_fillGroupDropDown inserts, so a saved empty group filter is not applied.
                If Session("gridUser_Filter_ddFGroup") <> Guid.Empty.ToString Then ddFGroup.SelectedValue = Session("gridUser_Filter_ddFGroup")
            End If
            If Session("gridUser_Filter_chkFilter") & "" <> "" Then chkFilter.Checked = Session("gridUser_Filter_chkFilter")

            ' Must run before fp_Refresh, because gridUser_ItemDataBound binds each row's group
            ' list from ViewState("GroupDataTable"), which this call sets.
            fp_fillGroupDropDown()

            ' Default sort text handed to bindGridUser on every rebind.
            ViewState("OrderBy") = "clc_user_name ASC"

            'to refresh according to the applied filter while the page is loaded
            fp_Refresh()
            fp_CheckForDefaultGroup()

            ' Without AccessPreferences the page is read-only: the new and contact buttons, the
            ' filter panel and the detail panel are hidden.
            If Session("AccessPreferences") = False Then
                btnGoToContact.Visible = False
                btnNew.Visible = False
                divTimeExpensesFilterUsers.Visible = False
                timeExpDetailsUser.Visible = False
            End If
        Else
            ' "ApplyFilter" reruns the filter refresh, and "SELECTROW" selects the row described
            ' in hdnSelRowId.
            If Request.Form(postEventSourceID) = "ApplyFilter" Then chkFilter_CheckedChanged(Nothing, Nothing)
            If Request.Form(postEventSourceID) = "SELECTROW" Then fp_gridRowSelect("Row")
        End If

        If Not IsPostBack Then
            ' The page view is recorded once per initial load, not on postbacks.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Time:UsersTimeExpense", "")
        End If

    End Sub 'form load
    ''' <summary>
    ''' Loads every security group into ViewState so the table survives postbacks and can be reused
    ''' by each grid row. Binds it to the filter list, then inserts a blank item valued Guid.Empty
    ''' at index 0 to mean no group filter.
    ''' </summary>
    Protected Sub fp_fillGroupDropDown()
        Dim ls_Sql As String
        Dim ldt_Temp As DataTable
        ls_Sql = "SELECT [security_group_id], [name] FROM security_group;"
        ViewState("GroupDataTable") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_Sql)
        ldt_Temp = ViewState("GroupDataTable")
        ddFGroup.DataTextField = "name"
        ddFGroup.DataValueField = "security_group_id"
        ddFGroup.DataSource = ViewState("GroupDataTable")
        ddFGroup.DataBind()

        Dim li_NewItemDef As New ListItem("", Guid.Empty.ToString)
        ddFGroup.Items.Insert(0, li_NewItemDef)
    End Sub
    ''' <summary>
    ''' Sets hdnSecChk to True when the count comes back "" or "0" (no group has is_default set),
    ''' and to False otherwise, so client script can react to a missing default group.
    ''' </summary>
    Public Sub fp_CheckForDefaultGroup()
        Dim ls_Sql As String
        Dim ls_DefaultGroupCount As String

        ls_Sql = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"
        ls_DefaultGroupCount = gf_ExecuteQueryScalar(ls_Sql, HttpContext.Current.Session("cnGlobal"))

        If ls_DefaultGroupCount = "" Or ls_DefaultGroupCount = "0" Then 'No default GROUP exists
            hdnSecChk.Value = True
        Else
            hdnSecChk.Value = False
        End If
    End Sub
    ''' <summary>
    ''' Returns False for DBNull, and also when the value cannot be converted to Boolean (the
    ''' exception is caught). Otherwise it returns the value converted to Boolean, e.g. 1 gives True
    ''' and 0 gives False.
    ''' </summary>
    Public Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                Return False
            Else
                Return objParam
            End If
        Catch objException As Exception
            Return False
        End Try
    End Function
    Protected Sub bindGridUser()
        ' Passes every filter control and the current ViewState sort to the shared binder, which
        ' fills the grid.
        pref_User_functions.bindGridUser(gridUser, chkFilter, txtStart, txtContains, ddOrAnd, chkActive, chkOnLeave, chkTerminated, ddFGroup, False, ViewState("OrderBy").ToString)
    End Sub
    Private Sub gridUser_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridUser.DeleteCommand
        ' Only a return value of 1 from the delete helper triggers a rebind; any other value
        ' leaves the grid as it is.
        If pref_User_functions.gridUser_DeleteCommand(e) = 1 Then fp_Refresh()
    End Sub
    ''' <summary>
    ''' Cell indices follow the column layout: cell 0 holds the user id, cell 1 the group id, cell 2
    ''' the group list, cell 3 the license box, cell 9 the contact id and cell 10 the user name.
    ''' </summary>
    Private Sub gridUser_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridUser.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(3).ToolTip = "License"
        End If
        If (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem) _
            Or (e.Item.ItemType = ListItemType.SelectedItem) Then

            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataTextField = "name"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataValueField = "security_group_id"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataSource = ViewState("GroupDataTable")
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataBind()
            ' Preselects the row's group from the id in cell 1. The id must be among the loaded
            ' groups, or the SelectedValue setter throws.
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).SelectedValue = e.Item.Cells(1).Text

            ' In read-only mode, editing controls are disabled and cells 7 and 8 are hidden.
            If HttpContext.Current.Session("AccessPreferences") = False Then
                CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).Enabled = False
                CType(e.Item.Cells(3).FindControl("chkLicensed"), CheckBox).Enabled = False
                e.Item.Cells(7).Visible = False
                e.Item.Cells(8).Visible = False
            End If
            ' Clicking the cells raises client fp_SelRow with the zero-based ItemIndex.
            ' fp_gridRowSelect later reads the row from hdnSelRowId and subtracts 1 from its third
            ' field.
            e.Item.Cells(4).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(5).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            ' Client hooks flag the row as changed. cmdSave_Click only pushes grid edits when
            ' hdngridUserUpdated is true.
            e.Item.Cells(3).Attributes.Add("onclick", "javascript: fpSetRowChangedState(this);")
            CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("onchange", "fpSetRowChangedState(this)")

        End If
    End Sub
    Private Sub gridUser_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridUser.SelectedIndexChanged
        fp_gridRowSelect()
    End Sub
    ''' <summary>
    ''' With "Row" (client SELECTROW postback), reads hdnSelRowId as "^"-separated fields: field 0
    ''' is the user id and field 2 is the grid index plus one. Otherwise it takes the grid's own
    ''' server selection. Both paths store the index and user id in session, then refill the detail
    ''' panel from the selected row.
    ''' </summary>
    Private Sub fp_gridRowSelect(Optional ByVal flag As String = "N")
        Dim arr() As String
        If flag = "Row" Then
            If hdnSelRowId.Value IsNot Nothing Then
                arr = hdnSelRowId.Value.ToString.Split("^")
                Session("gridUser_SelectedUserID") = arr(0)
                ' Example: "abc^x^3" selects grid index 2.
                gridUser.SelectedIndex = Convert.ToInt32(arr(2)) - 1
                Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            End If
        Else
            Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            Session("gridUser_SelectedUserID") = gridUser.SelectedItem.Cells(0).Text
        End If
        fp_fillControls(gridUser.SelectedItem.Cells(0).Text)
    End Sub
    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Dim ls_ValidateMsg As String
        ' hdnUserDetails carries four "^"-separated values. Any non-empty validation message is
        ' shown and nothing is inserted.
        ls_ValidateMsg = pref_User_functions.gf_ValidateUser(hdnUserDetails.Value)
        If ls_ValidateMsg = "" Then
            pref_User_functions.InsertUser(hdnUserDetails.Value.Split("^")(0), hdnUserDetails.Value.Split("^")(1), hdnUserDetails.Value.Split("^")(2), hdnUserDetails.Value.Split("^")(3))
            fp_Refresh()
        Else
            Alert.Show(ls_ValidateMsg)
        End If
    End Sub
#End Region
#Region "Other Events "
    Private Sub chkFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilter.CheckedChanged
        'to refresh the grid when the filter criteria are modified
        fp_Refresh()
    End Sub
    ''' <summary>
    ''' Rebinds the grid, and when rows exist, lets gp_gridUserRefresh act on it before the detail
    ''' panel is filled. fp_fillControls reads gridUser.SelectedItem, so a row must be selected by
    ''' then.
    ''' </summary>
    Protected Sub fp_Refresh()
        bindGridUser()
        If gridUser.Items.Count > 0 Then
            mdlPreference.gp_gridUserRefresh(gridUser)
            fp_fillControls(gridUser.SelectedItem.Cells(0).Text)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Reformats the four money boxes as currency on every render; cmdSave_Click strips this
    ''' formatting before parsing. Also points the contact button at the selected user's contact
    ''' record.
    ''' </summary>
    Private Sub UsersTimeExpense_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim ls_Sql As String

        Call AOCulture.gf_ApplyFormat(Format.Currency, txtDSESalary, txtDPESalary, txtChargeRate, txtCostRate)

        If gridUser.SelectedIndex <> -1 AndAlso gridUser.Items.Count > 0 Then
            ' The contact id comes from cell 9, with apostrophes doubled for the SQL literal.
            ls_Sql = "SELECT COUNT(*) FROM Contact WHERE Contact_ID ='" & gridUser.SelectedItem.Cells(9).Text.Replace("'", "''") & "';"
            ls_Sql = gf_ExecuteQueryScalar(ls_Sql, HttpContext.Current.Session("cnGlobal"))
            ' A result of "" or "0" means no contact row, so the button shows an alert and cancels
            ' navigation.
            If ls_Sql = "" Or ls_Sql = "0" Then
                btnGoToContact.Attributes.Add("onclick", "javascript: alert('Contact Record does not exist for this user.'); return false;")
            Else
                btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the user_hr row of pUserID, joined to user_table, and copies each column into its
    ''' control. A DBNull drop-down or radio value leaves that control as it was. When no row is
    ''' found, txtUserHRID is cleared, which makes cmdSave_Click insert a new row.
    ''' </summary>
    Public Sub fp_fillControls(ByVal pUserID As String)
        Dim ldt_Temp As DataTable
        Dim ls_Sql As String

        ' The name is taken from cell 10 of the selected grid row, not looked up from pUserID.
        lblUserName.Text = gridUser.SelectedItem.Cells(10).Text
        btnGoToContact.ToolTip = "Go to the Contact Record of " & lblUserName.Text

        ls_Sql = "SELECT user_hr.user_hr_id,[time_expense_slip_date_option], [time_expense_slip_proj_option], [time_expense_slip_emp_option], [time_expense_slip_type_option]," & _
                 "[req_hours1], [req_hours2], [req_hours3], [req_hours4], [req_hours5], [req_hours6], [req_hours7]"
        ls_Sql = ls_Sql & ", [dse_salary], [dpe_salary], [bill_rate], [cost_rate], [is_hourly], [overhead_tag], [time_project_vl_format],user_hr.is_te_prefilled"
        ls_Sql = ls_Sql & " FROM [user_hr] LEFT JOIN [user_table] ON user_hr.user_id = user_table.user_id WHERE user_hr.user_id = '" & pUserID.Replace("'", "''") & "';"

        ldt_Temp = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_Sql)
        If Not ldt_Temp Is Nothing AndAlso ldt_Temp.Rows.Count > 0 Then
            txtUserHRID.Value = ldt_Temp.Rows(0).Item("user_hr_id").ToString
            If Not ldt_Temp.Rows(0).Item("time_expense_slip_date_option") Is DBNull.Value Then
                ddDate.SelectedValue = ldt_Temp.Rows(0).Item("time_expense_slip_date_option")
            End If

            If Not ldt_Temp.Rows(0).Item("time_expense_slip_proj_option") Is DBNull.Value Then
                ddProject.SelectedValue = ldt_Temp.Rows(0).Item("time_expense_slip_proj_option")
            End If

            If Not ldt_Temp.Rows(0).Item("time_expense_slip_emp_option") Is DBNull.Value Then
                ddEmployee.SelectedValue = ldt_Temp.Rows(0).Item("time_expense_slip_emp_option")
            End If

            If Not ldt_Temp.Rows(0).Item("time_expense_slip_type_option") Is DBNull.Value Then
                ddType.SelectedValue = ldt_Temp.Rows(0).Item("time_expense_slip_type_option")
            End If

            ' Appending "" turns a DBNull hour value into an empty text box.
            txtSunHours.Text = CStr(ldt_Temp.Rows(0).Item("req_hours1") & "")
            txtMonHours.Text = CStr(ldt_Temp.Rows(0).Item("req_hours2") & "")
            txtTueHours.Text = CStr(ldt_Temp.Rows(0).Item("req_hours3") & "")
            txtWedHours.Text = CStr(ldt_Temp.Rows(0).Item("req_hours4") & "")
            txtThuHours.Text = CStr(ldt_Temp.Rows(0).Item("req_hours5") & "")
            txtFriHours.Text = CStr(ldt_Temp.Rows(0).Item("req_hours6") & "")
            txtSatHours.Text = CStr(ldt_Temp.Rows(0).Item("req_hours7") & "")
            ' Blank boxes count as 0, and Val reads the leading number. Example: Sun "", Mon to
            ' Thu "8", Fri "7.5", Sat "" gives 39.5.
            txtTotalHours.Text = CStr(Val(IIf(txtSunHours.Text.Trim() = "", 0, txtSunHours.Text.Trim())) + Val(IIf(txtMonHours.Text.Trim() = "", 0, txtMonHours.Text.Trim())) + _
                                 Val(IIf(txtTueHours.Text.Trim() = "", 0, txtTueHours.Text.Trim())) + Val(IIf(txtWedHours.Text.Trim() = "", 0, txtWedHours.Text.Trim())) + _
                                 Val(IIf(txtThuHours.Text.Trim() = "", 0, txtThuHours.Text.Trim())) + Val(IIf(txtFriHours.Text.Trim() = "", 0, txtFriHours.Text.Trim())) + _
                                 Val(IIf(txtSatHours.Text.Trim() = "", 0, txtSatHours.Text.Trim())))
            txtDSESalary.Text = CStr(ldt_Temp.Rows(0).Item("dse_salary") & "")
            txtDPESalary.Text = CStr(ldt_Temp.Rows(0).Item("dpe_salary") & "")
            txtChargeRate.Text = CStr(ldt_Temp.Rows(0).Item("bill_rate") & "")
            txtCostRate.Text = CStr(ldt_Temp.Rows(0).Item("cost_rate") & "")
            If Not ldt_Temp.Rows(0).Item("is_hourly") Is DBNull.Value Then
                chkHourly.Checked = ldt_Temp.Rows(0).Item("is_hourly")
            Else
                chkHourly.Checked = False
            End If

            If Not ldt_Temp.Rows(0).Item("is_te_prefilled") Is DBNull.Value Then
                chkprefilledte.Checked = ldt_Temp.Rows(0).Item("is_te_prefilled")
            Else
                chkprefilledte.Checked = False
            End If
            If Not ldt_Temp.Rows(0).Item("overhead_tag") Is DBNull.Value Then
                chkOverhead.Checked = ldt_Temp.Rows(0).Item("overhead_tag")
            Else
                chkOverhead.Checked = False
            End If

            ' Format codes: 1 is name, 2 is number, 3 is number-name and 4 is name-number. DBNull
            ' is shown as name, and any other value leaves the radios unchanged. cmdSave_Click
            ' writes back the same codes.
            If ldt_Temp.Rows(0).Item("time_project_vl_format") Is DBNull.Value Then
                rdName.Checked = True
                rdNameNumber.Checked = False
                rdNumber.Checked = False
                rdNumberName.Checked = False
            ElseIf ldt_Temp.Rows(0).Item("time_project_vl_format") = 1 Then
                rdName.Checked = True
                rdNumber.Checked = False
                rdNumberName.Checked = False
                rdNameNumber.Checked = False
            ElseIf ldt_Temp.Rows(0).Item("time_project_vl_format") = 2 Then
                rdName.Checked = False
                rdNumber.Checked = True
                rdNumberName.Checked = False
                rdNameNumber.Checked = False
            ElseIf ldt_Temp.Rows(0).Item("time_project_vl_format") = 3 Then
                rdName.Checked = False
                rdNumber.Checked = False
                rdNumberName.Checked = True
                rdNameNumber.Checked = False
            ElseIf ldt_Temp.Rows(0).Item("time_project_vl_format") = 4 Then
                rdName.Checked = False
                rdNumber.Checked = False
                rdNumberName.Checked = False
                rdNameNumber.Checked = True
            End If
        Else
            txtUserHRID.Value = ""
        End If
    End Sub
    ''' <summary>
    ''' Saves the selected user's settings: pending grid edits first, then the user_hr row (inserted
    ''' or updated), then the project list format on users. Finally it reloads the panel and shows a
    ''' confirmation. It does nothing when no row is selected.
    ''' </summary>
    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        If gridUser.SelectedItem Is Nothing Then Return
        Session("UserTEPref") = Nothing
        Dim lo_UserHR As user_hr
        Dim lo_User As users
        Dim ls_Sql As String
        '== REMOVING FORMAT ==
        Call AOCulture.gf_RemoveFormat(Format.Currency, txtDSESalary, txtDPESalary, txtChargeRate, txtCostRate)

        ' The hidden value's text ("True"/"False") is converted to Boolean. It is reset after
        ' saving, so grid edits are pushed once.
        If hdngridUserUpdated.Value Then
            'Code for gridUser update
            pref_User_functions.gridUserUpdate(gridUser)
            hdngridUserUpdated.Value = False
        End If

        lo_UserHR = New user_hr
        lo_UserHR.time_expense_slip_date_option = ddDate.SelectedValue
        lo_UserHR.time_expense_slip_proj_option = ddProject.SelectedValue
        lo_UserHR.time_expense_slip_emp_option = ddEmployee.SelectedValue
        lo_UserHR.time_expense_slip_type_option = ddType.SelectedValue

        ' A blank or non-numeric entry is stored as 0, e.g. "abc" becomes 0.
        lo_UserHR.req_hours1 = IIf(IsNumeric(txtSunHours.Text.Trim()), txtSunHours.Text.Trim(), 0)
        lo_UserHR.req_hours2 = IIf(IsNumeric(txtMonHours.Text.Trim()), txtMonHours.Text.Trim(), 0)
        lo_UserHR.req_hours3 = IIf(IsNumeric(txtTueHours.Text.Trim()), txtTueHours.Text.Trim(), 0)
        lo_UserHR.req_hours4 = IIf(IsNumeric(txtWedHours.Text.Trim()), txtWedHours.Text.Trim(), 0)
        lo_UserHR.req_hours5 = IIf(IsNumeric(txtThuHours.Text.Trim()), txtThuHours.Text.Trim(), 0)
        lo_UserHR.req_hours6 = IIf(IsNumeric(txtFriHours.Text.Trim()), txtFriHours.Text.Trim(), 0)
        lo_UserHR.req_hours7 = IIf(IsNumeric(txtSatHours.Text.Trim()), txtSatHours.Text.Trim(), 0)

        txtTotalHours.Text = CStr(Val(IIf(txtSunHours.Text.Trim() = "", 0, txtSunHours.Text.Trim())) + Val(IIf(txtMonHours.Text.Trim() = "", 0, txtMonHours.Text.Trim())) + _
                             Val(IIf(txtTueHours.Text.Trim() = "", 0, txtTueHours.Text.Trim())) + Val(IIf(txtWedHours.Text.Trim() = "", 0, txtWedHours.Text.Trim())) + _
                             Val(IIf(txtThuHours.Text.Trim() = "", 0, txtThuHours.Text.Trim())) + Val(IIf(txtFriHours.Text.Trim() = "", 0, txtFriHours.Text.Trim())) + _
                             Val(IIf(txtSatHours.Text.Trim() = "", 0, txtSatHours.Text.Trim())))
        ' Decimal.TryParse writes 0 when the text cannot be parsed under the current culture, so
        ' unparseable money text is saved as 0.
        With lo_UserHR
            .dse_salary = 0
            .dpe_salary = 0
            .bill_rate = 0
            .cost_rate = 0
        End With

        Decimal.TryParse(txtDSESalary.Text, lo_UserHR.dse_salary)
        Decimal.TryParse(txtDPESalary.Text, lo_UserHR.dpe_salary)
        If txtChargeRate.Text.Trim = String.Empty Then
            lo_UserHR.bill_rate = 0
        Else
            Decimal.TryParse(txtChargeRate.Text, lo_UserHR.bill_rate)
        End If
        If txtCostRate.Text.Trim = String.Empty Then
            lo_UserHR.cost_rate = 0
        Else
            Decimal.TryParse(txtCostRate.Text, lo_UserHR.cost_rate)
        End If

        ' CInt(True) is -1 in Visual Basic, so Math.Abs maps checked to 1 and unchecked to 0.
        lo_UserHR.is_hourly = Math.Abs(CInt(chkHourly.Checked))
        lo_UserHR.is_te_prefilled = Math.Abs(CInt(chkprefilledte.Checked))
        ' For the BASIC flavor, prefilled entry is always saved as off, whatever the checkbox
        ' shows.
        If gs_ProdFlavorFullName.ToUpper = "BASIC" Then
            lo_UserHR.is_te_prefilled = 0
        End If
        lo_UserHR.overhead_tag = Math.Abs(CInt(chkOverhead.Checked))

        ' Checks that the id loaded by fp_fillControls still exists. An empty result inserts a new
        ' row with a fresh id, the grid row's user id (cell 0) and the session client id.
        ' Otherwise it updates the row by the returned id.
        ls_Sql = "SELECT user_hr_id FROM user_hr WHERE user_hr_id = '" & txtUserHRID.Value.Replace("'", "''") & "';"
        ls_Sql = gf_ExecuteQueryScalar(ls_Sql, HttpContext.Current.Session("cnGlobal"))
        If ls_Sql = "" Then
            lo_UserHR.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
            lo_UserHR.ol_client_id = Session("gs_ol_client")
            lo_UserHR.user_hr_id = Guid.NewGuid()
            lo_UserHR.Insert_user_hr()
        Else
            lo_UserHR.Update_user_hr(Guid.Parse(ls_Sql))
        End If

        lo_User = New users
        ' When no radio is checked, time_project_vl_format is left unset on lo_User.
        If rdName.Checked Then
            lo_User.time_project_vl_format = 1
        ElseIf rdNumber.Checked Then
            lo_User.time_project_vl_format = 2
        ElseIf rdNumberName.Checked Then
            lo_User.time_project_vl_format = 3
        ElseIf rdNameNumber.Checked Then
            lo_User.time_project_vl_format = 4
        End If
        ' Guid.Parse throws if cell 0 does not hold a GUID.
        lo_User.Update_users(Guid.Parse(gridUser.SelectedItem.Cells(0).Text))

        ' Reloading from the database shows the stored values and recomputes the total from them.
        fp_fillControls(gridUser.SelectedItem.Cells(0).Text)
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

    End Sub
    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' Reuses the image button's handler; its arguments are not read there. The same
        ' no-selection check then skips the message.
        cmdSave_Click(Nothing, Nothing)
        If gridUser.SelectedItem Is Nothing Then Return
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

End Class
