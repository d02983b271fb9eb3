' The page keeps a per-client list of custom project fields in a DataGrid and lets the user
' rename, enable, add, delete and sort them, then push the enabled set out to each project. Sort
' state lives in ViewState ("orderby", "fs_LastSortField", "fs_LastSortOrder"), and bindGrid
' rebuilds the query from it on every change. Browser-side edits set a per-row hidden flag, so
' lnkSave_Click writes only rows that were touched. Adding a row first saves pending edits,
' inserts a blank field, rebinds, and uses lsAddedRecord to find and focus the new row.
' btnUpdate_Click then reconciles project_custom_field against the preference list.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Public Class ProjectMiscellaneous
	Inherits System.Web.UI.Page

	''' <summary>
	''' Holds the new row's GUID text between insert and rebind; gridMisc_ItemDataBound swaps it for
	''' that row's index, and btnAddRecordMember_Click clears it afterwards.
	''' </summary>
	Private lsAddedRecord As String

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

		'-------------------------------------------------------------------
		' Test for valid Session
		'-------------------------------------------------------------------
		If Not Session("ID") = Session.SessionID Then
			'-------------------------------------------------------------------
			' This is for capturing postbacks from frames after the session has expired
			'-------------------------------------------------------------------
			Me.MaintainScrollPositionOnPostBack = False
			mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
			Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
			' Ends the response here, so a stale postback never reaches the grid handlers below.
			Response.End()
		End If
		'-------------------------------------------------------------------
		JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
		JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)

		' The default sort is set only on first load; on postbacks the grid and ViewState keep
		' their state, so unsaved text in the rows is not overwritten.
		If Not IsPostBack Then
			ViewState("orderby") = "field_name ASC"
			bindGrid()
		End If

	End Sub

	Private Sub ProjectMilestones_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
	End Sub

	Private Sub gridMisc_SortCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridMisc.SortCommand
		fp_Sort(e)
	End Sub

	Private Sub gridMisc_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridMisc.DeleteCommand
		Dim loPref_project_custom_field As New pref_project_custom_field

		' Cell 0 must hold the row's GUID; Guid.Parse throws if that column holds anything else.
		loPref_project_custom_field.Delete(Guid.Parse(e.Item.Cells(0).Text))

		bindGrid()
	End Sub

	Private Sub btnAddRecordMember_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click
		' Saves pending row edits first with pFromCode True, because the rebind below would
		' discard them; this call shows no message and does not rebind.
		lnkSave_Click(lnkSave, New System.EventArgs(), True)

		Dim loPref_project_custom_field As New pref_project_custom_field

		loPref_project_custom_field.pref_project_custom_field_id = Guid.NewGuid()
		' The new field starts blank, with sort order 0 and enabled, so the user fills in its name
		' in the focused row.
		loPref_project_custom_field.sort_order = 0
		loPref_project_custom_field.field_name = ""
		loPref_project_custom_field.ol_client_id = Session("gs_ol_client")
		loPref_project_custom_field.flag_use = 1

		loPref_project_custom_field.Insert()

		lsAddedRecord = loPref_project_custom_field.pref_project_custom_field_id.ToString()

		'Rebind the grid
		bindGrid()

		' Set the selected row
		If gridMisc.Items.Count > 0 Then
			' If the new GUID was bound, lsAddedRecord now holds its index, e.g. the third row
			' gives "2" and selects index 2; otherwise it still holds the GUID, which is not
			' numeric, so row 0 is selected.
			gridMisc.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0)
			gridMisc.SelectedItem.FindControl("txtfield_name").Focus()
		End If

		' Clear added item
		lsAddedRecord = ""

	End Sub

	Private Sub gridMisc_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridMisc.ItemDataBound

		' Only data rows carry the textbox and checkbox; header and footer rows are skipped.
		If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

			CType(e.Item.FindControl("txtfield_name"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
			CType(e.Item.FindControl("chkflag_use"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")

			' Appending "" turns Nothing into an empty string, so the check works before any
			' record is added.
			If lsAddedRecord + "" <> "" Then
				If lsAddedRecord = e.Item.Cells(0).Text Then
					' The integer index is stored as text, which is what the numeric test in
					' btnAddRecordMember_Click reads.
					lsAddedRecord = e.Item.ItemIndex
				End If
			End If

		End If

	End Sub

	Protected Sub bindGrid()
		Dim lsSql As String

		Dim lsOrderBy As String = CStr(ViewState("orderby") & "")
		Dim liSpace As Integer = lsOrderBy.LastIndexOf(" "c)

		' The ORDER BY text is spliced into the SQL, so only a whitelisted field plus ASC or DESC
		' is kept; e.g. "field_name DESC" splits at the last space into "field_name" and "DESC"
		' and passes, while anything else falls back to "field_name ASC".
		If liSpace <= 0 OrElse Not fp_IsGridSortField(lsOrderBy.Substring(0, liSpace)) OrElse Not (lsOrderBy.Substring(liSpace + 1) = "ASC" OrElse lsOrderBy.Substring(liSpace + 1) = "DESC") Then
			lsOrderBy = "field_name ASC"
		End If

		lsSql = "Select [pref_project_custom_field_id], [field_name], [flag_use] FROM [pref_project_custom_field] WHERE ol_client_id = " & Session("gs_ol_client") & " ORDER BY " & lsOrderBy & ";"

		gridMisc.DataSource = (gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSql))
		gridMisc.DataBind()
	End Sub

	''' <summary>
	''' Accepts "field_name" or any SortExpression declared on the grid's columns; empty expressions
	''' never match.
	''' </summary>
	Private Function fp_IsGridSortField(ByVal psField As String) As Boolean
		If psField = "field_name" Then Return True
		For Each loColumn As DataGridColumn In gridMisc.Columns
			If loColumn.SortExpression <> "" AndAlso loColumn.SortExpression = psField Then Return True
		Next
		Return False
	End Function

	Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)

		If Not fp_IsGridSortField(e.SortExpression.ToString()) Then Return

		' Clicking the same column toggles ASC and DESC, and a new column starts at ASC. The
		' first-load default does not set fs_LastSortField, so the first click on field_name sorts
		' ASC again.
		If ViewState("fs_LastSortField") = e.SortExpression.ToString() Then
			If ViewState("fs_LastSortOrder") = "ASC" Then
				ViewState("orderby") = e.SortExpression.ToString() & " DESC"
				ViewState("fs_LastSortOrder") = "DESC"
			Else
				ViewState("orderby") = e.SortExpression.ToString() & " ASC"
				ViewState("fs_LastSortOrder") = "ASC"
			End If
		Else
			ViewState("orderby") = e.SortExpression.ToString() & " ASC"
			ViewState("fs_LastSortField") = e.SortExpression.ToString()
			ViewState("fs_LastSortOrder") = "ASC"
		End If

		bindGrid()

	End Sub

	Protected Sub btnUpdate_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnUpdate.Click

		Dim lr_pcf As DataTable
		Dim lr_proj As DataTable
		Dim lsSQL As String
		' A single object is reused for every insert; each pass overwrites all four properties
		' before inserting.
		Dim loCustFieldList As New project_custom_field

		' Get the list of project id's
		lsSQL = "SELECT project_id FROM project ORDER BY project_id ASC;"
		lr_proj = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSQL)

		' Get the list of the custom field
		lsSQL = "SELECT * FROM pref_project_custom_field WHERE ol_client_id = @ol_client_id;"
		Dim lo_SqlNative As New SQLNative
		lo_SqlNative.AddParameter("@ol_client_id", SqlDbType.Int, Session("gs_ol_client"))
		lr_pcf = lo_SqlNative.ExecuteSqlDatatable(lsSQL)

		' Each custom field is checked against each row of the project table, one COUNT query per
		' pair.
		If lr_pcf.Rows.Count > 0 AndAlso lr_proj.Rows.Count > 0 Then
			' Iterate into custom field list
			For counterPcf As Integer = 0 To lr_pcf.Rows.Count - 1

				'Iterate for every project id
				For counterProj As Integer = 0 To lr_proj.Rows.Count - 1

					'Ask for existing Insert missing custom field entry
					lsSQL = "SELECT Count(*) FROM project_custom_field WHERE project_id = '" + lr_proj.Rows(counterProj)("project_id").ToString() + "' AND pref_project_custom_field_id = '" + lr_pcf.Rows(counterPcf)("pref_project_custom_field_id").ToString() + "';"
					' lsSQL now holds the count as text; the comparisons below rely on VB
					' converting it to a number.
					lsSQL = gf_ExecuteQueryScalar(lsSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

					' A missing entry is inserted only for enabled fields, and an existing entry
					' is deleted only for disabled fields; every other case is left as it is.
					If lsSQL = 0 AndAlso lr_pcf.Rows(counterPcf)("flag_use").ToString() = "1" Then

						With loCustFieldList
							' Column 0 is project_id, the only column the project query selects.
							.project_id = lr_proj.Rows(counterProj)(0)
							.pref_project_custom_field_id = lr_pcf.Rows(counterPcf)("pref_project_custom_field_id")
							.ol_client_id = Session("gs_ol_client").ToString()
							.sort_order = lr_pcf.Rows(counterPcf)("sort_order")

							.Insert_project_custom_field()

						End With
					ElseIf lsSQL > 0 AndAlso lr_pcf.Rows(counterPcf)("flag_use").ToString() = "0" Then
						'Ask for existing Not flag use delete entry
						lsSQL = "DELETE FROM project_custom_field WHERE project_id = '" + lr_proj.Rows(counterProj)("project_id").ToString() + "' AND pref_project_custom_field_id = '" + lr_pcf.Rows(counterPcf)("pref_project_custom_field_id").ToString() + "';"
						gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), lsSQL)
					End If

				Next counterProj

			Next counterPcf
		End If

	End Sub

	Private Sub lnkSave_Click(sender As Object, e As System.EventArgs, Optional pFromCode As Boolean = False) Handles lnkSave.Click
		Dim loPref_project_custom_field As New pref_project_custom_field

		' Update project_custom_field 
		For intCurrentRow As Integer = 0 To gridMisc.Items.Count - 1
			' Rows whose hidden flag was not set to "RowChanged" by fpSetRowChangedState in the
			' browser are skipped.
			If CStr(CType(gridMisc.Items(intCurrentRow).FindControl("hdnRowChanged"), HiddenField).Value + "") <> "RowChanged" Then Continue For

			' Clear the flag for the ne next save
			CType(gridMisc.Items(intCurrentRow).FindControl("hdnRowChanged"), HiddenField).Value = ""

			loPref_project_custom_field.field_name = CType(gridMisc.Items(intCurrentRow).FindControl("txtfield_name"), TextBox).Text
			' Convert.ToInt16 on the checkbox state gives 1 for checked and 0 for unchecked.
			loPref_project_custom_field.flag_use = Convert.ToInt16(CType(gridMisc.Items(intCurrentRow).FindControl("chkflag_use"), CheckBox).Checked)

			loPref_project_custom_field.Update(Guid.Parse(gridMisc.Items(intCurrentRow).Cells(0).Text))
		Next

		' When called from the add handler, the rebind and success message are left to that
		' handler.
		If Not pFromCode Then
			' Rebind the grid
			bindGrid()

			'Display success message
			ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
		End If

	End Sub

End Class
