Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports System.Web
Public Class ProjectLogs
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on every request. It first checks that the session is still valid and then sets up
    ''' client data. On a first load it works out the user's permissions, fills the filter lists and
    ''' the four grids, and loads the default values. On a postback it refreshes only the grid named
    ''' in the posted form. Any exception in the main body is caught and discarded, so a failure
    ''' leaves whatever controls were already bound.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The value stored under Session("ID") must equal the current SessionID. When it differs,
        ' the timeout message is written and Response.End stops the request. None of the code
        ' below runs, and no grid is bound.
        If CStr(Session("ID")) <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields carry the product flavour and mode to client script. They are
        ' registered before the Try, so they are present even when later steps fail.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        AOCulture.gf_AddDateFormatInfo(Me)

        Try
            Dim sqlstr As String
            Dim dt As DataTable
            Dim pid As String
            ' The contact id kept in the session is cleared on every load, postbacks included. Any
            ' contact chosen on another page does not carry over here.
            Session("ContactId") = Nothing
            pid = Session("pid").ToString
            ' Only a non-empty InnerLink query value overrides the panel. Both tests are evaluated
            ' because VB's And does not short-circuit. An absent key yields Nothing, which still
            ' fails the first test.
            If Request.QueryString.Item("InnerLink") IsNot Nothing And Request.QueryString.Item("InnerLink") IsNot String.Empty Then
                hdnPanelToShow.Value = Request.QueryString.Item("InnerLink").Trim()
            End If
            ' This runs before the postback split, so the panel title is set on every request, and
            ' the chosen panel is saved to or restored from the session.
            _showHidePanels()
            If Not Page.IsPostBack Then
                ' The permission string is read once per first load and kept in the session. Every
                ' later check indexes single characters of it, and "0" means the action is not
                ' allowed. Postbacks reuse the stored copy.
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)

                ' hdnNew becomes four flags joined by "&", taken from positions 35, 41, 47 and 53.
                ' For example, characters "1", "0", "1", "1" at those positions give "1&0&1&1",
                ' which client script can split on "&".
                If Session("ProjectSec")(35) = "0" Then
                    hdnNew.Value = "0"
                Else
                    hdnNew.Value = "1"
                End If

                If Session("ProjectSec")(41) = "0" Then 'Personal security Drawing
                    hdnNew.Value = hdnNew.Value & "&0"
                Else
                    hdnNew.Value = hdnNew.Value & "&1"
                End If

                If Session("ProjectSec")(47) = "0" Then ' RFI
                    hdnNew.Value = hdnNew.Value & "&0"
                Else
                    hdnNew.Value = hdnNew.Value & "&1"
                End If

                If Session("ProjectSec")(53) = "0" Then ' Submittal
                    hdnNew.Value = hdnNew.Value & "&0"
                Else
                    hdnNew.Value = hdnNew.Value & "&1"
                End If

                ' "All" fills every filter dropdown: notes, submittals and drawings. Later calls
                ' pass a single log name, so only that log's lists are rebuilt.
                fp_fillCombo("All")

                ' Each grid's saved sort is restored into ViewState before that grid is filled,
                ' because the fill methods append the ViewState sort to their query. Reversing the
                ' order would bind the first page with the default or previous sort.
                fp_getGridSortOrder(grid, "ProjectNotesSortOrder")
                fp_FillGridNotes()

                fp_getGridSortOrder(gridDrawing, "ProjectDrawingsSortOrder")
                fp_FillGridDrawings()

                fp_getGridSortOrder(gridsubmitals, "ProjectSubmittalsSortOrder")
                fp_FillGridSubmitals()

                fp_getGridSortOrder(gridRFI, "ProjectRFISortOrder")
                fp_FillGridRFI()


                ' This scalar lookup gives the display name of the current user. The box is made
                ' read-only so the name cannot be edited on the page.
                sqlstr = "SELECT clc_user_name FROM user_table where user_id='" & Session("gs_user_id").ToString & "';"
                txtUserName.Text = gf_ExecuteQueryScalar(sqlstr, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                txtUserName.ReadOnly = True

                'Populate default contact details
                sqlstr = "SELECT TOP(1) contact_name, C.contact_id FROM contact C INNER JOIN project_contact PC ON C.contact_id = PC.contact_id WHERE PC.project_id = '" & Session("pid") & "' AND PC.is_default = 1;"
                ' TOP(1) with is_default = 1 picks one default contact for the project. The name
                ' goes to the visible box and the id to the hidden field that bt_add_Click parses
                ' as a Guid. With no default contact, both keep their markup values.
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sqlstr)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        txt_Contact_Name.Text = CStr(dt.Rows(0).Item("contact_name"))
                        Hidden_Contact_Name.Value = CStr(dt.Rows(0).Item("contact_id").ToString)
                    End If
                End If

                ' This loads the autocomplete sources that fp_AddAttributes wires to the type,
                ' contact and status boxes.
                fillAjaxSessions()
                If Not IsPostBack Then
                    ' The page view is recorded against the Projects module and the current
                    ' project id. This happens only on the first load, never on postbacks.
                    AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectLogs", CStr(Session("pid")))
                End If

            End If
            If Page.IsPostBack Then
                ' On a postback, the form field named by postEventSourceID decides which one grid
                ' is re-queried: "Notes", "Submittal", "Drawing" or "RFI". Any other value, or a
                ' missing field, leaves all grids as they were restored from view state.
                If Not IsNothing(Request.Form(postEventSourceID)) Then
                    If Request.Form(postEventSourceID).Trim() = "Notes" Then
                        fp_FillGridNotes()
                    ElseIf Request.Form(postEventSourceID).Trim() = "Submittal" Then
                        fp_FillGridSubmitals()
                    ElseIf Request.Form(postEventSourceID).Trim() = "Drawing" Then
                        fp_FillGridDrawings()
                    ElseIf Request.Form(postEventSourceID).Trim = "RFI" Then
                        fp_FillGridRFI()
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Decides which log panel is current and sets the title label to match. A non-empty hidden
    ''' value is saved in the session. An empty one is filled from the session, so the panel
    ''' survives round trips even when the client sends no value.
    ''' </summary>
    Private Sub _showHidePanels()
        If hdnPanelToShow.Value <> String.Empty Then
            Session("_currwindowLog") = hdnPanelToShow.Value
        End If
        If hdnPanelToShow.Value.Trim() = String.Empty Then
            hdnPanelToShow.Value = CStr(Session("_currwindowLog"))
        End If

        ' Unknown or empty panel names fall through to the Notes title. For example, a restored
        ' value of "pnlRFI" gives "RFIs", and Nothing gives "Notes".
        Select Case hdnPanelToShow.Value
            Case "pnlNotes"
                lblcurrentform.InnerHtml = "Notes"
            Case "pnlSubmitals"
                lblcurrentform.InnerHtml = "Submittals"
            Case "pnlDrawing"
                lblcurrentform.InnerHtml = "Drawings"
            Case "pnlRFI"
                lblcurrentform.InnerHtml = "RFIs"
            Case Else
                lblcurrentform.InnerHtml = "Notes"

        End Select
    End Sub
    ''' <summary>
    ''' Builds three autocomplete lists and stores them in the session under the keys that the
    ''' client GetItems calls name. Each row's text is "description |. id", so the client can split
    ''' the label from the id on " |. ". Any failure is swallowed, which leaves the previous session
    ''' values in place.
    ''' </summary>
    Private Sub fillAjaxSessions()
        Dim strsql As String
        Dim pid As String
        Try
            pid = Session("pid").ToString
            strsql = ""
            ' Value list 7 feeds the note type box and value list 14 feeds the drawing status box.
            ' DISTINCT removes repeated description and id pairs.
            strsql = "SELECT distinct description + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))  as ID From value_lists_values where vl_id='7';"
            Session("Note_Description_ajax") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), strsql, 0, 4, CInt(Session("MaximumRecords")), True)
            strsql = ""
            strsql = "SELECT distinct description + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))  as ID From value_lists_values where vl_id='14';"
            Session("DrawingStatus_ajax") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), strsql, 0, 4, CInt(Session("MaximumRecords")), True)
            strsql = ""
            ' Only active project contacts with ol_client_id 1 are offered. The contact id goes
            ' after the separator, which matches the id later parsed from Hidden_Contact_Name.
            strsql = "SELECT C.contact_name + ' |. ' +  CAST(PC.contact_id AS VARCHAR(100))  as ID From project_contact PC  inner join contact C on PC.contact_id=C.contact_id where PC.project_id='" & pid & "' "
            strsql += "AND PC.ol_client_id = 1 AND PC.is_active = 1;"
            Session("Project_Contact_ajax") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), strsql, 0, 4, CInt(Session("MaximumRecords")), True)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Rebinds the filter dropdowns for one log, or for all of them. The argument must be exactly
    ''' "All", "Notes", "Submittals" or "Drawings". Any other text, including the empty default,
    ''' binds nothing. Each list holds only values that actually occur on this project's records.
    ''' </summary>
    Private Sub fp_fillCombo(Optional ByVal _Log As String = "")
        Dim strsql As String
        Dim pid As String
        Dim dt As DataTable
        Dim dr As DataRow
        Try
            pid = Session("pid").ToString

            strsql = ""
            dt = New DataTable
            If _Log = "All" Or _Log = "Notes" Then
                strsql = "SELECT DISTINCT UT.clc_user_name,N.created_by_id FROM note N"
                strsql = strsql & " INNER JOIN user_table UT ON N.created_by_id = UT.user_id"
                strsql = strsql & " INNER JOIN note_project NP ON N.note_id = NP.note_id"
                strsql = strsql & " WHERE NP.project_id='" & pid & "'"
                strsql = strsql & " AND N.ol_client_id = 1"
                strsql = strsql & " ORDER BY UT.clc_user_name ASC"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)

                ' A blank row is inserted at index 0, with text "" and an empty Guid as value. The
                ' first item is therefore blank, and the fill methods skip a filter whenever the
                ' selected item's text is "".
                dr = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = ""
                dt.Rows.InsertAt(dr, 0)

                ' Text shows the user name and the value holds the creator id. fp_FillGridNotes
                ' compares that id with N.created_by_id.
                ddlCreatedBy.DataSource = dt
                ddlCreatedBy.DataTextField = "clc_user_name"
                ddlCreatedBy.DataValueField = "created_by_id"
                ddlCreatedBy.DataBind()
                dt.Dispose()
                strsql = ""
                ' The note type list uses the value list id as its value. fp_FillGridNotes,
                ' however, filters on the selected item's text against clc_note_type.
                strsql = "SELECT DISTINCT VLV.description,VLV.vl_values_id FROM note N"
                strsql = strsql & " INNER JOIN value_lists_values VLV ON N.pref_note_type_id = VLV.vl_values_id"
                strsql = strsql & " INNER JOIN note_project NP ON N.note_id = NP.note_id"
                strsql = strsql & " WHERE NP.project_id='" & pid & "'"
                strsql = strsql & " AND N.ol_client_id = 1"
                strsql = strsql & " ORDER BY VLV.description ASC"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
                dr = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = ""
                dt.Rows.InsertAt(dr, 0)
                ddlLogType.DataSource = dt
                ddlLogType.Items.Add("")
                ddlLogType.DataTextField = "description"
                ddlLogType.DataValueField = "vl_values_id"
                ddlLogType.DataBind()
                dt.Dispose()
            End If


            If _Log = "All" Or _Log = "Submittals" Then
                strsql = ""
                ' The submittal type value is the submittal's own submittal_type_id, which the
                ' join shows equals the value list id.
                strsql = "SELECT DISTINCT VLV.description,S.submittal_type_id FROM submittal S INNER JOIN submittal_project SP ON S.submittal_id = SP.submittal_id INNER JOIN value_lists_values VLV ON S.submittal_type_id = VLV.vl_values_id WHERE SP.project_id = '" & pid & "' AND S.ol_client_id = 1 ORDER BY VLV.description ASC;"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
                dr = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = ""
                dt.Rows.InsertAt(dr, 0)
                ddlFilterSubmittalType.DataSource = dt
                ddlFilterSubmittalType.DataTextField = "description"
                ddlFilterSubmittalType.DataValueField = "submittal_type_id"
                ddlFilterSubmittalType.DataBind()
                dt.Dispose()

                strsql = ""
                ' The status list is built from statuses in use on this project's submittals, and
                ' its value is compared with S.status_id.
                strsql = "SELECT DISTINCT VLV.description,VLV.vl_values_id FROM submittal S INNER JOIN submittal_project SP ON S.submittal_id = SP.submittal_id INNER JOIN value_lists_values VLV ON S.status_id = VLV.vl_values_id WHERE SP.project_id = '" & pid & "'  AND S.ol_client_id = 1 ORDER BY VLV.description ASC;"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
                dr = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = ""
                dt.Rows.InsertAt(dr, 0)
                ddlFilterSubmittalStatus.DataSource = dt
                ddlFilterSubmittalStatus.DataTextField = "description"
                ddlFilterSubmittalStatus.DataValueField = "vl_values_id"
                ddlFilterSubmittalStatus.DataBind()
                ddlFilterSubmittalStatus.Dispose()

            End If


            If _Log = "All" Or _Log = "Drawings" Then
                strsql = ""
                ' Drawing creators are listed by name and matched on created_by_id. The table name
                ' is bracketed in this query.
                strsql = "SELECT DISTINCT U.clc_user_name , D.created_by_id  FROM drawing D INNER JOIN [user_table] U ON D.created_by_id = U.user_id INNER JOIN drawing_project DP ON D.drawing_id = DP.drawing_id WHERE DP.project_id = '" & pid & "' AND D.ol_client_id = 1 ORDER BY u.clc_user_name ASC;"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
                dr = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = ""
                dt.Rows.InsertAt(dr, 0)
                ddlDrwingBy.DataSource = dt
                ddlDrwingBy.DataTextField = "clc_user_name"
                ddlDrwingBy.DataValueField = "created_by_id"
                ddlDrwingBy.DataBind()
                ddlDrwingBy.Dispose()

                strsql = ""
                ' Drawing statuses in use on the project are listed with the value list id, which
                ' fp_FillGridDrawings compares with D.status_id.
                strsql = "SELECT DISTINCT VLV.description,VLV.vl_values_id FROM drawing D INNER JOIN drawing_project DP ON D.drawing_id = DP.drawing_id INNER JOIN value_lists_values VLV ON D.status_id = VLV.vl_values_id WHERE DP.project_id = '" & pid & "' AND D.ol_client_id = 1 ORDER BY VLV.description ASC;"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
                dr = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = ""
                dt.Rows.InsertAt(dr, 0)
                ddlDrawingStatus.DataSource = dt
                ddlDrawingStatus.DataTextField = "description"
                ddlDrawingStatus.DataValueField = "vl_values_id"
                ddlDrawingStatus.DataBind()
                ddlDrawingStatus.Dispose()

            End If

        Catch ex As Exception
        End Try
    End Sub
#Region "grid notes"
    ''' <summary>
    ''' Queries the notes linked to the current project, narrowed by the permission string, date
    ''' range, creator, type and saved sort. It binds the result to the notes grid and hands the
    ''' same table to Search. It also resets the entry date and start time boxes to the client's
    ''' date or the server's current time.
    ''' </summary>
    Private Sub fp_FillGridNotes()

        Dim sqlstr As String
        Dim pid As String
        Dim dto, dto1 As Date
        Dim sFromDte As String
        Dim sToDte As String
        Dim _dt As DataTable
        Try
            pid = Session("pid").ToString

            sqlstr = "SELECT  n.note_id,n.create_date,"
            ' Style 100 renders as text ending in a time such as "10:05AM". The rightmost 7
            ' characters keep just that time for the create_Time column.
            sqlstr = sqlstr & "right(convert(varchar,n.create_date,100),7) as create_Time,n.created_by_id,ut.clc_user_name, "
            sqlstr = sqlstr & "n.clc_note_type,n.clc_contact_name,convert(nvarchar,n.note_comment)as note_comment,vlv.description from note n "
            sqlstr = sqlstr & "LEFT OUTER JOIN [user_table] ut on n.created_by_id=ut.user_id "
            sqlstr = sqlstr & "LEFT OUTER JOIN note_project np on n.note_id=np.note_id "
            ' The INNER JOIN to project means only notes whose link points at an existing project
            ' are returned, despite the outer join before it.
            sqlstr = sqlstr & "INNER JOIN project p ON np.project_id=p.project_id "
            sqlstr = sqlstr & "Left Outer Join value_lists_values vlv on vlv.vl_values_id=n.pref_note_type_id "
            sqlstr = sqlstr & "WHERE np.project_id='" & pid & "'"
            ' When position 38 is "0", only notes created by the current user are listed.
            If Session("ProjectSec")(38) = "0" Then
                sqlstr = sqlstr & " AND n.created_by_id='" & Session("gs_user_id").ToString & "'"
            End If
            ' The date filter applies only when both boxes are filled. One filled box alone is
            ' ignored.
            If txtLogFrom.Text <> String.Empty And txtLogTo.Text <> String.Empty Then
                dto = AOCulture.gf_ConvertToSystemDate(txtLogFrom.Text)
                ' Dates are written as zero-padded year/month/day. For example, month 3 and day 7
                ' give "03" and "07", matching style 111 of the converted create_date. The BETWEEN
                ' then compares strings of equal shape, so text order equals date order and the
                ' time of day is ignored.
                sFromDte = CStr(Year(dto)) & "/" & Month(dto).ToString("00") & "/" & Day(dto).ToString("00")
                dto1 = AOCulture.gf_ConvertToSystemDate(txtLogTo.Text)
                sToDte = CStr(Year(dto1)) & "/" & Month(dto1).ToString("00") & "/" & Day(dto1).ToString("00")
                sqlstr = sqlstr & " AND convert(varchar(50),N.create_date,111) BETWEEN '" & sFromDte & "' AND '" & sToDte & "'"

            End If
            If ddlCreatedBy.SelectedItem.Text <> "" Then
                ' Single quotes in the selected value are doubled before it is placed inside the
                ' quoted literal.
                sqlstr = sqlstr & " AND N.created_by_id = '" & ddlCreatedBy.SelectedItem.Value.Replace("'", "''") & "'"
            End If
            If ddlLogType.SelectedItem.Text <> "" Then
                ' The type filter matches the stored note type text, not the id held as the list
                ' value.
                sqlstr = sqlstr & " AND N.clc_note_type = '" & ddlLogType.SelectedItem.Text.Replace("'", "''") & "'"
            End If
            If Me.ViewState("sortNotesBy") IsNot Nothing Then
                ' The sort text comes from ViewState. It is either set by fp_Sort or restored by
                ' fp_getGridSortOrder, with "description ASC" as the default.
                sqlstr = sqlstr + "ORDER By " + CStr(Me.ViewState("sortNotesBy")) + ""
            End If

            _dt = New DataTable
            _dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sqlstr)
            grid.DataSource = _dt
            grid.DataBind()

            ' The bound table is also kept by Search, so other code works on the rows currently
            ' shown.
            Search.SearchedDataTable = _dt

            ' Session("ClientDate"), when present, supplies both the entry date and the hh:mm tt
            ' start time. Otherwise the server clock is used. These boxes are reset on every
            ' refill, including after filtering or sorting.
            If Session("ClientDate") IsNot Nothing Then
                txt_date_Entry.Text = CStr(Session("ClientDate").Date)
            Else
                txt_date_Entry.Text = CStr(Date.Now)
            End If

            If Session("ClientDate") IsNot Nothing Then
                txt_Start.Text = String.Format("{0:hh:mm tt}", Session("ClientDate"))
            Else
                txt_Start.Text = CStr(TimeOfDay.ToString("hh:mm tt"))
            End If
        Catch ex As Exception
            ' If binding fails while on a later page, for example when a delete empties the last
            ' page and the DataGrid rejects the page index, the grid steps back one page and
            ' rebinds. On page 0 the error is dropped.
            If grid.CurrentPageIndex > 0 Then
                grid.CurrentPageIndex = grid.CurrentPageIndex - 1
                grid.DataBind()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' On the header row, each cell gets a "Sort by" tooltip using its column's header text. Each
    ''' data row gets client handlers on its delete and edit images, based on whether the current
    ''' user created the note.
    ''' </summary>
    Protected Sub grid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            Dim col As Integer = 0
            While (col < grid.Columns.Count)
                Dim tt As String = "Sort by " & grid.Columns(col).HeaderText
                Dim cell As TableCell
                cell = e.Item.Cells(col)
                cell.ToolTip = tt
                col = col + 1
            End While
        End If


        If Not e.Item.ItemType = ListItemType.Footer And Not e.Item.ItemType = ListItemType.Header Then
            Dim noteid = e.Item.Cells(0).Text

            ' VB gives And priority over Or, so the test is (own note And position 36 is "0") Or
            ' (other's note And position 37 is "0"). The creator comes from the row's hdnuserid
            ' hidden field. grid_DeleteCommand repeats the same rule on the server.
            If Session("ProjectSec")(36) = "0" And Session("gs_user_id") = CType(e.Item.FindControl("hdnuserid"), HiddenField).Value Or Session("ProjectSec")(37) = "0" And Not Session("gs_user_id") = CType(e.Item.FindControl("hdnuserid"), HiddenField).Value Then
                CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Notes','Notes');return false;")
            Else
                CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this note?')")
            End If

            ' Positions 39 and 40 govern opening a note, for own notes and for others' notes. When
            ' blocked, the click shows the security message and returns false, so no window opens.
            If Session("ProjectSec")(39) = "0" And Session("gs_user_id") = CType(e.Item.FindControl("hdnuserid"), HiddenField).Value Or Session("ProjectSec")(40) = "0" And Not Session("gs_user_id") = CType(e.Item.FindControl("hdnuserid"), HiddenField).Value Then
                CType(e.Item.FindControl("btnEditNote"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Notes ','Notes');return false;")

            Else

                ' The detail window gets the note id from cell 0 and the creator id from the
                ' hidden field, plus a cancel target that returns to the Notes panel of this tab.
                CType(e.Item.FindControl("btnEditNote"), Image).Attributes.Add("onclick", "window.open('ProjectNotesDetailview.aspx?Page=Project&LogPage=Project&cancel=logsTab^^Notes&noteID=" & noteid & "&createUserID=" & CType(e.Item.FindControl("hdnuserid"), HiddenField).Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")
            End If

        End If

    End Sub
    ''' <summary>
    ''' Hooks three text boxes to the client autocomplete, using the session lists from
    ''' fillAjaxSessions. A value containing '[' is cleared before lookup, and the browser's own
    ''' autocomplete is turned off so only the custom list appears. Finally the entry date box gets
    ''' the culture date-time format.
    ''' </summary>
    Private Sub fp_AddAttributes()
        Try
            txtType.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Note_Description_ajax',false)")
            txtType.Attributes.Add("autocomplete", "off")
            txtType.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Note_Description_ajax',false);")


            txt_Contact_Name.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Contact_ajax',false)")
            txt_Contact_Name.Attributes.Add("autocomplete", "off")
            txt_Contact_Name.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Project_Contact_ajax',false);")

            txtstatus.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'DrawingStatus_ajax',false)")
            txtstatus.Attributes.Add("autocomplete", "off")
            txtstatus.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'DrawingStatus_ajax',false);")


            AOCulture.gf_ApplyFormat(AOCulture.Format.DateTime, txt_date_Entry)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs after all postback events, so the client attributes are applied to every rendered
    ''' response. This includes responses where an event handler rebound or cleared controls.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Try
            fp_AddAttributes()
            ' When position 41 is "0", the add drawing button shows the security message and
            ' cancels the postback. Otherwise the submit goes ahead only if IsValidTime accepts
            ' txt_Start.
            If Session("ProjectSec")(41) = "0" Then
                btnAddDrawing.Attributes.Add("OnClick", "javascript: ShowSecurityMessage('Create Drawings', 'Drawings'); return false;")
            Else
                btnAddDrawing.Attributes.Add("OnClick", "javascript: return IsValidTime('txt_Start')")
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Changing only the end date refreshes the notes grid. The start box alone causes no refresh.
    ''' </summary>
    Protected Sub txtLogTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLogTo.TextChanged
        Try
            fp_FillGridNotes()
        Catch ex As Exception
        End Try
    End Sub


    Protected Sub ddlLogType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlLogType.SelectedIndexChanged
        Try
            fp_FillGridNotes()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub grid_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grid.SortCommand
        fp_Sort(e)
    End Sub


    ''' <summary>
    ''' Works out the new notes sort and records it. The result is saved as a per-user setting and
    ''' copied to the ViewState key that fp_FillGridNotes reads, and then the grid is re-queried.
    ''' The fs_LastSort keys are shared with the submittal, drawing and RFI sort handlers.
    ''' </summary>
    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)

        ' The first pass toggles the direction: the same field as last time flips ASC and DESC,
        ' and a new field starts at DESC. The header-class loop below can overwrite this result.
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortByNotes") = e.SortExpression.ToString + " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortByNotes") = e.SortExpression.ToString + " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortByNotes") = e.SortExpression.ToString + " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If

        'update grid style
        Dim i As Integer
        Dim errButton As String
        Dim errCssClass As String

        ' The loop starts at column 1, so column 0 never has its header style changed. Columns
        ' without a sort expression are skipped.
        For i = 1 To grid.Columns.Count - 1
            If grid.Columns(i).SortExpression = "" Then
                Continue For
            End If
            ' The direction comes from the clicked column's current header class. No sort or ASC
            ' turns into DESC, and DESC turns into ASC. For example, the first click on a column
            ' marked gridHeaderNoSort gives "create_date DESC", and the next click gives
            ' "create_date ASC". Every other sortable column is reset to gridHeaderNoSort.
            If e.SortExpression = grid.Columns(i).SortExpression Then 'this button was clicked
                If grid.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grid.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortByNotes") = e.SortExpression.ToString + " DESC"
                ElseIf grid.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grid.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortByNotes") = e.SortExpression.ToString + " DESC"
                ElseIf grid.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grid.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    errButton = i & "|" & "gridHeaderSortASC"
                    Me.ViewState("sortByNotes") = e.SortExpression.ToString + " ASC"
                Else
                    grid.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                grid.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        Dim errsettings As String
        errsettings = "ProjectNotesSortOrder" & "|" & Session("gs_user_Id").ToString
        ' The stored setting is "column|class|sort". For example, column 3 sorted descending is
        ' saved as "3|gridHeaderSortDESC|create_date DESC", keyed by "ProjectNotesSortOrder|" plus
        ' the user id. fp_getGridSortOrder splits it back on "|".
        errCssClass = errButton & "|" & CStr(Me.ViewState("sortByNotes"))
        gf_WriteSettings("", errsettings, errCssClass)


        Me.ViewState("sortNotesBy") = Me.ViewState("sortByNotes")
        fp_FillGridNotes()
    End Sub

    ''' <summary>
    ''' Deletes a note only after checking ownership and permission on the server. The creator id is
    ''' read from the database with a parameter instead of trusting the row, and the ids are
    ''' compared case-insensitively. When the check blocks the delete, the handler exits without any
    ''' message.
    ''' </summary>
    Private Sub grid_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grid.DeleteCommand
        Try
            Dim blNote As note
            Dim blNoteid As Guid
            Dim pid As Guid
            Dim blNotecontact As note_contact
            Dim blnoteproject As note_project

            pid = Guid.Parse(CStr(Session("pid")))
            blNoteid = Guid.Parse(e.Item.Cells(0).Text)
            Dim lo_SqlNative As New SQLNative
            lo_SqlNative.AddParameter("@note_id", SqlDbType.UniqueIdentifier, blNoteid)
            Dim creatorId As String = lo_SqlNative.ExecuteScalar("SELECT created_by_id FROM note WHERE note_id=@note_id;") & ""
            Dim isOwn As Boolean = String.Equals(creatorId, CStr(Session("gs_user_id")), StringComparison.OrdinalIgnoreCase)
            If isOwn And Session("ProjectSec")(36) = "0" Or Not isOwn And Session("ProjectSec")(37) = "0" Then
                Exit Sub
            End If
            blNote = New note
            blNotecontact = New note_contact
            blnoteproject = New note_project
            ' The note, its contact link and its project link are removed in that order. The
            ' contact delete also takes the current user id.
            blNote.Delete_note(blNoteid)
            blNotecontact.Delete_note_contact(blNoteid, Guid.Parse(CStr(Session("gs_user_id"))))
            blnoteproject.Delete_note_project(blNoteid, pid.ToString)

            ' The grid is refilled first so that PageCount reflects the remaining rows. When they
            ' fit on one page, the index is forced to 0 and the grid is refilled again.
            fp_FillGridNotes()
            If grid.PageCount = 1 Then
                grid.CurrentPageIndex = 0
                fp_FillGridNotes()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Moves the notes grid to the requested page and re-queries. Paging keeps the current filters
    ''' and sort because the fill reads them again.
    ''' </summary>
    Private Sub grid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grid.PageIndexChanged
        Try
            grid.CurrentPageIndex = e.NewPageIndex
            fp_FillGridNotes()
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub grid_SelectedIndexChanged(sender As Object, e As EventArgs) Handles grid.SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Creates a note from the entry form, together with its contact row and project link, all
    ''' sharing one new note_id. The type id comes from HiddenType and the contact id from
    ''' Hidden_Contact_Name, and both must parse as Guids. Any failure, such as an unparsable id or
    ''' date, shows an alert and leaves the form as it was.
    ''' </summary>
    Protected Sub bt_add_Click(sender As Object, e As EventArgs) Handles bt_add.Click
        Try
            Dim strPid As String
            Dim _note As note
            Dim _noteCnt As note_contact
            Dim _noteProject As note_project
            Dim dt As Date
            strPid = Session("pid").ToString
            _note = New note
            _note.clc_project_id = Guid.Parse(strPid)
            _note.note_id = Guid.NewGuid
            ' With an empty start time, the current time of day is attached to the entered date.
            ' Otherwise the date and the start text are joined and parsed together. For example, a
            ' date plus "09:30 AM" gives that day at 09:30.
            If txt_Start.Text = "" Then
                dt = AOCulture.gf_ConvertToSystemDate(txt_date_Entry.Text)
                _note.create_date = CDate(dt & " " & TimeOfDay)
            Else
                Dim t As Date = CDate(AOCulture.gf_ConvertToSystemDate(txt_date_Entry.Text) & " " & txt_Start.Text)
                _note.create_date = t
            End If
            _note.created_by_id = Guid.Parse(CStr(Session("gs_user_id")))
            _note.pref_note_type_id = Guid.Parse(HiddenType.Value)
            _note.note_comment = txtDescription.Text.Trim
            _note.ol_client_id = 1
            _note.modify_date = AOCulture.gf_ConvertToSystemDate(CStr(Date.Now))
            _note.modified_by_id = Guid.Parse(CStr(Session("gs_user_id")))
            _note.clc_project_name = Session("pname").ToString
            _note.clc_project_number = Session("pnum").ToString
            _note.clc_project_id = Guid.Parse(Session("pid").ToString)
            _note.clc_project_name_full = Session("pnum").ToString & " " & Session("pname").ToString
            _note.clc_note_type = txtType.Text

            _noteCnt = New note_contact
            _noteCnt.note_contact_id = Guid.NewGuid
            _noteCnt.note_id = _note.note_id
            ' The contact id and name are set only when the contact box has text. Otherwise the
            ' note_contact row is inserted without a contact id.
            If txt_Contact_Name.Text.Trim <> "" Then
                _noteCnt.contact_id = Guid.Parse(Hidden_Contact_Name.Value)
                _note.clc_contact_name = txt_Contact_Name.Text
            End If
            _noteCnt.ol_client_id = CType(Session("gs_ol_client"), Short)

            _noteProject = New note_project
            _noteProject.note_project_id = Guid.NewGuid
            _noteProject.note_id = _note.note_id
            _noteProject.project_id = Guid.Parse(strPid)
            _noteProject.ol_client_id = CType(Session("gs_ol_client"), Short)

            ' Insertion follows the same order as the ids were assigned: note, then contact, then
            ' project link.
            _note.Insert_note()
            _noteCnt.Insert_note_contact()
            _noteProject.Insert_note_project()
            ' After saving, the grid is refreshed, the entry boxes are cleared, and the notes
            ' dropdowns are rebuilt so a new creator or type appears in the filters.
            fp_FillGridNotes()
            clear_ctrls_notes()
            fp_fillCombo("Notes")
        Catch ex As Exception
            ClientScript.RegisterStartupScript(Me.GetType(), "noteAddError", "alert('The note could not be saved.');", True)
        End Try
    End Sub
#End Region
#Region "grid submitals"

#Region "Grid submittals"
    ''' <summary>
    ''' Queries the submittals linked to the current project, joined to their events and to the type
    ''' and status descriptions. It applies the permission, date, status, type and sort settings and
    ''' binds the result. The project id is also placed in a hidden field for client use.
    ''' </summary>
    Private Sub fp_FillGridSubmitals()
        Dim pid As String
        Dim strsql As String
        Dim dt As DataTable
        Dim sFromDte As String
        Dim sToDte As String
        Try
            pid = Session("pid").ToString
            hdnProjectIDForSBMTL.Value = pid
            ' The LEFT JOIN to event keeps submittals that have no event. DISTINCT collapses rows
            ' only when every selected column matches, so a submittal with several distinct events
            ' still appears once per event.
            strsql = "SELECT  DISTINCT(S.submittal_id), S.created_by_id, E.event_date,E.clc_eventstatus,VLV.description as Type,VLV2.description as status,S.submittal_nr,S.clc_event_description, S.submittal_type_id, S.csi_nr, E.description, S.status_id, S.status_date "
            strsql = strsql & "FROM submittal S "
            strsql = strsql & "INNER JOIN submittal_project SP "
            strsql = strsql & "ON S.submittal_id = SP.submittal_id "
            strsql = strsql & "LEFT JOIN event E ON S.submittal_id = E.submittal_id "
            strsql = strsql & "LEFT JOIN value_lists_values VLV ON S.submittal_type_id = VLV.vl_values_id "
            strsql = strsql & "LEFT JOIN value_lists_values VLV2 ON S.status_id = VLV2.vl_values_id "
            strsql = strsql & "WHERE SP.project_id='" & pid & "' "
            strsql = strsql & "AND S.ol_client_id =1 "
            ' When position 50 is "0", the list is limited to submittals created by the current
            ' user.
            If Session("ProjectSec")(50) = "0" Then
                strsql = strsql & "AND S.created_by_id='" & Session("gs_user_id").ToString & "' "
            End If
            If txtFilterSubmittalFrom.Text <> String.Empty And txtFilterSubmittalTo.Text <> String.Empty Then
                ' Unlike the notes filter, these dates are not zero-padded. For example, month 3
                ' becomes "3". They are compared directly with S.status_date rather than with a
                ' converted string.
                sFromDte = Year(AOCulture.gf_ConvertToSystemDate(txtFilterSubmittalFrom.Text)) & "/" & Month(AOCulture.gf_ConvertToSystemDate(txtFilterSubmittalFrom.Text)) & "/" & Day(AOCulture.gf_ConvertToSystemDate(txtFilterSubmittalFrom.Text))
                sToDte = Year(AOCulture.gf_ConvertToSystemDate(txtFilterSubmittalTo.Text)) & "/" & Month(AOCulture.gf_ConvertToSystemDate(txtFilterSubmittalTo.Text)) & "/" & Day(AOCulture.gf_ConvertToSystemDate(txtFilterSubmittalTo.Text))

                strsql = strsql & "AND S.status_date BETWEEN '" & sFromDte & "' AND '" & sToDte & "'"

            End If
            If ddlFilterSubmittalStatus.SelectedItem.Text <> "" Then
                ' The status and type filters compare the selected ids, with quotes doubled. A
                ' blank first item skips each filter.
                strsql = strsql & "AND S.status_id = '" & ddlFilterSubmittalStatus.SelectedItem.Value.Replace("'", "''") & "' "
            End If

            If ddlFilterSubmittalType.SelectedItem.Text <> "" Then
                strsql = strsql & "AND S.submittal_type_id = '" & ddlFilterSubmittalType.SelectedItem.Value.Replace("'", "''") & "' "
            End If
            If Me.ViewState("sortSubmittalsBy") IsNot Nothing Then
                strsql = strsql + "ORDER By " + CStr(Me.ViewState("sortSubmittalsBy")) + ""
            End If
            dt = New DataTable

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)

            gridsubmitals.DataSource = dt
            gridsubmitals.DataBind()

        Catch ex As Exception
            ' On a bind failure past page 0, the grid steps back one page and rebinds, as the
            ' notes grid does.
            If gridsubmitals.CurrentPageIndex > 0 Then
                gridsubmitals.CurrentPageIndex = gridsubmitals.CurrentPageIndex - 1
                gridsubmitals.DataBind()
            End If
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Removes a submittal and its dependent rows: the project link, status history, contacts and
    ''' every linked event. The submittal id is read from cell 0 of the clicked row. Any failure
    ''' stops the sequence at that step without a message.
    ''' </summary>
    Private Sub gridsubmitals_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridsubmitals.DeleteCommand
        Try

            Dim pid As Guid
            Dim subid As Guid

            Dim blSubmittal As submittal
            Dim dt As DataTable
            Dim blsubproj As submittal_project
            Dim blsubstatus As submittal_status_history
            Dim SubProjID As String
            Dim blsubcontact As submittal_contact
            Dim strsql As String

            Dim _Event As clsEvents

            pid = Guid.Parse(CStr(Session("pid")))
            subid = Guid.Parse(e.Item.Cells(0).Text)

            blSubmittal = New submittal
            blsubproj = New submittal_project
            blSubmittal.Delete_submittal(subid)
            ' The link row is found by submittal id after the submittal itself has been deleted.
            ' An empty result means there is no link, and that delete is skipped.
            strsql = "SELECT submittal_project_id FROM submittal_project WHERE submittal_id='" & subid.ToString & "' "
            SubProjID = gf_ExecuteQueryScalar(strsql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If SubProjID <> "" Then
                blsubproj.Delete_submittal_project(Guid.Parse(SubProjID))
            End If

            blsubstatus = New submittal_status_history
            blsubstatus.Delete_submittal_status_history(subid)

            blsubcontact = New submittal_contact
            blsubcontact.Delete_submittal_contact_By_SubmittalID(subid)

            strsql = "SELECT event_id FROM event WHERE submittal_id='" & subid.ToString & "';"
            dt = New DataTable

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
            ' Each event linked to the submittal is deleted one by one through clsEvents. With no
            ' events the loop does not run.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                _Event = New clsEvents
                Dim n As Integer
                For n = 0 To dt.Rows.Count - 1 Step 1
                    _Event.DeleteEntry(dt.Rows(n).Item("event_id"))
                Next
            End If

            fp_FillGridSubmitals()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds sort tooltips to the submittal header. For each data row it chooses between a blocked
    ''' message and the real handler for the edit and delete images, based on whether the current
    ''' user created the submittal.
    ''' </summary>
    Private Sub gridsubmitals_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridsubmitals.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            Dim col As Integer = 0
            While (col < gridsubmitals.Columns.Count)
                Dim tt As String = "Sort by " & gridsubmitals.Columns(col).HeaderText
                Dim cell As TableCell
                cell = e.Item.Cells(col)
                cell.ToolTip = tt
                col = col + 1
            End While
        End If


        If Not e.Item.ItemType = ListItemType.Footer And Not e.Item.ItemType = ListItemType.Header Then
            'get these values from hidden go
            Dim subid As String
            Dim subcreateid As String

            subid = e.Item.Cells(0).Text
            ' The creator id is read from cell 11 by position. Adding, removing or reordering grid
            ' columns would change which value is compared here.
            subcreateid = e.Item.Cells(11).Text
            ' Positions 51 and 52 govern opening a submittal, for own and for others' rows. When
            ' allowed, the detail window opens with the submittal and creator ids.
            If Session("ProjectSec")(51) = "0" And Session("gs_user_id").ToString = subcreateid Or Session("ProjectSec")(52) = "0" And Not Session("gs_user_id").ToString = subcreateid Then
                CType(e.Item.FindControl("cmd_EditSubmittal"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Submittal','Submittal');return false;")

            Else
                CType(e.Item.FindControl("cmd_EditSubmittal"), Image).Attributes.Add("onclick", "window.open('ProjectSubmittalDetailview.aspx?Page=Project&LogPage=Project&cancel=logsTab^^Submitals&submittalID=" & subid & "&createUserID=" & subcreateid & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=666,width=1108,left=80,top=10');")
            End If


            ' Positions 48 and 49 govern deleting. The message names the personal case whenever
            ' position 48 is "0", even if the block actually came from the others rule at position
            ' 49.
            If Session("ProjectSec")(48) = "0" And Session("gs_user_id") = subcreateid Or Session("ProjectSec")(49) = "0" And Not Session("gs_user_id") = subcreateid Then
                If Session("ProjectSec")(48) = "0" Then
                    CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Submittal (Personal)','Submittal');return false;")
                Else
                    CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Submittal (Others)','Submittal');return false;")
                End If
            Else
                CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this submittal?')")
            End If


        End If
    End Sub
#End Region
#Region "grid drawing"
    ''' <summary>
    ''' Queries the drawings linked to the current project, with creator name and status
    ''' description. It applies the permission, issue-date, status, creator and sort settings and
    ''' binds the result to the drawing grid.
    ''' </summary>
    Private Sub fp_FillGridDrawings()
        Dim dt As DataTable
        Dim strsql As String
        Dim pid As String

        Dim sFromDte As String
        Dim sToDte As String
        Try

            pid = Session("pid").ToString


            strsql = "SELECT D.drawing_id, D.drawing_nr, D.clc_project_number,D.clc_project_name,D.create_date,D.latest_revision, D.title,D.created_by_id, D.status_id,VLV.description, D.date_issued,D.comments,D.clc_project_name_full,D.status_id,ut.clc_user_name FROM drawing D INNER JOIN drawing_project DP ON D.drawing_id = DP.drawing_id LEFT OUTER JOIN [user_table] ut on D.created_by_id=ut.user_id LEFT JOIN value_lists_values VLV ON D.status_id=VLV.vl_values_id WHERE D.ol_client_id =1 AND DP.project_id = '" & Session("pid") & "'"
            ' When position 44 is "0", only drawings created by the current user are listed.
            If Session("ProjectSec")(44) = "0" Then
                strsql = strsql & " AND D.created_by_id='" & Session("gs_user_id").ToString & "'"
            End If
            If txtFilterDrawingFrom.Text <> String.Empty And txtFilterDrawingTo.Text <> String.Empty Then
                sFromDte = Year(AOCulture.gf_ConvertToSystemDate(txtFilterDrawingFrom.Text)) & "/" & Month(AOCulture.gf_ConvertToSystemDate(txtFilterDrawingFrom.Text)) & "/" & Day(AOCulture.gf_ConvertToSystemDate(txtFilterDrawingFrom.Text))
                sToDte = Year(AOCulture.gf_ConvertToSystemDate(txtFilterDrawingTo.Text)) & "/" & Month(AOCulture.gf_ConvertToSystemDate(txtFilterDrawingTo.Text)) & "/" & Day(AOCulture.gf_ConvertToSystemDate(txtFilterDrawingTo.Text))
                ' The unpadded year/month/day strings are compared with date_issued, and the
                ' filter applies only when both boxes are filled.
                strsql = strsql & " AND D.date_issued BETWEEN '" & sFromDte & "' AND '" & sToDte & "'"
            End If
            If ddlDrawingStatus.SelectedItem.Text <> "" Then
                strsql = strsql & " AND D.status_id = '" & ddlDrawingStatus.SelectedItem.Value.Replace("'", "''") & "'"
            End If
            If ddlDrwingBy.SelectedItem.Text <> "" Then
                strsql = strsql & " AND D.created_by_id = '" & ddlDrwingBy.SelectedItem.Value.Replace("'", "''") & "'"
            End If
            If Me.ViewState("sortDrawingsBy") IsNot Nothing Then
                strsql = strsql + "ORDER By " + CStr(Me.ViewState("sortDrawingsBy")) + ""
            End If

            dt = New DataTable

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)


            gridDrawing.DataSource = dt
            gridDrawing.DataBind()

        Catch ex As Exception
            If gridDrawing.CurrentPageIndex > 0 Then
                gridDrawing.CurrentPageIndex = gridDrawing.CurrentPageIndex - 1
                gridDrawing.DataBind()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the drawing and then its project link, which is looked up by drawing id. An empty
    ''' lookup skips the link delete. Errors are swallowed silently.
    ''' </summary>
    Private Sub gridDrawing_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridDrawing.DeleteCommand
        Dim pid As Guid
        Dim drawingid As Guid

        Dim blDrawing As Records.drawing
        Dim blDrawingproj As drawing_project
        Dim DrawingProjID As String
        Dim strsql As String

        Try
            pid = Guid.Parse(CStr(Session("pid")))
            drawingid = Guid.Parse(e.Item.Cells(0).Text)

            blDrawing = New Records.drawing
            blDrawingproj = New drawing_project
            blDrawing.Delete_drawing(drawingid)
            strsql = "SELECT drawing_project_id FROM drawing_project WHERE drawing_id='" & drawingid.ToString & "' "
            DrawingProjID = gf_ExecuteQueryScalar(strsql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If DrawingProjID <> "" Then
                blDrawingproj.Delete_drawing_project(Guid.Parse(DrawingProjID), "")
            End If
            fp_FillGridDrawings()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The header tooltip here uses each cell's text rather than the column header text. Data rows
    ''' get edit and delete handlers based on the creator id in hdndrawinguserid.
    ''' </summary>
    Private Sub gridDrawing_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridDrawing.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            Dim col As Integer = 0
            While (col < gridDrawing.Columns.Count)
                Dim tt As String = "Sort by " & e.Item.Cells(col).Text
                Dim cell As TableCell
                cell = e.Item.Cells(col)
                cell.ToolTip = tt
                col = col + 1
            End While
        End If


        'set edit image link after databind

        If Not e.Item.ItemType = ListItemType.Footer And Not e.Item.ItemType = ListItemType.Header Then
            'get these values from hidden go

            Dim drawingid As String
            Dim drawingcreateid As String
            drawingid = e.Item.Cells(0).Text


            ' drawingcreateid is reused as the text of the blocked-action message, not as an id.
            drawingcreateid = ""

            ' Positions 45 and 46 govern editing. The message names the personal case first,
            ' because position 45 is tested first.
            If Session("ProjectSec")(45) = "0" And Session("gs_user_id") = CType(e.Item.FindControl("hdndrawinguserid"), HiddenField).Value Or Session("ProjectSec")(46) = "0" And Not Session("gs_user_id") = CType(e.Item.FindControl("hdndrawinguserid"), HiddenField).Value Then
                If Session("ProjectSec")(45) = "0" Then
                    drawingcreateid = "Edit Drawings (Personal)"
                ElseIf Session("ProjectSec")(46) = "0" Then
                    drawingcreateid = "Edit Drawings (Others)"
                End If

                CType(e.Item.FindControl("cmd_EditDrawing"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('" & drawingcreateid & "','Drawings');return false;")
            Else
                CType(e.Item.FindControl("cmd_EditDrawing"), Image).Attributes.Add("onclick", "window.open('ProjectDrawingDetailView.aspx?Page=Project&LogPage=Project&cancel=logsTab^^Drawing&drawingID=" & drawingid & "&createUserID=" & CType(e.Item.FindControl("hdndrawinguserid"), HiddenField).Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")
            End If


            ' Positions 42 and 43 govern deleting. Here the others case is named first, because
            ' position 43 is tested before 42.
            If Session("ProjectSec")(42) = "0" And Session("gs_user_id") = CType(e.Item.FindControl("hdndrawinguserid"), HiddenField).Value Or Session("ProjectSec")(43) = "0" And Not Session("gs_user_id") = CType(e.Item.FindControl("hdndrawinguserid"), HiddenField).Value Then
                If Session("ProjectSec")(43) = "0" Then
                    drawingcreateid = "Delete Drawings (Others)"
                ElseIf Session("ProjectSec")(42) = "0" Then
                    drawingcreateid = "Delete Drawings (Personal)"
                End If

                CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('" & drawingcreateid & "','Drawings');return false;")
            Else
                CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this link?');")
            End If
        End If
    End Sub
#End Region
#Region "grid RFI's"
    ''' <summary>
    ''' Queries the RFIs linked to the current project, with creator name. It applies the permission
    ''' and due-date settings and the saved sort, then binds the grid. No dropdown filters apply to
    ''' this grid.
    ''' </summary>
    Private Sub fp_FillGridRFI()
        Dim sqlstr As String
        Dim pid As String
        Dim dto, dto1 As Date
        Dim sFromDte As String
        Dim sToDte As String
        Dim _dt As DataTable
        Try
            pid = Session("pid").ToString.Trim

            sqlstr = "SELECT  r.rfi_id,r.date_received,r.clc_due_date,"
            sqlstr = sqlstr & "r.date_returned,ut.clc_user_name,r.created_by_id, "
            ' The description is cast to nvarchar(max) in the select list.
            sqlstr = sqlstr & "cast(r.description as nvarchar(max)) AS description from rfi r "
            sqlstr = sqlstr & "LEFT OUTER JOIN [user_table] ut on r.created_by_id = ut.user_id  "
            sqlstr = sqlstr & "LEFT OUTER join rfi_project rp on r.rfi_id = rp.rfi_id "
            sqlstr = sqlstr & "WHERE rp.project_id='" & pid & "'"
            ' When position 56 is "0", only RFIs created by the current user are listed.
            If Session("ProjectSec")(56) = "0" Then
                sqlstr = sqlstr & " AND r.created_by_id='" & Session("gs_user_id").ToString & "'"
            End If
            ' AndAlso skips the second box test when the first is empty. The dates are zero-padded
            ' to match style 111 of clc_due_date, as in the notes filter.
            If txtFilterRFIFrom.Text <> String.Empty AndAlso txtFilterRFITo.Text <> String.Empty Then
                dto = AOCulture.gf_ConvertToSystemDate(txtFilterRFIFrom.Text)
                sFromDte = CStr(Year(dto)) & "/" & Month(dto).ToString("00") & "/" & Day(dto).ToString("00")
                dto1 = AOCulture.gf_ConvertToSystemDate(txtFilterRFITo.Text)
                sToDte = CStr(Year(dto1)) & "/" & Month(dto1).ToString("00") & "/" & Day(dto1).ToString("00")
                sqlstr = sqlstr & " AND CONVERT(varchar(50),r.clc_due_date,111) BETWEEN '" & sFromDte & "' AND '" & sToDte & "'"
            End If
            If Me.ViewState("sortRFIBy") IsNot Nothing Then
                sqlstr = sqlstr + "ORDER By " + CStr(Me.ViewState("sortRFIBy")) + ""
            End If

            _dt = New DataTable
            _dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sqlstr)
            gridRFI.DataSource = _dt
            gridRFI.DataBind()
            ' The table is disposed after binding, once its rows have been written into the grid
            ' items. Nothing after this line uses it.
            _dt.Dispose()
        Catch ex As Exception
            If gridRFI.CurrentPageIndex > 0 Then
                gridRFI.CurrentPageIndex = gridRFI.CurrentPageIndex - 1
                gridRFI.DataBind()
            End If
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Changing the end date or either submittal dropdown re-queries the submittal grid with all
    ''' current filters.
    ''' </summary>
    Protected Sub txtFilterSubmittalTo_TextChanged(sender As Object, e As EventArgs) Handles txtFilterSubmittalTo.TextChanged
        fp_FillGridSubmitals()
    End Sub
    Protected Sub ddlFilterSubmittalStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFilterSubmittalStatus.SelectedIndexChanged
        fp_FillGridSubmitals()
    End Sub
    Protected Sub ddlFilterSubmittalType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFilterSubmittalType.SelectedIndexChanged
        fp_FillGridSubmitals()
    End Sub
    ''' <summary>
    ''' Changing the end date or either drawing dropdown re-queries the drawing grid.
    ''' </summary>
    Protected Sub txtFilterDrawingTo_TextChanged(sender As Object, e As EventArgs) Handles txtFilterDrawingTo.TextChanged
        fp_FillGridDrawings()
    End Sub
    Protected Sub ddlDrawingStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlDrawingStatus.SelectedIndexChanged
        fp_FillGridDrawings()
    End Sub
    Protected Sub ddlDrwingBy_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlDrwingBy.SelectedIndexChanged
        fp_FillGridDrawings()
    End Sub
    ''' <summary>
    ''' Saves a new drawing from the entry form and links it to the current project through a new
    ''' drawing_project row. The status id comes from Hiddenstatus and must parse as a Guid. On any
    ''' error an alert is shown, and the grid and form are left unchanged.
    ''' </summary>
    Protected Sub btnAddDrawing_Click(sender As Object, e As EventArgs) Handles btnAddDrawing.Click
        Try
            Dim blDrawing As Records.drawing
            Dim blDrawingproj As drawing_project

            blDrawing = New Records.drawing
            blDrawingproj = New drawing_project

            With blDrawing
                .drawing_id = Guid.NewGuid
                .drawing_nr = txtdrawing_no.Text
                .ol_client_id = 1
                .create_date = AOCulture.gf_ConvertToSystemDate(CStr(Date.Now))
                .date_issued = AOCulture.gf_ConvertToSystemDate(txtdate_issued.Text)
                .created_by_id = Guid.Parse(CStr(Session("gs_user_id")))
                .modified_by_id = Guid.Parse(CStr(Session("gs_user_id")))
                .clc_project_name = CStr(Session("pname"))
                .clc_project_number = CStr(Session("pnum"))
                .latest_revision = txtlatestrev.Text
                ' The full project name is the number and name joined by ": ", so number "P-100"
                ' and name "Tower" give "P-100: Tower".
                .clc_project_name_full = .clc_project_number & ": " & .clc_project_name
                .title = txttitle.Text
                .status_id = Guid.Parse(Hiddenstatus.Value)
                .Insert_drawing()
            End With

            ' The link row reuses the drawing_id just inserted. It is inserted only after
            ' Insert_drawing succeeds, because an exception there skips to the alert.
            With blDrawingproj
                .drawing_project_id = Guid.NewGuid
                .drawing_id = blDrawing.drawing_id
                .project_id = Guid.Parse(CStr(Session("pid")))
                .ol_client_id = 1
                .Insert_drawing_project()
            End With

            ' The grid is refreshed, the drawing form cleared, and the drawing dropdowns rebuilt
            ' so a new creator or status shows up in the filters.
            fp_FillGridDrawings()
            clear_ctrls_drawings()

            Call fp_fillCombo("Drawings")
        Catch ex As Exception
            ClientScript.RegisterStartupScript(Me.GetType(), "drawingAddError", "alert('The drawing could not be saved.');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Paging for the drawing and submittal grids sets the new index and re-queries with the
    ''' current filters and sort.
    ''' </summary>
    Protected Sub gridDrawing_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridDrawing.PageIndexChanged
        gridDrawing.CurrentPageIndex = e.NewPageIndex
        Call fp_FillGridDrawings()
    End Sub
    Private Sub gridsubmitals_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridsubmitals.PageIndexChanged
        gridsubmitals.CurrentPageIndex = e.NewPageIndex
        Call fp_FillGridSubmitals()
    End Sub

#Region "RFI's"
    ''' <summary>
    ''' Deletes an RFI, its linked event, its contacts and its project link, in that order. The
    ''' event id is fetched with a parameterized command on the session connection. ExecuteScalar
    ''' returns only the first matching event's id, and Nothing when there is none, and that value
    ''' is passed straight to DeleteEntry.
    ''' </summary>
    Private Sub gridRFI_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridRFI.DeleteCommand
        Try
            Dim pid As Guid
            Dim rfiid As Guid
            Dim blRFI As rfi
            Dim blevent As clsEvents
            Dim blrfiContact As rfi_contact
            Dim blrfiproj As rfi_project

            pid = Guid.Parse(CStr(Session("pid")))
            rfiid = Guid.Parse(e.Item.Cells(0).Text)
            blRFI = New rfi
            blevent = New clsEvents
            blrfiContact = New rfi_contact
            blrfiproj = New rfi_project
            blRFI.Delete_rfi(rfiid)
            Dim lo_Cmd As New SqlCommand("SELECT event_id FROM event WHERE rfi_id = @rfi_id;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            lo_Cmd.Parameters.AddWithValue("@rfi_id", rfiid)
            blevent.DeleteEntry(lo_Cmd.ExecuteScalar())
            blrfiContact.Delete_rfi_contact(rfiid)
            blrfiproj.Delete_rfi_project(rfiid)
            fp_FillGridRFI()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds sort tooltips to the RFI header. For each data row it picks the edit and delete click
    ''' handlers from positions 57/58 and 54/55, comparing the current user with hdnRFIuserid.
    ''' </summary>
    Private Sub gridRFI_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridRFI.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            Dim col As Integer = 0
            While (col < gridRFI.Columns.Count)
                Dim tt As String = "Sort by " & e.Item.Cells(col).Text
                Dim cell As TableCell
                cell = e.Item.Cells(col)
                cell.ToolTip = tt
                col = col + 1
            End While
        End If


        'set edit image link after databind
        If Not e.Item.ItemType = ListItemType.Footer And Not e.Item.ItemType = ListItemType.Header Then
            'get these values from hidden go
            Dim rfiid As String
            rfiid = e.Item.Cells(0).Text
            ' When the edit is allowed, the RFI detail window opens with the RFI id and creator
            ' id, and its cancel target returns to the RFI panel.
            If Session("ProjectSec")(57) = "0" And Session("gs_user_id") = CType(e.Item.FindControl("hdnRFIuserid"), HiddenField).Value Or Session("ProjectSec")(58) = "0" And Not Session("gs_user_id") = CType(e.Item.FindControl("hdnRFIuserid"), HiddenField).Value Then
                CType(e.Item.FindControl("cmd_EditRfi"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit RFI (Personal)','RFI');return false;")
            Else
                CType(e.Item.FindControl("cmd_EditRfi"), Image).Attributes.Add("onclick", "window.open('ProjectRFIDetailview.aspx?Page=Project&LogPage=Project&cancel=logsTab^^RFI&RFI_ID=" & rfiid & "&createUserID=" & CType(e.Item.FindControl("hdnRFIuserid"), HiddenField).Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")
            End If


            If Session("ProjectSec")(54) = "0" And Session("gs_user_id") = CType(e.Item.FindControl("hdnRFIuserid"), HiddenField).Value Or Session("ProjectSec")(55) = "0" And Not Session("gs_user_id") = CType(e.Item.FindControl("hdnRFIuserid"), HiddenField).Value Then
                ' The blocked delete reuses the same message text as the blocked edit.
                CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit RFI (Personal)','RFI');return false;")
            Else
                CType(e.Item.FindControl("cmd_deleteSlip"), Image).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this link?');")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears only the note entry fields after a save. The entry date and contact are kept, so
    ''' consecutive notes can reuse them.
    ''' </summary>
    Private Sub clear_ctrls_notes()
        txt_Start.Text = ""
        txtType.Text = ""
        txtDescription.Text = ""
    End Sub
    ''' <summary>
    ''' Clears the drawing entry fields after a save, including the visible status text. The issue
    ''' date and the hidden status id are kept.
    ''' </summary>
    Private Sub clear_ctrls_drawings()
        txtdrawing_no.Text = ""
        txttitle.Text = ""
        txtlatestrev.Text = ""
        txtstatus.Text = ""
    End Sub
    ''' <summary>
    ''' Changing the RFI end date re-queries the RFI grid, and any error is ignored.
    ''' </summary>
    Private Sub txtFilterRFITo_TextChanged(sender As Object, e As EventArgs) Handles txtFilterRFITo.TextChanged
        Try
            fp_FillGridRFI()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Re-queries the submittal grid first using the previous sort, then works out the new sort and
    ''' saves it. The in-memory table is re-sorted through a DataView and rebound, so the new order
    ''' shows without a second query. The ViewState key is updated so later fills use the new sort.
    ''' </summary>
    Private Sub gridsubmitals_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridsubmitals.SortCommand
        fp_FillGridSubmitals()
        ' The same toggle and header-class logic as fp_Sort runs, using the shared fs_LastSort
        ' keys. The header class of the clicked column has the final say on direction.
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortBySubmittal") = e.SortExpression.ToString + " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortBySubmittal") = e.SortExpression.ToString + " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortBySubmittal") = e.SortExpression.ToString + " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If

        'update grid style
        Dim i As Integer
        Dim errButton As String
        Dim errCssClass As String

        For i = 1 To gridsubmitals.Columns.Count - 1
            If gridsubmitals.Columns(i).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = gridsubmitals.Columns(i).SortExpression Then 'this button was clicked
                If gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortBySubmittal") = e.SortExpression.ToString + " DESC"
                ElseIf gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortBySubmittal") = e.SortExpression.ToString + " DESC"
                ElseIf gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    errButton = i & "|" & "gridHeaderSortASC"
                    Me.ViewState("sortBySubmittal") = e.SortExpression.ToString + " ASC"
                Else
                    gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                gridsubmitals.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        Dim errsettings As String
        ' The setting saved under "ProjectSubmittalsSortOrder|" plus the user id has the form
        ' "column|class|sort", which fp_getGridSortOrder reads on the next first load.
        errsettings = "ProjectSubmittalsSortOrder" & "|" & Session("gs_user_Id").ToString
        errCssClass = errButton & "|" & CStr(Me.ViewState("sortBySubmittal"))
        gf_WriteSettings("", errsettings, errCssClass)
        Me.ViewState("sortSubmittalsBy") = Me.ViewState("sortBySubmittal")


        Dim objDataTable As DataTable
        ' DataSource is still the DataTable set by the fill earlier in this request. It is Nothing
        ' if that fill failed before binding, in which case the re-sort is skipped.
        objDataTable = TryCast(Me.gridsubmitals.DataSource, DataTable)

        If Not objDataTable Is Nothing Then
            Dim dv As DataView
            dv = New DataView(objDataTable)
            dv.Sort = CStr(Me.ViewState("sortBySubmittal"))
            gridsubmitals.DataSource = dv
            gridsubmitals.DataBind()
        End If
    End Sub
    Private Sub gridRFI_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridRFI.PageIndexChanged
        gridRFI.CurrentPageIndex = e.NewPageIndex
        Call fp_FillGridRFI()
    End Sub
    ''' <summary>
    ''' Follows the submittal pattern for RFIs: query with the old sort, work out and persist the
    ''' new one, then re-sort the bound table in memory.
    ''' </summary>
    Private Sub gridRFI_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridRFI.SortCommand
        fp_FillGridRFI()
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortByRfi") = e.SortExpression.ToString + " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortByRfi") = e.SortExpression.ToString + " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortByRfi") = e.SortExpression.ToString + " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If
        'update grid style
        Dim i As Integer
        Dim errButton As String
        Dim errCssClass As String

        For i = 1 To gridRFI.Columns.Count - 1
            If gridRFI.Columns(i).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = gridRFI.Columns(i).SortExpression Then 'this button was clicked
                If gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortByRfi") = e.SortExpression.ToString + " DESC"
                ElseIf gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortByRfi") = e.SortExpression.ToString + " DESC"
                ElseIf gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    errButton = i & "|" & "gridHeaderSortASC"
                    Me.ViewState("sortByRfi") = e.SortExpression.ToString + " ASC"
                Else
                    gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                gridRFI.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        Dim errsettings As String
        errsettings = "ProjectRFISortOrder" & "|" & Session("gs_user_Id").ToString
        ' The saved setting has the form "column|class|sort" under "ProjectRFISortOrder|" plus the
        ' user id. The sort text also becomes the ViewState key read by fp_FillGridRFI.
        errCssClass = errButton & "|" & CStr(Me.ViewState("sortByRfi"))
        gf_WriteSettings("", errsettings, errCssClass)
        Me.ViewState("sortRFIBy") = Me.ViewState("sortByRfi")


        Dim objDataTable As DataTable
        objDataTable = TryCast(Me.gridRFI.DataSource, DataTable)

        If Not objDataTable Is Nothing Then
            Dim dv As DataView
            dv = New DataView(objDataTable)
            dv.Sort = CStr(Me.ViewState("sortByRfi"))
            gridRFI.DataSource = dv
            gridRFI.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Follows the same pattern for drawings: re-query with the old sort, toggle by header class,
    ''' persist, and rebind a sorted DataView of the fetched table.
    ''' </summary>
    Private Sub gridDrawing_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridDrawing.SortCommand
        fp_FillGridDrawings()
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("sortByDrawing") = e.SortExpression.ToString + " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("sortByDrawing") = e.SortExpression.ToString + " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("sortByDrawing") = e.SortExpression.ToString + " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If

        'update grid style
        Dim i As Integer
        Dim errButton As String
        Dim errCssClass As String

        For i = 1 To gridDrawing.Columns.Count - 1
            If gridDrawing.Columns(i).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = gridDrawing.Columns(i).SortExpression Then 'this button was clicked
                If gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortByDrawing") = e.SortExpression.ToString + " DESC"
                ElseIf gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    errButton = i & "|" & "gridHeaderSortDESC"
                    Me.ViewState("sortByDrawing") = e.SortExpression.ToString + " DESC"
                ElseIf gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    errButton = i & "|" & "gridHeaderSortASC"
                    Me.ViewState("sortByDrawing") = e.SortExpression.ToString + " ASC"
                Else
                    gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                gridDrawing.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        Dim errsettings As String
        errsettings = "ProjectDrawingsSortOrder" & "|" & Session("gs_user_Id").ToString
        errCssClass = errButton & "|" & CStr(Me.ViewState("sortByDrawing"))
        ' This persists "column|class|sort" under "ProjectDrawingsSortOrder|" plus the user id,
        ' the key fp_getGridSortOrder reads for this grid.
        gf_WriteSettings("", errsettings, errCssClass)
        Me.ViewState("sortDrawingsBy") = Me.ViewState("sortByDrawing")


        Dim objDataTable As DataTable
        objDataTable = TryCast(Me.gridDrawing.DataSource, DataTable)

        If Not objDataTable Is Nothing Then
            Dim dv As DataView
            dv = New DataView(objDataTable)
            dv.Sort = CStr(Me.ViewState("sortByDrawing"))
            gridDrawing.DataSource = dv
            gridDrawing.DataBind()
        End If
    End Sub

#End Region
#Region "get grid sort"

    ''' <summary>
    ''' Restores a grid's saved sort for the current user into the ViewState key that the matching
    ''' fill method reads, and marks the saved column's header class. With no saved setting the sort
    ''' defaults to "description ASC" and no header is styled. A parameter name outside the four
    ''' cases does nothing.
    ''' </summary>
    Private Sub fp_getGridSortOrder(ByVal grid_name As DataGrid, ByVal pParam As String)
        Try
            Dim tempVal As String
            Dim x_Pos As Integer
            Dim t_CssnName As String
            tempVal = ""
            t_CssnName = ""
            t_CssnName = pParam & "|" & Session("gs_user_Id").ToString
            tempVal = gf_GetSettings(tempVal, t_CssnName, "", "String")
            Select Case pParam
                Case "ProjectNotesSortOrder"
                    If tempVal = "" Then
                        Me.ViewState("sortNotesBy") = "description ASC"
                    Else

                        ' The setting splits on "|" into column index, header class and sort text.
                        ' For example, "2|gridHeaderSortASC|create_date ASC" sets the sort to
                        ' "create_date ASC" and gives column 2 the ASC class. A malformed value
                        ' throws, and the catch leaves the defaults.
                        Me.ViewState("sortNotesBy") = tempVal.Split("|")(2)
                        x_Pos = tempVal.Split("|")(0)
                        grid_name.Columns(x_Pos).HeaderStyle.CssClass = tempVal.Split("|")(1)
                    End If
                Case "ProjectSubmittalsSortOrder"
                    If tempVal = "" Then
                        Me.ViewState("sortSubmittalsBy") = "description ASC"
                    Else

                        Me.ViewState("sortSubmittalsBy") = tempVal.Split("|")(2)
                        x_Pos = tempVal.Split("|")(0)
                        grid_name.Columns(x_Pos).HeaderStyle.CssClass = tempVal.Split("|")(1)
                    End If
                Case "ProjectDrawingsSortOrder"
                    If tempVal = "" Then
                        Me.ViewState("sortDrawingsBy") = "description ASC"
                    Else

                        Me.ViewState("sortDrawingsBy") = tempVal.Split("|")(2)
                        x_Pos = tempVal.Split("|")(0)
                        grid_name.Columns(x_Pos).HeaderStyle.CssClass = tempVal.Split("|")(1)
                    End If
                Case "ProjectRFISortOrder"
                    If tempVal = "" Then
                        Me.ViewState("sortRFIBy") = "description ASC"
                    Else

                        Me.ViewState("sortRFIBy") = tempVal.Split("|")(2)
                        x_Pos = tempVal.Split("|")(0)
                        grid_name.Columns(x_Pos).HeaderStyle.CssClass = tempVal.Split("|")(1)
                    End If

            End Select
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' This button exists so client script can trigger a postback that refreshes only the notes
    ''' grid.
    ''' </summary>
    Protected Sub btndopostback_Click(sender As Object, e As EventArgs) Handles btndopostback.Click
        fp_FillGridNotes()
    End Sub
End Class
