Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Public Class UsersHR
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        'Check Current Session Variable .ID against the Session Cookie.ID,
        'if the check fails then display the session timeout message & response end. 
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If


        ' Exposes the product flavour and mode to client script as hidden fields. The page's
        ' JavaScript can then read them.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Today's date is always sent in day/month/year form, whatever the user's culture, so
        ' client script can parse it the same way every time.
        hdnCurrentDate.Value = Format(Date.Now, "dd/MM/yyyy")

        ' A client-side row click posts back with the event source "SELECTROW". The selected row
        ' is then read from hdnSelRowId rather than from the grid's own selection.
        If Request.Form(postEventSourceID) = "SELECTROW" Then
            fp_gridRowSelect("Row") 'Execute only for Row Clicked PostBack call
        End If

        ' Runs the same session check again. The row-select handling above may already have run
        ' before this point.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        gp_AddGlobalClientVar(Page)

        ' On first load only, filter settings saved in Session by an earlier visit are put back
        ' into the filter controls, so the grid opens with the same filter.
        If Not IsPostBack Then

            'Filtering mechanism code
            If Session("gridUser_Filter_txtStartText") & "" <> "" Then
                txtStart.Text = Session("gridUser_Filter_txtStartText")
            End If
            If Session("gridUser_Filter_ddOrAnd") & "" <> "" Then
                ddOrAnd.SelectedValue = Session("gridUser_Filter_ddOrAnd")
            End If
            If Session("gridUser_Filter_txtContains") & "" <> "" Then
                txtContains.Text = Session("gridUser_Filter_txtContains")
            End If
            If Session("gridUser_Filter_chkActive") & "" <> "" Then
                chkActive.Checked = Session("gridUser_Filter_chkActive")
            End If
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then
                chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            End If
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then
                chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            End If
            If Session("gridUser_Filter_chkTerminated") & "" <> "" Then
                chkTerminated.Checked = Session("gridUser_Filter_chkTerminated")
            End If
            ' Guid.Empty marks "no group" (it is the value of the blank first item in ddFGroup),
            ' so it is never assigned as a selection.
            If Session("gridUser_Filter_ddFGroup") & "" <> "" Then
                If Session("gridUser_Filter_ddFGroup") <> Guid.Empty.ToString Then
                    ddFGroup.SelectedValue = Session("gridUser_Filter_ddFGroup")
                End If
            End If
            If Session("gridUser_Filter_chkFilter") & "" <> "" Then
                chkFilter.Checked = Session("gridUser_Filter_chkFilter")
            End If

            ' The order matters. The group table must be in ViewState before fp_Refresh binds the
            ' grid, because ItemDataBound fills each row's ddGroup from it. OrderBy must also be
            ' set first, because bindGridUser calls ToString on it and would fail on Nothing.
            fp_fillGroupDropDown()
            ViewState("OrderBy") = "clc_user_name ASC"
            fp_Refresh()
            fp_CheckForDefaultGroup()


            'check if user have access...
            If Session("AccessPreferences") = False Then
                btnGoToContact.Visible = False
                btnNew.Visible = False
                divHRUsers.Visible = False
                cmdShowLogonPanel.Visible = False
                lbLogon.Visible = False
                txtNumber.Enabled = False
                txtSSN.Enabled = False
                txtSDate.Enabled = False
                txtAge.Enabled = False
                ddStatus.Enabled = False
                txtEDate.Style.Add("display", "none")
                lblEDate.Style.Add("display", "none")
                lblBio.Style.Add("display", "none")
                txtBio.Style.Add("display", "none")
                lblComments.Style.Add("display", "none")
                txtComments.Style.Add("display", "none")
            End If

        ElseIf Request.Form(postEventSourceID) = "ApplyFilter" Then
            chkFilter_CheckedChanged(Nothing, Nothing)
        End If

        AOCulture.gf_AddDateFormatInfo(Me)
        ' Date text boxes are cleared of their display format here. UsersHR_PreRender applies the
        ' format again before rendering.
        AOCulture.gf_RemoveFormat(AOCulture.Format.DatFmt, txtSDate, txtEDate, txtBDate)
        If Not IsPostBack Then
            'Save this page view and save menue preferance
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "HR:UsersHR", "")
        End If

    End Sub

    ''' <summary>
    ''' Works out age as whole years: days since the birth date divided by 365.25, rounded down. For
    ''' example, 10,000 days gives 27.38, which becomes 27. If txtBDate is not a valid date,
    ''' d_birth_date keeps Date's default minimum value, and the age counts from that.
    ''' </summary>
    Sub fp_calculateAge()
        Dim d_birth_date As New Date
        If IsDate(txtBDate.Text) Then
            d_birth_date = CDate(txtBDate.Text)
        End If
        txtAge.Text = Math.Floor(DateTime.Today.Subtract(d_birth_date).TotalDays / 365.25).ToString
    End Sub


    ''' <summary>
    ''' One security-group query feeds both dropdowns. The DataTable is kept in ViewState so that
    ''' ItemDataBound can bind every grid row's ddGroup without querying the database again.
    ''' </summary>
    Protected Sub fp_fillGroupDropDown()
        Dim str_SQL, str_Text, str_Value As String
        Dim objDT As DataTable
        Dim objRowSelectListItem As ListItem

        'Bind datatable
        str_SQL = "SELECT [security_group_id], [name] FROM security_group;"
        ViewState("GroupDataTable") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_SQL)
        objDT = ViewState("GroupDataTable")

        'Assign datasource & bind dropdown items
        ddFGroup.DataTextField = "name"
        ddFGroup.DataValueField = "security_group_id"
        ddFGroup.DataSource = ViewState("GroupDataTable")
        ddFGroup.DataBind()

        'Add an empty item at the top of the list
        str_Text = ""
        ' The blank top item of the filter dropdown carries Guid.Empty as its value. Page_Load
        ' treats that value as "no group".
        str_Value = Guid.Empty.ToString
        objRowSelectListItem = New ListItem(str_Text, str_Value)
        ddFGroup.Items.Insert(0, objRowSelectListItem)

        'Assign datasource & bind dropdown items
        ddSecurityGroupPnl.DataTextField = "name"
        ddSecurityGroupPnl.DataValueField = "security_group_id"
        ddSecurityGroupPnl.DataSource = ViewState("GroupDataTable")
        ddSecurityGroupPnl.DataBind()

    End Sub

    ''' <summary>
    ''' Sets hdnSecChk to True when no security group is flagged as default, including when the
    ''' scalar query returns an empty result. Otherwise it sets hdnSecChk to False.
    ''' </summary>
    Sub fp_CheckForDefaultGroup()
        Dim str_SQL As String
        Dim var_temp As String

        'Check whether a default security group exists
        str_SQL = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"
        var_temp = gf_ExecuteQueryScalar(str_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        If var_temp = "" Or var_temp = "0" Then
            hdnSecChk.Value = True
        Else
            hdnSecChk.Value = False
        End If

    End Sub

    'Get the value of a database field, if it is DB null then return False. 
    Function ff_IsNull(ByVal objParam As Object) As Boolean

        Try
            If IsDBNull(objParam) Then
                Return False
            Else
                Return CBool(objParam)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    'Binds the DataGrid gridUser.
    Protected Sub bindGridUser()
        ' Filtering, status checkboxes, group and sort order are all passed to the shared
        ' bindGridUser routine, which builds and binds the grid.
        pref_User_functions.bindGridUser(gridUser, chkFilter, txtStart, txtContains, ddOrAnd, chkActive, chkOnLeave,
                                         chkTerminated, ddFGroup, False, ViewState("OrderBy").ToString)

    End Sub

    Private Sub gridUser_DeleteCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridUser.DeleteCommand
        ' The grid and detail panel are refreshed only when the delete routine returns 1.
        If pref_User_functions.gridUser_DeleteCommand(e) = 1 Then
            fp_Refresh()
        End If
    End Sub

    Private Sub gridUser_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridUser.ItemDataBound

        'add a tooltip to the header cell
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(3).ToolTip = "License"
        End If

        ' Wiring for data rows, including the selected row. Cell 1 holds the user's group id,
        ' which is used as the selected value of that row's ddGroup. Clicks on cells 4 and 5 call
        ' fp_SelRow with the zero-based row index. Changes to the licence cell or the group
        ' dropdown call fpSetRowChangedState on the client.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            'Set datasource for dropdown with security group list
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataTextField = "name"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataValueField = "security_group_id"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataSource = ViewState("GroupDataTable")
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataBind()
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).SelectedValue = e.Item.Cells(1).Text

            ' Users without the preferences access right cannot change the group or licence, and
            ' cells 7 and 8 are hidden in each row.
            If HttpContext.Current.Session.Item("AccessPreferences") = False Then
                CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).Enabled = False
                CType(e.Item.Cells(3).FindControl("chkLicensed"), CheckBox).Enabled = False
                e.Item.Cells(7).Visible = False
                e.Item.Cells(8).Visible = False
            End If

            e.Item.Cells(4).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(5).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(3).Attributes.Add("onclick", "javascript: fpSetRowChangedState(this);")
            CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("onchange", "fpSetRowChangedState(this)")
        End If

    End Sub

    Private Sub gridUser_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridUser.SelectedIndexChanged

        fp_gridRowSelect("N")

    End Sub

    ''' <summary>
    ''' With flag "Row", hdnSelRowId is read as a "^"-delimited value. Part 0 is the user id, and
    ''' part 2 is a 1-based row number. For example, a value with 3 in part 2 selects index 2. Any
    ''' other flag takes the selection from the grid itself. In both cases the chosen index and user
    ''' id are saved in Session.
    ''' </summary>
    Private Sub fp_gridRowSelect(Optional ByVal flag As String = "N")
        If flag = "Row" Then
            If hdnSelRowId.Value IsNot Nothing Then
                Dim lsa_SelRowID() As String = hdnSelRowId.Value.Split("^"c)
                Session("gridUser_SelectedUserID") = lsa_SelRowID(0)
                gridUser.SelectedIndex = Convert.ToInt32(lsa_SelRowID(2)) - 1
                Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            End If
        Else
            Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            Session("gridUser_SelectedUserID") = gridUser.SelectedItem.Cells(0).Text
        End If
        fp_fillControls(gridUser.SelectedItem.Cells(0).Text)

    End Sub

    ''' <summary>
    ''' Fills the detail panel for pUserID. The user name and status come from the selected grid
    ''' row: cell 10 is the name and cell 5 is the status. HR fields come from user_hr, and logon
    ''' fields come from user_table. When no HR row exists, the fields are blanked, so values from
    ''' the previously selected user are not left behind.
    ''' </summary>
    Sub fp_fillControls(ByVal pUserID As String)

        'fill with Header details
        lblUserName.Text = gridUser.SelectedItem.Cells(10).Text
        txtUserNamePnl.Text = gridUser.SelectedItem.Cells(10).Text
        btnGoToContact.ToolTip = "Go to the Contact Record of " & lblUserName.Text

        'fill with HR details
        Dim out_dt_HR As DataTable, str_SQL As String
        str_SQL = "SELECT user_hr_id, [employee_number], [start_date], [termination_date], [ssn], [birth_date], [bio], [comments], picture_image " & _
                  "FROM user_hr WHERE user_id = '" & pUserID.Replace("'", "''") & "';"

        out_dt_HR = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_SQL)
        If out_dt_HR IsNot Nothing AndAlso out_dt_HR.Rows.Count > 0 Then
            txtUserHRID.Value = out_dt_HR.Rows(0)("user_hr_id").ToString()
            txtNumber.Text = out_dt_HR.Rows(0)("employee_number") & ""
            txtSDate.Text = out_dt_HR.Rows(0)("start_date") & ""
            txtEDate.Text = out_dt_HR.Rows(0)("termination_date") & ""
            txtSSN.Text = out_dt_HR.Rows(0)("ssn") & ""
            ddStatus.SelectedValue = gridUser.SelectedItem.Cells(5).Text
            txtBDate.Text = out_dt_HR.Rows(0)("birth_date") & ""
            If IsDate(out_dt_HR.Rows(0)("birth_date")) Then
                ' Age is a DateDiff in calendar years, reduced by one when this year's birthday
                ' has not yet come. For example, a birth month of 8 when the current month is 3
                ' measures against one year before now. A birth date in the current month with a
                ' later day does the same.
                If (CDate(out_dt_HR.Rows(0)("birth_date")).Year < Now.Year AndAlso CDate(out_dt_HR.Rows(0)("birth_date")).Month > Now.Month) OrElse
                    (CDate(out_dt_HR.Rows(0)("birth_date")).Month = Now.Month And CDate(out_dt_HR.Rows(0)("birth_date")).Day > Now.Day) Then
                    txtAge.Text = DateDiff(DateInterval.Year, CDate(out_dt_HR.Rows(0)("birth_date")), DateAdd(DateInterval.Year, -1, Now))
                Else
                    txtAge.Text = DateDiff(DateInterval.Year, CDate(out_dt_HR.Rows(0)("birth_date")), Now)
                End If
            Else : txtAge.Text = ""
            End If

            txtBio.Text = out_dt_HR.Rows(0)("bio") & ""
            txtComments.Text = out_dt_HR.Rows(0)("comments") & ""
            ' The stored picture_image value is used directly as the image URL. cmdAddPicture
            ' stores the path returned by gp_AddPicture here.
            imgPicture.ImageUrl = out_dt_HR.Rows(0)("picture_image").ToString
        Else
            txtUserHRID.Value = ""
            txtNumber.Text = ""
            txtSDate.Text = ""
            txtEDate.Text = ""
            txtSSN.Text = ""
            ddStatus.Text = gridUser.SelectedItem.Cells(5).Text
            txtBDate.Text = ""
            txtAge.Text = ""
            txtBio.Text = ""
            txtComments.Text = ""
            imgPicture.ImageUrl = ""
        End If


        'fill with Logon details

        Dim str_Temp As String
        Dim objDT As DataTable
        str_SQL = "SELECT user_logon, initials, user_password, security_group_id FROM user_table WHERE user_id = '" & pUserID.Replace("'", "''") & "';"
        objDT = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_SQL)

        If objDT IsNot Nothing AndAlso objDT.Rows.Count > 0 Then
            txtLogonPnl.Text = objDT.Rows(0)("user_logon") & ""
            txtInitialsPnl.Text = objDT.Rows(0)("initials") & ""
            Dim i As Integer
            Dim ll_pass As Integer
            Dim str_Pass As String

            str_Pass = ""
            ' The real password is never sent to the page. The box is filled with one Chr(254)
            ' character for each character of the stored password, or a single one if none is
            ' stored. btnOKPnl_Click saves a password only when the box no longer contains
            ' Chr(254).
            If objDT.Rows(0)("user_password") & "" <> "" Then
                ll_pass = objDT.Rows(0)("user_password").ToString.Length
                For i = 0 To ll_pass - 1
                    str_Pass = str_Pass & Chr(254)
                Next i
                txtPasswordPnl.Attributes.Add("value", str_Pass)
            Else
                txtPasswordPnl.Attributes.Add("value", Chr(254))
            End If

            Try
                ' look for the default security group
                If IsDBNull(objDT.Rows(0)("security_group_id")) Then
                    str_Temp = "SELECT security_group_id FROM security_group WHERE is_default<>0"
                    str_Temp = gf_ExecuteQueryScalar(str_Temp, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                    If str_Temp <> "" Then
                        ddSecurityGroupPnl.SelectedValue = str_Temp
                        Exit Sub
                    End If
                Else
                    ddSecurityGroupPnl.SelectedValue = objDT.Rows(0)("security_group_id").ToString
                End If
            Catch ex As Exception
                ' A failure here, such as a group id missing from ddSecurityGroupPnl, is shown to
                ' the user as an alert instead of ending the request.
                Alert.Show(ex.Message)
            End Try
        Else : txtLogonPnl.Text = ""
            txtInitialsPnl.Text = ""
            txtPasswordPnl.Text = ""
            ddSecurityGroupPnl.SelectedValue = Nothing
        End If

    End Sub

    Private Sub btnDone_Click(sender As Object, e As System.EventArgs) Handles btnDone.Click
        Dim str_temp As String

        ' hdnUserDetails carries four "^"-separated parts, used in order as str_un, str_li, str_ui
        ' and the security group id. gf_ValidateUser returns an empty string when they are
        ' acceptable and a message otherwise.
        str_temp = pref_User_functions.gf_ValidateUser(hdnUserDetails.Value)
        If str_temp = "" Then
            Dim str_un As String = hdnUserDetails.Value.Split("^"c)(0)
            Dim str_li As String = hdnUserDetails.Value.Split("^"c)(1)
            Dim str_ui As String = hdnUserDetails.Value.Split("^"c)(2)
            Dim gli_SecurityGroupId As String = hdnUserDetails.Value.Split("^"c)(3)

            pref_User_functions.InsertUser(str_un, str_li, str_ui, gli_SecurityGroupId)

            'Refresh the screen
            fp_Refresh()

        Else
            Alert.Show(str_temp)
        End If

    End Sub


    'Filtering mechanism code
    Private Sub chkFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilter.CheckedChanged

        fp_Refresh()

    End Sub

    ''' <summary>
    ''' Rebinds the grid and, when it has any rows, fills the detail panel from the selected row.
    ''' This relies on a row being selected by gp_gridUserRefresh, because SelectedItem is read
    ''' without a null check.
    ''' </summary>
    Protected Sub fp_Refresh()

        bindGridUser()

        If gridUser.Items.Count > 0 Then
            gp_gridUserRefresh(gridUser)
            fp_fillControls(gridUser.SelectedItem.Cells(0).Text)
        End If

    End Sub

    Private Sub UsersHR_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        Dim str_rowcnt As String

        ' Date formatting is put back just before render, after the handlers have worked with the
        ' unformatted text set in Page_Load.
        AOCulture.gf_ApplyFormat(AOCulture.Format.DatFmt, txtSDate, txtEDate, txtBDate)

        ' The Go to Contact button gets a client-side handler based on the contact id in cell 9 of
        ' the selected row. If no Contact row matches, or the count comes back empty, the button
        ' shows an alert. Otherwise it sends the parent window to ContactEdit.aspx for that
        ' contact.
        If gridUser.SelectedIndex <> -1 Then
            If gridUser.Items.Count > 0 Then
                str_rowcnt = "SELECT COUNT(*) FROM Contact WHERE Contact_ID ='" & gridUser.SelectedItem.Cells(9).Text.Replace("'", "''") & "';"
                str_rowcnt = gf_ExecuteQueryScalar(str_rowcnt, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

                If str_rowcnt = "" Or str_rowcnt = "0" Then
                    btnGoToContact.Attributes.Add("onclick", "javascript: alert('Contact record does not exist for this user.'); return false;")
                Else
                    btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Saves in three steps. First it saves pending grid edits flagged by hdngridUserUpdated. Then
    ''' it inserts or updates the HR record. Then it changes the status if it differs. After saving,
    ''' it reloads the panel from the database.
    ''' </summary>
    Protected Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        If gridUser.SelectedItem Is Nothing Then
            Exit Sub
        End If

        If hdngridUserUpdated.Value Then
            pref_User_functions.gridUserUpdate(gridUser)
            hdngridUserUpdated.Value = False
        End If

        Dim obj_user_hr As New user_hr
        Dim str_temp As String

        obj_user_hr.employee_number = txtNumber.Text
        If IsDate(txtSDate.Text) Then
            obj_user_hr.start_date = CDate(txtSDate.Text)
        End If
        If IsDate(txtEDate.Text) Then
            obj_user_hr.termination_date = CDate(txtEDate.Text)
        End If
        obj_user_hr.ssn = txtSSN.Text
        If IsDate(txtBDate.Text) Then
            obj_user_hr.birth_date = CDate(txtBDate.Text)
        End If
        obj_user_hr.bio = txtBio.Text
        obj_user_hr.comments = txtComments.Text
        'if no existing HR record then insert
        str_temp = "SELECT user_hr_id FROM user_hr WHERE user_hr_id = '" & txtUserHRID.Value.Replace("'", "''") & "';"
        str_temp = gf_ExecuteQueryScalar(str_temp, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        If str_temp = "" Then
            obj_user_hr.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
            obj_user_hr.ol_client_id = Session("gs_ol_client")
            obj_user_hr.user_hr_id = Guid.NewGuid()
            obj_user_hr.Insert_user_hr()
        Else
            obj_user_hr.Update_user_hr(Guid.Parse(str_temp))
        End If

        'update user status if needed
        Dim obj_user As users

        ' Moving to "Active" is always allowed. Any other status is allowed only when
        ' gf_IsLastAdministratorAccount returns 0. Otherwise the dropdown is set back to Active
        ' and an alert explains why.
        If gridUser.SelectedItem.Cells(5).Text <> ddStatus.Text Then
            If ddStatus.Text = "Active" OrElse pref_User_functions.gf_IsLastAdministratorAccount(gridUser.SelectedItem.Cells(0).Text) = 0 Then
                obj_user = New users
                obj_user.status = ddStatus.Text
                obj_user.Update_users(Guid.Parse(gridUser.SelectedItem.Cells(0).Text))
                gridUser.SelectedItem.Cells(5).Text = ddStatus.Text
            Else
                ddStatus.Text = "Active"
                Dim message As String = "This user account is the last Administrator account."
                message &= "\nStatus of this user cannot be changed."
                message &= "\nYou need at least one Administrator account."
                Alert.Show(message)
            End If
        End If

        fp_fillControls(gridUser.SelectedItem.Cells(0).Text)

        System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    ''' <summary>
    ''' Reuses cmdSave_Click, then registers the same success message under the same script key.
    ''' </summary>
    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs) Handles lnkSave.Click
        cmdSave_Click(Nothing, Nothing)
        If gridUser.SelectedItem Is Nothing Then
            Exit Sub
        End If
        System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    Private Sub btnOKPnl_Click(sender As Object, e As System.EventArgs) Handles btnOKPnl.Click

        Dim obj_user As New users
        obj_user.user_logon = txtLogonPnl.Text
        obj_user.initials = txtInitialsPnl.Text

        ' If the box still contains the Chr(254) fill from fp_fillControls, user_password is left
        ' unset.
        If Not txtPasswordPnl.Text.Contains(Chr(254)) Then
            obj_user.user_password = txtPasswordPnl.Text
        End If

        ' Because Or and OrElse have equal precedence, this reads as (A Or B) OrElse C. The
        ' last-administrator check runs only when the row's current group equals the fixed id and
        ' the new selection does not. If the change is refused, security_group_id is left unset,
        ' but Update_users is still called for logon and initials.
        If gridUser.SelectedItem.Cells(1).Text <> "00000001-0000-0000-0000-000000000000" Or
            ddSecurityGroupPnl.SelectedItem.Value = "00000001-0000-0000-0000-000000000000" OrElse
                pref_User_functions.gf_IsLastAdministratorAccount(gridUser.SelectedItem.Cells(0).Text) = 0 Then
            obj_user.security_group_id = Guid.Parse(ddSecurityGroupPnl.SelectedValue)
            CType(gridUser.SelectedItem.FindControl("ddGroup"), DropDownList).SelectedValue = ddSecurityGroupPnl.SelectedItem.Value
        Else
            Dim msg As String = "This user account is the last Administrator account."
            msg &= "\nWorkgroup of this user cannot be changed."
            msg &= "\nYou need at least one Administrator account."
            Alert.Show(msg)
        End If

        obj_user.Update_users(Guid.Parse(gridUser.SelectedItem.Cells(0).Text))

    End Sub

    ''' <summary>
    ''' Makes sure the photo folder exists, saves the upload through gp_AddPicture, then stores the
    ''' returned path on the HR record. It creates the HR record if none exists yet.
    ''' </summary>
    Private Sub cmdAddPicture_Click(sender As Object, e As System.EventArgs) Handles cmdAddPicture.Click
        Document.gf_Create_Directory(Server.MapPath("~\AOPhotos\User_Photos"))

        Dim str_Imagefile, str_temp As String
        Dim obj_user_hr As user_hr

        str_Imagefile = gp_AddPicture(fuPicture, gridUser.SelectedItem.Cells(0).Text, "~\AOPhotos\User_Photos")


        'Assign image to image control
        imgPicture.ImageUrl = str_Imagefile

        'Update Picture Image in DB
        obj_user_hr = New user_hr
        obj_user_hr.picture_image = str_Imagefile
        'if no existing HR record then insert
        str_temp = "SELECT user_hr_id FROM user_hr WHERE user_hr_id = '" & txtUserHRID.Value.Replace("'", "''") & "';"
        str_temp = gf_ExecuteQueryScalar(str_temp, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        If str_temp = "" Then
            obj_user_hr.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
            obj_user_hr.ol_client_id = Session("gs_ol_client")
            obj_user_hr.user_hr_id = Guid.NewGuid()
            obj_user_hr.Insert_user_hr()
            ' Keeps the new HR id on the page, so a later save or photo change updates this record
            ' instead of inserting another.
            txtUserHRID.Value = obj_user_hr.user_hr_id.ToString()
        Else
            obj_user_hr.Update_user_hr(Guid.Parse(str_temp))
        End If
    End Sub

    Private Sub cmdDeletePhoto_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdDeletePhoto.Click
        Dim obj_user_hr As user_hr
        Try
            ' Parsing the HR id comes first. If the user has no HR record, txtUserHRID is empty,
            ' so Guid.Parse throws. The picture is then not deleted, and the error is shown as an
            ' alert.
            Dim g_user_hr_id As Guid = Guid.Parse(txtUserHRID.Value)
            gp_DeletePicture(imgPicture)

            'Update Picture Image in DB
            obj_user_hr = New user_hr
            ' DBNull.Value.ToString gives an empty string, so the picture path is saved as empty
            ' text.
            obj_user_hr.picture_image = System.DBNull.Value.ToString
            obj_user_hr.Update_user_hr(g_user_hr_id)

        Catch ex As Exception
            Alert.Show(ex.Message)
        End Try

    End Sub

End Class
