Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for a popup page that creates, loads, edits and deletes a single submittal, along
''' with its contacts, status history, documents and related submittals. State that must survive
''' postbacks is kept in ViewState: SubmittalID, Project_ID, Contact_ID, eventId, sEventID,
''' created_by_id, StatusIndex and _SQLContacts. Session supplies the database connection, the
''' current user, the client date and the Submittals permission string. Handlers index into that
''' string by character position to decide what is allowed.
''' </summary>
Public Class ProjectSubmittalDetailview
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents TransactionDetailFrm As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lnkNew As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents LnkDel As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkbtnassignproject As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkbtnviewproject As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtclcprojectnamefull As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkbtAssignContact As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents gridContact As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Gridhistory As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridSubmittals As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkbtnAssignDoc As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents gridDocs As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCreatedDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCreateTime As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtSbmittalno As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label9 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlStatus As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label10 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtdescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label11 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCSICode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label12 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCSIName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label13 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtColorSel As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label14 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMatSel As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkreceived As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtReceived As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReturned As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReferred As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReturnedGC As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label15 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCopyReceived As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCopyReturned As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCopyReferred As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCopyGC As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkCreateToDo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewToDo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkToDo As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label16 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPlanned As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label17 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlSubmittedby As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label18 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlResponsibleuser As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label19 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReferredto As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label20 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtComments As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnBindData As Global.System.Web.UI.WebControls.Button
    Protected WithEvents donBtn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ddlprojectContact As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnContactSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddAllContact As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddContact As Global.System.Web.UI.WebControls.Button
    Protected WithEvents HiddenCSICode As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenCSIName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdn_contact As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdn_selected_subID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCurrentDate As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnsecurity As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnStoreDocPath As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdndisablelink As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnModule As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDelSubmittal As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDelSubmittalall As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAOMode As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Because this field is Shared, one value is held for the whole application domain and is
    ''' visible to every request and user, not to just one page instance.
    ''' </summary>
    Public Shared index As Integer
#Region " Code from previous version "

    ''' <summary>
    ''' On first load, the page either loads an existing submittal named in the query string or
    ''' creates and saves a new one. It then fills every grid and list and builds the client-side
    ''' permission flags. On postback, it strips date formatting and dispatches the client actions
    ''' that require a save first.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The page works only when the stored session ID matches the live session. Otherwise it
        ' writes the expiry message, and Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' This runs on every request, postbacks included, so the client always sees the current
        ' session mode.
        hdnAOMode.Value = Session("Mode")
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Try
            If Not IsPostBack() Then
                ' Unless the page was opened from the project page (Page or LogPage equals
                ' "Project"), the project values held in session are cleared.
                ' fp_Update_Existing_Record then falls back to splitting txtclcprojectnamefull to
                ' get the project number and name.
                If Request.QueryString("Page") <> "Project" And Request.QueryString("LogPage") <> "Project" Then
                    Session("pid") = Nothing
                    Session("pnum") = Nothing
                    Session("pname") = Nothing
                End If
                ' The permission string is fetched again on each first load. Every later check
                ' reads single characters from it, comparing them with "0".
                Session("Submittal") = Security.gf_getSecurity(Security.SecModules.Submittals)

                hdnCurrentDate.Value = AOCulture.gf_ApplyDateFormat(CStr(Session("ClientDate")))
                ' Both IDs start as empty strings rather than Nothing, because the methods below
                ' test them against "" to pick a project-based or contact-based query.
                Me.ViewState("Contact_ID") = ""
                Me.ViewState("Project_ID") = ""

                ' Concatenating with "" turns a missing query value into "", so this single test
                ' covers both an absent parameter and an empty one.
                If (String.Concat(Request.QueryString("SubmittalID"), "") <> "") Then
                    ' Single quotes are doubled because this ID is pasted into SQL string literals
                    ' by almost every method on the page.
                    Me.ViewState("SubmittalID") = Request.QueryString("SubmittalID").Replace("'", "''")
                    Dim str As String
                    ' The contact and project links are read back from their join tables. An empty
                    ' scalar result leaves the matching ViewState entry as "", and fpfilldata then
                    ' uses the other one.
                    str = "SELECT contact_id FROM [submittal_contact] WHERE [submittal_id] = '" & Me.ViewState("SubmittalID") & "';"
                    str = mdlData.gf_ExecuteQueryScalar(str, clsEvents.Connection)
                    If str <> "" Then
                        Me.ViewState("Contact_ID") = str.Trim
                    End If
                    str = "SELECT [project_id] FROM [submittal_project] WHERE [submittal_id] = '" & Me.ViewState("SubmittalID") & "';"
                    str = mdlData.gf_ExecuteQueryScalar(str, clsEvents.Connection)
                    If str <> "" Then
                        Me.ViewState("Project_ID") = str.Trim
                    End If
                    ' The highest event_id of the fixed event type linked to this submittal is
                    ' kept in sEventID. fp_CreateToDo stops early whenever this value is
                    ' non-empty, so only one such item is created from this page.
                    Me.ViewState("sEventID") = mdlData.gf_ExecuteQueryScalar("select max(event_id) from event WHERE event_type_id = '00000002-0000-0000-0000-000000000000' AND  Submittal_ID = '" & Me.ViewState("SubmittalID") & "';", clsEvents.Connection)
                    If (Me.ViewState("sEventID") & "" <> "") Then
                        ' When an event exists, the link closes this popup and sends the opener's
                        ' parent window to that event's calendar detail. Otherwise it shows an
                        ' alert, and "return false" cancels the postback.
                        lnkViewToDo.Attributes.Add("onclick", "window.close();parent.opener.parent.window.location = '../cal/CalendarDetailView.aspx?pEventID=" + Me.ViewState("sEventID") + "&SelectedTab=EventDetails&Page=Calendar'")
                    Else
                        lnkViewToDo.Attributes.Add("onclick", "alert('No To Do item exists for this submittal.'); return false;")
                    End If
                    ' The dropdowns must be bound before fpfilldata runs, because fpfilldata
                    ' selects values in ddlType, ddlStatus and ddlResponsibleuser. Project_ID must
                    ' already be set, because it filters the responsible-user list.
                    Call fp_fillCombo()

                Else

                    ' This is the new-record branch: the project and contact come from the query
                    ' string instead of from an existing submittal.
                    Me.ViewState("Contact_ID") = String.Concat(Request.QueryString("Contact_ID"), "").Replace("'", "''")
                    Me.ViewState("Project_ID") = String.Concat(Request.QueryString("Project_ID"), "").Replace("'", "''")
                    ' The value is trimmed so that later "" comparisons and Guid.Parse calls see
                    ' the bare ID.
                    Me.ViewState("Project_ID") = Me.ViewState("Project_ID").ToString.Trim
                    Call fp_fillCombo()
                    If Not Session("ClientDate") Is Nothing Then
                        ' When present, the session client date is used, reduced to its date part
                        ' and converted to text by late binding. Otherwise the server date is
                        ' written as MM/dd/yyyy.
                        txtCreatedDate.Text = Session("ClientDate").Date
                    Else
                        txtCreatedDate.Text = Date.Now.ToString("MM/dd/yyyy")
                    End If
                    If Not Session("ClientDate") Is Nothing Then
                        txtReceived.Text = Session("ClientDate").Date
                    Else
                        txtReceived.Text = Date.Now.ToString("MM/dd/yyyy")
                    End If

                    If Not Session("ClientDate") Is Nothing Then
                        ' The time is shown in 12-hour form with AM/PM, so a client time of 14:05
                        ' becomes "02:05 PM". fp_Create_New_Record later appends this text to the
                        ' created date.
                        txtCreateTime.Text = String.Format("{0:hh:mm tt}", Session("ClientDate"))
                    Else
                        txtCreateTime.Text = TimeOfDay.ToString("hh:mm tt")
                    End If
                    ' The new submittal is saved to the database on first open, so every later
                    ' handler works against a stored SubmittalID. This call also reloads the form,
                    ' the history and the submittal grid itself.
                    Call fp_Create_New_Record()
                    lnkViewToDo.Attributes.Add("onclick", "alert('No To Do item exists for this submittal.'); return false;")

                End If
                ' Order matters here. fpfilldata stores eventId, which fp_fillAssignedDocuments
                ' needs to find documents. It also stores created_by_id, which the
                ' delete-permission checks below compare with the current user.
                Call fp_FillSessions()
                Call fp_FillGridSubmittals()
                Call fpfilldata()
                Call fp_fillAssignedContacts()
                Call fp_fillGridHistory()
                Call fp_Fill_Project_Contact_Dropdownlist()
                Call fp_fillAssignedDocuments()
                ' The project box is filled from Project_ID in the "number:name" form that later
                ' code splits on the colon.
                If Me.ViewState("Project_ID") <> Nothing Then
                    fp_fillAssignedProject(Me.ViewState("Project_ID"))
                End If
                ' When oldProjectId is supplied, Project_ID takes that value, while the
                ' parameterless overload fills the displayed name from the newProjectId parameter.
                If Request.QueryString("oldProjectId") <> Nothing Then
                    Me.ViewState("Project_ID") = Request.QueryString("oldProjectId").Replace("'", "''")
                    fp_fillAssignedProject()
                End If
                'Security
                If Session("Submittal")(0) = "0" Then
                    ' hdnsecurity becomes "&"-joined flags taken from permission positions 0, 1,
                    ' 4, 5, 3 and 2, in that order. For example, positions 0–5 of "110101" give
                    ' "1&1&0&1&1&0".
                    hdnsecurity.Value = "0"
                Else
                    hdnsecurity.Value = "1"
                End If
                If Session("Submittal")(1) = "0" Then
                    hdnsecurity.Value = hdnsecurity.Value & "&0"
                Else
                    hdnsecurity.Value = hdnsecurity.Value & "&1"
                End If

                ' hdnDelSubmittal is "false" only when position 4 is "0" and the current user
                ' created the record. hdnDelSubmittalall is "false" only when position 5 is "0"
                ' and someone else created it. LnkDel_Click repeats the same test on the server.
                If Session("Submittal")(4) = "0" And Session("gs_user_id") = Me.ViewState("created_by_id") Then
                    hdnDelSubmittal.Value = "false"
                Else
                    hdnDelSubmittal.Value = "true"
                End If
                If Session("Submittal")(4) = "0" Then
                    hdnsecurity.Value = hdnsecurity.Value & "&0"
                Else
                    hdnsecurity.Value = hdnsecurity.Value & "&1"
                End If
                If Session("Submittal")(5) = "0" And Not Session("gs_user_id") = Me.ViewState("created_by_id") Then
                    hdnDelSubmittalall.Value = "false"
                Else
                    hdnDelSubmittalall.Value = "true"
                End If

                If Session("Submittal")(5) = "0" Then
                    hdnsecurity.Value = hdnsecurity.Value & "&0"
                Else
                    hdnsecurity.Value = hdnsecurity.Value & "&1"
                End If
                If Session("Submittal")(3) = "0" Then
                    hdnsecurity.Value = hdnsecurity.Value & "&0"
                Else
                    hdnsecurity.Value = hdnsecurity.Value & "&1"
                End If

                If Session("Submittal")(2) = "0" Then

                    ' The status index is saved only when status changes are not permitted.
                    ' ddlStatus_SelectedIndexChanged restores this index when it refuses a change.
                    Me.ViewState("StatusIndex") = ddlStatus.SelectedIndex
                    hdnsecurity.Value = hdnsecurity.Value & "&0"
                Else
                    hdnsecurity.Value = hdnsecurity.Value & "&1"
                End If
                ' This runs last so that disabling controls overrides everything above it. In the
                ' new-record path, fp_Create_New_Record has already set ActionMode to "Insert",
                ' which keeps the controls enabled.
                Call fp_VaidateEditSecurity()
            End If
            If Page.IsPostBack Then
                ' Each postback removes the display date format before handlers read the boxes.
                ' PreRender applies it again, so the two calls always alternate.
                AOCulture.gf_RemoveFormat(AOCulture.Format.Date, txtCreatedDate, txtReceived, txtReturned, txtReturnedGC, txtReferred, txtPlanned)

            End If

            ' The form field named by postEventSourceID may carry one of three client function
            ' calls. When it does, the record is saved first, and fp_Update_Existing_Record sends
            ' the same call back as a startup script, so the client action runs against saved
            ' data.
            If Page.IsPostBack AndAlso Not IsNothing(Request.Form(postEventSourceID)) Then
                Dim sProcName As Object = Request.Form(postEventSourceID).Trim

                If sProcName = "fp_AssignProject()" Or sProcName = "fp_AssignContacts()" Or sProcName = "fp_AssignDocuments()" Then
                    Call fp_Update_Existing_Record(sProcName)
                Else
                    ' Any other value is ignored, so arbitrary text from that field is never sent
                    ' back to the browser.
                    sProcName = ""
                End If

            End If

        Catch ex As Exception

        End Try
        ' This runs on every request after the Try block, including when an exception was
        ' swallowed.
        AOCulture.gf_AddDateFormatInfo(Me)

    End Sub
#End Region
    ''' <summary>
    ''' When permission position 9 is "0" and no ActionMode is set, all fields and the assign links
    ''' are disabled. ActionMode is "Insert" after a record is created and is cleared by
    ''' donBtn_Click, so a user without edit rights can still fill in a submittal they have just
    ''' created.
    ''' </summary>
    Public Sub fp_VaidateEditSecurity()
        Try
            'If Security permission is set to No Edit
            If Session("Submittal")(9) = "0" And (Session("ActionMode") Is Nothing Or Session("ActionMode") = "") Then
                ' hdndisablelink tells client script to disable links as well. fp_EnableCtrls
                ' reverses this by calling fp_restorelinks on the client.
                hdndisablelink.Value = "true"
                lnkbtnAssignDoc.Enabled = False
                lnkbtnassignproject.Enabled = False

                txtCreatedDate.Enabled = False
                txtCreateTime.Enabled = False
                txtSbmittalno.Enabled = False
                ddlType.Enabled = False
                ddlStatus.Enabled = False
                txtdescription.Enabled = False
                txtCSICode.Enabled = False
                txtCSIName.Enabled = False
                txtColorSel.Enabled = False
                txtMatSel.Enabled = False

                txtReceived.Enabled = False
                txtReturned.Enabled = False
                txtReferred.Enabled = False
                txtReturnedGC.Enabled = False

                txtCopyReceived.Enabled = False
                txtCopyReturned.Enabled = False
                txtCopyReferred.Enabled = False
                txtCopyGC.Enabled = False
                txtPlanned.Enabled = False
                ddlSubmittedby.Enabled = False
                ddlResponsibleuser.Enabled = False
                txtReferredto.Enabled = False
                txtComments.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Hands the path held in hdnStoreDocPath to Document.gf_DownloadFile, with an empty second
    ''' argument. Any error is swallowed.
    ''' </summary>
    Private Sub downLoadFile()
        Try
            Dim strSERVER As String
            strSERVER = hdnStoreDocPath.Value
            Document.gf_DownloadFile(Me, strSERVER, "")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' This overload reads the project ID from the newProjectId query parameter, escaping quotes
    ''' itself. It writes "number:name", for example "1024:Library", and leaves the box unchanged
    ''' when no project row is found.
    ''' </summary>
    Private Sub fp_fillAssignedProject()
        Dim sSQL As String
        Dim dt As DataTable
        sSQL = "SELECT project_name,project_number FROM project " & _
               "WHERE project_id='" & String.Concat(Request.QueryString("newProjectId"), "").Replace("'", "''") & "';"
        dt = New DataTable
        dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
        If dt.Rows.Count > 0 Then
            txtclcprojectnamefull.Text = dt.Rows(0)("project_number") & ":" & dt.Rows(0)("project_name")
        End If
    End Sub
    ''' <summary>
    ''' The caller must pass an ID whose quotes are already doubled, as Project_ID from Page_Load
    ''' is. fp_Update_Existing_Record and fp_CreateToDo read the "number:name" text back, taking
    ''' part 0 as the number and part 1 as the name.
    ''' </summary>
    Private Sub fp_fillAssignedProject(ByVal pid As String)
        Dim sSQL As String
        Dim dt As DataTable
        sSQL = "SELECT project_name,project_number FROM project " &
               "WHERE project_id='" & pid & "';"
        dt = New DataTable
        dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
        If dt.Rows.Count > 0 Then
            txtclcprojectnamefull.Text = dt.Rows(0)("project_number") & ":" & dt.Rows(0)("project_name")
        End If
    End Sub
    ''' <summary>
    ''' Empties the text boxes and unbinds the contact, history and submittal grids before
    ''' lnkNew_Click creates a fresh record. The dropdowns, the description and the document grid
    ''' are left as they are.
    ''' </summary>
    Private Sub clear_Ctrls()
        txtCreatedDate.Text = ""
        txtCreateTime.Text = ""
        txtclcprojectnamefull.Text = ""
        txtCSICode.Text = ""
        txtCSIName.Text = ""
        txtColorSel.Text = ""
        txtMatSel.Text = ""
        txtReturned.Text = ""
        txtReferred.Text = ""
        txtReturnedGC.Text = ""
        txtReceived.Text = ""
        txtPlanned.Text = ""
        txtCopyReceived.Text = ""
        txtCopyReturned.Text = ""
        txtCopyReferred.Text = ""
        txtCopyGC.Text = ""
        txtReferredto.Text = ""
        txtComments.Text = ""
        txtSbmittalno.Text = ""
        gridContact.DataSource = Nothing
        gridContact.DataBind()
        Gridhistory.DataSource = Nothing
        Gridhistory.DataSource = Nothing
        Gridhistory.DataBind()
        gridSubmittals.DataSource = Nothing
        gridSubmittals.DataBind()
    End Sub
    ''' <summary>
    ''' Lists the status changes oldest first, with each status's value-list description and the
    ''' user's name. The LEFT JOIN keeps rows that have no user. The INNER JOIN drops rows whose
    ''' status has no value-list entry.
    ''' </summary>
    Private Sub fp_fillGridHistory()
        Try
            Dim sSQL As String
            sSQL = "SELECT SH.submittal_status_history_id,SH.status_id,SH.is_system,SH.status_date,VLV.description as status,UT.clc_user_name FROM submittal_status_history SH " & _
                    "INNER JOIN value_lists_values VLV ON SH.status_id=VLV.vl_values_id " & _
                    "LEFT JOIN user_table UT ON SH.user_id=UT.user_id " & _
                    "WHERE SH.submittal_id='" & Me.ViewState("SubmittalID").ToString & "' ORDER BY SH.status_date;"
            Dim dt As DataTable
            dt = New DataTable
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
            ' The grid is rebound only when rows come back, so an empty result leaves the grid
            ' showing its previous binding.
            If dt.Rows.Count > 0 Then
                Gridhistory.DataSource = dt
                Gridhistory.DataBind()
            End If
            dt.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Loads the current submittal into the form. The row is found through the project link when
    ''' Project_ID is set, otherwise through the contact link. With neither ID, or with no
    ''' SubmittalID, the method returns and the form stays as it is.
    ''' </summary>
    Private Sub fpfilldata()
        Try
            If Me.ViewState("SubmittalID") Is Nothing OrElse Me.ViewState("SubmittalID").ToString() = "" Then
                Return
            End If
            Dim bIsProj As Boolean
            Dim sSQL As String
            Dim sKey As String
            If Me.ViewState("Project_ID") = "" Then
                If Me.ViewState("Contact_ID") = "" Then
                    Exit Sub
                End If
                sKey = Me.ViewState("Contact_ID")
            Else
                bIsProj = True
                sKey = Me.ViewState("Project_ID")
            End If
            ' SQL Server convert style 100 gives text like "Jan  5 2024  2:05PM", and right(...,7)
            ' keeps " 2:05PM" as createTime. Because of the LEFT JOIN to event, several rows can
            ' come back, and only the first row is used.
            sSQL = "SELECT S.*,right(convert(varchar,S.create_date,100),7) as createTime, E.event_date,E.clc_eventstatus, E.description,VLV.description as csi_name FROM submittal S " &
               "LEFT JOIN value_lists_values VLV ON S.csi_nr=VLV.code " &
               " INNER JOIN "
            If bIsProj Then
                sSQL = sSQL & "submittal_project SP ON S.submittal_id = SP.submittal_id LEFT JOIN event E ON S.submittal_id = E.submittal_id " &
                "WHERE SP.project_id='" & sKey & "' "
            Else
                sSQL = sSQL & "submittal_contact SC ON S.submittal_id = SC.submittal_id LEFT JOIN event E ON S.submittal_id = E.submittal_id " &
                "WHERE SC.contact_id='" & sKey & "' "
            End If
            sSQL = sSQL & " AND S.ol_client_id =1 "
            sSQL = sSQL & " AND S.submittal_id='" & Me.ViewState("SubmittalID").ToString & "';"
            Dim dt As DataTable = New DataTable()
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)

            ' An empty result leaves every control as it was, including eventId and created_by_id.
            If (dt Is Nothing) Or (dt.Rows.Count = 0) Then
                Exit Sub
            End If

            txtCreatedDate.Text = CDate(dt.Rows(0)("create_date")).Date
            txtCreateTime.Text = dt.Rows(0)("createTime")
            txtclcprojectnamefull.Text = dt.Rows(0)("clc_project_name_full").ToString
            txtCSICode.Text = dt.Rows(0)("csi_nr").ToString
            txtCSIName.Text = dt.Rows(0)("csi_name").ToString
            txtColorSel.Text = dt.Rows(0)("color_selected").ToString
            txtMatSel.Text = dt.Rows(0)("material_selected").ToString
            ' Concatenating with "" turns DBNull into "", so a null date leaves its box untouched
            ' instead of writing blank text.
            If (dt.Rows(0)("date_returned") & "" <> "") Then
                txtReturned.Text = dt.Rows(0)("date_returned").ToString
            End If
            If (dt.Rows(0)("date_referred") & "" <> "") Then
                txtReferred.Text = dt.Rows(0)("date_referred").ToString
            End If
            If (dt.Rows(0)("date_returned_to_gc") & "" <> "") Then
                txtReturnedGC.Text = dt.Rows(0)("date_returned_to_gc").ToString
            End If
            ' The Received box shows the joined event's date, not a column of the submittal
            ' itself.
            If dt.Rows(0)("event_date") & "" <> "" Then
                txtReceived.Text = dt.Rows(0)("event_date").ToString
            End If
            If dt.Rows(0)("planned_submittal_date") & "" <> "" Then
                txtPlanned.Text = dt.Rows(0)("planned_submittal_date").ToString
            End If
            txtCopyReceived.Text = dt.Rows(0)("nr_copies_rcvd").ToString
            txtCopyReturned.Text = dt.Rows(0)("nr_copies_returned").ToString
            txtCopyReferred.Text = dt.Rows(0)("nr_copies_referred").ToString
            txtCopyGC.Text = dt.Rows(0)("nr_copies_returned_to_gc").ToString
            ' Setting SelectedValue to a value that is not in the list throws. The outer Catch
            ' then skips everything below, including the eventId and created_by_id assignments at
            ' the end.
            If dt.Rows(0)("responsible_user_id") IsNot DBNull.Value Then
                ddlResponsibleuser.SelectedValue = dt.Rows(0)("responsible_user_id").ToString()
            End If
            txtReferredto.Text = dt.Rows(0)("referred_to").ToString
            txtComments.Text = dt.Rows(0)("comments").ToString
            txtSbmittalno.Text = dt.Rows(0)("submittal_nr").ToString
            If dt.Rows(0)("submittal_type_id") IsNot DBNull.Value Then
                ddlType.SelectedValue = dt.Rows(0)("submittal_type_id").ToString()
            End If
            If dt.Rows(0)("status_id") IsNot DBNull.Value Then
                ddlStatus.SelectedValue = dt.Rows(0)("status_id").ToString()
            End If

            Dim objSubmittal As submittal = New submittal

            ' The project name is set again here. The description box is filled from the
            ' submittal's own clc_event_description column.
            txtclcprojectnamefull.Text = dt.Rows(0)("clc_project_name_full").ToString
            txtdescription.Text = dt.Rows(0)("clc_event_description").ToString

            If dt.Rows(0)("responsible_user_id") IsNot DBNull.Value Then
                ddlResponsibleuser.SelectedItem.Value = dt.Rows(0)("responsible_user_id").ToString()
            End If

            If dt.Rows(0)("submitted_by") IsNot DBNull.Value Then
                ' Setting a list control's Text selects the item whose value matches, so
                ' submitted_by is matched against the value-list IDs bound in fp_fillCombo.
                ddlSubmittedby.Text = dt.Rows(0)("submitted_by").ToString()
            End If
            sSQL = "SELECT Count(s.submittal_id) FROM submittal s inner join  event e " & _
                "on s.submittal_id=e.submittal_id  " & _
                "WHERE s.submittal_id='" & Me.ViewState("SubmittalID").ToString & "' AND e.event_type_id = '00000002-0000-0000-0000-000000000000';"
            sSQL = mdlData.gf_ExecuteQueryScalar(sSQL, clsEvents.Connection)
            ' Integer.Parse throws on a non-numeric scalar result, and the Catch then skips the
            ' final two assignments.
            If Integer.Parse(sSQL) > 0 Then
                chkToDo.Checked = True
                chkToDo.Enabled = False
                lnkCreateToDo.Text = "View Todo"
                chkToDo.Visible = False
            Else
                chkToDo.Checked = False
                chkToDo.Enabled = True
                lnkCreateToDo.Text = "Create Todo"
                chkToDo.Visible = False
            End If
            ' These values are stored last, so they are set only when everything above succeeded.
            ' fp_fillAssignedDocuments and the delete-permission checks depend on them.
            ViewState("eventId") = dt.Rows(0)("event_id")
            Me.ViewState("created_by_id") = dt.Rows(0)("created_by_id").ToString()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Builds the list of contacts that can still be assigned. It combines active project contacts
    ''' with active project members (matched to contacts by user_id) and leaves out those already
    ''' linked to this submittal. The UNION ALL plus GROUP BY contactID with max(Contact_Name)
    ''' collapses duplicates into one row, for example "Jane Doe, Architect".
    ''' </summary>
    Private Sub fp_Fill_Project_Contact_Dropdownlist()

        Dim sProjID As String = Me.ViewState("Project_ID").ToString
        ' Without a project there is nothing to offer, so the dropdown keeps its current items.
        If sProjID = "" Then
            Exit Sub
        End If
        Dim sSQLContacts As String = ""
        sSQLContacts = "SELECT ContactID,max(Contact_Name) as Contact_Name  from( SELECT DISTINCT c.contact_id AS ContactID" & _
                      ",CASE WHEN pc.contact_role IS NOT NULL THEN c.contact_name + ', ' + pc.contact_role ELSE c.contact_name END AS Contact_Name " & _
                      "FROM project_contact pc LEFT JOIN contact c ON pc.contact_id = c.contact_id " & _
                      "WHERE pc.ol_client_id = 1 AND pc.is_active = 1 " & _
                      "AND pc.project_id = '" & sProjID & "'" & _
                      " AND  pc.contact_id NOT IN (SELECT dc.contact_id " & _
                                            "FROM submittal_contact dc " & _
                                            "WHERE dc.submittal_id = '" & Me.ViewState("SubmittalID").ToString & "' " & _
                                            "AND   dc.contact_id IS NOT NULL) " & _
                      "UNION ALL " & _
                      "SELECT DISTINCT c.contact_id AS ContactID" & _
                      ",CASE WHEN pm.member_role IS NOT NULL THEN c.contact_name + ', ' + pm.member_role ELSE c.contact_name END AS Contact_Name " & _
                      "FROM project_member pm LEFT JOIN contact c ON pm.user_id = c.user_id " & _
                      "WHERE pm.ol_client_id = 1 AND pm.flag_active = 1 " & _
                      "AND pm.project_id ='" & sProjID & "' " & _
                      "AND pm.user_id NOT IN (SELECT dc.contact_id " & _
                                        "FROM submittal_contact dc " & _
                                        "WHERE dc.submittal_id = '" & Me.ViewState("SubmittalID").ToString & "' " & _
                                        "AND dc.contact_id IS NOT NULL) )AS _Table GROUP BY contactID "
        ' The exact query text is stored before it runs. btnAddAllContact_Click reruns it, so "add
        ' all" uses the same filter, evaluated against the assignments that exist at click time.
        Me.ViewState("_SQLContacts") = sSQLContacts
        Dim dtContactsProj As DataTable = New DataTable
        Dim dtrowContacts As DataRow = dtContactsProj.NewRow
        dtContactsProj = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQLContacts)
        ' A blank row with an empty Guid is inserted at index 0, so the bound list opens with
        ' nothing chosen.
        dtrowContacts = dtContactsProj.NewRow
        dtrowContacts(1) = ""
        dtrowContacts(0) = System.Guid.Empty
        dtContactsProj.Rows.InsertAt(dtrowContacts, 0)

        ddlprojectContact.Items.Add("")
        ddlprojectContact.DataSource = dtContactsProj
        ddlprojectContact.DataTextField = "Contact_Name"
        ddlprojectContact.DataValueField = "ContactID"
        ddlprojectContact.DataBind()
        dtContactsProj.Dispose()
    End Sub

    ''' <summary>
    ''' Lists active, non-folder documents linked to the submittal's event through event_document,
    ''' using the eventId that fpfilldata or fp_Create_New_Record stored. A missing eventId
    ''' concatenates as "", which matches no rows. A null file icon falls back to the close image
    ''' path.
    ''' </summary>
    Private Sub fp_fillAssignedDocuments()
        Dim sSQL As String = ""
        If (Me.ViewState("SubmittalID") IsNot Nothing) Then
            sSQL = "SELECT  ed.event_document_id, d.document_id , isNull(d.clc_file_type_icon,'../AO_Images/Close.gif')as clc_file_type_icon " & _
                    ", d.title as 'Title', d.description as 'Description',file_unc_path,"
            sSQL = sSQL & "d.clc_file_type ,d.document_date as 'Date', d.created_by_id,ut.clc_user_name "
            sSQL = sSQL & "FROM document d "
            sSQL = sSQL & "LEFT JOIN document_project b ON  d.document_id = b.document_id "
            sSQL = sSQL & "LEFT JOIN user_table ut ON  d.created_by_id= ut.user_id "
            sSQL = sSQL & "LEFT JOIN event_document ed  ON  d.document_id= ed.document_id "
            sSQL += "WHERE  ed.event_id = '" & Me.ViewState.Item("eventId") & "' "
            sSQL = sSQL & "and d.document_status = 'active' and (d.is_folder is null or d.is_folder=0);"
            Dim dt As DataTable = New DataTable
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
            If Not (dt Is Nothing) Or (dt.Rows.Count > 0) Then
                gridDocs.DataSource = dt
                gridDocs.DataBind()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks value list 13 or 26 from the preference flag (0 or 1) and stores two lookup tables in
    ''' session for the CSI autocomplete. The rows look like "code |. id : description" and
    ''' "description |. id : code". The keys CSI_Code_ajax and CSI_Name_ajax are the names that
    ''' PreRender passes to GetItems.
    ''' </summary>
    Private Sub fp_FillSessions()
        Try

            Dim sSQL As String
            Dim sCSIType As String
            sSQL = ""
            sSQL = "Select flag_csi_format FROM preferences;"
            sSQL = mdlData.gf_ExecuteQueryScalar(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            ' The scalar text is compared with the number 0 through late binding. A flag other
            ' than 0 or 1 leaves sCSIType as Nothing, so both queries filter on vl_id=''.
            If sSQL = 0 Then
                sCSIType = 13
            ElseIf sSQL = "1" Then
                sCSIType = 26
            End If
            sSQL = "SELECT distinct code, code + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))+ ' : ' + description  as ID From value_lists_values where vl_id='" & sCSIType & "';"

            Session("CSI_Code_ajax") = mdlData.gf_GetDataTable((Session("cnGlobal")), sSQL, 0, 4, Session("MaximumRecords"), True)
            sSQL = ""
            sSQL = "SELECT distinct description + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))+ ' : ' + code  as ID From value_lists_values where vl_id='" & sCSIType & "';"
            Session("CSI_Name_ajax") = mdlData.gf_GetDataTable((Session("cnGlobal")), sSQL, 0, 4, Session("MaximumRecords"), True)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Binds the type (list 12), status (list 17) and submitted-by (list 23) dropdowns, plus the
    ''' responsible users drawn from project members. Each list gets a blank first row. With no
    ''' project, only members whose project_id is null are offered.
    ''' </summary>
    Private Sub fp_fillCombo()
        Try
            Dim sProjID As String = Me.ViewState("Project_ID")
            Dim sSQL As String = ""
            Dim dt As DataTable
            Dim dtrow As DataRow
            sSQL = "SELECT DISTINCT vl_values_id,description From value_lists_values where vl_id='12';"
            dt = New DataTable
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
            dtrow = dt.NewRow
            ' The blank row's value is an empty Guid. When nothing is chosen,
            ' fp_Update_Existing_Record parses that text back to Guid.Empty instead of failing.
            dtrow(0) = System.Guid.Empty
            dtrow(1) = ""
            dt.Rows.InsertAt(dtrow, 0)
            ddlType.DataSource = dt
            ddlType.DataTextField = "description"
            ddlType.DataValueField = "vl_values_id"
            ddlType.DataBind()
            dt.Dispose()
            sSQL = "SELECT DISTINCT vl_values_id,description From value_lists_values where vl_id='17';"
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
            dtrow = dt.NewRow
            dtrow(0) = System.Guid.Empty
            dtrow(1) = ""
            dt.Rows.InsertAt(dtrow, 0)
            ddlStatus.DataSource = dt
            ddlStatus.DataTextField = "description"
            ddlStatus.DataValueField = "vl_values_id"
            ddlStatus.DataBind()
            dt.Dispose()

            sSQL = "SELECT pm.user_id,u.clc_user_name FROM project_member pm LEFT JOIN [user_table] u ON pm.user_id = u.user_id " &
                "WHERE pm.ol_client_id = 1 "
            If sProjID = "" Then
                sSQL = sSQL & " AND pm.project_id is null "
            Else
                sSQL = sSQL & " AND pm.project_id = '" & sProjID & "'"
            End If
            sSQL = sSQL & " ORDER BY u.clc_user_name Asc;"
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
            dtrow = dt.NewRow
            dtrow(0) = System.Guid.Empty
            dtrow(1) = ""
            dt.Rows.InsertAt(dtrow, 0)
            ddlResponsibleuser.DataSource = dt

            ddlResponsibleuser.DataTextField = "clc_user_name"
            ddlResponsibleuser.DataValueField = "user_id"
            ddlResponsibleuser.DataBind()
            dt.Dispose()

            sSQL = "SELECT vl_values_id,description  FROM value_lists_values WHERE vl_id='23' AND ol_client_id = 1 ORDER BY description Asc;"
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
            dtrow = dt.NewRow
            dtrow(0) = System.Guid.Empty
            dtrow(1) = ""
            dt.Rows.InsertAt(dtrow, 0)
            ddlSubmittedby.DataSource = dt
            ddlSubmittedby.DataTextField = "description"
            ddlSubmittedby.DataValueField = "vl_values_id"
            ddlSubmittedby.DataBind()
            dt.Dispose()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Creates a submittal in a fixed order. First the event is saved, and its event_id is read
    ''' back by GUIDevent_id. Then the submittal is saved with that event_id. Next come a
    ''' submittal_project row, a submittal_contact row when the session holds a contact, and an
    ''' initial status history row. Finally, the new IDs are stored in ViewState and the form is
    ''' reloaded.
    ''' </summary>
    Private Sub fp_Create_New_Record()
        Try
            ' ActionMode "Insert" keeps fields editable in fp_VaidateEditSecurity and lets status
            ' changes through in ddlStatus_SelectedIndexChanged until donBtn_Click clears it.
            Session("ActionMode") = "Insert"
            If Session("Submittal")(9) = "0" Then
                Call fp_EnableCtrls()
            End If
            Me.ViewState("SubmittalID") = Nothing
            If Not Me.ViewState("SubmittalID") Is Nothing AndAlso Me.ViewState("SubmittalID").ToString.Trim <> "" Then
                Exit Sub
            End If
            Dim sContactID As String
            Dim sProjID As String
            Dim sEventID As String
            sEventID = ""
            sContactID = ""
            sProjID = ""
            Dim objSubmittal As submittal = New submittal
            Dim objEvent As clsEvents = New clsEvents
            Dim objSubmittalProject As submittal_project = New submittal_project
            Dim objSubmittalContact As submittal_contact = New submittal_contact
            Dim objSubmittalstatus As submittal_status_history = New submittal_status_history
            objSubmittal.submittal_id = System.Guid.NewGuid

            Dim dtTDProject As DataTable = New DataTable
            ' The project row is looked up only when Project_ID is set. Otherwise dtTDProject
            ' stays an empty table, and the project fields are skipped below.
            If Not Me.ViewState.Item("Project_ID") & "" = "" Then
                dtTDProject = mdlData.gf_GetDataTable2((Session("cnGlobal")), _
                "SELECT project_name,project_number FROM project WHERE project_id='" & Me.ViewState.Item("Project_ID") & "' ")
            End If

            With objEvent
                If Not Session("ClientDate") Is Nothing Then
                    .EventDate = Session("ClientDate").Date
                Else
                    .EventDate = DateTime.Now()
                End If
                If txtCreatedDate.Text = "" Then
                    If Not Session("ClientDate") Is Nothing Then
                        txtCreatedDate.Text = Session("ClientDate").Date
                    Else
                        txtCreatedDate.Text = Date.Now.ToString("MM/dd/yyyy")
                    End If
                End If
                ' The created date text, parsed with the current culture, becomes the event date.
                ' CDate on the following lines throws for text it cannot read, and the outer Catch
                ' then stops the creation with nothing further saved.
                Dim somedate As String = txtCreatedDate.Text
                Dim outDate As DateTime = .EventDate
                DateTime.TryParse(somedate, outDate)
                .EventDate = outDate
                .create_date = CDate(txtCreatedDate.Text)
                .created_by_id = System.Guid.Parse(Session("gs_user_id"))
                .Event_Type_ID = System.Guid.Parse("00000004-0000-0000-0000-000000000000")
                .submittal_id = objSubmittal.submittal_id
                .name = "Submittal"
                .clc_eventstatus = "Pending"
                .StartDate = CDate(txtCreatedDate.Text)
                If Not Me.ViewState.Item("Project_ID") & "" = "" Then
                    .ProjectID = System.Guid.Parse(Me.ViewState.Item("Project_ID"))
                Else
                    .ProjectID = System.Guid.Empty
                End If
                .EventType = "Submittal"
                .ol_client_id = 1
                If Not dtTDProject Is Nothing AndAlso dtTDProject.Rows.Count > 0 Then
                    .ProjectNumber = dtTDProject.Rows(0).Item("project_number").ToString
                    .ProjectName = dtTDProject.Rows(0).Item("project_name").ToString
                End If
                ' A new GUID is assigned before saving so that the new event row can be found
                ' again right away to get its event_id.
                .GUIDevent_id = System.Guid.NewGuid()
                .EventStartTime = "12:00 AM"
                .EventEndTime = "12:00 AM"
                .duration = 24
                .EventAllDay = True
                .SaveRecord("", "")
            End With

            With objSubmittal
                .submittal_id = objSubmittal.submittal_id
                sEventID = "SELECT event_id FROM [event] where GUIDevent_id = '" & objEvent.GUIDevent_id.ToString & "';"
                .event_id = mdlData.gf_ExecuteQueryScalar(sEventID, System.Web.HttpContext.Current.Session("cnGlobal"))

                .ol_client_id = 1
                ' Combines the date part with the time text. For example, "03/14/2024" and "02:05
                ' PM" become "03/14/2024 02:05 PM", which late binding converts when it is
                ' assigned.
                .create_date = CDate(txtCreatedDate.Text).Date & " " & txtCreateTime.Text
                .user_id = System.Guid.Parse(Session("gs_user_id"))
                .modify_date = DateTime.Now
                If Not Session("ClientDate") Is Nothing Then
                    .status_date = Session("ClientDate").Date
                Else
                    .status_date = DateTime.Now
                End If

                .created_by_id = System.Guid.Parse(Session("gs_user_id"))
                .modified_by_id = System.Guid.Parse(Session("gs_user_id"))
                If Not Session("ClientDate") Is Nothing Then
                    .clc_event_date = Session("ClientDate").Date
                Else
                    .clc_event_date = DateTime.Now()
                End If
                sProjID = Me.ViewState.Item("Project_ID")
                ' This fixed status ID is also written as the first history row below. ddlStatus
                ' is preselected with it only if the list contains it.
                .status_id = System.Guid.Parse("0003D61B-0000-0000-0000-000000000000")
                sEventID = ""

                If Not (sProjID = "") AndAlso (dtTDProject.Rows.Count > 0) Then
                    .clc_project_name = dtTDProject.Rows(0).Item("project_name").ToString
                    .clc_project_number = dtTDProject.Rows(0).Item("project_number").ToString
                    .clc_project_name_full = .clc_project_number & ":" & .clc_project_name
                    txtclcprojectnamefull.Text = .clc_project_name_full
                End If
                Dim pendingItem As ListItem = ddlStatus.Items.FindByValue(.status_id.ToString())
                If pendingItem IsNot Nothing Then
                    ddlStatus.SelectedValue = pendingItem.Value
                End If
                .Insert_submittal()
            End With

            With objSubmittalProject
                .submittal_project_id = System.Guid.NewGuid
                .submittal_id = objSubmittal.submittal_id
                ' The project link row is inserted even without a project. In that case its
                ' project_id is left unset.
                If Me.ViewState.Item("Project_ID").ToString <> "" Then
                    .project_id = System.Guid.Parse(Me.ViewState.Item("Project_ID"))
                End If
                .ol_client_id = 1
                .Insert_submittal_project()
            End With

            With objSubmittalContact
                .submittal_contact_id = System.Guid.NewGuid
                .submittal_id = objSubmittal.submittal_id

                ' The contact comes from the session's ContactId, not from the Contact_ID held in
                ' ViewState.
                If Session("ContactId") <> Nothing Then
                    .contact_id = System.Guid.Parse(Session("ContactId"))
                    .ol_client_id = 1
                    .Insert_submittal_contact()
                End If

            End With
            ' The initial history row is inserted only when the new submittal has none yet.
            sEventID = "SELECT COUNT(submittal_id) FROM submittal_status_history Where submittal_id='" & objSubmittal.submittal_id.ToString & "'"
            sEventID = mdlData.gf_ExecuteQueryScalar(sEventID, System.Web.HttpContext.Current.Session("cnGlobal"))
            If CInt(sEventID) = 0 Then
                With objSubmittalstatus
                    .submittal_status_history_id = System.Guid.NewGuid
                    .user_id = System.Guid.Parse(Session("gs_user_id"))
                    .submittal_id = objSubmittal.submittal_id
                    .status_id = System.Guid.Parse("0003D61B-0000-0000-0000-000000000000")
                    .status_date = objSubmittal.status_date
                    .is_system = 1
                    .ol_client_id = 1
                    .Insert_submittal_status_history()
                End With
            End If


            ' fpfilldata can reload the new record only when Project_ID or Contact_ID is set. With
            ' neither, the form keeps the values typed above.
            Me.ViewState("SubmittalID") = objSubmittal.submittal_id
            Me.ViewState("eventId") = objSubmittal.event_id
            chkToDo.Checked = False
            chkToDo.Enabled = True
            Call fpfilldata()
            Call fp_fillGridHistory()
            Call fp_FillGridSubmittals()

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Writes the form back to the database. The linked event of the fixed type is updated first
    ''' (when one exists), then the submittal row. The optional procName is sent back as a startup
    ''' script after the save. Unlike the other handlers, this method rethrows its error, after
    ''' restoring the date boxes.
    ''' </summary>
    Private Sub fp_Update_Existing_Record(Optional ByVal procName As String = "")
        Dim sArr() As String
        Try

            'New Objects 
            Dim objSubmittal As submittal = New submittal
            Dim objEvent As clsEvents = New clsEvents
            Dim objSubmittalProject As submittal_project = New submittal_project

            ' The created and received boxes are put into display format for the length of the
            ' method and returned to raw form at the end, on both the success path and the error
            ' path.
            AOCulture.gf_ApplyFormat(AOCulture.Format.Date, txtCreatedDate, txtReceived)
            ' The event is updated only if an event of this fixed type is linked to the submittal.
            ' Otherwise objEvent keeps its defaults, and so does the project data copied from it
            ' below.
            Dim strIDs As String = "SELECT event_id FROM event where event_type_id = '00000004-0000-0000-0000-000000000000' AND submittal_id='" & Me.ViewState("SubmittalID").ToString() & "';"
            strIDs = mdlData.gf_ExecuteQueryScalar(strIDs, System.Web.HttpContext.Current.Session("cnGlobal"))
            If Not strIDs = "" Then
                With objEvent
                    If Not txtCreatedDate.Text = "" Then
                        .create_date = AOCulture.gf_ConvertToSystemDate(txtCreatedDate.Text)
                    End If
                    If Not txtPlanned.Text = "" Then
                        .EventDate = AOCulture.gf_ConvertToSystemDate(txtPlanned.Text)
                    End If
                    If Not ddlType.SelectedItem.Text = "" Then
                        .name = ddlType.SelectedItem.Text
                    End If
                    .Event_Type_ID = System.Guid.Parse("00000004-0000-0000-0000-000000000000")
                    .EventType = "Submittal"
                    .EventDescription = txtdescription.Text
                    .Event_Title = txtdescription.Text
                    .submittal_id = System.Guid.Parse(Me.ViewState("SubmittalID").ToString())
                    If Not ddlStatus.SelectedItem.Text = "" Then
                        .clc_eventstatus = ddlStatus.SelectedItem.Text
                    End If
                    .EventStartTime = "12:00 AM"
                    .EventEndTime = "12:00 AM"
                    .duration = 24
                    .EventAllDay = True
                    .ol_client_id = 1

                    ' The project number and name come from session when both are set. Otherwise
                    ' the name box is split on ":", so "1024:Library" gives number "1024" and name
                    ' "Library". Text without a colon makes sArr(1) throw, and the save is
                    ' abandoned and rethrown.
                    If Session("pnum") <> Nothing AndAlso Session("pname") <> Nothing Then
                        .ProjectNumber = Session("pnum")
                        .ProjectName = Session("pname")
                    ElseIf Not txtclcprojectnamefull.Text = "" Then

                        sArr = txtclcprojectnamefull.Text.Split(":")
                        .ProjectNumber = sArr(0)
                        .ProjectName = sArr(1)
                    End If
                    If Not Me.ViewState.Item("Project_ID") & "" = "" Then
                        .ProjectID = System.Guid.Parse(Me.ViewState.Item("Project_ID"))
                    End If
                    ' The update_Start_DateTime_Anyways flag is set on every save before the event
                    ' is written with its existing ID.
                    .update_Start_DateTime_Anyways = True
                    .SaveRecord(strIDs, "")
                End With
            End If


            With objSubmittal
                .ol_client_id = 1
                ' The create date is resolved by Project.gf_getCompleteDate from the stored row
                ' and the typed date text. status_date and clc_event_date below reuse it when the
                ' box is not empty.
                .create_date = Project.gf_getCompleteDate("create_date", "submittal", "submittal_id", Me.ViewState("SubmittalID").ToString(), txtCreatedDate.Text.Trim())
                If Not txtCSICode.Text = "" Then
                    .csi_nr = txtCSICode.Text
                End If

                .color_selected = txtColorSel.Text
                .material_selected = txtMatSel.Text

                If Not txtReturned.Text = "" Then
                    .date_returned = CDate(txtReturned.Text)
                End If
                If Not txtReferred.Text = "" Then
                    .date_referred = CDate(txtReferred.Text)
                End If
                If Not txtReturnedGC.Text = "" Then
                    .date_returned_to_gc = CDate(txtReturnedGC.Text)
                End If
                ' Only numeric text is stored. Empty or non-numeric text saves 0, so "3" stays 3
                ' and "three" becomes 0.
                If IsNumeric(txtCopyReceived.Text) Then
                    .nr_copies_rcvd = txtCopyReceived.Text
                Else
                    .nr_copies_rcvd = 0
                End If
                If IsNumeric(txtCopyReturned.Text) Then
                    .nr_copies_returned = txtCopyReturned.Text
                Else
                    .nr_copies_returned = 0
                End If
                If IsNumeric(txtCopyReferred.Text) Then
                    .nr_copies_referred = txtCopyReferred.Text
                Else
                    .nr_copies_referred = 0
                End If
                If IsNumeric(txtCopyGC.Text) Then
                    .nr_copies_returned_to_gc = txtCopyGC.Text
                Else
                    .nr_copies_returned_to_gc = 0
                End If
                If Not txtPlanned.Text = "" Then
                    .planned_submittal_date = CDate(txtPlanned.Text)
                End If
                .user_id = System.Guid.Parse(Session("gs_user_id"))
                .referred_to = txtReferredto.Text
                .comments = txtComments.Text
                .submittal_nr = txtSbmittalno.Text
                .modify_date = DateTime.Now
                If Not txtCreatedDate.Text = "" Then
                    .status_date = .create_date
                End If

                ' A list control's Text is its selected value. The blank row yields the empty-Guid
                ' text, which parses to Guid.Empty, while any non-Guid value makes Guid.Parse
                ' throw.
                If Not ddlType.Text = Nothing Then
                    .submittal_type_id = System.Guid.Parse(ddlType.SelectedItem.Value)
                End If

                .created_by_id = System.Guid.Parse(Session("gs_user_id"))
                .modified_by_id = System.Guid.Parse(Session("gs_user_id"))

                If Not txtCreatedDate.Text = "" Then
                    .clc_event_date = .create_date
                End If
                ' These are filled only when the event branch above ran. Otherwise they carry
                ' objEvent's default values.
                .clc_project_name = objEvent.ProjectName
                .clc_project_number = objEvent.ProjectNumber
                If Not ddlStatus.Text = Nothing Then
                    .status_id = System.Guid.Parse(ddlStatus.SelectedItem.Value)
                End If
                If Not txtclcprojectnamefull.Text = "" Then
                    .clc_project_name_full = txtclcprojectnamefull.Text
                End If
                .clc_event_description = txtdescription.Text
                If Not ddlSubmittedby.Text = Nothing Then
                    .submitted_by = ddlSubmittedby.Text
                End If
                If Not ddlResponsibleuser.Text = Nothing Then
                    .responsible_user_id = System.Guid.Parse(ddlResponsibleuser.SelectedItem.Value)
                End If
                .Update_submittal(System.Guid.Parse(Me.ViewState("SubmittalID").ToString))
            End With

            ' procName is one of the three client calls accepted in Page_Load. It runs in the
            ' browser after the page returns from this save.
            If Not procName = "" Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "callProcedures", procName, True)
            End If
            AOCulture.gf_RemoveFormat(AOCulture.Format.Date, txtCreatedDate, txtReceived)
        Catch ex As Exception
            AOCulture.gf_RemoveFormat(AOCulture.Format.Date, txtCreatedDate, txtReceived)
            ' A bare Throw keeps the original stack trace. Page_Load's Catch swallows it, while
            ' donBtn_Click has no Catch, so the error reaches ASP.NET.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs before every render. It wires the CSI autocomplete, sets the return query for client
    ''' navigation and applies the date display format that Page_Load removes on the next postback.
    ''' </summary>
    Private Sub ProjectSubmittalDetailview_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            ' Input containing "[" is cleared before GetItems runs. GetItems searches the session
            ' tables named here, which fp_FillSessions filled.
            txtCSICode.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'CSI_Code_ajax',false);")
            txtCSICode.Attributes.Add("autocomplete", "off")
            txtCSICode.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'CSI_Code_ajax',false);")
            txtCSIName.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'CSI_Name_ajax',false);")
            txtCSIName.Attributes.Add("autocomplete", "off")
            txtCSIName.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'CSI_Name_ajax',false);")
        Catch ex As Exception

        End Try
        ' A FromList parameter adds the submittals list as requestFrom. Otherwise only LogPage is
        ' passed on, and with neither parameter hdnModule keeps its previous value.
        If Request.QueryString("FromList") IsNot Nothing Then
            hdnModule.Value = "?page=" & Request.QueryString("LogPage") & "&requestFrom=../ListForms/SubmittalsList.aspx"
        ElseIf Request.QueryString("LogPage") IsNot Nothing Then
            hdnModule.Value = "?page=" & Request.QueryString("LogPage")
        End If

        AOCulture.gf_ApplyFormat(AOCulture.Format.Date,
                            txtCreatedDate, txtReceived, txtReferred, txtReturnedGC, txtPlanned, txtReturned)

    End Sub
    ''' <summary>
    ''' Clears ActionMode so the next load applies the edit restrictions, saves the form, records
    ''' the panel to show in the log, and closes the popup. The opener's refresh is wrapped in
    ''' try/catch so that a missing or closed opener does not raise an error.
    ''' </summary>
    Protected Sub donBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles donBtn.Click
        Session("ActionMode") = Nothing
        Call fp_Update_Existing_Record()
        Session("_currwindowLog") = "pnlSubmitals"
        System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();try{window.opener.window.refreshPage('Submittal');}catch(e){}", True)
    End Sub

    ''' <summary>
    ''' Links the contact whose ID the client placed in hdn_contact. The count query makes a
    ''' repeated click for the same contact a no-op. Both refreshes run only after an insert, and
    ''' the dropdown refresh drops the contact that was just linked.
    ''' </summary>
    Protected Sub btnAddContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddContact.Click
        Dim objSubmittalContact As submittal_contact
        Dim dr As String
        Try
            Dim sSql As String = ""
            objSubmittalContact = New submittal_contact
            sSql = "SELECT COUNT(s.submittal_id) FROM  submittal_contact s WHERE s.ol_client_id = 1 AND s.submittal_id = '" & Me.ViewState.Item("SubmittalID").ToString & "' AND s.contact_id = '" & hdn_contact.Value.Replace("'", "''") & "'"
            dr = mdlData.gf_ExecuteQueryScalar(sSql, System.Web.HttpContext.Current.Session("cnGlobal"))
            If CInt(dr) = 0 Then
                objSubmittalContact.submittal_contact_id = System.Guid.NewGuid
                objSubmittalContact.contact_id = System.Guid.Parse(hdn_contact.Value)
                objSubmittalContact.ol_client_id = 1
                objSubmittalContact.submittal_id = System.Guid.Parse(Me.ViewState.Item("SubmittalID").ToString)
                objSubmittalContact.Insert_submittal_contact()
                Call fp_fillAssignedContacts()
                Call fp_Fill_Project_Contact_Dropdownlist()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reruns the candidate query saved by fp_Fill_Project_Contact_Dropdownlist and links each
    ''' contact that is not yet linked. It checks the count again for every row, so contacts linked
    ''' in the meantime are skipped. Rows whose first column (ContactID) is blank are passed over.
    ''' </summary>
    Protected Sub btnAddAllContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAllContact.Click
        Try
            Dim sProjID As String = Me.ViewState("Project_ID")
            Dim objSubmittalContact As submittal_contact = New submittal_contact
            Dim dr As DataTable
            Dim sSql As String = ""

            Dim iCounter As Integer
            sSql = Me.ViewState("_SQLContacts")
            dr = New DataTable
            dr = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSql)
            If Not (dr Is Nothing) Or (dr.Rows.Count > 0) Then
                For iCounter = 0 To dr.Rows.Count - 1
                    If dr.Rows(iCounter).Item(0).ToString = "" Then
                        Continue For
                    End If
                    sSql = ""
                    sSql = "SELECT COUNT(submittal_id) FROM submittal_contact WHERE submittal_id='" & Me.ViewState("SubmittalID").ToString & "' AND contact_id='" & dr.Rows(iCounter).Item("contactid").ToString & "';"
                    sSql = mdlData.gf_ExecuteQueryScalar(sSql, System.Web.HttpContext.Current.Session("cnGlobal"))
                    If CInt(sSql) <= 0 Then
                        If Not dr.Rows(iCounter).Item("contactid").ToString = "" Then
                            objSubmittalContact.submittal_contact_id = System.Guid.NewGuid
                            objSubmittalContact.contact_id = dr.Rows(iCounter).Item("contactid")
                            objSubmittalContact.ol_client_id = 1
                            objSubmittalContact.submittal_id = System.Guid.Parse(Me.ViewState("SubmittalID").ToString)
                            objSubmittalContact.Insert_submittal_contact()
                        End If
                    End If
                Next
                Call fp_fillAssignedContacts()
                Call fp_Fill_Project_Contact_Dropdownlist()
                Call fp_Fill_Project_Contact_Dropdownlist()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the contacts linked to the submittal. The INNER JOIN hides links whose contact row no
    ''' longer exists. The first column is the link ID that gridContact_DeleteCommand reads from the
    ''' first cell.
    ''' </summary>
    Private Sub fp_fillAssignedContacts()
        Dim sSQL As String = ""
        If (Me.ViewState("SubmittalID") IsNot Nothing) Then
            sSQL = "SELECT sc.submittal_contact_id,c.contact_name,c.company_name FROM submittal_contact sc " & _
                   "INNER JOIN contact c on sc.contact_id=c.contact_id " & _
                   "Where sc.submittal_id='" & Me.ViewState("SubmittalID").ToString & "';"
            Dim dt As DataTable = New DataTable
            dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), sSQL)
            gridContact.DataSource = dt
            gridContact.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Parses the link ID from the row's first cell, deletes that submittal_contact row and rebinds
    ''' the grid and the candidate dropdown, so the contact becomes available again. A cell that
    ''' does not hold a GUID throws, and the handler swallows it.
    ''' </summary>
    Private Sub gridContact_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridContact.DeleteCommand
        Try
            Dim iID As System.Guid
            Dim deleteRecord As submittal_contact
            iID = System.Guid.Parse(e.Item.Cells(0).Text)
            deleteRecord = New submittal_contact
            deleteRecord.Delete_submittal_contact(iID)
            Call fp_fillAssignedContacts()
            Call fp_Fill_Project_Contact_Dropdownlist()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' With a project, the grid lists every submittal linked to that project. Without one, it lists
    ''' only the current submittal. Events of the fixed type are excluded, but submittals with no
    ''' event are kept. DISTINCT applies to the whole selected row, so a submittal appears once for
    ''' each distinct joined event.
    ''' </summary>
    Private Sub fp_FillGridSubmittals()
        Try
            Dim ssql As String = ""
            ssql = Me.ViewState("Project_ID").ToString
            If ssql <> "" Then
                Dim strSQL As String = ""
                strSQL = "SELECT  DISTINCT(S.submittal_id),E.event_date,E.clc_eventstatus,S.submittal_nr, S.submittal_type_id," & _
                        "VLV.description as submittal_type,VLV2.description as status, S.csi_nr, E.description, S.status_id, S.status_date "
                strSQL = strSQL & "FROM submittal S "
                strSQL = strSQL & "INNER JOIN submittal_project SP  "
                strSQL = strSQL & "ON S.submittal_id = SP.submittal_id "
                strSQL = strSQL & "LEFT JOIN event E ON S.submittal_id = E.submittal_id "
                strSQL = strSQL & "LEFT JOIN value_lists_values VLV ON  S.submittal_type_id = VLV.vl_values_id "
                strSQL = strSQL & "LEFT JOIN value_lists_values VLV2 ON S.status_id = VLV2.vl_values_id "
                strSQL = strSQL & "WHERE SP.project_id='" & ssql & "' "
                strSQL = strSQL & "AND S.ol_client_id =1 "
                strSQL = strSQL & " AND (E.event_type_id <> '00000002-0000-0000-0000-000000000000' OR E.event_type_id IS NULL);"

                Dim dt As DataTable = New DataTable
                dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), strSQL)
                gridSubmittals.DataSource = dt
                gridSubmittals.DataBind()
            Else

                Dim strSQL As String = ""
                strSQL = "SELECT  DISTINCT(S.submittal_id),E.event_date,E.clc_eventstatus,S.submittal_nr, S.submittal_type_id," & _
                        "VLV.description as submittal_type,VLV2.description as status, S.csi_nr, E.description, S.status_id, S.status_date "
                strSQL = strSQL & "FROM submittal S "
                strSQL = strSQL & "LEFT JOIN event E ON S.submittal_id = E.submittal_id "
                strSQL = strSQL & "LEFT JOIN value_lists_values VLV ON  S.submittal_type_id = VLV.vl_values_id "
                strSQL = strSQL & "LEFT JOIN value_lists_values VLV2 ON S.status_id = VLV2.vl_values_id "
                strSQL = strSQL & "WHERE S.submittal_id ='" & Me.ViewState("SubmittalID").ToString & "' "
                strSQL = strSQL & "AND S.ol_client_id =1 "
                strSQL = strSQL & " AND (E.event_type_id <> '00000002-0000-0000-0000-000000000000' OR E.event_type_id IS NULL);"

                Dim dt As DataTable = New DataTable
                dt = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), strSQL)
                gridSubmittals.DataSource = dt
                gridSubmittals.DataBind()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A status change is refused when position 2 is "0" and no ActionMode is set. The client shows
    ''' a message, and the index saved in Page_Load is restored, where Nothing converts to 0.
    ''' Otherwise a user history row with is_system 0 is added. The submittal's own status_id is
    ''' stored only by a later fp_Update_Existing_Record.
    ''' </summary>
    Protected Sub ddlStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlStatus.SelectedIndexChanged
        If Session("Submittal")(2) = 0 And (Session("ActionMode") Is Nothing Or Session("ActionMode") = "") Then

            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SecurityCheck", "javascript:SecurityStatus();", True)
            ddlStatus.SelectedIndex = CInt(Me.ViewState("StatusIndex"))
        Else
            Dim objSubmittalstatus As submittal_status_history = New submittal_status_history
            With objSubmittalstatus
                .submittal_status_history_id = System.Guid.NewGuid
                .user_id = System.Guid.Parse(Session("gs_user_id"))
                .submittal_id = System.Guid.Parse(Me.ViewState.Item("SubmittalID").ToString)
                .status_id = System.Guid.Parse(ddlStatus.SelectedItem.Value)
                If Not Session("ClientDate") Is Nothing Then
                    .status_date = Session("ClientDate").Date
                Else
                    .status_date = DateTime.Now
                End If
                'Status of All Submittals should not be editable.
                .is_system = 0
                .ol_client_id = 1
                .Insert_submittal_status_history()
            End With
            Call fp_fillGridHistory()
        End If
    End Sub

    ''' <summary>
    ''' Deletes one history row through Delete_submittal_status_history_Byissystem, using the ID in
    ''' the first cell, and rebinds. It then keeps the dropdown pointing at a status that still has
    ''' history. For example, with history A then B and B selected, deleting B leaves one row, and
    ''' the dropdown moves to A. Finally it saves, so the submittal's status follows the dropdown.
    ''' </summary>
    Protected Sub Gridhistory_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles Gridhistory.DeleteCommand
        Try
            Dim iID As System.Guid
            Dim deleteRecord As submittal_status_history
            iID = System.Guid.Parse(e.Item.Cells(0).Text)
            deleteRecord = New submittal_status_history
            deleteRecord.Delete_submittal_status_history_Byissystem(iID)
            Call fp_fillGridHistory()
            'change in drop down list as well
            If (Gridhistory.Items.Count = 1) Then
                ddlStatus.SelectedValue = Gridhistory.Items(0).Cells(1).Text
            End If
            'If is_system CHECK AT LEAST ONE
            Dim sSql As String
            sSql = "SELECT COUNT(status_id) from submittal_status_history WHERE submittal_id='" & Me.ViewState.Item("SubmittalID") & "' and status_id='" & ddlStatus.SelectedValue & "'"
            sSql = mdlData.gf_ExecuteQueryScalar(sSql, clsEvents.Connection)
            If sSql = "" Then
                sSql = "0"
            End If
            ' A zero count means no history row holds the selected status. The dropdown then takes
            ' the status in the second cell of the first remaining row.
            If CInt(sSql) = 0 Then
                'If reach this point, this means we not even have system status in the list so the dropdown needs
                'to be set to something valid so the update record business does not fail. This situation is bad but
                'If occur just set the dropdown list to the status of the last history item left.
                ddlStatus.SelectedValue = Gridhistory.Items(0).Cells(1).Text
            End If

            Call fp_Update_Existing_Record()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Switches the page to the submittal chosen on the client and reloads the contacts, history
    ''' and form fields. fpfilldata still filters by the current Project_ID or Contact_ID, so the
    ''' chosen submittal must be linked to the same project or contact. The document grid and the
    ''' candidate dropdown are not rebound here.
    ''' </summary>
    Protected Sub btnBindData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBindData.Click
        Me.ViewState("SubmittalID") = hdn_selected_subID.Value.Replace("'", "''")
        Call fp_fillAssignedContacts()
        Call fp_fillGridHistory()
        Call fpfilldata()
    End Sub

    ''' <summary>
    ''' Runs the same save-and-close sequence as the Done button.
    ''' </summary>
    Protected Sub lnkbtnassignproject_Click(sender As Object, e As EventArgs) Handles lnkbtnassignproject.Click
        Call donBtn_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' With a project set, closes the popup and sends the opener's parent window to that project's
    ''' detail page. Without one, nothing happens.
    ''' </summary>
    Protected Sub lnkbtnviewproject_Click(sender As Object, e As EventArgs) Handles lnkbtnviewproject.Click
        If (Me.ViewState("Project_ID").ToString) <> "" Then
            Dim sSQLscript As String = "window.close(); window.opener.parent.location = '../Project/ProjectDetailView.aspx?"
            sSQLscript = sSQLscript & "pid=" & Me.ViewState("Project_ID").ToString & "&Page=Project';"
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", sSQLscript, True)
        End If
    End Sub
    ''' <summary>
    ''' Deletes the submittal after repeating on the server the permission test that Page_Load used
    ''' for the client flags. It removes the submittal, its contact and project links, and then
    ''' every event linked to it regardless of type, before asking the parent page to refresh.
    ''' </summary>
    Private Sub LnkDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LnkDel.Click
        If (Session("Submittal")(4) = "0" And Session("gs_user_id") = Me.ViewState("created_by_id")) Or (Session("Submittal")(5) = "0" And Not Session("gs_user_id") = Me.ViewState("created_by_id")) Then
            Exit Sub
        End If
        Dim dtEventIds As DataTable
        Dim objSub As submittal = New submittal
        Dim objSubCon As submittal_contact = New submittal_contact
        Dim objSubPro As submittal_project = New submittal_project
        objSub.Delete_submittal(System.Guid.Parse(Me.ViewState("SubmittalID").ToString))
        objSubCon.Delete_submittal_contact_By_SubmittalID(System.Guid.Parse(Me.ViewState("SubmittalID").ToString))
        objSubPro.Delete_submittal_project_BySubmittalID(System.Guid.Parse(Me.ViewState("SubmittalID").ToString))

        Dim strIDs As String = "SELECT event_id FROM event WHERE submittal_id='" & Me.ViewState("SubmittalID").ToString & "';"
        dtEventIds = New DataTable
        dtEventIds = mdlData.gf_GetDataTable2((System.Web.HttpContext.Current.Session("cnGlobal")), strIDs)
        If Not (dtEventIds Is Nothing) AndAlso (dtEventIds.Rows.Count > 0) Then
            Dim objEvent As clsEvents = New clsEvents
            Dim iCounter As Integer = 0
            For iCounter = 0 To dtEventIds.Rows.Count - 1
                objEvent.DeleteEntry(dtEventIds.Rows(iCounter).Item("event_id"))
            Next
        End If
        System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", "_RefreshParent()", True)

    End Sub
    ''' <summary>
    ''' For data rows only, position 6 "0" replaces the delete click with a permission message, and
    ''' "return false" cancels the postback. Otherwise the user must confirm before the delete posts
    ''' back.
    ''' </summary>
    Protected Sub gridContact_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridContact.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            If Session("Submittal")(6) = 0 Then
                CType(e.Item.FindControl("lnkDelete"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Submittal Contacts','Submittal');return false;")
            Else
                CType(e.Item.FindControl("lnkDelete"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this Contact?');")
            End If
        End If
    End Sub
    Protected Sub lnkCreateToDo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCreateToDo.Click
        If lnkCreateToDo.Text = "Create Todo" Then
            Call fp_CreateToDo("ToDo")
        End If
    End Sub
    Private Sub fp_CreateToDo(ByVal _type As String)

        If Me.ViewState.Item("sEventID") & "" <> "" Then
            Exit Sub
        End If
        If txtPlanned.Text = "" Or ddlResponsibleuser.SelectedItem.Text = "" Then
            Exit Sub
        End If
        Dim objEvents As clsEvents = New clsEvents
        Dim objeventAttendees As clsEvent_Attendees
        Dim sEventTypeID As String
        Dim objCSever As clsEvents
        Dim sCEventID As String

        With objEvents
            If Not Me.ViewState.Item("Project_ID") & "" = "" Then
                .ProjectID = System.Guid.Parse(Me.ViewState("Project_ID"))
                ' The name box is split on ":", so "1024:Library" gives project name "Library" and
                ' number "1024". This block runs only when a project is set.
                .ProjectName = txtclcprojectnamefull.Text.Split(":")(1)
                .ProjectNumber = txtclcprojectnamefull.Text.Split(":")(0)
                .clc_project_name = .ProjectName
                .clc_project_number = .ProjectNumber
                .clc_project_name_full = txtclcprojectnamefull.Text
            End If
            .clc_eventstatus = ddlStatus.SelectedItem.Text
            .ol_client_id = Session("gs_ol_client")
            .userid = System.Guid.Parse(Session("gs_user_id"))
            .created_by_id = System.Guid.Parse(Session("gs_user_id"))
            .Event_Title = "Submittal:"
            If _type = "ToDo" Then
                .EventType = "To Do"
            Else
                .EventType = "Submittal"
            End If
            If Not Session("ClientDate") Is Nothing Then
                .EventDate = Session("ClientDate").Date
            Else
                .EventDate = DateTime.Now()
            End If
            Dim somedate As String = txtPlanned.Text
            Dim outDate As DateTime = .EventDate
            ' The planned date text, parsed with the current culture, becomes the event date. The
            ' start and end times come from the current time of day.
            DateTime.TryParse(somedate, outDate)
            .EventDate = outDate
            .EventStartTime = TimeOfDay
            .EventEndTime = TimeOfDay.AddHours(1)
            .EventHrs = 1

            .EventAllDay = False
            .IsEventRepeating = False
            .submittal_id = System.Guid.Parse(Me.ViewState.Item("SubmittalID").ToString)
            sEventTypeID = "SELECT event_type_id from event_type WHERE [name]='" & .EventType & "'"
            sEventTypeID = mdlData.gf_ExecuteQueryScalar(sEventTypeID, clsEvents.Connection)
            .Event_Type_ID = System.Guid.Parse(sEventTypeID)
            .create_date = DateTime.Now
            .GUIDevent_id = System.Guid.NewGuid()
            .SaveRecord("", "")
            ' The new event ID is read back through GUIDevent_id. Storing it in sEventID blocks a
            ' second creation on this page, and the attendee row uses it after conversion to
            ' Int32.
            Me.ViewState.Item("sEventID") = mdlData.gf_ExecuteQueryScalar("select event_id from event where GUIDevent_id = '" & objEvents.GUIDevent_id.ToString & "';", clsEvents.Connection)
            chkToDo.Checked = True
            chkToDo.Enabled = False
        End With

        objeventAttendees = New clsEvent_Attendees
        objeventAttendees.Event_id_Attendee = Convert.ToInt32(Me.ViewState.Item("sEventID"))
        objeventAttendees.clc_user_name_Attendee = ddlResponsibleuser.SelectedItem.Text
        objeventAttendees.user_id_Attendee = ddlResponsibleuser.SelectedItem.Value
        objeventAttendees.ol_client_id_Attendee = Session("gs_ol_client")
        objeventAttendees.Insert_AssignProjectContactstoAsAttendee("Team")
        lnkCreateToDo.Text = "View Todo"
        ' For a to-do item, an event ID is then looked up for the submittal with no type filter,
        ' and that event is deleted. The form is saved afterwards in every case.
        If _type = "ToDo" Then
            If Me.ViewState.Item("SubmittalID").ToString <> String.Empty Then
                objCSever = New clsEvents
                sCEventID = mdlData.gf_ExecuteQueryScalar("SELECT event_id FROM [event] where submittal_id = '" & Me.ViewState.Item("SubmittalID").ToString & "'", System.Web.HttpContext.Current.Session("cnGlobal"))
                If sCEventID <> String.Empty Then
                    objCSever.Event_id = sCEventID
                    objCSever.Delete_Event()
                End If
            End If
        End If


        Call fp_Update_Existing_Record()
    End Sub
    Private Sub fp_ViewToDo()
    End Sub
    ''' <summary>
    ''' Navigation to an existing item is done by the client onclick set in Page_Load. The server
    ''' handler only calls fp_ViewToDo.
    ''' </summary>
    Protected Sub lnkViewToDo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkViewToDo.Click
        Call fp_ViewToDo()
    End Sub
    ''' <summary>
    ''' Clears the form, re-enables it when the user lacks edit rights (position 9 "0"), and saves a
    ''' brand-new submittal, which then replaces the current one in ViewState.
    ''' </summary>
    Protected Sub lnkNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        Call clear_Ctrls()
        If Session("Submittal")(9) = "0" Then
            Call fp_EnableCtrls()
        End If
        'For all other resposes this is needed.
        Call fp_Create_New_Record()
    End Sub
    ''' <summary>
    ''' Reverses fp_VaidateEditSecurity. It also enables the three grids and asks the client to
    ''' restore the links that hdndisablelink had disabled.
    ''' </summary>
    Public Sub fp_EnableCtrls()
        gridContact.Enabled = True
        Gridhistory.Enabled = True
        gridSubmittals.Enabled = True
        lnkbtnAssignDoc.Enabled = True
        lnkbtnassignproject.Enabled = True
        txtCreatedDate.Enabled = True
        txtCreateTime.Enabled = True
        txtSbmittalno.Enabled = True
        ddlType.Enabled = True
        ddlStatus.Enabled = True
        txtdescription.Enabled = True
        txtCSICode.Enabled = True
        txtCSIName.Enabled = True
        txtColorSel.Enabled = True
        txtMatSel.Enabled = True

        txtReceived.Enabled = True
        txtReturned.Enabled = True
        txtReferred.Enabled = True
        txtReturnedGC.Enabled = True

        txtCopyReceived.Enabled = True
        txtCopyReturned.Enabled = True
        txtCopyReferred.Enabled = True
        txtCopyGC.Enabled = True
        txtPlanned.Enabled = True
        ddlSubmittedby.Enabled = True
        ddlResponsibleuser.Enabled = True
        txtReferredto.Enabled = True
        txtComments.Enabled = True
        System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "RestoreLinks", "javascript:fp_restorelinks();", True)
    End Sub
    ''' <summary>
    ''' For every row except the header and footer, position 8 "0" replaces the history delete click
    ''' with a permission message. Otherwise the click first runs check_issystemStatus on the
    ''' client.
    ''' </summary>
    Private Sub Gridhistory_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles Gridhistory.ItemDataBound
        If Not (e.Item.ItemType = ListItemType.Header Or e.Item.ItemType = ListItemType.Footer) Then
            If Session("Submittal")(8) = "0" Then

                CType(e.Item.FindControl("btnDelHistory"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Submittal Contacts','Submittal');return false;")
            Else

                CType(e.Item.FindControl("btnDelHistory"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "javascript: check_issystemStatus();")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Creates an event of type "Submittal" through the same path as the to-do link. It is subject
    ''' to the same sEventID, planned date and responsible user checks.
    ''' </summary>
    Protected Sub lnkreceived_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkreceived.Click
        Call fp_CreateToDo("Submittal")
    End Sub
    ''' <summary>
    ''' Removes the event_document row whose ID is in the second cell and rebinds the document grid.
    ''' A non-GUID cell throws, and the handler swallows it.
    ''' </summary>
    Private Sub gridDocs_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridDocs.DeleteCommand
        Try
            Dim iID As System.Guid = System.Guid.Parse(e.Item.Cells(1).Text)
            Dim deleteRecord As event_document
            deleteRecord = New event_document
            deleteRecord.Delete_event_document(iID)
            Call fp_fillAssignedDocuments()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' For each data row, the first cell is taken as the document ID, the third as its path and the
    ''' eighth as its file type. A type of "EMAIL", in any letter case, opens the email info page.
    ''' Any other type opens the document info page with the path. The query values are URL-encoded
    ''' and then JavaScript-string-encoded so they survive inside the single-quoted script.
    ''' </summary>
    Private Sub gridDocs_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridDocs.ItemDataBound
        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
            Dim docId As String = e.Item.Cells(0).Text
            Dim docPath As String = e.Item.Cells(2).Text

            ' Position 7 "0" replaces the delete click with a permission message. Otherwise the
            ' user must confirm, and a confirm result of false cancels the postback.
            If Session("Submittal")(7) = 0 Then
                CType(e.Item.FindControl("cmd_deleteDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Submittal Docs','Submittal');return false;")
            Else
                CType(e.Item.FindControl("cmd_deleteDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this document?');")
            End If

            If e.Item.Cells(7).Text.ToUpper = "EMAIL" Then
                CType(e.Item.FindControl("lnkEditDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick",
                                                                                                        "window.location='../DocumentManagement/EmailInfo.aspx?Id=" & docId & _
                                                                                                        "&Page=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request.QueryString("LogPage"))) & _
                                                                                                        "&cancel=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request.QueryString("cancel"))) & _
                                                                                                        "','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=550,width=820,left=80,top=109.5';")
            Else
                CType(e.Item.FindControl("lnkEditDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick",
                                                                                                        "window.location='../Project/ProjectDocumentInfoView.aspx?docId=" & docId & _
                                                                                                        "&Page=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request.QueryString("LogPage"))) & _
                                                                                                        "&cancel=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request.QueryString("cancel"))) & _
                                                                                                        "&docPath=" & System.Web.HttpUtility.UrlEncode(docPath) & _
                                                                                                        "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50';")
            End If

        End If
    End Sub
End Class
