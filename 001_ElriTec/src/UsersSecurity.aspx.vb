Option Explicit On

Imports ElriTec.Alert
Imports ElriTec.mdlPreference
Imports ElriTec.mdlGlobalProcs
Imports ElriTec.mdlGlobalConstants
Imports System.Web.HttpContext
Imports System.Web.HttpResponse
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.Strings

Public Class UsersSecurity
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing "ID" compares as an empty string, so it also counts as an expired session;
        ' Response.End stops the request, so nothing below runs for a stale session.
        If Session.Item("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields give the client script the product flavor and mode on every request,
        ' postbacks included.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' On first load, the filter controls are restored from session keys prefixed
        ' gridUser_Filter_. Appending "" turns a missing key (Nothing) into an empty string, so
        ' absent values leave the control's default in place.
        If Not Page.IsPostBack Then
            If Session.Item("gridUser_Filter_txtStartText") & "" <> "" Then
                txtStart.Text = Session.Item("gridUser_Filter_txtStartText")
            End If
            If Session.Item("gridUser_Filter_ddOrAnd") & "" <> "" Then
                ddOrAnd.SelectedValue = Session.Item("gridUser_Filter_ddOrAnd")
            End If
            If Session.Item("gridUser_Filter_txtContains") & "" <> "" Then
                txtContains.Text = Session.Item("gridUser_Filter_txtContains")
            End If
            If Session.Item("gridUser_Filter_chkActive") & "" <> "" Then
                chkActive.Checked = CBool(Session.Item("gridUser_Filter_chkActive"))
            End If
            If Session.Item("gridUser_Filter_chkOnLeave") & "" <> "" Then
                chkOnLeave.Checked = CBool(Session.Item("gridUser_Filter_chkOnLeave"))
            End If
            If Session.Item("gridUser_Filter_chkOnLeave") & "" <> "" Then
                chkOnLeave.Checked = CBool(Session.Item("gridUser_Filter_chkOnLeave"))
            End If
            If Session.Item("gridUser_Filter_chkTerminated") & "" <> "" Then
                chkTerminated.Checked = CBool(Session.Item("gridUser_Filter_chkTerminated"))
            End If
            If Session.Item("gridUser_Filter_ddFGroup") & "" <> "" Then
                ' The empty Guid is the value of the blank "no group" entry that
                ' fp_fillGroupDropDown inserts, so it is not restored. Any other value is set
                ' before fp_fillGroupDropDown binds the items, and it takes effect when the list
                ' is bound.
                If Session.Item("gridUser_Filter_ddFGroup") <> Guid.Empty.ToString Then
                    ddFGroup.SelectedValue = Session.Item("gridUser_Filter_ddFGroup")
                End If
            End If
            If Session.Item("gridUser_Filter_chkFilter") & "" <> "" Then
                chkFilter.Checked = CBool(Session.Item("gridUser_Filter_chkFilter"))
            End If
            ' Both lists must be filled before fp_Refresh. bindPrivilegeGrid reads
            ' ddType.SelectedItem, and gridUser_ItemDataBound binds each row's ddGroup from the
            ' GroupDataTable that fp_fillGroupDropDown stores in ViewState.
            fp_fillDropDown()

            fp_fillGroupDropDown()
            ' The sort order must exist before fp_Refresh, because bindGridUser calls ToString on
            ' this ViewState entry.
            ViewState.Item("OrderBy") = "clc_user_name ASC"
            fp_Refresh()

            fp_CheckForDefaultGroup()
        Else
            ' On postback, the client script posts event targets "ApplyFilter" and "SELECTROW".
            ' These are routed here because no server control raises them.
            If Request.Form(postEventSourceID) = "ApplyFilter" Then
                chkFilter_CheckedChanged(Nothing, Nothing)
            End If
            If Request.Form(postEventSourceID) = "SELECTROW" Then
                fp_gridRowSelect("Row")
            End If

        End If

        ' The page view is recorded once per visit, not on each postback.
        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Security:UsersSecurity", "")
        End If
    End Sub
    ''' <summary>
    ''' Counts security groups marked as default. hdnSecChk becomes "True" when the count is 0 or
    ''' the query returns nothing, and "False" when at least one default group exists.
    ''' </summary>
    Sub fp_CheckForDefaultGroup()
        Dim ls_SQL As String
        ls_SQL = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"
        ' ls_SQL is reused to hold the scalar result as text.
        ls_SQL = gf_ExecuteQueryScalar(ls_SQL, CType(Current.Session("cnGlobal"), SqlClient.SqlConnection))
        If ls_SQL = "" Or ls_SQL = "0" Then
            hdnSecChk.Value = CStr(True)
        Else
            hdnSecChk.Value = CStr(False)
        End If
    End Sub


    ''' <summary>
    ''' Holds the user_id of the row whose OnlineActID is set. gridUser_ItemDataBound compares each
    ''' row against it. As a page field it lasts only for the current request, so bindGridUser sets
    ''' it before the grid is bound.
    ''' </summary>
    Dim sOwner As String

    Protected Sub bindGridUser()
        sOwner = gf_ExecuteQueryScalar("SELECT user_id FROM user_table WHERE OnlineActID IS NOT NULL", CType(Current.Session("cnGlobal"), SqlClient.SqlConnection))
        ' Every filter control and the stored sort order are passed along, so the same filters and
        ' order apply on each refresh.
        pref_User_functions.bindGridUser(gridUser, chkFilter, txtStart, txtContains, ddOrAnd, chkActive, chkOnLeave, chkTerminated, ddFGroup, False, ViewState.Item("OrderBy").ToString)
    End Sub

    ''' <summary>
    ''' The group table is kept in ViewState, so each row's ddGroup can be bound from it in
    ''' gridUser_ItemDataBound. This works even on postbacks, when this method is not called again.
    ''' </summary>
    Protected Sub fp_fillGroupDropDown()
        Dim lds_Group As DataTable
        Dim lsql As String

        lsql = "SELECT [security_group_id], [name] FROM security_group;"

        ViewState.Item("GroupDataTable") = gf_GetDataTable2(CType(Current.Session("cnGlobal"), SqlClient.SqlConnection), lsql)
        lds_Group = CType(ViewState.Item("GroupDataTable"), DataTable)
        ddFGroup.DataTextField = "name"
        ddFGroup.DataValueField = "security_group_id"

        ddFGroup.DataSource = ViewState.Item("GroupDataTable")
        ddFGroup.DataBind()
        'Security Group Drop Down
        Dim li As New ListItem("", Guid.Empty.ToString)
        ' The blank item is inserted after DataBind, because binding replaces the list items. Its
        ' empty Guid value means no group filter.
        ddFGroup.Items.Insert(0, li)
    End Sub

    ''' <summary>
    ''' Fills the privilege category list, sorted by name. In HOST mode the Documents category is
    ''' left out. Rows named "Project Tasks" (any case) are removed afterwards.
    ''' </summary>
    Protected Sub fp_fillDropDown()
        Dim lsql As String
        lsql = "Select [security_privilege_category_id], [name] FROM [security_privilege_category] "
        If Session.Item("Mode") = "HOST" Then
            lsql += " WHERE name <> 'Documents' "
        End If
        lsql += " ORDER BY name;"
        ddType.DataTextField = "name"
        ddType.DataValueField = "security_privilege_category_id"
        Dim lds_dropDown As New DataTable
        lds_dropDown = gf_GetDataTable2(CType(Current.Session("cnGlobal"), SqlClient.SqlConnection), lsql)
        Dim pRemoveRows As New List(Of DataRow)
        ' Matching rows are first collected and then removed in a second loop, because removing
        ' rows while enumerating lds_dropDown.Rows would break the For Each.
        For Each dr As DataRow In lds_dropDown.Rows
            If dr("name").ToString.ToUpper = "PROJECT TASKS" Then
                pRemoveRows.Add(dr)
            End If
        Next
        'delete rows 
        For Each dr As DataRow In pRemoveRows
            lds_dropDown.Rows.Remove(dr)
            lds_dropDown.AcceptChanges()
        Next

        ddType.DataSource = lds_dropDown
        ddType.DataBind()
    End Sub
    ''' <summary>
    ''' Joins the user's privileges with the group's privileges for the category chosen in ddType.
    ''' Single quotes are doubled so each value sits inside a SQL string literal. A null user
    ''' is_allowed is read as 0. Callers must have a selected gridUser row, because cell 10 of it
    ''' supplies the name shown in the label and tooltip.
    ''' </summary>
    Protected Sub bindPrivilegeGrid(Optional ByVal pUserId As String = "", Optional ByVal pSecGroupId As String = "")
        Dim lsql As String
        lsql = "SELECT USP.user_security_privilege_id, isnull( USP.is_allowed,0) as is_allowed, USP.is_custom, SP.name,  SGP.is_allowed AS group_is_allowed  " & _
               "FROM user_security_privilege USP INNER JOIN security_privilege SP ON USP.security_privilege_id = SP.security_privilege_id " & _
               " INNER JOIN security_group_privilege SGP "
        lsql = lsql & "ON SP.security_privilege_id = SGP.security_privilege_id " & _
                          "WHERE SP.security_privilege_category_id = '" & Replace(ddType.SelectedItem.Value, "'", "''") & "' "

        lsql = lsql & "AND USP.user_id = '" & Replace(pUserId, "'", "''") & "' " & _
                              "AND SGP.security_group_id = '" & Replace(pSecGroupId, "'", "''") & "' " & _
                         "ORDER BY SP.name ASC "

        gridPrivilege.DataSource = gf_GetDataTable2(CType(Current.Session("cnGlobal"), SqlClient.SqlConnection), lsql)
        gridPrivilege.DataBind()
        lblPrivileges.Text = "Privileges: " & gridUser.SelectedItem.Cells(10).Text


        'Setting tooltip for the go to contact record button
        btnGoToContact.ToolTip = "Go to the Contact Record of " & gridUser.SelectedItem.Cells(10).Text

    End Sub
    'Returns False if the object is null or not convertible, else its Boolean value
    Function ff_IsNull(ByVal objParam As Object) As Boolean
        ' For example, DBNull gives False, and text such as "abc" makes CBool throw, which is
        ' caught and also gives False.
        Try
            If IsDBNull(objParam) Then
                ff_IsNull = False
            Else
                ff_IsNull = CBool(objParam)
            End If
        Catch ex As Exception
            ff_IsNull = False
        End Try
    End Function

    ''' <summary>
    ''' The delete itself is handled by pref_User_functions. The grid is rebound only when it
    ''' returns 1; any other result leaves the page as it is.
    ''' </summary>
    Private Sub gridUser_DeleteCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridUser.DeleteCommand
        Dim li_answer As Integer

        'Calling gridUser_DeleteCommand in pref_User_functions
        li_answer = pref_User_functions.gridUser_DeleteCommand(e)
        If li_answer = 1 Then
            fp_Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Rebinds the user grid. When rows exist, it lets gp_gridUserRefresh work on the grid and then
    ''' shows privileges for the selected row. Cell 0 holds the user id and cell 1 the user's
    ''' security group id.
    ''' </summary>
    Private Sub fp_Refresh()
        'Calling bindGridUser sub
        bindGridUser()
        If gridUser.Items.Count > 0 Then
            gp_gridUserRefresh(gridUser)
            bindPrivilegeGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)
        End If
    End Sub


    Private Sub gridUser_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridUser.ItemDataBound
        ' Cell 3 gets a header tooltip; its data cells mark the row as changed on click.
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(3).ToolTip = "License"

        End If
        If e.Item.ItemType = ListItemType.Item _
          Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

            ' FindControl on any cell resolves through the row's naming container, so Cells(2) and
            ' Cells(6) reach the same ddGroup.
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataTextField = "name"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataValueField = "security_group_id"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataSource = ViewState.Item("GroupDataTable")
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataBind()
            ' The row's group id in cell 1 must be one of the loaded groups. Otherwise setting
            ' SelectedValue on the bound list raises an error.
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).SelectedValue = e.Item.Cells(1).Text

            ' Clicking cell 4 or 5 calls fp_SelRow with the zero-based item index; that client
            ' function posts the "SELECTROW" event handled in Page_Load.
            e.Item.Cells(4).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(5).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")

            e.Item.Cells(3).Attributes.Add("onclick", "javascript: fpSetRowChangedState(this);")
            CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            ' The group of the owner account (sOwner) cannot be changed from the grid.
            If e.Item.Cells(0).Text = sOwner Then
                CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("disabled", "disabled")
                CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("title", "Option disabled for owner account.")
            End If
        End If
    End Sub



    Private Sub ddType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddType.SelectedIndexChanged
        ' Privileges are rebound only when a user row is selected, because bindPrivilegeGrid reads
        ' the selected item.
        If gridUser.SelectedIndex <> -1 Then
            bindPrivilegeGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)
        End If
    End Sub
    Private Sub btnDone_Click(sender As Object, e As System.EventArgs) Handles btnDone.Click
        Dim pstrErrMsg As String

        'Validating User details
        pstrErrMsg = pref_User_functions.gf_ValidateUser(hdnUserDetails.Value)
        ' gf_ValidateUser returns an empty string when the details are acceptable. Any other text
        ' is shown as an alert and nothing is inserted.
        If pstrErrMsg = "" Then

            'Calling InsertUser sub in pref_User_functions page
            pref_User_functions.InsertUser(hdnUserDetails.Value.Split(CChar("^"))(0), hdnUserDetails.Value.Split(CChar("^"))(1), hdnUserDetails.Value.Split(CChar("^"))(2), hdnUserDetails.Value.Split(CChar("^"))(3))
            fp_Refresh()

        Else
            Alert.Show(pstrErrMsg)

        End If
    End Sub


    Private Sub gridUser_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles gridUser.SelectedIndexChanged
        fp_gridRowSelect("N")
    End Sub
    ''' <summary>
    ''' The "Row" flag comes from the client SELECTROW postback and takes the selection from
    ''' hdnSelRowId. Any other flag uses the grid's own server-side selection. Both paths store the
    ''' index and user id in session before rebinding privileges.
    ''' </summary>
    Private Sub fp_gridRowSelect(Optional ByVal flag As String = "N")
        If flag = "Row" Then
            If Not hdnSelRowId.Value Is Nothing Then
                Dim larrHdnValue As String() = hdnSelRowId.Value.Split(CChar("^"))
                Session.Item("gridUser_SelectedUserID") = larrHdnValue(CInt(0))
                ' The third caret-separated field is a 1-based row number. For example, "id^x^3"
                ' selects index 2.
                gridUser.SelectedIndex = CInt(Convert.ToInt32(larrHdnValue(2)) - 1)
                Session.Item("gridUser_SelectedIndex") = gridUser.SelectedIndex
            End If
        Else
            Session.Item("gridUser_SelectedIndex") = gridUser.SelectedIndex
            Session.Item("gridUser_SelectedUserID") = gridUser.SelectedItem.Cells(0).Text
        End If

        bindPrivilegeGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)

    End Sub
    'Global function to set user security privileges and group privileges
    Protected Sub fp_Save_user_security_privilege()
        Dim lcdo_User_security_privilege As user_security_privilege
        Dim li As Int32

        Dim cdoSec As Security

        'Save the security group details
        If CBool(hdngridUserUpdated.Value) Then
            pref_User_functions.gridUserUpdate(gridUser)
            hdngridUserUpdated.Value = CStr(False)
        End If

        lcdo_User_security_privilege = New user_security_privilege
        For li = 0 To gridPrivilege.Items.Count - 1
            ' VB converts True to -1, so a checked box compares as "-1" and an unchecked one as
            ' "0" against the text in cell 4.
            If gridPrivilege.Items(li).Cells(4).Text & "" <> CInt(CType(gridPrivilege.Items(li).FindControl("chkAllowed"), CheckBox).Checked).ToString() Then
                ' Multiplying by -1 stores 1 for checked and 0 for unchecked.
                lcdo_User_security_privilege.is_allowed = CInt(CType(gridPrivilege.Items(li).FindControl("chkAllowed"), CheckBox).Checked) * -1
                ' is_custom records whether the user's value departs from the group value in cell
                ' 5. For example, if the group allows (cell 5 "1") and the box is unchecked (0),
                ' is_custom becomes 1.
                If gridPrivilege.Items(li).Cells(5).Text & "" <> lcdo_User_security_privilege.is_allowed & "" Then
                    lcdo_User_security_privilege.is_custom = 1
                Else
                    lcdo_User_security_privilege.is_custom = 0
                End If

                ' One object is reused for all rows; both fields are set on every pass before the
                ' update, keyed by the Guid in cell 0.
                lcdo_User_security_privilege.Update_user_security_privilege(Guid.Parse(gridPrivilege.Items(li).Cells(0).Text))


            End If


        Next li
        If gridUser.SelectedItem Is Nothing Then Exit Sub
        bindPrivilegeGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)
        'Changes For Security
        If gridUser.SelectedItem.Cells(0).Text.ToUpper = Session.Item("gs_user_id").ToString.ToUpper Then
            cdoSec = New Security(Session.Item("gs_user_id").ToString)
        End If


    End Sub

    Private Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        fp_Save_user_security_privilege()
    End Sub
    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs) Handles lnkSave.Click
        fp_Save_user_security_privilege()
        ' Only the link button shows the saved confirmation; cmdSave saves without a message.
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub


    ''' <summary>
    ''' Set by gridPrivilege_ItemDataBound when any privilege row differs from its group;
    ''' Page_PreRender clears lblMsg when it stays False. Its value lasts for one request.
    ''' </summary>
    Dim fb_ShowCustomSettingMsg As Boolean = False
    Private Sub btnRPOk_Click(sender As Object, e As System.EventArgs) Handles btnRPOk.Click
        Dim lcdo_User As users
        If gridUser.SelectedIndex <> -1 Then
            lcdo_User = New users
            lcdo_User.user_password = txtRPassword.Text
            ' The new password is written to the user whose Guid is in cell 0 of the selected row.
            lcdo_User.Update_users(Guid.Parse(gridUser.SelectedItem.Cells(0).Text))
        End If
    End Sub

    Private Sub btnUNOk_Click(sender As Object, e As System.EventArgs) Handles btnUNOk.Click
        Dim ls_sql As String
        Dim lcdo_user As users

        If gridUser.SelectedIndex <> -1 Then
            ' Before the rename, checks whether any user already has the requested logon. An empty
            ' result counts as free.
            ls_sql = "SELECT COUNT(*) FROM [user_table] WHERE user_logon ='" & Replace(txtNewUsername.Text, "'", "''") & "';"
            ls_sql = gf_ExecuteQueryScalar(ls_sql, CType(Current.Session("cnGlobal"), SqlClient.SqlConnection))
            If Not (ls_sql = "" Or ls_sql = "0") Then
                Alert.Show("Username already in use. Try different username")
                ' The panel is kept visible so the user can enter a different name.
                pnlChangeUserName.Style.Add("display", "block")
                Exit Sub
            End If
            lcdo_user = New users
            lcdo_user.user_logon = txtNewUsername.Text
            lcdo_user.Update_users(Guid.Parse(gridUser.SelectedItem.Cells(0).Text))

        End If
    End Sub
    Private Sub gridPrivilege_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridPrivilege.ItemDataBound
        If e.Item.ItemType = ListItemType.Item _
          Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' A row whose user value (cell 4) differs from the group value (cell 5) is
            ' highlighted. The message names the group selected in the current user row's ddGroup.
            If e.Item.Cells(5).Text & "" <> e.Item.Cells(4).Text & "" Then
                lblMsg.Text = "Custom security settings based on Security Workgroup: " & CType(gridUser.SelectedItem.FindControl("ddGroup"), DropDownList).SelectedItem.Text
                fb_ShowCustomSettingMsg = True
                e.Item.Cells(2).BackColor = System.Drawing.Color.LightSeaGreen
            End If
        End If
    End Sub


    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Dim ls_sql As String

        ' PreRender runs after the event handlers and bindings, so the flag reflects this
        ' request's privilege binding.
        If fb_ShowCustomSettingMsg = False Then
            lblMsg.Text = ""
        End If
        If gridUser.SelectedIndex <> -1 AndAlso gridUser.Items.Count > 0 Then
            ' Cell 9 holds the contact id. The button either alerts that no contact exists or
            ' sends the parent window to that contact's edit page.
            ls_sql = "SELECT COUNT(*) FROM Contact WHERE Contact_ID ='" & Replace(gridUser.SelectedItem.Cells(9).Text, "'", "''") & "';"
            ls_sql = gf_ExecuteQueryScalar(ls_sql, CType(Current.Session("cnGlobal"), SqlClient.SqlConnection))
            If ls_sql = "" Or ls_sql = "0" Then
                btnGoToContact.Attributes.Add("onclick", "javascript: alert('Contact record does not exist for this user.'); return false;")
            Else
                btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Also called from Page_Load for the client "ApplyFilter" postback, with no sender or
    ''' arguments.
    ''' </summary>
    Protected Sub chkFilter_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilter.CheckedChanged
        fp_Refresh()
    End Sub
End Class
