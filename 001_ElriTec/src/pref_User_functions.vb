Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Guid

''' <summary>
''' Shared helpers behind a user-management preferences screen: they read account codes and cost
''' rates, keep per-user sync flags, and create, edit, delete and list user records shown in a
''' DataGrid. Grid edits go through gridUserUpdate, which enforces the paid-license limit and keeps
''' at least one administrator before saving. When a user's group changes, it deletes that user's
''' report and privilege rights and copies the new group's rights back in through
''' fp_Fill_Security_Group. InsertUser writes a new user, its HR row, sync options, contact, check
''' boxes, address tabs and communication rows, group rights, home panels and display name, in that
''' order. Most methods read the tenant id, the signed-in user id and the shared connection from the
''' HTTP session ("gs_ol_client", "gs_user_id", "cnGlobal"), so they only work inside a live
''' request.
''' </summary>
Public Class pref_User_functions
    ''' <summary>
    ''' Returns one string column "ID" per distinct account code, built as the name, the separator "
    ''' |. ", then the numeric id. For example, name "Travel" with id 12 gives "Travel |. 12".
    ''' Callers that need the id must split on that separator. Rows are sorted by name.
    ''' </summary>
    Public Shared Function gf_getAccountCodes() As DataTable
        Dim cls_native As New SQLNative
        Using cn As New SqlConnection(cls_native.ConnectionString)
            ' A newly created SqlConnection starts closed, so this opens it on every call; the
            ' Using block disposes it when the method returns.
            If (cn.State <> ConnectionState.Open) Then cn.Open()
            Dim cmd As SqlCommand = cn.CreateCommand()
            With cmd
                ' DISTINCT applies to the whole concatenated string, so two codes that share a
                ' name but have different ids still give two rows.
                .CommandText = "SELECT distinct name + ' |. ' + CONVERT(VARCHAR(50),account_code_id) as ID From account_code order by name asc "
                .CommandType = System.Data.CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
            End With
            Dim dtAccount_Code As DataTable

            dtAccount_Code = New DataTable("Account_code")

            Dim dataAdpater As SqlDataAdapter
            dataAdpater = New SqlDataAdapter(cmd)
            ' The adapter runs the command on the already open connection and leaves it open; the
            ' Using block closes it.
            dataAdpater.Fill(dtAccount_Code)
            ' The filled DataTable is disconnected from the connection, so callers can still read
            ' it after the Using block disposes the connection on return.
            Return dtAccount_Code

        End Using
    End Function
    ''' <summary>
    ''' Reads the user's cost_rate from user_hr, with a null rate turned into 0 by isnull. If no
    ''' user_hr row matches, ExecuteScalar returns Nothing and Decimal.Parse throws instead of
    ''' returning 0. If several rows match, only the first row's value is used.
    ''' </summary>
    Public Shared Function gf_GetCostRate(ByVal user_id As Guid) As Decimal
        Dim cls_native As New SQLNative
        Using cn As New SqlConnection(cls_native.ConnectionString)
            If (cn.State <> ConnectionState.Open) Then cn.Open()

            Dim cmd As SqlCommand = cn.CreateCommand()
            With cmd
                .CommandText = "SELECT isnull(cost_rate,0) FROM user_hr WHERE user_id = @user_id"
                .CommandType = System.Data.CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                .Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = user_id
            End With
            ' The scalar comes back as an Object and is converted to a string before parsing, so
            ' the parse follows the current culture's number format.
            Return Decimal.Parse(cmd.ExecuteScalar)
        End Using
    End Function
    ''' <summary>
    ''' Upserts one sync flag for a user. It first tries an UPDATE. If any row changed it returns 1,
    ''' otherwise it INSERTs a new row and returns that insert's row count. The table and key column
    ''' are picked by UsersyncType: event uses user_sync_event/event_id, contact uses
    ''' user_sync_contact/contact_id, and every other value uses user_sync_email/email_id. isActive
    ''' is stored in flag_for_search as an Int.
    ''' </summary>
    Public Shared Function gf_AddUpdateUserSyncOptions(ByVal user_id As Guid, ByVal syncid As String, ByVal UsersyncType As UserSync, ByVal isActive As Byte) As Integer
        Dim cls_native As New SQLNative

        ' Each call opens its own connection and uses no transaction, so the update and the
        ' following insert are two separate statements.
        Using cn As New SqlConnection(cls_native.ConnectionString)
            If (cn.State <> ConnectionState.Open) Then cn.Open()

            Dim cmd As SqlCommand = cn.CreateCommand()

            ' update in user_sync tables
            Dim TableName As String = If(UsersyncType = UserSync.event, "user_sync_event", If(UsersyncType = UserSync.contact, "user_sync_contact", "user_sync_email"))
            ' This must stay in step with TableName above, because the UPDATE pairs each table
            ' with the id column picked here.
            Dim syncidColumnName As String = If(UsersyncType = UserSync.event, "event_id", If(UsersyncType = UserSync.contact, "contact_id", "email_id"))
            With cmd
                ' The table and column names come only from the fixed strings chosen above; the
                ' flag, sync id and user id are passed as parameters.
                .CommandText = "update " & TableName & " set flag_for_search=@flag_for_search where " & syncidColumnName & " =@syncid and user_id=@user_id"
                .CommandType = System.Data.CommandType.Text
                .Transaction = Nothing
                .Parameters.Add("@flag_for_search", SqlDbType.Int).Value = isActive
                ' For the UPDATE, syncid is compared as NVarChar text. The inserts below convert
                ' it to a Guid for contacts and emails and to a Decimal for events, so syncid must
                ' be in the matching format or the parse throws before the insert runs.
                .Parameters.Add("@syncid", SqlDbType.NVarChar).Value = syncid
                .Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = user_id
            End With
            'if record exist then return
            If (cmd.ExecuteNonQuery() > 0) Then
                ' Returns 1 rather than the affected count, even when several rows matched the
                ' update.
                Return 1
            End If


            'if no data found then simply insert the record
            With cmd
                ' The command object is reused, so the UPDATE's parameters must be removed first.
                ' Otherwise they would stay attached next to the insert's own parameters.
                .Parameters.Clear()
                If (UsersyncType = UserSync.contact) Then ' for contacts
                    .CommandText = "insert into user_sync_contact(user_sync_contact_id,user_id,contact_id,flag_for_search) values(@user_sync_contact_id,@user_id,@contact_id,@flag_for_search)"
                    ' Each inserted row gets a new random primary key.
                    .Parameters.Add("@user_sync_contact_id", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                    .Parameters.Add("@contact_id", SqlDbType.UniqueIdentifier).Value = Guid.Parse(syncid)
                    .Parameters.Add("@flag_for_search", SqlDbType.Int).Value = isActive
                ElseIf (UsersyncType = UserSync.event) Then 'for Events

                    .CommandText = "insert into user_sync_event(user_sync_event_id,user_id,event_id,flag_for_search) values(@user_sync_event_id,@user_id,@event_id,@flag_for_search)"
                    .Parameters.Add("@user_sync_event_id", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                    ' Event ids are numeric, so here the sync id is parsed as a Decimal rather
                    ' than a Guid.
                    .Parameters.Add("@event_id", SqlDbType.Decimal).Value = Decimal.Parse(syncid)
                    .Parameters.Add("@flag_for_search", SqlDbType.Int).Value = isActive
                ElseIf (UsersyncType = UserSync.email) Then 'for Emails
                    ' The email insert has no flag_for_search column, so a newly created email row
                    ' does not store isActive; only the update path above sets the flag for
                    ' emails.
                    .CommandText = "insert into user_sync_email(user_sync_email_id,user_id,email_id) values(@user_sync_email_id,@user_id,@email_id)"
                    .Parameters.Add("@user_sync_email_id", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                    .Parameters.Add("@email_id", SqlDbType.UniqueIdentifier).Value = Guid.Parse(syncid)
                End If
                ' Added after the branches so every insert statement gets @user_id.
                .Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = user_id
                .CommandType = System.Data.CommandType.Text
                .Transaction = Nothing
            End With
            ' The return value is the number of rows inserted, normally 1.
            Return cmd.ExecuteNonQuery()
        End Using

    End Function

    ''' <summary>
    ''' Walks every grid row but acts only on rows whose hidden field "hdnRowChanged" holds
    ''' "RowChanged". Cells(0) holds the user id and Cells(1) holds the group id as last saved,
    ''' while chkLicensed and ddGroup hold the edited values. A row can be rejected by the license
    ''' limit, by a group change on the last administrator, or by unlicensing the last
    ''' administrator. bLimitReached makes sure only the first rejection message of a call is shown,
    ''' even if several rows are rejected.
    ''' </summary>
    Public Shared Sub gridUserUpdate(ByRef gridUser As DataGrid)
        Dim msg As String
        Dim i As Integer
        Dim cls_users As users
        Dim cls_user_security_report As user_security_report
        Dim cls_user_security_privilege As user_security_privilege
        Dim sGroupID As String
        Dim sSQL As String

        ' Shared by all three rejection cases, so one alert at most appears per call.
        Dim bLimitReached As Boolean = False

        For i = 0 To gridUser.Items.Count - 1
            If ((CType((gridUser.Items(i).FindControl("hdnRowChanged")), HiddenField).Value & "") = "RowChanged") Then
                ' The change flag is cleared before any check. A row that is rejected below is
                ' therefore not retried on the next call unless the user edits it again, and its
                ' controls have already been reset.
                CType((gridUser.Items(i).FindControl("hdnRowChanged")), HiddenField).Value = ""

                ' Runs only when a paid-user limit is set and the row is marked licensed. It
                ' counts licensed users other than this one. With a limit of 5 and 5 others
                ' licensed, 5 >= 5, so the box is unchecked and the row is skipped. With 4 others
                ' licensed, the user becomes the 5th and is saved.
                If (TimeLockRegLic.gvi_NumOfPaidUsers > 0 AndAlso CType((gridUser.Items(i).FindControl("chkLicensed")), System.Web.UI.WebControls.CheckBox).Checked) Then
                    ' This count has no is_deleted or status filter, so every licensed row apart
                    ' from this user counts toward the limit.
                    sSQL = "SELECT COUNT(*) FROM [user_table] WHERE is_licensed <> 0 AND user_id <> '" & gridUser.Items(i).Cells(0).Text & "';"
                    ' The scalar returned here is the licensed-user count, which Val turns into a
                    ' number for the comparison below.
                    sGroupID = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "integer")
                    If (Val(sGroupID) >= TimeLockRegLic.gvi_NumOfPaidUsers) Then
                        CType((gridUser.Items(i).FindControl("chkLicensed")), System.Web.UI.WebControls.CheckBox).Checked = False
                        msg = "Number of authorized users: " & CStr(TimeLockRegLic.gvi_NumOfPaidUsers) & vbCrLf
                        msg = msg & "Number of Users Marked as ElriTec Users: " & sGroupID & vbCrLf
                        msg += vbCrLf
                        msg += "If you would like to obtain additional user licenses, please " & vbCrLf
                        msg += "contact Example Vendor Inc. at (555) 010-0100 or via " & vbCrLf
                        msg += "email at sales@vendor.example" & vbCrLf
                        ' Every occurrence of the default product name in the message is replaced
                        ' with mdlGlobalDeclarations.gs_ProductMode.
                        msg = msg.Replace("ElriTec", mdlGlobalDeclarations.gs_ProductMode)

                        If Not bLimitReached Then
                            Alert.Show(msg)
                            bLimitReached = True
                        End If

                        ' Skipping here means nothing else on this row is saved, including a group
                        ' change made at the same time.
                        Continue For
                    End If
                End If


                ' On peut changer le group de tous le monde...
                'mais on ne peut pas changer le group du dernier Administrateur
                If (gridUser.Items(i).Cells(1).Text = "00000001-0000-0000-0000-000000000000") Then
                    ' C'est un Administrateur, on ne peut plus le toucher

                    ' On le remet à Administrateur
                    If (gridUser.Items(i).Cells(1).Text <> CType((gridUser.Items(i).FindControl("ddGroup")), System.Web.UI.WebControls.DropDownList).SelectedItem.Value) Then
                        ' On vérifie qu'il en reste au moins un autre
                        If (gf_IsLastAdministratorAccount(gridUser.Items(i).Cells(0).Text) = True) Then
                            ' Since it's the last user, we can't change his group
                            CType((gridUser.Items(i).FindControl("ddGroup")), System.Web.UI.WebControls.DropDownList).SelectedValue = "00000001-0000-0000-0000-000000000000"
                            ' Both the dropdown and the licensed box are restored, because
                            ' gf_IsLastAdministratorAccount counts only licensed administrators.
                            ' The guard above tests Cells(1), so this only applies to users whose
                            ' saved group is the administrator group id.
                            CType((gridUser.Items(i).FindControl("chkLicensed")), System.Web.UI.WebControls.CheckBox).Checked = True

                            ' VB strings have no escape sequences, so the two characters "\n"
                            ' reach Alert.Show unchanged.
                            msg = "The user account is the last Administrator account."
                            msg &= "\nWorkgroup of this user cannot be changed."
                            msg &= "\nYou need at least one Administrator account."

                            ' Shows a message only if no earlier row in this pass has already
                            ' shown one.
                            If Not bLimitReached Then
                                Alert.Show(msg)
                                bLimitReached = True
                            End If
                            ' The row keeps its stored group and license, and the update below is
                            ' skipped.
                            Continue For
                        End If
                    End If

                    ' On le remet à Licensed
                    If (CType((gridUser.Items(i).FindControl("chkLicensed")), System.Web.UI.WebControls.CheckBox).Checked = False) Then
                        ' On vérifie qu'il en reste au moins un autre
                        If (gf_IsLastAdministratorAccount(gridUser.Items(i).Cells(0).Text) = True) Then
                            ' Since it's the last user, we can't change his group
                            CType((gridUser.Items(i).FindControl("chkLicensed")), System.Web.UI.WebControls.CheckBox).Checked = True

                            ' Unlicensing is blocked in the same way as a group change: the box is
                            ' re-checked and the row is skipped, so the last active licensed
                            ' administrator stays licensed.
                            msg = "The user account is the last Administrator account."
                            msg &= "\nLicense of this user cannot be unset."
                            msg &= "\nYou need at least one Administrator account."

                            If Not bLimitReached Then
                                Alert.Show(msg)
                                bLimitReached = True
                            End If
                            Continue For
                        End If
                    End If
                End If


                ' Update
                cls_users = New users
                ' CInt(True) is -1 in VB, so Math.Abs maps a checked box to 1 and an unchecked box
                ' to 0.
                cls_users.is_licensed = Math.Abs(CInt(CType((gridUser.Items(i).FindControl("chkLicensed")), System.Web.UI.WebControls.CheckBox).Checked))
                cls_users.security_group_id = Guid.Parse(CType((gridUser.Items(i).FindControl("ddGroup")), System.Web.UI.WebControls.DropDownList).SelectedItem.Value)
                ' The update is keyed on the user id in Cells(0); Guid.Parse throws if that cell
                ' does not hold a GUID.
                cls_users.Update_users(Guid.Parse(gridUser.Items(i).Cells(0).Text))

                'reset the report and privileges rights 
                If (gridUser.Items(i).Cells(1).Text <> CType((gridUser.Items(i).FindControl("ddGroup")), System.Web.UI.WebControls.DropDownList).SelectedItem.Value) Then
                    ' Rights are reset only when the selected group differs from the saved group
                    ' in Cells(1). The order matters: the old per-user rows are deleted first and
                    ' the new group's rows are copied in afterwards, because deleting after the
                    ' copy would wipe the new rights.
                    cls_user_security_report = New user_security_report
                    cls_user_security_report.Delete_user_security_report_by_user_id(Guid.Parse(gridUser.Items(i).Cells(0).Text))

                    ' --  Delete User Privileges
                    cls_user_security_privilege = New user_security_privilege
                    cls_user_security_privilege.Delete_user_security_privilege_by_user_id(Guid.Parse(gridUser.Items(i).Cells(0).Text))

                    ' Copies every report and privilege right of the newly selected group into
                    ' per-user rows for this user.
                    fp_Fill_Security_Group(CType((gridUser.Items(i).FindControl("ddGroup")), System.Web.UI.WebControls.DropDownList).SelectedItem.Value, gridUser.Items(i).Cells(0).Text)
                    ' Cells(1) now holds the new group, so a later pass compares against the saved
                    ' group instead of resetting the rights again.
                    gridUser.Items(i).Cells(1).Text = CType((gridUser.Items(i).FindControl("ddGroup")), System.Web.UI.WebControls.DropDownList).SelectedItem.Value
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Counts other users who are not deleted, have status 'Active', are licensed and belong to the
    ''' administrator group id. The Boolean result is converted to the Integer return type, so it
    ''' gives -1 when no such user exists and 0 otherwise. A caller's "= True" test matches -1.
    ''' </summary>
    Public Shared Function gf_IsLastAdministratorAccount(ByVal pUserID As String) As Integer
        Dim sSQL As String
        Dim ldCount As Double

        ' Excluding pUserID means the user being edited never counts as the "other" administrator
        ' that would allow the change.
        sSQL = "SELECT COUNT(*) FROM [user_table] WHERE (is_deleted = 0 OR is_deleted IS NULL) AND status='" & CStr("Active") & "' AND is_licensed <> 0 AND security_group_id = '00000001-0000-0000-0000-000000000000' AND user_id <> '" & pUserID & "';"
        ldCount = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "integer")
        Return (ldCount = 0)
    End Function

    ''' <summary>
    ''' Handles a grid delete command. It returns 1 only when the user row was deleted and the
    ''' cleanup ran. It returns 0 when the target is the signed-in user or when Delete_users fails.
    ''' The last-administrator and online-link branches show an alert and end without a Return, so
    ''' the Integer function yields its default of 0 there too.
    ''' </summary>
    Public Shared Function gridUser_DeleteCommand(ByRef e As DataGridCommandEventArgs) As Integer
        Dim msg As String
        Dim reply As String
        Dim sSQL As String
        Dim ldCount As Double

        ' This repeats the gf_IsLastAdministratorAccount count inline. It does not check the
        ' target's own group, so any delete is refused whenever no other active licensed
        ' administrator exists.
        sSQL = "SELECT COUNT(*) FROM [user_table] WHERE (is_deleted = 0 OR is_deleted IS NULL) AND status='" & CStr("Active") & "' AND is_licensed <> 0 AND security_group_id = '00000001-0000-0000-0000-000000000000' AND user_id <> '" & e.Item.Cells(0).Text & "';"
        ldCount = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"), "integer")
        If (ldCount <= 0) Then ' There is no other Administrator license left
            msg = "This user account is the last Administrator account." & Chr(13)
            msg = msg & "This user cannot be deleted." & Chr(13)
            msg = msg & "You need at least one Administrator account." & Chr(13)
            Alert.Show(msg)
        Else
            ' The online-link check runs only when the session's MODE is "HOST".
            If HttpContext.Current.Session("MODE") = "HOST" Then
                'Verify if the user is linked to Online.
                sSQL = "SELECT onlineactid FROM [user_table] WHERE user_id = '" & e.Item.Cells(0).Text & "';"
                reply = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                ' Any non-empty onlineactid blocks the delete.
                If (reply <> "") Then
                    ' This user is linked to ElriTec Online
                    msg = "This user is linked to ElriTec Online." & Chr(13)
                    msg = msg & "This user cannot be deleted." & Chr(13)
                    Alert.Show(msg)
                    Exit Function
                End If
            End If


            'exit if the user is a current user
            Dim cls_users As New users

            ' The signed-in user cannot delete their own account. This returns 0 without showing a
            ' message.
            If e.Item.Cells(0).Text = HttpContext.Current.Session("gs_user_id") Then
                Return 0
            Else
                ' Dependent rows are removed only after the user row delete succeeds: report
                ' rights, then privileges, then home panel rows.
                If cls_users.Delete_users(Guid.Parse(e.Item.Cells(0).Text)) = True Then
                    Dim cls_user_security_report As New user_security_report
                    Dim cls_user_security_privilege As New user_security_privilege
                    Dim ClsHomedetails As New home


                    cls_user_security_report.Delete_user_security_report_by_user_id(Guid.Parse(e.Item.Cells(0).Text)) ' Delete Reports rights and privileges
                    cls_user_security_privilege.Delete_user_security_privilege_by_user_id(Guid.Parse(e.Item.Cells(0).Text))
                    ClsHomedetails.Delete_homeUserDetails(Guid.Parse(e.Item.Cells(0).Text))  'Delete homedetails of the user
                    Return 1
                Else
                    Return 0
                End If

            End If

        End If

    End Function
    ''' <summary>
    ''' Copies a security group's report rights and privilege rights into per-user rows for one
    ''' user. It only inserts and never deletes. Callers either delete the old rows first
    ''' (gridUserUpdate) or call it for a brand-new user (InsertUser). A group with no rows inserts
    ''' nothing.
    ''' </summary>
    Public Shared Sub fp_Fill_Security_Group(ByVal lsGroupID As String, ByVal lsUserID As String)
        Dim sSQL As String = ""
        Dim rsReport As DataTable
        Dim rsPrivilege As DataTable
        Dim rsItem As DataRow
        Dim rsPrivilegeItem As DataRow
        Dim cls_user_security_privilege As user_security_privilege
        Dim cls_user_security_report As user_security_report

        ' Round-tripping through Guid.Parse rewrites the id in standard hyphenated lowercase form
        ' and throws on text that is not a GUID before any SQL runs.
        lsGroupID = Guid.Parse(lsGroupID).ToString()
        sSQL = "SELECT report_id, [is_allowed] FROM [security_group_report] WHERE [security_group_id] = '" & lsGroupID & "';"
        rsReport = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        ' One object is reused for every row. A fresh users_security_report_id is assigned on each
        ' pass so every inserted row gets its own key.
        cls_user_security_report = New user_security_report

        For Each rsItem In rsReport.Rows
            With cls_user_security_report
                .user_id = Guid.Parse(lsUserID)
                .users_security_report_id = Guid.NewGuid()
                .report_id = CType(rsItem("report_id"), Guid)
                .ol_client_id = HttpContext.Current.Session("gs_ol_client")
                ' A null or empty is_allowed becomes 0; any other value is copied as is.
                .is_allowed = If((rsItem("is_allowed") & "") = "", 0, rsItem("is_allowed"))
                .Insert()
            End With
        Next

        ' Same copy pattern as the reports above, this time for privileges.
        sSQL = "SELECT security_privilege_id, [is_allowed] FROM security_group_privilege WHERE [security_group_id] = '" & lsGroupID & "';"
        rsPrivilege = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        cls_user_security_privilege = New user_security_privilege
        For Each rsPrivilegeItem In rsPrivilege.Rows
            With cls_user_security_privilege
                .user_id = Guid.Parse(lsUserID)
                .user_security_privilege_id = Guid.NewGuid()
                .security_privilege_id = CType(rsPrivilegeItem("security_privilege_id"), Guid)
                .ol_client_id = HttpContext.Current.Session("gs_ol_client")
                ' A null or empty privilege is_allowed also defaults to 0.
                .is_allowed = If((rsPrivilegeItem("is_allowed") & "") = "", 0, rsPrivilegeItem("is_allowed"))
                .Insert_user_security_privilege()
            End With
        Next

    End Sub
    ''' <summary>
    ''' Inserts one home panel row for the user for each row in home_master. Six panel names are
    ''' marked as system panels (flag_system 1), and all others get 0. Nothing is inserted if the
    ''' query returns no table.
    ''' </summary>
    Public Shared Sub fp_Fill_Homedetails(ByVal sUserId As String)
        '*****************************************************************
        '' FOR home DETAILS
        Dim sSQL As String = ""
        Dim rs As DataTable
        sSQL = "SELECT home_master_id,form_name FROM home_master;"
        rs = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        ' One home object is reused, with a new home_id set on each pass before Insert_home.
        Dim ClsHome As New home

        If Not (rs Is Nothing) Then
            For Each dataItem In rs.Rows
                ClsHome.home_id = Guid.NewGuid()
                ClsHome.user_id = Guid.Parse(sUserId)
                ' A null form_name becomes "", which matches none of the names below, so the row
                ' gets flag_system 0.
                ClsHome.home_name = dataItem("form_name") & ""
                ClsHome.home_master_id = If(dataItem("home_master_id") Is Nothing, Guid.Empty, dataItem("home_master_id"))
                If ClsHome.home_name.ToString = "News" Then
                    ClsHome.flag_system = 1
                ElseIf ClsHome.home_name.ToString = "TimeExpense" Then
                    ClsHome.flag_system = 1
                ElseIf ClsHome.home_name.ToString = "Appointments" Then
                    ClsHome.flag_system = 1
                ElseIf ClsHome.home_name.ToString = "ToDo" Then
                    ClsHome.flag_system = 1
                ElseIf ClsHome.home_name.ToString = "Invoicing" Then
                    ClsHome.flag_system = 1
                ElseIf ClsHome.home_name.ToString = "Profitability" Then
                    ClsHome.flag_system = 1
                Else
                    ClsHome.flag_system = 0
                End If

                ClsHome.ol_client_id = HttpContext.Current.Session("gs_ol_client").ToString
                ClsHome.Insert_home()
            Next
        End If

    End Sub
    ''' <summary>
    ''' Creates a complete new user in a fixed order. Ids for the HR row, sync options and contact
    ''' are generated on cls_users up front so the child rows can reuse them. The company row
    ''' (dtTable.Rows(0)) and a default security group must exist. The group id is parsed before
    ''' Insert_users runs, so a missing group stops the method before any row is written.
    ''' </summary>
    Public Shared Sub InsertUser(ByVal sUserName As String, ByVal sInitials As String, ByVal sLoginName As String, ByVal sPassword As String)

        ' Retrieve Company info
        Dim sSQL As String
        Dim cls_contact As Contact
        Dim cls_contact_field As Contact
        Dim dtTable As DataTable
        Dim dtCheckBoxes As DataTable
        Dim dtAddress As DataTable
        Dim ds_dt As DataTable
        Dim dsData As DataTable

        Dim sSecurity_group As String
        Dim sWebMapUrlID As String

        ' These communication types are applied to every address tab further down: each tab gets
        ' one communication row per type.
        ds_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), "SELECT * FROM pref_communication_types WHERE addflag <> 0;")


        ' Get the company info from the company
        sSQL = "SELECT state,city,company_name,address1 ,zip ,id ,address2,email,fax,country FROM ol_client WHERE ol_client_id=" & HttpContext.Current.Session("gs_ol_client") & ";"
        ' Row 0 of this table supplies the contact's company name and the address of the "Work"
        ' tab.
        dtTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)

        ' Get the default Security Group
        sSQL = "SELECT security_group_id FROM security_group WHERE is_default <> 0 AND ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & ";"
        ' Parsed with Guid.Parse further down, so this must return a GUID string.
        sSecurity_group = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))

        ' Assign a webmap URL to the user
        sWebMapUrlID = gf_ExecuteQueryScalar("SELECT [vl_values_id] FROM [value_lists_values] WHERE [vl_id] = 22 AND name = 'Google Maps' AND ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & ";", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))

        Dim cls_users As New users
        cls_users.clc_user_name = sUserName
        cls_users.initials = sInitials
        cls_users.user_logon = sLoginName
        cls_users.user_password = sPassword
        ' New users start with a weekly calendar view and a 7-day to-do look-ahead.
        cls_users.calendar_view = "Weekly"
        cls_users.todo_look_ahead = 7
        ' The map setting is only assigned when the lookup returned text; otherwise it keeps the
        ' users object's default.
        If sWebMapUrlID <> "" Then cls_users.web_map_url_id = Guid.Parse(sWebMapUrlID)
        cls_users.user_id = Guid.NewGuid()
        cls_users.ol_client_id = HttpContext.Current.Session("gs_ol_client")
        cls_users.security_group_id = Guid.Parse(sSecurity_group)
        cls_users.user_hr_id = Guid.NewGuid()
        cls_users.user_sync_options_id = Guid.NewGuid()
        cls_users.contact_id = Guid.NewGuid()
        cls_users.is_active = 1
        cls_users.status = "Active"
        cls_users.time_project_vl_format = 1
        Dim getSkype As String = gf_ExecuteQueryScalar("SELECT use_skype FROM preferences_user_defaults WHERE ol_client_id = '" & HttpContext.Current.Session("gs_ol_client") & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        ' Takes use_skype from the tenant's user defaults and falls back to 0 when the query
        ' returns nothing.
        cls_users.skype_default_option = If(getSkype <> "", getSkype, 0)
        cls_users.flag_maintain_state = 1

        ' The user row is inserted first, and the HR, sync and contact rows below reuse its ids.
        cls_users.Insert_users()

        Dim cls_user_hr As New user_hr

        cls_user_hr.time_expense_slip_date_option = "Current Date"
        cls_user_hr.time_expense_slip_proj_option = "Blank"
        cls_user_hr.time_expense_slip_emp_option = "Current User"
        cls_user_hr.time_expense_slip_type_option = "Time"
        ' The first and seventh required-hours slots are 0 and the five slots between are 8 each,
        ' 40 hours in total.
        cls_user_hr.req_hours1 = 0
        cls_user_hr.req_hours2 = 8
        cls_user_hr.req_hours3 = 8
        cls_user_hr.req_hours4 = 8
        cls_user_hr.req_hours5 = 8
        cls_user_hr.req_hours6 = 8
        cls_user_hr.req_hours7 = 0
        cls_user_hr.is_te_prefilled = 1

        ' -- FILL useR RECORD WITH DATA FROM Locale Preferences (If they exist)
        Dim sUser As String
        sUser = "SELECT * FROM preferences_user_defaults WHERE ol_client_id = '" & HttpContext.Current.Session("gs_ol_client") & "';"
        dsData = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sUser)

        If Not (dsData Is Nothing) AndAlso (dsData.Rows.Count > 0) Then
            ' Rates are taken from the first defaults row. A null or empty column becomes 0.
            ' bill_rate comes from the charge_rate column.
            cls_user_hr.bill_rate = CDbl(If(dsData.Rows(0).Item("charge_rate") & "" <> "", dsData.Rows(0).Item("charge_rate"), 0))
            cls_user_hr.cost_rate = CDbl(If(dsData.Rows(0).Item("cost_rate") & "" <> "", dsData.Rows(0).Item("cost_rate"), 0))
            cls_user_hr.dpe_salary = CDbl(If(dsData.Rows(0).Item("dpe_salary") & "" <> "", dsData.Rows(0).Item("dpe_salary"), 0))
            cls_user_hr.dse_salary = CDbl(If(dsData.Rows(0).Item("dse_salary") & "" <> "", dsData.Rows(0).Item("dse_salary"), 0))
        Else
            ' Without any defaults row, all four amounts are 0.
            cls_user_hr.dse_salary = 0
            cls_user_hr.dpe_salary = 0
            cls_user_hr.bill_rate = 0
            cls_user_hr.cost_rate = 0
        End If


        cls_user_hr.user_id = cls_users.user_id
        cls_user_hr.ol_client_id = HttpContext.Current.Session("gs_ol_client")
        ' Reuses the id already stored on the user row, so the user record and the HR record point
        ' to the same id.
        cls_user_hr.user_hr_id = cls_users.user_hr_id
        cls_user_hr.Insert_user_hr()


        Dim cls_user_sync As New user_sync_options

        cls_user_sync.mac_contacts_client = "AddrBook"
        cls_user_sync.mac_events_client = "iCal"
        cls_user_sync.email_signature_type = "Text"
        cls_user_sync.sync_emails_flag = 1
        cls_user_sync.use_sync_flag = 1
        cls_user_sync.mac_email_client = "AppleMail"
        cls_user_sync.pc_client = "Outlook"
        cls_user_sync.flag_attachments_encoded = 1
        cls_user_sync.user_id = cls_users.user_id
        cls_user_sync.ol_client_id = HttpContext.Current.Session("gs_ol_client")
        ' As with the HR row, the sync options id comes from the value already stored on the user.
        cls_user_sync.user_sync_options_id = cls_users.user_sync_options_id
        cls_user_sync.Insert_user_sync_options()

        ''insert a contact record

        cls_contact = New Contact

        ' The contact id was stored on the user row, which ties the user to this contact.
        cls_contact.contact_id = cls_users.contact_id
        cls_contact.contact_name = sUserName
        cls_contact.ol_client_id = HttpContext.Current.Session("gs_ol_client")
        cls_contact.company_name = dtTable.Rows(0).Item("company_name") & ""
        cls_contact.category = ""
        cls_contact.user_id = cls_users.user_id
        cls_contact.account_number = ""

        If (sUserName.Contains(" ")) Then
            ' Only the first word becomes first_name and only the second becomes last_name; any
            ' further words are dropped. For example, "First Middle Last" gives first "First" and
            ' last "Middle". A double space gives an empty second part, so last_name is "".
            cls_contact.first_name = sUserName.Split(" ")(0) & ""
        Else
            cls_contact.first_name = sUserName
        End If

        cls_contact.last_name = If(sUserName.Contains(" "), sUserName.Split(" ")(1), "")

        ' Each name part is cut to 50 characters.
        If (cls_contact.first_name.ToString.Length > 50) Then
            cls_contact.first_name = cls_contact.first_name.Substring(0, 50)
        End If

        If (cls_contact.last_name.ToString.Length > 50) Then
            cls_contact.last_name = cls_contact.last_name.Substring(0, 50)
        End If
        cls_contact.name_suffix = ""
        cls_contact.clc_contact_name_display = sUserName
        cls_contact.clc_sync_method = "Outlook"
        cls_contact.misc_comments = ""
        cls_contact.misc_keywords = ""
        cls_contact.misc_referred = ""
        cls_contact.misc_assignedto = System.Guid.Empty
        cls_contact.create_date = DateTime.UtcNow
        cls_contact.modify_date = DateTime.UtcNow
        ' The creator and modifier are the signed-in user, so the session must hold a valid GUID
        ' in gs_user_id.
        cls_contact.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
        cls_contact.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
        cls_contact.clc_account_balance = 0
        cls_contact.old_fmp_id = System.Guid.NewGuid
        cls_contact.clc_primary_communication = ""
        cls_contact.clc_retainer_balance = 0
        cls_contact.Create()

        ''to insert a CheckBoxDetails

        cls_contact_field = New Contact
        ' Creates one unselected, visible check-box row for each entry in value list 20. Every row
        ' gets sort_order 1, whatever the list's own order is.
        dtCheckBoxes = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), "SELECT vl_values_id,sort_order,description,0 AS is_selected FROM value_lists_values  WHERE vl_id= 20 ORDER BY description DESC ")
        Dim i As Integer

        For i = 0 To dtCheckBoxes.Rows.Count - 1

            ' The same object is reused, and each pass gets a new contact_check_box_id before the
            ' insert.
            cls_contact_field.contact_check_box_id = System.Guid.NewGuid
            cls_contact_field.contact_id = cls_contact.contact_id
            cls_contact_field.is_selected = 0
            cls_contact_field.is_visible = 1
            cls_contact_field.ol_client_id = HttpContext.Current.Session("gs_ol_client")
            cls_contact_field.sort_order = 1
            cls_contact_field.vl_values_id = If(dtCheckBoxes.Rows(i).Item("vl_values_id") Is Nothing, Guid.Empty, dtCheckBoxes.Rows(i).Item("vl_values_id"))
            cls_contact_field.InsertCheckBoxDtails()
        Next i



        ''to Insert Contact Address Details
        sSQL = "SELECT rank() OVER (ORDER BY sort_order) as tab_number, convert(varchar(100),[value_lists_values].description) AS name"
        ' Value list 19 supplies the address tab names. The rank column is only used for ordering;
        ' tab_number is assigned by the counter below.
        sSQL = sSQL & " from  [value_lists_values] WHERE vl_id=19 order by tab_number "
        dtAddress = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        If (Not dtAddress Is Nothing) Then

            ' The counter is only advanced for tabs that are actually inserted. For example, names
            ' "Work", "", "Home" give Work tab 1 and Home tab 2.
            Dim count As Integer = 1
            Dim cls_home_address_details As New ContactAddressdetails
            Dim dataItem

            For Each dataItem In dtAddress.Rows


                cls_home_address_details.tab_name = dataItem("name") & ""
                ' Blank tab names are skipped before any field or counter changes.
                If String.IsNullOrEmpty(cls_home_address_details.tab_name) Then
                    Continue For
                End If

                cls_home_address_details.address_id = Guid.NewGuid
                ' The address uses local time (Now and Today at midnight), while the contact above
                ' uses UtcNow.
                cls_home_address_details.modify_date = Now
                cls_home_address_details.billing_flag = 0
                cls_home_address_details.create_date = DateTime.Today
                cls_home_address_details.directory_flag = 0
                cls_home_address_details.sync_flag = 0
                cls_home_address_details.first_name = cls_contact.first_name
                cls_home_address_details.middle_initial = cls_contact.middle_initial
                cls_home_address_details.last_name = cls_contact.last_name
                cls_home_address_details.created_by_id = Guid.Empty
                cls_home_address_details.modified_by_id = Guid.Empty
                cls_home_address_details.qblinkid = ""
                cls_home_address_details.contact_id = cls_users.contact_id
                cls_home_address_details.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                cls_home_address_details.tab_number = count
                cls_home_address_details.company_name = dtTable.Rows(0).Item("company_name") & ""
                ' The comparison ignores case, so "work" and "WORK" also get the company's street,
                ' city, state, zip and country.
                If (cls_home_address_details.tab_name.ToUpper = "WORK") Then
                    cls_home_address_details.address1 = dtTable.Rows(0).Item("address1") & ""
                    cls_home_address_details.address2 = dtTable.Rows(0).Item("address2") & ""
                    cls_home_address_details.state = dtTable.Rows(0).Item("state") & ""
                    cls_home_address_details.city = dtTable.Rows(0).Item("city") & ""
                    cls_home_address_details.zip = dtTable.Rows(0).Item("zip") & ""
                    cls_home_address_details.country = dtTable.Rows(0).Item("country") & ""
                End If
                ' Each communication row inserted below points to this address through its
                ' address_id.
                cls_home_address_details.InsertAddressDetails()
                count = count + 1

                ' Each address tab gets one communication row for each type in ds_dt. For example,
                ' 2 tabs and 3 types give 6 rows.
                If ds_dt IsNot Nothing AndAlso ds_dt.Rows.Count > 0 Then
                    For m = 0 To ds_dt.Rows.Count - 1
                        Dim ContactCommunicationDetails As New ContactCommunicationDetails
                        ContactCommunicationDetails.communication_id = System.Guid.NewGuid
                        If ds_dt.Rows(m).Item("communication_type_id").ToString() <> String.Empty Then
                            ' The type id is only assigned when the column text is non-empty;
                            ' otherwise it keeps the new object's default.
                            ContactCommunicationDetails.communication_type_id = If(ds_dt.Rows(m).Item("communication_type_id") Is Nothing, Guid.Empty, CType(ds_dt.Rows(m).Item("communication_type_id"), Guid))
                        End If
                        ContactCommunicationDetails.contact_id = cls_users.contact_id
                        ContactCommunicationDetails.description = ""
                        ContactCommunicationDetails.[extension] = ""
                        ContactCommunicationDetails.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                        ContactCommunicationDetails.address_id = cls_home_address_details.address_id
                        ' The order of communication rows follows the type's own sort_order.
                        ContactCommunicationDetails.sort_order = ds_dt.Rows(m).Item("sort_order")
                        ContactCommunicationDetails.shuffle = 0
                        If ds_dt.Rows(m).Item("system_type_id").ToString() <> String.Empty Then
                            ' Like the type id, system_type_id is only set when the column has a
                            ' value.
                            ContactCommunicationDetails.system_type_id = ds_dt.Rows(m).Item("system_type_id")
                        End If
                        ContactCommunicationDetails.qblinkid = ""
                        ContactCommunicationDetails.InsertCommunicatDetails()
                    Next

                End If

            Next

        End If

        ' Fill User Secdurity Group
        fp_Fill_Security_Group(sSecurity_group, cls_users.user_id.ToString)
        ' Fill homedetails

        fp_Fill_Homedetails(cls_users.user_id.ToString)
        'to set user_name_display_format


        gpSet_user_name_display_format(cls_contact.user_id.ToString())

        ' Clears the grid's selected index and stores the new user's id as the selected user in
        ' the session.
        HttpContext.Current.Session("gridUser_SelectedIndex") = -1
        HttpContext.Current.Session("gridUser_SelectedUserID") = cls_users.user_id.ToString()

    End Sub
    ''' <summary>
    ''' sUserDetails is a caret-separated string: field 0 is the user name and field 2 is the login
    ''' (field 1 is not read). The string must have at least three fields or the Split index throws.
    ''' Only rows with is_deleted IS NULL count as taken. The method returns "" when neither value
    ''' is taken. If both are taken, the login message replaces the name message.
    ''' </summary>
    Public Shared Function gf_ValidateUser(ByVal sUserDetails As String) As String
        Dim StrError As String = ""
        Dim sSQL, exsit As String

        sSQL = "SELECT Count(U.user_id) FROM [user_table] U WHERE U.ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " AND U.clc_user_name = '"
        ' gf_CleanString is applied before the split for the query, while the messages quote the
        ' raw input.
        sSQL = sSQL & gf_CleanString(sUserDetails).Split("^"c)(0) & "' AND U.is_deleted IS NULL"
        exsit = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        ' The scalar arrives as a string and is converted to a number for the > 0 comparison.
        If (exsit > 0) Then StrError = "The user name " & sUserDetails.Split("^"c)(0) & " is already in use with another user account. \nPlease enter a distinct user name."

        sSQL = "SELECT Count(U.user_id) FROM [user_table] U WHERE U.ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " AND U.user_logon = '"
        sSQL = sSQL & gf_CleanString(sUserDetails).Split("^"c)(2) & "' AND U.is_deleted IS NULL"
        exsit = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        If (exsit > 0) Then StrError = "The user login " & sUserDetails.Split("^"c)(2) & " is already in use with another user account. \nPlease enter a distinct user login."

        Return (StrError)

    End Function

    ''' <summary>
    ''' Builds the user's display name from the locale pattern and writes it to
    ''' user_table.clc_user_name. The supported tokens are {firstname}, {lastname}, {first-initial},
    ''' {last-initial} and {middle-initial}. For example, pattern "{lastname}, {firstname}" with
    ''' first "Jo" and no last name gives ", Jo", which the comma trimming turns into "Jo". A
    ''' deleted user gets "{Deleted}" instead.
    ''' </summary>
    Public Shared Sub gpSet_user_name_display_format(ByVal pID As String)
        Dim strpreferences, strfirstname, strlastname, strmiddleinitial, strfirstinitial, strlastinitial, strnamedisplayformat As String
        Dim daHomeDetails As SqlClient.SqlDataAdapter
        Dim dataset As System.Data.DataTable
        Dim dr As DataRow

        strpreferences = ""
        strfirstname = ""
        strfirstinitial = ""
        strlastname = ""
        strlastinitial = ""
        strmiddleinitial = ""
        strnamedisplayformat = ""
        dataset = New DataTable()

        strpreferences = gf_GetPreferenceLocaleValue("user_name_display_format")
        ' A blank pattern falls back to the first name alone.
        If strpreferences.Trim() = "" Then
            strpreferences = "{firstname}"
        End If
        ' The join matches both user_id and contact_id, so only the contact linked to the user row
        ' is read.
        Dim sSQL = "SELECT U.user_id,clc_user_name, first_name, last_name,middle_initial, is_deleted FROM contact C INNER JOIN user_table U ON C.user_id = U.user_id AND C.contact_id = U.contact_id WHERE C.user_id = '" & pID & "';"
        daHomeDetails = New Data.SqlClient.SqlDataAdapter(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        daHomeDetails.Fill(dataset)
        If Not dataset Is Nothing Then


            If dataset.Rows.Count > 0 Then
                ' Only the first matching row is used.
                dr = dataset.Rows(0)
                strnamedisplayformat = strpreferences
                If dr("first_name").ToString() <> "" Then
                    strfirstname = dr("first_name").ToString()
                    ' The initial is the first character of the name.
                    strfirstinitial = dr("first_name").ToString().ElementAt(0)
                End If
                If dr("middle_initial").ToString() <> "" Then
                    strmiddleinitial = dr("middle_initial")
                End If
                If dr("last_name").ToString() <> "" Then
                    strlastname = dr("last_name").ToString()
                    strlastinitial = dr("last_name").ToString().ElementAt(0)
                End If
                strnamedisplayformat = strnamedisplayformat.Replace("{firstname}", strfirstname)
                strnamedisplayformat = strnamedisplayformat.Replace("{lastname}", strlastname)
                strnamedisplayformat = strnamedisplayformat.Replace("{first-initial}", strfirstinitial)
                strnamedisplayformat = strnamedisplayformat.Replace("{last-initial}", strlastinitial)
                strnamedisplayformat = strnamedisplayformat.Replace("{middle-initial}", strmiddleinitial)
                strnamedisplayformat = strnamedisplayformat.Trim()
                ' Only one comma is removed at each end. This handles a missing name part that
                ' leaves its separator at the edge.
                If strnamedisplayformat.StartsWith(",") = True Then
                    strnamedisplayformat = strnamedisplayformat.Substring(1).Trim
                End If
                If strnamedisplayformat.EndsWith(",") Then
                    strnamedisplayformat = strnamedisplayformat.Substring(0, strnamedisplayformat.Length - 1).Trim

                End If
                ' When is_deleted reads as "1", the built name is replaced by the fixed text
                ' "{Deleted}".
                If dr("is_deleted").ToString() = "1" Then
                    strnamedisplayformat = "{Deleted}"
                End If


                ' If the pattern produced an empty string, the stored name is left unchanged.
                If strnamedisplayformat.Trim() <> "" Then
                    ' The N prefix makes the value a Unicode literal, so non-ASCII names are
                    ' stored intact.
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE user_table SET clc_user_name = N'" & gf_CleanString(strnamedisplayformat) & "' WHERE user_id = '" & dr("user_id").ToString() & "'")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' When chkFilter is checked, builds the WHERE clause from a name starts-with filter and a name
    ''' contains filter (joined by OR or AND), the status boxes joined by OR, and the group
    ''' dropdown; otherwise it lists all users. Deleted users are always excluded. When
    ''' AccessPreferences is False, only the signed-in user is listed. If a filter matches no one,
    ''' the filter box is unchecked and the method calls itself once more, now on the unfiltered
    ''' path. The filter state is then saved to the session and the grid is bound.
    ''' </summary>
    Public Shared Sub bindGridUser(ByRef gridUser As DataGrid, ByRef chkFilter As CheckBox, ByRef txtStart As TextBox, ByRef txtContains As TextBox, ByRef ddOrAnd As DropDownList, ByRef chkActive As CheckBox, ByRef chkOnLeave As CheckBox, ByRef chkTerminated As CheckBox, ByRef ddFGroup As DropDownList, Optional ByRef bFirstLoad As Boolean = False, Optional ByRef ViewState_OrderBy As String = "clc_user_name")

        Dim sSQL As String
        Dim sSQLCmdName As String = ""
        Dim sSQLCmdStatus As String = ""
        Dim rsUser As DataTable

        sSQLCmdName = ""
        sSQLCmdStatus = ""

        If chkFilter.Checked Then
            sSQL = "SELECT user_id, clc_user_name, is_licensed, status, security_group_id, contact_id  FROM [user_table] WHERE 1=1 "

            ' Name Filter Starts With
            If (txtStart.Text.Trim <> "") Then sSQLCmdName = " ( clc_user_name LIKE '" & txtStart.Text.Replace("'", "''") & "%' "
            ' The connector is only added when both name filters have text. The contains test here
            ' uses the untrimmed text while the one below trims it.
            If ((txtStart.Text.Trim <> "") And (txtContains.Text <> "")) Then sSQLCmdName = sSQLCmdName & " " & If(String.Equals(ddOrAnd.SelectedItem.Value.Trim(), "OR", StringComparison.OrdinalIgnoreCase), "OR", "AND") & " "

            ' Name Filter Contains
            If (txtContains.Text.Trim <> "") Then sSQLCmdName = sSQLCmdName & " clc_user_name LIKE '%" & txtContains.Text.Replace("'", "''") & "%' "
            ' The parenthesis opened by the starts-with clause is closed here on the same
            ' condition, so the two always balance. For example, start "Ab", contains "x" and OR
            ' give "( clc_user_name LIKE 'Ab%' OR clc_user_name LIKE '%x%' )".
            If (txtStart.Text.Trim <> "") Then sSQLCmdName = sSQLCmdName & " ) "

            'Status Filter
            If (chkActive.Checked = True) Then
                ' The first checked status opens " AND ( " and each later one adds " OR ". Active
                ' plus Terminated gives " AND ( Status = 'Active' OR Status = 'Terminated' ) ".
                sSQLCmdStatus = sSQLCmdStatus & " AND ( "
                sSQLCmdStatus = sSQLCmdStatus & " Status = 'Active' "
            End If
            If (chkOnLeave.Checked = True) Then
                If (sSQLCmdStatus <> "") Then
                    sSQLCmdStatus = sSQLCmdStatus & " OR "
                Else
                    sSQLCmdStatus = sSQLCmdStatus & " AND ( "
                End If
                sSQLCmdStatus = sSQLCmdStatus & " Status = 'On Leave' "
            End If
            If (chkTerminated.Checked = True) Then
                If (sSQLCmdStatus <> "") Then
                    sSQLCmdStatus = sSQLCmdStatus & " OR "
                Else
                    sSQLCmdStatus = sSQLCmdStatus & " AND ( "
                End If
                sSQLCmdStatus = sSQLCmdStatus & " Status = 'Terminated' "
            End If
            If (sSQLCmdStatus <> "") Then sSQLCmdStatus = sSQLCmdStatus & " ) "

            ' Security Group 
            If (ddFGroup.SelectedValue <> Guid.Empty.ToString) Then
                ' A dropdown value equal to Guid.Empty means all groups; any other value is parsed
                ' and added as an AND condition.
                sSQLCmdStatus = sSQLCmdStatus & " AND security_group_id = '" & Guid.Parse(ddFGroup.SelectedItem.Value).ToString() & "' "
            End If

            'Combine Filters
            If (sSQLCmdName <> "") Then sSQL = sSQL & " AND " & sSQLCmdName
            If (sSQLCmdStatus <> "") Then
                ' Dangling "AND"s are trimmed from both ends before the status and group clause is
                ' wrapped in " AND ( ... )".
                If (sSQLCmdStatus.Trim.EndsWith("AND")) Then sSQLCmdStatus = sSQLCmdStatus.Substring(0, sSQLCmdStatus.Length - 4)
                If (sSQLCmdStatus.Trim.StartsWith("AND")) Then sSQLCmdStatus = sSQLCmdStatus.Trim.Substring(3)
                sSQL = sSQL & " AND (" & sSQLCmdStatus & ")"
            End If

            ' bFirstLoad is passed by reference, so the caller sees it set to True whenever the
            ' filtered path runs.
            bFirstLoad = True
        Else
            sSQL = "SELECT user_id, clc_user_name, is_licensed, status, security_group_id, contact_id   FROM [user_table] "
        End If

        sSQL = If(sSQL.EndsWith("WHERE "), sSQL.Replace("where ", " "), sSQL)
        sSQL = If(sSQL.EndsWith("AND "), sSQL.Substring(0, sSQL.Length - 4), sSQL)

        ' If Preferences Access is set to No, we must show only the Current user
        If (HttpContext.Current.Session("AccessPreferences") = False) Then
            ' The unfiltered query has no WHERE, so the user restriction opens one there.
            If (sSQL.Contains("WHERE")) Then
                sSQL = sSQL & " AND user_id = '" & HttpContext.Current.Session("gs_user_id").ToString & "' "
            Else
                sSQL = sSQL & " WHERE user_id = '" & HttpContext.Current.Session("gs_user_id").ToString & "' "
            End If
        End If

        ' Makes sure the deleted-row condition joins the query with exactly one WHERE.
        If (sSQL.ToUpper.Contains("WHERE")) Then
            sSQL = sSQL & " AND "
        Else
            sSQL = sSQL & " WHERE  "
        End If
        sSQL = sSQL & " (is_deleted = 0 or is_deleted IS NULL) "
        ' ViewState_OrderBy is added verbatim as the sort clause; the default is clc_user_name.
        sSQL = sSQL & " ORDER BY " & ViewState_OrderBy

        rsUser = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)

        If ((chkFilter.Checked = True) And ((Not rsUser Is Nothing) AndAlso (rsUser.Rows.Count = 0))) Then
            Alert.Show("No users match this filter criteria.")
            chkFilter.Checked = False
            ' The nested call runs with the filter unchecked, so it takes the unfiltered path and
            ' recurses at most once.
            bindGridUser(gridUser, chkFilter, txtStart, txtContains, ddOrAnd, chkActive, chkOnLeave, chkTerminated, ddFGroup, bFirstLoad, ViewState_OrderBy)
            Return
        End If

        If (rsUser Is Nothing) Then
            ' WHERE 1=2 returns no rows but keeps the column set, so DataBind still finds the
            ' fields the grid expects.
            sSQL = "SELECT user_id, clc_user_name, is_licensed, status, security_group_id, contact_id  FROM [user_table] WHERE 1=2 "
            rsUser = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        End If

        ' The current filter values are stored in the session so they can be reapplied to the
        ' controls later.
        HttpContext.Current.Session("gridUser_Filter_txtStartText") = txtStart.Text
        HttpContext.Current.Session("gridUser_Filter_ddOrAnd") = ddOrAnd.SelectedItem.Value
        HttpContext.Current.Session("gridUser_Filter_txtContains") = txtContains.Text
        HttpContext.Current.Session("gridUser_Filter_chkActive") = chkActive.Checked
        HttpContext.Current.Session("gridUser_Filter_chkOnLeave") = chkOnLeave.Checked
        HttpContext.Current.Session("gridUser_Filter_chkOnLeave") = chkOnLeave.Checked
        HttpContext.Current.Session("gridUser_Filter_chkTerminated") = chkTerminated.Checked
        HttpContext.Current.Session("gridUser_Filter_ddFGroup") = ddFGroup.SelectedValue
        HttpContext.Current.Session("gridUser_Filter_chkFilter") = chkFilter.Checked

        ' The grid's selection is set to the first row before the new data is bound.
        gridUser.SelectedIndex = 0

        gridUser.DataSource = rsUser
        gridUser.DataBind()

    End Sub
    ''' <summary>
    ''' pField is spliced into the query as a column name. The value is first read from the locale
    ''' row joined to the tenant's preferences. If that gives "", it is read from the tenant's first
    ''' locale row. Assigning to the function name sets the return value.
    ''' </summary>
    Public Shared Function gf_GetPreferenceLocaleValue(ByVal pField As String) As String
        Dim sSQL As String
        sSQL = "SELECT preferences_locale." & pField & " FROM preferences_locale "
        sSQL = sSQL & "INNER JOIN preferences ON preferences_locale.preferences_locale_id = preferences.preferences_locale_id "
        sSQL = sSQL & "WHERE preferences_locale.ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & ";"
        gf_GetPreferenceLocaleValue = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        If gf_GetPreferenceLocaleValue = "" Then
            sSQL = "SELECT top(1) preferences_locale." & pField & " FROM preferences_locale WHERE ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & ";"
            gf_GetPreferenceLocaleValue = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))

        End If
    End Function

    ''' <summary>
    ''' Returns every column of the tenant's locale row joined to preferences. If that gives nothing
    ''' or no rows, it returns the tenant's first locale row instead. The result can still be
    ''' Nothing or empty when the tenant has no locale rows.
    ''' </summary>
    Public Shared Function gf_GetPreferenceLocaleDataTable() As DataTable
        Dim sSQL As String
        Dim rs As DataTable

        sSQL = "SELECT * FROM [preferences_locale] "
        sSQL = sSQL & "INNER JOIN preferences ON preferences_locale.preferences_locale_id = preferences.preferences_locale_id "
        sSQL = sSQL & "WHERE preferences_locale.ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & ";"
        rs = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)

        ' The fallback query has no join, so its columns differ from the first query: only
        ' preferences_locale's own columns come back.
        If rs Is Nothing OrElse rs.Rows.Count = 0 Then
            sSQL = "SELECT top(1) * FROM preferences_locale WHERE ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & ";"
            rs = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        End If

        Return rs
    End Function

End Class
