' Loads and edits one project's miscellaneous record, contacts, milestone events, custom fields,
' team members and publications on the project page. Every loader reads the project id from
' Session("pid"), doubles its single quotes, builds a SQL string and fetches rows with
' gf_GetDataTable2 over the session connection "cnGlobal". ViewState("projectmiscid") is the
' shared state for the misc record: fp_FillMiscControls sets it, and the save routines read it to
' choose insert or update, then store the id back so the next save updates. Grid event handlers
' write through entity classes or direct UPDATE statements, then call the matching bind routine so
' the grid shows the stored rows.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ProjectGeneral
	Inherits System.Web.UI.Page

#Region "Page Load"
	''' <summary>
	''' Fills the misc text boxes from the project's Project_misc row. Only row 0 is read, and each
	''' column that holds DBNull leaves its box as it was.
	''' </summary>
	Private Sub fp_FillMiscControls()
		Dim dt As DataTable
		Dim lsql As String
		Dim lsProjectID As String
		Try
			lsProjectID = Replace(Session("pid").ToString, "'", "''")
			lsql = "SELECT * FROM Project_misc"
			lsql &= " WHERE project_id= " & "'" & lsProjectID & "' ;"

			dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsql)

			If dt Is Nothing Then Exit Sub

			' With no misc row, a fresh Guid goes into ViewState("id") and
			' ViewState("projectmiscid") stays unset, so a later save takes the insert branch.
			If dt.Rows.Count = 0 Then
				Me.ViewState("id") = Guid.NewGuid
				Exit Sub
			End If

			If dt.Rows(0)("notes_secure") IsNot DBNull.Value Then
				txtNotes.Text = dt.Rows(0)("notes_secure")
			End If

			If (dt.Rows(0)("description_short") IsNot DBNull.Value) Then
				txtDiscShort.Text = dt.Rows(0)("description_short")
			End If

			If (dt.Rows(0)("description_long") IsNot DBNull.Value) Then
				txtDiscLong.Text = dt.Rows(0)("description_long")
			End If

			If (dt.Rows(0)("start_date") IsNot DBNull.Value) Then
				' Dates arrive as database strings and go through gf_ConvertToSystemDate, the same
				' helper the save path uses to read them back.
				txtDateStarted.Text = gf_ConvertToSystemDate(dt.Rows(0)("start_date").ToString)
			End If

			If (dt.Rows(0)("completion_date") IsNot DBNull.Value) Then
				txtComplete.Text = gf_ConvertToSystemDate(dt.Rows(0)("completion_date").ToString)
			End If

			If (dt.Rows(0)("construction_cost") IsNot DBNull.Value) Then
				txtConstrCost.Text = (dt.Rows(0)("construction_cost"))
			End If

			If (dt.Rows(0)("sitework_measurement") IsNot DBNull.Value) Then
				txtSiteArea.Text = dt.Rows(0)("sitework_measurement")
			End If

			If (dt.Rows(0)("sitework_unit") IsNot DBNull.Value) Then
				txtSiteAreaUnits.Text = dt.Rows(0)("sitework_unit")
			End If

			If (dt.Rows(0)("construction_measure") IsNot DBNull.Value) Then
				txtBuildArea.Text = dt.Rows(0)("construction_measure")
			End If

			If (dt.Rows(0)("construction_unit") IsNot DBNull.Value) Then
				txtBuildAreaUnits.Text = dt.Rows(0)("construction_unit")
			End If

			If (dt.Rows(0)("misc") IsNot DBNull.Value) Then
				txtMisc.Text = dt.Rows(0)("misc")
			End If

			' This id is what makes fp_SaveMisc and fp_SaveProjectData update the existing row
			' instead of inserting a second one.
			Me.ViewState("projectmiscid") = dt.Rows(0)("project_misc_id")


			'optional fields
			If (dt.Rows(0)("photo_folder_id") IsNot DBNull.Value) Then
				' The photo grid is filled only when a folder id is stored; the id is also kept in
				' ViewState under the key "ProectPhotoId", spelled that way.
				Me.ViewState("ProectPhotoId") = dt.Rows(0)("photo_folder_id").ToString
				fp_FillProjectPhotoGrid(dt.Rows(0)("photo_folder_id").ToString)
			End If


		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' Binds the project's contacts, ordered by sort_order, to both the contacts grid and
	''' grid_active. The same SQL runs once for each grid.
	''' </summary>
	Protected Sub fb_bindGridContact()
		Dim lsSql As String
		Dim lsProjectID As String

		Try
			lsProjectID = Replace(Session("pid").ToString, "'", "''")
			' ISNULL turns a missing is_default into 0, and NULLIF/ISNULL turns a null or empty
			' role into a single space, so every bound cell gets a value.
			lsSql = "SELECT PC.project_contact_id,ISNULL(PC.is_default, 0) as is_default,PC.contact_id,C.contact_name,ISNULL(NULLIF(PC.contact_role,''),' ') as contact_role,PC.is_active,PC.sort_order FROM project_contact PC"
			lsSql &= " INNER JOIN contact C on PC.contact_id=C.contact_id "
			lsSql &= " where PC.project_id= " & "'" & lsProjectID & "' ORDER BY PC.sort_order;"

			Me.gridInfoprjcontacts.DataSource = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSql)
			' The width (400) is in the markup: Mono's DataGrid cannot reload a control style set
			' from code on post-back.
			gridInfoprjcontacts.DataBind()

			Me.grid_active.DataSource = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSql)
			grid_active.DataBind()


		Catch ex As Exception
			' If binding fails, for example when CurrentPageIndex is past the last page after rows
			' were removed, the grid steps back one page and binds again.
			gridInfoprjcontacts.CurrentPageIndex -= 1
			gridInfoprjcontacts.DataBind()
		End Try
	End Sub

	''' <summary>
	''' Binds the project's custom field values joined to their field definitions; the Update
	''' command in GridCustomfield_ItemCommand writes them back.
	''' </summary>
	Private Sub fp_FillCustomFieldGrid()
		Dim dt As DataTable
		Dim lsql As String
		Dim lsProjectID As String

		Try
			lsProjectID = Replace(Session("pid").ToString, "'", "''")

			lsql = "SELECT PPC.pref_project_custom_field_id,PPC.field_name,PC.ol_client_id,PC.field_value from pref_project_custom_field PPC"
			lsql &= " inner join project_custom_field PC on PPC.pref_project_custom_field_id=PC.pref_project_custom_field_id "
			lsql &= " WHERE project_id= " & "'" & lsProjectID & "';"

			dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsql)

			If dt Is Nothing Then Exit Sub

			GridCustomfield.DataSource = dt
			GridCustomfield.DataBind()
		Catch ex As Exception

			' Same recovery as the contact grid: step back one page and bind again.
			GridCustomfield.CurrentPageIndex -= 1
			GridCustomfield.DataBind()

		End Try
	End Sub

	'get the data for the Milestone
	Protected Sub fb_bindGridMilestone()
		Dim dt As New DataTable
		Dim lsql As String
		Dim lsProjectID As String
		Try
			lsProjectID = Replace(Session("pid").ToString, "'", "''")
			lsql = "SELECT event_date,[name],clc_eventstatus,event_id FROM event"
			lsql &= " where project_id= " & "'" & lsProjectID & "'"
			' The fixed event type id here matches the one gridInfoprjMilestone_ItemCommand
			' assigns, so milestones saved from this grid appear in this list.
			lsql &= " AND event_type_id='00000001-0000-0000-0000-000000000000' ORDER BY event_date,[name];"
			dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsql)
			' Paging is switched off when there are no rows, so the grid shows no pager for an
			' empty list.
			If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
				gridInfoprjMilestone.AllowPaging = False
			Else
				gridInfoprjMilestone.AllowPaging = True
			End If
			gridInfoprjMilestone.DataSource = dt
			' The width (400) is in the markup: Mono's DataGrid cannot reload a control style set
			' from code on post-back.
			gridInfoprjMilestone.DataBind()
		Catch ex As Exception
			gridInfoprjMilestone.CurrentPageIndex -= 1
			gridInfoprjMilestone.DataBind()

		End Try
	End Sub


#End Region
#Region "Project Save has Been Moved to ProjectGaneralMore.aspx"
	Protected Sub cmdSave_Click(sender As Object, e As ImageClickEventArgs) Handles cmdSave.Click

	End Sub

	''' <summary>
	''' Saves only the secure notes into the misc record, inserting when no id is held in ViewState
	''' and updating otherwise.
	''' </summary>
	Private Sub fp_SaveMisc()
		Dim lspropmid As project_misc
		Dim lsproid As String
		Try
			lsproid = Session("pid").ToString
			' The record (the project's one, or a new one) gets the notes before it is written.
			If Me.ViewState("projectmiscid") = Nothing Then
				lspropmid = New project_misc(Guid.NewGuid.ToString)
				lspropmid.project_misc_id = Guid.NewGuid
			Else
				lspropmid = New project_misc(Me.ViewState("projectmiscid").ToString)
				lspropmid.project_misc_id = Me.ViewState("projectmiscid")
			End If
			lspropmid.project_id = Guid.Parse(lsproid)
			lspropmid.notes_secure = txtNotes.Text.Trim

			If Me.ViewState("projectmiscid") = Nothing Then
				''insert
				lspropmid.Insert_project_misc()
			Else
				lspropmid.Update_project_misc(Me.ViewState("projectmiscid")) 'update
			End If
			' Keeping the id after an insert turns the next save into an update.
			Me.ViewState("projectmiscid") = lspropmid.project_misc_id


			Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Saved successfully.','MID'); </script>")
		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' Saves every misc field from the form. The record id comes from ViewState when present,
	''' otherwise from a new Guid, and ViewState chooses insert or update.
	''' </summary>
	Private Sub fp_SaveProjectData()

		Dim lsProjectID As String
		Dim lsPropmid As project_misc
		Dim lsPropmid_id As Guid


		Try
			lsProjectID = Session("pid").ToString

			'__________________________________DATA SAVE 
			lsPropmid_id = Guid.NewGuid

			If Me.ViewState("projectmiscid") <> Nothing Then
				lsPropmid_id = CType(Me.ViewState("projectmiscid"), Guid)
			End If

			lsPropmid = New project_misc(lsPropmid_id.ToString)

			With lsPropmid

				' A project_misc built for a new id may report Guid.Empty, so the chosen id is set
				' here before saving.
				If (.project_misc_id = Guid.Empty) Then .project_misc_id = lsPropmid_id
				.project_id = Guid.Parse(lsProjectID)

				.notes_secure = txtNotes.Text.Trim
				.description_short = txtDiscShort.Text
				.description_long = txtDiscLong.Text
				If txtDateStarted.Text <> "" Then
					.start_date = gf_ConvertToSystemDate(txtDateStarted.Text)
				Else
					' A blank start date is saved as a null date. A blank completion date is not
					' assigned at all, so it keeps whatever value the instance already holds.
					.start_date = New Nullable(Of DateTime)
				End If

				If txtComplete.Text <> "" Then
					.completion_date = gf_ConvertToSystemDate(txtComplete.Text)
				End If

				.construction_cost = Convert.ToDouble(gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(txtConstrCost.Text.Trim))

				If txtSiteArea.Text.Trim() <> "" Then
					.sitework_measurement = CDbl(txtSiteArea.Text)
				Else
					' Blank site and building areas are stored as 0, not null.
					.sitework_measurement = CDbl(0)
				End If

				.sitework_unit = txtSiteAreaUnits.Text
				If txtBuildArea.Text.Trim <> "" Then
					.construction_measure = CDbl(txtBuildArea.Text)
				Else
					.construction_measure = CDbl(0)
				End If

				.construction_unit = txtBuildAreaUnits.Text
				.misc = txtMisc.Text

				If (Me.ViewState("projectmiscid") = Nothing) Then
					.Insert_project_misc()
					Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('New record created successfully.','MID'); </script>")
				Else
					.Update_project_misc(Me.ViewState("projectmiscid"))
					Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Existing record updated successfully.','MID'); </script>")
				End If


				Me.ViewState("projectmiscid") = .project_misc_id
			End With


			'__________________________________

		Catch ex As Exception
			' Any failure in the save shows one browser alert through ScriptManager; the record
			' may already be written if the failure came after the insert or update.
			ScriptManager.RegisterStartupScript(Me, Me.GetType(), "saveError", "alert('The project data could not be saved.');", True)
		End Try
	End Sub

#End Region
	''' <summary>
	''' Deletes the milestone whose event id is in cell 4, then rebinds the grid and refills the
	''' preference milestone drop-down.
	''' </summary>
	Private Sub gridInfoprjMilestone_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridInfoprjMilestone.DeleteCommand
		Dim lsevent As clsEvents
		Try

			lsevent = New clsEvents
			lsevent.DeleteEntry(e.Item.Cells(4).Text)
			fb_bindGridMilestone()
			fp_fillDropDownPrefMilestones()
			' If the remaining rows fit on one page, the index is reset to 0 and the grid bound
			' again, so it does not stay on a page that no longer exists.
			If gridInfoprjMilestone.PageCount = 1 Then
				gridInfoprjMilestone.CurrentPageIndex = 0
				fb_bindGridMilestone()
			End If

		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Saves an edited milestone row as an event of the milestone type for the current project;
	''' other command names are ignored here.
	''' </summary>
	Private Sub gridInfoprjMilestone_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridInfoprjMilestone.ItemCommand
		Dim lsevent As clsEvents
		Dim lsprojid As Guid


		If e.CommandName = "Update" Then
			lsevent = New clsEvents
			lsprojid = Guid.Parse(Session("pid"))
			lsevent.clc_project_id = lsprojid
			lsevent.ProjectID = lsprojid
			lsevent.Event_id = CInt(e.Item.Cells(4).Text)
			lsevent.modify_date = DateTime.Now
			lsevent.name = CType(e.Item.FindControl("txtname"), TextBox).Text
			lsevent.Event_Title = CType(e.Item.FindControl("txtname"), TextBox).Text
			lsevent.clc_eventstatus = CType(e.Item.FindControl("txtEventStatus"), TextBox).Text
			' The status text is compared without regard to case: "achieved" or "Achieved" marks
			' the progress flag 1, and any other or empty value marks it 0.
			If Not String.IsNullOrEmpty(lsevent.clc_eventstatus) AndAlso lsevent.clc_eventstatus.ToUpper = "ACHIEVED" Then
				lsevent.flag_progress_done = 1
			Else
				lsevent.flag_progress_done = 0
			End If

			lsevent.Event_Type_ID = Guid.Parse("00000001-0000-0000-0000-000000000000")
			lsevent.EventAllDay = False

			' The same date goes into the event, start and end dates. The start time is now, the
			' end time is 30 minutes later, and EventHrs is 0.5 to match. With a blank date none
			' of these are set.
			If CType(e.Item.FindControl("txtdate"), TextBox).Text <> Nothing Then
				lsevent.EventDate = gf_ConvertToSystemDate(CType(e.Item.FindControl("txtdate"), TextBox).Text)
				lsevent.StartDate = gf_ConvertToSystemDate(CType(e.Item.FindControl("txtdate"), TextBox).Text)
				lsevent.EndDate = gf_ConvertToSystemDate(CType(e.Item.FindControl("txtdate"), TextBox).Text)
				lsevent.EventStartTime = TimeOfDay
				lsevent.EventEndTime = TimeOfDay.AddMinutes(30)
				lsevent.EventHrs = 0.5

			End If
			lsevent.SaveRecord(lsevent.Event_id, "")
			fb_bindGridMilestone()
		End If
	End Sub

	''' <summary>
	''' Makes the status box settable only by clicking, through the client Eventstatus function, and
	''' points the edit button at the calendar detail page.
	''' </summary>
	Private Sub gridInfoprjMilestone_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridInfoprjMilestone.ItemDataBound
		If e.Item.ItemType = ListItemType.Header Then
			e.Item.Cells(2).ToolTip = "Click the Status for a MileStone to change it"
		End If


		If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
			Dim event_id As Integer
			Dim txtstatus As TextBox = e.Item.FindControl("txteventStatus")
			txtstatus.Attributes.Add("onclick", "return Eventstatus('" + CType(e.Item.FindControl("txteventStatus"), TextBox).ClientID + "');")
			' Returning false from onkeypress stops typing, so the status can only change through
			' the click handler.
			txtstatus.Attributes.Add("onkeypress", "return false;")

			' Cell 4 holds the event id, read the same way by the delete and update handlers.
			event_id = CInt(e.Item.Cells(4).Text)
			CType(e.Item.FindControl("cmd_EditMilestone"), ImageButton).Attributes.Add("onclick", "javascript: parent.window.location = '../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&Page=Calendar&pEventID=" & event_id & "'; return false;")
		End If

	End Sub
	Private Sub gridInfoprjMilestone_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles gridInfoprjMilestone.PageIndexChanged
		Try

			gridInfoprjMilestone.CurrentPageIndex = e.NewPageIndex
			fb_bindGridMilestone()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Deletes the project_contact row whose id is in cell 0, then rebinds both contact grids.
	''' </summary>
	Private Sub gridInfoprjcontacts_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridInfoprjcontacts.DeleteCommand
		Dim lsContact As project_contact
		Try
			lsContact = New project_contact
			lsContact.Delete_project_contact(Guid.Parse(e.Item.Cells(0).Text))
			fb_bindGridContact()
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Handles two commands: Update writes the row's default flag, role and active flag; Moveupdown
	''' swaps the sort order of two clicked rows.
	''' </summary>
	Private Sub gridInfoprjcontacts_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridInfoprjcontacts.ItemCommand
		Dim lsContact As project_contact
		Dim lsprojid As Guid

		If e.CommandName = "Update" Then
			lsContact = New project_contact
			lsprojid = Guid.Parse(Session("pid"))
			lsContact.project_id = lsprojid
			If CType(e.Item.FindControl("chkisdefault"), CheckBox).Checked = True Then
				lsContact.is_default = 1
				' When this row becomes default, Unchecked_project_contact runs for the whole
				' project before this row is written with is_default = 1.
				lsContact.Unchecked_project_contact(lsprojid)

			Else
				lsContact.is_default = 0
			End If

			lsContact.contact_role = CType(e.Item.FindControl("txtContactMemberRole"), TextBox).Text

			If CType(e.Item.FindControl("chkFlagActive"), CheckBox).Checked = True Then
				lsContact.is_active = 1
			Else
				lsContact.is_active = 0
			End If


			lsContact.Update_project_contact(Guid.Parse(e.Item.Cells(0).Text))

		ElseIf e.CommandName = "Moveupdown" Then
			' Both hidden fields hold "sort_order^project_contact_id". Clicking the row already
			' stored in the first field clears both and cancels; a different row fills the second.
			If Me.hdnContactSortOrderSecond.Value = "" Then
				If Me.hdnContactSortOrderFirst.Value.Split("^")(0) <> e.Item.Cells(2).Text Then
					Me.hdnContactSortOrderSecond.Value = e.Item.Cells(2).Text & "^" & e.Item.Cells(0).Text
				Else
					Me.hdnContactSortOrderFirst.Value = ""
					Me.hdnContactSortOrderSecond.Value = ""
					Exit Sub
				End If
			End If
			If Me.hdnContactSortOrderSecond.Value = "" Then Exit Sub
			If Me.hdnContactSortOrderFirst.Value = Me.hdnContactSortOrderSecond.Value Then Exit Sub
			Dim strUpdateSql As String
			' The two UPDATEs swap the orders. Example: first "3^A", second "5^B" gives A sort
			' order 5 and B sort order 3.
			strUpdateSql = "UPDATE project_contact SET sort_order='" & Replace(Me.hdnContactSortOrderSecond.Value.Split("^")(0), "'", "''") & "' WHERE project_id='" & Replace(CStr(Session("pid")), "'", "''") & "' " & _
			               "AND project_contact_id='" & Replace(Me.hdnContactSortOrderFirst.Value.Split("^")(1), "'", "''") & "'"
			gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), strUpdateSql)

			strUpdateSql = "UPDATE project_contact SET sort_order='" & Replace(Me.hdnContactSortOrderFirst.Value.Split("^")(0), "'", "''") & "' WHERE project_id='" & Replace(CStr(Session("pid")), "'", "''") & "' " & _
			               "AND project_contact_id='" & Replace(Me.hdnContactSortOrderSecond.Value.Split("^")(1), "'", "''") & "'"
			gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), strUpdateSql)

			' Both fields are cleared so the next click starts a new pair.
			Me.hdnContactSortOrderFirst.Value = ""
			Me.hdnContactSortOrderSecond.Value = ""
			fb_bindGridContact()
		End If


	End Sub
	''' <summary>
	''' Wires client scripts into each contact row: the role box drives the GetItems lookup, the
	''' default check box allows only one checked row, and the name link opens the contact.
	''' </summary>
	Private Sub gridInfoprjcontacts_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridInfoprjcontacts.ItemDataBound

		If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
			' A role value containing '[' is cleared on key-up and focus before the lookup runs;
			' browser autocomplete is off so it does not cover the lookup list.
			CType(e.Item.FindControl("txtContactMemberRole"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Contacts',false)")
			CType(e.Item.FindControl("txtContactMemberRole"), TextBox).Attributes.Add("autocomplete", "off")
			CType(e.Item.FindControl("txtContactMemberRole"), TextBox).Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Contacts',false)")
			If Not e.Item.FindControl("chkIsDefault") Is Nothing Then
				Dim lscheck As CheckBox = CType(e.Item.FindControl("chkisdefault"), CheckBox)
				lscheck.Attributes.Add("onclick", "return SelectOnlyOneCheckboxInGrid('" + CType(e.Item.FindControl("chkisdefault"), CheckBox).ClientID + "');")
			End If
			Dim cnt_id As Guid
			' Cell 4 must hold a Guid; Guid.Parse throws otherwise, and this handler has no catch.
			cnt_id = Guid.Parse(e.Item.Cells(4).Text)
			CType(e.Item.FindControl("linkbtnContact_Name"), LinkButton).Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & cnt_id.ToString() & "'; return false;")
		End If

	End Sub

	''' <summary>
	''' Writes the edited value of one custom field for the project, identified by the id in the
	''' row's lblid label and the client code from Session("gs_ol_client"), then rebinds.
	''' </summary>
	Private Sub GridCustomfield_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles GridCustomfield.ItemCommand
		Dim prjcustomfield As project_custom_field
		Dim lsprojid As Guid
		If e.CommandName = "Update" Then
			prjcustomfield = New project_custom_field
			lsprojid = Guid.Parse(Session("pid"))
			prjcustomfield.field_value = CType(e.Item.FindControl("txtfieldvalue"), TextBox).Text
			prjcustomfield.ol_client_id = CShort(Session("gs_ol_client").ToString)
			prjcustomfield.Update_project_custom_field(lsprojid, Guid.Parse(CType(e.Item.FindControl("lblid"), Label).Text))
			fp_FillCustomFieldGrid()
		End If
	End Sub

	Private Sub GridCustomfield_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles GridCustomfield.PageIndexChanged
		Try

			GridCustomfield.CurrentPageIndex = e.NewPageIndex
			fp_FillCustomFieldGrid()
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Binds the project's team members with their user names, ordered by sort_order; a null
	''' proposal flag is returned as 0.
	''' </summary>
	Protected Sub fp_bindGridTeam()


		Dim lsProjectID As String
		Dim lssql As String
		Dim dt As DataTable

		Try

			lsProjectID = Replace(Session("pid").ToString, "'", "''")

			lssql = "select a.project_member_id,a.user_id,b.clc_user_name,a.member_role,isnull(a.flag_use_for_proposal,0)as flag_use_for_proposal from project_member a"
			lssql &= " inner join user_table b "
			lssql &= "on a.[user_id]=b.user_id"
			lssql &= " where a.project_id= " & "'" & lsProjectID & "' ORDER BY  sort_order ;"

			dt = New DataTable
			dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), lssql)
			gridTeam.DataSource = dt
			gridTeam.DataBind()

		Catch ex As Exception
		End Try

	End Sub

	''' <summary>
	''' Binds the project's publications in descending project_publication_id order.
	''' </summary>
	Protected Sub fp_bindPublications()


		Dim lsProjectID As String
		Dim lssql As String
		Dim dt As DataTable

		Try

			lsProjectID = Replace(Session("pid").ToString, "'", "''")

			lssql = "SELECT project_publication_id,publication_name,publication_year,flag_use FROM project_publication"
			lssql &= " WHERE project_id= " & "'" & lsProjectID & "' ORDER BY project_publication_id desc;"

			dt = New DataTable
			dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), lssql)
			gridPublications.DataSource = dt
			gridPublications.DataBind()

		Catch ex As Exception
		End Try

	End Sub
End Class
