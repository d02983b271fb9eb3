' Loads and saves one client's default preferences: a Skype flag, four rate and salary values, and
' the users chosen to receive update patch notifications. On the first request, fp_fillControls
' reads the client's preferences_user_defaults row into the controls. It then binds active
' licensed users to a grid and flags those whose user_id appears in a stored setting separated by
' Chr(254). cmdSave_Click strips culture formatting from the numeric boxes, then inserts or
' updates the defaults row and writes the checked grid rows back to that setting. Page_PreRender
' reapplies the formatting on every request.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.Configuration


Partial Class UsersDefaults
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A mismatch writes the timeout message, and Response.End stops the request, so nothing
        ' below runs.
        If Session("ID") <> Session.SessionID Then 'user is not logged in
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' put the flavor in a hidden field
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Controls are filled only on the first request, so postbacks keep the values the user
        ' posted.
        If (Not IsPostBack) Then
            hdnDecimalSeparator.Value = gf_getDecimalSeparator()
            'get the data into the controls
            fp_fillControls()
        End If

        If (Not IsPostBack) Then AOCulture.gf_SaveUserPageView(Me, SecModules.Preferances, "Defaults:UsersDefaults", "") ' save if it's not saved already

        Call gf_AddDateFormatAndCurrencyInfo(Me)   ' always at the end to override anything done in called subs
    End Sub
    Private Sub fp_fillControls()
        Dim ls_sql As String
        Dim lo_ds As DataTable

        ' The client id is quoted as a string with single quotes doubled, and only the first
        ' returned row is used.
        ls_sql = "SELECT * FROM preferences_user_defaults WHERE ol_client_id = '" & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';"
        lo_ds = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_sql)
        If Not lo_ds Is Nothing Then
            If lo_ds.Rows.Count > 0 Then
                chkUseSkype.Checked = CBool(lo_ds.Rows(0).Item("use_skype"))
                ' Appending an empty string turns a null column into a blank box.
                txtChargeRate.Text = lo_ds.Rows(0).Item("charge_rate") & ""
                txtCostRate.Text = lo_ds.Rows(0).Item("cost_rate") & ""
                txtDPESalary.Text = lo_ds.Rows(0).Item("dpe_salary") & ""
                txtDSESalary.Text = lo_ds.Rows(0).Item("dse_salary") & ""
            End If
        End If

        ' cSEL starts at 0 for every row and serves as the selection flag bound to the grid.
        ls_sql = "SELECT user_logon, user_id, 0 AS cSEL FROM [user_table] u WHERE u.ol_client_id = @ol_client_id AND " & _
                  "u.is_licensed = 1 AND u.status = 'Active' ORDER BY u.user_logon;"
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@ol_client_id", SqlDbType.Int, Session("gs_ol_client"))
        lo_ds = lo_SqlNative.ExecuteSqlDatatable(ls_sql)

        If Not lo_ds Is Nothing AndAlso lo_ds.Rows.Count > 0 Then
            Dim ls_UsersForUpdatePatchNotification As String = gf_GetSettings("", "UsersForUpdatePatchNotification", "", "String")
            If ls_UsersForUpdatePatchNotification.Trim <> "" Then
                ' Example: a stored value of 12, separator, 37 becomes '12','37', giving the
                ' filter IN ('12','37'). user_id is converted to a string so it matches these
                ' quoted values.
                ls_UsersForUpdatePatchNotification = "'" + ls_UsersForUpdatePatchNotification + "'"
                ls_UsersForUpdatePatchNotification = ls_UsersForUpdatePatchNotification.Replace(Chr(254), "','")
                Dim checkedRows As DataRow() = lo_ds.Select("Convert(user_id, 'System.String') IN (" & ls_UsersForUpdatePatchNotification & ")")

                If Not checkedRows Is Nothing AndAlso checkedRows.Count > 0 Then
                    Dim dRowDet As DataRow
                    For Each dRowDet In checkedRows
                        dRowDet.BeginEdit()
                        dRowDet("cSEL") = 1
                        dRowDet.EndEdit()
                    Next
                    ' Commits the flag edits so the table is bound with unchanged rows.
                    lo_ds.AcceptChanges()
                End If
            End If

            gridUsersForNotification.DataSource = lo_ds
            gridUsersForNotification.DataBind()

            ' If no row is flagged, including when the setting is empty, the label reads All
            ' Users. With two flagged rows it reads 2 Selected, and the count goes to
            ' CountHiddenField for the save handler.
            If lo_ds.Select("cSEL <> 0").Length = 0 Then
                txtRemindersFor.Text = "All Users"
            Else
                txtRemindersFor.Text = lo_ds.Select("cSEL <> 0").Length & " Selected"
                CountHiddenField.Value = lo_ds.Select("cSEL <> 0").Length
            End If
        End If
    End Sub

    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        ' Formatting is removed first so CDbl parses plain numbers. An empty box leaves its
        ' property unset.
        Call gf_RemoveFormat(AOCulture.Format.DateCurrency, txtChargeRate, txtCostRate, txtDPESalary, txtDSESalary)

        Dim lo_Prefdef As New preferences_user_defaults
        lo_Prefdef.use_skype = CBool(chkUseSkype.Checked)

        If txtChargeRate.Text <> "" Then
            lo_Prefdef.charge_rate = CDbl(txtChargeRate.Text)
        End If
        If txtCostRate.Text <> "" Then
            lo_Prefdef.cost_rate = CDbl(txtCostRate.Text)
        End If
        If txtDPESalary.Text <> "" Then
            lo_Prefdef.dpe_salary = CDbl(txtDPESalary.Text)
        End If
        If txtDSESalary.Text <> "" Then
            lo_Prefdef.dse_salary = CDbl(txtDSESalary.Text)
        End If

        Dim ls_id As String

        ls_id = "SELECT preferences_user_default_id FROM preferences_user_defaults WHERE ol_client_id = '" & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';"
        ls_id = gf_ExecuteQueryScalar(ls_id, HttpContext.Current.Session("cnGlobal"))

        ' With no existing row, a new one is inserted under a fresh Guid for this client.
        ' Otherwise the found id is updated.
        If ls_id = "" Then
            lo_Prefdef.ol_client_id = CInt(Session("gs_ol_client"))
            lo_Prefdef.preferences_user_default_id = Guid.NewGuid()

            Call lo_Prefdef.Insert_preferences_user_defaults()
        Else
            Call lo_Prefdef.Update_preferences_user_defaults(Guid.Parse(ls_id))
        End If

        Dim ls_UsersForUpdatePatchNotification As String = ""
        Dim lo_item As DataGridItem

        If gridUsersForNotification.Items.Count > 0 Then
            For Each lo_item In gridUsersForNotification.Items

                If CType(lo_item.FindControl("chkSelect"), CheckBox).Checked Then
                    ' The third cell's text is taken as the user id, and each id is followed by
                    ' the separator. Example: 12 and 37 give 12, separator, 37, separator, and the
                    ' last separator is cut off below.
                    ls_UsersForUpdatePatchNotification &= lo_item.Cells(2).Text & Chr(254)
                End If
            Next

            If Len(ls_UsersForUpdatePatchNotification) > 0 Then
                ls_UsersForUpdatePatchNotification = ls_UsersForUpdatePatchNotification.Substring(0, Len(ls_UsersForUpdatePatchNotification) - 1)
            End If
        End If

        ' The label uses the posted hidden count, not the checkboxes just read.
        If Val(Me.CountHiddenField.Value) = 0 Then
            txtRemindersFor.Text = "All Users"
        Else
            txtRemindersFor.Text = Me.CountHiddenField.Value & " Selected"
        End If

        ' When nothing is checked, an empty string is stored, which fp_fillControls shows as All
        ' Users.
        gf_WriteSettings("", "UsersForUpdatePatchNotification", ls_UsersForUpdatePatchNotification)
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' The sender and event arguments are not used by cmdSave_Click, so Nothing is passed.
        ' After saving, a success message is scripted and hdnBufferState is reset to 0.
        Call cmdSave_Click(Nothing, Nothing)
        Call ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        hdnBufferState.Value = "0"
    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Runs after the save handler, so the boxes are rendered with culture formatting even
        ' after it was stripped for parsing.
        Call gf_ApplyFormat(AOCulture.Format.DateCurrency, txtChargeRate, txtCostRate, txtDPESalary, txtDSESalary)
    End Sub

End Class
