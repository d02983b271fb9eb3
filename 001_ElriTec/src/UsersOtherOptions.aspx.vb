#Region " Imports "
Imports System.Data.SqlClient
#End Region

Partial Public Class UsersOtherOptions
    Inherits System.Web.UI.Page

#Region " Global Declarations "

#End Region

#Region " PageLoad Procedure "
    ''' <summary>
    ''' Rejects the request unless the session is valid. On first load it restores the saved
    ''' filters, fills the lists, binds the grid and fills the detail controls. On postback it
    ''' handles the client-raised "ApplyFilter" and "SELECTROW" events.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Continues only when Session("ID") equals the current SessionID; otherwise the expiry
        ' message is written and Response.End stops all further processing.
        If Session("ID") <> Session.SessionID Then
            'To restrict unathorized access
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Set on every request, postbacks included, so the client always sees the current session
        ' mode.
        hdnAOMode.Value = Session("Mode")

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not Me.IsPostBack Then
            ' Appending "" turns a missing session entry (Nothing) into "", so absent filters are
            ' skipped. They are restored before bindGridUser because the shared binder reads these
            ' controls.
            If Session("gridUser_Filter_txtStartText") & "" <> "" Then
                Me.txtStart.Text = Session("gridUser_Filter_txtStartText")
            End If
            If Session("gridUser_Filter_ddOrAnd") & "" <> "" Then
                Me.ddOrAnd.SelectedValue = Session("gridUser_Filter_ddOrAnd")
            End If
            If Session("gridUser_Filter_txtContains") & "" <> "" Then
                Me.txtContains.Text = Session("gridUser_Filter_txtContains")
            End If
            If Session("gridUser_Filter_chkActive") & "" <> "" Then
                Me.chkActive.Checked = Session("gridUser_Filter_chkActive")
            End If
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then
                Me.chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            End If
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then
                Me.chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            End If
            If Session("gridUser_Filter_chkTerminated") & "" <> "" Then
                Me.chkTerminated.Checked = Session("gridUser_Filter_chkTerminated")
            End If
            If Session("gridUser_Filter_ddFGroup") & "" <> "" Then
                ' The empty Guid is the blank placeholder value of the group list, so it is not
                ' restored as a real selection.
                If Session("gridUser_Filter_ddFGroup") <> Guid.Empty.ToString Then
                    Me.ddFGroup.SelectedValue = Session("gridUser_Filter_ddFGroup")
                End If
            End If
            If Session("gridUser_Filter_chkFilter") & "" <> "" Then
                Me.chkFilter.Checked = Session("gridUser_Filter_chkFilter")
            End If

            ' Must run before bindGridUser: gridUser_ItemDataBound reads
            ' ViewState("GroupDataTable") to fill each row's ddGroup.
            fp_fillGroupDropDown()

            ' bindGridUser calls ToString on this ViewState key, so the default sort must be set
            ' before the first bind.
            Me.ViewState("OrderBy") = "clc_user_name ASC"
            bindGridUser()
            fp_Refresh()

            fp_CheckForDefaultGroup()

            ' Without preference access, page-level actions and the filter panel are hidden;
            ' row-level controls are locked separately in gridUser_ItemDataBound.
            If Session("AccessPreferences") = False Then
                Me.btnGoToContact.Visible = False
                Me.btnNew.Visible = False
                Me.divOtherOptionsFilterUsers.Visible = False
            End If

        Else
            ' These events come from client script rather than a server control, so they are told
            ' apart by the posted value named by postEventSourceID.
            If Request.Form(postEventSourceID) = "ApplyFilter" Then
                chkFilter_CheckedChanged(Nothing, Nothing)
            End If
            If Request.Form(postEventSourceID) = "SELECTROW" Then
                fp_gridRowSelect("Row")
            End If
        End If


        ' Logged only on the first load, not on every postback.
        If Not IsPostBack Then gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Other:UsersOtherOptions", "")
    End Sub
#End Region

#Region "FillGroupDropdown"

    ''' <summary>
    ''' Loads all security groups into ViewState("GroupDataTable") and binds them to the group
    ''' filter, then loads the value_lists_values rows with vl_id 22 into ddMapWebsite. Both lists
    ''' get a blank first entry whose value is the empty Guid, so "no choice" still parses in
    ''' cmdSave_Click's Guid.Parse.
    ''' </summary>
    Protected Sub fp_fillGroupDropDown()

        Dim lr_row As Data.DataRow
        Dim lr_dt As Data.DataTable
        Dim ls_Sql As String

        ls_Sql = "SELECT [security_group_id], [name] FROM security_group;"
        ' The table is kept in ViewState so later postbacks can rebind the row dropdowns without
        ' querying again.
        Me.ViewState("GroupDataTable") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_Sql)
        lr_dt = CType(Me.ViewState("GroupDataTable"), Data.DataTable)

        'Fill Group DropDown
        Me.ddFGroup.DataTextField = "name"
        Me.ddFGroup.DataValueField = "security_group_id"
        Me.ddFGroup.DataSource = Me.ViewState("GroupDataTable")
        Me.ddFGroup.DataBind()

        ' Inserted after DataBind, because binding would otherwise replace the placeholder item.
        Dim li_item As New ListItem("", (Guid.Empty.ToString))
        Me.ddFGroup.Items.Insert(0, li_item)

        'got the lookup of URl from the value_list table
        lr_dt = Nothing
        lr_row = Nothing

        ls_Sql = "Select [vl_values_id], [name] FROM [value_lists_values] WHERE vl_id= 22;"

        lr_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_Sql)
        ' For the map list the placeholder is added as a table row before binding, with the same
        ' empty-Guid value as the group list.
        lr_row = lr_dt.NewRow
        lr_row(0) = Guid.Empty
        lr_row(1) = ""
        lr_dt.Rows.InsertAt(lr_row, 0)

        Me.ddMapWebsite.DataTextField = "name"
        Me.ddMapWebsite.DataValueField = "vl_values_id"
        Me.ddMapWebsite.DataSource = lr_dt
        Me.ddMapWebsite.DataBind()

    End Sub

#End Region

#Region "Check for Default Group Available"
    ''' <summary>
    ''' Sets hdnSecChk to True when no group is marked default (an empty result or "0"). Any count
    ''' above zero, such as "2", sets it to False.
    ''' </summary>
    Public Sub fp_CheckForDefaultGroup()

        Dim ls_sql, ls_Result As String

        ls_sql = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"
        ls_Result = gf_ExecuteQueryScalar(ls_sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        If ls_Result = "" Or ls_Result = "0" Then
            Me.hdnSecChk.Value = True
        Else
            Me.hdnSecChk.Value = False
        End If

    End Sub

    ''' <summary>
    ''' Returns False for DBNull and for any value CBool cannot convert (the exception is
    ''' swallowed). Otherwise it returns the Boolean value: 1 gives True and 0 gives False.
    ''' </summary>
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
#End Region

#Region "Methodes for GridUser,Delete,AddNew,Modify,CheckFilter"

    Protected Sub bindGridUser()
        ' Sorting comes only from ViewState("OrderBy"); the filter state comes from the controls
        ' passed in.
        pref_User_functions.bindGridUser(Me.gridUser, Me.chkFilter, Me.txtStart, Me.txtContains, Me.ddOrAnd, _
        Me.chkActive, Me.chkOnLeave, Me.chkTerminated, Me.ddFGroup, False, Me.ViewState("OrderBy").ToString)
    End Sub

    Private Sub gridUser_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridUser.DeleteCommand
        ' The grid is rebound only when the shared delete routine returns 1.
        If pref_User_functions.gridUser_DeleteCommand(e) = 1 Then
            fp_Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Cell layout relied on here: cell 1 holds the user's group id, cell 2 the group dropdown,
    ''' cell 3 the license checkbox, cells 4 and 5 select the row, and cells 7 and 8 are hidden
    ''' without access.
    ''' </summary>
    Private Sub gridUser_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridUser.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(3).ToolTip = "License"
        End If

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataTextField = "name"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataValueField = "security_group_id"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataSource = Me.ViewState("GroupDataTable")
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataBind()
            ' Preselects the row's group from cell 1. This needs GroupDataTable to contain that
            ' id.
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).SelectedValue = e.Item.Cells(1).Text

            If HttpContext.Current.Session("AccessPreferences") = False Then
                CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).Enabled = False
                CType(e.Item.Cells(3).FindControl("chkLicensed"), CheckBox).Enabled = False
                e.Item.Cells(7).Visible = False
                e.Item.Cells(8).Visible = False
            End If

            ' fp_gridRowSelect later takes the third ^-separated field of hdnSelRowId and
            ' subtracts 1, so that field is treated as a one-based row position.
            e.Item.Cells(4).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(5).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(3).Attributes.Add("onclick", "javascript: fpSetRowChangedState(this);")
            ' Cells are not naming containers, so FindControl searches the row and reaches the
            ' same ddGroup found through cell 2. Changing it marks the row as edited on the
            ' client.
            CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("onchange", "fpSetRowChangedState(this)")
        End If

    End Sub
    Private Sub gridUser_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridUser.SelectedIndexChanged
        fp_gridRowSelect()
    End Sub

    ''' <summary>
    ''' With "Row", hdnSelRowId is split on ^. For example, "abc^x^3" stores user "abc" and selects
    ''' index 2. Otherwise the grid's own selection is used. Both paths save the index and user id
    ''' to the session, then fill the details from the selected item.
    ''' </summary>
    Private Sub fp_gridRowSelect(Optional ByVal flag As String = "N")
        If flag = "Row" Then
            If Me.hdnSelRowId.Value IsNot Nothing Then
                Dim selRow() As String = Me.hdnSelRowId.Value.Split("^")
                Session("gridUser_SelectedUserID") = selRow(0)
                Me.gridUser.SelectedIndex = Convert.ToInt32(selRow(2)) - 1
                Session("gridUser_SelectedIndex") = Me.gridUser.SelectedIndex
            End If
        Else
            Session("gridUser_SelectedIndex") = Me.gridUser.SelectedIndex
            Session("gridUser_SelectedUserID") = Me.gridUser.SelectedItem.Cells(0).Text

        End If
        fp_fillControls(Me.gridUser.SelectedItem.Cells(0).Text)
    End Sub

    Private Sub btnDone_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDone.Click
        ' hdnUserDetails carries initials, user name, login name and encrypted password, split on
        ' ^. It is validated first; on error only an alert is shown and nothing is inserted.
        Dim ls_Err As String = pref_User_functions.gf_ValidateUser(Me.hdnUserDetails.Value)
        If ls_Err = "" Then
            Dim strGstrUserInit As String = Me.hdnUserDetails.Value.Split("^")(0)
            Dim strGstrUserName As String = Me.hdnUserDetails.Value.Split("^")(1)
            Dim strGstrLoginName As String = Me.hdnUserDetails.Value.Split("^")(2)
            Dim strGstrEncrptPwd As String = Me.hdnUserDetails.Value.Split("^")(3)
            pref_User_functions.InsertUser(strGstrUserInit, strGstrUserName, strGstrLoginName, strGstrEncrptPwd)
            fp_Refresh()
        Else
            Alert.Show(ls_Err)
        End If
    End Sub

    Private Sub chkFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFilter.CheckedChanged
        fp_Refresh()
    End Sub

    ''' <summary>
    ''' Rebinds with the current filters. Details are filled only when rows exist, since
    ''' fp_fillControls reads gridUser.SelectedItem.
    ''' </summary>
    Protected Sub fp_Refresh()
        bindGridUser()

        If gridUser.Items.Count > 0 Then
            gp_gridUserRefresh(Me.gridUser)
            fp_fillControls(Me.gridUser.SelectedItem.Cells(0).Text)
        End If
    End Sub

    Public Sub fp_fillControls(ByVal pUserID As String)

        Dim ls_sql As String
        Dim lr_dt As Data.DataTable

        ' The displayed name comes from cell 10 of the selected row, not from the query below.
        Me.lblUserName.Text = Me.gridUser.SelectedItem.Cells(10).Text
        Me.btnGoToContact.ToolTip = "Go to the Contact Record of " & Me.lblUserName.Text

        ' Single quotes in the id are doubled before being placed in the SQL literal.
        ls_sql = "SELECT calendar_view, [calendar_set_assigned], [skype_default_option], [flag_update_check], [todo_look_ahead], [web_map_url_id] ,[flag_maintain_state] FROM [user_table] WHERE [user_id] = '" & Replace(pUserID, "'", "''") & "';"

        lr_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_sql)

        ' Each control is set only when its column is not null, so a null column leaves the value
        ' shown for the previous user.
        If Not lr_dt Is Nothing AndAlso lr_dt.Rows.Count > 0 Then
            If Not lr_dt.Rows(0).Item("calendar_view") Is DBNull.Value Then
                Me.ddCalendarView.SelectedValue = lr_dt.Rows(0).Item("calendar_view")
            End If

            If Not lr_dt.Rows(0).Item("calendar_set_assigned") Is DBNull.Value Then
                Me.chkCalenderFilter.Checked = lr_dt.Rows(0).Item("calendar_set_assigned")
            End If

            If lr_dt.Rows(0).Item("web_map_url_id").ToString <> "" Then
                Me.ddMapWebsite.SelectedValue = lr_dt.Rows(0).Item("web_map_url_id").ToString
            End If

            If Not lr_dt.Rows(0).Item("skype_default_option") Is DBNull.Value Then
                Me.chkUseSkype.Checked = lr_dt.Rows(0).Item("skype_default_option")
            End If

            If Not lr_dt.Rows(0).Item("flag_update_check") Is DBNull.Value Then
                Me.chkTurnOffAutomaticUpdates.Checked = lr_dt.Rows(0).Item("flag_update_check")
            End If

            ' Appending "" turns a DBNull value into an empty text box instead of raising an
            ' error.
            Me.txtTodoLookAhead.Text = lr_dt.Rows(0).Item("todo_look_ahead") & ""

            If Not lr_dt.Rows(0).Item("flag_maintain_state") Is DBNull.Value Then
                Me.chkMaintainState.Checked = lr_dt.Rows(0).Item("flag_maintain_state")
            End If

            ' Read per user id; cmdSave_Click writes the same setting under "DocumentColorScheme|"
            ' followed by the user id.
            chkShowColorScheme.Checked = Document.Show_document_colorScheme(gridUser.SelectedItem.Cells(0).Text.ToString)

        End If
    End Sub

    ''' <summary>
    ''' Runs after all event handlers, so the button reflects any selection changed during this
    ''' postback. Cell 9 holds the contact id; when no Contact row matches, clicking shows an alert
    ''' instead of navigating the parent window.
    ''' </summary>
    Private Sub UsersOtherOptions_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        If gridUser.SelectedIndex <> -1 Then
            If gridUser.Items.Count > 0 Then

                Dim ls_sql, ls_Result As String
                ls_sql = "SELECT COUNT(*) FROM Contact WHERE Contact_ID ='" & Replace(gridUser.SelectedItem.Cells(9).Text, "'", "''") & "';"
                ls_Result = gf_ExecuteQueryScalar(ls_sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

                If ls_Result = "" Or ls_Result = "0" Then
                    btnGoToContact.Attributes.Add("onclick", "javascript: alert('Contact record does not exist for this user.'); return false;")
                Else
                    btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
                End If

            End If
        End If
    End Sub

    Protected Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click

        If gridUser.SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' The hidden flag holds "True" or "False". It is reset after the grid update so the same
        ' row edits are not saved again on the next click.
        If CBool(Me.hdngridUserUpdated.Value) Then
            pref_User_functions.gridUserUpdate(Me.gridUser)
            Me.hdngridUserUpdated.Value = False
        End If

        Dim lr_Users As New users

        lr_Users.calendar_view = Me.ddCalendarView.SelectedItem.Value
        ' CInt(True) is -1 in VB, so Math.Abs stores 1 for checked and 0 for unchecked; the other
        ' flags below follow the same pattern.
        lr_Users.calendar_set_assigned = Math.Abs(CInt(Me.chkCalenderFilter.Checked))
        lr_Users.web_map_url_id = Guid.Parse(Me.ddMapWebsite.SelectedItem.Value)
        lr_Users.skype_default_option = Math.Abs(CInt(Me.chkUseSkype.Checked))
        lr_Users.flag_update_check = Math.Abs(CInt(Me.chkTurnOffAutomaticUpdates.Checked))
        ' An empty look-ahead is stored as "0" rather than an empty string.
        lr_Users.todo_look_ahead = IIf(Not String.IsNullOrEmpty(Me.txtTodoLookAhead.Text), Me.txtTodoLookAhead.Text, "0")
        lr_Users.flag_maintain_state = Math.Abs(CInt(Me.chkMaintainState.Checked))

        gf_WriteSettings("", "DocumentColorScheme|" & Me.gridUser.SelectedItem.Cells(0).Text.ToString, Math.Abs(CInt(Me.chkShowColorScheme.Checked)))

        lr_Users.Update_users(Guid.Parse(Me.gridUser.SelectedItem.Cells(0).Text))

        ' Reloads from the database so the controls show what was actually stored. The session
        ' copy of maintain_state is then kept in step.
        fp_fillControls(Me.gridUser.SelectedItem.Cells(0).Text)
        Session("maintain_state") = lr_Users.flag_maintain_state

    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSave.Click
        ' Reuses the image-button handler with Nothing arguments. The success message appears only
        ' when a row is selected, matching that handler's early exit.
        cmdSave_Click(Nothing, Nothing)
        If gridUser.SelectedItem Is Nothing Then
            Exit Sub
        End If
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

#End Region

End Class
