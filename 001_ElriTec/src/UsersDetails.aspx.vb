Imports System.Data.SqlClient
Imports AOLibrary
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Page for one list of users (gridUser) and a detail panel for the selected user: that user's
''' contact address per tab, communication entries, principal flag and project memberships. gridUser
''' cells carry the keys every handler reads: cell 0 is the user id, cell 1 the group id, cell 9 the
''' contact id and cell 10 the display name. The current selection is kept in Session under
''' gridUser_SelectedUserID and gridUser_SelectedIndex, and the filter values under the
''' gridUser_Filter_ keys.
''' </summary>
Public Class UsersDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created again on each fp_GetAddressDetails call, so no connection state carries over between
    ''' queries.
    ''' </summary>
    Private oSqlNative As SQLNative
    ''' <summary>
    ''' Scratch SQL text shared by fp_GetTabs, fp_GetCommunicationDetails and fp_BindProjectGrid;
    ''' each one overwrites it before use.
    ''' </summary>
    Dim fs_SQL As String = ""
    Dim fdt As DataTable = Nothing
    ''' <summary>
    ''' Holds the result of the last address query; only Tables(0) row 0 is read.
    ''' </summary>
    Dim fds As New DataSet
    ''' <summary>
    ''' True only while Page_Load runs; it is passed to bindGridUser, so refreshes started from
    ''' Page_Load see True and refreshes from later event handlers see False.
    ''' </summary>
    Dim bFirstLoad As Boolean = True
    ''' <summary>
    ''' Passes the id of a newly inserted communication from btnAddRecord_Click to RowDataBound.
    ''' RowDataBound swaps in the matching row index, and btnAddRecord_Click then selects that row
    ''' and clears the field.
    ''' </summary>
    Dim lsAddedRecord As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Session("ID") must equal the current SessionID; otherwise the timeout message is written
        ' and Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If


        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)


        ' Defaults to the signed-in user's id on every request; fp_fillContactDetails overwrites
        ' it with the selected grid user's id.
        hdnUserID.Value = Session("gs_user_id")

        '===================================================
        'This logic to handle Dynamic Row selection
        If Request.Form(postEventSourceID) = "SELECTROW" Then
            ' Checked before the IsPostBack branch, so a client-side row click posted as SELECTROW
            ' applies the new selection before any filter or refresh logic runs.
            fp_gridRowSelect("Row")
        End If
        '===================================================

        If Not IsPostBack Then
            ' Restores the filter controls saved in Session; appending "" turns a missing key
            ' (Nothing) into an empty string, so absent keys are skipped.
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

            If Session("gridUser_Filter_ddFGroup") & "" <> "" Then
                ' Guid.Empty is the value of the blank first item that fp_fillGroupDropDown
                ' inserts, meaning no group filter, so it is not restored.
                If Session("gridUser_Filter_ddFGroup") <> System.Guid.Empty.ToString Then
                    ddFGroup.SelectedValue = Session("gridUser_Filter_ddFGroup")
                End If
            End If

            If Session("gridUser_Filter_chkFilter") & "" <> "" Then
                chkFilter.Checked = Session("gridUser_Filter_chkFilter")
            End If
            ' The order matters on first load. fp_fillGroupDropDown fills
            ' ViewState("GroupDataTable") before gridUser binds, because ItemDataBound binds each
            ' row's ddGroup from it. OrderBy is also set before fp_Refresh, because bindGridUser
            ' calls ViewState("OrderBy").ToString.
            Call fp_GetFormat()
            Call fp_fillGroupDropDown()
            ViewState("OrderBy") = "clc_user_name ASC"
            Call fp_Refresh()
            fp_CheckForDefaultGroup()
            fillAjaxSessions()
            ' fp_fillDropdowns reads SelectedItem.Cells(0), so it runs only when the refresh left
            ' a row selected.
            If gridUser.SelectedItem IsNot Nothing Then
                fp_fillDropdowns()
            End If
            ' Without preference access, the filter and project panels and the new, principal and
            ' contact controls are hidden; ItemDataBound also disables the per-row editors.
            If Session("AccessPreferences") = False Then
                divFilterUsers.Visible = False
                divProjectsUsers.Visible = False
                btnAssignProject.Visible = False
                Label2.Visible = False
                btnGoToContact.Visible = False
                btnNew.Visible = False
                chkPrincipal.Visible = False

            End If

        ElseIf Request.Form(postEventSourceID) = "ApplyFilter" Then
            ' An ApplyFilter postback reuses the checkbox handler, which ignores its arguments and
            ' only calls fp_Refresh.
            chkFilter_CheckedChanged(Nothing, Nothing)
        End If

        ' After each partial postback, the client function RebindOnHover is run again.
        If ScriptManager.GetCurrent(Me).IsInAsyncPostBack Then
            ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "", "javascript: RebindOnHover();", True)
        End If
        ' From here on, any fp_Refresh called by a control event handler passes False to
        ' bindGridUser.
        bFirstLoad = False
        If Not IsPostBack Then
            ' Records the page view only on the first GET, not on postbacks.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Details:UsersDetails", "")
        End If
    End Sub

    ''' <summary>
    ''' Copies the phone format, extension split and no-format flag preferences into hidden fields
    ''' for client script; any error is swallowed and the fields keep their current values.
    ''' </summary>
    Private Sub fp_GetFormat()
        Try
            phone_format.Value = pref_User_functions.gf_GetPreferenceLocaleValue("phone_number_format")
            phone_ext.Value = pref_User_functions.gf_GetPreferenceLocaleValue("phone_number_split_extension")
            phone_format_flag.Value = pref_User_functions.gf_GetPreferenceLocaleValue("flag_use_no_phone_format")
        Catch ex As Exception

        End Try
    End Sub


#Region "Populate Listing Grid"

    ''' <summary>
    ''' Loads every security group once and keeps the table in ViewState, so ItemDataBound can bind
    ''' each row's group list on later postbacks without querying again.
    ''' </summary>
    Protected Sub fp_fillGroupDropDown()

        Dim ls_SQL As String
        ls_SQL = "SELECT [security_group_id], [name] FROM security_group;"
        ViewState("GroupDataTable") = gf_GetDataTable2(cnGlobal, ls_SQL)

        Dim dt As DataTable = ViewState("GroupDataTable")

        ddFGroup.DataTextField = "name"
        ddFGroup.DataValueField = "security_group_id"
        ddFGroup.DataSource = ViewState("GroupDataTable")
        ddFGroup.DataBind()

        Dim nString As String = ""
        Dim nGuid As Guid = Guid.Empty
        Dim nLI As New ListItem(nString, nGuid.ToString)
        ' The blank item at index 0 carries Guid.Empty; Page_Load treats that value as no group
        ' filter.
        ddFGroup.Items.Insert(0, nLI)
    End Sub
    Protected Sub fillAjaxSessions()
        ' Caches the role list in Session("UserDetails_Role") as single strings of the form
        ' description, " |. ", id, e.g. description Manager with id 7 gives "Manager |. 7"; the
        ' txtRole handlers name this key when calling GetItems.
        Session("UserDetails_Role") = gf_GetDataTable2(cnGlobal, "Select [description] + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) AS ID FROM [value_lists_values] WHERE vl_id=4;")
    End Sub
    ''' <summary>
    ''' hdnSecChk becomes True when no group is marked default, either because the count is "0" or
    ''' because the scalar came back as an empty string.
    ''' </summary>
    Public Sub fp_CheckForDefaultGroup()
        Dim ls_SQL As String
        ls_SQL = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"
        ls_SQL = gf_ExecuteQueryScalar(ls_SQL, cnGlobal)
        If (ls_SQL = "") Or (ls_SQL = "0") Then
            hdnSecChk.Value = True
        Else
            hdnSecChk.Value = False
        End If


    End Sub

    ''' <summary>
    ''' Returns False for DBNull. Otherwise it returns the value converted to Boolean; a value that
    ''' cannot convert, such as the text "abc", throws inside the Try and also yields False.
    ''' </summary>
    Function ff_IsNull(ByVal objParam As Object) As Boolean

        Try
            If IsDBNull(objParam) Then
                Return False
            End If
            Return objParam
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The grid is bound by pref_User_functions using the filter controls, the first-load flag and
    ''' the sort expression kept in ViewState("OrderBy").
    ''' </summary>
    Protected Sub bindGridUser()
        pref_User_functions.bindGridUser(gridUser, chkFilter, txtStart, txtContains, ddOrAnd, chkActive, chkOnLeave, chkTerminated, ddFGroup, bFirstLoad, ViewState("OrderBy").ToString)
    End Sub

    ''' <summary>
    ''' The grid and details are reloaded only when the helper returns 1.
    ''' </summary>
    Private Sub gridUser_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridUser.DeleteCommand
        Dim lReturnValue As Integer
        lReturnValue = pref_User_functions.gridUser_DeleteCommand(e)
        If lReturnValue = 1 Then
            Call fp_Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Cell layout per row: cell 1 holds the group id, cell 2 the ddGroup list, cell 3 the licensed
    ''' checkbox, cells 4 and 5 select the row on click, and cells 7 and 8 are hidden without
    ''' preference access.
    ''' </summary>
    Private Sub gridUser_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridUser.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(3).ToolTip = "License"
        End If
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataTextField = "name"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataValueField = "security_group_id"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataSource = ViewState("GroupDataTable")
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataBind()
            ' Selects the row's current group from the id text in cell 1; this needs
            ' ViewState("GroupDataTable") to hold that id.
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).SelectedValue = e.Item.Cells(1).Text

            If HttpContext.Current.Session("AccessPreferences") = False Then
                CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).Enabled = False
                CType(e.Item.Cells(3).FindControl("chkLicensed"), CheckBox).Enabled = False
                e.Item.Cells(7).Visible = False
                e.Item.Cells(8).Visible = False
            End If

            ' fp_SelRow receives the zero-based ItemIndex of the row.
            e.Item.Cells(4).Attributes.Add("onclick", "javascript:return fp_SelRow(" & e.Item.ItemIndex.ToString & ");")
            e.Item.Cells(5).Attributes.Add("onclick", "javascript:return fp_SelRow(" & e.Item.ItemIndex.ToString & ");")
            ' Clicking the license cell or changing the group marks the row as changed on the
            ' client; fp_Save checks hdngridUserUpdated before writing grid changes.
            e.Item.Cells(3).Attributes.Add("onclick", "javascript:fpSetRowChangedState(this);")
            ' A TableCell is not a naming container, so FindControl searches the whole
            ' DataGridItem; the Cells(6) lookup therefore finds the same ddGroup as Cells(2).
            CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("onchange", "fpSetRowChangedState(this)")
        End If
    End Sub

    Private Sub gridUser_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridUser.SelectedIndexChanged
        Call fp_gridRowSelect()
    End Sub

    ''' <summary>
    ''' Two ways to select a row. With "Row", the selection comes from hdnSelRowId, posted by the
    ''' client as "^"-separated fields. Otherwise it comes from the grid's own SelectedIndex. Both
    ''' paths then load the details for the contact in cell 9.
    ''' </summary>
    Private Sub fp_gridRowSelect(Optional ByVal flag As String = "N")

        If flag = "Row" Then
            If hdnSelRowId.Value IsNot Nothing Then

                Dim arrRowItems() As String

                ' Field 0 is the user id and field 2 a one-based row number, e.g. "u1^x^3" gives
                ' SelectedIndex 2; field 1 is not read here.
                arrRowItems = hdnSelRowId.Value.Split("^")
                'Row id, row index
                'find the grid item which matches user id, set selected index and selected user id          
                Session("gridUser_SelectedUserID") = arrRowItems(0)
                gridUser.SelectedIndex = Convert.ToInt32(arrRowItems(2)) - 1
                Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            End If
        Else
            Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            Session("gridUser_SelectedUserID") = gridUser.SelectedItem.Cells(0).Text
        End If
        ' pSetValues True also refreshes the user id fields, the principal flag and the project
        ' dropdowns; setUserAddType then restores the tab last chosen for this contact.
        fp_fillContactDetails(gridUser.SelectedItem.Cells(9).Text, True)
        setUserAddType(gridUser.SelectedItem.Cells(9).Text)
    End Sub
    ''' <summary>
    ''' hdnUserDetails holds "^"-separated fields that are validated as a whole first; only the
    ''' first four are passed to InsertUser, and any validation message is shown instead of
    ''' inserting.
    ''' </summary>
    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDone.Click

        Dim user_details() As String
        Dim lsValidation As String
        lsValidation = pref_User_functions.gf_ValidateUser(hdnUserDetails.Value)
        If (lsValidation = "") Then
            user_details = (hdnUserDetails.Value).Split("^")
            pref_User_functions.InsertUser(user_details(0), user_details(1), user_details(2), user_details(3))
            ' Clears the tab number that fp_Save remembered for the previous user.
            Session("ddType") = Nothing
            Call fp_Refresh()
        Else
            Alert.Show(lsValidation)
        End If

    End Sub


    Private Sub chkFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilter.CheckedChanged
        Call fp_Refresh()
    End Sub
    ''' <summary>
    ''' Rebinds gridUser, then gp_gridUserRefresh runs before the selected row's details are loaded.
    ''' Any exception, including reading a SelectedItem that is Nothing, is caught and ignored.
    ''' </summary>
    Protected Sub fp_Refresh()
        Try
            Call bindGridUser()
            If gridUser.Items.Count > 0 Then
                mdlPreference.gp_gridUserRefresh(gridUser)
                Call fp_fillContactDetails(gridUser.SelectedItem.Cells(9).Text, True)
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region
    ''' <summary>
    ''' Runs after all event handlers, so the contact check uses the final selection. A count of "0"
    ''' or an empty result wires both link and button to an alert instead of navigating to
    ''' ContactEdit.
    ''' </summary>
    Private Sub UsersDetails_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If gridUser.SelectedIndex <> -1 Then
            If gridUser.Items.Count = 0 Then Exit Sub
            Dim ls_SQL As String
            ls_SQL = "SELECT COUNT(*) FROM Contact WHERE Contact_ID ='" + Replace(gridUser.SelectedItem.Cells(9).Text, "'", "''") + "';"
            ls_SQL = gf_ExecuteQueryScalar(ls_SQL, cnGlobal)
            If (ls_SQL = "") Or (ls_SQL = "0") Then
                lnkGotoContact.Attributes.Add("onclick", "javascript: alert('Contact record does not exist for this user.'); return false;")
                btnGoToContact.Attributes.Add("onclick", "javascript: alert('Contact record does not exist for this user.'); return false;")
            Else
                lnkGotoContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
                btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
            End If

        End If

    End Sub

#Region " Fill Details of User "

    ''' <summary>
    ''' Stores the contact id in ViewState for the tab change, save and add handlers. The calls run
    ''' in a set order: fp_GetTabs binds ddType before fp_GetAddressDetails reads its value, and
    ''' fp_GetAddressDetails sets ViewState("address_id") before fp_GetCommunicationDetails filters
    ''' on it.
    ''' </summary>
    Private Sub fp_fillContactDetails(ByVal pContact_id As String, Optional ByVal pSetValues As Boolean = False)


        ViewState("Contact_id") = pContact_id

        lblUserName.Text = gridUser.SelectedItem.Cells(10).Text

        btnGoToContact.ToolTip = "Go to the Contact Record of " & lblUserName.Text

        fp_GetTabs(pContact_id)
        fp_GetAddressDetails(pContact_id, ddType.SelectedValue)
        fp_GetCommunicationDetails(pContact_id)

        ' Project memberships are keyed by the user id in cell 0, not the contact id.
        fp_BindProjectGrid(gridUser.SelectedItem.Cells(0).Text)

        If pSetValues Then
            ViewState("user_id") = gridUser.SelectedItem.Cells(0).Text
            hdnUserID.Value = gridUser.SelectedItem.Cells(0).Text
            ' An empty or "0" principal_flag leaves chkPrincipal unchecked; any other value checks
            ' it.
            Dim ls_SQL As String = "SELECT [principal_flag] FROM [user_table] WHERE [user_id] = '" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "';"
            ls_SQL = gf_ExecuteQueryScalar(ls_SQL, cnGlobal)
            If (ls_SQL = "") Or (ls_SQL = "0") Then
                chkPrincipal.Checked = False
            Else
                chkPrincipal.Checked = True
            End If

            fp_fillDropdowns()
        End If
    End Sub
    ''' <summary>
    ''' Only tabs with a non-empty name are listed, ordered by tab_number, which becomes the item
    ''' value. After DataBind a DropDownList selects its first item, so the lowest-numbered named
    ''' tab is current.
    ''' </summary>
    Private Sub fp_GetTabs(ByVal pContact_id As String)

        fs_SQL = "SELECT address_id,convert(varchar(100),tab_name) AS name,tab_number  from address where contact_id = '" & Replace(pContact_id, "'", "''") & "' and ol_client_id = 1 AND tab_name is not null and tab_name <>'' ORDER BY tab_number;"
        fdt = gf_GetDataTable2(cnGlobal, fs_SQL)
        With ddType
            .DataSource = fdt
            .DataValueField = "tab_number"
            .DataTextField = "name"
            .DataBind()
        End With
    End Sub
    ''' <summary>
    ''' A non-numeric tab number falls back to tab 1. This happens, for example, when the contact
    ''' has no named tabs and ddType.SelectedValue is "".
    ''' </summary>
    Private Sub fp_GetAddressDetails(ByVal pContact_id As String, ByVal pTabnumber As String)

        Dim ls_SQL As String = String.Empty
        oSqlNative = New SQLNative()


        If Not IsNumeric(pTabnumber) Then
            pTabnumber = 1
        End If
        ls_SQL = "SELECT * FROM address WHERE contact_id = '" & Replace(pContact_id, "'", "''") & "'" & _
                                     " AND tab_number=" & CType(pTabnumber, Integer)
        fds = oSqlNative.ExecuteSqlDataSet(ls_SQL)

        If fds.Tables(0).Rows.Count > 0 Then
            ' ViewState("address_id") is written only when an address row exists;
            ' fp_GetCommunicationDetails, fp_Save and btnAddRecord_Click read it.
            ViewState.Item("address_id") = Convert.ToString(fds.Tables(0).Rows(0)("address_id"))
            ' The job title comes from the contact row rather than the address; adding "" turns a
            ' Nothing result into an empty string.
            txt_title.Text = gf_ExecuteQueryScalar("SELECT job_title FROM contact WHERE contact_id = '" & Replace(pContact_id, "'", "''") & "'", cnGlobal) + ""
            txt_salutation.Text = Convert.ToString(fds.Tables(0).Rows(0)("salutation"))
            txt_firstname.Text = Convert.ToString(fds.Tables(0).Rows(0)("first_name"))
            txt_middleintial.Text = Convert.ToString(fds.Tables(0).Rows(0)("middle_initial"))
            txt_lastname.Text = Convert.ToString(fds.Tables(0).Rows(0)("last_name"))
            txt_address1.Text = Convert.ToString(fds.Tables(0).Rows(0)("address1"))
            txt_address2.Text = Convert.ToString(fds.Tables(0).Rows(0)("address2"))
            txt_city.Text = Convert.ToString(fds.Tables(0).Rows(0)("city"))
            txt_state.Text = Convert.ToString(fds.Tables(0).Rows(0)("state"))
            txt_country.Text = Convert.ToString(fds.Tables(0).Rows(0)("country"))
            txt_zip.Text = Convert.ToString(fds.Tables(0).Rows(0)("zip"))

        Else
            ' With no address for this tab, every field is blanked so values from the previously
            ' shown tab or user do not remain.
            txt_title.Text = ""
            txt_salutation.Text = ""
            txt_firstname.Text = ""
            txt_middleintial.Text = ""
            txt_lastname.Text = ""
            txt_address1.Text = ""
            txt_address2.Text = ""
            txt_city.Text = ""
            txt_state.Text = ""
            txt_country.Text = ""
            txt_zip.Text = ""
        End If

    End Sub
    ''' <summary>
    ''' The type list is cached in ViewState before binding, because RowDataBound binds each row's
    ''' dropdown from it and fp_Save and the change handlers look up system_type_id in it.
    ''' </summary>
    Private Sub fp_GetCommunicationDetails(ByVal pContact_id As String)
        fs_SQL = "Select  description,communication_type_id,item_image,system_type_id FROM pref_communication_types"
        ViewState("CommunicationDD") = gf_GetDataTable2(cnGlobal, fs_SQL)
        ' Entries are limited to the contact and the current address; appending "" to
        ' ViewState("address_id") gives an empty id when none is set.
        fs_SQL = "SELECT * FROM communications LEFT JOIN pref_communication_types ON communications.communication_type_id=pref_communication_types.communication_type_id WHERE communications.contact_id= '" & Replace(pContact_id, "'", "''") & "' AND communications.address_id='" & Replace(ViewState("address_id") & "", "'", "''") & "'"


        gridContactCommunication.DataSource = gf_GetDataTable2(cnGlobal, fs_SQL)
        ViewState("CommunicationDetails") = gridContactCommunication.DataSource
        gridContactCommunication.DataBind()
        ' With no rows, ShowNoResultFound is given the bound table and a message to display in the
        ' grid.
        If gridContactCommunication.Rows.Count <= 0 Then
            Dim objContact As Contact = New Contact
            objContact.ShowNoResultFound(ViewState("CommunicationDetails"), gridContactCommunication, "No communication details!")
        End If

    End Sub

    ''' <summary>
    ''' Cell 0 of each project row is the project_member_id that the delete handler and fp_Save use.
    ''' </summary>
    Private Sub fp_BindProjectGrid(ByVal pUser_id As String)
        fs_SQL = "SELECT pm.project_member_id, p.project_name, pm.member_role, pm.flag_active,pm.role_id FROM project_member pm INNER JOIN project p ON pm.project_id = p.project_id WHERE pm.user_id = '" + Replace(pUser_id, "'", "''") + "' ORDER BY p.project_name ASC"
        gridProject.DataSource = gf_GetDataTable2(cnGlobal, fs_SQL)
        gridProject.DataBind()
    End Sub

    ''' <summary>
    ''' Each data row's dropdown is bound from the cached type list and set to the type id in cell
    ''' 0. The icon is named from item_image in cell 8.
    ''' </summary>
    Private Sub gridContactCommunication_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridContactCommunication.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            CType(e.Row.FindControl("txtDescription"), TextBox).Attributes.Add("onblur", "javascript: showformat(this,false);")
            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataTextField = "description"
            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataValueField = "communication_type_id"
            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataSource = ViewState("CommunicationDD")
            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataBind()

            If CType(e.Row.FindControl("ddCommunication"), DropDownList).Text.ToString <> "" Then
                CType(e.Row.FindControl("ddCommunication"), DropDownList).SelectedValue = e.Row.Cells(0).Text
            End If
            ' The image number in cell 8 ("&nbsp;" or empty counts as 0) is turned into a name of
            ' Image_Type_Vale, and "__" becomes ".", so a member named x__gif would give
            ' ../images/x.gif.
            CType(e.Row.FindControl("cmd_CommType"), ImageButton).ImageUrl = "../images/" & [Enum].GetName(GetType(pref_communication_types.Image_Type_Vale), CInt(If((e.Row.Cells(8).Text.Replace("&nbsp;", "") & "" = ""), 0, e.Row.Cells(8).Text))).Replace("__", ".")
            ' When cell 1, the communication_id, matches the id just inserted, the field is
            ' replaced with this row's index for btnAddRecord_Click.
            If (lsAddedRecord & "" <> "") AndAlso lsAddedRecord = e.Row.Cells(1).Text Then
                lsAddedRecord = e.Row.RowIndex
            End If
        End If
        ' The footer holds the controls for a new entry; its type list comes from the same cached
        ' table, and the client ID of its description box is kept under
        ' SetContactCommunicationGridFocus.
        If e.Row.RowType = DataControlRowType.Footer Then
            CType(e.Row.FindControl("txtDescriptionTypeFooter"), TextBox).Attributes.Add("onblur", "javascript: showformat(this,true);")
            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataTextField = "description"
            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataValueField = "communication_type_id"
            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataSource = ViewState("CommunicationDD")
            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataBind()
            ViewState("SetContactCommunicationGridFocus") = CType(e.Row.FindControl("txtDescriptionTypeFooter"), TextBox).ClientID
        End If

    End Sub
    ''' <summary>
    ''' Reloads address and communications for the chosen tab, records the choice per contact in
    ''' Session("AddressType"), and runs ReassignAjaxList on the client. setUserAddType also calls
    ''' this handler directly.
    ''' </summary>
    Private Sub ddType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddType.SelectedIndexChanged
        fp_GetAddressDetails(ViewState("Contact_id"), ddType.SelectedValue)
        fp_GetCommunicationDetails(ViewState("Contact_id"))
        getUserAddType(ViewState("Contact_id"))
        ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "ReAssign", "javascript: ReassignAjaxList();", True)


    End Sub

    ''' <summary>
    ''' The sender is a row's ddCommunication; its Parent is the cell and Parent.Parent the
    ''' GridViewRow. The handler updates that row's icon and the system_type_id in cell 9 to match
    ''' the chosen type.
    ''' </summary>
    Protected Sub ddCommunication_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim ls_SQL As String
        Dim drpdwn As DropDownList = CType(sender, DropDownList)
        Dim row As GridViewRow = TryCast(drpdwn.Parent.Parent, GridViewRow)
        ls_SQL = "Select item_image FROM pref_communication_types where communication_type_id='" & Replace(drpdwn.SelectedItem.Value.ToString(), "'", "''") & "'"
        ls_SQL = gf_ExecuteQueryScalar(ls_SQL, cnGlobal)

        If row.RowType = DataControlRowType.DataRow Then
            ' An empty item_image result gives enum value 0, built the same way as in
            ' RowDataBound.
            CType(row.FindControl("cmd_CommType"), ImageButton).ImageUrl = "../images/" & [Enum].GetName(GetType(pref_communication_types.Image_Type_Vale), CInt(If((ls_SQL.Replace("&nbsp;", "") & "" = ""), 0, ls_SQL))).Replace("__", ".")
            ' Takes system_type_id from the first cached type row whose id matches the selection.
            row.Cells(9).Text = (CType(ViewState("CommunicationDD"), DataTable)).[Select]("communication_type_id ='" & drpdwn.SelectedItem.Value.ToString() & "'")(0)("system_type_id").ToString()
        End If


    End Sub
    ''' <summary>
    ''' Footer version: only cell 9 of the footer row is updated with the chosen type's
    ''' system_type_id.
    ''' </summary>
    Protected Sub ddCommunicationFooter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim ls_SQL As String
        Dim drpdwn As DropDownList = CType(sender, DropDownList)
        Dim row As GridViewRow = TryCast(drpdwn.Parent.Parent, GridViewRow)
        ls_SQL = "Select item_image FROM pref_communication_types where communication_type_id='" & Replace(drpdwn.SelectedItem.Value.ToString(), "'", "''") & "'"
        ls_SQL = gf_ExecuteQueryScalar(ls_SQL, cnGlobal)


        If row.RowType = DataControlRowType.Footer Then
            row.Cells(9).Text = (CType(ViewState("CommunicationDD"), DataTable)).[Select]("communication_type_id ='" & drpdwn.SelectedItem.Value.ToString() & "'")(0)("system_type_id").ToString()
        End If


    End Sub
    ''' <summary>
    ''' "deleterow" deletes the communication whose id is in cell 1 of the clicked row; a blank id
    ''' deletes nothing. Every command then refreshes the grid and details.
    ''' </summary>
    Private Sub gridContactCommunication_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridContactCommunication.RowCommand

        Dim ocDelete As New ContactCommunicationDetails

        If e.CommandName = "deleterow" Then
            Dim commanddata As String
            Dim gvr As GridViewRow = CType((CType(e.CommandSource, Control)).NamingContainer, GridViewRow)

            commanddata = gvr.Cells(1).Text
            If commanddata <> "" Then
                ocDelete.DeleteCommunicationDetail(System.Guid.Parse(commanddata))
            End If

        End If
        Call fp_Refresh()
    End Sub
    ''' <summary>
    ''' The guard needs both an address and a tab. fp_Save(True) first writes pending edits without
    ''' a message or refresh, so they are not lost when the grid is rebound below.
    ''' </summary>
    Private Sub btnAddRecord_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click


        If (ViewState.Item("address_id") & "" = "" Or IsNothing(ddType.SelectedItem)) Then

            Page.ClientScript.RegisterClientScriptBlock(GetType(Page), "Alert Message", "javascript: alert('Please select Tab first.');", True)
            Return
        End If
        Call fp_Save(True)
        Dim ocInsert As ContactCommunicationDetails = New ContactCommunicationDetails
        ocInsert.communication_id = System.Guid.NewGuid()
        ' The new entry takes the type chosen in the footer, with blank description and extension,
        ' sort order 0 and system_type_id 1.
        ocInsert.communication_type_id = System.Guid.Parse(CType(gridContactCommunication.FooterRow.FindControl("ddCommunicationFooter"), DropDownList).SelectedValue)
        ocInsert.contact_id = System.Guid.Parse(ViewState("Contact_id"))
        ocInsert.description = ""
        ocInsert.extension = ""
        ocInsert.ol_client_id = Session("gs_ol_client")
        ocInsert.address_id = System.Guid.Parse(ViewState("address_id"))
        ocInsert.sort_order = 0
        ocInsert.shuffle = 0
        ocInsert.qblinkid = ""
        ocInsert.system_type_id = 1
        ocInsert.InsertCommunicatDetails()
        lsAddedRecord = ocInsert.communication_id.ToString()
        fp_GetCommunicationDetails(ViewState("Contact_id"))
        If gridContactCommunication.Rows.Count > 0 Then
            ' RowDataBound has replaced lsAddedRecord with the new row's index; if no row matched
            ' it is still a Guid, which is not numeric, so row 0 is selected.
            gridContactCommunication.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0)
            gridContactCommunication.SelectedRow.FindControl("txtDescription").Focus()
        End If
        lsAddedRecord = ""
    End Sub
    ''' <summary>
    ''' After the delete, both the membership grid and the project list are rebound, so the removed
    ''' project can be chosen again.
    ''' </summary>
    Private Sub gridProject_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridProject.DeleteCommand
        Dim obj As New Project_member
        obj.Delete_project_member(System.Guid.Parse(e.Item.Cells(0).Text))
        fp_BindProjectGrid(gridUser.SelectedItem.Cells(0).Text)
        fp_fillDropdowns()
    End Sub
    Private Sub gridProject_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridProject.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Any text containing "[" is cleared before GetItems looks up roles under the
            ' UserDetails_Role session key; browser autocomplete is turned off so it does not
            ' cover that list.
            CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'UserDetails_Role',false)")
            CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("autocomplete", "off")
            CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'UserDetails_Role',false)")
        End If
    End Sub
    ''' <summary>
    ''' Lists active projects of the current client that the selected user is not yet a member of,
    ''' then the client's project types; both lists get an empty first item.
    ''' </summary>
    Private Sub fp_fillDropdowns()
        Dim str As String
        Dim dt As DataTable

        'Project List
        str = "SELECT p.project_name, p.project_number, p.project_id "
        str = str & " FROM project p "
        str = str & " WHERE p.ol_client_id = " & Session("gs_ol_client")
        str = str & " AND p.status = 'Active' "
        str = str & " AND p.project_id NOT IN (SELECT pm.project_id "
        str = str & " FROM project_member pm  "
        str = str & " INNER JOIN project p2 "
        str = str & " ON pm.project_id = p2.project_id "
        str = str & " WHERE pm.user_id = '" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "')"
        str = str & " ORDER BY p.project_name"

        dt = gf_GetDataTable2(cnGlobal, str)
        ddListProject.DataSource = dt
        ddListProject.DataTextField = "project_name"
        ddListProject.DataValueField = "project_id"
        ddListProject.DataBind()
        ddListProject.Items.Insert("0", "")

        'Project type
        str = "SELECT pref_project_types_id, description FROM pref_project_types WHERE ol_client_id = " & Session("gs_ol_client") & ";"

        dt = gf_GetDataTable2(cnGlobal, str)
        ddListProjectTypes.DataSource = dt
        ddListProjectTypes.DataTextField = "description"
        ddListProjectTypes.DataValueField = "pref_project_types_id"
        ddListProjectTypes.DataBind()
        ddListProjectTypes.Items.Insert("0", "")

    End Sub
    Private Sub btnAPCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAPCancel.Click


    End Sub
    ''' <summary>
    ''' Adds the selected user to projects. hdnType "Project" means hdnProjectSelected holds one
    ''' project id. Otherwise it holds BILLABLE, RFP or INTERNAL, compared without regard to case,
    ''' and every project with that flag is added.
    ''' </summary>
    Private Sub btnAPOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAPOK.Click
        Dim ls_SQL As String
        Dim objProjectMember As New Project_member
        Dim dtProject As DataTable
        Dim dtExtProject As DataTable
        Dim lsSubSql As String
        Dim lsBillRate As String
        'check something selected
        If hdnProjectSelected.Value = "" Then
            ' With nothing chosen the handler does no database work.
            Exit Sub
        End If

        'this code applies to all 3 project selection
        'get the billing rate from user table user_hr

        ls_SQL = "SELECT UH.bill_rate From user_hr UH"
        ls_SQL = ls_SQL + " INNER JOIN user_table U  ON UH.user_hr_id = U.user_hr_id "
        ls_SQL = ls_SQL + " WHERE UH.ol_client_id=" & Session("gs_ol_client")
        ls_SQL = ls_SQL + " AND U.user_id = '" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "';"
        lsBillRate = gf_ExecuteQueryScalar(ls_SQL, cnGlobal)
        ' A missing or non-numeric bill rate, e.g. "" when the user has no user_hr row, is stored
        ' as "0".
        If Not IsNumeric(lsBillRate) Then
            lsBillRate = "0"
        End If

        'check if project type selected
        If hdnType.Value = "Project" Then
            'this is single selection so insert directly

            objProjectMember.bill_rate = lsBillRate
            objProjectMember.project_member_id = Guid.NewGuid
            objProjectMember.project_id = Guid.Parse(hdnProjectSelected.Value)
            objProjectMember.sort_order = 0
            objProjectMember.ol_client_id = Session("gs_ol_client")
            objProjectMember.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
            objProjectMember.flag_active = 1
            objProjectMember.Insert_project_member()

        Else
            'billable, rfp or internal
            'find project defined as billable
            'compare with already added to check if they are already added
            If (hdnProjectSelected.Value.ToUpper = "BILLABLE") Then
                lsSubSql = "SELECT project_id FROM project WHERE flag_billable = 1 AND ol_client_id = " & Session("gs_ol_client") & " ; "
            ElseIf (hdnProjectSelected.Value.ToUpper = "RFP") Then
                lsSubSql = "SELECT project_id FROM project WHERE flag_rfp = 1 AND ol_client_id = " & Session("gs_ol_client") & " ; "
            ElseIf (hdnProjectSelected.Value.ToUpper = "INTERNAL") Then
                lsSubSql = "SELECT project_id FROM project WHERE flag_internal = 1 AND ol_client_id = " & Session("gs_ol_client") & " ; "
            End If
            dtProject = gf_GetDataTable2(cnGlobal, lsSubSql)
            dtExtProject = gf_GetDataTable2(cnGlobal, "SELECT project_id, user_id FROM project_member WHERE user_id = '" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "';")
            'loop through the result set of project defined as billabel
            'check if it is not already added then add
            If Not dtProject Is Nothing Then
                For Each row As Object In dtProject.Rows
                    ' Projects that already have a membership row for this user are skipped, so
                    ' pressing OK twice adds no duplicates.
                    Dim rows As DataRow() = dtExtProject.[Select]("project_id = '" + row("project_id").ToString() + "'")
                    If rows Is Nothing OrElse rows.Length <= 0 Then

                        ' The same Project_member object is reused for each insert, and a new
                        ' project_member_id is assigned for every row.
                        objProjectMember.project_member_id = Guid.NewGuid
                        objProjectMember.project_id = row("project_id")
                        objProjectMember.sort_order = 0
                        objProjectMember.ol_client_id = Session("gs_ol_client")
                        objProjectMember.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
                        objProjectMember.flag_active = 1
                        objProjectMember.bill_rate = lsBillRate
                        objProjectMember.Insert_project_member()


                    End If
                Next
            End If

        End If

        ' Clearing the choice makes a later OK do nothing until a new selection is posted.
        hdnProjectSelected.Value = ""
        fp_BindProjectGrid(gridUser.SelectedItem.Cells(0).Text)
        fp_fillDropdowns()
    End Sub

    ''' <summary>
    ''' Writes the whole detail panel in a set order: grid changes, principal flag, address, contact
    ''' name and title, communications, then project memberships. The tab guard stops the save when
    ''' no address or tab is loaded.
    ''' </summary>
    Private Sub fp_Save(Optional pFromCode As Boolean = False)

        If (ViewState.Item("address_id") & "" = "" Or IsNothing(ddType.SelectedItem)) Then

            Page.ClientScript.RegisterClientScriptBlock(GetType(Page), "Alert Message", "javascript: alert('Please select Tab first.');", True)
            Return
        End If

        ' The client sets this hidden field when a grid row changes; it is reset after the grid is
        ' written so the next save skips it.
        If CType(hdngridUserUpdated.Value, Boolean) Then
            'Update Preferneces
            pref_User_functions.gridUserUpdate(Me.gridUser)
            hdngridUserUpdated.Value = False
        End If

        Dim objUser As New users
        ' CInt(True) is -1 in VB, so Math.Abs turns a checked box into 1 and an unchecked one into
        ' 0.
        objUser.principal_flag = Math.Abs(CInt(chkPrincipal.Checked = True))
        objUser.Update_users(Guid.Parse(gridUser.SelectedItem.Cells(0).Text))

        Dim objAddress As New ContactAddressdetails(Guid.Parse(ViewState.Item("address_id")))
        objAddress.address1 = txt_address1.Text.Trim()
        objAddress.modify_date = Now()
        objAddress.zip = txt_zip.Text.Trim()
        objAddress.address2 = txt_address2.Text.Trim()
        objAddress.first_name = txt_firstname.Text.Trim()
        objAddress.middle_initial = txt_middleintial.Text.Trim()
        objAddress.last_name = txt_lastname.Text.Trim()
        objAddress.modified_by_id = Guid.Parse(Session("gs_user_id"))
        objAddress.salutation = txt_salutation.Text.Trim()
        objAddress.country = txt_country.Text.Trim()
        objAddress.state = txt_state.Text.Trim()
        If IsNumeric(ddType.SelectedValue) Then
            objAddress.tab_number = CType(ddType.SelectedValue, Integer)
        End If
        ' The tab number saved here is cleared by btnDone_Click.
        Session("ddType") = objAddress.tab_number

        If Not IsNothing(ddType.SelectedItem) Then objAddress.tab_name = ddType.SelectedItem.Text & ""
        objAddress.ol_client_id = Session("gs_ol_client")
        objAddress.contact_id = Guid.Parse(ViewState.Item("Contact_id"))
        objAddress.city = txt_city.Text.Trim()
        objAddress.UpdateAddressDetails()

        Dim objContact As New Contact(Guid.Parse(ViewState.Item("Contact_id")))
        objContact.salutation = txt_salutation.Text.Trim()
        objContact.first_name = txt_firstname.Text.Trim()
        objContact.middle_initial = txt_middleintial.Text.Trim()
        objContact.last_name = txt_lastname.Text.Trim()
        objContact.job_title = txt_title.Text
        objContact.Update()


        Dim objocCommunication As New ContactCommunicationDetails

        Dim ddCommunication As DropDownList
        Dim txtDescription As TextBox
        Dim txtExtension As TextBox
        Dim drpCommunication As GridViewRow
        For index = 0 To gridContactCommunication.Rows.Count - 1
            ' Rows without a communication_id in cell 1, such as a placeholder row with no data,
            ' are skipped.
            If gridContactCommunication.Rows(index).Cells(1).Text.ToString.Trim = "" Then
                Continue For

            End If
            drpCommunication = gridContactCommunication.Rows(index)
            ddCommunication = CType(drpCommunication.FindControl("ddCommunication"), DropDownList)
            txtDescription = CType(drpCommunication.FindControl("txtDescription"), TextBox)
            txtExtension = CType(drpCommunication.FindControl("txtExtension"), TextBox)
            objocCommunication.communication_id = Guid.Parse(gridContactCommunication.Rows(index).Cells(1).Text.ToString)

            objocCommunication.communication_type_id = Guid.Parse(ddCommunication.SelectedItem.Value)
            objocCommunication.contact_id = Guid.Parse(ViewState.Item("Contact_id"))
            objocCommunication.description = txtDescription.Text
            objocCommunication.extension = txtExtension.Text
            objocCommunication.ol_client_id = 1
            objocCommunication.address_id = Guid.Parse(ViewState.Item("address_id"))
            ' Sort order follows the grid position, e.g. the third row is stored as 3.
            objocCommunication.sort_order = index + 1
            objocCommunication.shuffle = 0


            ' Cell 9 is recomputed from the dropdown's current type, so the stored system_type_id
            ' matches the type even when no change postback ran for that row.
            drpCommunication.Cells(9).Text = (CType(ViewState("CommunicationDD"), DataTable)).[Select]("communication_type_id ='" & CType(drpCommunication.FindControl("ddCommunication"), DropDownList).SelectedValue & "'")(0)("system_type_id").ToString()
            If (drpCommunication.Cells(9).Text.Trim() <> "") Then
                objocCommunication.system_type_id = drpCommunication.Cells(9).Text
            End If

            objocCommunication.qblinkid = ""
            objocCommunication.UpdateCommunicationDetails()
        Next

        ' Each membership row updates its role text and active flag; role_id is set only when
        ' HiddenRole holds a value, and the key is the id in cell 0.
        For i As Integer = 0 To gridProject.Items.Count - 1
            Dim objProjectMember As New Project_member
            If (CType(gridProject.Items(i).FindControl("HiddenRole"), HiddenField).Value <> "") Then
                objProjectMember.role_id = Guid.Parse(CType(gridProject.Items(i).FindControl("HiddenRole"), HiddenField).Value)
            End If
            objProjectMember.member_role = CType(gridProject.Items(i).FindControl("txtRole"), TextBox).Text
            objProjectMember.flag_active = Math.Abs(CInt(CType(gridProject.Items(i).FindControl("chkActive"), CheckBox).Checked = True))
            objProjectMember.Update_project_member(Guid.Parse(gridProject.Items(i).Cells(0).Text))
        Next
        ' When called from btnAddRecord_Click, the message and refresh are skipped because that
        ' caller rebinds the communications itself.
        If Not pFromCode Then
            ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Details saved successfully.','MID');", True)
            fp_Refresh()
        End If
        ' Re-selects the tab remembered for this contact and reloads its address and
        ' communications.
        setUserAddType(ViewState.Item("Contact_id"))
    End Sub
    Protected Sub cmdSave_Click1(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        fp_Save()

    End Sub

    ''' <summary>
    ''' Stores ddType.SelectedValue in the Session("AddressType") Hashtable under the given key
    ''' (callers pass the contact id); errors are ignored.
    ''' </summary>
    Public Function getUserAddType(ByVal userid As String)
        Try
            Dim hti As New Hashtable
            If ((Session("AddressType")) Is Nothing) Then
                Session("AddressType") = New Hashtable
            End If
            hti = Session("AddressType")
            Dim key
            For Each key In hti.Keys
                If (key = userid) Then
                    ' Exit Function follows right after the value changes, so the key enumeration
                    ' is not continued over the changed Hashtable.
                    hti(key) = ddType.SelectedValue
                    Exit Function
                End If
            Next
            hti.Add(userid, ddType.SelectedValue)
            Session("AddressType") = hti
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' When a tab has been stored for this key, ddType is cleared and set to it, and the tab-change
    ''' handler reloads the details. If the stored value is not among ddType's items, setting
    ''' SelectedValue throws and the error is ignored.
    ''' </summary>
    Public Function setUserAddType(ByVal userid As String)
        Try
            Dim hti As New Hashtable
            If Session("AddressType") Is Nothing Then Exit Function
            hti = Session("AddressType")
            Dim key
            For Each key In hti.Keys
                If (key = userid) Then
                    ddType.SelectedIndex = -1
                    ddType.SelectedValue = hti(key)
                    ddType_SelectedIndexChanged(Nothing, Nothing)
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try

    End Function
#End Region

End Class
