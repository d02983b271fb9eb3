' Manages a project page's award, function code, profile code, publication and milestone sections
' through DataGrid and button events. Grid insert, update and delete handlers fill a small entity
' object, call its insert, update or delete method, and then rebind the same grid through its bind
' method so the page shows the change. The project comes from Session("pid") throughout, and SQL
' is built as strings that run through gf_GetDataTable2 or gf_ExecuteQueryScalar on the connection
' kept in session under "cnGlobal". Footer ItemDataBound stores the footer text box's client id in
' ViewState, and Page_PreRender reads it back to wire the Add buttons' focus scripts. Adding
' milestones saves an event, reads its event_id back by a freshly made GUID, attaches attendees,
' and refills the milestone dropdown so added milestones drop out.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class ProjectGeneral
    Inherits System.Web.UI.Page

    'Awards DataGrid
    Protected Sub fp_bindAwards()
        Dim dt As DataTable
        Dim sSql As String
        Dim projectId As String

        Try
            ' A missing pid session value makes ToString throw, and the catch then leaves the
            ' award grid unbound for this request.
            projectId = Session("pid").ToString
            sSql = "SELECT project_award_id,name,award_year,flag_use FROM project_award"
            sSql = sSql & " WHERE project_id= "
            ' Single quotes in the id are doubled so the value stays inside its quoted SQL
            ' literal; rows come back ordered by project_award_id descending.
            sSql = sSql & "'" & Replace(projectId, "'", "''") & "' ORDER BY project_award_id desc;"

            dt = New DataTable
            ' The empty DataTable made just above is replaced by the result of gf_GetDataTable2,
            ' run on the SqlConnection kept in session under cnGlobal.
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSql)

            gridAward.DataSource = dt
            gridAward.DataBind()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridInfoprjcontacts_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridInfoprjcontacts.PageIndexChanged
        Try
            ' The new page index must be set before rebinding, because the bind reads
            ' CurrentPageIndex to choose which rows to show; the contact grid rebinds through
            ' fb_bindGridContact.
            gridInfoprjcontacts.CurrentPageIndex = e.NewPageIndex
            fb_bindGridContact()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub gridFunctionCodes_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridFunctionCodes.DeleteCommand
        Try
            Dim functionCodeId As Guid
            Dim projectFunctionCodes As New project_function_codes

            ' Cell 0 of the row holds the link row's id as text; if it is not in GUID form,
            ' Guid.Parse throws and the row is neither deleted nor rebound.
            functionCodeId = Guid.Parse(e.Item.Cells(0).Text)

            projectFunctionCodes.Delete_project_function_codes(functionCodeId)

            ' Rebinding after the delete is what removes the row from the displayed grid.
            fp_bindGridFunctionCode()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridFunctionCodes_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridFunctionCodes.ItemCommand
        Try
            Dim projFunctionCodes As New project_function_codes
            Dim projectGuid As Guid
            ' Only the footer's Insert command is handled here; any other command name raised by
            ' the grid passes through with no effect.
            If e.CommandName = "Insert" Then
                ' The hidden field carries the function code id picked through the autocomplete;
                ' an empty value means nothing was picked, so the insert and the rebind are both
                ' skipped.
                If CType(e.Item.FindControl("HiddenFooterDescription"), HiddenField).Value = "" Then
                    Exit Sub
                Else
                    ' The session project id must parse as a GUID, or the insert is abandoned.
                    projectGuid = Guid.Parse(Session("pid"))
                    projFunctionCodes.project_id = projectGuid
                    ' A new GUID becomes the link row's own key, apart from the project id and the
                    ' function code id it joins.
                    projFunctionCodes.project_function_code_id = Guid.NewGuid()
                    projFunctionCodes.ol_client_id = 1
                    ' The picked function code id is read again from the same hidden field and
                    ' parsed as a GUID.
                    projFunctionCodes.function_code_id = Guid.Parse(CType(e.Item.FindControl("HiddenFooterDescription"), HiddenField).Value)
                    projFunctionCodes.Insert_project_function_codes()

                    fp_bindGridFunctionCode()
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridFunctionCodes_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridFunctionCodes.ItemDataBound

        Try
            ' Item, AlternatingItem and SelectedItem rows all get the same autocomplete wiring on
            ' their txtDescription box; header, footer and any other item types are skipped by
            ' this branch.
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Or _
               e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Or _
               e.Item.ItemType = System.Web.UI.WebControls.ListItemType.SelectedItem Then

                'Call the GetItems JavaScript function for autocompleting
                With CType(e.Item.FindControl("txtDescription"), System.Web.UI.WebControls.TextBox)
                    ' On each key press the script first clears the box when its text contains
                    ' '[', then calls GetItems with the lookup name Project_Function_Code.
                    .Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                                   "Project_Function_Code" & "',false)")
                    ' autocomplete=off stops the browser's own suggestion list from appearing over
                    ' the GetItems results.
                    .Attributes.Add("autocomplete", "off")
                    'Call the GetItems JavaScript function on focus
                    .Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                               "Project_Function_Code" & "',false)")
                End With
            End If

            ' The footer is the insert row, so its txtFooterDescription box gets the same
            ' handlers, and its ClientID is kept under SetFunctionGridFocus; since ItemDataBound
            ' runs during DataBind, before PreRender, a bind in the same request refreshes that id
            ' before the focus scripts are written.
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Footer Then

                'Call the GetItems JavaScript function for autocompleting
                With CType(e.Item.FindControl("txtFooterDescription"), System.Web.UI.WebControls.TextBox)
                    .Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                                   "Project_Function_Code" & "',false)")
                    .Attributes.Add("autocomplete", "off")
                    'Call the GetItems JavaScript function on focus
                    .Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                               "Project_Function_Code" & "',false)")
                End With

                'Sets Grid Focus for Add button
                ViewState("SetFunctionGridFocus") = DirectCast(e.Item.Cells(1).FindControl("txtFooterDescription"), TextBox).ClientID
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridFunctionCodes_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridFunctionCodes.PageIndexChanged
        Try
            ' Same paging rule as the contact grid: set CurrentPageIndex first, then rebind the
            ' function code grid.
            gridFunctionCodes.CurrentPageIndex = e.NewPageIndex
            fp_bindGridFunctionCode()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub gridFunctionCodes_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridFunctionCodes.UpdateCommand
        Try
            Dim functionCodeId As Guid
            Dim projectFunctionCodes As New project_function_codes

            ' Cell 0 picks the link row to update; the only field set is function_code_id, taken
            ' from the edited row's HiddenDescription field.
            functionCodeId = Guid.Parse(e.Item.Cells(0).Text)

            projectFunctionCodes.function_code_id = Guid.Parse(CType(e.Item.FindControl("HiddenDescription"), HiddenField).Value)
            projectFunctionCodes.Update_project_function_codes(functionCodeId)
            ' The rebind shows the new description on the row after the update.
            fp_bindGridFunctionCode()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' PreRender runs after the postback event handlers, so the formatting and scripts below
        ' apply to whatever those handlers rebound.
        Try
            'Format Label & textbox boxes on Acounting Grid to Currency
            AOCulture.gf_ApplyFormat(AOCulture.Format.Currency_NoDecimals, lblBBilledToDate, lblBCostToDate, lblBTotalBilled, _
                           lblATotBudHours, lblATotOverBudHours, lblATotTotalHours, _
                           txtTotalCostToDate, txtNetBillPlusMarkup, txtTotalAccuredProfit)
            AOCulture.gf_ApplyFormat(AOCulture.Format.Numeric_NoDecimals, txtComplete, txtDateStarted)
            AOCulture.gf_ApplyFormat(AOCulture.Format.Currency_NoDecimals, txtConstrCost)

            'FOCUS SCRIPTs
            btnAddFunctionCodes.Attributes.Add("onclick", _
                                                "javascript: document.getElementById('" & ViewState("SetFunctionGridFocus") & "').focus(); return false;")
            ' Each Add button and link gets a script that focuses the footer text box whose client
            ' id the footer ItemDataBound stored in ViewState, and return false keeps the click
            ' from posting the page back; function code and profile code controls read separate
            ' keys.
            linkbtnAddFunctioncodes.Attributes.Add("onclick", _
                                                "javascript: document.getElementById('" & ViewState("SetFunctionGridFocus") & "').focus(); return false;")
            btnAddProfileCodes.Attributes.Add("onclick", _
                                               "javascript: document.getElementById('" & ViewState("SetProfileGridFocus") & "').focus(); return false;")
            lnkAddProfileCodes.Attributes.Add("onclick", _
                               "javascript: document.getElementById('" & ViewState("SetProfileGridFocus") & "').focus(); return false;")

        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridProfileCodes_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridProfileCodes.DeleteCommand
        Try
            Dim profileCodeId As Guid
            Dim projectProfileCodes As New project_profile_code

            ' Same pattern as the function code delete: the id in cell 0 is parsed, deleted
            ' through project_profile_code, and the profile grid is rebound.
            profileCodeId = Guid.Parse(e.Item.Cells(0).Text)

            projectProfileCodes.Delete_project_profile_code(profileCodeId)

            fp_bindGridProfileCode()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridProfileCodes_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridProfileCodes.ItemCommand
        Try
            Dim projProfileCodes As New project_profile_code
            Dim projectGuid As Guid
            If e.CommandName = "Insert" Then
                ' An empty footer hidden field skips the insert; otherwise a new link row with its
                ' own new GUID ties the session project to the picked profile code.
                If CType(e.Item.FindControl("HiddenFooterDescription"), HiddenField).Value = "" Then
                    Exit Sub
                Else
                    projectGuid = Guid.Parse(Session("pid"))
                    projProfileCodes.project_id = projectGuid
                    projProfileCodes.project_profile_code_id = Guid.NewGuid()
                    projProfileCodes.ol_client_id = 1
                    projProfileCodes.profile_code_id = Guid.Parse(CType(e.Item.FindControl("HiddenFooterDescription"), HiddenField).Value)
                    projProfileCodes.Insert_project_profile_code()

                    fp_bindGridProfileCode()
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridProfileCodes_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridProfileCodes.ItemDataBound
        Try
            ' Rows that are neither header nor footer get the Project_Profile_Code lookup on their
            ' description box, with the same '[' clearing as the function code grid.
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Or _
                e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Or _
                e.Item.ItemType = System.Web.UI.WebControls.ListItemType.SelectedItem Then

                'Call the GetItems JavaScript function for autocompleting
                With CType(e.Item.FindControl("txtDescription"), System.Web.UI.WebControls.TextBox)
                    .Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                                   "Project_Profile_Code" & "',false)")
                    .Attributes.Add("autocomplete", "off")
                    'Call the GetItems JavaScript function on focus
                    .Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                               "Project_Profile_Code" & "',false)")
                End With
            End If

            ' The footer box gets the same handlers, and its ClientID is stored under
            ' SetProfileGridFocus for the profile Add controls wired in Page_PreRender.
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Footer Then

                'Call the GetItems JavaScript function for autocompleting
                With CType(e.Item.FindControl("txtFooterDescription"), System.Web.UI.WebControls.TextBox)
                    .Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                                   "Project_Profile_Code" & "',false)")
                    .Attributes.Add("autocomplete", "off")
                    'Call the GetItems JavaScript function on focus
                    .Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'" & _
                               "Project_Profile_Code" & "',false)")
                End With

                'Sets Grid Focus for Add button
                ViewState("SetProfileGridFocus") = DirectCast(e.Item.Cells(1).FindControl("txtFooterDescription"), TextBox).ClientID
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridProfileCodes_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridProfileCodes.UpdateCommand
        Try
            Dim profileCodeId As Guid
            Dim projectProfileCodes As New project_profile_code

            ' Cell 0 picks the link row, and only profile_code_id, from HiddenDescription, is set
            ' before the update and rebind.
            profileCodeId = Guid.Parse(e.Item.Cells(0).Text)

            projectProfileCodes.profile_code_id = Guid.Parse(CType(e.Item.FindControl("HiddenDescription"), HiddenField).Value)
            projectProfileCodes.Update_project_profile_code(profileCodeId)
            fp_bindGridProfileCode()

        Catch ex As Exception

        End Try
    End Sub

    'Add All Milestones
    Protected Sub btnAddAllMilestone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddAllMilestone.Click
        ' Turns every milestone still listed in the dropdown into a saved Pending event for the
        ' session project, with the current user attached as attendee.
        Dim dt As DataTable
        Dim objEventsAttendee As clsEvent_Attendees
        Dim objEvents As clsEvents
        Dim pNameFull, pId As String
        Dim sSqlPrefMileStone As String

        Try
            pId = Session("pid").ToString
            pNameFull = Session("pnum").ToString & ": " & Session("pname").ToString
            objEvents = New clsEvents
            objEventsAttendee = New clsEvent_Attendees
            dt = New DataTable

            ' One event is saved for each dropdown entry; the list holds only milestones not yet
            ' on the project, as filled by fp_fillDropDownPrefMilestones.
            For i As Integer = 0 To ddlMilestones.Items.Count - 1
                ' The entry is looked up again with add_flag<>0; when no row comes back, Rows(0)
                ' below throws and the catch ends the loop, leaving events saved in earlier passes
                ' and skipping the rebind.
                sSqlPrefMileStone = "SELECT pref_milestone_id,description from pref_milestones where add_flag<>0 AND pref_milestone_id='" & Replace(ddlMilestones.Items(i).Value, "'", "''") & "';"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSqlPrefMileStone)
                ' A single clsEvents instance is reused across passes, and each pass assigns these
                ' fields again before saving.
                objEvents.ol_client_id = 1
                objEvents.create_date = DateTime.Now
                objEvents.ProjectID = Guid.Parse(pId)
                objEvents.clc_eventstatus = "Pending"
                objEvents.name = dt.Rows(0)("description").ToString
                objEvents.Event_Title = dt.Rows(0)("description").ToString
                objEvents.pref_milestone_id = Guid.Parse(dt.Rows(0)("pref_milestone_id").ToString)
                objEvents.created_by_id = Guid.Parse(Session("gs_user_id"))
                ' This fixed event type id is the same one fp_fillDropDownPrefMilestones filters
                ' on when it excludes milestones already on the project.
                objEvents.Event_Type_ID = Guid.Parse("00000001-0000-0000-0000-000000000000")
                objEvents.EventType = "Milestone"
                objEvents.clc_project_name_full = pNameFull
                objEvents.ProjectName = Session("pname").ToString
                objEvents.ProjectNumber = Session("pnum").ToString
                objEvents.clc_eventstatus = "Pending"
                objEvents.sort_order = 0
                objEvents.EventAllDay = False
                ' A new GUIDevent_id on each pass is the key used just below to read back the
                ' event_id of the row SaveRecord wrote.
                objEvents.GUIDevent_id = System.Guid.NewGuid()
                objEvents.SaveRecord("", "")

                'Assign the current user as attendee
                sSqlPrefMileStone = ""
                sSqlPrefMileStone = "select event_id from event where GUIDevent_id = '" & objEvents.GUIDevent_id.ToString & "';"

                ' The event_id read by GUID ties the attendee record to the event saved in this
                ' pass.
                objEventsAttendee.Event_id_Attendee = gf_ExecuteQueryScalar(sSqlPrefMileStone, HttpContext.Current.Session("cnGlobal"))

                ' The session user id serves as both contact id and user id, and the attendee's
                ' name is read from user_table by that same id.
                objEventsAttendee.contact_id_Attendee = Session("gs_user_id")
                objEventsAttendee.user_id_Attendee = Session("gs_user_id")

                sSqlPrefMileStone = ""
                sSqlPrefMileStone = "SELECT clc_user_name FROM user_table where user_id='" & Session("gs_user_id") & "';"
                objEventsAttendee.clc_user_name_Attendee = gf_ExecuteQueryScalar(sSqlPrefMileStone, HttpContext.Current.Session("cnGlobal"))
                objEventsAttendee.ol_client_id_Attendee = 1
                ' Called with an empty string, whereas the single milestone add passes "Team" for
                ' the current user.
                objEventsAttendee.Insert_AssignProjectContactstoAsAttendee("")

                dt.Rows.Clear()
            Next

            ' After the loop the milestone grid is rebound and the dropdown refilled, so its NOT
            ' IN filter drops the milestones just added.
            fb_bindGridMilestone()

            'REMOVE ADDED MILESTONES TO THE COMBOBOX
            fp_fillDropDownPrefMilestones()
        Catch ex As Exception

        End Try
    End Sub

    'This function will fill dropdown list with pref milestone descriptions of the project type not yet added to the project
    Protected Sub fp_fillDropDownPrefMilestones()
        Dim pId, projType, sSqlPrefMileStone As String

        Try
            pId = Session("pid").ToString.Trim
            projType = ""
            ' project_type_display is read for the session project and passed through
            ' Project.gfgetProjectType; the result is compared with
            ' pref_milestones.pref_project_types_id.
            sSqlPrefMileStone = "SELECT project_type_display FROM project WHERE project_id='" & Replace(CStr(Session("pid")), "'", "''") & "';"
            projType = gf_ExecuteQueryScalar(sSqlPrefMileStone, HttpContext.Current.Session("cnGlobal"))
            projType = Project.gfgetProjectType(projType)
            sSqlPrefMileStone = ""
            ' Offered milestones match the project type, have a non-zero add_flag, and are not
            ' already the pref_milestone_id of one of this project's events with the fixed event
            ' type id; IS NOT NULL matters because a single null in a NOT IN list makes the test
            ' match no rows at all.
            sSqlPrefMileStone = "SELECT description, pref_milestone_id FROM pref_milestones WHERE pref_project_types_id = '" & Replace(projType, "'", "''") & "' AND add_flag <> 0 " _
                            & "AND pref_milestone_id NOT IN (SELECT pref_milestone_id FROM event WHERE event_type_id = '00000001-0000-0000-0000-000000000000' " _
                            & " AND project_id = '" & Replace(pId, "'", "''") & "' AND pref_milestone_id IS NOT NULL) " _
                            & "ORDER BY description ASC "

            ' The text shows the description and the value carries pref_milestone_id, which both
            ' add handlers parse as a GUID.
            With ddlMilestones
                .DataTextField = "description"
                .DataValueField = "pref_milestone_id"
                .DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSqlPrefMileStone)
                .DataBind()
            End With
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub btnAddMilestones_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddMilestones.Click
        Dim dt As DataTable
        Dim eventId As Integer
        Dim objEventsAttendee As clsEvent_Attendees
        Dim objEvents As clsEvents
        Dim pNameFull, pId As String
        Dim sSqlPrefMileStone As String

        Try
            pId = Session("pid").ToString
            pNameFull = Session("pnum").ToString & ": " & Session("pname").ToString
            objEvents = New clsEvents
            objEvents.ol_client_id = 1
            objEvents.create_date = DateTime.Now
            objEvents.ProjectID = Guid.Parse(pId)
            objEvents.clc_eventstatus = "Pending"

            ' An empty hdntxtMilestoneName means a dropdown milestone was chosen, so its name and
            ' pref_milestone_id are used; otherwise the typed name is used and pref_milestone_id
            ' is not assigned on this path.
            If hdntxtMilestoneName.Value = "" Then
                objEvents.name = hdnddlMilestoneName.Value.Trim
                objEvents.Event_Title = hdnddlMilestoneName.Value.Trim
                objEvents.pref_milestone_id = Guid.Parse(hdnMilestoneId.Value)
            Else
                objEvents.name = hdntxtMilestoneName.Value.Trim
                objEvents.Event_Title = hdntxtMilestoneName.Value.Trim
            End If
            objEvents.created_by_id = Guid.Parse(Session("gs_user_id"))
            objEvents.Event_Type_ID = Guid.Parse("00000001-0000-0000-0000-000000000000")
            objEvents.EventType = "Milestone"
            objEvents.clc_project_name_full = pNameFull
            objEvents.ProjectName = Session("pname").ToString
            objEvents.ProjectNumber = Session("pnum").ToString
            objEvents.clc_eventstatus = "Pending"
            objEvents.sort_order = 0
            objEvents.EventAllDay = False
            objEvents.GUIDevent_id = System.Guid.NewGuid()
            ' SaveRecord must run before the lookup below, since the event_id is read from the
            ' event table by the GUID set just above.
            objEvents.SaveRecord("", "")

            'Assign the current user as attendee - Team
            objEventsAttendee = New clsEvent_Attendees
            sSqlPrefMileStone = ""
            sSqlPrefMileStone = "select event_id from event where GUIDevent_id = '" & objEvents.GUIDevent_id.ToString & "';"

            objEventsAttendee.Event_id_Attendee = gf_ExecuteQueryScalar(sSqlPrefMileStone, HttpContext.Current.Session("cnGlobal"))

            ' eventId keeps the saved event's id because objEventsAttendee is replaced by a new
            ' instance for each contact below.
            eventId = objEventsAttendee.Event_id_Attendee
            objEventsAttendee.user_id_Attendee = Session("gs_user_id")
            ' Unlike the bulk add, the user's name comes from Session("UserName"), no contact_id
            ' is set, and the call passes "Team".
            objEventsAttendee.clc_user_name_Attendee = System.Web.HttpContext.Current.Session("UserName")
            objEventsAttendee.ol_client_id_Attendee = 1
            objEventsAttendee.Insert_AssignProjectContactstoAsAttendee("Team")

            'Assign Project Contacts to the As Attendee - Project
            sSqlPrefMileStone = ""
            ' Every contact linked to the session project through project_contact is fetched with
            ' its name.
            sSqlPrefMileStone = "SELECT C.contact_id,contact_name FROM project_contact pc INNER JOIN Contact C ON C.Contact_ID=pc.Contact_ID where project_id='" & pId & "';"
            dt = New DataTable
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSqlPrefMileStone)

            ' With no project contacts, only the current user is attached as a Team attendee. Each
            ' project contact is attached as a contact attendee.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    objEventsAttendee = New clsEvent_Attendees
                    objEventsAttendee.Event_id_Attendee = eventId
                    objEventsAttendee.ol_client_id_Attendee = 1
                    objEventsAttendee.clc_user_name_Attendee = dr("contact_name").ToString
                    objEventsAttendee.contact_id_Attendee = dr("contact_id").ToString
                    ' Each contact attendee carries the contact's name and id with an empty string
                    ' argument, all tied to the same eventId.
                    objEventsAttendee.Insert_AssignProjectContactstoAsAttendee("")
                Next
            End If

            ' Rebinding the grid and refilling the dropdown shows the new milestone and drops a
            ' chosen dropdown entry from the list.
            fb_bindGridMilestone()

            'REMOVE ADDED MILESTONES TO THE COMBOBOX
            fp_fillDropDownPrefMilestones()
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub imgbtnSaveData_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgbtnSaveData.Click
        ' Saving is handed entirely to fp_SaveProjectData, with no Try block around the call here.
        fp_SaveProjectData()
    End Sub

    Private Sub gridPublications_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridPublications.DeleteCommand
        Try
            Dim ProjectPublicationId As Guid
            Dim projectPublication As project_publication

            ' Cell 0 holds the publication id; after the delete the publication grid is rebound to
            ' drop the row.
            ProjectPublicationId = Guid.Parse(e.Item.Cells(0).Text)
            projectPublication = New project_publication

            projectPublication.Delete_project_publication(ProjectPublicationId)

            fp_bindPublications()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridAward_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAward.DeleteCommand
        Try
            Dim projectAwardId As Guid
            Dim projectAward As project_award

            ' Cell 0 holds the award id; after the delete fp_bindAwards reloads the awards for the
            ' session project.
            projectAwardId = Guid.Parse(e.Item.Cells(0).Text)
            projectAward = New project_award

            projectAward.Delete_project_award(projectAwardId)

            fp_bindAwards()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridPublications_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridPublications.ItemCommand
        Try
            ' Only the Update command is handled; the year goes through CShort, so non-numeric
            ' text or a value outside -32768 to 32767 throws and the row is left unchanged.
            If e.CommandName = "Update" Then
                Dim projPublication As New project_publication

                projPublication.project_publication_id = Guid.Parse(e.Item.Cells(0).Text)
                projPublication.publication_name = CType(e.Item.FindControl("txtPublicationName"), TextBox).Text
                projPublication.publication_year = CShort(CType(e.Item.FindControl("txtPublicationYear"), TextBox).Text)
                projPublication.sort_order = 0
                ' The checkbox maps to flag_use as a number: checked gives 1, unchecked gives 0.
                If CType(e.Item.FindControl("chkFlagUse"), CheckBox).Checked = True Then
                    projPublication.flag_use = 1
                Else
                    projPublication.flag_use = 0
                End If

                projPublication.Update_project_publication(Guid.Parse(e.Item.Cells(0).Text))
                fp_bindPublications()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridAward_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAward.ItemCommand
        Try
            If e.CommandName = "Update" Then
                Dim projAward As New project_award

                ' The same fields as a publication are read from the edited row, but the award id
                ' goes only to Update_project_award as its argument.
                projAward.name = CType(e.Item.FindControl("txtAwardName"), TextBox).Text
                projAward.award_year = CShort(CType(e.Item.FindControl("txtAwardYear"), TextBox).Text)
                projAward.sort_order = 0
                ' Checked gives flag_use 1 and unchecked gives 0, as in the publication update.
                If CType(e.Item.FindControl("chkFlagUse"), CheckBox).Checked = True Then
                    projAward.flag_use = 1
                Else
                    projAward.flag_use = 0
                End If

                projAward.Update_project_award(Guid.Parse(e.Item.Cells(0).Text))
                fp_bindAwards()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub gridPublications_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridPublications.ItemDataBound
        If Not (e.Item.ItemType = ListItemType.Footer Or _
                e.Item.ItemType = ListItemType.Header) Then

            ' Each row that is neither header nor footer gets an onclick calling
            ' _Open_Popup_Window with ProjectPublicationDetailView.aspx, the row's id from cell 0,
            ' and the numbers 1080 and 600.
            Dim ProjPubId As String = e.Item.Cells(0).Text
            CType(e.Item.FindControl("lnkEdit"), ImageButton).Attributes.Add("onclick", "_Open_Popup_Window('ProjectPublicationDetailView.aspx', '" & ProjPubId & "', 1080, 600)")
        End If
    End Sub

    Private Sub gridAward_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridAward.ItemDataBound
        If Not (e.Item.ItemType = ListItemType.Footer Or _
                e.Item.ItemType = ListItemType.Header) Then

            ' Award rows get the same popup wiring, pointed at ProjectAwardDetailView.aspx with
            ' the award id from cell 0.
            Dim ProjAwardId As String = e.Item.Cells(0).Text
            CType(e.Item.FindControl("lnkEdit"), ImageButton).Attributes.Add("onclick", "_Open_Popup_Window('ProjectAwardDetailView.aspx', '" & ProjAwardId & "', 1080, 600)")
        End If
    End Sub

    Private Sub refresh()
        ' radioAccured picks accrued or cash calculations, and Session("radioAccured") records 1
        ' or 0 to match that choice.
        If radioAccured.Checked = True Then
            fp_AccruedCalculations()
            Session("radioAccured") = 1
        Else
            fp_CashCalculations()
            Session("radioAccured") = 0
        End If
    End Sub

End Class
