' Shows a filterable grid of users and, for the selected user, the reports of one category with
' their allowed flags, and saves edits to those flags. On first load, Page_Load restores the
' filter controls from Session, fills the category and group drop-downs, sets the default sort in
' ViewState and calls fp_Refresh. fp_Refresh binds the user grid, selects a row and binds the
' report grid for that user and group. Later postbacks come either as control events or as the
' custom event sources "ApplyFilter" and "SELECTROW" read from the posted form. The group table
' cached in ViewState feeds each user row's group drop-down, and report-grid binding sets a page
' field that PreRender reads before rendering.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class UsersReports
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set to True during report-grid binding when any report's user value differs from its group
    ''' value. PreRender clears lblMsg unless it is True, and it starts False on each request
    ''' because each request gets a new page instance.
    ''' </summary>
    Private fb_ShowCustomSettingMsg As Boolean = False
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The session must carry its own SessionID under "ID". Otherwise the timeout message is
        ' written and Response.End stops the request, so no later code in the handler runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False    ' Disable automatic scroll as page is reload
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields pass the product flavour and mode to client script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)          ' Register Flavour
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)              ' Register Mode

        ' Each filter is restored only when its session value is non-empty. Appending "" turns a
        ' missing entry into an empty string, so keys that were never saved are skipped.
        If IsPostBack = False Then
            ' RESTORE FILTER DATA FROM SESSION
            ' TEXT FILTER
            If Session("gridUser_Filter_txtStartText") & "" <> "" Then
                txtStart.Text = Session("gridUser_Filter_txtStartText")
            End If
            ' COMBO FILTER
            If Session("gridUser_Filter_ddOrAnd") & "" <> "" Then
                ddOrAnd.SelectedValue = Session("gridUser_Filter_ddOrAnd")
            End If
            ' TEXT FILTER
            If Session("gridUser_Filter_txtContains") & "" <> "" Then
                txtContains.Text = Session("gridUser_Filter_txtContains")
            End If
            ' CHECK FILTER
            If Session("gridUser_Filter_chkActive") & "" <> "" Then
                chkActive.Checked = Session("gridUser_Filter_chkActive")
            End If
            ' CHECK FILTER
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then
                chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            End If
            ' CHECK FILTER
            If Session("gridUser_Filter_chkOnLeave") & "" <> "" Then
                chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            End If
            ' CHECK FILTER
            If Session("gridUser_Filter_chkTerminated") & "" <> "" Then
                chkTerminated.Checked = Session("gridUser_Filter_chkTerminated")
            End If
            ' COMBO FILTER
            If Session("gridUser_Filter_ddFGroup") & "" <> "" Then
                ' The Guid.Empty string is the value of the blank first item inserted by
                ' fp_fillGroupDropDown, so it is not restored as a selection.
                If Session("gridUser_Filter_ddFGroup") <> Guid.Empty.ToString Then
                    ddFGroup.SelectedValue = Session("gridUser_Filter_ddFGroup")
                End If
            End If
            ' CHECK FILTER
            If Session("gridUser_Filter_chkFilter") & "" <> "" Then
                chkFilter.Checked = Session("gridUser_Filter_chkFilter")
            End If

            ' The order matters. The drop-downs are filled before fp_Refresh because
            ' bindReportGrid reads ddType.SelectedValue and row binding reads the cached group
            ' table. OrderBy must be set before bindGridUser, which calls ToString on it.
            Call fp_fillDropDown()
            Call fp_fillGroupDropDown()
            ViewState("OrderBy") = "clc_user_name ASC"
            Call fp_Refresh()
            Call fp_CheckForDefaultGroup()

        Else
            ' postEventSourceID names the posted form field that holds the client-raised event
            ' name. "ApplyFilter" reruns the filter refresh, and "SELECTROW" selects the row
            ' described in hdnSelRowId.
            If Request.Form(postEventSourceID) = "ApplyFilter" Then
                chkFilter_CheckedChanged(Nothing, Nothing)
            End If
            If Request.Form(postEventSourceID) = "SELECTROW" Then
                Call fp_gridRowSelect("Row")
            End If

        End If

        If Not IsPostBack Then
            ' The page view is recorded only on the first load, not on each postback.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Reports:UsersReports", "")
        End If


    End Sub
    Protected Sub fp_fillDropDown()

        ' The category id bound as the value is what bindReportGrid uses to pick the reports.
        Dim ls_sql As String = "Select [report_category_id], [name] FROM [report_category];"
        ddType.DataTextField = "name"
        ddType.DataValueField = "report_category_id"
        ddType.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_sql)
        ddType.DataBind()

    End Sub
    Protected Sub fp_fillGroupDropDown()

        Dim ls_sql As String = "SELECT [security_group_id], [name] FROM security_group;"
        ' The table is kept in ViewState so gridUser_ItemDataBound can bind every row's group list
        ' on postbacks too, when this method is not called again.
        ViewState("GroupDataTable") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_sql)

        Dim dv As DataTable = ViewState("GroupDataTable")
        ddFGroup.DataTextField = "name"
        ddFGroup.DataValueField = "security_group_id"
        ddFGroup.DataSource = ViewState("GroupDataTable")
        ddFGroup.DataBind()
        ' The blank item is inserted after DataBind so it stays at index 0. Its empty-GUID value
        ' means no group filter.
        Dim item As ListItem = New ListItem("", Guid.Empty.ToString)
        ddFGroup.Items.Insert(0, item)

    End Sub
    Protected Sub bindGridUser()

        ' Filtering and sorting are delegated to the shared routine, which takes the current
        ' filter controls and the sort held in ViewState.
        pref_User_functions.bindGridUser(gridUser, chkFilter, txtStart, txtContains, ddOrAnd, chkActive, chkOnLeave, chkTerminated, ddFGroup, False, ViewState("OrderBy").ToString)


    End Sub
    ''' <summary>
    ''' Joins the user's per-report rows to the group's rows for the same report. Each row then
    ''' carries both the user's is_allowed and the group's group_is_allowed. Single quotes in the
    ''' values are doubled before they are put into the SQL.
    ''' </summary>
    Protected Sub bindReportGrid(Optional ByVal pUserId As String = "", Optional ByVal pSecGroupId As String = "")
        Dim oDT As DataTable
        Dim ls_qelitus As String
        Dim ls_sql As String

        If Session("Mode").ToString.ToUpper = "HOST" Then
            ' In HOST mode three fixed report ids are excluded; otherwise a single fixed id is
            ' excluded.
            ls_qelitus = "NOT IN ('00000081-0000-0000-0000-000000000000', '00000019-0000-0000-0000-000000000000', '0000000f-0000-0000-0000-000000000000')"
        Else
            ls_qelitus = " <> '00000000-0000-0000-0000-000000000000' "
        End If


        ls_sql = "SELECT  USR.users_security_report_id, USR.is_allowed, USR.is_custom, R.name, " & _
                 " SGP.is_allowed AS group_is_allowed " & _
                  " FROM user_security_report USR INNER JOIN report R ON USR.report_id  = R.report_id " & _
                  "  INNER JOIN security_group_report SGP " & _
                  "ON R.report_id  = SGP.report_id " & _
                  " WHERE " & _
                  "R.Report_id <> '00000012-0000-0000-0000-000000000000' AND " & _
                 "R.Report_id " & ls_qelitus & " And " & _
                 "R.report_category_id  = '" & Replace(ddType.SelectedValue, "'", "''") & "'" & _
                  "AND USR.user_id = '" & Replace(pUserId, "'", "''") & "' " & _
                  "AND SGP.security_group_id = '" & Replace(pSecGroupId, "'", "''") & "' ORDER BY R.name"

        oDT = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_sql)
        Dim row As DataRow

        If HttpContext.Current.Session("Mode") = "HOST" Then
            ' Select() returns a separate array, so rows can be deleted while looping. Column 3 is
            ' R.name, compared without regard to case.
            For Each row In oDT.Select()
                If row.Item(3).ToString.ToUpper.StartsWith("AVERY") Then
                    row.Delete()
                End If
            Next
            ' AcceptChanges removes the deleted rows from the table before it is bound.
            oDT.AcceptChanges()
        End If

        gridReport.DataSource = oDT
        gridReport.DataBind()
        ' Cell 10 of the selected user row supplies the name, so a row must already be selected
        ' here.
        lblReports.Text = "Reports: " & gridUser.SelectedItem.Cells(10).Text

        ' Tool tip for Go to Contact Record 
        btnGoToContact.ToolTip = "Go to the Contact Record of " & gridUser.SelectedItem.Cells(10).Text
    End Sub
    Public Sub fp_CheckForDefaultGroup()
        Dim ls_sql = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"

        Dim result As String = gf_ExecuteQueryScalar(ls_sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        ' hdnSecChk becomes True when no group is flagged as default, whether the count comes back
        ' empty or "0".
        If result = "" Or result = "0" Then
            hdnSecChk.Value = True
        Else
            hdnSecChk.Value = False
        End If
    End Sub
    ' ******************************************************************************************************
    '   Routine:    ff_IsNull()
    '
    '   Description:
    '   -   To check if table's fields are null .
    '
    '   Paramerers: 
    '   - objParam. Object being checked
    '
    '   Returns:    Boolean. 
    '
    '   Modification history:
    '
    '    Date      Reason
    ' 07/06/2010  Check if parameter is null
    '
    ' ******************************************************************************************************
    Public Function ff_IsNull(ByVal objParam As Object) As Boolean
        ' Returns False for DBNull or for any value CBool cannot convert; otherwise it returns the
        ' Boolean conversion. For example, 1 gives True and 0 gives False.
        Try
            If IsDBNull(objParam) Then
                Return False
            End If
            Return CBool(objParam)
        Catch ex As Exception
            Return False

        End Try


    End Function
    Private Sub gridUser_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridUser.DeleteCommand

        ' The grid is refreshed only when the shared delete routine returns 1.
        If pref_User_functions.gridUser_DeleteCommand(e) = 1 Then Call fp_Refresh()


    End Sub
    Private Sub gridUser_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridUser.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then

            e.Item.Cells(3).ToolTip = "License"
        End If

        ' Selected rows are included so the highlighted row also gets its group list and click
        ' handlers.
        If e.Item.ItemType = ListItemType.Item Or _
        e.Item.ItemType = ListItemType.AlternatingItem Or _
        e.Item.ItemType = ListItemType.SelectedItem Then



            ' Showing the Groups
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataTextField = "name"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataValueField = "security_group_id"
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataSource = ViewState("GroupDataTable")
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataBind()
            ' Each row's group list is preset to the group id held in cell 1.
            CType(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).SelectedValue = e.Item.Cells(1).Text
            ' Clicks on cells 4 and 5 send the zero-based item index to the client fp_SelRow.
            ' Clicks on cell 3 and a change of group mark the row as changed on the client.
            e.Item.Cells(4).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(5).Attributes.Add("onclick", "javascript:fp_SelRow(" & e.Item.ItemIndex.ToString & ")")
            e.Item.Cells(3).Attributes.Add("onclick", "javascript: fpSetRowChangedState(this);")
            CType(e.Item.Cells(6).FindControl("ddGroup"), DropDownList).Attributes.Add("onchange", "fpSetRowChangedState(this)")
        End If


    End Sub
    Private Sub gridUser_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridUser.SelectedIndexChanged
        
        Call fp_gridRowSelect()
        
    End Sub
    Private Sub fp_gridRowSelect(Optional flag As String = "N")
        ' With "Row", hdnSelRowId holds caret-separated values: the user id first and a one-based
        ' row number third. For example, "u^x^3" selects index 2.
        If flag = "Row" Then
            If hdnSelRowId.Value IsNot Nothing Then
                Dim tarray() As String = hdnSelRowId.Value.Split("^")
                Session("gridUser_SelectedUserID") = tarray(0)
                gridUser.SelectedIndex = Convert.ToInt32(tarray(2)) - 1
                Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            End If
        Else
            Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
            Session("gridUser_SelectedUserID") = gridUser.SelectedItem.Cells(0).Text

        End If

        ' Cell 0 is the user id and cell 1 the group id. They key the report rows for the selected
        ' user.
        bindReportGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)
    End Sub
    Private Sub gridReport_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridReport.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
        e.Item.ItemType = ListItemType.AlternatingItem Or _
        e.Item.ItemType = ListItemType.SelectedItem Then
            ' Cell 4 holds the user's allowed value and cell 5 the group's. When they differ, the
            ' message names the user's group and cell 2 is highlighted.
            If (e.Item.Cells(5).Text & "") <> (e.Item.Cells(4).Text & "") Then
                lblMsg.Text = "Custom security settings based on Security Workgroup: " & CType(gridUser.SelectedItem.FindControl("ddGroup"), DropDownList).SelectedItem.Text
                fb_ShowCustomSettingMsg = True
                e.Item.Cells(2).BackColor = Drawing.Color.LightSeaGreen
            End If
        End If
    End Sub

    Private Sub UsersReports_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If Not fb_ShowCustomSettingMsg Then
            lblMsg.Text = ""
        End If

        ' The contact lookup runs only when a row is selected. The contact id is taken from cell
        ' 9.
        If gridUser.SelectedIndex <> -1 AndAlso gridUser.Items.Count > 0 Then
            ' Check the if users has an ID
            Dim ls_sql_Contact As String = "SELECT COUNT(*) FROM Contact WHERE Contact_ID ='" & Replace(gridUser.SelectedItem.Cells(9).Text, "'", "''") & "';"
            Dim ls_Result As String = gf_ExecuteQueryScalar(ls_sql_Contact, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            ' Go to the contact button for logged user.
            If ls_Result = "" Or ls_Result = "0" Then
                ' "return false" keeps the button from posting back. The script either alerts or
                ' sends the parent window to the contact edit page.
                btnGoToContact.Attributes.Add("onclick", "javascript: alert('Contact record does not exist for this user.'); return false;")
            Else
                btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
            End If
        End If
    End Sub
    Private Sub fp_Refresh()

        bindGridUser()
        ' gp_gridUserRefresh runs before bindReportGrid, which reads gridUser.SelectedItem. With
        ' no user rows, the report grid is not rebound.
        If gridUser.Items.Count > 0 Then
            Call gp_gridUserRefresh(gridUser)
            Call bindReportGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)
        End If
    End Sub
    Private Sub chkFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilter.CheckedChanged
        Call fp_Refresh()
    End Sub
    Private Sub btnDone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Dim Final As String

        ' An empty string means the details passed validation; any other text is shown to the
        ' user.
        Final = pref_User_functions.gf_ValidateUser(hdnUserDetails.Value)

        If Final = "" Then
            ' hdnUserDetails carries four caret-separated fields, passed to InsertUser in order.
            Call pref_User_functions.InsertUser(hdnUserDetails.Value.Split("^")(0), hdnUserDetails.Value.Split("^")(1), hdnUserDetails.Value.Split("^")(2), hdnUserDetails.Value.Split("^")(3))
            Call fp_Refresh()
        Else
            Alert.Show(Final)
        End If
    End Sub
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_Save_user_security_report()

        ' The success message is registered as a startup script, so it runs after the page
        ' reloads.
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)


    End Sub
    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
       

        'Update the Custom users
        fp_Save_user_security_report()
        

    End Sub
    Protected Sub fp_Save_user_security_report()
        Dim orecord As user_security_report
        Dim li_Row_Count As Integer

        ' Pending edits to the user grid are written first, and then the flag is reset so they are
        ' not written twice.
        If hdngridUserUpdated.Value Then
            pref_User_functions.gridUserUpdate(gridUser)
            hdngridUserUpdated.Value = False
        End If


        ' One record object is reused for every changed row, so is_allowed and is_custom are
        ' overwritten on each pass.
        orecord = New user_security_report

        For li_Row_Count = 0 To gridReport.Items.Count - 1
                ' A row is written only when its stored value in cell 4 differs from the checkbox
                ' value converted with CInt.
                If (gridReport.Items(li_Row_Count).Cells(4).Text & "") <> CInt((CType(gridReport.Items(li_Row_Count).FindControl("chkAllowed"), CheckBox).Checked)).ToString Then

                    ' In VB, CInt(True) is -1, so Math.Abs maps a checked box to 1 and an
                    ' unchecked box to 0.
                    orecord.is_allowed = Math.Abs(CInt((CType(gridReport.Items(li_Row_Count).FindControl("chkAllowed"), CheckBox).Checked)))

                    ' The row is marked custom when the new value differs from the group value in
                    ' cell 5. For example, a group value of 0 and a newly checked box give
                    ' is_custom = 1.
                    If (gridReport.Items(li_Row_Count).Cells(5).Text & "") <> (orecord.is_allowed & "") Then
                        orecord.is_custom = 1
                    Else
                        orecord.is_custom = 0
                    End If
                    ' Cell 0 holds users_security_report_id, which identifies the row to update.
                    orecord.Update(Guid.Parse(gridReport.Items(li_Row_Count).Cells(0).Text))

                End If
        Next

        ' Rebinding shows the stored values and recomputes the custom-setting highlights.
        If gridUser.SelectedItem IsNot Nothing Then
            bindReportGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)
        End If
    End Sub
    Private Sub ddType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddType.SelectedIndexChanged
        ' With no user selected there is no user or group to filter the reports by.
        If gridUser.SelectedIndex = -1 Then Exit Sub
        bindReportGrid(gridUser.SelectedItem.Cells(0).Text, gridUser.SelectedItem.Cells(1).Text)
    End Sub

End Class
