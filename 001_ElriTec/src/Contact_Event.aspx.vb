Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Contact_Event
    Inherits Page

    Dim ls_sql As String = ""

    ''' <summary>
    ''' Runs on every request. When Session("ID") differs from the current SessionID, the
    ''' session-expired message is written and Response.End stops the page, so none of the later
    ''' steps run. On the first load, the saved sort order is read before the grid is filled,
    ''' because fp_fillgrid builds its ORDER BY from ViewState("OrderBy"). The grid is filled before
    ''' the filter dropdowns are bound, so that first query has no dropdown selections and adds no
    ''' filter conditions.
    ''' </summary>
    Private Sub Contact_Event_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' The hidden fields are registered on postbacks too, so the client script can read the
        ' product flavor and mode on every response.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            ''Set default values
            txt_hrs.Text = "1"
            fp_getGridSortOrder()
            fp_fillgrid()
            fp_FillEventFilters()
            fp_GetDatForAjaxSearch()
            fp_GetLogedUser()

            If Session("ClientDate") IsNot Nothing Then
                ' CStr copes with the session value being either a Date or text. Without a client
                ' date, the server's current date is used.
                date_Entry.Text = AOCulture.ApplyFormat(CStr(Session("ClientDate")), AOCulture.Format.AODate)
            Else
                date_Entry.Text = AOCulture.ApplyFormat(CStr(System.DateTime.Today), AOCulture.Format.AODate)
            End If

            If Session("ClientDate") IsNot Nothing Then
                ' When the session value is a Date, this gives a 12-hour time such as 02:30 PM. A
                ' string value has no formatting applied and is written as it stands.
                txt_Start.Text = String.Format("{0:hh:mm tt}", Session("ClientDate"))
            Else
                txt_Start.Text = TimeOfDay.ToString("hh:mm tt")
            End If


            ' Records the page view against the current contact id, which is read as a string and
            ' may be empty.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "Contact_Event", CStr(Session("Contactid")))


        End If
        ' Load strips the display date format from the two filter boxes, and PreRender puts it
        ' back. Handlers that run in between, such as fp_fillgrid, therefore parse the unformatted
        ' text.
        AOCulture.gf_AddDateFormatInfo(Me)
        AOCulture.gf_RemoveFormat(AOCulture.Format.AODate, EventFilter_FromDate, EventFilter_ToDate)
    End Sub

    ''' <summary>
    ''' Shows the logged-in user as the assignee and makes the box read-only, so bt_add_Click always
    ''' saves this name as clc_assigned_user. ToString throws if Session("UserName") is missing.
    ''' </summary>
    Private Sub fp_GetLogedUser()

        txt_assignedto.Text = Session("UserName").ToString
        txt_assignedto.ReadOnly = True

    End Sub

    ''' <summary>
    ''' Builds the autocomplete lists that the client GetItems call fetches by session key name;
    ''' fp_AddAttributes passes the same key names. Each row has one ID column whose parts are
    ''' joined by ' |. ': for example, number P-1, id G and name Tower give "P-1 |. G |. Tower" in
    ''' the first list. The second list puts the name first. Both lists hold only active projects
    ''' where the current user is an active member.
    ''' </summary>
    Private Sub fp_GetDatForAjaxSearch()

        ls_sql = "SELECT p.project_number + ' |. ' +  CAST(p.project_id AS VARCHAR(100)) + ' |. ' + p.project_name as ID From Project "
        ls_sql = ls_sql & " p INNER JOIN project_member pm ON p.project_id = pm.project_id WHERE p.status='Active' AND pm.user_id='" & Session("gs_user_id").ToString & "' "
        ls_sql = ls_sql & " AND pm.flag_active=1 ;"
        Session("Project_ajax") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)

        ls_sql = "SELECT p.project_name + ' |. ' + CAST(p.project_id AS VARCHAR(100)) + ' |. ' + p.project_number as ID From Project "
        ls_sql = ls_sql & " p INNER JOIN project_member pm ON p.project_id = pm.project_id WHERE p.status='Active' AND pm.user_id='" & Session("gs_user_id").ToString & "' "
        ls_sql = ls_sql & " AND pm.flag_active=1 ;"
        Session("Projectname_ajax") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)

        ' Event types are kept in sort_order, and each ID row is "name |. type id". bt_add_Click
        ' takes the id part of the first row when no type was picked.
        ls_sql = "SELECT name + ' |. ' + CAST(event_type_id AS VARCHAR(100)) as ID FROM event_type order by sort_order;"
        Session("dt_eventtype") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)

    End Sub

    ''' <summary>
    ''' Binds the filter dropdowns. Each one gets a blank item at index 0, so nothing is selected by
    ''' default, and fp_fillgrid skips any filter whose value is blank. The lists that depend on the
    ''' contact are built only when Session("ContactId") is set. A later call rebinds each dropdown
    ''' and inserts a new blank item at the top.
    ''' </summary>
    Private Sub fp_FillEventFilters()

        ls_sql = "SELECT name, event_type_id FROM event_type order by sort_order;"
        Session("dt_typefilter") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)
        Me.dd_typefilter.DataSource = CType(Session("dt_typefilter"), DataTable)
        Me.dd_typefilter.DataValueField = "event_type_id"
        Me.dd_typefilter.DataTextField = "name"
        Me.dd_typefilter.DataBind()

        Me.dd_typefilter.Items.Insert("0", "")

        If Not IsNothing(Session("ContactId")) Then

            ' Lists projects whose contact_id is this contact. The text after ' |. ' is empty
            ' here, unlike the search lists.
            ls_sql = "SELECT project_number  + ':' + project_name + ' |. ' + '' as ID From Project "
            ls_sql = ls_sql & "WHERE contact_id='" & Session("ContactId").ToString & "';"
            Session("Projectfilter_ajax") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)


            ' Lists every user who appears as an attendee on any event, by contact name. The list
            ' is not narrowed to this contact. The value is user_id, which fp_fillgrid matches
            ' against EA.user_id.
            ls_sql = " SELECT DISTINCT C.contact_name,EA2.user_id " _
                     & "FROM	contact C,	[user_table] U, event_attendee EA2 " _
                     & "WHERE C.contact_id = U.contact_id AND EA2.user_id = U.user_id " _
                     & "ORDER BY C.contact_name ASC ;"

            Session("dd_Assigned") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)
            Me.dd_Assigned.DataSource = CType(Session("dd_Assigned"), DataTable)
            Me.dd_Assigned.DataValueField = "user_id"
            Me.dd_Assigned.DataTextField = "contact_name"
            Me.dd_Assigned.DataBind()

            Me.dd_Assigned.Items.Insert("0", "")

            ''Update Event Project dropdown based upon the contact_id from session variable
            ls_sql = "SELECT DISTINCT P.project_number + ': ' + P.project_name as project,P.project_id  " _
                      & "FROM  [event] E " _
                      & "LEFT JOIN  event_attendee EA 	ON E.event_id = EA.event_id	" _
                      & "LEFT JOIN project P ON E.project_id = P.project_id " _
                      & "WHERE EA.contact_id= '" & Session("ContactId").ToString & "'  AND P.Project_ID is not null"

            Me.dd_Events_projectfilter.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            Me.dd_Events_projectfilter.DataValueField = "project_id"
            Me.dd_Events_projectfilter.DataTextField = "project"
            Me.dd_Events_projectfilter.DataBind()
            Me.dd_Events_projectfilter.Items.Insert("0", "")
        End If

    End Sub

    ''' <summary>
    ''' Restores the date format removed during Load, then adds the client-side handlers, so both
    ''' are present in the rendered output on every request.
    ''' </summary>
    Private Sub Contact_Event_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(AOCulture.Format.AODate, EventFilter_FromDate, EventFilter_ToDate)

        fp_AddAttributes()
    End Sub

    ''' <summary>
    ''' Validates the input, saves a new event, finds its integer id through a fresh GUID, adds the
    ''' current user and, if different, the contact as attendees, then refreshes the grid and
    ''' filters. Nothing is saved when Session("ContactId") is missing.
    ''' </summary>
    Protected Sub bt_add_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bt_add.Click

        '' (A) Restriction: Basic Flavor of Elritec.
        ''     We do not allow the insertion of Submittals and RFI's in the Calendar,
        ''     from the Basic flavor of AO.
        If (TimeLockRegLic.gs_ProdFlavorFullName.ToUpper() = "BASIC") Then
            ' The flavor and type checks ignore case. When they block the entry, the alert is
            ' shown and the handler returns before anything is saved.
            If (txt_Type.Text.ToUpper() = "SUBMITTAL") OrElse (txt_Type.Text.ToUpper() = "RFI") Then
                Alert.Show("You cannot add \'Submittals\' and RFI\'s in the Basic version.")
                Return
            End If
        End If

        ' Or evaluates all four tests. If any field is empty, only the client validation() script
        ' is registered, and the handler returns without saving.
        If date_Entry.Text = "" Or txt_Start.Text = "" Or txt_hrs.Text = "" Or txt_Type.Text = "" Then
            Dim scriptString As String = ""
            scriptString = "javascript: validation();"
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "", scriptString, True)
            Exit Sub
        End If

        If Session("ContactId") IsNot Nothing Then
            Dim lo_event As New clsEvents
            Dim project_str As String = Hidden_project.Value
            Dim lo_event_attendees As clsEvent_Attendees
            Dim lo_contact_attendees As clsEvent_Attendees
            ' The project id is the text before the first space of Hidden_project. An empty hidden
            ' value gives "", so ProjectID is left unset at the check below.
            Dim ls_project_id As String = project_str.Split(" ")(0)
            Dim ls_eventtype_id As String = Hidden_Type.Value
            Dim ls_max_event_id As String
            Dim eventAttendeeId As Integer
            Dim i As Integer = 1
            Dim Lb_readytoinsert As Boolean = False
            ' Event_id becomes the current highest event_id, or 1 when the query returns "" on an
            ' empty table. The attendee rows do not use this value; they use the id read back by
            ' GUID after saving.
            ls_sql = "Select Max(event_id) as maxeventid from event"
            ls_max_event_id = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
            With lo_event
                If ls_max_event_id <> "" Then
                    .Event_id = CInt(ls_max_event_id)
                Else
                    .Event_id = i
                End If
                ' Guid.Parse throws if the session user id is not a GUID string.
                .userid = Guid.Parse(CStr(Session("gs_user_id")))
                .created_by_id = Guid.Parse(CStr(Session("gs_user_id")))
                .ol_client_id = CInt(Session("gs_ol_client").ToString())

                .EventDate = AOCulture.gf_ConvertToSystemDate(date_Entry.Text.Trim)
                ' A blank hours box, or one still holding the "Hrs" placeholder, counts as 0
                ' hours; otherwise the text is converted to the property's type.
                .EventHrs = IIf(txt_hrs.Text.Trim = "Hrs" Or txt_hrs.Text.Trim = "", 0, txt_hrs.Text.Trim)
                ' "Type" is the placeholder text, so an untouched box saves as an Appointment.
                ' Only TO DO and MILESTONE set a status here; every other type keeps
                ' clc_eventstatus as clsEvents leaves it.
                If txt_Type.Text.Trim <> "Type" Then
                    .EventType = txt_Type.Text.Trim

                    ' '' Events that are of event type 'TO DO' and 'MILESTONE'
                    ' '' start with the status 'Pending'
                    If (txt_Type.Text.Trim().ToUpper() = "TO DO") Or (txt_Type.Text.Trim().ToUpper() = "MILESTONE") Then
                        .clc_eventstatus = "Pending"
                    End If
                Else
                    .EventType = "Appointment"
                End If

                .StartDate = AOCulture.gf_ConvertToSystemDate(date_Entry.Text.Trim)
                .EventStartTime = txt_Start.Text.Trim ''Here no need to convert time to 24 hour format

                ' CDate parses the start text, and the end time is the start plus the hours. For
                ' example, "09:30 AM" with 2 hours gives 11:30 AM.
                .EventEndTime = CDate(.EventStartTime).AddHours(.EventHrs) ''Here no need to convert time to 24 hour format
                .ProjectName = txt_Proj_Name.Text.Trim
                .ProjectNumber = txt_project.Text.Trim
                .clc_assigned_user = txt_assignedto.Text.Trim
                If Not ls_project_id Is Nothing AndAlso ls_project_id <> "" Then
                    .ProjectID = Guid.Parse(ls_project_id)
                End If
                ''---------------------------------------------------------------
                If Not ls_eventtype_id Is Nothing AndAlso ls_eventtype_id <> "" Then
                    .Event_Type_ID = Guid.Parse(ls_eventtype_id)
                ElseIf Not Session("dt_eventtype") Is Nothing Then
                    Dim dt_eventtype As DataTable = CType(Session("dt_eventtype"), DataTable)
                    .Event_Type_ID = Guid.Parse(dt_eventtype(0)(0).ToString.Split(New String() {" |. "}, StringSplitOptions.None)(1))
                End If
                ''---------------------------------------------------------------

                .create_date = DateTime.UtcNow()
                ' create_date is recorded in UTC, while modify_date uses the server's local time.
                .modify_date = DateTime.Now()

                .Event_Title = txt_title.Text
                .EventAllDay = False
                ' A new GUID lets the saved row be found again, to read its database event_id.
                lo_event.GUIDevent_id = Guid.NewGuid()
                ' Whether SaveRecord succeeds decides everything after this point. On failure, the
                ' handler exits quietly with no attendees added and the grid not refreshed.
                If .SaveRecord("", "") Then
                    Lb_readytoinsert = True
                Else
                    Lb_readytoinsert = False
                End If
            End With

            If Not Lb_readytoinsert Then Exit Sub
            lo_event_attendees = New clsEvent_Attendees
            If Lb_readytoinsert = True Then
                ' The GUID set just before saving finds the inserted row, and its event_id is the
                ' value every attendee row uses.
                ls_sql = "select event_id from event where GUIDevent_id = '" & lo_event.GUIDevent_id.ToString & "';"
                eventAttendeeId = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
                eventAttendeeId = eventAttendeeId
            End If
            With lo_event_attendees
                .Event_id_Attendee = eventAttendeeId
                .user_id_Attendee = HttpContext.Current.Session("gs_user_id")
                .clc_user_name_Attendee = HttpContext.Current.Session("UserName")
                .ol_client_id_Attendee = Session("gs_ol_client").ToString
            End With

            ''Adding currently selected Project_Contacts as Attendees
            lo_event_attendees.Insert_AssignProjectContactstoAsAttendee("Team")

            ' Appending "" turns a missing user id into an empty string, so the comparison below
            ' still works for contacts without a linked user.
            Dim ContactuserId As String = gf_ExecuteQueryScalar("SELECT User_ID From Contact WHERE Contact_ID='" & Session("ContactId").ToString & "';", HttpContext.Current.Session("cnGlobal")) & ""

            ' The contact is added as its own attendee only when its linked user is not the
            ' current user, who was already added with "Team".
            If Not HttpContext.Current.Session("gs_user_id").ToString = ContactuserId Then
                lo_contact_attendees = New clsEvent_Attendees
                With lo_contact_attendees
                    .Event_id_Attendee = eventAttendeeId
                    .contact_id_Attendee = Session("ContactId").ToString
                    ' The attendee name is the contact's Contact_Name, or "" if no row matches.
                    .clc_user_name_Attendee = gf_ExecuteQueryScalar("SELECT Contact_Name FROM Contact WHERE Contact_ID='" & Session("ContactId").ToString & "'", Session("cnGlobal")) & ""
                End With

                lo_contact_attendees.Insert_AssignProjectContactstoAsAttendee("")
            End If


            ' After the grid and filter lists are refreshed, only the title and project boxes are
            ' cleared. Date, start, hours and type stay filled for the next entry.
            fp_fillgrid()
            fp_FillEventFilters()

            txt_title.Text = ""
            txt_Proj_Name.Text = ""
            txt_project.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Builds the event query for the current contact, binds the current page to grid_event, and
    ''' keeps the SQL in Session("strSQL"). It does nothing when Session("ContactId") is missing. It
    ''' reads the date boxes, the three dropdowns, the access setting and ViewState("OrderBy"), so
    ''' it must run after these are set.
    ''' </summary>
    Private Sub fp_fillgrid()

        Dim ls_sql As String = ""
        Dim ls_UserId As String = ""
        Dim ld_StartDateFilter As Date
        Dim ld_endDateFilter As Date

        If Session("ContactId") IsNot Nothing Then

            ' Appending "" turns a missing user id into an empty string, which selects the
            ' contact-only condition below.
            ls_UserId = gf_ExecuteQueryScalar("SELECT User_id FROM Contact WHERE Contact_ID='" & Session("ContactId").ToString & "'", Session("cnGlobal")) & ""
            ' Style 108 renders start_time as 24-hour hh:mi:ss, for example 14:05:00. The
            ' assigned_to column is the contact name of the event's creator, joined on
            ' Created_by_id, not the name of an attendee.
            ls_sql = "SELECT  E.Event_id, E.event_date  as [Date], CONVERT(VARCHAR(8),E.start_time,108) AS  Start_time, E.duration, E.name as Title, "
            ls_sql = ls_sql & "P.project_number, P.project_name,"
            ls_sql = ls_sql & "C.Contact_Name as assigned_to,	E.event_type as Type , E.clc_eventstatus as status 	FROM  [event] E "
            ls_sql = ls_sql & "LEFT JOIN  event_attendee EA 	ON E.event_id = EA.event_id	LEFT JOIN project P "
            ls_sql = ls_sql & "ON E.project_id = P.project_id "
            ls_sql = ls_sql & "LEFT JOIN Contact C ON C.User_id=E.Created_by_id "

            ' Without a linked user, only attendee rows for the contact match. With one, rows for
            ' the contact or for its user match.
            If ls_UserId.Trim = "" Then
                ls_sql = ls_sql & "WHERE EA.contact_id ='" & Session("ContactId").ToString & "'"
            Else
                ls_sql = ls_sql & "WHERE (EA.contact_id ='" & Session("ContactId").ToString & "'  OR EA.User_id='" & ls_UserId & "')"
            End If
            ' Date.TryParse uses the current culture. A blank or unparsable From date falls back
            ' to 200 years before today.
            If Not String.IsNullOrEmpty(EventFilter_FromDate.Text) Then
                If Not Date.TryParse(EventFilter_FromDate.Text, ld_StartDateFilter) Then
                    ld_StartDateFilter = DateTime.Now().AddYears(-200).Date
                End If
            Else
                ld_StartDateFilter = DateTime.Now().AddYears(-200).Date
            End If

            ' A blank To date becomes 100 years after today. An unparsable one becomes the date
            ' 500 years before DateTime.MaxValue.
            If Not String.IsNullOrEmpty(EventFilter_ToDate.Text) Then
                If Not Date.TryParse(EventFilter_ToDate.Text, ld_endDateFilter) Then
                    ld_endDateFilter = DateTime.MaxValue.AddYears(-500).Date
                End If
            Else
                ld_endDateFilter = DateTime.Now().AddYears(100).Date
            End If

            ' Both bounds are written as yyyyMMdd with the invariant culture, and BETWEEN includes
            ' both ends.
            ls_sql = ls_sql & " AND E.event_date BETWEEN '" & ld_StartDateFilter.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "' AND '" & ld_endDateFilter.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "'"

            ' Single quotes are doubled in each dropdown value before it goes into the SQL text.
            If dd_Assigned.SelectedItem IsNot Nothing AndAlso Not dd_Assigned.SelectedItem.Value.Trim = "" Then
                ls_sql = ls_sql & " AND	EA.user_id = '" & dd_Assigned.SelectedItem.Value.Replace("'", "''") & "' "
            End If

            If Not dd_Events_projectfilter.SelectedValue = "" Then
                ls_sql = ls_sql & " AND P.project_id = '" & dd_Events_projectfilter.SelectedValue.Replace("'", "''") & "' "
            End If

            If Not dd_typefilter.SelectedValue = "" Then
                ls_sql = ls_sql & " AND E.event_type_id = '" & dd_typefilter.SelectedValue.Replace("'", "''") & "' "
            End If

            ' When element 33 of Session("SecContact") is not "1", only events that have the
            ' current user among their attendees are listed.
            If Session("SecContact")(33).ToString <> "1" Then
                ls_sql = ls_sql & " AND EA.user_id = '" & Session("gs_user_id").ToString & "'"
            End If

            ' ViewState("OrderBy") holds a column and direction, set by fp_getGridSortOrder or
            ' grid_event_Sorting. When it is Nothing, no ORDER BY is added.
            If Me.ViewState("OrderBy") IsNot Nothing Then
                ls_sql += " ORDER BY  " & Me.ViewState("OrderBy") & ""
            End If

            Session("strSQL") = ls_sql
            Me.grid_event.DataSource = Nothing
            ' The grid's current PageIndex is passed along, so paging handlers must set it before
            ' calling this method.
            Me.grid_event.DataSource = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, grid_event.PageIndex, 4, CInt(Session("MaximumRecords")), True)
            Me.grid_event.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Turns the three text boxes into autocomplete inputs. Each one clears itself when its value
    ''' contains '[', then calls GetItems with the session key of its list. These keys must match
    ''' those set in fp_GetDatForAjaxSearch.
    ''' </summary>
    Private Sub fp_AddAttributes()
        txt_project.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_ajax',false)")
        txt_project.Attributes.Add("autocomplete", "off")
        txt_project.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_ajax',false);")

        txt_Proj_Name.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Projectname_ajax',false)")
        txt_Proj_Name.Attributes.Add("autocomplete", "off")
        txt_Proj_Name.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Projectname_ajax',false)")

        txt_Type.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'dt_eventtype',false)")
        txt_Type.Attributes.Add("autocomplete", "off")
        txt_Type.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'dt_eventtype',false)")

        txt_hrs.Attributes.Add("onclick", "javascript:changeColor(this);")
        txt_Type.Attributes.Add("onclick", "javascript:changeColor(this);")
        txt_project.Attributes.Add("onclick", "javascript:changeColor(this);")
        txt_Proj_Name.Attributes.Add("onclick", "javascript:changeColor(this);")


        lnk_list.Attributes.Add("OnClick", "javascript: parent.window.location = '../Cal/EventList.aspx?Page=Calendar'")
        ' The current ContactId is passed to the new-event page as ContactAttendee.
        lnk_New.Attributes.Add("OnClick", "javascript: parent.window.location = '../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&Page=Calendar&ContactAttendee=" & Session("ContactId") & "'")

    End Sub

    ''' <summary>
    ''' The new page index is stored first, because fp_fillgrid passes grid_event.PageIndex into the
    ''' query.
    ''' </summary>
    Private Sub grid_event_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grid_event.PageIndexChanging
        grid_event.PageIndex = e.NewPageIndex
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' For Delete, CommandArgument is converted with CInt as the event id, the event is removed
    ''' through clsEvents, and the grid is rebuilt.
    ''' </summary>
    Protected Sub grid_event_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grid_event.RowCommand
        If e.CommandName = "Delete" Then
            Dim lo_event As clsEvents
            Dim lo_id As Integer = CInt(e.CommandArgument)
            lo_event = New clsEvents

            lo_event.Event_id = lo_id
            lo_event.Delete_Event()

            fp_fillgrid()
        End If
    End Sub

    ''' <summary>
    ''' Adds header tooltips, then sets client handlers on each data row's delete and edit buttons.
    ''' </summary>
    Private Sub grid_event_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_event.RowDataBound
        If e.Row.RowType = DataControlRowType.Header Then
            For i As Integer = 0 To grid_event.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & grid_event.Columns(i).HeaderText
            Next
        End If

        If (e.Row.RowType = DataControlRowType.Footer _
           Or e.Row.RowType = DataControlRowType.Header _
               Or e.Row.RowType = DataControlRowType.Pager) Then Exit Sub


        ' The delete button confirms first only when elements 31 and 32 of Session("SecContact")
        ' are both "1". Otherwise it shows the security message and returns false, which cancels
        ' the postback.
        Dim lb_1 As Boolean = Session("SecContact")(31).ToString = "1"
        Dim lb_2 As Boolean = Session("SecContact")(32).ToString = "1"
        If lb_1 And lb_2 Then
            CType(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current event?');")
        Else
            CType(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete','Calendar');return false;")
        End If

        ' The edit link takes the event id from the text of cell 1, so that column must keep
        ' showing Event_id.
        CType(e.Row.FindControl("cmd_editEvent"), ImageButton).Attributes.Add("onclick", "javascript: parent.window.location = '../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&Page=Calendar&pEventID=" & e.Row.Cells(1).Text & "'; return false;")

    End Sub

    ''' <summary>
    ''' A GridView not bound to a data source control throws when its Delete command goes unhandled
    ''' at RowDeleting. This handler is left empty so that the delete done in RowCommand finishes
    ''' without that error.
    ''' </summary>
    Private Sub grid_event_RowDeleting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewDeleteEventArgs) Handles grid_event.RowDeleting

    End Sub

    ''' <summary>
    ''' Works out the new ORDER BY, marks the header classes, saves "columnIndex|cssClass|orderBy"
    ''' for the user, and refills the grid. The first block toggles between ASC and DESC for a
    ''' repeated field, and new fields start at DESC. For the matching column, the loop below then
    ''' sets the order from its header class: no sort or ASC gives DESC, and DESC gives ASC.
    ''' </summary>
    Private Sub grid_event_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grid_event.Sorting
        Dim ls_LastSortColumn As String = ""
        Dim ls_DBHeaderCSS As String = ""
        Dim ls_KeyName As String = ""
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        ' The loop starts at 1, so column 0 never gets a sort class, and columns without a
        ' SortExpression are left as they are.
        For i As Integer = 1 To grid_event.Columns.Count - 1
            If grid_event.Columns(i).SortExpression = "" Then Continue For
            If e.SortExpression = grid_event.Columns(i).SortExpression Then
                If grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    ls_DBHeaderCSS = i & "|gridHeaderSortDESC"
                    ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ElseIf grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    ls_DBHeaderCSS = i & "|gridHeaderSortDESC"
                    ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ElseIf grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    ls_DBHeaderCSS = i & "|gridHeaderSortASC"
                    ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                Else
                    grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                grid_event.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next

        ' For example, clicking column 2 with SortExpression "Date" and class gridHeaderNoSort
        ' stores "2|gridHeaderSortDESC|Date DESC" under "ContactEventSortOrder|<user id>", which
        ' fp_getGridSortOrder reads back.
        ls_KeyName = "ContactEventSortOrder" & "|" & Session("gs_user_Id").ToString
        ls_LastSortColumn = ls_DBHeaderCSS & "|" & ViewState("OrderBy")
        gf_WriteSettings("", ls_KeyName, ls_LastSortColumn)
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' One handler serves both date boxes and all three dropdowns, so any change reruns the query
    ''' with every current filter value.
    ''' </summary>
    Protected Sub EventFilter_FromDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EventFilter_FromDate.TextChanged, EventFilter_ToDate.TextChanged, dd_typefilter.SelectedIndexChanged, dd_Events_projectfilter.SelectedIndexChanged, dd_Assigned.SelectedIndexChanged
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' Only the date range is cleared; the dropdown selections stay in effect.
    ''' </summary>
    Protected Sub clr_filter_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles clr_filter.Click
        EventFilter_FromDate.Text = ""
        EventFilter_ToDate.Text = ""
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' Reads the saved "column|cssClass|orderBy" string. An empty value means the default order
    ''' event_date. ViewState("OrderBy") is set from part 2 before parts 0 and 1 are used, so if
    ''' they fail, the order is kept and only the header class is lost. Any exception is ignored.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim ls_SortOrder As String
        Dim li_Column As Integer
        Try
            Dim val As String = ""
            ls_SortOrder = gf_GetSettings(val, "ContactEventSortOrder|" + Session("gs_user_Id"), "", "String")
            If ls_SortOrder = "" Then
                ViewState("OrderBy") = "event_date"
                Return
            End If
            ViewState("OrderBy") = ls_SortOrder.Split("|")(2)
            li_Column = ls_SortOrder.Split("|")(0)
            grid_event.Columns(li_Column).HeaderStyle.CssClass = ls_SortOrder.Split("|")(1)
        Catch ex As Exception

        End Try
    End Sub
End Class
