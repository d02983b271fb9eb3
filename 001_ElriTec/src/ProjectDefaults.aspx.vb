' Page for editing a client's project preferences and the entries of a value list chosen in
' ddList. On first load it copies the saved preferences into text boxes and binds the grid in the
' order held in the orderby view-state key, which sorting and binding share. Saving inserts or
' updates the preferences row, then writes back each grid row flagged RowChanged. Adding a row
' first saves pending edits, then inserts a blank entry and rebinds. It then selects the new row
' through lsAddedRecord, which ItemDataBound rewrites from an ID to a row index.
Imports System.data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ProjectDefaults

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the new entry's ID between insert and rebind. ItemDataBound turns it into that row's
    ''' index so btnAddRecord_Click can select it, and it is cleared afterwards.
    ''' </summary>
    Dim lsAddedRecord As String

#Region "Page Load, Events, Etc"
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' A stored ID that differs from the current session ID means the session is no longer
        ' valid, so the response is ended and no further page code runs.
        If Session("ID") <> Me.Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)


        If Not Page.IsPostBack Then

            ' Set before bindGrid because its ORDER BY clause is built from this key.
            ViewState("orderby") = "description ASC"
            bindGrid()
            fp_fillControls()

        End If

        If Page.IsPostBack = False Then

            gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Defaults:ProjectDefaults", "")

        End If
    End Sub

    Private Sub ddList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddList.SelectedIndexChanged

        If ddList.SelectedItem.Text = "Drawing Status" Then

            gridDefault.Columns(1).HeaderText = "Status"

        End If

        If ddList.SelectedItem.Text = "Note Types" Then

            gridDefault.Columns(1).HeaderText = "Type"

        End If

        If ddList.SelectedItem.Text = "Project Types" Then

            gridDefault.Columns(1).HeaderText = "Type"

        End If

        If ddList.SelectedItem.Text = "Departments" Then

            gridDefault.Columns(1).HeaderText = "Department"

        End If

        ' The newly chosen list may have fewer pages than the current index, so paging restarts at
        ' the first page.
        gridDefault.CurrentPageIndex = 0
        Call bindGrid()


    End Sub

    Private Sub gridDefault_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles gridDefault.PageIndexChanged

        gridDefault.CurrentPageIndex = e.NewPageIndex
        Call bindGrid()

    End Sub

    Private Sub gridDefault_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles gridDefault.SortCommand

        Call fp_Sort(e)

    End Sub

    Private Sub gridDefault_DeleteCommand(source As Object, e As DataGridCommandEventArgs) Handles gridDefault.DeleteCommand

        Dim lo_values_lists_values As New value_lists_values
        Dim lsRecs As String

        ' Only drawing status and note type entries are checked for use. For other lists lsRecs
        ' stays Nothing, which VB treats as equal to an empty string, so it becomes 0 and the
        ' delete proceeds.
        If ddList.SelectedItem.Text = "Drawing Status" Then
            lsRecs = "SELECT COUNT(status_id) FROM drawing WHERE status_id='" & Guid.Parse(e.Item.Cells(0).Text).ToString & "';"
            lsRecs = gf_ExecuteQueryScalar(lsRecs, HttpContext.Current.Session("cnGlobal"))
        End If

        If ddList.SelectedItem.Text = "Note Types" Then
            lsRecs = "SELECT COUNT(pref_note_type_id) FROM note WHERE pref_note_type_id='" & Guid.Parse(e.Item.Cells(0).Text).ToString & "';"
            lsRecs = gf_ExecuteQueryScalar(lsRecs, HttpContext.Current.Session("cnGlobal"))
        End If

        If lsRecs = "" Then
            lsRecs = "0"
        End If

        If CInt(lsRecs) > 0 Then
            Call Alert.Show("Selected item is being used in project logs cannot be deleted!")
            Exit Sub
        End If

        lo_values_lists_values.Delete_value_lists_values(Guid.Parse(e.Item.Cells(0).Text))

        Call bindGrid()

    End Sub

    Private Sub btnAddRecord_Click(sender As Object, e As ImageClickEventArgs) Handles btnAddRecord.Click

        ' Pending grid edits are saved first, without rebinding or a message, since the rebind
        ' below rebuilds the text boxes from stored values.
        Call lnkSave_Click(lnkSave, New System.EventArgs, True)

        Dim lo_defaults As New value_lists_values

        lo_defaults.vl_values_id = Guid.NewGuid()
        lo_defaults.sort_order = 0
        lo_defaults.description = ""
        lo_defaults.ol_client_id = Session("gs_ol_client")
        lo_defaults.vl_id = ddList.SelectedItem.Value

        lo_defaults.Insert_value_lists_values()

        lsAddedRecord = lo_defaults.vl_values_id.ToString

        Call bindGrid()

        If gridDefault.Items.Count > 0 Then
            ' After the rebind, lsAddedRecord is numeric only if the new row was bound on this
            ' page. For example, if it became 3 the fourth row is selected, while an unchanged
            ' GUID string falls back to row 0.
            gridDefault.SelectedIndex = If(IsNumeric(lsAddedRecord) = True, lsAddedRecord, 0)
            gridDefault.SelectedItem.FindControl("txtDescription").Focus()
        End If

        lsAddedRecord = ""

    End Sub

    Private Sub gridDefault_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridDefault.ItemDataBound

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            DirectCast(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            ' Matches the new entry's ID against column 0 and stores the row index in its place,
            ' so btnAddRecord_Click can select that row.
            If lsAddedRecord & "" <> "" Then
                If lsAddedRecord = e.Item.Cells(0).Text Then
                    lsAddedRecord = e.Item.ItemIndex
                End If
            End If
        End If


    End Sub

    Private Sub ProjectDefaults_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender


    End Sub
#End Region

#Region "Save/Update"
    Protected Sub cmdSave_Click(sender As Object, e As ImageClickEventArgs) Handles cmdSave.Click
        Dim lo_preferences As New preferences
        Dim lo_defaults As value_lists_values
        Dim lsRecID As String
        Dim i As Integer

        lo_preferences.project_number = txtProjectNumber.Text
        lo_preferences.default_area_unit_of_measure = txtDefaultUnit.Text
        If txtDepartment.Text.Trim = "" Then txtDepartment.Text = "Department"
        lo_preferences.department = txtDepartment.Text
        ' Checked is True (-1 in VB) or False (0), so multiplying by -1 stores 1 or 0.
        lo_preferences.use_contact_address = chkUseContactsAddress.Checked * -1

        ' An empty result means no preferences row exists for this client yet, so one is inserted
        ' with a new ID. Otherwise the found row is updated.
        lsRecID = "SELECT pref_id FROM preferences WHERE ol_client_id = '" & CInt(Session("gs_ol_client")) & "';"
        lsRecID = gf_ExecuteQueryScalar(lsRecID, HttpContext.Current.Session("cnGlobal"))
        If lsRecID = "" Then
            lo_preferences.ol_client_id = Session("gs_ol_client")
            lo_preferences.pref_id = Guid.NewGuid()
            lo_preferences.Insert_preferences()
        Else
            lo_preferences.Update_preferences(Guid.Parse(lsRecID))
        End If

        lo_defaults = New value_lists_values
        ' Only rows whose hidden field holds RowChanged are written, and the flag is cleared so a
        ' later save does not rewrite them. One object is reused, with only its description set
        ' for each row.
        For i = 0 To gridDefault.Items.Count - 1
            If DirectCast(gridDefault.Items(i).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                DirectCast(gridDefault.Items(i).FindControl("hdnRowChanged"), HiddenField).Value = ""
                lo_defaults.description = DirectCast(gridDefault.Items(i).FindControl("txtDescription"), TextBox).Text
                lo_defaults.Update_value_lists_values(Guid.Parse(gridDefault.Items(i).Cells(0).Text))
            End If
        Next
    End Sub

    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs, Optional pFromCode As Boolean = False) Handles lnkSave.Click

        Call cmdSave_Click(Nothing, Nothing)
        ' When called from code, the caller does its own rebinding, so the grid refresh and
        ' success message are skipped.
        If pFromCode = False Then
            Call bindGrid()
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If

    End Sub
#End Region

#Region "Private Routines"
    Private Sub fp_Sort(e As DataGridSortCommandEventArgs)

        ' Clicking the same column toggles between ASC and DESC, and a new column starts at ASC.
        ' Page_Load sets orderby without recording a last field, so the first click on description
        ' still gives description ASC and a second click gives description DESC.
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("orderby") = e.SortExpression.ToString + " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("orderby") = e.SortExpression.ToString + " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("orderby") = e.SortExpression.ToString + " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "ASC"
        End If

        Call bindGrid()


    End Sub

    Protected Sub fp_fillControls()

        Dim lsSQL As String

        Dim dlTmp As DataTable

        lsSQL = "Select project_number, default_area_unit_of_measure, use_contact_address, department FROM preferences WHERE ol_client_id = " & CInt(Session("gs_ol_client")) & ";"


        dlTmp = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSQL)

        ' Only the first preferences row for the client is used. With none, the controls keep
        ' their markup values.
        If Not dlTmp Is Nothing AndAlso dlTmp.Rows.Count > 0 Then
            txtProjectNumber.Text = dlTmp.Rows(0).Item("project_number")
            txtDefaultUnit.Text = dlTmp.Rows(0).Item("default_area_unit_of_measure")
            txtDepartment.Text = dlTmp.Rows(0).Item("department")
            chkUseContactsAddress.Checked = dlTmp.Rows(0).Item("use_contact_address")
        End If

    End Sub
#End Region

#Region "Private Routines"

    Protected Sub bindGrid()
        Dim lsSQLStmt As String
        Dim lsRecCount As String

        lsSQLStmt = "Select [vl_values_id], [description] FROM [value_lists_values] WHERE vl_id= " & CInt(ddList.SelectedItem.Value) & " ORDER BY " & ViewState("orderby") & ";"

        lsRecCount = ""

        ' The count is appended to an empty string so a null result becomes empty. An empty or 0
        ' count gives a VirtualItemCount of 0.
        lsRecCount = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM [value_lists_values] WHERE vl_id= " & CInt(ddList.SelectedItem.Value) & ";", HttpContext.Current.Session("cnGlobal")) & ""

        If lsRecCount <> "" And lsRecCount <> "0" Then

            gridDefault.VirtualItemCount = CInt(lsRecCount)

        Else

            gridDefault.VirtualItemCount = 0

        End If

        ' The whole list is fetched in the stored order. The grid is rebound from this table
        ' whenever the list, page, sort or data changes.
        gridDefault.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSQLStmt)
        gridDefault.DataBind()

    End Sub

#End Region

End Class
