Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ProjectMilestones
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lives for one request only: btnAddRecord_Click sets it to the new milestone's GUID text, and
    ''' gridMilestones_ItemDataBound replaces it with that row's grid index.
    ''' </summary>
    Dim lsAddedRecord As String

    ''' <summary>
    ''' Only the first load picks the project type and sort order, and both are kept in ViewState
    ''' for every later postback and query.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '------------------------------------------------------------------------------------
        'Verify Session is Active
        '------------------------------------------------------------------------------------
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            'Supports both Billable and RFP. Set the Type based on the Query String
            If Request.QueryString("ID") = 1 Then
                ViewState("ID") = Session("constant_projectTypeBillable")
            Else
                ViewState("ID") = Session("constant_projectTypeRFP")
            End If

            ' The grid first loads sorted by description ascending, but fs_LastSortField starts
            ' empty, so the first click on the Description header still sorts ascending and only a
            ' second click switches to descending.
            ViewState("orderby") = "description ASC"
            bindGrid()
        End If

        '--------------------------------------------------------------
        'Save User Trail information
        '--------------------------------------------------------------
        If Not IsPostBack Then
            gf_SaveUserPageView(Me, Security.SecModules.Preferances,
                                "Milestones:ProjectMilestones:" & ViewState("ID").ToString, "")
        End If
    End Sub

    Private Sub ProjectMilestones_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

    End Sub

    Private Sub gridMilestones_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridMilestones.SortCommand
        'Set Sort Expression and Direction
        fp_Sort(e)
    End Sub

    Private Sub gridMilestones_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridMilestones.DeleteCommand
        Dim lo_pref_milestones As New pref_milestones

        ' Cell 0 of each row holds the milestone GUID as text, so Guid.Parse throws if that cell
        ' holds anything else.
        lo_pref_milestones.Delete_pref_milestones(Guid.Parse(e.Item.Cells(0).Text))
        Call bindGrid()
    End Sub

    Private Sub btnAddRecord_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) _
        Handles btnAddRecord.Click

        ' Pending edits are saved first, because the rebind below would otherwise throw away
        ' unsaved text in the grid; passing True skips the rebind and the success message.
        Call lnkSave_Click(lnkSave, New System.EventArgs, True)

        'Add a new record
        Dim lo_pref_milestones As New pref_milestones

        lo_pref_milestones.pref_milestone_id = Guid.NewGuid()
        lo_pref_milestones.sort_order = 0
        lo_pref_milestones.description = ""
        lo_pref_milestones.ol_client_id = Session("gs_ol_client")
        lo_pref_milestones.add_flag = 0
        lo_pref_milestones.pref_project_types_id = ViewState("ID")
        lo_pref_milestones.Insert_pref_milestones()
        lsAddedRecord = lo_pref_milestones.pref_milestone_id.ToString

        Call bindGrid()

        ' During the rebind, ItemDataBound swaps the new GUID for its row index. For example, a
        ' new row bound fourth leaves "3", which IsNumeric accepts, so row 3 is selected. If there
        ' is no match, the GUID is not numeric and row 0 is selected.
        If gridMilestones.Items.Count > 0 Then
            gridMilestones.SelectedIndex = If(IsNumeric(lsAddedRecord), CInt(lsAddedRecord), 0)
            gridMilestones.SelectedItem.FindControl("txtDescription").Focus()
        End If

        lsAddedRecord = ""
    End Sub

    Private Sub gridMilestones_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridMilestones.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem) _
            Or (e.Item.ItemType = ListItemType.SelectedItem) Then
            ' Edits call fpSetRowChangedState so that a changed row can be flagged; lnkSave_Click
            ' writes back only rows whose hdnRowChanged holds "RowChanged".
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkAddFlag"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")

            If lsAddedRecord & "" <> "" Then
                If (lsAddedRecord = e.Item.Cells(0).Text) Then
                    lsAddedRecord = e.Item.ItemIndex
                End If
            End If
        End If
    End Sub

    Protected Sub bindGrid()
        Dim sql As String

        ' Rows are limited to the current project type and to the client in
        ' Session("gs_ol_client"), and ordered by the expression that fp_Sort keeps in
        ' ViewState("orderby").
        sql = "Select [pref_milestone_id], [description], [add_flag] FROM [pref_milestones] " &
                "WHERE pref_project_types_id = '" & ViewState("ID").ToString &
                "' AND ol_client_id = " & Session("gs_ol_client") &
                " ORDER BY " & ViewState("orderby") & ";"

        gridMilestones.DataSource = gf_GetDataTable2(Session("cnGlobal"), sql)
        gridMilestones.DataBind()

    End Sub

    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        'Save the sort information so it can be retrieved later

        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("orderby") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("orderby") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("orderby") = e.SortExpression.ToString & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "ASC"
        End If

        bindGrid()
    End Sub

    Protected Sub btnDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaults.Click
        'Delete existing records
        Dim sSQL As String
        Dim dtws As New preferences
        ' All milestones for this type and client are removed first, so the system defaults loaded
        ' next replace the list instead of adding to it.
        sSQL = "DELETE FROM pref_milestones WHERE pref_project_types_id='" & ViewState("ID").ToString &
                "' AND ol_client_id = @ol_client_id"
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@ol_client_id", SqlDbType.Int, Session("gs_ol_client"))
        Call lo_SqlNative.ExecuteSql(sSQL)
        ' The project type GUID is wrapped in braces inside the filter that gp_LoadSystemDefaults
        ' receives.
        dtws.gp_LoadSystemDefaults("pref_milestones", "WHERE pref_project_types_id={" & ViewState("ID").ToString & "}")
        bindGrid()
    End Sub

    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs, Optional pFromCode As Boolean = False) Handles lnkSave.Click
        Dim lo_pref_milestones As New pref_milestones
        Dim i As Integer

        For i = 0 To gridMilestones.Items.Count - 1
            If CType(gridMilestones.Items(i).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                ' The flag is cleared before the update, so the row is not saved again on a later
                ' save unless it is edited again.
                CType(gridMilestones.Items(i).FindControl("hdnRowChanged"), HiddenField).Value = ""

                lo_pref_milestones.description = CType(gridMilestones.Items(i).FindControl("txtDescription"), TextBox).Text
                ' CInt of a Boolean gives -1 for checked and 0 for unchecked, so add_flag is
                ' stored as -1 or 0.
                lo_pref_milestones.add_flag = CInt(CType(gridMilestones.Items(i).FindControl("chkAddFlag"), CheckBox).Checked)

                lo_pref_milestones.Update_pref_milestones(Guid.Parse(gridMilestones.Items(i).Cells(0).Text))
            End If
        Next i

        ' Only a user click rebinds and shows the confirmation; the call from btnAddRecord_Click
        ' leaves both to that handler.
        If Not pFromCode Then
            Call bindGrid()
            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If
    End Sub

End Class
