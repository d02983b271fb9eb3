Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Partial Class ProjectTeams
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Carries the new member row's id from an add handler into gridMembers_ItemDataBound, which
    ''' swaps it for that row's item index so the handler can select the row; it is cleared again
    ''' after each add.
    ''' </summary>
    Private lsAddedRecordMember As String
    ''' <summary>
    ''' Works like lsAddedRecordMember, but for gridTeams: it starts as the new team's Guid text and
    ''' becomes the matching row's item index during binding.
    ''' </summary>
    Private lsAddedRecordTeam As String

    ''' <summary>
    ''' Stops the response when the stored session marker no longer matches the current session. On
    ''' first load it sets up sorting, binds both grids and fills the autocomplete lookup tables. It
    ''' also handles the "FillBillRate" postback raised from the client.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Response.End ends the request here, so nothing below runs for an expired session.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' The radio button is forced on for every request, postbacks included, so any earlier
        ' client choice is overwritten.
        radProject.Checked = True
        If Not IsPostBack Then
            ' Sets the defaults first; the two fp_get...SortOrder calls then replace them with the
            ' user's saved preference when one exists and parses.
            ViewState("OrderBy") = "sort_order DESC"
            ViewState("sSortDir") = ("sort_order DESC")
            fp_getGridTeamSortOrder()
            fp_getGridMemberSortOrder()
            ' Order matters: bindTeamGrid must fill gridTeams before fp_Refresh can pick a
            ' selected team and bind that team's members.
            bindTeamGrid()
            fp_Refresh()
            ' Lookup tables go into Session, where the client GetItems autocomplete calls find
            ' them under the keys ProjectTeams_Role and ProjectTeams_Members.
            fillAjaxSessions()
        End If
        ' ViewState("SelectedTeamsId") holds a grid index, not a team id. On first load it is set
        ' only if fp_Refresh ran through a path that stored it, so the logged page name may end
        ' empty.
        If Not IsPostBack Then gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Teams:ProjectTeams:" & ViewState("SelectedTeamsId"), "")
        ' postEventSourceID and postEventArgumentID are the standard __EVENTTARGET and
        ' __EVENTARGUMENT form fields. A client __doPostBack with target "FillBillRate" passes a
        ' user id as its argument.
        If Me.Page.IsPostBack AndAlso Not IsNothing(Request.Form(postEventSourceID)) AndAlso
                Request.Form(postEventSourceID).ToString() = "FillBillRate" Then
            fp_setBillrate(Request.Form(postEventArgumentID).ToString())
        End If
    End Sub
    ''' <summary>
    ''' Applies a chosen user's HR bill rate and status to that user's row in the selected team's
    ''' member grid. It first refuses a user the team already holds, checked against the database.
    ''' Rates come from the ProjectTeams_Members session table filled by fillAjaxSessions. Any
    ''' exception, such as no matching row in that table, is swallowed and the page renders
    ''' unchanged.
    ''' </summary>
    Private Sub fp_setBillrate(ByVal uId As String)
        Try
            Dim lsSql As String
            lsSql = "SELECT COUNT(*) FROM pref_project_team_member WHERE user_id ='" & uId.Replace("'", "''") & "'"
            ' The team id comes from the first cell of the selected team row, so this method needs
            ' a team to be selected.
            lsSql = lsSql & " AND pref_project_team_id = '" & gridTeams.SelectedItem.Cells(0).Text & "';"
            lsSql = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
            ' The scalar comes back as text, so both "" and "0" mean no existing row; any other
            ' count means a duplicate.
            If lsSql <> "" AndAlso lsSql <> "0" Then
                Alert.Show("User is already added")
                ' Rebinds the member grid so the edit the user just made is dropped in favour of
                ' the stored data.
                gridTeams_SelectedIndexChanged(Nothing, Nothing)
                Exit Sub
            End If
            Dim loTbl As New DataTable

            loTbl = Session.Item("ProjectTeams_Members")
            If loTbl.Rows.Count > 0 Then
                Dim loRow() As DataRow
                ' Looks the user up in the autocomplete table, whose columns are ID, bill_rate,
                ' user_id and status. That is why index 1 is read as the rate and index 3 as the
                ' status below.
                loRow = loTbl.Select("user_id = '" & uId.Replace("'", "''") & "'")
                Dim icount As Integer
                Dim loothlistItem As DataGridItem
                For Each loothlistItem In gridMembers.Items
                    icount = CInt(loothlistItem.ItemIndex.ToString)
                    Dim lsId As String = CType(gridMembers.Items(icount).FindControl("HiddenMember"), HiddenField).Value
                    ' HiddenMember holds the user id picked in a row, so only rows already showing
                    ' this user get updated.
                    If lsId = uId Then
                        Dim loPtm As New pref_project_team_member
                        loPtm.user_id = Guid.Parse(uId)
                        ' Only the first match is used; an empty match array throws here and the
                        ' outer Catch ends the method.
                        loPtm.billing_rate = CDbl(loRow(0)(1))
                        If loRow(0)(3).ToString = "Active" Then
                            loPtm.flag_active = 1
                        Else
                            loPtm.flag_active = 0
                        End If

                        ' Cells(0) of a member row holds its pref_project_team_member_id, the key
                        ' the update targets.
                        loPtm.Update_pref_project_team_member(Guid.Parse(gridMembers.Items(icount).Cells(0).Text))
                        gridTeams_SelectedIndexChanged(Nothing, Nothing)
                    End If
                Next
            End If
        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the clicked member by the id in its first cell, then rebinds through fp_Refresh.
    ''' Afterwards it restores the team selection stored in ViewState, so the highlighted team
    ''' survives the rebind.
    ''' </summary>
    Private Sub gridMembers_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridMembers.DeleteCommand

        Dim loPtm As New pref_project_team_member

        loPtm.Delete_pref_project_team_member(Guid.Parse(e.Item.Cells(0).Text), "", "")
        fp_Refresh()
        If ViewState("SelectedTeamsId") & "" <> "" AndAlso ViewState("SelectedTeamsId") <> "-1" Then
            gridTeams.SelectedIndex = ViewState("SelectedTeamsId")
        End If

    End Sub
    ''' <summary>
    ''' Saves pending grid edits first, with pFromCode True so no rebind or message happens. It then
    ''' inserts a blank member for the selected team and rebinds, and selects and focuses the new
    ''' row. This requires a selected team; there is no guard here, unlike lnkbtnAdd_Click.
    ''' </summary>
    Private Sub btnAddRecordMember_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecordMember.Click
        lnkSave_Click(lnkSave, New EventArgs, True)

        Dim lsSql As String
        Dim lsMaxSortOrder As String

        Dim poPtm As New pref_project_team_member
        poPtm.pref_project_team_member_id = Guid.NewGuid
        poPtm.pref_project_team_id = Guid.Parse(gridTeams.SelectedItem.Cells(0).Text)

        lsSql = "SELECT max(sort_order) FROM pref_project_team_member WHERE ol_client_id = 1;"
        lsMaxSortOrder = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
        ' MAX over no rows returns NULL, which arrives as an empty string, so the first member
        ' gets sort_order 0. Otherwise it gets one more than the highest, for example 7 becomes 8.
        If lsMaxSortOrder = "" Then
            poPtm.sort_order = 0
        Else
            poPtm.sort_order = CInt(lsMaxSortOrder) + 1
        End If

        poPtm.ol_client_id = CInt(Session("gs_ol_client"))
        poPtm.Insert_pref_project_team_member()
        lsAddedRecordMember = poPtm.pref_project_team_member_id.ToString
        ' During this bind, gridMembers_ItemDataBound replaces the Guid in lsAddedRecordMember
        ' with the new row's index. For example, if the row lands at index 3, the field becomes
        ' "3" and is selected next.
        bindMemberGrid(gridTeams.SelectedItem.Cells(0).Text)
        If gridMembers.Items.Count > 0 Then
            ' If no row matched, the field still holds a Guid, which is not numeric, so the first
            ' row is selected instead.
            gridMembers.SelectedIndex = If(IsNumeric(lsAddedRecordMember), lsAddedRecordMember, 0)
            gridMembers.SelectedItem.FindControl("txtMember").Focus()
        End If
        lsAddedRecordMember = ""
    End Sub

    ''' <summary>
    ''' Adds "Sort by" tooltips to the header cells. On data rows it attaches client autocomplete
    ''' and change-tracking handlers, and it records the item index of a just-added row. The footer
    ''' gets autocomplete only.
    ''' </summary>
    Private Sub gridMembers_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridMembers.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then

            Dim liCol As Integer
            Dim lsHeader As String
            For liCol = 0 To Me.gridMembers.Columns.Count - 1

                lsHeader = "Sort by " & gridMembers.Columns(liCol).HeaderText
                Dim tc As TableCell = e.Item.Cells(liCol)
                tc.ToolTip = lsHeader

            Next
        End If

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item _
                Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Typing or focusing clears a value that contains '[' and then calls GetItems against
            ' the named session lookup table, so the box restarts the search instead of editing
            ' it.
            CType(e.Item.FindControl("txtMember"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Members',false);")
            CType(e.Item.FindControl("txtMember"), TextBox).Attributes.Add("autocomplete", "off")
            CType(e.Item.FindControl("txtMember"), TextBox).Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Members',false);")
            CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Role',false)")
            CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("autocomplete", "off")
            CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Role',false)")
            ' lnkSave_Click saves only rows whose hdnRowChanged reads "RowChanged", and each edit
            ' here calls fpSetRowChangedState to flag its row. A control without such a handler
            ' would not cause its row to be saved.
            CType(e.Item.FindControl("txtMember"), TextBox).Attributes.Add("onblur", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtRole"), TextBox).Attributes.Add("onblur", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtBillRate"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkApprove"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkActive"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")


            ' Compares against the row's first cell, its member id, and on a match stores the item
            ' index for the add handler to select.
            If lsAddedRecordMember & "" <> "" AndAlso lsAddedRecordMember = e.Item.Cells(0).Text Then

                lsAddedRecordMember = e.Item.ItemIndex
            End If
        End If
        ' Footer boxes get autocomplete but no change tracking, so lnkSave_Click never reads them.
        If e.Item.ItemType = ListItemType.Footer Then

            CType(e.Item.FindControl("txtFooterMember"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Members',false)")
            CType(e.Item.FindControl("txtFooterMember"), TextBox).Attributes.Add("autocomplete", "off")
            CType(e.Item.FindControl("txtFooterMember"), TextBox).Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Members',false)")
            CType(e.Item.FindControl("txtFooterRole"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Role',false)")
            CType(e.Item.FindControl("txtFooterRole"), TextBox).Attributes.Add("autocomplete", "off")
            CType(e.Item.FindControl("txtFooterRole"), TextBox).Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectTeams_Role',false)")

        End If

    End Sub

    ''' <summary>
    ''' Deletes all of the team's members (mode "All", keyed by team id) before the team itself, so
    ''' no member rows are left pointing at a missing team. It then rebinds, and fp_Refresh moves
    ''' the selection to the last team if the old index is now out of range.
    ''' </summary>
    Private Sub gridTeams_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridTeams.DeleteCommand

        Dim loPt As pref_project_team
        Dim loPtm As New pref_project_team_member

        loPtm.Delete_pref_project_team_member(Guid.Empty, "All", e.Item.Cells(0).Text)
        loPt = New pref_project_team
        loPt.Delete_pref_project_team(Guid.Parse(e.Item.Cells(0).Text))

        bindTeamGrid()

        fp_Refresh()

    End Sub
    ''' <summary>
    ''' Saves pending edits, inserts a blank team with the next sort_order, rebinds, and selects the
    ''' new row. It records that index in ViewState, puts focus on its name box, and binds its
    ''' (empty) member list.
    ''' </summary>
    Private Sub btnAddRecordTeam_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecordTeam.Click

        lnkSave_Click(lnkSave, New EventArgs, True)

        Dim lsSql As String
        Dim lsMaxSortOrder As String

        Dim poPt As New pref_project_team
        poPt.pref_project_team_id = Guid.NewGuid
        poPt.description = ""

        lsSql = "SELECT max(sort_order) FROM pref_project_team WHERE ol_client_id = 1;"
        lsMaxSortOrder = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
        ' Teams start at sort_order 1 when the table is empty, while members start at 0.
        If lsMaxSortOrder = "" Then
            poPt.sort_order = 1
        Else
            poPt.sort_order = CInt(lsMaxSortOrder) + 1
        End If

        poPt.ol_client_id = CInt(Session("gs_ol_client"))
        poPt.Insert_pref_project_team()
        lsAddedRecordTeam = poPt.pref_project_team_id.ToString

        bindTeamGrid()

        If gridTeams.Items.Count > 0 Then
            gridTeams.SelectedIndex = If(IsNumeric(lsAddedRecordTeam), lsAddedRecordTeam, 0)
            ' Stores the index so later handlers, such as gridMembers_DeleteCommand and
            ' lnkSave_Click, can restore this selection after rebinding.
            ViewState("SelectedTeamsId") = gridTeams.SelectedIndex
            gridTeams.SelectedItem.FindControl("txtname").Focus()
            fp_Refresh()
        End If
        lsAddedRecordTeam = ""

    End Sub
    ''' <summary>
    ''' Mirrors gridMembers_ItemDataBound for teams: it sets header tooltips, adds change tracking
    ''' on the three editable controls, and looks up the index of a just-added team.
    ''' </summary>
    Private Sub gridTeams_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridTeams.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then

            Dim liCol As Integer
            Dim lsHeader As String
            For liCol = 0 To Me.gridTeams.Columns.Count - 1

                lsHeader = "Sort by " & gridTeams.Columns(liCol).HeaderText
                Dim tc As TableCell = e.Item.Cells(liCol)
                tc.ToolTip = lsHeader

            Next
        End If

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or
                e.Item.ItemType = ListItemType.SelectedItem Then
            CType(e.Item.FindControl("txtname"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkis_active"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkAdd"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            If lsAddedRecordTeam & "" <> "" AndAlso lsAddedRecordTeam = e.Item.Cells(0).Text Then

                lsAddedRecordTeam = e.Item.ItemIndex
            End If
        End If

    End Sub
    ''' <summary>
    ''' Stores the selected row index, despite the key name, and binds the members of the team in
    ''' that row.
    ''' </summary>
    Private Sub gridTeams_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gridTeams.SelectedIndexChanged

        ViewState("SelectedTeamsId") = gridTeams.SelectedIndex
        bindMemberGrid(gridTeams.SelectedItem.Cells(0).Text)

    End Sub
    ''' <summary>
    ''' Builds the team ORDER BY from the clicked column. The header CSS class then cycles
    ''' NoSort→DESC, ASC→DESC and DESC→ASC, and that cycle's direction overrides the one from the
    ''' field toggle above. The result is saved as a per-user setting and the grid is rebound.
    ''' </summary>
    Private Sub gridTeams_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridTeams.SortCommand

        'Sort 
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then

            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "ASC"
        End If

        Dim lsCssSort As String
        Dim iColumnIndex As Integer
        ' The loop starts at column 1, which skips the first column, the one holding the record
        ' id. Columns without a sort expression are also skipped.
        For iColumnIndex = 1 To Me.gridTeams.Columns.Count - 1

            If gridTeams.Columns(iColumnIndex).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = Me.gridTeams.Columns(iColumnIndex).SortExpression Then

                If Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderNoSort" Then

                    Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lsCssSort = iColumnIndex & "|" & "gridHeaderSortDESC"

                    ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ElseIf Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lsCssSort = iColumnIndex & "|" & "gridHeaderSortDESC"
                    ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ElseIf Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortASC"
                    lsCssSort = iColumnIndex & "|" & "gridHeaderSortASC"
                    ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                Else
                    Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If

            Else
                Me.gridTeams.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If


        Next

        ' The saved value has the form "columnIndex|cssClass|orderBy", for example
        ' "2|gridHeaderSortDESC|description DESC", which fp_getGridTeamSortOrder splits back
        ' apart. If no column matched, lsCssSort stays Nothing and only "|orderBy" is stored,
        ' which that reader then ignores.
        Dim sKey As String = "PrefProjectTeamSortOrder" & "|" & Session("gs_user_Id").ToString
        Dim sValue As String = (lsCssSort & "|") & ViewState("OrderBy")
        gf_WriteSettings("", sKey, sValue)
        'Rebind 
        bindTeamGrid()

        fp_Refresh()

    End Sub
    Private Sub ProjectTeams_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender

    End Sub
    ''' <summary>
    ''' Binds the selected team's members first so that gridMembers.DataSource holds a DataTable. It
    ''' then updates the header CSS and the stored preference, and re-sorts that table through a
    ''' DataView. A later bindMemberGrid orders in SQL through fp_GetOrderBy using the same
    ''' ViewState value.
    ''' </summary>
    Private Sub gridMembers_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridMembers.SortCommand
        Dim dt As DataTable

        bindMemberGrid(gridTeams.SelectedItem.Cells(0).Text)
        ' This toggle stores only "Asc" or "Desc". When the loop below matches a column it
        ' overwrites the value with "field ASC/DESC"; otherwise the bare word stays, and
        ' fp_GetOrderBy turns it into "sort_order DESC".
        If ViewState("sSortDir") IsNot Nothing AndAlso ViewState("sSortDir").ToString() = "Asc" Then
            ViewState("sSortDir") = "Desc"
        Else
            ViewState("sSortDir") = "Asc"
        End If

        Dim lsCssSort As String
        Dim iColumnIndex As Integer
        For iColumnIndex = 1 To Me.gridMembers.Columns.Count - 1

            If gridMembers.Columns(iColumnIndex).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = Me.gridMembers.Columns(iColumnIndex).SortExpression Then

                If Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderNoSort" Then

                    Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lsCssSort = iColumnIndex & "|" & "gridHeaderSortDESC"

                    ViewState("sSortDir") = e.SortExpression.ToString & " DESC"
                ElseIf Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lsCssSort = iColumnIndex & "|" & "gridHeaderSortDESC"
                    ViewState("sSortDir") = e.SortExpression.ToString & " DESC"
                ElseIf Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderSortASC"
                    lsCssSort = iColumnIndex & "|" & "gridHeaderSortASC"
                    ViewState("sSortDir") = e.SortExpression.ToString & " ASC"
                Else
                    Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If

            Else
                Me.gridMembers.Columns(iColumnIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If

        Next
        Dim sKey As String = "PrefProjectTeamMemberSortOrder" & "|" & Session("gs_user_Id").ToString
        Dim sValue As String = (lsCssSort & "|") & ViewState("sSortDir")
        gf_WriteSettings("", sKey, sValue)

        dt = TryCast(gridMembers.DataSource, DataTable)

        If dt IsNot Nothing Then
            Dim oDataView As DataView = New DataView(dt)
            ' DataView.Sort takes "column ASC|DESC", the form the loop above writes.
            oDataView.Sort = ViewState("sSortDir").ToString()
            gridMembers.DataSource = oDataView
            gridMembers.DataBind()

        End If
    End Sub
    ''' <summary>
    ''' Shows the assign-to-project panel for the selected team and fills its project and
    ''' project-type lists. It does nothing when no team is selected.
    ''' </summary>
    Private Sub btnAssignProject_Click(sender As Object, e As System.EventArgs) Handles btnAssignProject.Click
        If gridTeams.SelectedItem Is Nothing Then Return
        pnlAssignProject.Style.Add("display", "block")
        lblTN.Text = "Use team '" & CType(gridTeams.SelectedItem.FindControl("txtname"), TextBox).Text & "' to... "
        fp_fillDropdowns()
        Me.HiddenDialog.Value = 1

    End Sub
    Private Sub btnAPCancel_Click(sender As Object, e As EventArgs) Handles btnAPCancel.Click


    End Sub
    ''' <summary>
    ''' Copies the selected team's members into project_member. With hdnType "Project Type" this
    ''' applies to every project of the type in hdnprojectLst; otherwise it applies to the single
    ''' project whose id is there. Users already on a project are skipped. For example, if the team
    ''' has A and B and the project already has A, only B is inserted.
    ''' </summary>
    Private Sub btnAPOK_Click(sender As Object, e As EventArgs) Handles btnAPOK.Click

        Dim lsSql As String = ""
        Dim loRoles As DataTable
        ' The role lookup maps role_id to its description so each new project member gets a
        ' readable member_role.
        lsSql = "Select [vl_values_id], [description] FROM [value_lists_values] WHERE vl_id= 4 ;"
        loRoles = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        Dim lsMembers, lsProjectMembers As String
        ' Nothing is chosen in the dialog, so nothing is copied.
        If hdnprojectLst.Value.Trim = "" Then Return
        If hdnType.Value = "Project Type" Then
            lsSql = "SELECT pref_project_team_member.user_id,  pref_project_team_member.billing_rate, " _
                    & "pref_project_team_member.flag_approve_slips, pref_project_team_member.role_id, "
            lsSql = lsSql & "pref_project_team_member.flag_active FROM pref_project_team_member WHERE pref_project_team_member.pref_project_team_id = '" & gridTeams.SelectedItem.Cells(0).Text & "'"
            lsMembers = ""
            lsProjectMembers = ""
            Dim loTeams, loProjects, loDt As DataTable
            loTeams = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
            If loTeams IsNot Nothing AndAlso loTeams.Rows.Count > 0 Then
                Dim I As Int16
                For I = 0 To loTeams.Rows.Count - 1
                    ' Builds a quoted, comma-separated list of the team's user ids, for example
                    ' "'a','b'", which is used inside SQL IN clauses below.
                    lsMembers = lsMembers & "'" & loTeams.Rows(I)(0).ToString & "',"
                Next

                If lsMembers.EndsWith(",") Then lsMembers = lsMembers.TrimEnd(",")
            End If

            lsSql = "SELECT project.project_id, project_name FROM project WHERE project.project_type_id = '" & hdnprojectLst.Value.Replace("'", "''") & "'"
            loProjects = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
            If loProjects IsNot Nothing AndAlso loProjects.Rows.Count > 0 Then
                Dim I, J As Int16
                For I = 0 To loProjects.Rows.Count - 1
                    lsProjectMembers = ""
                    ' Returns team users with no project_member row for this project yet, so
                    ' rerunning the copy does not duplicate members.
                    lsSql = "SELECT u.user_id FROM [user_table] u WHERE u.user_id IN (" & lsMembers _
                                & ") AND NOT EXISTS (Select Project_member.user_id FROM project_member WHERE" _
                                & " project_member.user_id IN (" & lsMembers & ") AND project_member.project_id = '" _
                                & loProjects.Rows(I).Item("project_id").ToString & "'  AND project_member.user_id = u.user_id )"
                    loDt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
                    If loDt IsNot Nothing AndAlso loDt.Rows.Count > 0 Then
                        For J = 0 To loDt.Rows.Count - 1
                            lsProjectMembers = lsProjectMembers & "'" & loDt.Rows(J)(0).ToString & "',"
                        Next

                        If lsProjectMembers.EndsWith(",") Then lsProjectMembers = lsProjectMembers.TrimEnd(",")
                    End If

                    If lsProjectMembers <> "" Then
                        Dim loRows() As DataRow
                        ' Converts the Guid column to string so it can be matched against the
                        ' quoted id list in a DataTable filter expression.
                        loRows = loTeams.Select("Convert([user_id], 'System.String') in (" & lsProjectMembers & ")")
                        If loRows.Length > 0 Then
                            Dim K As Int16
                            For K = 0 To loRows.Length - 1
                                Dim poPM As New Project_member
                                poPM.user_id = Guid.Parse(loRows(K).Item("user_id").ToString)
                                poPM.project_member_id = Guid.NewGuid
                                Try
                                    poPM.role_id = Guid.Parse(loRows(K).Item("role_id").ToString)
                                    ' If the role is missing or unknown, the Guid parse or the
                                    ' array index throws. The empty Catch leaves role_id or
                                    ' member_role unset and the insert still happens.
                                    poPM.member_role = loRoles.Select("vl_values_id = '" & poPM.role_id.ToString & "'")(0)("description")
                                Catch ex As Exception

                                End Try
                                poPM.ol_client_id = CDbl(Session("gs_ol_client"))
                                poPM.sort_order = 0
                                poPM.bill_rate = CDbl(loRows(K).Item("billing_rate").ToString)
                                ' An empty flag becomes 0; otherwise the stored text is assigned
                                ' as is.
                                poPM.flag_active = IIf(loRows(K).Item("flag_active").ToString = "", 0, loRows(K).Item("flag_active").ToString)
                                poPM.flag_approve_slips = IIf(loRows(K).Item("flag_approve_slips").ToString = "", 0, loRows(K).Item("flag_approve_slips").ToString)
                                poPM.project_id = Guid.Parse(loProjects.Rows(I).Item("project_id").ToString)
                                poPM.Insert_project_member()
                            Next
                        End If
                    End If
                Next
            End If
        Else

            lsSql = "SELECT pref_project_team_member.user_id,  pref_project_team_member.billing_rate, " _
                    & "pref_project_team_member.flag_approve_slips, pref_project_team_member.role_id, "
            lsSql = lsSql & "pref_project_team_member.flag_active FROM pref_project_team_member WHERE pref_project_team_member.pref_project_team_id = '" & gridTeams.SelectedItem.Cells(0).Text & "'"
            lsMembers = ""
            Dim loTeams, loDt As DataTable
            loTeams = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
            If loTeams IsNot Nothing AndAlso loTeams.Rows.Count > 0 Then
                Dim I As Int16
                For I = 0 To loTeams.Rows.Count - 1
                    lsMembers = lsMembers & "'" & loTeams.Rows(I)(0).ToString & "',"
                Next

                If lsMembers.EndsWith(",") Then lsMembers = lsMembers.TrimEnd(",")
            End If
            lsSql = "SELECT u.user_id FROM [user_table] u WHERE u.user_id IN (" & lsMembers & ") AND NOT EXISTS (Select Project_member.user_id FROM project_member WHERE" _
                    & " project_member.user_id IN (" & lsMembers & ") AND project_member.project_id = '" _
                    & hdnprojectLst.Value.ToString.Replace("'", "''") & "'  AND project_member.user_id = u.user_id )"
            loDt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
            lsProjectMembers = ""
            If loDt IsNot Nothing AndAlso loDt.Rows.Count > 0 Then
                Dim J As Int16
                For J = 0 To loDt.Rows.Count - 1
                    lsProjectMembers = lsProjectMembers & "'" & loDt.Rows(J)(0).ToString & "',"
                Next

                If lsProjectMembers.EndsWith(",") Then lsProjectMembers = lsProjectMembers.TrimEnd(",")
            End If

            If lsProjectMembers <> "" Then
                Dim loRows() As DataRow
                loRows = loTeams.Select("Convert([user_id], 'System.String') in (" & lsProjectMembers & ")")
                If loRows.Length > 0 Then
                    Dim K As Int16
                    For K = 0 To loRows.Length - 1
                        Dim poPM As New Project_member
                        poPM.user_id = Guid.Parse(loRows(K).Item("user_id").ToString)
                        poPM.project_member_id = Guid.NewGuid
                        Try
                            poPM.role_id = Guid.Parse(loRows(K).Item("role_id").ToString)
                            poPM.member_role = loRoles.Select("vl_values_id = '" & poPM.role_id.ToString & "'")(0)("description")
                        Catch ex As Exception

                        End Try
                        poPM.ol_client_id = CDbl(Session("gs_ol_client"))
                        poPM.sort_order = 0
                        ' Here an empty billing_rate leaves bill_rate at its default instead of
                        ' converting it.
                        If loRows(K).Item("billing_rate").ToString <> "" Then
                            poPM.bill_rate = CDbl(loRows(K).Item("billing_rate").ToString)
                        End If
                        poPM.flag_active = IIf(loRows(K).Item("flag_active").ToString = "", 0, loRows(K).Item("flag_active").ToString)
                        poPM.flag_approve_slips = IIf(loRows(K).Item("flag_approve_slips").ToString = "", 0, loRows(K).Item("flag_approve_slips").ToString)
                        poPM.project_id = Guid.Parse(hdnprojectLst.Value.ToString)
                        poPM.Insert_project_member()
                    Next
                End If

            End If
        End If

        ' Re-enables the main panel once the copy is done.
        pnlAll.Disabled = False
    End Sub
    ''' <summary>
    ''' Overwrites billing_rate for every team member in every team with the matching user_hr
    ''' bill_rate, then rebinds the selected team's members. bindMemberGrid returns at once when no
    ''' team is selected.
    ''' </summary>
    Private Sub btnUpdateRates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateRates.Click

        Dim lsSql As String

        lsSql = "Update pref_project_team_member set billing_rate = hr.bill_rate from user_hr hr , pref_project_team_member where pref_project_team_member.user_id = hr.user_id;"

        gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)

        If gridTeams.SelectedIndex <> -1 Then
            bindMemberGrid(gridTeams.SelectedItem.Cells(0).Text)
        Else
            bindMemberGrid("")
        End If

    End Sub
    ''' <summary>
    ''' Keeps a valid team selected and binds that team's members. When the index is -1 or past the
    ''' end, it falls back to the last row; for example, with 3 teams and index -1 it selects 2.
    ''' </summary>
    Private Sub fp_Refresh()

        If gridTeams.Items.Count > 0 Then
            If gridTeams.SelectedIndex = -1 OrElse gridTeams.SelectedIndex > gridTeams.Items.Count - 1 Then
                If gridTeams.Items.Count > 0 Then
                    gridTeams.SelectedIndex = gridTeams.Items.Count - 1

                End If
            End If
            bindMemberGrid(gridTeams.SelectedItem.Cells(0).Text)

        End If

    End Sub

    ''' <summary>
    ''' Binds all teams using the ORDER BY stored in ViewState. fp_GetOrderBy checks it against the
    ''' grid's sort expressions before it is put into the SQL.
    ''' </summary>
    Protected Sub bindTeamGrid()
        'Rebind
        Dim lsSql As String

        lsSql = "SELECT [pref_project_team_id], [description], [is_active], [add_to_project] FROM pref_project_team ORDER BY " & fp_GetOrderBy(gridTeams, ViewState("OrderBy")) & ";"

        gridTeams.DataSource = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        gridTeams.DataBind()
    End Sub
    ''' <summary>
    ''' Binds the members of the given team, joined with user names and role descriptions, and
    ''' copies the selected team's name into txtTeam. It returns without binding when no team is
    ''' selected, so the previous rows stay.
    ''' </summary>
    Protected Sub bindMemberGrid(Optional ByVal pGroupID As String = "")
        If gridTeams.SelectedIndex = -1 Then
            Return

        End If
        Dim lsSql As String

        lsSql = " SELECT a.*, b.clc_user_name, c.[description]"
        lsSql = lsSql & " FROM ((pref_project_team_member a LEFT JOIN user_table b"
        lsSql = lsSql & " ON  b.user_id = a.user_id) LEFT JOIN value_lists_values c ON c.vl_values_id = a.role_id) "

        lsSql = lsSql & " WHERE a.pref_project_team_id = '" & pGroupID.Replace("'", "''") & "' ORDER BY " & fp_GetOrderBy(gridMembers, ViewState("sSortDir")) & ""
        lsSql = lsSql & " ;"

        gridMembers.DataSource = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        gridMembers.DataBind()
        txtTeam.Text = CType(gridTeams.SelectedItem.FindControl("txtname"), TextBox).Text

    End Sub

    ''' <summary>
    ''' Returns poOrderBy only when it is "field ASC/DESC", compared without regard to case, and the
    ''' field is sort_order or some column's SortExpression; otherwise it returns "sort_order DESC".
    ''' For example, "description ASC" splits at the last space into "description" and "ASC". A bare
    ''' "Asc" has no space (liPos -1), so it falls back to the default.
    ''' </summary>
    Private Function fp_GetOrderBy(ByVal poGrid As DataGrid, ByVal poOrderBy As Object) As String
        Dim lsOrderBy As String = ("" & poOrderBy).Trim
        Dim liPos As Integer = lsOrderBy.LastIndexOf(" ")
        If liPos > 0 Then
            Dim lsField As String = lsOrderBy.Substring(0, liPos).Trim
            Dim lsDir As String = lsOrderBy.Substring(liPos + 1)
            If lsDir.Equals("ASC", StringComparison.OrdinalIgnoreCase) OrElse lsDir.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
                If lsField = "sort_order" Then Return lsOrderBy
                For Each loCol As DataGridColumn In poGrid.Columns
                    If loCol.SortExpression <> "" AndAlso loCol.SortExpression = lsField Then Return lsOrderBy
                Next
            End If
        End If
        Return "sort_order DESC"
    End Function

    ''' <summary>
    ''' Returns False for DBNull or for any value CBool cannot convert; otherwise it returns the
    ''' value's Boolean conversion.
    ''' </summary>
    Function ff_IsNull(ByVal objParam) As Boolean
        Dim bVar As Boolean
        Try
            If IsDBNull(objParam) Then
                bVar = False
            Else
                bVar = CBool(objParam)
            End If
        Catch exp As Exception
            bVar = False
        End Try
        Return bVar
    End Function

    Protected Sub fillAjaxSessions()

        ' Each lookup row is one string "description |. id". The ID column is what the client
        ' GetItems reads for autocomplete.
        Session.Item("ProjectTeams_Role") = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), "Select [description] + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) AS ID FROM [value_lists_values] WHERE vl_id=4 ORDER BY description;")
        ' Only users with a user_hr row are included. Column order (ID, bill_rate, user_id,
        ' status) is relied on by the positional reads in fp_setBillrate.
        Session.Item("ProjectTeams_Members") = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), " Select  ut.clc_user_name + ' |. ' + CAST(ut.user_id AS VARCHAR(100)) AS ID, uh.bill_rate,ut.user_id,status FROM user_table ut inner join user_hr uh on ut.user_id=uh.user_id WHERE ISNULL(ut.is_deleted,0) <> 1 ORDER BY ut.clc_user_name;")

    End Sub
    ''' <summary>
    ''' Fills the project list and the project-type list for the assign-to-project dialog.
    ''' </summary>
    Private Sub fp_fillDropdowns()
        Dim loTbl As DataTable
        Dim lsSql As String = "SELECT project_id, project_name FROM project ORDER BY project_name;"
        loTbl = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)

        ddListProject.DataSource = loTbl
        ddListProject.DataTextField = "project_name"
        ddListProject.DataValueField = "project_id"
        ddListProject.DataBind()
        lsSql = "SELECT vl_values_id, description FROM value_lists_values WHERE vl_id = 3;"
        loTbl = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        ddListProjectTypes.DataSource = loTbl
        ddListProjectTypes.DataTextField = "description"
        ddListProjectTypes.DataValueField = "vl_values_id"
        ddListProjectTypes.DataBind()

    End Sub

    ''' <summary>
    ''' Restores the user's saved team sort from the "columnIndex|cssClass|orderBy" setting into
    ''' ViewState and the header CSS. A missing setting falls back to "sort_order DESC". A malformed
    ''' one throws before OrderBy is changed, leaving the default set in Page_Load.
    ''' </summary>
    Private Sub fp_getGridTeamSortOrder()

        Try
            'Get sorting preferences for grid from settings & apply sort order

            Dim sCssArray As String
            Dim lsAttribute As String = ""
            Dim lsPreferencesKey As String = "PrefProjectTeamSortOrder" & "|" + Session("gs_user_Id")
            sCssArray = gf_GetSettings(lsAttribute, lsPreferencesKey, "", "String")

            If sCssArray = "" Then
                ViewState("OrderBy") = "sort_order DESC"
                Exit Sub
            End If
            ViewState.Item("OrderBy") = sCssArray.Split("|")(2)
            Dim fl_ColumnIndex As Integer = sCssArray.Split("|")(0)
            Me.gridTeams.Columns(fl_ColumnIndex).HeaderStyle.CssClass = sCssArray.Split("|")(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as fp_getGridTeamSortOrder, for the member grid and ViewState("sSortDir").
    ''' </summary>
    Private Sub fp_getGridMemberSortOrder()

        Try
            'Get sorting preferences for grid from settings & apply sort order

            Dim sCssArray As String
            Dim lsAttribute As String = ""
            Dim lsPreferencesKey As String = "PrefProjectTeamMemberSortOrder" & "|" + Session("gs_user_Id")
            sCssArray = gf_GetSettings(lsAttribute, lsPreferencesKey, "", "String")

            If sCssArray = "" Then
                ViewState("sSortDir") = "sort_order DESC"
                Exit Sub
            End If
            ViewState.Item("sSortDir") = sCssArray.Split("|")(2)
            Dim fl_ColumnIndex As Integer = sCssArray.Split("|")(0)
            Me.gridMembers.Columns(fl_ColumnIndex).HeaderStyle.CssClass = sCssArray.Split("|")(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves the team rows flagged "RowChanged", then the flagged rows of the member grid. A member
    ''' whose user already appears on another row of the same team is skipped, and the alert is
    ''' shown once per save. With pFromCode True (from the add handlers) it skips the rebind and the
    ''' success message.
    ''' </summary>
    Private Sub lnkSave_Click(sender As Object, e As EventArgs, Optional pFromCode As Boolean = False) Handles lnkSave.Click
        Dim loTPT As New pref_project_team
        Dim lsSql As String
        Dim li As Integer
        Dim i As Integer
        For i = 0 To Me.gridTeams.Items.Count - 1
            If "" & CType(Me.gridTeams.Items(i).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                ' The flag is cleared before saving, so a row is written only once even if this
                ' runs twice in a postback.
                CType(Me.gridTeams.Items(i).FindControl("hdnRowChanged"), HiddenField).Value = ""
                loTPT.description = CType(Me.gridTeams.Items(i).FindControl("txtname"), TextBox).Text
                ' CInt(True) is -1 in VB, so Math.Abs maps a checked box to 1 and an unchecked one
                ' to 0.
                loTPT.is_active = Math.Abs(CType(CInt(CType(Me.gridTeams.Items(i).FindControl("chkis_active"), CheckBox).Checked), Integer))
                loTPT.add_to_project = Math.Abs(CType(CInt(CType(Me.gridTeams.Items(i).FindControl("chkAdd"), CheckBox).Checked), Integer))

                loTPT.Update_pref_project_team(Guid.Parse(Me.gridTeams.Items(i).Cells(0).Text))

            Else
                Continue For
            End If

        Next
        '============================Member Section===================================
        Dim bMember_IsExist As Boolean = False
        For li = 0 To Me.gridMembers.Items.Count - 1
            Dim loPM As New pref_project_team_member
            If "" & CType(Me.gridMembers.Items(li).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then

                CType(Me.gridMembers.Items(li).FindControl("hdnRowChanged"), HiddenField).Value = ""
                lsSql = "SELECT COUNT(*) FROM pref_project_team_member WHERE user_id ='" & CType(Me.gridMembers.Items(li).FindControl("HiddenMember"), HiddenField).Value.Replace("'", "''") & "'"
                ' Excludes the row's own id so a member is not reported as a duplicate of itself.
                lsSql = lsSql & " AND pref_project_team_id = '" & gridTeams.SelectedItem.Cells(0).Text & "' AND pref_project_team_member_id <> '" & Me.gridMembers.Items(li).Cells(0).Text & "';"
                lsSql = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
                If lsSql <> "" AndAlso lsSql <> "0" Then
                    If bMember_IsExist = False Then
                        Alert.Show("User is already added")
                        bMember_IsExist = True
                    End If
                    Continue For
                End If

                If CType(Me.gridMembers.Items(li).FindControl("HiddenMember"), HiddenField).Value <> "" Then
                    loPM.user_id = Guid.Parse(CType(Me.gridMembers.Items(li).FindControl("HiddenMember"), HiddenField).Value)
                End If
                If CType(Me.gridMembers.Items(li).FindControl("HiddenRole"), HiddenField).Value <> "" Then
                    loPM.role_id = Guid.Parse(CType(Me.gridMembers.Items(li).FindControl("HiddenRole"), HiddenField).Value)
                End If
                ' Converts a currency-formatted entry to a plain decimal string; a non-numeric
                ' result leaves billing_rate at its default.
                Dim lsTemp As String = gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(CType(Me.gridMembers.Items(li).FindControl("txtBillRate"), TextBox).Text)
                If IsNumeric(lsTemp) Then
                    loPM.billing_rate = CDbl(lsTemp)
                End If

                loPM.flag_approve_slips = Math.Abs(CType(CInt(CType(Me.gridMembers.Items(li).FindControl("chkApprove"), CheckBox).Checked), Integer))
                loPM.flag_active = Math.Abs(CType(CInt(CType(Me.gridMembers.Items(li).FindControl("chkActive"), CheckBox).Checked), Integer))

                loPM.Update_pref_project_team_member(Guid.Parse(Me.gridMembers.Items(li).Cells(0).Text))
            End If
        Next

        If Not pFromCode Then
            bindTeamGrid()
            fp_Refresh()
            ' Restores the team selection after fp_Refresh, which may otherwise have moved to the
            ' last row.
            If ViewState("SelectedTeamsId") & "" <> "" AndAlso ViewState("SelectedTeamsId") <> "-1" Then
                gridTeams.SelectedIndex = ViewState("SelectedTeamsId")
            End If
            ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If

    End Sub
    ''' <summary>
    ''' Same as btnUpdateRates_Click: it copies HR bill rates into every team member row, then
    ''' rebinds.
    ''' </summary>
    Protected Sub lnkbtnUpdateRates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnUpdateRates.Click

        Dim lsSql As String

        lsSql = "Update pref_project_team_member set billing_rate = hr.bill_rate from user_hr hr , pref_project_team_member where pref_project_team_member.user_id = hr.user_id;"

        gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)

        If gridTeams.SelectedIndex <> -1 Then
            bindMemberGrid(gridTeams.SelectedItem.Cells(0).Text)
        Else
            bindMemberGrid("")
        End If

    End Sub

    ''' <summary>
    ''' Adds a blank member to the selected team and selects it, the same way
    ''' btnAddRecordMember_Click does. It does not save pending edits first, and it returns when no
    ''' team is selected.
    ''' </summary>
    Protected Sub lnkbtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnAdd.Click
        If gridTeams.SelectedIndex = -1 Then
            Return
        End If

        Dim lsSql As String
        Dim lsMaxSortOrder As String

        Dim poPtm As New pref_project_team_member
        poPtm.pref_project_team_member_id = Guid.NewGuid
        poPtm.pref_project_team_id = Guid.Parse(gridTeams.SelectedItem.Cells(0).Text)

        lsSql = "SELECT max(sort_order) FROM pref_project_team_member WHERE ol_client_id = 1;"
        lsMaxSortOrder = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
        If lsMaxSortOrder = "" Then
            poPtm.sort_order = 0
        Else
            poPtm.sort_order = CInt(lsMaxSortOrder) + 1
        End If

        poPtm.ol_client_id = CInt(Session("gs_ol_client"))
        poPtm.Insert_pref_project_team_member()
        lsAddedRecordMember = poPtm.pref_project_team_member_id.ToString
        bindMemberGrid(gridTeams.SelectedItem.Cells(0).Text)
        If gridMembers.Items.Count > 0 Then
            gridMembers.SelectedIndex = If(IsNumeric(lsAddedRecordMember), lsAddedRecordMember, 0)
            gridMembers.SelectedItem.FindControl("txtMember").Focus()
        End If
        lsAddedRecordMember = ""
    End Sub

    ''' <summary>
    ''' Adds every active, non-deleted user with a user_hr row to the selected team, skipping users
    ''' already on it. Each new row gets the HR rate (0 when null), is marked active and is set not
    ''' to approve slips. Any exception stops the loop, and rows inserted before it are kept.
    ''' </summary>
    Protected Sub lnkbtnAddALLActive_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnAddALLActive.Click
        Try
            Dim lsSql As String
            Dim poPtm As New pref_project_team_member
            lsSql = "SELECT ut.user_id, ut.clc_user_name,isnull(uh.bill_rate,0)as bill_rate FROM user_table ut inner join user_hr uh on ut.user_id = uh.user_id WHERE ut.status='Active' AND ISNULL(ut.is_deleted,0) <> 1 ORDER BY ut.clc_user_name;"
            Dim dt As New DataTable

            dt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1

                    ' One object is reused for every insert; each field it writes is set again on
                    ' each pass.
                    poPtm.pref_project_team_member_id = Guid.NewGuid()
                    poPtm.pref_project_team_id = Guid.Parse(gridTeams.SelectedItem.Cells(0).Text)
                    lsSql = "SELECT max(sort_order) FROM pref_project_team_member WHERE ol_client_id = 1;"
                    lsSql = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
                    If lsSql = "" Then
                        poPtm.sort_order = 0
                    Else
                        poPtm.sort_order = CInt(lsSql) + 1
                    End If

                    lsSql = "SELECT COUNT(*) FROM pref_project_team_member WHERE user_id ='" & dt.Rows(i)("user_id").ToString() & "'"
                    lsSql = lsSql & " AND pref_project_team_id = '" & gridTeams.SelectedItem.Cells(0).Text & "';"
                    lsSql = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
                    If lsSql <> "" AndAlso lsSql <> "0" Then
                        Continue For
                    End If
                    poPtm.user_id = Guid.Parse(dt.Rows(i)("user_id").ToString)
                    poPtm.billing_rate = CDbl(dt.Rows(i)("bill_rate"))
                    poPtm.flag_approve_slips = 0
                    poPtm.flag_active = 1
                    poPtm.ol_client_id = 1
                    poPtm.Insert_pref_project_team_member()
                Next
                fp_Refresh()

            End If

        Catch exp As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Passes the "InActive" mode and the selected team id to the delete routine, then rebinds.
    ''' With no team selected, SelectedItem is Nothing and the Catch swallows the error.
    ''' </summary>
    Protected Sub lnkbtnRemoveInactive_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnRemoveInactive.Click


        Try

            Dim loPtm As New pref_project_team_member

            loPtm.Delete_pref_project_team_member(Guid.Empty, "InActive", gridTeams.SelectedItem.Cells(0).Text)

            fp_Refresh()

        Catch exp As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as lnkbtnRemoveInactive_Click, using the "Terminated" mode.
    ''' </summary>
    Protected Sub lnkbtnRemoveTerminated_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnRemoveTerminated.Click


        Try
            Dim loPtm As New pref_project_team_member

            loPtm.Delete_pref_project_team_member(Guid.Empty, "Terminated", gridTeams.SelectedItem.Cells(0).Text)

            fp_Refresh()
        Catch exp As Exception

        End Try

    End Sub

End Class
