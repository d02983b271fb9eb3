Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Partial Class Contact_Log
    Inherits System.Web.UI.Page
    Private ls_sql As String = ""
    ''' <summary>
    ''' Runs on every request. It checks the session guard first, then prepares the date boxes. On
    ''' first load it builds everything: security arrays, sort orders, the four grids, the filter
    ''' lists, the lookup lists and the project list. On a postback it refreshes only the part named
    ''' by the postback source.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session key "ID" is compared with the current ASP.NET session id. When they differ,
        ' the timeout message is written and Response.End stops the page, so nothing below runs
        ' for that request.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These two values are written as hidden fields on every request, postbacks included, so
        ' client script can always read the product flavor and mode.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' The InnerLink query value selects which panel the client shows first by storing that
        ' div's id in hdnShowSelectedDiv. Matching is exact after Trim, so "pnlSubmitals" must be
        ' sent with that spelling. An unknown or missing value leaves the hidden field as it was.
        If Request.QueryString("InnerLink") IsNot Nothing And Not Request.QueryString("InnerLink") Is String.Empty Then
            If Request.QueryString("InnerLink").Trim = "pnlNotes" Then
                hdnShowSelectedDiv.Value = "div_grid_notes"
            ElseIf Request.QueryString("InnerLink").Trim = "pnlSubmitals" Then
                hdnShowSelectedDiv.Value = "div_grid_submittals"
            ElseIf Request.QueryString("InnerLink").Trim = "pnlDrawing" Then
                hdnShowSelectedDiv.Value = "div_grid_drawings"
            ElseIf Request.QueryString("InnerLink").Trim = "pnlRFI" Then
                hdnShowSelectedDiv.Value = "div_grid_RFI"
            End If
        End If
        gf_AddDateFormatInfo(Me)
        ' The nine date boxes are collected into an array with upper bound 8, which gives nine
        ' slots. They go to gf_RemoveFormat on every load. Page_PreRender passes the same nine
        ' boxes, in a different order, to gf_ApplyFormat, so every event handler in between reads
        ' the boxes after the remove step. A new date box must be added to both arrays, and both
        ' arrays must be resized.
        Dim ctrls(8) As Control
        ctrls(0) = (date_notes)
        ctrls(1) = (datefrom_filter_drawing)
        ctrls(2) = (datefrom_filter_RFI)
        ctrls(3) = (datefrom_notesflter)
        ctrls(4) = (dateFrom_filter_sub)
        ctrls(5) = (dateto_filter_drawing)
        ctrls(6) = (dateto_filter_RFI)
        ctrls(7) = (dateto_filter_sub)
        ctrls(8) = (dateTo_Notesfilter)
        gf_RemoveFormat(AOCulture.Format.Date, ctrls)
        If Not Page.IsPostBack Then
            ' Both security arrays are cached in session only on first load. Later code reads
            ' Session("SecContact") by position on every postback, for example the create flags at
            ' 7, 13, 19 and 25. Rights changed after the page opened are therefore not seen until
            ' the next full load.
            Session("NotesSec") = gf_getSecurity(SecModules.Notes)
            HttpContext.Current.Session("SecContact") = gf_getSecurity(SecModules.Contacts)
            ' The note date defaults to the date part of the client date held in session. It falls
            ' back to the server's Today when no client date is stored. bt_add_Click later
            ' combines the day in this box with the client's time of day.
            If Session("ClientDate") IsNot Nothing Then
                date_notes.Text = Session("ClientDate").Date
            Else
                date_notes.Text = Today
            End If

            ' Each grid's saved sort order must be loaded before its first fill.
            ' fp_getGridSortOrder writes the ViewState key (sortNotesBy, sortDrawingsBy and so
            ' on), and fp_fillgrid appends that key as the ORDER BY clause. Swapping the two calls
            ' would run the first query without the user's saved order.
            fp_getGridSortOrder(grid_notes, "ContactNotesSortOrder")
            fp_fillgrid(grid_notes)
            fp_getGridSortOrder(grid_Drawings, "ContactDrawingsSortOrder")
            fp_fillgrid(grid_Drawings)
            fp_getGridSortOrder(grid_Submittals, "ContactSubmittalsSortOrder")
            fp_fillgrid(grid_Submittals)
            fp_getGridSortOrder(grid_RFI, "ContactRFISortOrder")
            fp_fillgrid(grid_RFI)
            ' Builds the three autocomplete tables in session. The lookup boxes wired in
            ' fp_AddAttributes request them by key name.
            fp_GetDatForAjaxSearch()
            fp_FillNotesFilters()
            fp_FillDrawingFilters()
            fp_FillRFIFilters()
            fp_FillSubmittalFilters()
            fp_fillActiveProjects()
            ' Records this view for the contacts module, tagged with the current contact id.
            gf_SaveUserPageView(Me, SecModules.Contacts, "Contact_Log", Session("Contactid"))
        Else
            ' On postback, the event source sent by the client selects what to rebuild; the
            ' parameter name is held in postEventSourceID. Custom source names refresh a single
            ' grid or filter set, such as "Notes", "Drawing" or "loadsubmfilters". Any other
            ' source, such as a server control's own event, matches no case, so that control's
            ' handler does the work.
            Select Case Page.Request.Params.Get(postEventSourceID)
                Case "loadsubmfilters"
                    fp_FillSubmittalFilters()
                Case "loaddrawfilters"
                    fp_FillDrawingFilters()
                Case "Notes"
                    fp_fillgrid(grid_notes)
                Case "Submittal"
                    fp_fillgrid(grid_Submittals)
                Case "Drawing"
                    fp_fillgrid(grid_Drawings)
                Case "RFI"
                    fp_fillgrid(grid_RFI)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Fills the project picker with active projects linked to the current contact. hdn_project_Id
    ''' receives the project id only when exactly one project matches; with two or more it is
    ''' cleared. With no rows or a null table, neither the dropdown nor the hidden field is touched.
    ''' </summary>
    Private Sub fp_fillActiveProjects()
        Dim sqlST As String = "SELECT p.project_name,p.project_id,p.project_number FROM project p INNER JOIN Project_contact pc on p.project_id=pc.project_id where p.status='Active' AND pc.contact_id='" & Session("ContactId") & "'"
        Dim dt = New DataTable()
        dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), sqlST)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                If dt.Rows.Count = 1 Then
                    hdn_project_Id.Value = dt.Rows(0)("project_id").ToString()
                Else
                    hdn_project_Id.Value = ""
                End If
                ' A blank row is inserted at position 0, so the picker opens on an empty choice
                ' whose value is the empty Guid.
                Dim dtr As DataRow = dt.NewRow()
                ' Items are set by position. Column 0 is project_name and column 1 is project_id,
                ' following the SELECT order. Reordering the SELECT columns would put the empty
                ' text and the empty Guid into the wrong columns.
                dtr.Item(0) = ""
                dtr.Item(1) = Guid.Empty
                dt.Rows.InsertAt(dtr, 0)
                ddlAssignProject.DataSource = dt
                ddlAssignProject.DataTextField = "project_name"
                ddlAssignProject.DataValueField = "project_id"
                ddlAssignProject.DataBind()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each query returns one column named ID, shaped as "display |. id |. number: name". Client
    ''' code can show the leading part and split on "|." to reach the id. Both project lists are
    ''' limited to active projects where the current user is an active member of the project. They
    ''' differ only in the leading display part: project number in the first, project name in the
    ''' second.
    ''' </summary>
    Private Sub fp_GetDatForAjaxSearch()
        ls_sql = "SELECT p.project_number + ' |. ' +  CAST(p.project_id AS VARCHAR(100)) + ' |. ' +   p.project_number + ': ' + p.project_name as ID From Project "
        ls_sql += " p INNER JOIN project_member pm ON p.project_id = pm.project_id WHERE p.status='Active' AND pm.user_id='" & Session("gs_user_id").ToString & "' "
        ls_sql += " AND pm.flag_active=1 ;"

        ' "Project_ajax_notes" is the key the project-number box passes to GetItems in
        ' fp_AddAttributes. The session key and the script string must stay identical, or the box
        ' gets no suggestions.
        Session("Project_ajax_notes") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)

        ls_sql = "SELECT p.project_name + ' |. ' + CAST(p.project_id AS VARCHAR(100)) + ' |. ' + p.project_number + ': ' + p.project_name as ID From Project "
        ls_sql += " p INNER JOIN project_member pm ON p.project_id = pm.project_id WHERE p.status='Active' AND pm.user_id='" & Session("gs_user_id").ToString & "' "
        ls_sql += " AND pm.flag_active=1 ;"

        ' The project-name box reads this table through the key "Projectname_ajax_notes".
        Session("Projectname_ajax_notes") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)


        ' Note types come from value list 7 and are shaped "description |. id". Sorting by the
        ' combined ID text therefore orders them by description first.
        ls_sql = "SELECT description + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) as ID FROM value_lists_values  where vl_id = 7 order by ID;"

        Session("Type_ajax_notes") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, 0, 4, CInt(Session("MaximumRecords")), True)
    End Sub
    ''' <summary>
    ''' Rebinds the three notes filter dropdowns: author, project and note type. Each takes only
    ''' values that occur among notes linked to the current contact within the current client id.
    ''' Each list gets an empty item at index 0, and fp_fillgrid treats an empty selection as no
    ''' filter. The block runs whenever Session("ContactId") is not Nothing. It is called on first
    ''' load and again after a note is added or deleted, so new values appear.
    ''' </summary>
    Private Sub fp_FillNotesFilters()
        If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then

            ' For the author list, the value is created_by_id and the text is the user name.
            ' fp_fillgrid filters notes by the selected item's text, not its value.
            ls_sql = "SELECT DISTINCT U.clc_user_name,N.created_by_id FROM 	note N "

            ls_sql += "	INNER JOIN [user_table] U 	ON N.created_by_id = U.user_id "

            ls_sql += "	INNER JOIN note_contact NC 	ON N.note_id = NC.note_id "

            ls_sql += "	WHERE 	"
            ls_sql += "NC.contact_id = '" & Session("ContactId").ToString() & "' "
            ls_sql += " AND N.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " ORDER BY U.clc_user_name ASC"

            dd_byfilter_notes.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_byfilter_notes.DataValueField = "created_by_id"
            dd_byfilter_notes.DataTextField = "clc_user_name"
            dd_byfilter_notes.DataBind()
            ' The string "0" is converted to the integer index 0, so the blank entry is always
            ' first, ahead of the bound rows.
            dd_byfilter_notes.Items.Insert("0", "")

            ' The final INNER JOIN to project on NP.project_id drops notes with no project row.
            ' Only projects actually attached to this contact's notes are listed, each labelled
            ' "number: name".
            ls_sql = "SELECT DISTINCT P.project_number + ': ' + P.project_name AS project,P.project_id FROM note N "
            ls_sql += "INNER JOIN note_contact NC"
            ls_sql += "	ON N.note_id = NC.note_id "
            ls_sql += "LEFT JOIN note_project NP"
            ls_sql += "	ON N.note_id = NP.note_id "
            ls_sql += "INNER JOIN project P "
            ls_sql += " ON NP.project_id = P.project_id "
            ls_sql += "WHERE NC.contact_id = '" & Session("ContactId").ToString() & "' AND N.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " ORDER BY P.project_number + ': ' + P.project_name ASC "

            dd_projectfilter_notes.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_projectfilter_notes.DataValueField = "project_id"
            dd_projectfilter_notes.DataTextField = "project"
            dd_projectfilter_notes.DataBind()
            dd_projectfilter_notes.Items.Insert("0", "")

            ' The value is the value-list id. fp_fillgrid compares it with N.pref_note_type_id
            ' after parsing it as a Guid.
            ls_sql = "SELECT DISTINCT VLV.description, VLV.vl_values_id "
            ls_sql += "FROM note N "
            ls_sql += "INNER JOIN value_lists_values VLV "
            ls_sql += "ON N.pref_note_type_id = VLV.vl_values_id "
            ls_sql += "INNER JOIN note_contact NC "
            ls_sql += "ON N.note_id = NC.note_id "
            ls_sql += "WHERE 	"
            ls_sql += "NC.contact_id = '" & Session("ContactId").ToString() & "' AND 	N.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " 	ORDER BY VLV.description ASC "

            dd_typefilter_notes.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_typefilter_notes.DataValueField = "vl_values_id"
            dd_typefilter_notes.DataTextField = "description"
            dd_typefilter_notes.DataBind()
            dd_typefilter_notes.Items.Insert("0", "")
        End If

    End Sub

    ''' <summary>
    ''' Follows the same pattern for submittals: status, type and project dropdowns built from
    ''' submittals linked to the contact within the client, each with an empty first item meaning no
    ''' filter. It is called on first load, on the "loadsubmfilters" postback and after a submittal
    ''' delete.
    ''' </summary>
    Private Sub fp_FillSubmittalFilters()
        If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then

            ls_sql = "SELECT DISTINCT VLV.description,VLV.vl_values_id FROM submittal S "
            ls_sql += "LEFT JOIN submittal_project SP "
            ls_sql += "ON S.submittal_id = SP.submittal_id "
            ls_sql += "INNER JOIN submittal_contact SC "
            ls_sql += "ON S.submittal_id = SC.submittal_id "
            ls_sql += "INNER JOIN value_lists_values VLV "
            ls_sql += "ON S.status_id = VLV.vl_values_id "
            ls_sql += "WHERE 	"
            ls_sql += "SC.contact_id = '" & Session("ContactId").ToString() & "' "
            ls_sql += " AND S.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " ORDER BY VLV.description ASC	"
            dd_Status_filter_sub.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_Status_filter_sub.DataValueField = "vl_values_id"
            dd_Status_filter_sub.DataTextField = "description"
            dd_Status_filter_sub.DataBind()
            dd_Status_filter_sub.Items.Insert("0", "")

            ' The type list's value field is S.submittal_type_id, which equals VLV.vl_values_id
            ' through the join. It is therefore the same id fp_fillgrid compares with
            ' S.submittal_type_id.
            ls_sql = "SELECT DISTINCT VLV.description,S.submittal_type_id FROM submittal S "
            ls_sql += "LEFT JOIN submittal_project SP "
            ls_sql += "ON S.submittal_id = SP.submittal_id "
            ls_sql += "INNER JOIN submittal_contact SC "
            ls_sql += "ON S.submittal_id = SC.submittal_id "
            ls_sql += "INNER JOIN value_lists_values VLV "
            ls_sql += "ON S.submittal_type_id = VLV.vl_values_id "
            ls_sql += "WHERE SC.contact_id = '" & Session("ContactId").ToString() & "' "
            ls_sql += " AND S.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " ORDER BY VLV.description ASC"

            dd_type_filter_sub.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_type_filter_sub.DataValueField = "submittal_type_id"
            dd_type_filter_sub.DataTextField = "description"
            dd_type_filter_sub.DataBind()
            dd_type_filter_sub.Items.Insert("0", "")

            ' The project list inner-joins project on SP.project_id, so submittals without a
            ' project link add no entry here even though the grid still lists them.
            ls_sql = "SELECT 	"
            ls_sql += "DISTINCT P.project_number + ': ' + P.project_name AS project,SP.project_id FROM submittal S "
            ls_sql += "LEFT JOIN submittal_project SP "
            ls_sql += "ON S.submittal_id = SP.submittal_id "
            ls_sql += "INNER JOIN submittal_contact SC "
            ls_sql += "ON S.submittal_id = SC.submittal_id "
            ls_sql += "INNER JOIN project P "
            ls_sql += "ON SP.project_id = P.project_id "
            ls_sql += "WHERE SC.contact_id = '" & Session("ContactId").ToString() & "' "
            ls_sql += " AND S.ol_client_id = " & CInt(Session("gs_ol_client")) & " "
            ls_sql += "ORDER BY P.project_number + ': ' + P.project_name ASC"
            dd_project_filter_sub.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_project_filter_sub.DataValueField = "project_id"
            dd_project_filter_sub.DataTextField = "project"
            dd_project_filter_sub.DataBind()
            dd_project_filter_sub.Items.Insert("0", "")
        End If

    End Sub
    ''' <summary>
    ''' Builds the author, project and status dropdowns for the drawings grid, limited to drawings
    ''' linked to the contact within the client. It is called on first load and on the
    ''' "loaddrawfilters" postback.
    ''' </summary>
    Private Sub fp_FillDrawingFilters()
        If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then

            ls_sql = "SELECT 	"
            ' The author query inner-joins drawing_project, so a drawing with no project link adds
            ' no author to this list.
            ls_sql += "DISTINCT U.clc_user_name ,D.created_by_id FROM drawing D "
            ls_sql += " INNER JOIN [user_table] U "
            ls_sql += "ON D.created_by_id = U.user_id "
            ls_sql += "INNER JOIN drawing_project DP "
            ls_sql += "ON D.drawing_id = DP.drawing_id "
            ls_sql += "INNER JOIN drawing_contact DC "
            ls_sql += "ON D.drawing_id = DC.drawing_id "
            ls_sql += "WHERE DC.contact_id =  '" & Session("ContactId").ToString() & "' "
            ls_sql += " AND D.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " ORDER BY u.clc_user_name ASC	"
            dd_by_filter_drawing.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            ' Unlike the notes author filter, this one is applied by value: fp_fillgrid parses
            ' created_by_id as a Guid and compares it with D.created_by_id.
            dd_by_filter_drawing.DataValueField = "created_by_id"
            dd_by_filter_drawing.DataTextField = "clc_user_name"
            dd_by_filter_drawing.DataBind()
            dd_by_filter_drawing.Items.Insert("0", "")

            ls_sql = "SELECT DISTINCT P.project_number + ': ' + P.project_name AS project,P.project_id FROM drawing D "
            ls_sql += "LEFT JOIN drawing_project DP "
            ls_sql += "ON D.drawing_id = DP.drawing_id "
            ls_sql += "INNER JOIN drawing_contact DC "
            ls_sql += "ON D.drawing_id = DC.drawing_id "
            ls_sql += "INNER JOIN project P "
            ls_sql += "ON DP.project_id = P.project_id	"
            ls_sql += "WHERE DC.contact_id = '" & Session("ContactId").ToString() & "' AND D.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " ORDER BY P.project_number + ': ' + P.project_name ASC"
            dd_project_filter_drawing.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_project_filter_drawing.DataValueField = "project_id"
            dd_project_filter_drawing.DataTextField = "project"
            dd_project_filter_drawing.DataBind()
            dd_project_filter_drawing.Items.Insert("0", "")

            ls_sql = "SELECT DISTINCT VLV.description,VLV.vl_values_id FROM drawing D "
            ls_sql += "LEFT JOIN drawing_project DP "
            ls_sql += "ON D.drawing_id = DP.drawing_id "
            ls_sql += "INNER JOIN drawing_contact DC ON D.drawing_id = DC.drawing_id "
            ls_sql += "INNER JOIN value_lists_values VLV "
            ls_sql += "ON D.status_id = VLV.vl_values_id "
            ls_sql += "WHERE DC.contact_id = '" & Session("ContactId").ToString() & "' AND D.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += "	ORDER BY VLV.description ASC"
            dd_Status_filter_drawing.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_Status_filter_drawing.DataValueField = "vl_values_id"
            dd_Status_filter_drawing.DataTextField = "description"
            dd_Status_filter_drawing.DataBind()
            dd_Status_filter_drawing.Items.Insert("0", "")
        End If


    End Sub
    ''' <summary>
    ''' RFIs have only a project dropdown. Their other filters are the two date boxes, which
    ''' fp_fillgrid reads directly.
    ''' </summary>
    Private Sub fp_FillRFIFilters()

        If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then

            ls_sql = "SELECT DISTINCT P.project_number + ': ' + P.project_name as project, P.project_id FROM 	rfi R "
            ls_sql += "LEFT JOIN rfi_project RP ON R.rfi_id = RP.rfi_id "
            ls_sql += "INNER JOIN rfi_contact RC ON R.rfi_id = RC.rfi_id "
            ls_sql += "INNER JOIN project P ON RP.project_id = P.project_id "
            ls_sql += "WHERE RC.contact_id = '" & Session("ContactId").ToString() & "' "
            ls_sql += " AND R.ol_client_id = " & CInt(Session("gs_ol_client"))
            ls_sql += " ORDER BY P.project_number + ': ' + P.project_name ASC"
            dd_project_filter_RFI.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_project_filter_RFI.DataValueField = "project_id"
            dd_project_filter_RFI.DataTextField = "project"
            dd_project_filter_RFI.DataBind()
            dd_project_filter_RFI.Items.Insert("0", "")
        End If


    End Sub

    ''' <summary>
    ''' Called from Page_PreRender, so these client attributes are reapplied on every request after
    ''' any handler has run. The three lookup boxes clear any text containing "[" when typed into or
    ''' focused. They then call GetItems with the session table named in the third argument, and
    ''' those names must match the keys written by fp_GetDatForAjaxSearch.
    ''' </summary>
    Private Sub fp_AddAttributes()
        txt_description_notes.Attributes.Add("autocomplete", "off")

        txt_type_notes.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Type_ajax_notes',false)")
        txt_type_notes.Attributes.Add("autocomplete", "off")
        txt_type_notes.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Type_ajax_notes',false);")

        txt_project_notes.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_ajax_notes',false)")
        txt_project_notes.Attributes.Add("autocomplete", "off")
        txt_project_notes.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_ajax_notes',false)")

        txt_Proj_Name_notes.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Projectname_ajax_notes',false)")
        txt_Proj_Name_notes.Attributes.Add("autocomplete", "off")
        txt_Proj_Name_notes.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Projectname_ajax_notes',false)")

        txt_type_notes.Attributes.Add("onclick", "javascript:changeColor(this);")
        txt_type_notes.ToolTip = "Type"

        txt_project_notes.Attributes.Add("onclick", "javascript:changeColor(this);")
        txt_project_notes.ToolTip = "Project No"

        txt_Proj_Name_notes.Attributes.Add("onclick", "javascript:changeColor(this);")
        txt_Proj_Name_notes.ToolTip = "Project Name"

        txt_description_notes.Attributes.Add("onclick", "javascript:changeColor(this);")
        txt_description_notes.ToolTip = "(Enter Description Here)"

        ' A "1" at position 7 of SecContact allows note creation. Without it, the add button's
        ' click shows a message and returns false, so that button sends no postback to
        ' bt_add_Click.
        If Session("SecContact")(7).ToString() <> "1" Then
            bt_add.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Create','Notes');return false;")
        End If

        ' Create rights are read from positions 7 (notes), 13 (drawings), 19 (submittals) and 25
        ' (RFIs). Each Boolean result is stored in its hidden field as the text "True" or "False"
        ' for client script.
        hdnCanCreateNotes.Value = Session("SecContact")(7).ToString() = "1"
        hdnCanCreateDra.Value = Session("SecContact")(13).ToString() = "1"
        hdnCanCreateSub.Value = Session("SecContact")(19).ToString() = "1"
        hdnCanCreateRFi.Value = Session("SecContact")(25).ToString() = "1"

    End Sub
    ''' <summary>
    ''' Rebuilds one grid, chosen by the grid's ID. Each branch builds a SELECT for rows linked to
    ''' Session("ContactId") and adds optional filters from the matching dropdowns and date boxes.
    ''' When the view-others flag is off, it keeps only the current user's rows. It appends the
    ''' ViewState sort expression and binds. An unlisted grid ID does nothing, and each branch runs
    ''' only when ContactId is not Nothing.
    ''' </summary>
    Private Sub fp_fillgrid(ByVal grid As GridView)
        ' The lower date bound stays as the user typed it, with quotes doubled. The upper bound is
        ' parsed into a Date and written back as yyyyMMdd.
        Dim ls_date_from As String
        Dim ldt_date_to As Date
        ' This local hides the class field of the same name, so queries built here never overwrite
        ' the field used by the filter methods.
        Dim ls_sql As String = ""
        Dim ls_Message As String = ""

        Select Case grid.ID
            Case "grid_notes"
                If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then

                    ls_sql = "SELECT 	N.note_id,NP.project_id, N.create_date, N.created_by_id as created_by, "

                    ls_sql += "CONVERT(VARCHAR(8),N.create_date,108) as create_time,"
                    ls_sql += "U.clc_user_name,N.pref_note_type_id as note_type,N.clc_note_type,P.project_number,P.project_name,cast(N.note_comment as nvarchar(max)) as note_description, "
                    ls_sql += "NP.note_project_id, NC.note_contact_id "
                    ls_sql += "FROM note N LEFT JOIN note_project NP "
                    ls_sql += "ON N.note_id = NP.note_id "
                    ls_sql += " LEFT JOIN project P"
                    ls_sql += " ON NP.project_id = P.project_id "
                    ls_sql += "INNER JOIN note_contact NC ON N.note_id = NC.note_id "
                    ls_sql += "INNER JOIN user_table u on N.created_by_id=u.user_id "
                    ls_sql += "WHERE NC.contact_id ='" & Session("ContactId").ToString() & "' "

                    ' An empty From box falls back to a fixed early literal date and an empty To
                    ' box to a fixed late one. Leaving both empty therefore leaves the range open
                    ' in practice.
                    If Not String.IsNullOrEmpty(datefrom_notesflter.Text) Then ' Date ranges
                        ls_date_from = datefrom_notesflter.Text.Replace("'", "''")
                    Else
                        ls_date_from = "01/01/1990"
                    End If
                    ' The To date is moved forward one day before formatting. Choosing day D sends
                    ' midnight of D+1, so BETWEEN covers every time on day D. A row stamped
                    ' exactly at that midnight is also included, because BETWEEN is inclusive.
                    If Not String.IsNullOrEmpty(dateTo_Notesfilter.Text) Then
                        ldt_date_to = CDate(dateTo_Notesfilter.Text)
                        ldt_date_to = DateAdd(DateInterval.Day, 1, ldt_date_to)
                        ldt_date_to = CDate(gf_GetMeDate(ldt_date_to.ToString))
                    Else
                        ldt_date_to = "01/01/2200"
                    End If
                    ' yyyyMMdd with the invariant culture gives eight digits, year then month then
                    ' day, whatever the server culture. The From bound, by contrast, is sent in
                    ' whatever format the box holds after gf_RemoveFormat.
                    ls_sql += " AND N.create_date BETWEEN '" & ls_date_from & "' AND '" & ldt_date_to.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "'"


                    ' Notes by author are matched on the user's display name. Single quotes in the
                    ' name are doubled to keep the literal intact.
                    If dd_byfilter_notes.SelectedItem IsNot Nothing AndAlso dd_byfilter_notes.SelectedItem.Text <> "" Then
                        ls_sql += " AND U.clc_user_name = '" & dd_byfilter_notes.SelectedItem.Text.Replace("'", "''") & "' "
                    End If

                    ' Dropdown values pass through Guid.Parse before entering the SQL. A value
                    ' that is not a Guid throws here, and the exception leaves the grid unbound.
                    If dd_projectfilter_notes.SelectedValue <> "" Then
                        ls_sql += " AND NP.project_id = '" & Guid.Parse(dd_projectfilter_notes.SelectedValue).ToString() & "' "
                    End If

                    If dd_typefilter_notes.SelectedValue <> "" Then
                        ls_sql += " AND N.pref_note_type_id = '" & Guid.Parse(dd_typefilter_notes.SelectedValue).ToString() & "' "
                    End If
                    ' Position 10 of SecContact controls whether other users' notes are listed.
                    ' When it is not "1", only notes created by the current user appear. The other
                    ' grids use positions 22 (submittals), 16 (drawings) and 28 (RFIs) the same
                    ' way.
                    If Session("SecContact")(10).ToString() <> "1" Then
                        ls_sql += " AND N.created_by_id = '" & Session("gs_user_id").ToString & "'"
                    End If
                    ' The stored expression is appended unchanged. It comes from
                    ' fp_getGridSortOrder or the grid's Sorting handler and must name columns that
                    ' exist in this SELECT.
                    If Me.ViewState("sortNotesBy") IsNot Nothing Then
                        ls_sql += " ORDER BY  " & Me.ViewState("sortNotesBy") & ""
                    End If
                    grid_notes.DataSource = Nothing
                    ' The notes grid gets its full result through gf_GetDataTable2 with no page
                    ' index. The other three grids pass their own PageIndex to gf_GetDataTable.
                    grid_notes.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)

                    grid_notes.DataBind()
                End If

                ls_Message = "No notes for this contact!"
            Case "grid_Submittals"
                If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then
                    ' Submittals are joined to event on submittal_id. A submittal with several
                    ' events shows once per event, one with none is left out, and the date range
                    ' applies to E.event_date.
                    ls_sql = "SELECT S.submittal_id, E.event_date, S.created_by_id, P.project_number as clc_project_number,P.project_name as clc_project_name, S.submittal_type_id, S.csi_nr, S.clc_event_description, S.status_id , SP.project_id FROM submittal S "
                    ls_sql += " LEFT JOIN submittal_project SP"
                    ls_sql += " ON S.submittal_id = SP.submittal_id"
                    ls_sql += " LEFT JOIN project P"
                    ls_sql += " ON SP.project_id = P.project_id"
                    ls_sql += " INNER JOIN submittal_contact SC"
                    ls_sql += " ON S.submittal_id = SC.submittal_id"
                    ls_sql += " INNER JOIN event E ON S.submittal_id = E.submittal_id WHERE SC.contact_id ='" & Session("ContactId").ToString() & "'"
                    ' Unlike the notes query, the submittal, drawing and RFI queries also restrict
                    ' rows to the current client id.
                    ls_sql += " AND S.ol_client_id = " & CInt(Session("gs_ol_client"))

                    If dd_type_filter_sub.SelectedValue <> "" Then
                        ls_sql += "	AND	S.submittal_type_id = '" & Guid.Parse(dd_type_filter_sub.SelectedValue).ToString() & "'"
                    End If
                    If dd_Status_filter_sub.SelectedValue <> "" Then
                        ls_sql += "	AND	S.status_id = '" & Guid.Parse(dd_Status_filter_sub.SelectedValue).ToString() & "'"
                    End If

                    If dd_project_filter_sub.SelectedValue <> "" Then
                        ls_sql += "	AND	SP.project_id = '" & Guid.Parse(dd_project_filter_sub.SelectedValue).ToString() & "'"
                    End If

                    If Not String.IsNullOrEmpty(dateFrom_filter_sub.Text) Then ' Date ranges
                        ls_date_from = dateFrom_filter_sub.Text.Replace("'", "''")
                    Else
                        ls_date_from = "01/01/1990"
                    End If
                    If Not String.IsNullOrEmpty(dateto_filter_sub.Text) Then
                        ldt_date_to = CDate(dateto_filter_sub.Text)
                        ldt_date_to = DateAdd(DateInterval.Day, 1, ldt_date_to)
                        ldt_date_to = CDate(gf_GetMeDate(ldt_date_to.ToString))
                    Else
                        ldt_date_to = "01/01/2200"
                    End If

                    If ldt_date_to.ToString() <> "" And ls_date_from <> "" Then
                        ls_sql += "	AND	E.event_date BETWEEN '" & ls_date_from & "' AND '" & ldt_date_to.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "'"
                    End If
                    ' When position 22 is not "1", only submittals created by the current user are
                    ' shown.
                    If Session("SecContact")(22).ToString() <> "1" Then
                        ls_sql += " AND S.created_by_id = '" & Session("gs_user_id").ToString & "'"
                    End If
                    If Me.ViewState("sortSubmittalsBy") IsNot Nothing Then
                        ls_sql += " ORDER BY  " & Me.ViewState("sortSubmittalsBy") & ""
                    End If

                    grid_Submittals.DataSource = Nothing
                    ' The current PageIndex is passed along. The paging handler must set PageIndex
                    ' before calling this method, as grid_Submittals_PageIndexChanging does.
                    grid_Submittals.DataSource = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, grid_Submittals.PageIndex, 4, CInt(Session("MaximumRecords")), True)

                    grid_Submittals.DataBind()
                End If

                ls_Message = "No submittals for this contact!"
            Case "grid_Drawings"
                If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then
                    ' Drawings take their status text from a LEFT JOIN to value_lists_values, so
                    ' drawings without a status still appear. Their date range applies to
                    ' D.date_issued.
                    ls_sql = "SELECT D.drawing_id, D.drawing_nr, P.project_number as clc_project_number,P.project_name as clc_project_name, D.title, D.status_id, VLV.description, D.date_issued, DP.project_id, "
                    ls_sql += "D.created_by_id FROM drawing D LEFT JOIN drawing_project DP ON D.drawing_id = DP.drawing_id INNER JOIN drawing_contact DC ON D.drawing_id = DC.drawing_id"
                    ls_sql += " LEFT JOIN project P"
                    ls_sql += " ON DP.project_id = P.project_id"
                    ls_sql += " LEFT JOIN value_lists_values VLV ON D.status_id=VLV.vl_values_id  WHERE"
                    ls_sql += " DC.contact_id = '" & Session("ContactId").ToString() & "' "
                    ls_sql += " AND D.ol_client_id = " & CInt(Session("gs_ol_client")) & ""

                    If dd_Status_filter_drawing.SelectedValue <> "" Then
                        ls_sql += " AND	D.status_id = '" & Guid.Parse(dd_Status_filter_drawing.SelectedValue).ToString() & "'"
                    End If

                    ' The author filter compares D.created_by_id with the dropdown value parsed as
                    ' a Guid.
                    If dd_by_filter_drawing.SelectedValue <> "" Then
                        ls_sql += " AND D.created_by_id = '" & Guid.Parse(dd_by_filter_drawing.SelectedValue).ToString() & "'"
                    End If

                    If dd_project_filter_drawing.SelectedValue <> "" Then
                        ls_sql += " AND DP.project_id = '" & Guid.Parse(dd_project_filter_drawing.SelectedValue).ToString() & "'"
                    End If

                    If Not String.IsNullOrEmpty(datefrom_filter_drawing.Text) Then ' Date ranges
                        ls_date_from = datefrom_filter_drawing.Text.Replace("'", "''")
                    Else
                        ls_date_from = "01/01/1990"
                    End If
                    If Not String.IsNullOrEmpty(dateto_filter_drawing.Text) Then
                        ldt_date_to = CDate(dateto_filter_drawing.Text)
                        ldt_date_to = DateAdd(DateInterval.Day, 1, ldt_date_to)
                        ldt_date_to = CDate(gf_GetMeDate(ldt_date_to.ToString))
                    Else
                        ldt_date_to = "01/01/2200"
                    End If
                    ls_sql += " AND D.date_issued BETWEEN '" & ls_date_from & "' AND '" & ldt_date_to.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "'"

                    ' When position 16 is not "1", only drawings created by the current user are
                    ' shown.
                    If Session("SecContact")(16).ToString() <> "1" Then
                        ls_sql += " AND D.created_by_id = '" & Session("gs_user_id").ToString & "'"
                    End If
                    If Me.ViewState("sortDrawingsBy") IsNot Nothing Then
                        ls_sql += " ORDER BY  " & Me.ViewState("sortDrawingsBy") & ""
                    End If

                    grid_Drawings.DataSource = Nothing
                    grid_Drawings.DataSource = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, grid_Drawings.PageIndex, 4, CInt(Session("MaximumRecords")), True)

                    grid_Drawings.DataBind()
                End If

                ls_Message = "No drawings for this contact!"
            Case "grid_RFI"
                If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then
                    ' Like submittals, RFIs are joined to event, so the row count follows the
                    ' number of events. The date range applies to E.event_date. The description is
                    ' cast to nvarchar(max) so the large text column can be returned and sorted
                    ' like ordinary text.
                    ls_sql = " SELECT R.rfi_id, E.event_date,RP.project_id, P.project_number,P.project_name, cast(R.description as nvarchar(max)) AS description, R.created_by_id FROM rfi R LEFT JOIN rfi_project RP"
                    ls_sql += " ON R.rfi_id = RP.rfi_id INNER JOIN rfi_contact RC ON R.rfi_id = RC.rfi_id LEFT JOIN project P on RP.project_id = P.project_id INNER JOIN event E ON R.rfi_id = E.rfi_id"
                    ls_sql += " WHERE RC.contact_id ='" & Session("ContactId").ToString() & "' "
                    ls_sql += " AND R.ol_client_id =  " & CInt(Session("gs_ol_client")) & ""

                    If dd_project_filter_RFI.SelectedValue <> "" Then
                        ls_sql += " AND RP.project_id = '" & Guid.Parse(dd_project_filter_RFI.SelectedValue).ToString() & "'"
                    End If

                    If Not String.IsNullOrEmpty(datefrom_filter_RFI.Text) Then ' Date ranges
                        ls_date_from = datefrom_filter_RFI.Text.Replace("'", "''")
                    Else
                        ls_date_from = "01/01/1990"
                    End If
                    If Not String.IsNullOrEmpty(dateto_filter_RFI.Text) Then
                        ldt_date_to = CDate(dateto_filter_RFI.Text)
                        ldt_date_to = DateAdd(DateInterval.Day, 1, ldt_date_to)
                        ldt_date_to = CDate(gf_GetMeDate(ldt_date_to.ToString))
                    Else
                        ldt_date_to = "01/01/2200"
                    End If
                    ls_sql += " AND E.event_date BETWEEN '" & ls_date_from & "' AND '" & ldt_date_to.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "'"

                    ' When position 28 is not "1", only RFIs created by the current user are
                    ' shown.
                    If Session("SecContact")(28).ToString() <> "1" Then
                        ls_sql += " AND R.created_by_id = '" & Session("gs_user_id").ToString & "'"
                    End If
                    If Me.ViewState("sortRFIBy") IsNot Nothing Then
                        ls_sql += " ORDER BY  " & Me.ViewState("sortRFIBy") & ""
                    End If

                    grid_RFI.DataSource = Nothing
                    grid_RFI.DataSource = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_sql, grid_RFI.PageIndex, 4, CInt(Session("MaximumRecords")), True)

                    grid_RFI.DataBind()
                End If

                ls_Message = "No RFI's for this contact!"
        End Select

    End Sub

    ''' <summary>
    ''' Runs after every event handler. It reapplies the date format to the same nine boxes that
    ''' Page_Load stripped, then rewires the client attributes and permission fields.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim ctrls(8) As Control
        ctrls(0) = (date_notes)
        ctrls(1) = (datefrom_notesflter)
        ctrls(2) = (dateTo_Notesfilter)
        ctrls(3) = (dateFrom_filter_sub)
        ctrls(4) = (dateto_filter_sub)
        ctrls(5) = (datefrom_filter_drawing)
        ctrls(6) = (dateto_filter_drawing)
        ctrls(7) = (datefrom_filter_RFI)
        ctrls(8) = (dateto_filter_RFI)


        gf_ApplyFormat(AOCulture.Format.Date, ctrls)
        fp_AddAttributes()
    End Sub


    ''' <summary>
    ''' Saves a new note for the current contact. One new note_id is shared by three rows: the note,
    ''' a note_contact link to the contact, and a note_project link. They are inserted in that
    ''' order, then the notes grid and filter lists are rebuilt so the new author, project and type
    ''' appear. Nothing is saved when ContactId is Nothing.
    ''' </summary>
    Private Sub bt_add_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bt_add.Click
        If Session("ContactId") Is Nothing Then
            Exit Sub
        End If

        Dim note_id As Guid
        Dim noteT As New note
        note_id = Guid.NewGuid
        noteT.note_id = note_id
        ' With a typed date and a client date in session, the timestamp is the chosen day plus the
        ' client's current time of day. For example, day D with a client time of 14:05:30 gives D
        ' at 14:05:30. Otherwise server Now is used.
        If date_notes.Text.Trim <> "" AndAlso Session("ClientDate") IsNot Nothing Then
            noteT.create_date = CDate(date_notes.Text.Trim).Date.Add(CDate(Session("ClientDate")).TimeOfDay)
        Else
            noteT.create_date = Date.Now
        End If

        ' The type id comes from a hidden field filled by client script. When it is empty,
        ' pref_note_type_id is left unset and the note has no type id.
        If Hidden_type_notes.Value.Trim <> "" Then
            noteT.pref_note_type_id = Guid.Parse(Hidden_type_notes.Value)
        End If

        noteT.note_comment = txt_description_notes.Text.Trim
        noteT.ol_client_id = CInt(Session("gs_ol_client"))
        ' Modification fields stay empty for a new record.
        noteT.modify_date = Nothing
        noteT.modified_by_id = Nothing
        noteT.clc_project_name = txt_Proj_Name_notes.Text.Trim
        noteT.clc_contact_name = txt_project_notes.Text
        noteT.clc_project_number = txt_project_notes.Text.Trim

        If Hidden_Proj_Name_notes.Value.Trim <> "" Then
            ' The hidden project value is split on "|." and its first part is parsed as a Guid.
            ' The same parse feeds noteP below, and a first part that is not a Guid throws before
            ' anything is inserted.
            noteT.clc_project_id = Guid.Parse(Split(Hidden_Proj_Name_notes.Value, "|.")(0))
        End If
        noteT.clc_project_name_full = txt_project_notes.Text.Trim & " " & txt_Proj_Name_notes.Text.Trim

        noteT.clc_note_type = txt_type_notes.Text.Trim
        noteT.created_by_id = Guid.Parse(CStr(Session("gs_user_id")))

        Dim noteC As New note_contact
        noteC.note_contact_id = Guid.NewGuid
        noteC.note_id = note_id
        noteC.contact_id = Guid.Parse(CStr(Session("ContactId")))
        noteC.ol_client_id = CInt(Session("gs_ol_client"))

        ' The note_project row is inserted even when no project was chosen. Its project_id is set
        ' only when the hidden field has a value.
        Dim noteP As New note_project
        noteP.note_project_id = Guid.NewGuid
        noteP.note_id = note_id
        If Hidden_Proj_Name_notes.Value.Trim <> "" Then
            noteP.project_id = Guid.Parse(Split(Hidden_Proj_Name_notes.Value, "|.")(0))
        End If
        noteP.ol_client_id = CInt(Session("gs_ol_client"))

        ' The note row goes in before its link rows, which reference note_id.
        noteT.Insert_note()
        noteC.Insert_note_contact()
        noteP.Insert_note_project()

        fp_fillgrid(grid_notes)
        fp_FillNotesFilters()

        ' Only the description and type are cleared. The project boxes and the date keep their
        ' values, so the next note can reuse them.
        txt_description_notes.Text = ""
        txt_type_notes.Text = ""
    End Sub


    ''' <summary>
    ''' Stores the new page index, then re-queries so the rebound grid shows the requested page.
    ''' </summary>
    Private Sub grid_notes_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grid_notes.PageIndexChanging
        grid_notes.PageIndex = e.NewPageIndex
        fp_fillgrid(grid_notes)
    End Sub

    ''' <summary>
    ''' Handles "deleterow" on the notes grid. The note's creator is read from the database and
    ''' checked against the delete flags at positions 8 (own notes) and 9 (others' notes). A "0" in
    ''' the applicable flag exits without deleting, matching the client-side check in
    ''' grid_notes_RowDataBound. Otherwise it removes the note, its link to this contact and its
    ''' project links, then refreshes the grid and filters. Any exception is caught and ignored, so
    ''' a failed step leaves the grid unrefreshed.
    ''' </summary>
    Private Sub grid_notes_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grid_notes.RowCommand
        Dim nID As Guid
        Try
            If e.CommandName = "deleterow" Then
                ' An empty CommandArgument leaves nID as Guid.Empty.
                If e.CommandArgument <> "" Then
                    nID = Guid.Parse(e.CommandArgument.ToString)
                End If
                Dim ls_create_UserId As String = gf_ExecuteQueryScalar("SELECT created_by_id FROM note WHERE note_id = '" & nID.ToString & "'", CType(Session("cnGlobal"), SqlConnection)) & ""
                ' For example, when the current user created the note and position 8 is "0", the
                ' first half is true and the method exits. When someone else created it and
                ' position 9 is "0", the second half exits.
                If ((Session("SecContact")(8) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(9) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                    Exit Sub
                End If
                Dim noteT As New note
                Dim noteC As New note_contact
                Dim noteP As New note_project
                noteT.Delete_note(nID)
                noteC.Delete_note_contact(nID, Guid.Parse(CStr(Session("ContactId"))))
                noteP.Delete_note_project(nID, "")
            End If
            ' The refresh runs for any command name, not only deletes.
            fp_fillgrid(grid_notes)
            fp_FillNotesFilters()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds "Sort by" tooltips to header cells. For data rows it wires the edit and delete buttons
    ''' from the view and delete rights. Cells 0, 1 and 5 are read by position as note id, project
    ''' id and creator id, so reordering the grid's columns changes which values are used.
    ''' </summary>
    Private Sub grid_notes_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_notes.RowDataBound
        Dim I As Integer
        Dim ls_notesId As String
        Dim ls_create_UserId As String
        Dim ls_projectID As String
        If e.Row.RowType = DataControlRowType.Header Then
            For I = 0 To grid_notes.Columns.Count - 1
                e.Row.Cells(I).ToolTip = "Sort by " & grid_notes.Columns(I).HeaderText

            Next
        End If
        If (e.Row.RowType <> DataControlRowType.Footer) And (e.Row.RowType <> DataControlRowType.Header) And (e.Row.RowType <> DataControlRowType.Pager) Then
            ls_notesId = e.Row.Cells(0).Text
            ls_projectID = e.Row.Cells(1).Text
            ' An empty cell renders as "&nbsp;". It is turned into a space before being put in the
            ' popup URL as Project_ID.
            ls_projectID = ls_projectID.Replace("&nbsp;", " ")
            ls_create_UserId = e.Row.Cells(5).Text
            ' The view flags are positions 11 (own notes) and 12 (others' notes). When the
            ' applicable flag is "0", the edit button shows a security message and returns false.
            ' Otherwise it opens the note detail page in a popup with the note, project and
            ' creator ids.
            If ((Session("SecContact")(11) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(12) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(11) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_EditNote"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Note (Personal)','Notes');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_EditNote"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Notes (Others)','Notes');return false;")
                End If
            Else
                DirectCast(e.Row.FindControl("cmd_EditNote"), ImageButton).Attributes.Add("onclick", "window.open('../Project/ProjectNotesDetailview.aspx?LogPage=Contact&cancel=Contact_Log.aspx^^Notes&noteID=" & ls_notesId & "&Project_ID=" & ls_projectID & " &page=contact&createUserID=" & ls_create_UserId & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")

            End If

            ' The delete flags are 8 and 9, the same ones the server re-checks in
            ' grid_notes_RowCommand. Both inner branches attach the same message.
            If ((Session("SecContact")(8) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(9) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(8) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete','Notes');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete','Notes');return false;")
                End If
            Else
                ' When delete is allowed, the button asks for confirmation. Returning false from
                ' confirm cancels the postback.
                DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current note record?');")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sets the new page before refilling. fp_fillgrid passes PageIndex to gf_GetDataTable for this
    ''' grid.
    ''' </summary>
    Private Sub grid_Drawings_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grid_Drawings.PageIndexChanging
        grid_Drawings.PageIndex = e.NewPageIndex
        fp_fillgrid(grid_Drawings)
    End Sub

    ''' <summary>
    ''' On "deleterow", removes the drawing, then its project links, then its contact links. Only
    ''' the grid is refreshed, and only inside this branch; the drawing filter lists keep their old
    ''' entries. Exceptions are caught and ignored.
    ''' </summary>
    Private Sub grid_Drawings_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grid_Drawings.RowCommand
        Dim nID As Guid
        Try
            If e.CommandName = "deleterow" Then
                If e.CommandArgument <> "" Then
                    nID = Guid.Parse(e.CommandArgument)
                End If
                Dim drawing_t As New Records.drawing
                Dim drawingC As New drawing_contact
                Dim drawingP As New drawing_project
                drawing_t.Delete_drawing(nID)
                drawingP.Delete_drawing_project(nID, nID.ToString())
                drawingC.Delete_drawing_contact(nID, nID.ToString())
                fp_fillgrid(grid_Drawings)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The creator id comes from the row's hidden field hdndrawinguserid, and the project id comes
    ''' from cell 9. The view flags are positions 17 and 18, and the delete flags are 14 and 15. A
    ''' "0" in the applicable flag replaces the button's click with a security message. All three
    ''' ids are URL-encoded before going into the popup's query string.
    ''' </summary>
    Private Sub grid_Drawings_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_Drawings.RowDataBound
        Dim I As Integer
        Dim ls_drawingID As String
        Dim ls_create_UserId As String
        If e.Row.RowType = DataControlRowType.Header Then
            For I = 0 To grid_Drawings.Columns.Count - 1
                e.Row.Cells(I).ToolTip = "Sort by " & grid_Drawings.Columns(I).HeaderText
            Next
        End If
        If (e.Row.RowType <> DataControlRowType.Footer) And (e.Row.RowType <> DataControlRowType.Header) And (e.Row.RowType <> DataControlRowType.Pager) Then
            ls_drawingID = e.Row.Cells(0).Text
            ls_create_UserId = CType(e.Row.FindControl("hdndrawinguserid"), HiddenField).Value
            If ((Session("SecContact")(17) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(18) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(17) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_EditDrawing"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Drawing (Personal)','Drawing');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_EditDrawing"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Drawing (Others)','Drawing');return false;")
                End If
            Else
                DirectCast(e.Row.FindControl("cmd_EditDrawing"), ImageButton).Attributes.Add("onclick", "window.open('../Project/ProjectDrawingDetailview.aspx?LogPage=Contact&cancel=Contact_Log.aspx^^Drawing&drawingID=" & HttpUtility.UrlEncode(ls_drawingID) & "&Project_ID=" & HttpUtility.UrlEncode(e.Row.Cells(9).Text) & "&createUserID=" & HttpUtility.UrlEncode(ls_create_UserId) & "','Drawingdetails','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")

            End If

            If ((Session("SecContact")(14) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(15) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(14) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Drawing (Personal)','Drawing');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Drawing (Others)','Drawing');return false;")
                End If
            Else
                DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current Drawing record?');")
            End If

        End If
    End Sub

    Private Sub grid_Submittals_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grid_Submittals.PageIndexChanging
        grid_Submittals.PageIndex = e.NewPageIndex
        fp_fillgrid(grid_Submittals)
    End Sub

    ''' <summary>
    ''' Removes the submittal, then its contact links and project links by submittal id, and
    ''' rebuilds the grid and the submittal filter lists. The refresh runs for any command name.
    ''' Exceptions are caught and ignored.
    ''' </summary>
    Private Sub grid_Submittals_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grid_Submittals.RowCommand
        Dim nID As Guid
        Try
            If e.CommandName = "deleterow" Then
                If e.CommandArgument <> "" Then
                    nID = Guid.Parse(e.CommandArgument.ToString)
                End If
                Dim submittalT As New submittal
                Dim submittalC As New submittal_contact
                Dim submittalP As New submittal_project
                submittalT.Delete_submittal(nID)
                submittalC.Delete_submittal_contact_By_SubmittalID(nID)
                submittalP.Delete_submittal_project_BySubmittalID(nID)
            End If
            fp_fillgrid(grid_Submittals)
            fp_FillSubmittalFilters()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Cells 5 and 8 arrive holding type and status ids. Each non-empty one is replaced by its
    ''' value-list description through one scalar query per cell per row. The full text goes into
    ''' the tooltip, and the visible text is truncated to 13 and 12 characters. The creator comes
    ''' from hdnsubmittaluserid and the project id from cell 10.
    ''' </summary>
    Private Sub grid_Submittals_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_Submittals.RowDataBound
        Dim I As Integer
        Dim ls_sql As String
        Dim ls_create_UserId As String
        Dim ls_submittalId As String
        If e.Row.RowType = DataControlRowType.Header Then
            For I = 0 To grid_Submittals.Columns.Count - 1
                e.Row.Cells(I).ToolTip = "Sort by " & grid_Submittals.Columns(I).HeaderText
            Next
        End If

        If (e.Row.RowType <> DataControlRowType.Footer) And (e.Row.RowType <> DataControlRowType.Header) And (e.Row.RowType <> DataControlRowType.Pager) Then
            ls_sql = ""
            If e.Row.Cells(5).Text.Trim <> "" Then
                ls_sql = "SELECT description FROM value_lists_values WHERE vl_values_id = '" & e.Row.Cells(5).Text.Trim & "'"
                e.Row.Cells(5).Text = gf_ExecuteQueryScalar(ls_sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                e.Row.Cells(5).ToolTip = e.Row.Cells(5).Text
                e.Row.Cells(5).Text = TypeHelper.TruncateString(e.Row.Cells(5).Text, 13, True)
            End If
            If e.Row.Cells(8).Text.Trim <> "" Then
                ls_sql = "SELECT description FROM value_lists_values WHERE vl_values_id = '" & e.Row.Cells(8).Text.Trim & "'"
                e.Row.Cells(8).Text = gf_ExecuteQueryScalar(ls_sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                e.Row.Cells(8).ToolTip = e.Row.Cells(8).Text
                e.Row.Cells(8).Text = TypeHelper.TruncateString(e.Row.Cells(8).Text, 12, True)
            End If

            ls_submittalId = e.Row.Cells(0).Text
            ls_create_UserId = CType(e.Row.FindControl("hdnsubmittaluserid"), HiddenField).Value
            ' The view flags are positions 23 (own) and 24 (others). When allowed, the edit button
            ' opens the submittal detail popup.
            If ((Session("SecContact")(23) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(24) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(23) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_EditSubmittal"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Submittals (Personal)','Submittals');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_EditSubmittal"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Submittals (Others)','Submittals');return false;")
                End If
            Else

                DirectCast(e.Row.FindControl("cmd_EditSubmittal"), ImageButton).Attributes.Add("onclick", "window.open('../Project/ProjectSubmittalDetailview.aspx?LogPage=Contact&cancel=Contact_Log.aspx^^Submitals&submittalID=" & ls_submittalId & "&Project_ID=" & HttpUtility.UrlEncode(e.Row.Cells(10).Text) & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=666,width=1108,left=80,top=10');")

            End If

            ' The delete flags are positions 20 (own) and 21 (others). When allowed, the button
            ' asks for confirmation before posting back.
            If ((Session("SecContact")(20) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(21) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(20) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Submittals (Personal)','Submittals');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Submittals (Others)','Submittals');return false;")
                End If
            Else
                DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current submittals record?');")
            End If

        End If
    End Sub
    Private Sub grid_RFI_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grid_RFI.PageIndexChanging
        grid_RFI.PageIndex = e.NewPageIndex
        fp_fillgrid(grid_RFI)
    End Sub

    ''' <summary>
    ''' Removes the RFI, its contact links and its project links, then rebuilds the grid and the RFI
    ''' project filter. The refresh runs for any command name. Exceptions are caught and ignored.
    ''' </summary>
    Private Sub grid_RFI_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grid_RFI.RowCommand
        Dim nID As Guid
        Try
            If e.CommandName = "deleterow" Then
                If e.CommandArgument <> "" Then
                    nID = Guid.Parse(e.CommandArgument.ToString)
                End If
                Dim rfiT As New rfi
                Dim rfiC As New rfi_contact
                Dim rfiP As New rfi_project
                rfiT.Delete_rfi(nID)
                rfiC.Delete_rfi_contact(nID)
                rfiP.Delete_rfi_project(nID)
            End If
            fp_fillgrid(grid_RFI)
            fp_FillRFIFilters()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The RFI id comes from cell 0, the creator from hdnrfiuserid and the project id from cell 7.
    ''' The view flags are positions 29 and 30, and the delete flags are 26 and 27. Denied actions
    ''' show a security message and return false.
    ''' </summary>
    Private Sub grid_RFI_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_RFI.RowDataBound
        Dim i As Integer
        Dim ls_Notesid As String
        Dim ls_create_UserId As String
        If e.Row.RowType = DataControlRowType.Header Then
            For i = 0 To grid_RFI.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & grid_RFI.Columns(i).HeaderText
            Next
        End If
        If (e.Row.RowType <> DataControlRowType.Footer) And (e.Row.RowType <> DataControlRowType.Header) And (e.Row.RowType <> DataControlRowType.Pager) Then
            ls_Notesid = e.Row.Cells(0).Text
            ls_create_UserId = CType(e.Row.FindControl("hdnrfiuserid"), HiddenField).Value
            If ((Session("SecContact")(29) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(30) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(29) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_EditRFI"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View RFIs (Personal)','RFIs');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_EditRFI"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View RFIs (Others)','RFIs');return false;")
                End If
            Else
                DirectCast(e.Row.FindControl("cmd_EditRFI"), ImageButton).Attributes.Add("onclick", "window.open('../Project/ProjectRFIDetailview.aspx?LogPage=Contact&cancel=Contact_Log.aspx^^RFI&RFI_ID=" & ls_Notesid & "&createUserID=" & ls_create_UserId & "&Project_ID=" & HttpUtility.UrlEncode(e.Row.Cells(7).Text) & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")

            End If

            If ((Session("SecContact")(26) = "0") And (Session("gs_user_id") = ls_create_UserId)) Or ((Session("SecContact")(27) = "0") And (Not (Session("gs_user_id") = ls_create_UserId))) Then
                If Session("SecContact")(26) = "0" Then
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete RFIs (Personal)','RFIs');return false;")
                Else
                    DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete RFIs (Others)','RFIs');return false;")
                End If
            Else
                DirectCast(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current RFI record?');")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each notes date box or dropdown listed here re-runs the notes query with the current filter
    ''' values when its change event fires.
    ''' </summary>
    Protected Sub datefrom_notesflter_TextChanged(sender As Object, e As EventArgs) Handles datefrom_notesflter.TextChanged, dateTo_Notesfilter.TextChanged,
    dd_byfilter_notes.SelectedIndexChanged, dd_byfilter_notes.SelectedIndexChanged, dd_projectfilter_notes.SelectedIndexChanged, dd_typefilter_notes.SelectedIndexChanged
        fp_fillgrid(grid_notes)
    End Sub

    ''' <summary>
    ''' Works out the new sort for the drawings grid, saves it as a per-user setting, and rebinds.
    ''' The first block toggles direction using fs_LastSortField and fs_LastSortOrder. Those
    ''' ViewState keys are shared by all four grids, so clicking a field with the same name in
    ''' another grid continues the toggle. When a matching column is found, the header-class cycle
    ''' below overrides the result.
    ''' </summary>
    Private Sub grid_Drawings_Sorting(sender As Object, e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grid_Drawings.Sorting

        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortByDrawing") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortByDrawing") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortByDrawing") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        Dim i As Integer
        Dim css As String
        Dim cssheader As String
        Dim setting_Value As String
        ' The loop starts at column 1, so column 0 never changes its header class. Columns without
        ' a sort expression are skipped.
        For i = 1 To grid_Drawings.Columns.Count - 1
            If grid_Drawings.Columns(i).SortExpression = "" Then Continue For
            If e.SortExpression = grid_Drawings.Columns(i).SortExpression Then
                ' The header class drives direction. NoSort or ASC becomes DESC, DESC becomes ASC,
                ' and any other class resets to NoSort. For example, clicking column 3 with sort
                ' expression title while its header is gridHeaderSortDESC gives class
                ' gridHeaderSortASC, css "3|gridHeaderSortASC" and sort "title ASC".
                If grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortByDrawing") = e.SortExpression.ToString & " DESC"
                ElseIf grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortByDrawing") = e.SortExpression.ToString & " DESC"

                ElseIf grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    css = i & "|gridHeaderSortASC"
                    Me.ViewState("sortByDrawing") = e.SortExpression.ToString & " ASC"
                Else
                    grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                ' Every other sortable column is reset to the unsorted class, so only one header
                ' shows a direction.
                grid_Drawings.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        ' The setting is stored under "ContactDrawingsSortOrder|" plus the user id. Its value,
        ' such as "3|gridHeaderSortASC|title ASC", has exactly the three parts fp_getGridSortOrder
        ' splits on "|".
        cssheader = "ContactDrawingsSortOrder|" & Session("gs_user_Id").ToString
        setting_Value = css & "|" & Me.ViewState("sortByDrawing")
        gf_WriteSettings("", cssheader, setting_Value)

        ' Copying the key into sortDrawingsBy makes the next fp_fillgrid call use the new ORDER
        ' BY. Later filter and page changes also use it.
        Me.ViewState("sortDrawingsBy") = Me.ViewState("sortByDrawing")
        ' DataSource is not kept across postbacks, so it is normally Nothing here, and fp_fillgrid
        ' re-queries with the new ORDER BY and binds. The returned table is then wrapped in a
        ' DataView with the same sort and bound a second time.
        If grid_Drawings.DataSource Is Nothing Then
            fp_fillgrid(grid_Drawings)
        End If
        Dim myTable As DataTable
        myTable = TryCast(grid_Drawings.DataSource, DataTable)
        If myTable IsNot Nothing Then
            'Sort the data.
            Dim dv As New DataView(myTable)
            dv.Sort = CType(Me.ViewState("sortByDrawing"), String)

            grid_Drawings.DataSource = dv
            grid_Drawings.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same sequence for notes. It toggles through the shared keys, cycles the header
    ''' classes from column 1, saves "index|class|expression" under ContactNotesSortOrder, copies
    ''' the result to sortNotesBy for fp_fillgrid, then re-queries and rebinds through a sorted
    ''' DataView.
    ''' </summary>
    Private Sub grid_notes_Sorting(sender As Object, e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grid_notes.Sorting
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortByNotes") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortByNotes") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortByNotes") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        Dim i As Integer
        Dim css As String
        Dim cssheader As String
        Dim setting_Value As String
        For i = 1 To grid_notes.Columns.Count - 1
            If grid_notes.Columns(i).SortExpression = "" Then Continue For
            If e.SortExpression = grid_notes.Columns(i).SortExpression Then
                If grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortByNotes") = e.SortExpression.ToString & " DESC"
                ElseIf grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortByNotes") = e.SortExpression.ToString & " DESC"

                ElseIf grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    css = i & "|gridHeaderSortASC"
                    Me.ViewState("sortByNotes") = e.SortExpression.ToString & " ASC"
                Else
                    grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                grid_notes.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        cssheader = "ContactNotesSortOrder|" & Session("gs_user_Id").ToString
        setting_Value = css & "|" & Me.ViewState("sortByNotes")
        gf_WriteSettings("", cssheader, setting_Value)
        Me.ViewState("sortNotesBy") = Me.ViewState("sortByNotes")
        ' The notes grid is filled with gf_GetDataTable2, and the DataView sort is applied on top
        ' of the ORDER BY already in the query.
        If grid_notes.DataSource Is Nothing Then
            fp_fillgrid(grid_notes)
        End If
        Dim myTable As DataTable
        myTable = TryCast(grid_notes.DataSource, DataTable)
        If myTable IsNot Nothing Then
            'Sort the data.
            Dim dv As New DataView(myTable)
            dv.Sort = CType(Me.ViewState("sortByNotes"), String)

            grid_notes.DataSource = dv
            grid_notes.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Follows the same sequence for RFIs. The result is stored in sortByRfi, saved under
    ''' ContactRFISortOrder, and copied to sortRFIBy, which is the key fp_fillgrid reads for this
    ''' grid.
    ''' </summary>
    Private Sub grid_RFI_Sorting(sender As Object, e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grid_RFI.Sorting
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortByRfi") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortByRfi") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortByRfi") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        Dim i As Integer
        Dim css As String
        Dim cssheader As String
        Dim setting_Value As String
        For i = 1 To grid_RFI.Columns.Count - 1
            If grid_RFI.Columns(i).SortExpression = "" Then Continue For
            If e.SortExpression = grid_RFI.Columns(i).SortExpression Then
                If grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortByRfi") = e.SortExpression.ToString & " DESC"
                ElseIf grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortByRfi") = e.SortExpression.ToString & " DESC"

                ElseIf grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    css = i & "|gridHeaderSortASC"
                    Me.ViewState("sortByRfi") = e.SortExpression.ToString & " ASC"
                Else
                    grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                grid_RFI.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        cssheader = "ContactRFISortOrder|" & Session("gs_user_Id").ToString
        setting_Value = css & "|" & Me.ViewState("sortByRfi")
        gf_WriteSettings("", cssheader, setting_Value)

        Me.ViewState("sortRFIBy") = Me.ViewState("sortByRfi")
        If grid_RFI.DataSource Is Nothing Then
            fp_fillgrid(grid_RFI)
        End If
        Dim myTable As DataTable
        myTable = TryCast(grid_RFI.DataSource, DataTable)

        If myTable IsNot Nothing Then
            'Sort the data.
            Dim dv As New DataView(myTable)
            dv.Sort = CType(Me.ViewState("sortByRfi"), String)
            grid_RFI.DataSource = dv
            grid_RFI.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same sequence for submittals. The result is stored in sortBySubmittal, saved
    ''' under ContactSubmittalsSortOrder, and copied to sortSubmittalsBy for fp_fillgrid.
    ''' </summary>
    Private Sub grid_Submittals_Sorting(sender As Object, e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grid_Submittals.Sorting
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortBySubmittal") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortBySubmittal") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortBySubmittal") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        Dim i As Integer
        Dim css As String
        Dim cssheader As String
        Dim setting_Value As String
        For i = 1 To grid_Submittals.Columns.Count - 1
            If grid_Submittals.Columns(i).SortExpression = "" Then Continue For
            If e.SortExpression = grid_Submittals.Columns(i).SortExpression Then
                If grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortBySubmittal") = e.SortExpression.ToString & " DESC"
                ElseIf grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    css = i & "|gridHeaderSortDESC"
                    Me.ViewState("sortBySubmittal") = e.SortExpression.ToString & " DESC"

                ElseIf grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    css = i & "|gridHeaderSortASC"
                    Me.ViewState("sortBySubmittal") = e.SortExpression.ToString & " ASC"
                Else
                    grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                grid_Submittals.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        cssheader = "ContactSubmittalsSortOrder|" & Session("gs_user_Id").ToString
        setting_Value = css & "|" & Me.ViewState("sortBySubmittal")
        gf_WriteSettings("", cssheader, setting_Value)

        Me.ViewState("sortSubmittalsBy") = Me.ViewState("sortBySubmittal")
        If grid_Submittals.DataSource Is Nothing Then
            fp_fillgrid(grid_Submittals)
        End If
        Dim myTable As DataTable
        myTable = TryCast(grid_Submittals.DataSource, DataTable)
        'sorts the data
        If myTable IsNot Nothing Then
            'Sort the data.
            Dim dv As New DataView(myTable)
            dv.Sort = CType(Me.ViewState("sortBySubmittal"), String)
            grid_Submittals.DataSource = dv
            grid_Submittals.DataBind()
        End If


    End Sub

    ''' <summary>
    ''' Any submittal date box or dropdown listed here re-runs the submittal query with the current
    ''' filters.
    ''' </summary>
    Private Sub dd_project_filter_sub_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dateFrom_filter_sub.TextChanged, dateto_filter_sub.TextChanged, dd_project_filter_sub.SelectedIndexChanged, dd_Status_filter_sub.SelectedIndexChanged,
                  dd_type_filter_sub.SelectedIndexChanged

        fp_fillgrid(grid_Submittals)

    End Sub

    ''' <summary>
    ''' A change of drawing author re-runs the drawing query. The other drawing filters are handled
    ''' by datefrom_filter_drawing_TextChanged.
    ''' </summary>
    Private Sub dd_by_filter_drawing_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dd_by_filter_drawing.SelectedIndexChanged
        fp_fillgrid(grid_Drawings)
    End Sub


    Private Sub datefrom_filter_drawing_TextChanged(sender As Object, e As EventArgs) Handles datefrom_filter_drawing.TextChanged, dateto_filter_drawing.TextChanged,
       dd_Status_filter_drawing.SelectedIndexChanged, dd_project_filter_drawing.SelectedIndexChanged


        fp_fillgrid(grid_Drawings)

    End Sub
    ''' <summary>
    ''' Clears only the two notes date boxes and re-queries. The dropdown selections stay in effect.
    ''' </summary>
    Protected Sub clr_filter_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles clr_filter.Click
        datefrom_notesflter.Text = ""
        dateTo_Notesfilter.Text = ""
        fp_fillgrid(grid_notes)
    End Sub
    ''' <summary>
    ''' Clears only the submittal date boxes. Status, type and project selections stay applied.
    ''' </summary>
    Protected Sub clr_filter_submittals_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles clr_filter_submittals.Click
        dateFrom_filter_sub.Text = ""
        dateto_filter_sub.Text = ""
        fp_fillgrid(grid_Submittals)

    End Sub
    ''' <summary>
    ''' Clears only the drawing date boxes before re-querying.
    ''' </summary>
    Protected Sub clr_filter_drawing_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles clr_filter_drawing.Click, clr_filter_drawing.Click
        datefrom_filter_drawing.Text = ""
        dateto_filter_drawing.Text = ""
        fp_fillgrid(grid_Drawings)

    End Sub
    ''' <summary>
    ''' Clears only the RFI date boxes. The project selection stays applied.
    ''' </summary>
    Protected Sub clr_filter_RFI_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles clr_filter_RFI.Click
        datefrom_filter_RFI.Text = ""
        dateto_filter_RFI.Text = ""
        fp_fillgrid(grid_RFI)

    End Sub


    ''' <summary>
    ''' RFI date or project changes re-run the RFI query.
    ''' </summary>
    Private Sub datefrom_filter_RFI_TextChanged(sender As Object, e As EventArgs) Handles datefrom_filter_RFI.TextChanged, dateto_filter_RFI.TextChanged,
    dd_project_filter_RFI.SelectedIndexChanged

        fp_fillgrid(grid_RFI)
    End Sub


    ''' <summary>
    ''' Restores a grid's saved sort for the current user. A stored value "index|class|expression"
    ''' puts the expression into that grid's ViewState sort key and gives column index the stored
    ''' header class. An empty setting sets a default expression instead. Any exception, such as
    ''' fewer than three parts, a non-numeric index or a column out of range, is caught and ignored.
    ''' A sort key assigned before the failing step stays set.
    ''' </summary>
    Private Sub fp_getGridSortOrder(grid_name As GridView, pParam As String)
        Dim setting_Value As String
        Try

            setting_Value = gf_GetSettings("", pParam & "|" + Session("gs_user_Id"), "", "String")
            Select Case pParam
                Case "ContactNotesSortOrder"
                    If setting_Value = "" Then
                        Me.ViewState("sortNotesBy") = "note_description ASC"
                    Else
                        ' Part 2 is the ORDER BY text, part 0 the column index and part 1 the
                        ' header class. This is the same layout the Sorting handlers write with
                        ' gf_WriteSettings.
                        Me.ViewState("sortNotesBy") = setting_Value.Split("|")(2)
                        Dim intd As Integer = CInt(setting_Value.Split("|")(0))
                        grid_name.Columns(intd).HeaderStyle.CssClass = setting_Value.Split("|")(1)
                    End If

                Case "ContactSubmittalsSortOrder"
                    If setting_Value = "" Then
                        Me.ViewState("sortSubmittalsBy") = "description ASC"
                    Else
                        Me.ViewState("sortSubmittalsBy") = setting_Value.Split("|")(2)
                        Dim int As Integer = CInt(setting_Value.Split("|")(0))
                        grid_name.Columns(int).HeaderStyle.CssClass = setting_Value.Split("|")(1)
                    End If

                Case "ContactDrawingsSortOrder"
                    If setting_Value = "" Then
                        Me.ViewState("sortDrawingsBy") = "description ASC"
                    Else
                        Me.ViewState("sortDrawingsBy") = setting_Value.Split("|")(2)
                        Dim int As Integer = CInt(setting_Value.Split("|")(0))
                        grid_name.Columns(int).HeaderStyle.CssClass = setting_Value.Split("|")(1)
                    End If

                Case "ContactRFISortOrder"
                    If setting_Value = "" Then
                        Me.ViewState("sortRFIBy") = "description ASC"
                    Else
                        Me.ViewState("sortRFIBy") = setting_Value.Split("|")(2)
                        Dim int As Integer = CInt(setting_Value.Split("|")(0))
                        grid_name.Columns(int).HeaderStyle.CssClass = setting_Value.Split("|")(1)
                    End If

            End Select
        Catch ex As Exception

        End Try
    End Sub


End Class
