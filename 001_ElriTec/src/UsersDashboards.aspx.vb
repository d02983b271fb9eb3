Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for the users dashboard page. It restores a saved user filter, binds the user grid,
''' and for the selected user fills a default-home dropdown and two assignment grids (chart
''' categories and home portal items). Every detail query and every edit takes its user id from cell
''' 0 of the selected gridUser row.
''' </summary>
Public Class UsersDashboards
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page instances are recreated on each request, so this is True only while Page_Load runs.
    ''' Event handlers that run after Page_Load, such as the delete, done and filter handlers,
    ''' therefore pass False to bindGridUser.
    ''' </summary>
    Dim bFirstLoad As Boolean = True

    '***********************************************************************************************
    '** Procedure  : Page_Load
    '** Description: Pageload at first loading
    '** Called By  : Web page
    '***********************************************************************************************
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Check is the pages alrdy expire?
        If Session("ID") <> Session.SessionID Then
            ' A session that does not carry the stored ID, for example a new one after a timeout,
            ' gets the timeout message instead of the page.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            ' Response.End stops the request here, so none of the filter restoring or binding
            ' below runs for an expired session.
            Response.End()
        End If

        'Must be the very first statement of page load
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' On first load each filter control is restored from its gridUser_Filter_* session key.
        ' Appending "" turns a missing key (Nothing) into "", so a key that was never saved leaves
        ' the control at its markup default.
        If Not IsPostBack Then
            If (Session("gridUser_Filter_txtStartText") & "") <> "" Then txtStart.Text = Session("gridUser_Filter_txtStartText")
            If (Session("gridUser_Filter_ddOrAnd") & "") <> "" Then ddOrAnd.SelectedValue = Session("gridUser_Filter_ddOrAnd")
            If (Session("gridUser_Filter_txtContains") & "") <> "" Then txtContains.Text = Session("gridUser_Filter_txtContains")
            If (Session("gridUser_Filter_chkActive") & "") <> "" Then chkActive.Checked = Session("gridUser_Filter_chkActive")
            If (Session("gridUser_Filter_chkOnLeave") & "") <> "" Then chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            If (Session("gridUser_Filter_chkOnLeave") & "") <> "" Then chkOnLeave.Checked = Session("gridUser_Filter_chkOnLeave")
            If (Session("gridUser_Filter_chkTerminated") & "") <> "" Then chkTerminated.Checked = Session("gridUser_Filter_chkTerminated")
            ' The stored group filter is applied only when it is a real group id.
            If (Session("gridUser_Filter_ddFGroup") & "") <> "" Then
                Select Case Session("gridUser_Filter_ddFGroup")
                    ' Guid.Empty is the value of the blank entry that fp_fillGroupDropDown
                    ' inserts, meaning "no group", so it is skipped and the list keeps its
                    ' default.
                    Case Guid.Empty.ToString
                    ' This runs before fp_fillGroupDropDown binds the items. A ListControl keeps a
                    ' SelectedValue assigned while empty and applies it when DataBind runs.
                    Case Else : ddFGroup.SelectedValue = Session("gridUser_Filter_ddFGroup")
                End Select
            End If
            If (Session("gridUser_Filter_chkFilter") & "") <> "" Then chkFilter.Checked = Session("gridUser_Filter_chkFilter")

            ' The group table must be in ViewState before the grid binds, because
            ' gridUser_ItemDataBound reads ViewState("GroupDataTable") for every row's ddGroup
            ' list.
            Call fp_fillGroupDropDown()
            ' bindGridUser calls ViewState("OrderBy").ToString, which would fail on Nothing, so
            ' the default sort by user name is set before the first refresh.
            ViewState("OrderBy") = "clc_user_name ASC"
            Call fp_Refresh()
            ' Runs after fp_Refresh, on first load only, to set hdnSecChk for the page's script.
            Call fp_CheckForDefaultGroup()

            If Session("AccessPreferences") = False Then
                btnGoToContact.Visible = False
                btnNew.Visible = False
                ' Without the preferences right, the contact button, the new-user button and the
                ' filter panel are hidden, so only the grid and details show.
                divDashFilterUsers.Visible = False
            End If
        Else
            'Check where the post back come from
            'purpose of this checking is for 1) sorting
            '                                2)retaining the filter after deleting
            '                                3)retaining the filter after delete or update security user
            If Request.Form("__EVENTTARGET") = "ApplyFilter" Then
                ' A postback whose event target is "ApplyFilter" rebinds through the same path as
                ' toggling chkFilter, so the current filter controls stay applied to the grid.
                Me.chkFilter_CheckedChanged(Nothing, Nothing)
            End If
        End If
        ' From here on, any event handler in this request sees bFirstLoad as False.
        bFirstLoad = False
    End Sub
    '***********************************************************************************************
    '** Procedure  : fp_fillGroupDropDown
    '** Description: fill the dropdown in the filter section
    '** Called By  : Page_Load
    '***********************************************************************************************
    Protected Sub fp_fillGroupDropDown()
        ' Loads every security group, unfiltered, as id/name pairs for both the filter list and
        ' the per-row ddGroup lists.
        Dim strSQLstring As String = "SELECT [security_group_id], [name] FROM security_group;"
        ' Kept in ViewState so that grid row binding on later postbacks can reuse the table
        ' without querying again.
        ViewState("GroupDataTable") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQLstring)

        ' StateBag returns the stored object itself, so the blank row inserted below is also in
        ' the table the grid rows bind to.
        Dim GroupDataTable As DataTable = ViewState("GroupDataTable")
        Dim emptyRow As DataRow = GroupDataTable.NewRow
        ' A blank entry with Guid.Empty as its value is placed first. Page_Load treats that value
        ' as "no group selected".
        emptyRow(0) = Guid.Empty
        emptyRow(1) = ""
        GroupDataTable.Rows.InsertAt(emptyRow, 0)

        ddFGroup.DataTextField = "name"
        ddFGroup.DataValueField = "security_group_id"
        ' Binding uses the table from ViewState, including the blank first row.
        ddFGroup.DataSource = ViewState("GroupDataTable")
        ddFGroup.DataBind()
    End Sub
    '***********************************************************************************************
    '** Procedure  : fp_CheckForDefaultGroup
    '** Description: to check for default security group
    '** Called By  : Page_Load
    '***********************************************************************************************
    Sub fp_CheckForDefaultGroup()
        ' Counts security groups flagged as default. Any non-zero is_default value counts.
        Dim strSQL As String = "SELECT COUNT(*) FROM [security_group] WHERE [is_default] <> 0;"
        Dim strCnt As String
        strCnt = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        ' An empty result or a count of zero means no default group exists. Any other count, such
        ' as "2", sets False.
        If strCnt = "" Or strCnt = "0" Then
            ' Assigning a Boolean to the string Value stores the text "True" or "False".
            hdnSecChk.Value = True 'Use for registering JS inside aspx
        Else
            hdnSecChk.Value = False 'Use for registering JS inside aspx
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : ff_IsNull
    '** Description: check is the object is null
    '***********************************************************************************************
    Public Function ff_IsNull(ByVal objParam As Object) As Boolean
        ' Returns True only when the argument converts to the Boolean True.
        Try
            ' A DBNull value gives False.
            If IsDBNull(objParam) Then Return False
            ' Otherwise the value is implicitly converted to Boolean, so Nothing gives False and
            ' True gives True.
            Return objParam
        Catch ex As Exception
            ' A value that cannot be converted to Boolean, such as a non-numeric string, lands
            ' here and gives False.
            Return False
        End Try
    End Function
    '***********************************************************************************************
    '** Procedure  : bindGridUser
    '** Description: bind the gridUser datagred
    '** Called By  : fp_Refresh
    '***********************************************************************************************
    Protected Sub bindGridUser()
        ' Passes the filter controls, the current sort and bFirstLoad to
        ' pref_User_functions.bindGridUser. The sort string must already be in ViewState.
        pref_User_functions.bindGridUser(gridUser, chkFilter, txtStart, txtContains, ddOrAnd, chkActive, chkOnLeave, chkTerminated, ddFGroup, bFirstLoad, ViewState("OrderBy").ToString)
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridUser_DeleteCommand
    '** Description: When user click on the delete icon in the datagrid gridUser
    '** Called By  : Web Page
    '***********************************************************************************************
    Private Sub gridUser_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridUser.DeleteCommand
        ' The grid is rebound only when the delete call returns 1; for any other result the grid
        ' is left as it is.
        If pref_User_functions.gridUser_DeleteCommand(e) = 1 Then fp_Refresh()
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridUser_ItemDataBound
    '** Description: Format datagrid gridUSer and also fill the dropdown for the datagrid
    '** Called By  : Web Page
    '***********************************************************************************************
    Private Sub gridUser_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridUser.ItemDataBound
        'Place instructions within format datagrid procedure
        'Data viewers cannot understand why the instructions in the list are not consistent
        For i = 0 To gridUser.Columns.Count - 1
            ' Every cell in every item, the header included, gets a "Sort by" tooltip for its
            ' column. Each item must therefore have at least as many cells as the grid has
            ' columns.
            Dim strTooltip As String = "Sort by " & gridUser.Columns(i).HeaderText
            Dim objTbcCell As TableCell = e.Item.Cells(i)
            objTbcCell.ToolTip = strTooltip
        Next

        ' Only data rows (normal, alternating or selected) have a ddGroup dropdown to fill; the
        ' header, footer and other item types are skipped.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            DirectCast(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataTextField = "name"
            DirectCast(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataValueField = "security_group_id"
            ' Binds to the ViewState group table, so each row lists the blank Guid.Empty entry
            ' followed by every group.
            DirectCast(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataSource = ViewState("GroupDataTable")
            DirectCast(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).DataBind()
            ' Cell 1 holds the row's group id as text, and the dropdown selects the group whose id
            ' matches it.
            DirectCast(e.Item.Cells(2).FindControl("ddGroup"), DropDownList).SelectedValue = e.Item.Cells(1).Text
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridUser_SelectedIndexChanged
    '** Description: When the selected index in the datagrid gridUser changes, fill all the relevant controls
    '** Called By  : Web Page
    '***********************************************************************************************
    Private Sub gridUser_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridUser.SelectedIndexChanged
        ' The selected index and the user id from cell 0 are saved in session state.
        Session("gridUser_SelectedIndex") = gridUser.SelectedIndex
        Session("gridUser_SelectedUserID") = gridUser.SelectedItem.Cells(0).Text

        ' The detail controls reload for the newly selected user id.
        Call fp_FillControls(gridUser.SelectedItem.Cells(0).Text)
        ' The same user id is also kept in ViewState.
        ViewState("user_id") = gridUser.SelectedItem.Cells(0).Text
    End Sub
    '***********************************************************************************************
    '** Procedure  : btnDone_Click
    '** Description: When user insert a new record with the info from hidden field
    '** Called By  : Web Page
    '***********************************************************************************************
    Private Sub btnDone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDone.Click
        ' hdnUserDetails carries the new user's fields joined by "^". An empty string from the
        ' validator means the data passed; anything else is the message to show.
        Dim strResult As String = pref_User_functions.gf_ValidateUser(hdnUserDetails.Value)
        If strResult = "" Then
            ' Fields 0 to 3 of the caret-split value are passed in order. For example, "a^b^c^d"
            ' passes "a", "b", "c" and "d".
            pref_User_functions.InsertUser(hdnUserDetails.Value.Split("^"c)(0), hdnUserDetails.Value.Split("^"c)(1), hdnUserDetails.Value.Split("^"c)(2), hdnUserDetails.Value.Split("^"c)(3))
            Call fp_Refresh()
        Else
            ' On failed validation nothing is inserted and the grid is not refreshed.
            Alert.Show(strResult)
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : chkFilter_CheckedChanged
    '** Description: When user click the checkfilter checkbox
    '** Called By  : Web Page
    '***********************************************************************************************
    Private Sub chkFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilter.CheckedChanged
        ' Checking or unchecking the filter rebinds the grid. Page_Load also calls this directly
        ' with Nothing arguments for the ApplyFilter postback.
        Call fp_Refresh()
    End Sub
    '***********************************************************************************************
    '** Procedure  : fp_Refresh
    '** Description: refresh this page after unclear print out from the database
    '** Called By  : form load,
    '                gridUser_DeleteCommand,
    '                btnDone_Click,
    '                chkFilter_CheckedChanged
    '***********************************************************************************************
    Protected Sub fp_Refresh()
        ' Rebinds gridUser with the current filter controls and sort order.
        Call bindGridUser()

        ' When the filter leaves no rows, the detail controls are not refilled and keep whatever
        ' they last showed.
        If gridUser.Items.Count > 0 Then
            gp_gridUserRefresh(gridUser)
            ' Reads cell 0 of gridUser.SelectedItem, so a row must be selected once
            ' gp_gridUserRefresh returns.
            Call fp_FillControls(gridUser.SelectedItem.Cells(0).Text)
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : UsersDashBoards_PreRender
    '** Description: To enable go to contact button
    '** Called By  : Web Page
    '***********************************************************************************************
    Private Sub UsersDashBoards_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Runs on every request just before rendering, so the contact button always targets the
        ' row selected at that point.
        If gridUser.SelectedIndex <> -1 Then
            ' An empty grid has no selected row to read, even if a selected index is still set.
            If gridUser.Items.Count = 0 Then Exit Sub
            ' The button's click handler navigates the parent window to the contact edit page,
            ' using the contact id in cell 9 of the selected row. Returning false stops the
            ' button's own postback.
            btnGoToContact.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gridUser.SelectedItem.Cells(9).Text & "'; return false;")
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : fp_FillControls
    '** Description: fill in the controls when the gridUSer selected index changes
    '** Called By  : gridUser_SelectedIndexChanged, fp_Refresh
    '***********************************************************************************************
    Protected Sub fp_FillControls(ByVal pID As String)
        ' Lists distinct homes belonging to the user within the session's client. System homes get
        ' a leading '*' in their displayed name.
        Dim strSQL As String = "SELECT DISTINCT(h.home_id) AS home_id, (CASE WHEN flag_system = 1 THEN '*' + h.home_name ELSE h.home_name END) AS home_name FROM home h" & _
                               " WHERE h.ol_client_id = " & Session("gs_ol_client") & _
                               " AND h.user_id = '" & Replace(pID, "'", "''") & "';"
        Dim HomeRst As Data.DataTable
        HomeRst = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        ddHomeDefault.DataTextField = "home_name"
        ddHomeDefault.DataValueField = "home_id"
        ddHomeDefault.DataSource = HomeRst
        ddHomeDefault.DataBind()

        ' An empty result leaves the first home selected. Any exception here is swallowed,
        ' including a stored home_screen_id that is not in the list, because SelectedValue throws
        ' for a value missing from the items.
        Try 'Silent Checking only, there may not have home page setting
            strSQL = "SELECT home_screen_id FROM user_table WHERE user_id ='" & Replace(pID, "'", "''") & "';"
            strSQL = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If strSQL <> "" Then ddHomeDefault.SelectedValue = strSQL
        Catch ex As Exception

        End Try

        'Label
        lblUserName.Text = gridUser.SelectedItem.Cells(4).Text
        ' The tooltip uses the name shown in lblUserName, which comes from cell 4 of the selected
        ' row.
        btnGoToContact.ToolTip = "Go to the contact record of " & lblUserName.Text
        ' Both grid binders read the user id from gridUser.SelectedItem rather than from pID, so
        ' the selected row must be the same user as pID.
        Call fp_bindChartCategoryGrid()
        Call fp_bindHomePortalsGrid()
    End Sub
    '***********************************************************************************************
    '** Procedure  : fp_bindChartCategoryGrid
    '** Description: To bind the chaet category grid
    '** Called By  : fp_FillControls
    '***********************************************************************************************
    Private Sub fp_bindChartCategoryGrid()
        ' Builds one row per chart category, with flag_active set to 1 when the selected user has
        ' that category assigned and 0 when not.
        Dim strSQL As String = " Select [chart_categories].[chart_category_id]"
        ' System categories are shown with a leading '*' unless the name already starts with one.
        ' For example, "Sales" becomes "*Sales", while "*Sales" stays "*Sales".
        strSQL &= ",(CASE WHEN flag_system = 1 and LEFT(name,1) <> '*' THEN '*' + name ELSE name END) as name"
        strSQL &= ",[sort_order]"
        strSQL &= ",[shuffle]"
        strSQL &= ",[chart_categories].[ol_client_id]"
        strSQL &= ",[flag_system]"
        strSQL &= ",(CASE WHEN user_id IS NULL THEN 0 ELSE 1 END) as flag_active"
        strSQL &= " FROM [chart_categories] "
        ' The derived table holds only the selected user's assignments, so after the LEFT JOIN
        ' user_id is either that user's id or NULL.
        strSQL &= " LEFT JOIN (SELECT chart_category_id, user_id FROM [user_chart_categories] WHERE [user_id]='" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "') AS user_chart_categories  ON [chart_categories].[chart_category_id] = [user_chart_categories].[chart_category_id]"
        ' Because the joined user_id can only be the selected user or NULL, this condition keeps
        ' every category row. flag_active is what separates assigned rows from unassigned ones.
        strSQL &= " WHERE [user_id]='" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "' or [user_id] IS NULL"
        Dim rst As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        gridChartCategory.DataSource = rst
        gridChartCategory.DataBind()
    End Sub
    '***********************************************************************************************
    '** Procedure  : fp_bindHomePortalsGrid
    '** Description: To bind the home portals grid
    '** Called By  : fp_FillControls
    '***********************************************************************************************
    Private Sub fp_bindHomePortalsGrid()
        ' Builds one row per home master item, with flag_active set to 1 when the selected user
        ' has that item assigned.
        Dim strSQL As String = " Select [home_master_items].[home_master_item_id]"
        strSQL &= ",[sort_order]"
        strSQL &= ",[shuffle]"
        strSQL &= ",[item_type]"
        strSQL &= ",[description]"
        strSQL &= ",(CASE WHEN user_id IS NULL THEN 0 ELSE 1 END) as flag_active"
        strSQL &= " FROM [home_master_items] "
        ' As with chart categories, the join is limited to the selected user's links, so
        ' unassigned items come back with a NULL user_id.
        strSQL &= " LEFT JOIN (SELECT home_master_item_id, user_id FROM [user_home_master_items] WHERE [user_id]='" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "') AS user_home_master_items  ON [home_master_items].[home_master_item_id] = [user_home_master_items].[home_master_item_id]"
        ' This condition matches the selected user or NULL, so every home master item is returned.
        strSQL &= " WHERE [user_id]='" & Replace(gridUser.SelectedItem.Cells(0).Text, "'", "''") & "' or [user_id] IS NULL"
        Dim rst As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        gridHomePortals.DataSource = rst
        gridHomePortals.DataBind()
    End Sub
    '***********************************************************************************************
    '** Procedure  : cmdDefault_Click
    '** Description: to open the usersdashboarddefault page
    '** Called By  : WebPage
    '***********************************************************************************************
    Private Sub cmdDefault_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdDefault.Click
        ' Nothing happens when no user row is selected.
        If Me.gridUser.SelectedIndex <> -1 Then
            ' Opens UsersDashBoardsDefault.aspx in a named pop-up window for the selected user id
            ' and brings it to the front. Because the window name is fixed, repeated clicks reuse
            ' the same window.
            Page.ClientScript.RegisterClientScriptBlock(GetType(UsersDashboards), "MyWin", "<script language=Javascript>var Nwnd=window.open('UsersDashBoardsDefault.aspx?UserID=" & gridUser.SelectedItem.Cells(0).Text & "','Setup_Selected_Users_Home_Screens','status=0,top=0,left=0,toolbar=0,scrollbars=1,resizable=1');Nwnd.focus();</script>")
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridChartCategory_DeleteCommand
    '** Description: To delete a chart category
    '** Called By  : WebPage
    '***********************************************************************************************
    Private Sub gridChartCategory_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridChartCategory.DeleteCommand
        Dim rroChartCategory As New chart_categories
        ' Cell 0 must hold the category id as a GUID string; any other text makes Guid.Parse throw
        ' before the delete runs.
        rroChartCategory.Delete_chart_categories(Guid.Parse(e.Item.Cells(0).Text))
        ' The grid rebinds for the same selected user so the deleted category disappears.
        fp_bindChartCategoryGrid()
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridChartCategory_ItemCommand
    '** Description: To add a chart category
    '** Called By  : WebPage
    '***********************************************************************************************
    Private Sub gridChartCategory_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridChartCategory.ItemCommand
        ' DataGrid raises ItemCommand for every command, including Delete and Update, so only the
        ' footer's "Insert" command is handled here.
        If e.CommandName = "Insert" Then
            Dim rroChartCategory As New chart_categories
            ' A new category gets a fresh id, the footer text as its name, sort order 0 and the
            ' session's client id.
            rroChartCategory.chart_category_id = Guid.NewGuid
            rroChartCategory.name = DirectCast(e.Item.FindControl("txtFooterChartCategory"), TextBox).Text
            rroChartCategory.sort_order = 0
            rroChartCategory.ol_client_id = Session("gs_ol_client")
            rroChartCategory.Insert_chart_categories()
            ' Rebinding shows the new category, unassigned for the selected user until its
            ' checkbox is saved.
            fp_bindChartCategoryGrid()
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridChartCategory_ItemDataBound
    '** Description: To change the format of the chart category grid
    '** Called By  : WebPage
    '***********************************************************************************************
    Private Sub gridChartCategory_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridChartCategory.ItemDataBound
        ' Only data rows carry the name textbox and delete button.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            Select Case e.Item.Cells(1).Text & ""
                ' When cell 1 holds "1", the category name becomes read-only and its delete button
                ' is hidden. Any other value leaves the row editable and deletable.
                Case "1"
                    DirectCast(e.Item.Cells(2).FindControl("txtChartCategory"), TextBox).ReadOnly = True
                    DirectCast(e.Item.Cells(2).FindControl("lnkChartCategoryDelete"), ImageButton).Visible = False
            End Select
        End If
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridChartCategory_UpdateCommand
    '** Description: To add and remove from the [user_chart_categories] table
    '** Called By  : WebPage
    '***********************************************************************************************
    Private Sub gridChartCategory_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridChartCategory.UpdateCommand
        '####Users Check ticked have been moved. Now put in to the rro level table [user_chart_categories]
        Dim rroChartCategory As New chart_categories
        ' The category name is saved from the row's textbox first; the assignment for the selected
        ' user is then added or removed.
        rroChartCategory.name = DirectCast(e.Item.FindControl("txtChartCategory"), TextBox).Text
        rroChartCategory.Update_chart_categories(Guid.Parse(e.Item.Cells(0).Text))

        Dim rroUserChartCategories As New user_chart_categories
        ' A checked chkActive adds a link row between the selected user and this category.
        If DirectCast(e.Item.FindControl("chkActive"), CheckBox).Checked = True Then
            rroUserChartCategories.user_chart_categorie_id = Guid.NewGuid
            rroUserChartCategories.ol_client_id = Session("gs_ol_client")
            rroUserChartCategories.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
            rroUserChartCategories.chart_category_id = Guid.Parse(e.Item.Cells(0).Text)
            rroUserChartCategories.Insert_user_chart_categories()
        Else
            Dim lo_Sql As New SQLNative
            lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, Guid.Parse(gridUser.SelectedItem.Cells(0).Text))
            lo_Sql.AddParameter("@chart_category_id", SqlDbType.UniqueIdentifier, Guid.Parse(e.Item.Cells(0).Text))
            ' An unchecked box removes every link between this user and category. Both ids are
            ' passed as parameters rather than concatenated into the SQL text.
            lo_Sql.ExecuteSql("DELETE FROM [user_chart_categories] WHERE [user_id] = @user_id AND [chart_category_id] = @chart_category_id;")
        End If
        ' Rebinding recomputes flag_active from the link table.
        fp_bindChartCategoryGrid()
    End Sub
    '***********************************************************************************************
    '** Procedure  : cmdSaveHomeDefault_Click1
    '** Description: To save the home screen
    '** Called By  : WebPage
    '***********************************************************************************************
    Protected Sub cmdSaveHomeDefault_Click1(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveHomeDefault.Click
        Dim rruser As New users
        ' A blank selection leaves home_screen_id unassigned on the users object. Otherwise the
        ' value must parse as a GUID.
        If ddHomeDefault.SelectedValue <> "" Then rruser.home_screen_id = Guid.Parse(ddHomeDefault.SelectedValue)

        ' The update targets the user in cell 0 of the selected row.
        rruser.Update_users(Guid.Parse(gridUser.SelectedItem.Cells(0).Text))
        ' A client script shows the saved message after the postback completes.
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub
    '***********************************************************************************************
    '** Procedure  : gridHomePortals_UpdateCommand
    '** Description: insert/delete into the user_home_master_items table
    '** Called By  : WebPage
    '***********************************************************************************************
    Private Sub gridHomePortals_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridHomePortals.UpdateCommand
        Dim rroUserHomeMasterItem As New user_home_master_item
        ' A checked chkActive adds a link between the selected user and this home master item; an
        ' unchecked box removes it.
        If DirectCast(e.Item.FindControl("chkActive"), CheckBox).Checked = True Then
            rroUserHomeMasterItem.user_home_master_item_id = Guid.NewGuid
            rroUserHomeMasterItem.ol_client_id = Session("gs_ol_client")
            rroUserHomeMasterItem.user_id = Guid.Parse(gridUser.SelectedItem.Cells(0).Text)
            ' Cell 0 of the portal row holds the home master item id.
            rroUserHomeMasterItem.home_master_item_id = Guid.Parse(e.Item.Cells(0).Text)
            rroUserHomeMasterItem.Insert_user_home_master_items()
        Else
            Dim lo_Sql As New SQLNative
            lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, Guid.Parse(gridUser.SelectedItem.Cells(0).Text))
            lo_Sql.AddParameter("@home_master_item_id", SqlDbType.UniqueIdentifier, Guid.Parse(e.Item.Cells(0).Text))
            ' Deletes every link for this user and item pair, using parameters for both ids.
            lo_Sql.ExecuteSql("DELETE FROM [user_home_master_items] WHERE [user_id] = @user_id AND [home_master_item_id] = @home_master_item_id;")
        End If
        ' Rebinding refreshes the flag_active state of every home master item for the selected
        ' user.
        fp_bindHomePortalsGrid()
    End Sub
End Class
