' Runs a popup page that creates a new project, either from scratch for a chosen client contact or
' by copying a template project. The user picks a project type (billable, RFP, internal) or a
' template, then picks a client from a paged, searchable grid. The suggested project number comes
' from a counter stored in preferences, and the user can accept or edit it. On confirmation
' btnContClient_Click inserts the project through the shared obj field and seeds its team, phases
' with tasks, job codes, phase–job code links, billing settings, contact, address, custom fields,
' misc settings and document folders from preference tables. The phase, job code and task steps
' insert rows first and link parents in a second pass, and page state travels in ViewState keys
' and in Session values read by the detail page the opener is sent to.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web
Imports System.Math
Public Class ProjectAddNewProject
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Project being created. Add_New_Project fills it, and the later Add_ steps, the Session
    ''' values and fp_getPrefencesTemplateDocs read its id, number and name, so it must be filled
    ''' before any of them run in the same request.
    ''' </summary>
    Dim obj As New Project
    ''' <summary>
    ''' Rows of pref_document_template loaded by Add_Project_Documents and searched by
    ''' fp_getPrefencesTemplateDocs for each folder found while walking the template tree; it stays
    ''' empty until that load.
    ''' </summary>
    Private _dtPrefDocs As DataTable = New DataTable
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' A mismatch between the stored ID and the current session id is treated as an expired
            ' session. The timeout text is written and Response.End stops the request before any
            ' control is touched.
            If Session("ID") <> Session.SessionID Then
                MaintainScrollPositionOnPostBack = False
                gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                Response.End()
            End If

            ' Exposes the product flavor and mode to client script as hidden fields on every
            ' request.
            JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
            JS.RegisterHiddenField("hdnMode", gs_ProductMode)

            ' Only the first request loads the client and template grids. Postbacks keep the grid
            ' contents in view state, and the client list is also cached in ViewState for
            ' searching.
            If Not (Me.Page.IsPostBack) Then
                fill_client_data()
                ViewState("bedit") = False
                fill_project_template()
            End If

            ' The project name and number boxes stay hidden until a client contact is known,
            ' either from the contact path in fill_client_data or from a grid selection.
            If Hidden_Contact_Id.Value = "" Then
                txtprjName.Visible = False
                txtprjNo.Visible = False
                spanprjname.Visible = False
                spanprjno.Visible = False
            Else
                txtprjName.Visible = True
                txtprjNo.Visible = True
                spanprjname.Visible = True
                spanprjno.Visible = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Switches the page between template mode and project-type mode; btnContProject_Click calls it
    ''' after refreshing the suggested number.
    ''' </summary>
    Private Sub fp_SetPanels()
        Try
            ' Choosing any project type drops a template chosen earlier, so the template branch
            ' below runs only when no type radio is checked.
            If radBillable.Checked = True Or radInternal.Checked = True Or radRFP.Checked = True Then
                ViewState("Template_Project_Id") = Nothing
            End If
            ' Template mode shows the number and name boxes and displays the template message.
            If ViewState("Template_Project_Id") IsNot Nothing Then
                txtprjName.Visible = True
                txtprjNo.Visible = True
                spanprjname.Visible = True
                spanprjno.Visible = True
                divTemplateMsg.Style.Add("display", "block")

                If radBillable.Checked = True Or radInternal.Checked = True Or radRFP.Checked = True Then
                    grid.Visible = True
                    ViewState("Template_Project_Id") = Nothing
                    grid.SelectedIndex = -1
                    gridTemplates.SelectedIndex = -1
                End If
            ElseIf radBillable.Checked = True Or radInternal.Checked = True Or radRFP.Checked = True Then
                grid.Visible = True
                divTemplateMsg.Style.Add("display", "none")
                ' When the page is opened from a contact, the grid holds only that contact, so row
                ' 0 stays selected; otherwise the user must choose a client again.
                If Not Request.QueryString("p_name") Is Nothing AndAlso Request.QueryString("p_name") = "Contact" Then
                    grid.SelectedIndex = 0
                Else
                    grid.SelectedIndex = -1
                End If
                gridTemplates.SelectedIndex = -1
                txtprjName.Enabled = True
                txtprjName.Text = ""
                ' Internal projects get no suggested number, so the box is emptied for manual
                ' entry.
                If radInternal.Checked = True Then
                    txtprjNo.Text = ""
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Loads the client grid. The query-string value p_name decides whether every contact with a
    ''' billing address is listed or only the session's contact.
    ''' </summary>
    Private Sub fill_client_data()
        Try

            Dim str_sql As String
            ' On the project-list path, names over 15 characters are cut to 15 plus "...", so a
            ' 20-character name shows its first 15 characters then "...". DISTINCT collapses
            ' contacts with several billing addresses. The hidden contact id is reset so the name
            ' and number boxes stay hidden until a row is picked.
            If Request.QueryString("p_name") = "Project" Then
                str_sql = "SELECT  DISTINCT C.contact_id, CASE WHEN LEN(C.contact_name) > 15 THEN left(C.contact_name,15) + '...' Else  C.contact_name " &
                     "END AS contact_name, CASE WHEN LEN(C.company_name) > 15 THEN left(C.company_name,15) + '...' ELSE C.company_name END " &
                    "AS company_name FROM contact C INNER JOIN address A ON C.contact_id=a.contact_id " &
                    "WHERE  contact_name<>'' AND A.billing_flag=1 ORDER BY contact_name;"
                Hidden_Contact_Id.Value = ""
            Else
                ' On the contact path only the session's contact is listed. It becomes the chosen
                ' client at once, and a number is suggested immediately.
                str_sql = "select contact_id,contact_name,company_name from contact where  contact_name<>''" &
                    "AND contact_id='" & Session("ContactId") & "' order by contact_name;"
                Hidden_Contact_Id.Value = Session("ContactId")
                generate_project_number()
            End If
            Dim dtContact As New DataTable
            dtContact = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)
            ' Paging is turned off when there are no rows to page.
            If (IsNothing(dtContact)) Or dtContact.Rows.Count = 0 Then
                grid.AllowPaging = False
            Else
                grid.AllowPaging = True
            End If
            grid.DataSource = dtContact
            grid.DataBind()
            ' After DataBind, DataSource is still the DataTable just fetched. Caching it lets
            ' fp_fillSearchedData filter the list without another query.
            ViewState("GridClient_datasource") = grid.DataSource

            ' Selects the single row loaded for the contact case.
            If Request.QueryString("p_name") = "Contact" Then
                grid.SelectedIndex = 0
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fills the template grid with every project whose status is Template. The first column
    ''' carries project_id, which gridTemplates_SelectedIndexChanged reads from cell 0.
    ''' </summary>
    Private Sub fill_project_template()
        Try
            Dim str_sql As String
            str_sql = "SELECT project_id,project_name FROM project WHERE status ='Template';"
            gridTemplates.DataSource = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)
            gridTemplates.DataBind()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Moves to the new page, then reloads from the database because the grid keeps no data source
    ''' between postbacks. This also drops any search filter applied by fp_fillSearchedData.
    ''' </summary>
    Private Sub grid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grid.PageIndexChanged
        Try
            grid.CurrentPageIndex = e.NewPageIndex
            fill_client_data()

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Cell 0 is the contact_id column of the client query. It becomes the contact for the new
    ''' project and reveals the name and number boxes.
    ''' </summary>
    Protected Sub grid_SelectedIndexChanged(sender As Object, e As EventArgs) Handles grid.SelectedIndexChanged
        Try
            Hidden_Contact_Id.Value = grid.SelectedItem.Cells(0).Text
            txtprjName.Visible = True
            txtprjNo.Visible = True
            spanprjname.Visible = True
            spanprjno.Visible = True
            ' Internal projects are numbered by hand, so only billable and RFP selections
            ' regenerate the suggested number.
            If radInternal.Checked = False Then
                generate_project_number()
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Creates the project when the user continues, in a fixed order. First the number counter in
    ''' preferences is advanced. Then either the template is duplicated, or a new project is
    ''' inserted and its child records seeded. Documents follow, and finally the opener window is
    ''' redirected.
    ''' </summary>
    Protected Sub btnContClient_Click(sender As Object, e As EventArgs) Handles btnContClient.Click
        Try

            ' An empty name means a suggestion may not exist yet, so a fresh number is fetched for
            ' billable and RFP projects.
            If txtprjName.Text.Trim = "" Then
                If Not radInternal.Checked = True Then
                    generate_project_number()
                End If
            End If

            Dim prf As New preferences
            ' When the box still holds the number that generate_project_number suggested, the
            ' incremented value in vs_projectNo is written back so the next project gets the
            ' following number. RFP projects advance rfp_number and the others project_number.
            ' Example: suggested "P-0099" with vs_projectNo "P-0100" stores "P-0100" for the next
            ' project.
            If txtprjNo.Text.Trim = ViewState("vs_prev_projectNo") Then
                If Not radRFP.Checked = True Then
                    prf.project_number = ViewState("vs_projectNo")
                End If
                If radRFP.Checked = True Then
                    prf.rfp_number = ViewState("vs_projectNo")
                End If
                ' The name is required before the counter is advanced.
                If txtprjName.Text.Trim = "" Then
                    Alert.Show("Project name cannot be empty!")
                    Exit Sub
                End If
                prf.Update_preferences(ViewState("vs_prefid"))
                ' Keeps the suggested number in the box, because this project uses that number,
                ' not the advanced counter.
                txtprjNo.Text = ViewState("vs_prev_projectNo")
            End If
            ' Without a template, an enabled but empty name box simply stops here; the alert in
            ' the block above covers the suggested-number case.
            If ViewState("Template_Project_Id") Is Nothing Then
                If txtprjName.Enabled = True Then
                    If txtprjName.Text.Trim = "" Then
                        Exit Sub
                    End If
                End If
            Else
                ' Copying a template requires a number that is not already used;
                ' check_duplicate_projectno_Project_name shows its own alert when the check fails.
                If txtprjNo.Text.Trim = "" Then
                    Alert.Show("Project number cannot be empty")
                    Exit Sub
                Else
                    If Not check_duplicate_projectno_Project_name(txtprjNo.Text, "") Then
                        Exit Sub
                    End If
                End If
                Dim pid As String = ViewState("Template_Project_Id")
                ' Project.gf_DuplicateProject copies the template under the new number. The new
                ' project's id is then found by that number, which the duplicate check just made
                ' unique.
                Project.gf_DuplicateProject(pid, _
                                            txtprjNo.Text.Trim, _
                                            True)

                Dim gstr_project_id As String
                ' Single quotes are doubled so a number containing ' still forms a valid SQL
                ' literal.
                gstr_project_id = gf_ExecuteQueryScalar("SELECT project_id from Project WHERE Project_number='" & txtprjNo.Text.Trim.Replace("'", "''") & "';", _
                                                       DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                ' These Session values tell the detail page which project to open and that it came
                ' from this page. The name is the placeholder "Edit Project name" so it can be
                ' renamed there.
                Session("pid") = gstr_project_id
                Session("pnum") = txtprjNo.Text
                Session("pname") = "Edit Project name"
                Session("pagename") = "add_new"
                ' Sends the opener's parent frame to the detail view and closes the popup.
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", " window.opener.parent.location = '../Project/ProjectDetailView.aspx?page=Project'; window.close();", True)
                Exit Sub
            End If
            If txtprjName.Enabled = True Then
                ' Add_New_Project inserts nothing when a duplicate name or number is found.
                ' check_duplicate_projectno_Project_name then clears the offending box, and that
                ' emptied box is what the check below uses to stop before any child rows are
                ' written.
                Add_New_Project()
                If txtprjName.Text = "" Or txtprjNo.Text = "" Then
                    Exit Sub
                End If
                ' Marks the page as mid-creation for client script while the child rows are
                ' written.
                hdnProjectProcess.Value = "InProcess"
                ' Every child record hangs off obj.project_id. Phases (with their tasks) and job
                ' codes must exist before Add_Project_Phase_Job_Code links them, and job codes
                ' before Add_Project_InvoiceDefaults updates their tax settings. Internal projects
                ' skip these three steps.
                Add_Project_Team(obj.project_id)
                If Not radInternal.Checked = True Then
                    Add_Project_Phase(obj.project_id)
                    Add_Project_Job_Codes(obj.project_id)
                    Add_Project_Phase_Job_Code(obj.project_id)
                End If
                ' project_type_id is passed as text so the job code tax query filters on the same
                ' type GUID; the client id comes from the session.
                Add_Project_InvoiceDefaults(obj.project_id, _
                                            obj.project_type_id.ToString, _
                                            Session("gs_ol_client"))
                Add_Project_Contacts(obj.project_id, obj.contact_id)
                Add_Project_Address(obj.project_id, obj.contact_id)
                Add_Project_CustomFields(obj.project_id)

                Add_Project_Misc(obj.project_id)
            Else
                duplicate_Template_Project()
            End If
            ' Publishes the created project for the detail page.
            Session("pid") = obj.project_id.ToString
            Session("pnum") = obj.project_number
            Session("pname") = obj.project_name
            Session("pagename") = "add_new"

            ' In HOST mode no document folders are created. Otherwise a failure leaves the popup
            ' open, with hdnDocErr set to "true" for client script.
            If Session("Mode") <> "HOST" Then
                If Not Add_Project_Documents(obj.project_id, obj.project_number) Then
                    Exit Sub
                End If
            End If

            ' From a contact page the opener is framed, so its parent is redirected; from the
            ' project list the opener itself is redirected.
            If Request.QueryString("p_name") = "Contact" Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", " window.opener.parent.location = '../Project/ProjectDetailView.aspx?page=Project'; window.close();", True)
            Else
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", " window.opener.location = '../Project/ProjectDetailView.aspx?page=Project'; window.close();", True)
            End If
        Catch ex As Exception
            ' Exceptions from steps that do not catch their own errors end here, for example an
            ' empty contact id or user id that Guid.Parse cannot read. Rows already inserted are
            ' left in place.
            Alert.Show("The project could not be created completely.")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the suggested number for the current type, then switches the panels to match.
    ''' </summary>
    Protected Sub btnContProject_Click(sender As Object, e As EventArgs) Handles btnContProject.Click
        If Not radInternal.Checked = True Then
            generate_project_number()
        End If
        fp_SetPanels()
    End Sub
    ''' <summary>
    ''' Reads the current number from the first preferences row for the client: rfp_number for RFP,
    ''' project_number otherwise. It shows that number in the box and computes the next one into
    ''' vs_projectNo. btnContClient_Click later compares the box with vs_prev_projectNo to decide
    ''' whether to store the next number.
    ''' </summary>
    Private Sub generate_project_number()

        Try
            Dim dt As DataTable
            Dim sSeparator As String
            sSeparator = Nothing
            Dim pnum As String = ""
            Dim intCount As Short, intSepLoc As Short = 0
            Dim intLen, i As Integer
            Dim strStart, strEnd, strLeft As String

            Dim prjnoPref As String = ""
            ' The RFP counter is aliased to project_number so the code below reads either counter
            ' the same way.
            If radRFP.Checked = False Then
                prjnoPref = "SELECT pref_id,project_number FROM preferences WHERE ol_client_id='" & Session("gs_ol_client") & "';"
            End If
            If radRFP.Checked = True Then
                prjnoPref = "SELECT pref_id,rfp_number as project_number FROM preferences WHERE ol_client_id='" & Session("gs_ol_client") & "';"
            End If

            Dim prjno As String = String.Empty
            dt = New DataTable

            dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                          prjnoPref)
            prjno = dt.Rows(0)("project_number").ToString
            Dim pref_id As Guid = dt.Rows(0)("pref_id")
            ' The preference row id is kept so Update_preferences later writes to the same row.
            ViewState("vs_prefid") = dt.Rows(0)("pref_id")
            pnum = prjno
            sSeparator = Nothing
            intCount = 0

            intSepLoc = 0
            strStart = Nothing
            strEnd = Nothing
            ' The first separator found wins, in the order space, hyphen, dot. The digits after
            ' its last occurrence are the part that is incremented.
            If prjno.Contains(" ") Then
                sSeparator = " "
            ElseIf prjno.Contains("-") Then
                sSeparator = "-"
            ElseIf prjno.Contains(".") Then
                sSeparator = "."
            End If
            ' A plain number with no separator is incremented as an integer, so "1041" becomes
            ' "1042". sSeparator is Nothing here, which VB compares as equal to "".
            If sSeparator = "" And IsNumeric(prjno) Then
                Dim intnum As Integer = CType(prjno, Integer)
                intnum = intnum + 1
                prjno = CStr(intnum)
            Else
                ' Splits at the last separator: strStart keeps everything up to and including it,
                ' and strEnd keeps the digits after it.
                intSepLoc = prjno.LastIndexOf(sSeparator)
                strStart = Left(prjno, intSepLoc + 1)
                strEnd = Right(prjno, (prjno.Length - 1 - intSepLoc))
                Dim prevendval As Integer = CInt(CDbl(strEnd) + 1)
                strLeft = strStart

                intLen = strEnd.Length

                ' Str puts a leading space before a positive number, so its length is one more
                ' than the digit count; the loop therefore adds intLen minus the digit count
                ' zeros. Example: "P-0099" gives strEnd "0099" and 100, Str length 4, one pass, so
                ' "P-0" plus "100" makes "P-0100". For "P-9", 10 has Str length 3, no pass runs,
                ' and the result is "P-10".
                For i = 0 To intLen - Str(prevendval).Length
                    strLeft = strLeft + "0"
                Next
                prjno = strLeft + System.Convert.ToString(prevendval)
            End If

            ' vs_projectNo holds the next value for the counter, while the box and
            ' vs_prev_projectNo hold the current number used for this project.
            ViewState("vs_projectNo") = prjno
            txtprjNo.Text = pnum
            ViewState("vs_prev_projectNo") = pnum
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fills obj from the form and preferences, then inserts the project unless its name or number
    ''' already exists. Guid.Parse throws on an empty contact id, and btnContClient_Click catches
    ''' that.
    ''' </summary>
    Private Sub Add_New_Project()
        obj.project_id = Guid.NewGuid
        obj.project_number = txtprjNo.Text.Trim
        obj.project_name = txtprjName.Text.Trim
        obj.contact_id = Guid.Parse(Hidden_Contact_Id.Value)
        obj.status = "Active"
        obj.created_by_id = Guid.Parse(Session("gs_user_id"))
        obj.modified_by_id = Guid.Parse(Session("gs_user_id"))
        obj.originator_id = Guid.Parse(Session("gs_user_id"))
        obj.flag_billable = 1
        obj.ol_client_id = 1
        obj.clc_category = ""
        ' The display label and category follow the checked type; with none checked, both keep
        ' their defaults.
        If radBillable.Checked = True Then
            obj.project_type_display = "Billable"
            obj.clc_category = "Billable"
        ElseIf radRFP.Checked = True Then
            obj.project_type_display = "RFP"
            obj.clc_category = "RFP"
        ElseIf radInternal.Checked = True Then
            obj.project_type_display = "Internal"
            obj.clc_category = "Internal"
        End If
        Dim flagsChecked As String = ""
        ' When a type is checked, its flag becomes 1 and the other two flags 0. project_type_id
        ' takes the fixed type GUID that Add_Project_Phase and Add_Project_Job_Codes also filter
        ' on.
        If radBillable.Checked = True Then
            obj.flag_billable = 1
            flagsChecked = "Billable"
            obj.project_type_id = Guid.Parse("00000001-0000-0000-0000-000000000000")
        Else
            obj.flag_billable = 0
        End If

        If radRFP.Checked = True Then
            obj.flag_rfp = 1
            flagsChecked = "RFP"
            obj.project_type_id = Guid.Parse("00000002-0000-0000-0000-000000000000")
        Else
            obj.flag_rfp = 0
        End If
        If radInternal.Checked = True Then
            obj.flag_internal = 1
            flagsChecked = "Internal"
            obj.project_type_id = Guid.Parse("00000003-0000-0000-0000-000000000000")
        Else
            obj.flag_internal = 0
        End If

        Dim str_sql As String = ""
        ' The contact's full name is stored on the project.
        str_sql = "SELECT  contact_name FROM contact where contact_id='" & obj.contact_id.ToString & "'"
        obj.clc_contact_name = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        str_sql = ""
        str_sql = "SELECT project_folder_prefix FROM preferences  WHERE ol_client_id =1;"
        ' The project folder is the preference folder prefix followed by the project number.
        obj.folder = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection)) & obj.project_number
        str_sql = ""
        ' The full name has the form "number:name", so number P-0100 with name Office gives
        ' "P-0100:Office".
        obj.clc_project_name_full = txtprjNo.Text.Trim & ":" & txtprjName.Text.Trim

        str_sql = "SELECT slips_require_approval FROM invoice_defaults;"
        str_sql = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        ' An empty or "0" slip approval setting turns approval off for the project; any other
        ' value turns it on.
        If str_sql = "" Or str_sql = "0" Then
            obj.flag_slip_approval = 0
        Else
            obj.flag_slip_approval = 1
        End If

        str_sql = "SELECT flag_use_tasks_for_time from preferences"
        str_sql = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        ' The tasks-for-time flag is copied only when preferences hold a value.
        If str_sql <> "" Then
            obj.flag_use_tasks_for_time = CType(str_sql, Short)
        End If


        ' On a duplicate, the check empties the matching form box and alerts. Nothing is inserted,
        ' and the caller stops.
        If check_duplicate_projectno_Project_name(obj.project_number, obj.project_name) = True Then
            obj.Insert_project()

        End If

    End Sub
    ''' <summary>
    ''' Creates the project's document folders from the folder templates. sSearch is the destination
    ''' root and strSourcePath the template folder path, both from Document.get_DocumentPath. An
    ''' empty source path or any failure sets hdnDocErr and returns False.
    ''' </summary>
    Private Function Add_Project_Documents(ByVal prjid As System.Guid, ByVal pNum As String) As Boolean
        Try
            Dim sSearch, strSourcePath, strDestinationPath As String
            strSourcePath = ""
            sSearch = Document.get_DocumentPath(prjid.ToString, 0)
            strSourcePath = Document.get_DocumentPath(prjid.ToString, 1)
            If strSourcePath = "" Then
                hdnDocErr.Value = "true"
                Return False
            End If
            strDestinationPath = pNum
            ' The destination root is created before CopyDirectory adds subfolders under it.
            Document.gf_Create_Directory(sSearch)
            ' Loads only folder-type template rows that are flagged for new projects, have a path
            ' and are not system folders. fp_getPrefencesTemplateDocs searches this table, so it
            ' must be filled before CopyDirectory runs.
            Dim sSql As String = "SELECT * FROM pref_document_template WHERE add_to_projects=1 AND file_unc_path IS NOT NULL " &
                "AND clc_file_type_id='00000016-0000-0000-0000-000000000000' AND is_system_folder <>1;"

            _dtPrefDocs = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSql)

            If Not CopyDirectory(strSourcePath, sSearch, False) Then
                hdnDocErr.Value = "true"
                Return False
            End If
            Return True
        Catch ex As Exception
            hdnDocErr.Value = "true"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Walks the template folder tree depth first, recording a document for each subfolder that has
    ''' a matching template row and recursing into it. No files are copied, and a subfolder without
    ''' a template row is skipped together with everything under it. The result is False when any
    ''' nested call or lookup fails.
    ''' </summary>
    Private Function CopyDirectory(SourcePath As String, DestinationPath As String, ByVal overwriteexisting As Boolean) As Boolean
        Dim SourceDir As IO.DirectoryInfo
        CopyDirectory = True
        Try
            ' When the source folder does not exist locally, the method returns True with nothing
            ' recorded.
            If IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(SourcePath)) Then
                Document.gf_Create_Directory(DestinationPath)

                Dim sdir As String
                For Each sdir In IO.Directory.GetDirectories(TimeLockRegLic.ff_LocalPath(SourcePath))
                    SourceDir = New IO.DirectoryInfo(sdir)

                    ' The child name is appended directly to the destination, which is why a "/"
                    ' is added before the recursive call below.
                    Dim pUNCFolderPath = DestinationPath + SourceDir.Name

                    ' A parent's document is inserted before the recursion into its children, so
                    ' fp_getPrefencesTemplateDocs can find it when setting a child's parent_id.
                    If fp_getPrefencesTemplateDocs(obj.project_id, pUNCFolderPath, False, "", SourceDir.FullName) = True Then

                        If pUNCFolderPath.Substring(pUNCFolderPath.Length - 1) <> "\" And pUNCFolderPath.Substring(pUNCFolderPath.Length - 1) <> "/" Then
                            pUNCFolderPath = pUNCFolderPath & "/"
                        End If

                        If CopyDirectory(sdir, pUNCFolderPath, overwriteexisting) = False Then
                            CopyDirectory = False
                        End If
                    End If
                Next
            End If
            Return CopyDirectory
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates a document row and its project link for one template folder matched by path. It
    ''' returns False when no template row has that path, and rethrows errors so CopyDirectory
    ''' reports failure.
    ''' </summary>
    Private Function fp_getPrefencesTemplateDocs(ByVal prjid As System.Guid, ByVal pUNCPath As String, ByVal isFile As Boolean, ByVal pExt As String, pSourcePath As String) As Boolean
        Try
            Dim doc As New Document
            Dim dp As New document_project
            ' Quotes are doubled and slashes turned into backslashes so the path is a valid
            ' DataTable.Select literal and matches file_unc_path as stored. Only the first
            ' matching row is used.
            pSourcePath = pSourcePath.Replace("'", "''")
            Dim drprefdocs() As DataRow = _dtPrefDocs.Select("file_unc_path = '" & pSourcePath.Replace("/", "\") & "'")
            If drprefdocs.Length > 0 Then
                With doc
                    .document_id = Guid.NewGuid()
                    .create_date = CType(drprefdocs(0)("create_date"), Date)
                    .modify_date = CType(drprefdocs(0)("modify_date"), Date)
                    .document_date = CType(drprefdocs(0)("create_date"), Date)

                    Dim sDocType As String
                    ' CopyDirectory passes isFile False, so the folder document type is looked up.
                    ' The file branch would strip the dot from an extension such as ".pdf" to get
                    ' "pdf".
                    If Not isFile Then
                        sDocType = pref_document_type.gf_GetDocType("", True)
                        .is_folder = 1
                        .clc_file_type = "Folder"
                    Else
                        sDocType = pref_document_type.gf_GetDocType(pExt.Replace(".", ""), False)
                        .is_folder = 0
                    End If
                    If sDocType <> String.Empty Then .pref_document_type_id = Guid.Parse(sDocType)
                    .pref_document_template_id = drprefdocs(0)("pref_document_template_id")
                    .description = drprefdocs(0)("file_description").ToString
                    .title = drprefdocs(0)("file_title").ToString
                    Dim strprefTemplateID, strparentDocId, strsql As String
                    strsql = ""
                    ' First the template's parent row is confirmed, then the document already
                    ' created for that parent in this project is looked up. When both exist the
                    ' new folder is nested under it; otherwise it stays at top level.
                    strsql = "SELECT pref_document_template_id from pref_document_template  WHERE pref_document_template_id= '" _
                        & drprefdocs(0)("parent_id").ToString & "'"
                    strprefTemplateID = gf_ExecuteQueryScalar(strsql, _
                       DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                    If strprefTemplateID <> "" Then
                        strsql = ""
                        strsql = "SELECT document_id from document  WHERE pref_document_template_id= '" _
                            & strprefTemplateID & "' AND document_id IN (SELECT document_id FROM document_project WHERE project_id= '" _
                            & prjid.ToString & "')"
                        strparentDocId = gf_ExecuteQueryScalar(strsql,
                           DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                        If strparentDocId <> "" Then
                            .parent_id = Guid.Parse(strparentDocId)
                        End If
                    End If

                    .sort_order = drprefdocs(0)("sort_order")
                    .ol_client_id = drprefdocs(0)("ol_client_id")
                    .clc_file_type_id = Guid.Parse("00000016-0000-0000-0000-000000000000")
                    .clc_file_type = "Folder"
                    .created_by_id = Guid.Parse(Session("gs_user_id"))
                    .modified_by_id = Guid.Parse(Session("gs_user_id"))
                    .clc_project_id = obj.project_id
                    ' Dates, sort order, title, description and paths come from the template row,
                    ' while the project name and number come from obj.
                    .clc_project_name_full = obj.project_number & ":" & obj.project_name


                    .document_status = "Active"

                    .doc_path = drprefdocs(0)("file_path_pc")
                    .file_name = drprefdocs(0)("file_name").ToString

                    ' The destination path is stored with backslashes, the same form used for
                    ' lookups.
                    .file_unc_path = pUNCPath.Replace("/", "\")

                    .Insert_document()
                End With
                ' The document_project row ties the document to the project, and it is what the
                ' parent lookup above searches.
                With dp
                    .document_project_id = Guid.NewGuid()
                    .document_id = doc.document_id
                    .project_id = prjid
                    .ol_client_id = 1
                    .Insert_document_project()

                End With
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the active members of every team flagged add_to_project to the new project. One
    ''' Project_member object is reused and overwritten for each row.
    ''' </summary>
    Private Sub Add_Project_Team(ByVal prjid As System.Guid)
        Try
            Dim dt, dt2 As DataTable
            Dim str_sql As String = ""
            Dim projmem As Project_member
            Dim GetTeam As String
            Dim reccount, k As Integer
            Dim pTeam As String
            Dim chkUser_id As Guid
            str_sql = ""
            str_sql = "SELECT pref_project_team_id from pref_project_team WHERE add_to_project=1;"
            dt = New DataTable
            dt2 = New DataTable
            dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)

            projmem = New Project_member
            str_sql = ""
            For i = 0 To dt.Rows.Count - 1
                str_sql = "SELECT * FROM pref_project_team_member WHERE pref_project_team_id='" & dt.Rows(i).Item(0).ToString & "' AND flag_active='1';"
                dt2 = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)

                For k = 0 To dt2.Rows.Count - 1
                    projmem.project_member_id = Guid.NewGuid
                    projmem.project_id = prjid
                    projmem.user_id = dt2.Rows(k)("user_id")

                    ' An empty role is stored as Nothing, and the role description lookup below
                    ' then finds no row.
                    If Not dt2.Rows(k)("role_id").ToString = String.Empty Then
                        projmem.role_id = dt2.Rows(k)("role_id")
                    Else
                        projmem.role_id = Nothing
                    End If
                    chkUser_id = projmem.user_id
                    ' A user already on the project, for example through an earlier team, is
                    ' counted and skipped, so each user is added only once.
                    GetTeam = "SELECT count(PM.project_member_id) FROM project_member PM " &
                                 " WHERE PM.ol_client_id = 1 AND PM.project_id = '" & prjid.ToString & "' AND " &
                                " PM.user_id = '" & chkUser_id.ToString & "'"

                    GetTeam = gf_ExecuteQueryScalar(GetTeam, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                    reccount = CType(GetTeam, Integer)
                    If reccount = 0 Then
                        projmem.flag_active = 1
                        projmem.shuffle = 0
                        projmem.sort_order = (dt2.Rows(k)("sort_order"))


                        ' A missing billing rate is treated as 0, and 0 means getBillRate supplies
                        ' the rate. For example, a member row with rate 0 and a user rate of 120
                        ' gets 120.
                        If String.IsNullOrEmpty(dt2.Rows(k)("billing_rate").ToString) Then
                            dt2.Rows(k)("billing_rate") = 0
                        End If
                        If dt2.Rows(k)("billing_rate") = 0 Then
                            projmem.bill_rate = getBillRate(dt2.Rows(k)("user_id").ToString)
                        Else
                            projmem.bill_rate = dt2.Rows(k)("billing_rate")
                        End If
                        projmem.project_team_id = dt2.Rows(k)("pref_project_team_id")
                        str_sql = ""
                        ' The member's role text is the value list description of role_id.
                        str_sql = "SELECT description FROM value_lists_values WHERE vl_values_id='" & dt2.Rows(k)("role_id").ToString & "' ;"
                        pTeam = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                        projmem.member_role = pTeam
                        If String.IsNullOrEmpty(dt2.Rows(k)("flag_approve_slips").ToString) Then
                            projmem.flag_approve_slips = 0
                        Else
                            projmem.flag_approve_slips = dt2.Rows(k)("flag_approve_slips")
                        End If
                        ' A missing client id defaults to 1.
                        If String.IsNullOrEmpty(dt2.Rows(k)("ol_client_id").ToString) Then
                            projmem.ol_client_id = 1
                        Else
                            projmem.ol_client_id = dt2.Rows(k)("ol_client_id").ToString
                        End If

                        projmem.Insert_project_member()
                    End If

                Next
            Next

            dt.Dispose()
            dt2.Dispose()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns the user's own bill rate from user_hr. When that rate is missing, empty or "0", the
    ''' default charge rate from preferences_user_defaults is used instead. Any error, such as a
    ''' value CDbl cannot convert, returns 0.
    ''' </summary>
    Private Function getBillRate(ByVal UserId As String) As Double
        Try
            Dim str_sql, billRate As String
            billRate = ""
            str_sql = ""
            str_sql = "SELECT bill_rate FROM user_hr WHERE user_id='" & UserId & "';"
            billRate = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If (billRate Is Nothing) OrElse (billRate = "") OrElse billRate = "0" Then
                str_sql = "SELECT charge_rate FROM preferences_user_defaults;"
                billRate = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                Return CDbl(billRate)
            Else
                Return CDbl(billRate)
            End If
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Copies the preference phases for the billable or RFP type into the project and adds each
    ''' phase's tasks. It then links child phases to their parents and recalculates sort order.
    ''' </summary>
    Private Sub Add_Project_Phase(ByVal prjid As System.Guid)
        Try
            Dim dt_phases As DataTable
            Dim new_proj_phase As project_phase
            Dim str_sql As String
            str_sql = ""
            ' Only billable and RFP are handled; btnContClient_Click does not call this method for
            ' internal projects.
            If radBillable.Checked = True Then
                str_sql = "SELECT * from pref_phases where add_flag =1 and pref_project_types_id='00000001-0000-0000-0000-000000000000' ORDER BY parent_id asc;"
            ElseIf radRFP.Checked = True Then
                str_sql = "SELECT * from pref_phases where add_flag =1 and pref_project_types_id='00000002-0000-0000-0000-000000000000' ORDER BY parent_id asc;"
            End If
            dt_phases = New DataTable
            dt_phases = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                           str_sql)
            new_proj_phase = New project_phase
            str_sql = ""
            Dim strUpdate As String = Nothing

            For i = 0 To dt_phases.Rows.Count - 1
                new_proj_phase.project_id = prjid
                new_proj_phase.project_phase_id = Guid.NewGuid
                new_proj_phase.pref_phase_id = dt_phases.Rows(i)("pref_phase_id")
                strUpdate = strUpdate & dt_phases.Rows(i)("pref_phase_id").ToString & ","
                new_proj_phase.ol_client_id = Session("gs_ol_client").ToString
                new_proj_phase.sort_order = dt_phases.Rows(i)("sort_order").ToString
                new_proj_phase.phase_name = dt_phases.Rows(i)("description")
                If dt_phases.Rows(i)("allocated").ToString <> "" Then

                    new_proj_phase.budget_hours = Convert.ToDouble(dt_phases.Rows(i)("allocated"))
                Else
                    new_proj_phase.budget_hours = 0
                End If
                new_proj_phase.flag_active = Short.Parse(dt_phases.Rows(i)("active_flag").ToString)
                new_proj_phase.flag_hourly_cap = 0
                new_proj_phase.flag_hourly_fee = Short.Parse(dt_phases.Rows(i)("hourly_flag").ToString)
                new_proj_phase.flag_show_on_invoice = 1
                ' A parent's new row may not exist yet, so the link is deferred. Each child's new
                ' id and its preference parent id are packed as "newId;prefParentId'" into
                ' str_sql, with ' between entries and ; between fields.
                If dt_phases.Rows(i)("parent_id").ToString <> "" AndAlso dt_phases.Rows(i)("parent_id").ToString <> "00000000-0000-0000-0000-000000000000" Then
                    str_sql = str_sql & new_proj_phase.project_phase_id.ToString & ";" & dt_phases.Rows(i)("parent_id").ToString & "'"
                End If
                new_proj_phase.Insert_project_phase(False)
                Dim prjPhaseId As Guid = new_proj_phase.project_phase_id
                Dim prefPhaseId As Guid = new_proj_phase.pref_phase_id


                ' Tasks for this phase are created right after the phase row, using both the new
                ' and the preference phase ids.
                Call Add_Project_Tasks(prjid, prjPhaseId, prefPhaseId)

            Next
            dt_phases.Dispose()

            Dim arr() As String
            ' Splitting on ' leaves an empty item after the final separator, which is skipped;
            ' "A;P'" yields "A;P" and "".
            arr = str_sql.Split("'")
            For Each item In arr
                If item = String.Empty Then
                    Continue For
                End If
                Dim prefphaseid = item.Split(";"c)(0)
                Dim prjidParent = item.Split(";"c)(1)
                ' Each child's parent_id becomes the project phase created from its preference
                ' parent in this project, and that parent is then marked as having children.
                str_sql = "Update project_phase SET parent_id = (Select project_phase_id from project_phase WHERE pref_phase_id = "
                str_sql += "'" & prjidParent & "' AND project_id = '" & prjid.ToString & "') WHERE project_phase_id ='" & prefphaseid & "'"
                gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                str_sql)

                str_sql = "Update project_phase SET node_has_children = 1 WHERE pref_phase_id = "
                str_sql += "'" & prjidParent & "' AND project_id = '" & prjid.ToString & "'"
                gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                str_sql)
            Next
            ' Sort order is recalculated once all phases and parent links are in place.
            project_phase.fp_UpdateSortOrder(prjid.ToString)

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Copies the preference job codes for the billable or RFP type into the project, then links
    ''' child codes to their parents the same way Add_Project_Phase does.
    ''' </summary>
    Private Sub Add_Project_Job_Codes(ByVal prjid As System.Guid)
        Try

            Dim dt_jobcodes As DataTable
            Dim new_proj_jcodes As project_job_code
            Dim str_sql As String
            str_sql = ""
            If radBillable.Checked = True Then
                str_sql = "SELECT * from pref_job_codes where add_flag =1 and pref_project_types_id='00000001-0000-0000-0000-000000000000' ORDER BY parent_id asc;"
            ElseIf radRFP.Checked = True Then
                str_sql = "SELECT * from pref_job_codes where add_flag =1 and pref_project_types_id='00000002-0000-0000-0000-000000000000' ORDER BY parent_id asc;"
            End If
            dt_jobcodes = New DataTable
            dt_jobcodes = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                           str_sql)
            new_proj_jcodes = New project_job_code
            str_sql = ""
            For i = 0 To dt_jobcodes.Rows.Count - 1
                new_proj_jcodes.project_job_code_id = Guid.NewGuid
                new_proj_jcodes.pref_job_code_id = dt_jobcodes.Rows(i)("pref_job_code_id")
                new_proj_jcodes.ol_client_id = Session("gs_ol_client").ToString
                new_proj_jcodes.project_id = prjid
                new_proj_jcodes.sort_order = dt_jobcodes.Rows(i)("sort_order").ToString
                ' An empty or non-numeric bill rate is stored as 0.
                If IsNumeric(dt_jobcodes.Rows(i)("bill_rate").ToString) Then
                    new_proj_jcodes.bill_rate = dt_jobcodes.Rows(i)("bill_rate")
                Else
                    new_proj_jcodes.bill_rate = 0
                End If
                new_proj_jcodes.tax_slipspecific_rate = 0  'blank in pref
                ' TryParse leaves 0 when the tax percent is empty or not a number. A percent is
                ' stored as a fraction, so 8.25 becomes 0.0825.
                Decimal.TryParse(dt_jobcodes.Rows(i)("tax_rate_percent").ToString, new_proj_jcodes.tax_slipspecific_rate)
                If new_proj_jcodes.tax_slipspecific_rate <> 0 Then
                    new_proj_jcodes.tax_slipspecific_rate = new_proj_jcodes.tax_slipspecific_rate / 100
                End If
                new_proj_jcodes.job_code_name = dt_jobcodes.Rows(i)("description")
                new_proj_jcodes.flag_cap = dt_jobcodes.Rows(i)("cap_flag").ToString
                new_proj_jcodes.flag_active = dt_jobcodes.Rows(i)("active_flag").ToString
                ' Uses the same deferred parent scheme as phases: "newJobCodeId;prefParentId'"
                ' entries are resolved after every code is inserted.
                If dt_jobcodes.Rows(i)("parent_id").ToString <> "" AndAlso dt_jobcodes.Rows(i)("parent_id").ToString <> "00000000-0000-0000-0000-000000000000" Then
                    str_sql = str_sql & new_proj_jcodes.project_job_code_id.ToString & ";" & dt_jobcodes.Rows(i)("parent_id").ToString & "'"
                End If
                new_proj_jcodes.Insert_project_job_code()
            Next
            dt_jobcodes.Dispose()

            Dim arr() As String
            arr = str_sql.Split("'")
            For Each item In arr
                If item = String.Empty Then
                    Continue For
                End If
                Dim prefjobId = item.Split(";"c)(0)
                Dim prefjobIdParent = item.Split(";"c)(1)
                str_sql = "Update project_job_code SET parent_id = (Select project_job_code_id from project_job_code WHERE pref_job_code_id = "
                str_sql += "'" & prefjobIdParent & "' AND project_id = '" & prjid.ToString & "') WHERE project_job_code_id ='" & prefjobId & "'"
                gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                str_sql)

                str_sql = "Update project_job_code SET node_has_children = 1 WHERE pref_job_code_id = "
                str_sql += "'" & prefjobIdParent & "' AND project_id = '" & prjid.ToString & "'"
                gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                str_sql)
            Next

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Recreates the preference links between phases and job codes for this project. The query
    ''' returns only pairs whose phase and job code were both copied into the project, and each pair
    ''' is mapped to the project's own phase and job code ids.
    ''' </summary>
    Private Sub Add_Project_Phase_Job_Code(ByVal prjid As System.Guid)
        'pref_phases_job_codes
        'project_phase_job_code
        Try
            Dim str_sql As String
            str_sql = "SELECT prjc.* FROM pref_phases_job_codes prjc, project_job_code pjc, project_phase pp WHERE prjc.pref_job_code_id=pjc.pref_job_code_id" &
                " AND prjc.pref_phase_id = pp.pref_phase_id AND pjc.project_id= '" & prjid.ToString & "' AND pp.project_id= '" & prjid.ToString & "';"
            Dim dt_phase_jobs, dt_new_proj_phase_jobs As DataTable

            dt_phase_jobs = New DataTable
            dt_phase_jobs = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                           str_sql)
            Dim new_proj_phase_jobs As project_phase_job_code
            If dt_phase_jobs.Rows.Count > 0 Then
                For i As Integer = 0 To dt_phase_jobs.Rows.Count - 1
                    str_sql = "SELECT pp.project_phase_id,pjc.project_job_code_id FROM project_phase pp inner join project_job_code pjc" &
                        " on pp.project_id=pjc.project_id WHERE pp.pref_phase_id='" & dt_phase_jobs.Rows(i)("pref_phase_id").ToString & "'" &
                        " AND  pp.project_id='" & prjid.ToString & "' and pjc.pref_job_code_id='" & dt_phase_jobs.Rows(i)("pref_job_code_id").ToString & "' and " &
                        " pjc.project_id='" & prjid.ToString & "' "
                    dt_new_proj_phase_jobs = New DataTable
                    dt_new_proj_phase_jobs = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                      str_sql)
                    new_proj_phase_jobs = New project_phase_job_code
                    new_proj_phase_jobs.ol_client_id = CShort(Session("gs_ol_client").ToString)
                    new_proj_phase_jobs.project_phase_job_code_id = Guid.NewGuid()
                    ' The first row of the lookup supplies both ids; the outer query's joins
                    ' ensure the pair exists in this project.
                    new_proj_phase_jobs.project_phase_id = dt_new_proj_phase_jobs.Rows(0)("project_phase_id")
                    new_proj_phase_jobs.project_job_code_id = dt_new_proj_phase_jobs.Rows(0)("project_job_code_id")
                    new_proj_phase_jobs.Insert_project_phase_job_code()
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Copies the task types and tasks of one preference phase into one new project phase, along
    ''' with each task's assigned users. It then rewrites task type references and parent links in
    ''' two passes.
    ''' </summary>
    Private Sub Add_Project_Tasks(prjid As Guid, ByVal prjphase_id As Guid, ByVal prefphase_id As Guid)
        Try
            Dim dt As DataTable
            Dim str_sql, strUpdate, strParent As String
            Dim arr() As String
            strUpdate = ""
            dt = New DataTable
            ' Selects the distinct task types that have at least one task under this preference
            ' phase.
            str_sql = "SELECT distinct pref_task.pref_task_type_id, pref_task_type.description FROM pref_task, pref_task_type" &
                        " WHERE pref_task_type.ol_client_id = 1 AND pref_task_type.pref_phase_id IN ('" & prefphase_id.ToString() & "')" &
                        " AND pref_task.pref_task_type_id = pref_task_type.pref_task_type_id"
            dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                           str_sql)
            str_sql = ""
            Dim tasktypeNew As New project_task_type
            For i = 0 To dt.Rows.Count - 1
                tasktypeNew.project_task_type_id = Guid.NewGuid
                tasktypeNew.description = dt.Rows(i)("description") & ""
                tasktypeNew.project_phase_id = prjphase_id
                tasktypeNew.pref_task_type_id = dt.Rows(i)("pref_task_type_id")
                tasktypeNew.ol_client_id = Session("gs_ol_client")
                tasktypeNew.Insert_project_task_type()

                ' Maps each preference task type id to its new project task type id as
                ' "prefTypeId;newTypeId'" entries.
                strUpdate = strUpdate & tasktypeNew.pref_task_type_id.ToString & ";" & tasktypeNew.project_task_type_id.ToString & "'"

            Next

            Dim dtPT As DataTable
            dtPT = New DataTable
            str_sql = " SELECT pref_task.pref_task_id, pref_task.pref_task_type_id,pref_task.description,pref_task.parent_id, pref_task.sort_order,"
            str_sql += " pref_task.task_comment, pref_task.budget_hours FROM pref_task"
            str_sql += " inner join pref_task_type on pref_task.pref_task_type_id  = pref_task_type.pref_task_type_id"
            str_sql += " WHERE pref_task.ol_client_id = 1 AND pref_task_type.pref_phase_id = '" & prefphase_id.ToString() & "';"
            dtPT = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                           str_sql)
            str_sql = ""
            strParent = ""
            For i = 0 To dtPT.Rows.Count - 1
                Dim newtask As New project_task
                newtask.project_task_id = Guid.NewGuid
                newtask.pref_task_id = dtPT.Rows(i)("pref_task_id")
                ' The task first gets the preference task type id; the update pass below replaces
                ' it with the project task type id recorded above.
                newtask.project_task_type_id = dtPT.Rows(i)("pref_task_type_id")
                newtask.phase_id = prjphase_id
                newtask.task = dtPT.Rows(i)("description")
                If dtPT.Rows(i)("parent_id").ToString <> "" AndAlso dtPT.Rows(i)("parent_id").ToString <> "00000000-0000-0000-0000-000000000000" Then
                    strParent = strParent & newtask.project_task_id.ToString & ";" & dtPT.Rows(i)("parent_id").ToString & "'"
                End If
                newtask.sort_order = dtPT.Rows(i)("sort_order")
                newtask.project_id = prjid
                newtask.status = "Pending"
                newtask.create_date = DateTime.Now
                newtask.modify_date = DateTime.Now
                newtask.created_by_id = Guid.Parse(Session("gs_user_id"))
                newtask.modified_by_id = Guid.Parse(Session("gs_user_id"))
                newtask.ol_client_id = CShort(Session("gs_ol_client").ToString)
                ' A DBNull budget becomes 0, and a DBNull comment becomes an empty string.
                newtask.budget_hours = CDbl(If(IsDBNull(dtPT.Rows(i)("budget_hours")), 0, dtPT.Rows(i)("budget_hours")))
                newtask.task_comment = If(IsDBNull(dtPT.Rows(i)("task_comment")), "", dtPT.Rows(i)("task_comment"))
                newtask.Insert_project_task()

                ' Users assigned to the preference task are assigned to the new task.
                str_sql = "SELECT user_id, ol_client_id FROM pref_task_user WHERE pref_task_id = '" & dtPT.Rows(i)("pref_task_id").ToString & "'"
                Dim dt_new_proj_task_user = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                      str_sql)

                For Each dr As DataRow In dt_new_proj_task_user.Rows
                    Dim newProjectTaskUser = New project_task_user
                    With newProjectTaskUser
                        .project_task_user_id = Guid.NewGuid
                        .ol_client_id = CShort(dr("ol_client_id"))
                        .task_id = newtask.project_task_id
                        .user_id = CType(dr("user_id"), Guid)
                        .Insert_project_task_user()
                    End With
                Next

            Next
            dtPT.Clear()
            dt.Dispose()
            ' With no task types, the task query, which joins on task types, also returned
            ' nothing, so there is nothing to relink.
            If strUpdate = "" Then
                Exit Sub
            End If

            arr = strUpdate.Split("'")

            For Each item In arr
                If item = String.Empty Then
                    Continue For
                End If
                Dim objid = item.Split(";"c)(1)
                Dim prefid = item.Split(";"c)(0)
                ' Replaces the preference task type id stored on tasks with the new project task
                ' type id.
                str_sql = "UPDATE project_task SET project_task_type_id = '" & objid & "' WHERE " &
                "project_task_type_id = '" & prefid & "'"
                gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                str_sql)
            Next
            arr = Nothing
            arr = strParent.Split("'")
            For Each item In arr
                If item = String.Empty Then
                    Continue For
                End If
                Dim objid = item.Split(";"c)(0)
                Dim prefParentId = item.Split(";"c)(1)
                ' Parent tasks are found by preference task id within this phase only, and are
                ' then marked as having children.
                str_sql = "Update project_task SET parent_id = (Select project_task_id from project_task WHERE pref_task_id = "
                str_sql += "'" & prefParentId & "' AND phase_id = '" & prjphase_id.ToString & "') WHERE project_task_id ='" & objid & "'"
                gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                str_sql)
                str_sql = "Update project_task SET node_has_children = 1 WHERE pref_task_id = "
                str_sql += "'" & prefParentId & "' AND phase_id = '" & prjphase_id.ToString & "'"
                gf_ExecuteQuery(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), _
                                str_sql)
            Next
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Adds the chosen client as the project's active, default contact with sort order 1.
    ''' </summary>
    Private Sub Add_Project_Contacts(ByVal prjid As System.Guid, ByVal contactid As Guid)
        'project_contact
        Try
            Dim new_proj_con As project_contact
            new_proj_con = New project_contact
            new_proj_con.project_contact_id = Guid.NewGuid
            new_proj_con.contact_id = contactid
            new_proj_con.is_active = 1
            new_proj_con.is_default = 1
            new_proj_con.ol_client_id = 1
            new_proj_con.project_id = prjid
            new_proj_con.sort_order = 1
            new_proj_con.Insert_project_contact()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds the project address. When the preference flag (the RFP variant for RFP projects) is 1,
    ''' the contact's tab 1 address is copied, and a contact without one gets no address row.
    ''' Otherwise an empty address row holding only the ids is inserted.
    ''' </summary>
    Private Sub Add_Project_Address(ByVal prjid As System.Guid, ByVal contactid As Guid)
        'project_address


        Try
            Dim new_proj_add As project_address
            new_proj_add = New project_address
            Dim str_sql As String
            If radRFP.Checked = True Then
                str_sql = "SELECT use_contact_address_rfp FROM preferences WHERE ol_client_id=1;"
            Else
                str_sql = "SELECT use_contact_address FROM preferences WHERE ol_client_id=1;"
            End If

            str_sql = gf_ExecuteQueryScalar(str_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If CInt(str_sql) = 1 Then
                str_sql = "SELECT * FROM address WHERE ol_client_id=1 AND contact_id='" & contactid.ToString & "' AND tab_number=1;"
                Dim dtaddress As DataTable
                dtaddress = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)
                If (dtaddress IsNot Nothing) AndAlso dtaddress.Rows.Count > 0 Then
                    new_proj_add.project_address_id = Guid.NewGuid
                    new_proj_add.project_id = prjid
                    new_proj_add.project_address1 = dtaddress.Rows(0)("address1").ToString
                    new_proj_add.project_address2 = dtaddress.Rows(0)("address2").ToString
                    new_proj_add.project_city = dtaddress.Rows(0)("city").ToString
                    new_proj_add.project_state = dtaddress.Rows(0)("state").ToString
                    new_proj_add.project_zip = dtaddress.Rows(0)("zip").ToString
                    new_proj_add.project_country = dtaddress.Rows(0)("country").ToString
                    new_proj_add.Insert_project_address()
                End If
            Else
                new_proj_add.project_address_id = Guid.NewGuid
                new_proj_add.project_id = prjid
                new_proj_add.Insert_project_address()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds one custom field row, with sort order 0, for each preference custom field marked for
    ''' use. The same object is reused for every row.
    ''' </summary>
    Private Sub Add_Project_CustomFields(ByVal prjid As System.Guid)
        Try
            Dim prjCustomField As project_custom_field
            prjCustomField = New project_custom_field

            Dim str_sql As String
            str_sql = "SELECT * FROM pref_project_custom_field WHERE flag_use=1;"
            Dim dt As DataTable
            dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)
            If dt.Rows.Count > 0 Then

                For i = 0 To dt.Rows.Count - 1
                    With prjCustomField
                        .project_id = prjid
                        .pref_project_custom_field_id = dt.Rows(i)("pref_project_custom_field_id")
                        .ol_client_id = Session("gs_ol_client").ToString
                        .sort_order = 0
                        .Insert_project_custom_field()
                    End With
                Next
            End If
        Catch ex As Exception

        End Try
        ''select custom_fields Add them to project-custom-feilds-pref
    End Sub

    ''' <summary>
    ''' Shared, so it works only from its arguments and the session connection. It builds the
    ''' project's billing settings from the first invoice_defaults row and the first tax row, and
    ''' inserts them when either table has a row. For slip-specific or two-rate tax it also copies
    ''' per-job-code tax settings onto the project's job codes.
    ''' </summary>
    Public Shared Sub Add_Project_InvoiceDefaults(ByVal prjid As System.Guid, ByVal prjType As String, ByVal ol_client_id As Integer)
        Try
            Dim prjBill As New project_bill
            Dim str_sql As String
            Dim command As New SqlCommand
            str_sql = "SELECT * FROM invoice_defaults"
            Dim dt As New DataTable
            Dim isdt As Boolean
            dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)

            With prjBill
                If (dt IsNot Nothing) AndAlso dt.Rows.Count > 0 Then
                    isdt = True
                    .project_bill_id = Guid.NewGuid
                    .invoice_summarize_by = 0
                    .flag_invoice_time = 1
                    .invoice_time_method = 0
                    .flag_invoice_time_showhrs = 1
                    .flag_invoice_time_showrate = 1
                    .flag_invoice_exp = 1
                    .invoice_exp_method = 0
                    .flag_invoice_exp_qtyrate = 1
                    .invoice_balance_due = 1

                    .project_id = prjid
                    .ol_client_id = ol_client_id
                    .flag_invoice_exp = 1
                    .flag_invoice_time = 1
                    .flag_cap = 0
                    .flag_invoice_time_showhrs = 1
                    .flag_invoice_time_showrate = 1
                    .flag_invoice_exp_qtyrate = 1

                    ' A non-numeric invoice output falls back to 0.
                    If IsNumeric(dt.Rows(0)("pref_invoice_output").ToString) Then
                        .invoice_output = dt.Rows(0)("pref_invoice_output").ToString
                    Else
                        .invoice_output = 0
                    End If
                    ' Interest and payment terms are set only when a value exists.
                    If dt.Rows(0)("interest_terms_days").ToString <> String.Empty Then
                        .interest_terms = dt.Rows(0)("interest_terms_days")
                    End If
                    If dt.Rows(0)("payment_terms_days").ToString <> String.Empty Then
                        .payment_terms = dt.Rows(0)("payment_terms_days")
                    End If
                    .invoice_method = "Hourly Rate"
                    .expense_markup_by = dt.Rows(0)("expense_markup_use_percent").ToString
                    ' With no use-percent value the markup amount is 0. A use-percent value of 0
                    ' divides the markup by 100, so 15 becomes 0.15; any other value keeps the
                    ' markup as is, so 15 stays 15. An empty markup is first treated as 0.
                    If dt.Rows(0)("expense_markup_use_percent") & "" = "" Then
                        .expense_markup_amount = 0
                    Else
                        If dt.Rows(0)("expense_markup") & "" = "" Then dt.Rows(0)("expense_markup") = 0
                        If dt.Rows(0)("expense_markup_use_percent").ToString = 0 Then
                            .expense_markup_amount = dt.Rows(0)("expense_markup") / 100
                        Else
                            .expense_markup_amount = dt.Rows(0)("expense_markup").ToString
                        End If
                    End If
                    .invoice_balance_due = dt.Rows(0)("invoice_balance_due").ToString
                    If dt.Rows(0)("invoice_report").ToString <> "" Then
                        .invoice_report = dt.Rows(0)("invoice_report")
                    End If
                End If
                dt.Clear()
                str_sql = "SELECT * FROM tax"
                dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)


                If (dt IsNot Nothing) AndAlso dt.Rows.Count > 0 Then
                    isdt = True


                    .tax_method = dt.Rows(0)("tax_method").ToString


                    ' Flat-rate tax puts its single percent in tax_rate1; the other methods fill
                    ' the two separate rates.
                    If dt.Rows(0)("tax_method") & "" = "flat_rate" Then
                        .tax_rate1 = dt.Rows(0)("flat_rate_percent")
                    Else
                        .tax_rate1 = dt.Rows(0)("rate1_percent")
                        .tax_rate2 = dt.Rows(0)("rate2_percent")
                    End If
                    .tax_rate_exp = dt.Rows(0)("expense_slip_rate_percent")
                    .tax_rate_time = dt.Rows(0)("time_slip_rate_percent")

                End If
                ' isdt is True when either query returned a row, so billing settings are written
                ' even if only the tax table has data.
                If isdt Then
                    .Insert_project_bill()
                End If

            End With



            ' dt now holds the tax rows. Job code tax settings are copied only for the
            ' slip_specific and two_rates methods.
            If dt.Rows(0)("tax_method") = "slip_specific" Or dt.Rows(0)("tax_method") = "two_rates" Then
                Dim prjJobCode As New project_job_code
                ' Joins the preference job codes to the job codes already copied into this
                ' project, so Add_Project_Job_Codes must have run first.
                str_sql = "SELECT PJ.project_job_code_id, PJC.pref_job_code_id, PJC.tax_rate_percent, PJC.use_tax_rate_1, PJC.use_tax_rate_2 " & _
               "FROM pref_job_codes PJC INNER JOIN project_job_code PJ ON PJC.pref_job_code_id=PJ.pref_job_code_id AND PJ.project_id='" _
               & prjid.ToString & "' " & _
               "WHERE PJC.ol_client_id = " & ol_client_id & " AND PJC.pref_project_types_id = '" & prjType & "' " & _
               "AND (PJC.tax_rate_percent IS NOT NULL OR PJC.tax_rate_percent <> 0) OR (PJC.use_tax_rate_1 IS NOT NULL OR PJC.use_tax_rate_1 <> 0) " & _
               "OR (PJC.use_tax_rate_2 IS NOT NULL OR PJC.use_tax_rate_2 <>0)"
                dt.Clear()

                dt = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection), str_sql)
                If (dt IsNot Nothing) AndAlso dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        With prjJobCode
                            ' The percent is stored as a fraction, so 7 becomes 0.07; a
                            ' non-numeric value stores Nothing.
                            If IsNumeric(dt.Rows(i)("tax_rate_percent").ToString) Then
                                .tax_slipspecific_rate = CDbl(dt.Rows(i)("tax_rate_percent").ToString) / 100
                            Else
                                .tax_slipspecific_rate = Nothing
                            End If
                            .tax_tworates_userate1 = dt.Rows(i)("use_tax_rate_1").ToString
                            .tax_tworates_userate2 = dt.Rows(i)("use_tax_rate_2").ToString
                            .Update_project_job_code(dt.Rows(i)("project_job_code_id"))

                        End With
                    Next
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when neither the name nor the number already exists in project, and errors
    ''' return False. On a duplicate it empties the matching form box and alerts, and
    ''' btnContClient_Click relies on that emptied box to stop.
    ''' </summary>
    Private Function check_duplicate_projectno_Project_name(ByVal pnum As String, ByVal pname As String) As Boolean
        Try
            Dim str As String
            Dim existName, existNumber As String
            ' MAX yields a single row even with no match. existName <> Nothing is True only for a
            ' non-empty result, because VB compares Nothing as an empty string.
            str = "SELECT MAX(project_name) as project_name FROM project WHERE project_name='" & pname.Replace("'", "''") & "';"
            existName = gf_ExecuteQueryScalar(str, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If existName <> Nothing Then
                txtprjName.Text = ""
                Alert.Show("Duplicate project name!")
                Return False
            End If
            str = ""
            str = "SELECT MAX(Project_number) as project_number FROM project WHERE project_number='" & pnum.Replace("'", "''") & "';"
            existNumber = gf_ExecuteQueryScalar(str, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            ' When the stored maximum equals the given number, it is a duplicate; an empty number
            ' that matches gets its own message.
            If existNumber = pnum Then
                txtprjNo.Text = ""
                If pnum = "" Then
                    Alert.Show("Project number cannot be empty!")
                Else
                    Alert.Show("duplicate project number!")
                End If
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a misc row using the default area unit for both the construction and sitework units.
    ''' Nothing is inserted when preferences have no default unit.
    ''' </summary>
    Private Sub Add_Project_Misc(ByVal prjid As System.Guid)
        Try
            Dim objprojMisc As project_misc
            Dim pMiscId As System.Guid
            pMiscId = Guid.NewGuid
            objprojMisc = New project_misc(pMiscId.ToString)

            Dim defaultAreaUnits As String
            defaultAreaUnits = "SELECT default_area_unit_of_measure FROM preferences;"
            defaultAreaUnits = gf_ExecuteQueryScalar(defaultAreaUnits, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If defaultAreaUnits <> "" Then
                With objprojMisc
                    .project_misc_id = pMiscId
                    .project_id = prjid
                    .ol_client_id = CInt(Session("gs_ol_client").ToString)
                    .construction_unit = defaultAreaUnits
                    .sitework_unit = defaultAreaUnits
                    .Insert_project_misc()

                End With
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub duplicate_Template_Project()

    End Sub

    ''' <summary>
    ''' Rebinds the template grid from the database at the new page.
    ''' </summary>
    Private Sub gridTemplates_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridTemplates.PageIndexChanged
        gridTemplates.CurrentPageIndex = e.NewPageIndex
        fill_project_template()
    End Sub

    ''' <summary>
    ''' Enters template mode. It stores the template's project_id from cell 0, fills the name box
    ''' with a placeholder and disables it, clears the type radios and the chosen client, and hides
    ''' the client grid.
    ''' </summary>
    Private Sub gridTemplates_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gridTemplates.SelectedIndexChanged
        ViewState("Template_Project_Id") = gridTemplates.SelectedItem.Cells(0).Text
        txtprjName.Text = "Edit Project name"
        txtprjName.Enabled = False
        radBillable.Checked = False
        radRFP.Checked = False
        radInternal.Checked = False
        grid.Visible = False
        Hidden_Contact_Id.Value = ""
        ' The radios were just cleared, so this always runs, and generate_project_number reads the
        ' non-RFP counter.
        If radInternal.Checked = False Then
            generate_project_number()
        End If

    End Sub

    Protected Sub cmd_find_Click(sender As Object, e As ImageClickEventArgs) Handles cmd_find.Click

        fp_fillSearchedData()
    End Sub

    ''' <summary>
    ''' Filters the cached client list to names containing the search text and shows the first page;
    ''' quotes are doubled so the RowFilter literal stays valid. On the project-list path the cached
    ''' names are truncated, so text beyond their first 15 characters does not match.
    ''' </summary>
    Private Sub fp_fillSearchedData()

        Try

            Dim dv As New DataView
            dv.Table = CType(ViewState("GridClient_datasource"), DataTable)
            dv.RowFilter = "contact_name LIKE '%" & txtsearch.Text.Trim.Replace("'", "''") & "%'"
            grid.DataSource = dv
            grid.CurrentPageIndex = 0
            grid.DataBind()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The search runs from the image button, from this link and whenever the search text changes.
    ''' </summary>
    Protected Sub lnkfind_Click(sender As Object, e As EventArgs) Handles lnkfind.Click
        fp_fillSearchedData()
    End Sub

    Protected Sub txtsearch_TextChanged(sender As Object, e As EventArgs) Handles txtsearch.TextChanged
        fp_fillSearchedData()
    End Sub
End Class
