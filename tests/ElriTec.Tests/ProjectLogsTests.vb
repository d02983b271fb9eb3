' The project tabs of Projects II (ProjectLogs, the note/RFI/submittal/drawing popups, ProjectEvents,
' ProjectCheckLists) through their data classes, as the pages call them, on a new company file
' (CompanyDatabase) with the administrator's session open.
Public Class ProjectLogsTests
    Implements IClassFixture(Of CompanyDatabase)

    Private Const fc_Project As String = "0000a110-0000-0000-0000-000000000001"
    Private Const fc_Other As String = "0000a110-0000-0000-0000-000000000002"
    Private Const fc_Phase As String = "0000a110-0000-0000-0000-0000000000f1"
    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    Private Function fp_Scalar(ByVal pSql As String) As String
        Return gf_ExecuteQueryScalar(pSql, f_Db.Connection)
    End Function

    ' The session as ProjectDetailView leaves it for its tabs: the project in pid, pnum, pname.
    Private Sub fp_Session()
        f_Db.NewSession(CompanyDatabase.AdminID)
        If fp_Scalar("SELECT COUNT(*) FROM project WHERE project_id = '" & fc_Project & "';") = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, status, ol_client_id) VALUES " & _
                "('" & fc_Project & "', 'L-11', 'River Bridge', 'Active', 1), ('" & fc_Other & "', 'L-12', 'Mill Lofts', 'Active', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, flag_active, node_has_children, sort_order, ol_client_id) VALUES " & _
                "('" & fc_Phase & "', '" & fc_Project & "', 'Design', 1, 0, 1, 1);")
        End If
        Dim lo_Session = Web.HttpContext.Current.Session
        lo_Session("pid") = fc_Project
        lo_Session("pnum") = "L-11"
        lo_Session("pname") = "River Bridge"
    End Sub

    ' ProjectLogs' "add note": the note, its contact row and its project row.
    Private Function fp_AddNote(ByVal pType As String, ByVal pTypeId As String, ByVal pText As String) As Guid
        Dim lo_Note As New note
        lo_Note.note_id = Guid.NewGuid
        lo_Note.create_date = Now
        lo_Note.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Note.pref_note_type_id = New Guid(pTypeId)
        lo_Note.note_comment = pText
        lo_Note.ol_client_id = 1
        lo_Note.clc_project_id = New Guid(fc_Project)
        lo_Note.clc_project_number = "L-11"
        lo_Note.clc_project_name = "River Bridge"
        lo_Note.clc_note_type = pType
        lo_Note.Insert_note()
        Dim lo_Project As New note_project
        lo_Project.note_project_id = Guid.NewGuid
        lo_Project.note_id = lo_Note.note_id
        lo_Project.project_id = New Guid(fc_Project)
        lo_Project.ol_client_id = 1
        lo_Project.Insert_note_project()
        Return lo_Note.note_id
    End Function

    <Fact>
    Public Sub AddNotes_AreListedOnTheProject_AndDeleteRemovesOne()
        fp_Session()
        Dim lo_Call = fp_AddNote("Phone Call", "00000702-0000-0000-0000-000000000000", "Called about the pier footing")
        Dim lo_Meeting = fp_AddNote("Meeting", "00000703-0000-0000-0000-000000000000", "Site meeting")

        ' The logs tab's note list: notes joined to the project, with their type's description.
        Dim ls_List = "SELECT vlv.description FROM note n INNER JOIN note_project np ON n.note_id = np.note_id " & _
                      "LEFT OUTER JOIN value_lists_values vlv ON vlv.vl_values_id = n.pref_note_type_id " & _
                      "WHERE np.project_id = '" & fc_Project & "' AND n.note_id IN ('" & lo_Call.ToString & "', '" & lo_Meeting.ToString & "') ORDER BY vlv.description;"
        Dim ldt = gf_GetDataTable2(f_Db.Connection, ls_List)
        Assert.Equal({"Meeting", "Phone Call"}, ldt.AsEnumerable().Select(Function(r) r(0).ToString).ToArray())

        Call New note().Delete_note(lo_Call)
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM note WHERE note_id = '" & lo_Call.ToString & "';"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM note WHERE note_id = '" & lo_Meeting.ToString & "';"))
    End Sub

    <Fact>
    Public Sub Rfi_WithDueDate_IsAssignedToAnotherProject()
        fp_Session()
        Dim lo_Rfi As New rfi
        lo_Rfi.rfi_id = Guid.NewGuid
        lo_Rfi.description = "Rebar spacing at the abutment?"
        lo_Rfi.create_date = Now
        lo_Rfi.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Rfi.clc_due_date = #3/15/2027#
        lo_Rfi.ol_client_id = 1
        lo_Rfi.Insert_rfi()
        Dim lo_Link As New rfi_project
        lo_Link.rfi_project_id = Guid.NewGuid
        lo_Link.rfi_id = lo_Rfi.rfi_id
        lo_Link.project_id = New Guid(fc_Project)
        lo_Link.ol_client_id = 1
        lo_Link.Insert_rfi_project()

        ' ProjectList's "assign project" for an RFI: the link row found by the RFI's id.
        Dim lo_Move As New rfi_project
        lo_Move.project_id = New Guid(fc_Other)
        lo_Move.Update_rfi_project(lo_Rfi.rfi_id, lo_Rfi.rfi_id.ToString)

        Assert.Equal(fc_Other, fp_Scalar("SELECT project_id FROM rfi_project WHERE rfi_id = '" & lo_Rfi.rfi_id.ToString & "';"))
        Assert.Equal(#3/15/2027#, CDate(fp_Scalar("SELECT clc_due_date FROM rfi WHERE rfi_id = '" & lo_Rfi.rfi_id.ToString & "';")))
    End Sub

    <Fact>
    Public Sub SubmittalStatusHistory_DeleteKeepsTheSystemStatus()
        fp_Session()
        Dim lo_Sub As New submittal
        lo_Sub.submittal_id = Guid.NewGuid
        lo_Sub.submittal_nr = "S-001"
        lo_Sub.create_date = Now
        lo_Sub.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Sub.ol_client_id = 1
        lo_Sub.Insert_submittal()

        ' The first status is the system's; a status the user picks is not.
        Dim la_Ids(1) As Guid
        For li As Integer = 0 To 1
            Dim lo_Status As New submittal_status_history
            lo_Status.submittal_status_history_id = Guid.NewGuid
            lo_Status.submittal_id = lo_Sub.submittal_id
            lo_Status.user_id = New Guid(CompanyDatabase.AdminID)
            lo_Status.status_id = New Guid("00001701-0000-0000-0000-000000000000")
            lo_Status.status_date = Today
            lo_Status.is_system = If(li = 0, 1, 0)
            lo_Status.ol_client_id = 1
            lo_Status.Insert_submittal_status_history()
            la_Ids(li) = lo_Status.submittal_status_history_id
        Next

        For Each lo_Id In la_Ids
            Call New submittal_status_history().Delete_submittal_status_history_Byissystem(lo_Id)
        Next

        Assert.Equal(la_Ids(0).ToString, fp_Scalar("SELECT submittal_status_history_id FROM submittal_status_history WHERE submittal_id = '" & lo_Sub.submittal_id.ToString & "';"))
    End Sub

    <Fact>
    Public Sub AddDrawing_OnProject_AndUnlinkIt()
        fp_Session()
        Dim lo_Drawing As New Records.drawing
        lo_Drawing.drawing_id = Guid.NewGuid
        lo_Drawing.drawing_nr = "A-101"
        lo_Drawing.title = "Ground floor plan"
        lo_Drawing.latest_revision = "C"
        lo_Drawing.ol_client_id = 1
        lo_Drawing.create_date = Now
        lo_Drawing.date_issued = #1/20/2027#
        lo_Drawing.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Drawing.clc_project_number = "L-11"
        lo_Drawing.clc_project_name = "River Bridge"
        lo_Drawing.Insert_drawing()
        Dim lo_Link As New drawing_project
        lo_Link.drawing_project_id = Guid.NewGuid
        lo_Link.drawing_id = lo_Drawing.drawing_id
        lo_Link.project_id = New Guid(fc_Project)
        lo_Link.ol_client_id = 1
        lo_Link.Insert_drawing_project()

        Assert.Equal("Ground floor plan", fp_Scalar("SELECT D.title FROM drawing D INNER JOIN drawing_project DP ON D.drawing_id = DP.drawing_id WHERE DP.project_id = '" & fc_Project & "' AND D.drawing_nr = 'A-101';"))

        Call New drawing_project().Delete_drawing_project(lo_Link.drawing_project_id, "")
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM drawing_project WHERE drawing_id = '" & lo_Drawing.drawing_id.ToString & "';"))
    End Sub

    ' ProjectLogs' drawings grid "delete": the drawing and its project link row both go.
    <Fact>
    Public Sub DeleteDrawing_FromTheGrid_RemovesItsProjectLink()
        fp_Session()
        Dim lo_Drawing As New Records.drawing With {.drawing_id = Guid.NewGuid, .drawing_nr = "A-102", .title = "Roof plan", .ol_client_id = 1, .create_date = Now}
        lo_Drawing.Insert_drawing()
        Dim lo_Link As New drawing_project With {.drawing_project_id = Guid.NewGuid, .drawing_id = lo_Drawing.drawing_id, .project_id = New Guid(fc_Project), .ol_client_id = 1}
        lo_Link.Insert_drawing_project()
        Dim lo_Page = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectLogs))
        Dim lo_Item As New Web.UI.WebControls.DataGridItem(0, 0, Web.UI.WebControls.ListItemType.Item)
        lo_Item.Cells.Add(New Web.UI.WebControls.TableCell With {.Text = lo_Drawing.drawing_id.ToString})
        GetType(ProjectLogs).GetMethod("gridDrawing_DeleteCommand", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, _
            New Object() {Nothing, New Web.UI.WebControls.DataGridCommandEventArgs(lo_Item, Nothing, New Web.UI.WebControls.CommandEventArgs("Delete", Nothing))})

        Assert.Equal("0|0", fp_Scalar("SELECT CAST((SELECT COUNT(*) FROM drawing WHERE drawing_id = '" & lo_Drawing.drawing_id.ToString & "') AS VARCHAR(10)) + '|' + " & _
            "CAST((SELECT COUNT(*) FROM drawing_project WHERE drawing_id = '" & lo_Drawing.drawing_id.ToString & "') AS VARCHAR(10));"))
    End Sub

    <Fact>
    Public Sub ChecklistTasks_CompletedBudget_GivesThePhaseProgress()
        fp_Session()
        Dim ls_Type = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task_type (project_task_type_id, project_phase_id, description, ol_client_id) VALUES ('" & ls_Type & "', '" & fc_Phase & "', 'Drawings', 1);")
        ' Two main tasks as "add main task" makes them; the first is completed.
        For Each lo_Task In {New With {.Hours = 6.0, .Status = "Completed"}, New With {.Hours = 2.0, .Status = "Pending"}}
            Dim lo_ProjTask As New project_task
            lo_ProjTask.project_task_id = Guid.NewGuid
            lo_ProjTask.project_id = New Guid(fc_Project)
            lo_ProjTask.phase_id = New Guid(fc_Phase)
            lo_ProjTask.project_task_type_id = New Guid(ls_Type)
            lo_ProjTask.task = "Edit Description"
            lo_ProjTask.status = lo_Task.Status
            lo_ProjTask.budget_hours = lo_Task.Hours
            lo_ProjTask.ol_client_id = 1
            lo_ProjTask.Insert_project_task()
        Next

        project_phase.fp_CalcProgress(fc_Phase)

        Assert.Equal(0.75, CDbl(fp_Scalar("SELECT clc_tasks_percent FROM project_phase WHERE project_phase_id = '" & fc_Phase & "';")), 3)
    End Sub

    ' The task popup's "Delete task" on a sub task: Delete_project_task reports the task deleted
    ' (the popup then recalculates the phase), and its main task is left with no children.
    <Fact>
    Public Sub ChecklistSubTask_Delete_ReportsTheTaskDeleted()
        fp_Session()
        Dim lo_Main As New project_task, lo_Sub As New project_task
        For Each lo_Task In {lo_Main, lo_Sub}
            lo_Task.project_task_id = Guid.NewGuid
            lo_Task.project_id = New Guid(fc_Project)
            lo_Task.phase_id = New Guid(fc_Phase)
            lo_Task.task = "Edit Description"
            lo_Task.ol_client_id = 1
        Next
        lo_Main.node_has_children = 1
        lo_Sub.parent_id = lo_Main.project_task_id
        lo_Main.Insert_project_task()
        lo_Sub.Insert_project_task()

        Assert.True(New project_task().Delete_project_task(lo_Sub.project_task_id))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_task WHERE project_task_id = '" & lo_Sub.project_task_id.ToString & "';"))
        Assert.Equal("0", fp_Scalar("SELECT node_has_children FROM project_task WHERE project_task_id = '" & lo_Main.project_task_id.ToString & "';"))
    End Sub

    ' The checklist task popup's save recalculates the phase (fp_RecalcTasks): a main task gets its
    ' sub tasks' budget and keeps its own budget start date; its "Delete task" takes every level of
    ' sub task with it.
    <Fact>
    Public Sub ChecklistMainTask_RecalcKeepsItsStartDate_DeleteTakesEverySubTaskLevel()
        fp_Session()
        Dim lo_Main As New project_task, lo_Sub As New project_task, lo_SubSub As New project_task
        For Each lo_Task In {lo_Main, lo_Sub, lo_SubSub}
            lo_Task.project_task_id = Guid.NewGuid
            lo_Task.project_id = New Guid(fc_Project)
            lo_Task.phase_id = New Guid(fc_Phase)
            lo_Task.task = "Site Survey"
            lo_Task.ol_client_id = 1
        Next
        lo_Main.node_has_children = 1
        lo_Main.budget_start_date = #3/2/2026#
        lo_Sub.node_has_children = 1
        lo_Sub.parent_id = lo_Main.project_task_id
        lo_SubSub.parent_id = lo_Sub.project_task_id
        lo_SubSub.budget_hours = 6
        lo_Main.Insert_project_task()
        lo_Sub.Insert_project_task()
        lo_SubSub.Insert_project_task()

        project_task.fp_RecalcTasks(fc_Phase)

        Assert.Equal(6.0, CDbl(fp_Scalar("SELECT budget_hours FROM project_task WHERE project_task_id = '" & lo_Main.project_task_id.ToString & "';")))
        Assert.Equal(#3/2/2026#, CDate(fp_Scalar("SELECT budget_start_date FROM project_task WHERE project_task_id = '" & lo_Main.project_task_id.ToString & "';")))

        Assert.True(New project_task().Delete_project_task(lo_Main.project_task_id))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_task WHERE project_task_id IN ('" & lo_Sub.project_task_id.ToString & "', '" & lo_SubSub.project_task_id.ToString & "');"))
    End Sub

    <Fact>
    Public Sub ProjectToDo_IsSavedOnTheProject_AndDeleted()
        fp_Session()
        ' ProjectEvents' "add": a to-do on the project for the user.
        Dim lo_Event As New clsEvents
        With lo_Event
            .EventDate = #4/6/2027#
            .StartDate = #4/6/2027#
            .create_date = Now
            .EventHrs = 1
            .duration = 1
            .name = "Send the pier drawings"
            .Event_Title = .name
            .Event_Type_ID = New Guid("00000002-0000-0000-0000-000000000000")
            .EventType = "To-Do"
            .EventStartTime = "09:00 AM"
            .EventEndTime = TimeValue("10:00 AM")
            .created_by_id = New Guid(CompanyDatabase.AdminID)
            .userid = New Guid(CompanyDatabase.AdminID)
            .ProjectID = New Guid(fc_Project)
            .ProjectNumber = "L-11"
            .ProjectName = "River Bridge"
            .clc_eventstatus = "Pending"
            .EventAllDay = False
            .ol_client_id = 1
            .GUIDevent_id = Guid.NewGuid
            .SaveRecord("", "")
        End With
        Dim ls_Id = fp_Scalar("SELECT event_id FROM event WHERE GUIDevent_id = '" & lo_Event.GUIDevent_id.ToString & "';")
        Assert.Equal(fc_Project, fp_Scalar("SELECT project_id FROM event WHERE event_id = " & ls_Id & ";"))
        Assert.Equal("Pending", fp_Scalar("SELECT clc_eventstatus FROM event WHERE event_id = " & ls_Id & ";"))

        Call New clsEvents().DeleteEntry(ls_Id)
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM event WHERE event_id = " & ls_Id & ";"))
    End Sub

    ' Done on a drawing opened from its link (ProjectDrawingDetail.aspx?drawingID=): Page_Load keeps the query
    ' string's id as text in ViewState("DrawingID"), and Done writes the form over the drawing's row.
    <Fact>
    Public Sub EditDrawing_Done_SavesTheNewTitleRevisionAndComment()
        fp_Session()
        Dim lo_Drawing As New Records.drawing With {.drawing_id = Guid.NewGuid, .drawing_nr = "S-201", .title = "Pier section", .latest_revision = "A", _
                                                   .ol_client_id = 1, .create_date = Now, .date_issued = #2/1/2027#}
        lo_Drawing.Insert_drawing()

        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectDrawingDetail)), ProjectDrawingDetail)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each lo_Box In New Dictionary(Of String, String) From {{"txtCreatedDate", ""}, {"txtDateIssued", ""}, {"txtclcprojectnamefull", ""}, _
                {"txtDrawingNo", "S-201"}, {"txtDrawingTitle", "Pier section at grid 4"}, {"txtLatestRevision", "B"}, {"txtComments", "Revised for permit"}}
            GetType(ProjectDrawingDetail).GetProperty(lo_Box.Key, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.TextBox With {.Text = lo_Box.Value})
        Next
        GetType(ProjectDrawingDetail).GetProperty("ddlStatus", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.DropDownList)
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("DrawingID") = lo_Drawing.drawing_id.ToString
        GetType(ProjectDrawingDetail).GetMethod("fp_Update_Existing_Record", lo_Flags).Invoke(lo_Page, New Object() {""})

        Assert.Equal("Pier section at grid 4|B|Revised for permit", fp_Scalar("SELECT title + '|' + latest_revision + '|' + comments FROM drawing WHERE drawing_id = '" & lo_Drawing.drawing_id.ToString & "';"))
    End Sub

    ' An RFI's contact list (ProjectRFIDetail's fp_FillddlprojectContact): the project's active contacts that the RFI
    ' lacks, after the blank row. Its SQL writes ol_client_id = '1'AND, with no space after the quoted number.
    <Fact>
    Public Sub RfiContactList_ListsTheProjectsActiveContact()
        fp_Session()
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_contact (project_contact_id, project_id, contact_id, is_active, ol_client_id) VALUES " & _
            "('" & Guid.NewGuid.ToString & "', '" & fc_Project & "', '" & CompanyDatabase.AdminID & "', 1, 1);")
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectRFIDetail)), ProjectRFIDetail)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_List As New Web.UI.WebControls.DropDownList
        GetType(ProjectRFIDetail).GetProperty("ddlprojectContact", lo_Flags).SetValue(lo_Page, lo_List)
        Dim lo_State = CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)
        lo_State("Project_ID") = fc_Project
        lo_State("RFI_ID") = Guid.NewGuid.ToString
        GetType(ProjectRFIDetail).GetMethod("fp_FillddlprojectContact", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal({"", "Admin"}, lo_List.Items.Cast(Of Web.UI.WebControls.ListItem).Select(Function(i) i.Text).ToArray())
    End Sub

    ' ProjectRFIDetail's Done on an RFI opened from the project: the project's number, kept in the session by
    ' ProjectDetailView (pnum), goes to the RFI's number column, not the project's name (pname).
    <Fact>
    Public Sub RfiSave_FromTheProject_KeepsItsNumber()
        fp_Session()
        Dim lo_Rfi As New rfi
        lo_Rfi.rfi_id = Guid.NewGuid
        lo_Rfi.description = "Anchor bolts?"
        lo_Rfi.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Rfi.ol_client_id = 1
        lo_Rfi.Insert_rfi()

        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectRFIDetail)), ProjectRFIDetail)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each ls_Box In {"txtDueDate", "txtCreatedDate", "txtCreateTime", "txtclcprojectnamefull", "txtDateReturned", "txtDateReceived", "txtDescription"}
            GetType(ProjectRFIDetail).GetProperty(ls_Box, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.TextBox With {.Text = If(ls_Box = "txtDescription", "Anchor bolts at grid 2?", "")})
        Next
        Dim lo_State = CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)
        lo_State("Project_ID") = fc_Project
        lo_State("RFI_ID") = lo_Rfi.rfi_id.ToString
        GetType(ProjectRFIDetail).GetMethod("fp_Update_Existing_Record", lo_Flags).Invoke(lo_Page, New Object() {""})

        Assert.Equal("L-11|Anchor bolts at grid 2?", fp_Scalar("SELECT clc_project_number + '|' + description FROM rfi WHERE rfi_id = '" & lo_Rfi.rfi_id.ToString & "';"))
    End Sub

    ' Project General's "Add milestone" with a typed name: the milestone event carries the project's number and name,
    ' which the Event List report and the calendar read from the event row.
    <Fact>
    Public Sub AddMilestone_EventCarriesTheProjectNumberAndName()
        fp_Session()
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectGeneral)), ProjectGeneral)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each lo_Field In New Dictionary(Of String, String) From {{"hdntxtMilestoneName", "Topping out"}, {"hdnddlMilestoneName", ""}, {"hdnMilestoneId", ""}}
            GetType(ProjectGeneral).GetProperty(lo_Field.Key, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.HiddenField With {.Value = lo_Field.Value})
        Next
        GetType(ProjectGeneral).GetMethod("btnAddMilestones_Click", lo_Flags).Invoke(lo_Page, New Object() {Nothing, EventArgs.Empty})

        Assert.Equal("L-11|River Bridge", fp_Scalar("SELECT clc_project_number + '|' + clc_project_name FROM event WHERE name = 'Topping out' AND project_id = '" & fc_Project & "';"))
    End Sub

    ' A new RFI (ProjectRFIDetail's fp_Create_New_Record) in a company whose calendar has passed event 32767: the RFI
    ' cannot take its event's id, and the popup reports the failure instead of going on with the RFI the session
    ' created before (Recall), whose form Done would then overwrite.
    <Fact>
    Public Sub NewRfi_ThatCannotBeCreated_IsReported()
        fp_Session()
        Dim lo_Session = Web.HttpContext.Current.Session
        lo_Session("RFISec") = Security.gf_getSecurity(Security.SecModules.RFIs)
        lo_Session("Recall") = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "SET IDENTITY_INSERT event ON; INSERT INTO event (event_id, name, ol_client_id) VALUES (40000, 'An old calendar entry', 1); SET IDENTITY_INSERT event OFF;")
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectRFIDetail)), ProjectRFIDetail)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each ls_Box In {"txtDueDate", "txtCreatedDate", "txtCreateTime", "txtclcprojectnamefull"}
            GetType(ProjectRFIDetail).GetProperty(ls_Box, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.TextBox With {.Text = If(ls_Box = "txtCreateTime", "09:30 AM", If(ls_Box.EndsWith("Date"), CStr(Today), ""))})
        Next
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("Project_ID") = fc_Project

        Assert.Throws(Of OverflowException)(Sub() GetType(ProjectRFIDetail).GetMethod("fp_Create_New_Record", lo_Flags).Invoke(lo_Page, Nothing))
    End Sub

    ' "Due (to-do)" on an RFI whose due date the user has cleared: the to-do cannot be made, and the popup says so.
    <Fact>
    Public Sub RfiDueToDo_WithoutADueDate_TellsTheUser()
        fp_Session()
        Dim lo_Rfi As New rfi With {.rfi_id = Guid.NewGuid, .description = "Grout mix?", .created_by_id = New Guid(CompanyDatabase.AdminID), .ol_client_id = 1}
        lo_Rfi.Insert_rfi()
        gf_ExecuteQuery(f_Db.Connection, "SET IDENTITY_INSERT event ON; INSERT INTO event (event_id, name, event_type, rfi_id, ol_client_id) VALUES (30000, 'RFI:', 'RFI', '" & lo_Rfi.rfi_id.ToString & "', 1); SET IDENTITY_INSERT event OFF;")
        Dim lo_Page As New ProjectRFIDetail
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current)
        CompanyDatabase.AddScriptManager(lo_Page)
        For Each ls_Box In {"txtDueDate", "txtCreatedDate", "txtCreateTime"}
            GetType(ProjectRFIDetail).GetProperty(ls_Box, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.TextBox With {.Text = If(ls_Box = "txtCreatedDate", CStr(Today), "")})
        Next
        Dim lo_State = CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)
        lo_State("Project_ID") = fc_Project
        lo_State("RFI_ID") = lo_Rfi.rfi_id.ToString
        GetType(ProjectRFIDetail).GetMethod("fp_CreateRFIForDueDate", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.True(lo_Page.ClientScript.IsStartupScriptRegistered(GetType(ProjectRFIDetail), "DueError"))
    End Sub

    ' The checklist's Save (ProjectCheckListsFilters' fp_UpdateGridVals) with a start date typed with a short year
    ' (1/5/202), which the database refuses: the user is told the tasks were not saved.
    <Fact>
    Public Sub ChecklistSave_WithAStartDateTheDatabaseRefuses_TellsTheUser()
        fp_Session()
        Dim lo_Task As New project_task With {.project_task_id = Guid.NewGuid, .project_id = New Guid(fc_Project), .phase_id = New Guid(fc_Phase), .task = "Edit Description", .ol_client_id = 1}
        lo_Task.Insert_project_task()
        Dim lo_Grid As New Web.UI.WebControls.GridView With {.ID = "gridCheckListBottom", .AutoGenerateColumns = False}
        lo_Grid.Columns.Add(New Web.UI.WebControls.TemplateField With {.ItemTemplate = New Web.UI.CompiledTemplateBuilder(Sub(c)
            c.Controls.Add(New Web.UI.WebControls.TextBox With {.ID = "txtStartDate", .Text = "1/5/202"})
            c.Controls.Add(New Web.UI.WebControls.TextBox With {.ID = "txtBudHours", .Text = "6"})
            c.Controls.Add(New Web.UI.WebControls.HiddenField With {.ID = "hdnStatus"})
            c.Controls.Add(New Web.UI.WebControls.HiddenField With {.ID = "hdnExpanded", .Value = "0"})
            c.Controls.Add(New Web.UI.WebControls.HiddenField With {.ID = "hdntaskid", .Value = lo_Task.project_task_id.ToString})
        End Sub)})
        lo_Grid.DataSource = {lo_Task}
        lo_Grid.DataBind()
        Dim lo_Page As New ProjectCheckListsFilters
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(ProjectCheckListsFilters).GetProperty("hdnPhaseId", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.HiddenField With {.Value = fc_Phase})
        GetType(ProjectCheckListsFilters).GetMethod("fp_UpdateGridVals", lo_Flags).Invoke(lo_Page, {lo_Grid})

        Assert.True(lo_Page.ClientScript.IsStartupScriptRegistered(GetType(ProjectCheckListsFilters), "saveerror"))
    End Sub

End Class
