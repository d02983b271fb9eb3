' Handles the project detail page's saving and its project team grid. The page saves the project
' and its address, renames the project's document folder to follow a new project number, fills the
' dropdowns, and edits, deletes and reorders team members. The steps share Session("pid") (the
' current project id), Session("cnGlobal") (the connection) and ViewState entries.
' ViewState("pDocPath") is written by fp_ValidateProjectNumber and read by fp_UpdateProjectFolder,
' and fp_UpdateProjectFolder calls fp_UpdateProject and then fp_ValidateProjectNumber, in that
' order. Page_PreRender runs after the event handlers and applies the entries of
' Session("ProjectSec") to enable, disable or wire up controls.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

#Region "FP Functions and Subs"
    ''' <summary>
    ''' Update Project data
    ''' </summary>
    Private Sub fp_UpdateProject()
        Try
            Dim _PrjAddress As project_address
            Dim _Project As Project
            ' Guid.Parse throws when Session("pid") is missing or is not a GUID string, so nothing
            ' is saved in that case.
            Dim _Gu As Guid = Guid.Parse(Session("pid"))

            _Project = New Project
            _Project.project_id = _Gu
            _Project.project_name = txtPrjName.Text.Trim
            ' The client id is fixed at 1, the same client filter the queries in this file use.
            _Project.ol_client_id = 1
            _Project.project_number = txtPrjNo.Text.Trim
            If ddPrjType.SelectedItem.Value <> Nothing Or ddPrjType.SelectedItem.Value <> "" Then
                _Project.clc_project_type_name = ddPrjType.SelectedItem.Text
            End If
            ' The type id comes from the dropdown's value and the type name from its text, both
            ' from the same selected item.
            _Project.project_type_id = Guid.Parse(ddPrjType.SelectedItem.Value)
            _Project.department = txtDepartment.Text.Trim
            _Project.status = ddPrjStatus.SelectedItem.Text
            'update full project name
            _Project.clc_project_name_full = _Project.project_number + ":" + _Project.project_name
            ' Each radio button sets only its own flag. Each checked block also overwrites
            ' hdnProjectType, project_type_display and clc_category, so the last checked block
            ' decides those strings. If none is checked, the strings stay unassigned on this
            ' object.
            If radBillable.Checked = True Then
                _Project.flag_billable = 1
                hdnProjectType.Value = "Billable"
                _Project.project_type_display = "Billable"
                _Project.clc_category = "Billable"
            Else
                _Project.flag_billable = 0
            End If
            If radRFP.Checked = True Then
                _Project.flag_rfp = 1
                hdnProjectType.Value = "RFP"
                _Project.project_type_display = "RFP"
                _Project.clc_category = "RFP"
            Else
                _Project.flag_rfp = 0
            End If
            If radInternal.Checked = True Then
                _Project.flag_internal = 1
                hdnProjectType.Value = "Internal"
                _Project.project_type_display = "Internal"
                _Project.clc_category = "Internal"
            Else
                _Project.flag_internal = 0
            End If
            ' An empty hidden field leaves that id unassigned on the new Project object; it does
            ' not set it to an empty GUID.
            If HiddenOriginator.Value <> "" Then
                _Project.originator_id = Guid.Parse(HiddenOriginator.Value)
            End If
            If HiddenPrincipal.Value <> "" Then
                _Project.principle_id = Guid.Parse(HiddenPrincipal.Value)
            End If
            If HiddenProjectLeader.Value <> "" Then
                _Project.project_leader_id = Guid.Parse(HiddenProjectLeader.Value)
                ' The leader's display name is copied only when a leader id is present, so the
                ' name and id are set together.
                _Project.clc_project_leader_name = txtProjectLeader.Text
            End If

            _PrjAddress = New project_address
            _PrjAddress.project_address1 = txtAddress1.Text.Trim
            _PrjAddress.project_address2 = txtAddress2.Text.Trim
            _PrjAddress.project_city = txtCity.Text.Trim
            _PrjAddress.project_state = txtState.Text.Trim
            _PrjAddress.project_zip = txtZip.Text.Trim
            _PrjAddress.project_country = txtCountry.Text.Trim

            _Project.Update_project(_Gu, True)
            ' When ViewState holds no address id, a new address row is inserted under a fresh GUID
            ' and tied to this project. Otherwise the existing row is updated by that id.
            If ViewState("prj_address_id") = "" Or ViewState("prj_address_id") = Nothing Then
                _PrjAddress.project_id = _Gu
                _PrjAddress.project_address_id = Guid.NewGuid
                _PrjAddress.Insert_project_address()
            Else
                _PrjAddress.project_address_id = Guid.Parse(ViewState("prj_address_id").ToString())
                _PrjAddress.Update_project_address(Guid.Parse(ViewState("prj_address_id")))
            End If
            'if change project number then update session with new project number
            Session("pnum") = txtPrjNo.Text.Trim
            'if change project nama then update session with new project name
            Session("pname") = txtPrjName.Text.Trim

            Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Project detail updated successfully.','MID'); </script>")
            Me.BindData()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' update Folder name and Physical Path
    ''' </summary>
    Private Sub fp_UpdateProjectFolder()

        Try

            ' This Project object carries only the new folder value. It is saved with a second
            ' argument of False, unlike the True used in fp_UpdateProject.
            Dim _Prj As New Project
            Dim strPrjDocPath As String
            Dim strSQLquery As String
            Dim dtProject As DataTable
            Dim _OldFolderName As String

            strSQLquery = ""
            'code to Check if the documents exists
            strSQLquery = "SELECT folder FROM project  WHERE project_id ='" & Replace(CStr(Session("pid")), "'", "''") & "';"
            dtProject = New DataTable
            dtProject = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQLquery)

            ' Rows(0) requires the project row to exist. With no row, this throws and the Catch
            ' shows the error alert.
            _OldFolderName = (dtProject.Rows(0).Item("folder"))
            strSQLquery = "SELECT project_folder_prefix,doc_storage_path_win FROM preferences  WHERE ol_client_id =1;"
            Dim _NewFolderPath As String = gf_ExecuteQueryScalar(strSQLquery, System.Web.HttpContext.Current.Session("cnGlobal"))

            ' The new folder is the scalar result with the trimmed project number appended. For
            ' example, a result "X" and number "1042" give "X1042".
            _Prj.folder = _NewFolderPath + txtPrjNo.Text.Trim

            'Check if Project Documents Path exists
            strPrjDocPath = Document.DocumentPath(CType(Session("pid"), String), 0)
            ' The path from before the replace is kept so that its parent folder can serve as the
            ' allowed root below.
            Dim strOldDocPath As String = strPrjDocPath

            'replace project Number with new Folder Name
            strPrjDocPath = strPrjDocPath.Replace(_OldFolderName, _Prj.folder)

            'the renamed folder must stay in the folder that holds the current project folder
            If strOldDocPath <> "" Then
                ' Trailing separators are trimmed first so that GetDirectoryName returns the
                ' parent and not the folder itself. For example, "D:\Docs\P1042\" becomes
                ' "D:\Docs\P1042" and then "D:\Docs".
                Dim strDocRoot As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(TimeLockRegLic.ff_LocalPath(strOldDocPath)).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar))
                ' If the renamed path would leave that parent, the method returns before any
                ' rename or database write, and shows no message. When the old path is empty, this
                ' check is skipped.
                If Not fp_IsPathInFolder(strPrjDocPath, strDocRoot) Then
                    Exit Sub
                End If
            End If

            ' ViewState("pDocPath") is filled by fp_ValidateProjectNumber. The disk rename and the
            ' rewrite of the document paths happen only when that directory exists; otherwise only
            ' the database folder value changes below.
            If System.IO.Directory.Exists(ViewState("pDocPath")) = True Then

                'if directory exists then rename it
                Rename(ViewState("pDocPath"), TimeLockRegLic.ff_LocalPath(strPrjDocPath))

                'code to update  physical folder name

                UpdateFileUncPath(_OldFolderName, _Prj.folder)

            End If


            ' The order matters. First the folder value is saved, then fp_UpdateProject saves the
            ' rest of the form, then fp_ValidateProjectNumber reloads pDocPath so that a later
            ' rename starts from the new location.
            _Prj.Update_project(Guid.Parse(Session("pid")), False)
            'update taskbar project name and number
            fp_UpdateProject()

            'code to enable or disable project documents delete button
            fp_ValidateProjectNumber()

        Catch ex As Exception
            ' Any exception lands here and shows one alert. Steps that already ran before it, such
            ' as the directory rename, are left as they are.
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "folderUpdateError", "alert('The project folder and details could not be updated.');", True)
        End Try

    End Sub
    ''' <summary>
    ''' Check that a path lies inside the given folder
    ''' </summary>
    Private Function fp_IsPathInFolder(ByVal strPath As String, ByVal strBaseFolder As String) As Boolean
        ' Both sides go through GetFullPath, so ".." segments are resolved before the comparison.
        ' For example, "D:\Docs\..\Other" becomes "D:\Other".
        Dim strFull As String = System.IO.Path.GetFullPath(TimeLockRegLic.ff_LocalPath(strPath))
        ' The base gets exactly one trailing separator, so "D:\Docs" becomes "D:\Docs\" and does
        ' not match "D:\Docs2\P1". The base folder itself, which has no trailing separator, is not
        ' counted as inside.
        Dim strBase As String = System.IO.Path.GetFullPath(strBaseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        ' The comparison ignores case. For example, "d:\docs\P1050" lies inside the base
        ' "D:\Docs".
        Return strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Update uncpath when File Physical Path is updated
    ''' </summary>
    Private Sub UpdateFileUncPath(ByVal OldpNum As String, ByVal NewpNum As String)
        Dim strSQL As String
        Try
            ' SQL REPLACE swaps every occurrence of the old folder name inside each stored path.
            ' Single quotes are doubled so that both names sit inside string literals.
            strSQL = "UPDATE document SET file_unc_path=REPLACE(file_unc_path," + "'" + Replace(OldpNum, "'", "''") + "'" + "," + "'" + Replace(NewpNum, "'", "''") + "'" + ")"
            ' Only documents of the current project are rewritten.
            strSQL = strSQL + " WHERE clc_project_id='" + Replace(CStr(Session("pid")), "'", "''") + "'"
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Ensure a user cannot change project number if Project Document Path already exists .
    ''' </summary>
    Private Sub fp_ValidateProjectNumber()

        Dim _PrjDocPath As String
        Try

            'get  project Document Path and assign it to Project Viewstate then call function
            _PrjDocPath = Document.gf_GetProjectDocPath((Session("pid")))

            If _PrjDocPath <> "" Then
                ' Backslashes become forward slashes first. The next line turns any "//" back into
                ' "\\", so "\\srv\docs\P1" becomes "//srv/docs/P1" and then "\\srv/docs/P1".
                ViewState("pDocPath") = _PrjDocPath.Replace("\", "/")
                ViewState("pDocPath") = ViewState("pDocPath").Replace("//", "\\")
                Exit Sub
            Else
                ' An empty path stores "", so the Directory.Exists check in fp_UpdateProjectFolder
                ' fails and no rename is attempted.
                ViewState("pDocPath") = ""
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Set Project detail form controls
    ''' </summary>
    Private Sub fp_fillDropDown()
        Try
            Dim dt As DataTable
            Dim dr As DataRow
            'Fill Dropdown member 
            Dim strQuery As String
            '-------------------------------
            ' Project Role 
            '------------------------------
            strQuery = "SELECT description,vl_values_id FROM value_lists_values WHERE vl_id=4 "
            Dim dtMemberroleRoles As DataTable = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strQuery)
            ' This query returns description first and the id second, so Item(1) is the id and
            ' Item(0) the blank text of the leading empty row.
            dr = dtMemberroleRoles.NewRow
            dr.Item(1) = Guid.Empty
            dr.Item(0) = ""
            dtMemberroleRoles.Rows.InsertAt(dr, 0)
            ' The role table, with its blank first row, is kept in ViewState rather than bound to
            ' a control here.
            ViewState("MemberRoleDataTable") = dtMemberroleRoles
            Dim strProjectGuid As String = Session("pid").ToString
            'PROJECT Type drop-down options
            strQuery = "SELECT vl_values_id,description FROM value_lists_values WHERE vl_id=3 "
            strQuery = strQuery + "ORDER BY  description;"

            dt = New DataTable
            ViewState("PrjTypeDataTable") = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strQuery)
            ' dt and the ViewState entry are the same table, so the blank row inserted next
            ' becomes the first item of ddPrjType when the ViewState table is bound.
            dt = ViewState("PrjTypeDataTable")
            dr = dt.NewRow()
            dr.Item(0) = Guid.Empty
            dr.Item(1) = ""
            dt.Rows.InsertAt(dr, 0)

            ddPrjType.DataTextField = "description"
            ddPrjType.DataValueField = "vl_values_id"
            ddPrjType.DataSource = ViewState("PrjTypeDataTable")
            ddPrjType.DataBind()

            'Set Project Status
            Dim asStatusValues() As String = New String() {"Active", "Inactive", "Cancelled", "Completed", "Awarded", "Awarded to Competitor", "Open", "Template"}
            ' The old items are cleared and empty field names are used, so each status string
            ' serves as both the text and the value of its item.
            ddPrjStatus.Items.Clear()
            ddPrjStatus.DataSource = asStatusValues
            ddPrjStatus.DataTextField = ""
            ddPrjStatus.DataValueField = ""
            ddPrjStatus.DataBind()

            'Set Project Team Members
            Dim dtProjectTeam As New DataTable

            'Fill Team Member drop-down
            strQuery = ""

            ' Only active team entries of client 1 are listed, ordered by sort_order and then by
            ' description.
            strQuery = "SELECT PT.description, PT.pref_project_team_id FROM pref_project_team PT "
            strQuery = strQuery + " WHERE  PT.is_active = 1 AND PT.ol_client_id =1"
            strQuery = strQuery + " ORDER BY PT.sort_order,PT.description;"
            dtProjectTeam = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strQuery)
            ddlTeam.DataSource = dtProjectTeam
            ddlTeam.DataTextField = "description"
            ddlTeam.DataValueField = "pref_project_team_id"
            ddlTeam.DataBind()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub fp_fill_Employee_Dropdown()

        Try

            Dim strPrjGuid As String
            Dim strSQLquery As String
            strPrjGuid = Session("pid").ToString
            strSQLquery = ""
            ' The list holds active users of client 1 whose is_deleted is NULL or 0, minus users
            ' who are already members of this project. A member removed in grid_DeleteCommand
            ' therefore appears here again after the refresh there.
            strSQLquery = "SELECT C.contact_name,U.user_id FROM [user_table]U"
            strSQLquery = strSQLquery & " INNER JOIN contact C ON U.contact_id = C.contact_id "
            strSQLquery = strSQLquery & " WHERE U.status = 'Active' AND U.ol_client_id = 1 "
            strSQLquery = strSQLquery & " AND (U.is_deleted IS NULL OR U.is_deleted = 0) "
            strSQLquery = strSQLquery + " AND U.user_id NOT IN (SELECT PM.user_id FROM project_member PM WHERE PM.project_id = '" + Replace(strPrjGuid, "'", "''") + "' "
            strSQLquery = strSQLquery + "  AND PM.ol_client_id = 1 ) "
            strSQLquery = strSQLquery & "ORDER BY  U.clc_user_name Asc;"
            'Get Employees Users
            Dim dtEmployees As New DataTable
            dtEmployees = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQLquery)
            ddlEmployees.DataSource = dtEmployees
            ddlEmployees.DataTextField = "contact_name"
            ddlEmployees.DataValueField = "user_id"
            ddlEmployees.DataBind()
            ' The table is disposed after DataBind, which has already copied its rows into the
            ' dropdown's items.
            dtEmployees.Dispose()

        Catch ex As Exception

        End Try

    End Sub

#End Region

    Private Sub grid_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grid.DeleteCommand
        Try
            Dim _PrjMember As Project_member
            Dim strProjectGuid As String
            Dim strSQLquery As String
            _PrjMember = New Project_member
            strProjectGuid = Session("pid").ToString
            ' Cell 2 holds the member's user id and cell 0 holds the project_member id. The query
            ' counts that user's time and expense rows on this project.
            strSQLquery = "SELECT COUNT(user_id)FROM time_expense WHERE user_id='" + Replace(e.Item.Cells(2).Text, "'", "''") + "' AND project_id='" + Replace(strProjectGuid, "'", "''") + "'"
            strSQLquery = gf_ExecuteQueryScalar(strSQLquery, System.Web.HttpContext.Current.Session("cnGlobal"))
            ' A count above zero blocks the delete and calls a client-side alert instead.
            If CType(strSQLquery, Integer) > 0 Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "AlertProjectTeamMemberDelete();", True)
                Exit Sub
            End If

            _PrjMember.Delete_project_member(Guid.Parse(e.Item.Cells(0).Text))
            bindGrid()
            ' The employee dropdown is refilled so that the removed user can be assigned again.
            fp_fill_Employee_Dropdown()

        Catch ex As Exception

        End Try
    End Sub
    Private Sub grid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grid.ItemCommand
        Try
            Dim _PrjMember As Project_member
            If e.CommandName = "Update" Then
                _PrjMember = New Project_member
                _PrjMember.member_role = CType(e.Item.FindControl("txtRole"), TextBox).Text
                ' The bill rate is converted from the displayed currency format to a system
                ' decimal before the conversion to Double.
                _PrjMember.bill_rate = Convert.ToDouble(AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(CType(e.Item.FindControl("txtBillRate"), TextBox).Text))
                If CType(e.Item.FindControl("chkFlagActive"), CheckBox).Checked = True Then
                    _PrjMember.flag_active = 1
                Else
                    _PrjMember.flag_active = 0
                End If

                If CType(e.Item.FindControl("chkFlagApproveslips"), CheckBox).Checked = True Then
                    _PrjMember.flag_approve_slips = 1
                Else
                    _PrjMember.flag_approve_slips = 0
                End If
                ' The row is identified by the project_member id in cell 0, and the grid is
                ' rebound afterwards to show the saved values.
                _PrjMember.Update_project_member(Guid.Parse(e.Item.Cells(0).Text))
                bindGrid()
            ElseIf e.CommandName = "Moveupdown" Then
                ' Reordering swaps two rows. Both hidden fields hold "sortorder^memberid", and
                ' cell 4 holds the clicked row's sort order. For example, with First "2^A",
                ' clicking a row with sort order 5 and id B sets Second to "5^B". Clicking a row
                ' with the same sort order as First clears both fields instead.
                If hdnSortOrderSecond.Value = "" Then
                    If hdnSortOrderFirst.Value.Split("^"c)(0) <> e.Item.Cells(4).Text Then
                        hdnSortOrderSecond.Value = e.Item.Cells(4).Text & "^" & e.Item.Cells(0).Text
                    Else
                        hdnSortOrderFirst.Value = ""
                        hdnSortOrderSecond.Value = ""
                        Exit Sub
                    End If
                End If
                If hdnSortOrderSecond.Value = "" Then
                    Exit Sub
                End If
                ' Two identical entries mean there is nothing to swap.
                If hdnSortOrderFirst.Value = hdnSortOrderSecond.Value Then
                    Exit Sub
                End If

                Dim strQuery As String
                ' The two updates exchange the values: member A gets 5 and member B gets 2.
                strQuery = "UPDATE project_member SET sort_order='" & Replace(hdnSortOrderSecond.Value.Split("^"c)(0), "'", "''") & "' WHERE project_id='" & Replace(CStr(Session("pid")), "'", "''") & "' " & "AND project_member_id='" & Replace(hdnSortOrderFirst.Value.Split("^"c)(1), "'", "''") & "'"
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strQuery)
                strQuery = "UPDATE project_member SET sort_order='" & Replace(hdnSortOrderFirst.Value.Split("^"c)(0), "'", "''") & "' WHERE project_id='" & Replace(CStr(Session("pid")), "'", "''") & "' " & "AND project_member_id='" & Replace(hdnSortOrderSecond.Value.Split("^"c)(1), "'", "''") & "'"
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strQuery)
                ' Both fields are cleared so that the next pair of clicks starts fresh.
                hdnSortOrderFirst.Value = ""
                hdnSortOrderSecond.Value = ""
                bindGrid()
            End If
        Catch ex As Exception
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "memberUpdateError", "alert('The team member could not be updated.');", True)
        End Try
    End Sub

    Private Sub grid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid.ItemDataBound
        Try
            ' Only data rows are touched; header, footer and pager rows have no such controls.
            If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
                ' When entry 23 of Session("ProjectSec") is "0", the role box, both checkboxes and
                ' the delete button are disabled. Otherwise the role box gets lookup handlers that
                ' clear any value containing "[" and call GetItems with "ProjectTeams_Role".
                If Session("ProjectSec")(23) = "0" Then
                    CType(e.Item.FindControl("txtRole"), TextBox).Enabled = False
                    CType(e.Item.FindControl("chkFlagApproveslips"), CheckBox).Enabled = False
                    CType(e.Item.FindControl("chkFlagActive"), CheckBox).Enabled = False
                    CType(e.Item.FindControl("lnkDelete"), ImageButton).Enabled = False
                Else
                    CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Role',false);")
                    CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("autocomplete", "off")
                    CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Role',false);")
                End If
                ' Entries 24 and 29 act on the bill rate independently: 24 disables the box and 29
                ' hides it, so both can apply to the same row.
                If Session("ProjectSec")(24) = "0" Then
                    CType(e.Item.FindControl("txtBillRate"), TextBox).Enabled = False
                End If
                If Session("ProjectSec")(29) = "0" Then
                    CType(e.Item.FindControl("txtBillRate"), TextBox).Style.Add("display", "none")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub grid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grid.PageIndexChanged
        Try
            ' The new page index takes effect only on rebinding, which is why bindGrid follows.
            grid.CurrentPageIndex = e.NewPageIndex
            bindGrid()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every lookup textbox gets the same pattern. On keyup and on focus it clears any value
    ''' containing "[" and calls GetItems with its own source key, and browser autocomplete is
    ''' turned off. The department keyup also calls _hids(), and the country keyup passes two extra
    ''' arguments; their focus handlers do not.
    ''' </summary>
    Private Sub fp_AddAttributes()
        Try
            'txtDepartment
            txtDepartment.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Department_ajax',false); _hids();")
            txtDepartment.Attributes.Add("autocomplete", "off")
            txtDepartment.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Department_ajax',false);")

            'txtCountary
            txtCountry.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Country_ajax',false,'','txtOriginator')")
            txtCountry.Attributes.Add("autocomplete", "off")
            txtCountry.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Country_ajax',false);")

            'txtOriginator
            txtOriginator.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Originator_ajax',false)")
            txtOriginator.Attributes.Add("autocomplete", "off")
            txtOriginator.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Originator_ajax',false);")

            'txtPrincipal
            txtPrincipal.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Principal_ajax',false)")
            txtPrincipal.Attributes.Add("autocomplete", "off")
            txtPrincipal.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Principal_ajax',false);")

            'txtprojectleader
            txtProjectLeader.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_ProjectLeader_ajax',false)")
            txtProjectLeader.Attributes.Add("autocomplete", "off")
            txtProjectLeader.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_ProjectLeader_ajax',false);")
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub grid_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grid.SelectedIndexChanged

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The currency format is applied outside the Try, so a failure here is not caught by this
        ' handler.
        AOCulture.gf_ApplyFormat(AOCulture.Format.Currency, txtBillRate) ' send Currency Format
        Try
            fp_AddAttributes()

            Dim confirmValue As String
            confirmValue = "Are you sure you want to delete this job code?"
            ' PreRender runs after the event handlers, so the confirm text reflects the tree node
            ' selected in this request. The text warns about sub-codes only when the selected node
            ' has children.
            If Not treeviewJobCodes.SelectedNode Is Nothing AndAlso treeviewJobCodes.SelectedNode.ChildNodes.Count > 0 Then
                confirmValue = "Are you sure you want to delete this job code and all the sub-codes?"
            End If
            btnDeleteJobcodes.Attributes.Add("OnClick", "return confirm('" & confirmValue & "');")
            confirmValue = "Are you sure you want to delete this phase?"
            ' Phases follow the same rule as job codes: the sub-phase warning appears only when
            ' the selected phase node has children.
            If Not treeviewPhases.SelectedNode Is Nothing AndAlso treeviewPhases.SelectedNode.ChildNodes.Count > 0 Then
                confirmValue = "Are you sure you want to delete this phase and all the sub-phases?"
            End If
            imgbtnDeletePhases.Attributes.Add("OnClick", "return confirm('" & confirmValue & "');")
            btnCancel.Attributes.Add("onclick", "javascript:document.getElementById('pnlAssignEmployee').style.display='none';return false;")
            ' The billing client button navigates the parent window to the contact stored in
            ' ViewState("contactId").
            btnBillingClient.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & Me.ViewState("contactId") & "'; return false;")

            ' Entry 26 decides whether reassigning navigates to the contact search with this
            ' contact's id or only shows a security message.
            If Session("ProjectSec")(26) = "1" Then
                btnReassign.Attributes.Add("onclick", "javascript: parent.window.location = '../Search/ContactSearch.aspx?Page=Project&LogPage=Project&_setTab=ProjectDetails&AssignContact=y&requestFrom=../Project/ProjectDetailView.aspx&ContactId=" & Me.ViewState("contactId") & "'; return false;")
            Else
                btnReassign.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Reassign Contact with Bills','Projects'); return false;")
            End If

            'SETTING SECURITY FOR PROJECT DETAIL
            If Session("ProjectSec")(17) = "0" Then
                divProjectDetail.Enabled = False
            End If
            'SETTING SECURITY FOR UPDATE BILLING RATES
            If Session("ProjectSec")(24) = "0" Then
                btnupdaterates.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Team - Edit Billing Rates','Projects');return false;")
            Else
                ' With entry 24 not "0", the button asks for confirmation before rates are
                ' refreshed from preferences.
                btnupdaterates.Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to update all project team member\'s billing rates with their rates defined in preferences?');")
            End If
            'SETTING SECURITY FOR ASSIGN EMPLOYEE BUTTON
            If Session("ProjectSec")(6) = "0" Then
                ' Assigning Boolean False to the hidden field stores the string "False" for the
                ' client script.
                hdnCanAssignTeam.Value = False
            End If

            'SETTING SECURITY FOR PROJECT NUMBER ADMIN LEVEL
            If Session("ProjectSec")(21) = "0" Then
                ' With entry 21 "0", the project number box is disabled, so the user cannot change
                ' the number that the folder name is built from.
                txtPrjNo.Enabled = False
            End If


        Catch ex As Exception
        End Try
    End Sub
End Class
