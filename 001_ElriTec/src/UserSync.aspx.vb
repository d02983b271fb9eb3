Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.Data.SqlClient

Imports BQTimeLock2014Net
Imports ElriTec.mdlData
Imports ElriTec.mdlPreference

Partial Class UsersSync
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' On the first request this restores the user-grid filter from session, loads the group list,
    ''' binds the grid and fills the sync controls for the selected user. On postbacks it reacts to
    ''' the "ApplyFilter" and "SELECTROW" event targets raised by client script.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The session's stored "ID" must equal the current SessionID. Otherwise the expiry message
        ' is written and Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            'user logged on someone else's account
            MaintainScrollPositionOnPostBack = False
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'Register hidden fields
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        ' Product flavor and mode are exposed as hidden fields so the page's client script can
        ' read them.
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Filter restore, group loading and the default sort run only once. Later postbacks rely
        ' on control state and ViewState to keep them.
        If Not (IsPostBack) Then
            ' Any browser platform whose lower-cased name begins with "mac" loses the Outlook
            ' folder field, its label and its help button.
            If Request.Browser.Platform.ToLower.StartsWith("mac") Then
                txtOutlookFolder.Visible = False
                lblOutLookFolder.Visible = False
                cmdOutlookButton.Visible = False
            End If

            'display any filter settings stored in the session
            If Session("gridUser_Filter_txtStartText") & "" <> "" Then
                ' Appending "" in each test turns a missing session value (Nothing) into an empty
                ' string. A filter control is therefore only overwritten when a value was stored
                ' earlier, and every setting below follows the same pattern.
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
                ' The blank group entry carries Guid.Empty's text, so a stored "no group" filter
                ' is not reapplied. The assignment happens before the list is bound in
                ' fp_fillGroupDropDown; the list control keeps the value and applies it when it is
                ' bound.
                If Session("gridUser_Filter_ddFGroup") <> System.Guid.Empty.ToString Then
                    Me.ddFGroup.SelectedValue = Session("gridUser_Filter_ddFGroup")
                End If
            End If

            If Session("gridUser_Filter_chkFilter") & "" <> "" Then
                chkFilter.Checked = Session("gridUser_Filter_chkFilter")
            End If


            ' The group table must be in ViewState before the grid is bound, because
            ' gridUser_ItemDataBound fills every row's group list from it.
            Call fp_fillGroupDropDown()
            ' bindGridUser reads this sort order from ViewState, so it must be set before the
            ' first bind and survives later postbacks.
            Me.ViewState.Item("OrderBy") = "clc_user_name ASC"

            fp_Refresh()

            ' Runs after the grid is loaded and only sets the hidden flag that tells client script
            ' whether any default group exists.
            Call fp_CheckForDefaultGroup()

            ' Without the AccessPreferences right, the editing controls are hidden.
            ' gridUser_ItemDataBound applies the same flag to each row.
            If Session("AccessPreferences") = False Then
                btnGoToContact.Visible = False
                btnNew.Visible = False
                chkUseSync.Visible = False
                divSyncFilterUsers.Visible = False
            End If
        Else
            ' postEventSourceID names the control that raised the postback. "ApplyFilter" reuses
            ' the filter checkbox handler with no sender or arguments, which just refreshes the
            ' grid.
            If Request.Form(postEventSourceID) = "ApplyFilter" Then
                chkFilter_CheckedChanged(Nothing, Nothing)
            End If

            ' "SELECTROW" means client script chose a row and wrote its details into hdnSelRowId.
            If Request.Form(postEventSourceID) = "SELECTROW" Then
                fp_gridRowSelect("Row")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every security group is read once and kept in ViewState as "GroupDataTable". The filter list
    ''' and each grid row's group list are bound from that copy without another query.
    ''' </summary>
    Protected Sub fp_fillGroupDropDown()
        Dim sSQL As String
        Dim dv As DataTable

        sSQL = "SELECT [security_group_id], [name] FROM security_group;"
        Me.ViewState.Item("GroupDataTable") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        dv = ViewState("GroupDataTable")
        ddFGroup.DataTextField = "name"
        ddFGroup.DataValueField = "security_group_id"
        ddFGroup.DataSource = ViewState("GroupDataTable")
        ddFGroup.DataBind()

        'Insert a blank entry
        Dim item As New ListItem("", System.Guid.Empty.ToString)
        ' The blank entry at index 0 has Guid.Empty as its value, which Page_Load treats as "no
        ' group filter".
        ddFGroup.Items.Insert(0, item)

    End Sub

    ''' <summary>
    ''' The count of groups flagged as default decides hdnSecChk. For example, an empty result or
    ''' "0" sets it to True, while "2" sets it to False.
    ''' </summary>
    Public Sub fp_CheckForDefaultGroup()
        Dim sSQL As String

        sSQL = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"
        sSQL = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        If sSQL = "" Or sSQL = "0" Then
            hdnSecChk.Value = True 'no default group exists
        Else
            hdnSecChk.Value = False
        End If

    End Sub
    ''' <summary>
    ''' Returns CBool of the value, and False for DBNull or for anything CBool cannot convert. For
    ''' example, 1 gives True, DBNull gives False, and "abc" throws inside the Try and gives False.
    ''' </summary>
    Public Function ff_IsNull(ByVal objParam As Object) As Boolean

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

    ''' <summary>
    ''' ViewState "OrderBy" must already be set (Page_Load does this on the first request), or
    ''' ToString on Nothing throws here.
    ''' </summary>
    Protected Sub bindGridUser()
        pref_User_functions.bindGridUser(Me.gridUser, Me.chkFilter, Me.txtStart, Me.txtContains, Me.ddOrAnd, Me.chkActive, Me.chkOnLeave, Me.chkTerminated, Me.ddFGroup, False, Me.ViewState.Item("OrderBy").ToString)
    End Sub

    ''' <summary>
    ''' Only a return value of 1 counts as success and rebinds the grid; any other value leaves the
    ''' grid as it was.
    ''' </summary>
    Private Sub gridUser_DeleteCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridUser.DeleteCommand

        Dim nRet As Integer = pref_User_functions.gridUser_DeleteCommand(e)

        Select Case nRet
            Case 1
                'SUCCESS
                fp_Refresh()
        End Select

    End Sub

    ''' <summary>
    ''' For data rows, each group list is bound from the ViewState group table and set to the group
    ''' id in cell 1. Editing cells are disabled or hidden without the AccessPreferences right, and
    ''' client handlers are attached for row selection and change tracking.
    ''' </summary>
    Private Sub gridUser_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridUser.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(3).ToolTip = "License"
        End If

        If e.Item.ItemType = ListItemType.Item Or _
             e.Item.ItemType = ListItemType.AlternatingItem Or _
             e.Item.ItemType = ListItemType.SelectedItem Then

            Dim dd As DropDownList = e.Item.Cells(2).FindControl("ddGroup")
            dd.DataTextField = "name"
            dd.DataValueField = "security_group_id"
            dd.DataSource = ViewState("GroupDataTable")
            dd.DataBind()
            ' Cell 1 holds the row's group id. Once the list is bound, a value not among the
            ' loaded groups makes this assignment throw.
            dd.SelectedValue = e.Item.Cells(1).Text

            If HttpContext.Current.Session("AccessPreferences") = False Then
                dd.Enabled = False
                CType(e.Item.Cells(3).FindControl("chkLicensed"), CheckBox).Enabled = False
                e.Item.Cells(7).Visible = False
                e.Item.Cells(8).Visible = False
            End If
            ' The zero-based item index is written into the fp_SelRow call for clicks on cells 4
            ' and 5.
            e.Item.Cells(4).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(5).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")

            ' Clicking the licence cell and changing the group list both call fpSetRowChangedState
            ' so the client can mark the row as edited.
            e.Item.Cells(3).Attributes.Add("onclick", "javascript: fpSetRowChangedState(this);")
            CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("onchange", "fpSetRowChangedState(this)")

        End If
    End Sub

    Private Sub gridUser_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gridUser.SelectedIndexChanged
        fp_gridRowSelect()
    End Sub

    ''' <summary>
    ''' In "Row" mode the selection comes from hdnSelRowId, text split on "^". Element 0 is the user
    ''' id and element 2 is a one-based row number. Otherwise the grid's own selection is used. Both
    ''' paths store the index and user id in session and then fill the sync controls from the
    ''' selected row.
    ''' </summary>
    Private Sub fp_gridRowSelect(Optional flag As String = "N")

        If flag = "Row" Then
            If Me.hdnSelRowId.Value IsNot Nothing Then
                Dim arrySelGIndex As String() = Me.hdnSelRowId.Value.Split("^")


                Session("gridUser_SelectedUserID") = arrySelGIndex(0)
                ' Converts the one-based row number to a zero-based index. For example, "id^x^3"
                ' selects index 2.
                gridUser.SelectedIndex = Convert.ToInt32(arrySelGIndex(2)) - 1
                Session("gridUser_SelectedIndex") = gridUser.SelectedIndex

            End If
        Else
            Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            Session("gridUser_SelectedUserID") = gridUser.SelectedItem.Cells(0).Text
        End If

        'fill controls
        Call fp_fillControls(gridUser.SelectedItem.Cells(0).Text)

    End Sub

    Private Sub btnDone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Dim sRet As String

        ' hdnUserDetails carries the new user's fields joined by "^". An empty return means
        ' validation passed, and the first four fields go to InsertUser in that order.
        sRet = pref_User_functions.gf_ValidateUser(hdnUserDetails.Value)

        If sRet = "" Then
            Call pref_User_functions.InsertUser(hdnUserDetails.Value.Split("^")(0), hdnUserDetails.Value.Split("^")(1), hdnUserDetails.Value.Split("^")(2), hdnUserDetails.Value.Split("^")(3))
            fp_Refresh()
        Else
            Alert.Show(sRet)
        End If

    End Sub

    Private Sub chkFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilter.CheckedChanged
        fp_Refresh()
    End Sub
    ''' <summary>
    ''' Rebinds the grid and, only when rows exist, lets gp_gridUserRefresh settle the selection
    ''' before the sync controls are filled from its cell 0. With an empty grid the controls keep
    ''' their previous values.
    ''' </summary>
    Protected Sub fp_Refresh()

        bindGridUser()
        If gridUser.Items.Count > 0 Then
            gp_gridUserRefresh(Me.gridUser)
            fp_fillControls(gridUser.SelectedItem.Cells(0).Text)
        End If

    End Sub

    ''' <summary>
    ''' PreRender runs after the event handlers, so the contact-button script below reflects the
    ''' selection they left.
    ''' </summary>
    Private Sub UsersSync_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        If Not IsPostBack Then
            Dim strUserAgent As String = HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT")

            ' InStr returns the match position, and any non-zero position counts as True. Only
            ' user agents containing "Mac OS X" get the scratch-folder picker popup; all others
            ' hide the scratch panel.
            If InStr(strUserAgent, "Mac OS X") Then
                btnScratchPathMac.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../FolderList/folderlist.aspx?frm=UsersSync&txtBox=txtScratchFolder&RootFolder=&FileType=*&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
            Else
                pnlScratch.Visible = False
            End If

        End If


        If Not gridUser.SelectedIndex = -1 AndAlso gridUser.Items.Count > 0 Then
            ' Cell 9 holds the selected user's contact id. The count decides whether the contact
            ' button shows an alert or sends the parent window to that contact.
            Dim sSQL As String = "SELECT COUNT(*) FROM Contact WHERE Contact_ID ='" & Replace(gridUser.SelectedItem.Cells(9).Text, "'", "''") & "';"
            sSQL = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))


            ' An empty scalar result or "0" both mean no matching contact row.
            If sSQL = "" Or sSQL = "0" Then
                btnGoToContact.Attributes.Add("onclick", "javascript: alert('Contact record does not exist for this user.'); return false;")
            Else
                btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
            End If
        End If

        ' The help text embeds the product mode; the escaped quotes keep the JavaScript string
        ' intact.
        cmdOutlookButton.Attributes.Add("OnClick", "javascript: alert('This is the user\'s main Outlook mailbox under which\n" & gs_ProductMode & " information will be organized.\nExamples include \'Personal Folders\' and \'Mailbox - John Doe\''); return false;")


    End Sub

    Sub fp_fillControls(ByVal pUserID As String)


        ' The name comes from cell 10 of the grid's selected item, so a selection must exist when
        ' this runs.
        lblUserName.Text = gridUser.SelectedItem.Cells(10).Text

        btnGoToContact.ToolTip = "Go to the Contact Record of " & lblUserName.Text

        Dim dt As DataTable

        Dim sSQL As String = "SELECT [user_sync_options_id], [use_sync_flag], [sync_contacts_flag], [sync_emails_flag], [sync_events_flag]"
        sSQL &= " , [last_sync_contacts] , [last_sync_emails] , [last_sync_events]"
        sSQL &= " , [mac_email_client], [mac_contacts_client], [mac_events_client], [pc_client]"
        sSQL &= " , [outlook_folder], [email_signature_type], [email_signature],[flag_upload_attachment_on_server],sync_folder"
        sSQL &= " , [flag_auto_sync_emails] FROM [user_sync_options] WHERE user_id = '" & Replace(pUserID, "'", "''") & "';"

        ' Only the first returned row is used.
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            txtUserSyncOptionsID.Value = dt.Rows(0).Item("user_sync_options_id").ToString
            ' A DBNull sync flag leaves its checkbox as it was. The attachment and auto-sync flags
            ' below are cleared instead.
            If dt.Rows(0).Item("use_sync_flag") IsNot DBNull.Value Then
                chkUseSync.Checked = dt.Rows(0).Item("use_sync_flag")
            End If
            If dt.Rows(0).Item("sync_contacts_flag") IsNot DBNull.Value Then
                chkSyncContacts.Checked = dt.Rows(0).Item("sync_contacts_flag")
            End If
            If dt.Rows(0).Item("sync_emails_flag") IsNot DBNull.Value Then
                chkSyncEmails.Checked = dt.Rows(0).Item("sync_emails_flag")
            End If
            If dt.Rows(0).Item("sync_events_flag") IsNot DBNull.Value Then
                chkSyncEvents.Checked = dt.Rows(0).Item("sync_events_flag")
            End If

            If dt.Rows(0).Item("flag_upload_attachment_on_server") IsNot DBNull.Value Then
                chkUploadAtt.Checked = dt.Rows(0).Item("flag_upload_attachment_on_server")
            Else
                chkUploadAtt.Checked = 0
            End If

            If dt.Rows(0).Item("flag_auto_sync_emails") IsNot DBNull.Value Then
                chkArchive.Checked = dt.Rows(0).Item("flag_auto_sync_emails")
            Else
                chkArchive.Checked = 0
            End If

            txtLastSyncContacts.Text = dt.Rows(0).Item("last_sync_contacts") & ""
            txtLastSyncEmails.Text = dt.Rows(0).Item("last_sync_emails") & ""
            txtLastSyncEvents.Text = dt.Rows(0).Item("last_sync_events") & ""

            ' These hidden copies of the last-sync text are what lnkSave_Click tests for
            ' emptiness.
            hdncontactsync.Value = txtLastSyncContacts.Text
            hdnemailsync.Value = txtLastSyncEmails.Text
            hdneventsync.Value = txtLastSyncEvents.Text


            ' A null client leaves both boxes unchecked, and "Entourage" checks Entourage. Any
            ' other text checks the alternative, and the contacts client below follows the same
            ' mapping.
            If dt.Rows(0).Item("mac_email_client") Is DBNull.Value Then
                chkEntourageEmail.Checked = False
                chkAppleMailEmail.Checked = False
            ElseIf dt.Rows(0).Item("mac_email_client") = "Entourage" Then
                chkEntourageEmail.Checked = True
                chkAppleMailEmail.Checked = False
            Else
                chkEntourageEmail.Checked = False
                chkAppleMailEmail.Checked = True
            End If

            If dt.Rows(0).Item("mac_contacts_client") Is DBNull.Value Then
                chkEntourageContacts.Checked = False
                chkAddrBookContacts.Checked = False
            ElseIf dt.Rows(0).Item("mac_contacts_client") = "Entourage" Then
                chkEntourageContacts.Checked = True
                chkAddrBookContacts.Checked = False
            Else
                chkEntourageContacts.Checked = False
                chkAddrBookContacts.Checked = True
            End If


            ' Unlike the email and contacts clients, a null events client checks iCal.
            If dt.Rows(0).Item("mac_events_client") Is DBNull.Value Then
                chkEntourageEvent.Checked = False
                chkiCalEvent.Checked = True
            ElseIf dt.Rows(0).Item("mac_events_client") = "Entourage" Then
                chkEntourageEvent.Checked = True
                chkiCalEvent.Checked = False
            Else
                chkEntourageEvent.Checked = False
                chkiCalEvent.Checked = True
            End If


            ' Appending "" makes a null value compare as empty text, so only the exact text
            ' "Outlook" checks the box.
            If (dt.Rows(0).Item("pc_client") & "") = "Outlook" Then
                chkOutlook.Checked = True
            Else
                chkOutlook.Checked = False
            End If

            txtOutlookFolder.Text = dt.Rows(0).Item("outlook_folder") & ""

            If Not dt.Rows(0).Item("email_signature_type") Is DBNull.Value Then
                ddType.SelectedValue = dt.Rows(0).Item("email_signature_type")
            End If

            ' The signature is HTML-encoded for display, and lnkSave_Click decodes it before
            ' saving, so the text round-trips.
            txtEmailSignature.Text = Server.HtmlEncode(dt.Rows(0).Item("email_signature") & "")
            txtScratchFolder.Text = dt.Rows(0).Item("sync_folder") & ""

        Else
            ' With no options row the id is cleared, so lnkSave_Click finds no match and inserts a
            ' new row.
            txtUserSyncOptionsID.Value = ""
            chkUseSync.Checked = False
            chkSyncContacts.Checked = False
            chkSyncEmails.Checked = False
            chkSyncEvents.Checked = False
            txtLastSyncContacts.Text = ""
            txtLastSyncEmails.Text = ""
            txtLastSyncEvents.Text = ""
            hdncontactsync.Value = ""
            hdnemailsync.Value = ""
            hdneventsync.Value = ""

            chkEntourageEmail.Checked = False
            chkAppleMailEmail.Checked = False
            chkEntourageContacts.Checked = False
            chkAddrBookContacts.Checked = False

            chkUploadAtt.Checked = False
            chkArchive.Checked = False
            chkEntourageEvent.Checked = False
            chkiCalEvent.Checked = False
            chkOutlook.Checked = False
            txtOutlookFolder.Text = ""
            ddType.SelectedValue = ""
            txtOutlookFolder.Text = ""
            txtScratchFolder.Text = ""
            txtEmailSignature.Text = ""

        End If

    End Sub
    ''' <summary>
    ''' Saves pending grid edits first, then builds a sync-options object from the controls. It
    ''' inserts the object when the loaded options id has no row, or updates that row otherwise. The
    ''' page is then refreshed so the controls show what was stored.
    ''' </summary>
    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click

        If gridUser.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim objSync As user_sync_options
        Dim sRet As String

        'Save the Users first
        If CType(hdngridUserUpdated.Value, Boolean) Then
            ' hdngridUserUpdated is reset after saving so the same grid edits are not saved again
            ' on the next click.
            pref_User_functions.gridUserUpdate(gridUser)
            hdngridUserUpdated.Value = False
        End If


        objSync = New user_sync_options

        ' In VB CInt(True) is -1, so Math.Abs maps checked to 1 and unchecked to 0.
        objSync.use_sync_flag = Math.Abs(CInt(chkUseSync.Checked))
        objSync.sync_contacts_flag = Math.Abs(CInt(chkSyncContacts.Checked))
        objSync.sync_emails_flag = Math.Abs(CInt(chkSyncEmails.Checked))
        objSync.sync_events_flag = Math.Abs(CInt(chkSyncEvents.Checked))
        objSync.sync_folder = txtScratchFolder.Text

        ' When a last-sync hidden value is non-empty, Date.MinValue is assigned to the matching
        ' property; an empty one leaves the property untouched.
        If Not String.IsNullOrEmpty(hdncontactsync.Value) Then
            objSync.last_sync_contacts = Date.MinValue
        End If
        If Not String.IsNullOrEmpty(hdnemailsync.Value) Then
            objSync.last_sync_emails = Date.MinValue

        End If
        If Not String.IsNullOrEmpty(hdneventsync.Value) Then
            objSync.last_sync_events = Date.MinValue

        End If

        ' Any state other than Entourage checked saves "AppleMail". For example, a record loaded
        ' with a null email client (both boxes unchecked) is saved as "AppleMail".
        If chkEntourageEmail.Checked Then
            objSync.mac_email_client = "Entourage"
        Else
            objSync.mac_email_client = "AppleMail"
        End If

        If chkEntourageContacts.Checked Then
            objSync.mac_contacts_client = "Entourage"
        Else
            objSync.mac_contacts_client = "AddrBook"

        End If


        If chkEntourageEvent.Checked Then
            objSync.mac_events_client = "Entourage"
        Else
            objSync.mac_events_client = "iCal"

        End If


        ' pc_client is only assigned when the box is checked; otherwise the object's default is
        ' kept.
        If chkOutlook.Checked Then
            objSync.pc_client = "Outlook"
        End If


        objSync.outlook_folder = txtOutlookFolder.Text

        objSync.email_signature_type = ddType.SelectedValue
        objSync.email_signature = Server.HtmlDecode(txtEmailSignature.Text)


        ' Gives the same 1/0 mapping as the Math.Abs form used for the other flags.
        objSync.flag_upload_attachment_on_server = If(chkUploadAtt.Checked, 1, 0)
        objSync.flag_auto_sync_emails = Math.Abs(CInt(chkArchive.Checked))

        ' The existence check uses the options id loaded by fp_fillControls. An empty id matches
        ' nothing and leads to the insert path.
        sRet = "SELECT user_sync_options_id FROM user_sync_options WHERE user_sync_options_id = '" & Replace(txtUserSyncOptionsID.Value, "'", "''") & "';"
        sRet = gf_ExecuteQueryScalar(sRet, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        If sRet = "" Then
            ' Cell 0 must hold a Guid in text form, or Guid.Parse throws before anything is
            ' inserted.
            objSync.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
            objSync.ol_client_id = CType(Session("gs_ol_client"), Integer)
            objSync.user_sync_options_id = Guid.NewGuid
            objSync.Insert_user_sync_options()
        Else
            ' The update targets the id returned by the existence query.
            objSync.Update_user_sync_options(System.Guid.Parse(sRet))

        End If

        ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)


        ' Rebinding reloads the grid and reads the options back from the database.
        fp_Refresh()

    End Sub

End Class
