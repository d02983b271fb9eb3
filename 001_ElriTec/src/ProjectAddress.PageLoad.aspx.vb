' Shows and edits one project, chosen by the id in Session("pid"), by reading its record, address,
' team members, phase tree and job-code tree from the database through the connection held in
' Session("cnGlobal"). Page_Load checks the session, and on the first request fills the controls
' in a fixed order. It then enables or disables features from single characters of
' Session("ProjectSec"). On post-backs it reads an action name from the form and calls the
' matching handler. Root and child phase queries both feed fp_PopulateNodes, and the job-code
' checks are set top-down by fp_fillCheckList and then by fp_SetChildCheck through recursion.
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports System.Math
Imports System.Web.UI
Imports System.Web

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page


#Region " Page Load "




    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' A stored ID that differs from the current session id counts as expired, and so does a
        ' missing one, because Nothing compares as an empty string. Response.End stops the
        ' request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If


        ' These run before the post-back check, so the hidden fields are written on every request.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)


        ' The Catch only rethrows, so an error from any step reaches the caller unchanged.
        Try

            ' This runs on the first request only. Later requests keep control state through view
            ' state instead of querying again.
            If Not IsPostBack Then
                fillAjaxSessions()

                'Get the customer data from the database and fill up Employee Drop Downs.
                fp_fill_Employee_Dropdown()
                ' Must run before BindData, which selects an item in ddPrjType.
                fp_fillDropDown()

                ' BindData fills the project fields and sets ViewState entries that
                ' fp_Billing_Client_Address reads later. bindGrid then fills both member grids.
                BindData()
                bindGrid()

                ' fp_PopulateRootLevel adds only parent-less phases. Their children are loaded
                ' when a node is expanded.
                LoadTemplatePhases()
                fp_PopulateRootLevel()

                If treeviewPhases.Nodes.Count > 0 Then
                    treeviewPhases.Nodes(0).Selected = True
                End If
                ' The handler is called directly with Nothing arguments so the first phase's
                ' details load on first display. Unlike the job-code call below, it runs even when
                ' the tree has no nodes.
                treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

                LoadTemplateJobcodes()
                PopulateJobCodeRootLevel()

                If treeviewJobCodes.Nodes.Count > 0 Then
                    treeviewJobCodes.Nodes(0).Selected = True
                    treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)
                End If

                ' Any click inside the job-code tree calls the client function
                ' _TreeCheckBoxPostBack. The post-back branch below handles the action name
                ' treeviewJobCodes_TreeNodeCheckChanged.
                treeviewJobCodes.Attributes.Add("onclick", "_TreeCheckBoxPostBack()")
                fp_ValidateProjectNumber()

                '---- To grey out add subphase button if user doesn't have permission
                If Session("ProjectSec")(10) = "0" Then
                    hdnCreatePhase.Value = "false"
                Else
                    hdnCreatePhase.Value = "true"
                End If

                ' Each of these checks reads one character of Session("ProjectSec") by its index,
                ' and only "0" denies. Index 14 controls phase deletion, 9 job-code creation, 13
                ' job-code deletion, 18 job-code details, 21 the project number and 19 the bill
                ' rate.
                If Session("ProjectSec")(14) = "0" Then
                    hdnDeletePhase.Value = "false"
                Else
                    hdnDeletePhase.Value = "true"
                End If
                '---- To disable detail tab if user doesnt have WRITE permission
                If Session("ProjectSec")(20) = "0" Then
                    ' Index 20 locks all five phase detail fields together.
                    txtPhaseDetails.Enabled = False
                    txtBudgetHrs.Enabled = False
                    chkCap.Enabled = False
                    chkActive.Enabled = False
                    chkHourly.Enabled = False
                End If

                If Session("ProjectSec")(9) = "0" Then
                    hdnJobCodeCreate.Value = "false"
                Else
                    hdnJobCodeCreate.Value = "true"
                End If

                If Session("ProjectSec")(13) = "0" Then
                    hdnDeleteJobCode.Value = "false"
                Else
                    hdnDeleteJobCode.Value = "true"
                End If

                '---- To disable detail tab if user doesnt have WRITE permission
                If Session("ProjectSec")(18) = "0" Then
                    txtJobCodeDetails.Enabled = False
                    txtBillRate.Enabled = False
                    radBasic.Enabled = False
                    radAdditional.Enabled = False
                    chkJovcodeActive.Enabled = False
                End If

                If Session("ProjectSec")(21) = "0" Then
                    txtPrjNo.Enabled = False
                End If

                ' txtBillRate is disabled when either index 18 or index 19 is "0". For example,
                ' "1" at 18 and "0" at 19 still disables it.
                If Session("ProjectSec")(19) = "0" Then
                    txtBillRate.Enabled = False
                End If

                'Save User Permission for page view
                If IsPostBack = False Then
                    ' This records one page view under the Projects module and the name
                    ' "ProjectDetails" for the current project.
                    gf_SaveUserPageView(Me, SecModules.Projects, "ProjectDetails", Session("pid"))
                End If
            End If


            ' The form field named by postEventSourceID holds the action name. Each trimmed value
            ' is compared against distinct literals, so at most one branch runs per request.
            If Me.Page.IsPostBack = True Then
                If Not IsNothing(Request.Form(postEventSourceID)) Then ' Trick to track who posted and call appropriate event
                    If Request.Form(postEventSourceID).Trim() = "ChangeDocFolder" Then
                        fp_UpdateProjectFolder()
                    End If
                    If Request.Form(postEventSourceID).Trim() = "ChangeProjectNo" Then
                        fp_UpdateProject()

                    End If
                    If Request.Form(postEventSourceID).Trim() = "fp_addSubPhase" Then
                        ' An argument of "checked" calls fp_addSubPhase(True, False). Any other
                        ' value, including a missing one, calls fp_addSubPhase(True, True).
                        If Request.Form(postEventArgumentID) <> "checked" Then
                            fp_addSubPhase(True, True)
                        Else
                            fp_addSubPhase(True, False)
                        End If
                    End If
                    ' Both map actions get a URL from gf_getMapURL for the current project and
                    ' open it in a new window through a startup script. Both use the key "map",
                    ' which is fine because only one action arrives per request.
                    If Request.Form(postEventSourceID).Trim() = "StreetMap" Or Request.Form(postEventSourceID).Trim() = "Direction" Then
                        Dim strMapUrl As String
                        If Request.Form(postEventSourceID).Trim() = "StreetMap" Then
                            strMapUrl = gf_getMapURL(Session("pid"), "StreetMap", "")
                            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "map", "window.open('" + strMapUrl + "');", True)
                        Else
                            strMapUrl = gf_getMapURL(Session("pid"), "Direction", "")
                            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "map", "window.open('" + strMapUrl + "');", True)
                        End If
                    End If

                    ' The handler is called directly with Nothing arguments, so it must not depend
                    ' on sender or e.
                    If Request.Form(postEventSourceID).Trim() = "treeviewJobCodes_TreeNodeCheckChanged" Then
                        treeviewJobCodes_TreeNodeCheckChanged(Nothing, Nothing)

                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try


        ' Runs on every request after the Try block completes.
        gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub
#End Region
#Region " Bind Data "

    ''' <summary>
    ''' Loads the single row for the current project and copies it into the controls. If no project
    ''' row matches, Rows(0) throws and the Catch passes the error up to Page_Load.
    ''' </summary>
    Private Sub BindData()
        '******************************************
        'Purpose: Displays data in sql server 
        '         database into the HTML elements
        '******************************************

        Dim strSQL As String

        Try

            Dim intProjectId As String = Session("pid")

            ' isnull(...,0) makes missing flags read as "0" in the type checks below. The LEFT
            ' JOINs keep the project row even when it has no address or contact.
            strSQL = "SELECT a.project_Number, a.project_Name,a.project_type_Id,a.clc_project_type_name,a.contact_id,a.department,a.[status],isnull(a.flag_billable,0) as flag_billable,"
            strSQL = strSQL & "isnull(a.flag_rfp,0) as flag_rfp,isnull(a.flag_internal,0) as flag_internal,a.project_type_display,a.originator_id,a.principle_id,a.project_leader_id,"
            strSQL = strSQL & "b.project_address_id,b.project_address1,b.project_address2,b.project_city,b.project_state,b.project_zip,b.project_country,"
            strSQL = strSQL & "c.contact_name"
            strSQL = strSQL + " FROM project a LEFT JOIN Project_address b"
            strSQL = strSQL + " ON a.project_id=b.project_id"
            strSQL = strSQL + " LEFT JOIN contact c ON a.contact_id=c.contact_id "
            strSQL = strSQL + " WHERE a.project_id="
            ' Single quotes inside the id are doubled so the value stays one SQL string literal.
            strSQL = strSQL & "'" & Replace(intProjectId, "'", "''") & "'"

            Dim ldtProject As New DataTable

            ldtProject = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strSQL)


            '-- Fill In text boxes with retrieved data from date table 

            txtPrjNo.Text = ldtProject.Rows(0)("project_Number").ToString()
            ' The hidden copies are trimmed, while the text boxes show the values exactly as
            ' stored.
            hdnUpdateProjectNo.Value = ldtProject.Rows(0)("project_Number").ToString().Trim()
            hdnUpdateProjectName.Value = ldtProject.Rows(0)("project_Name").ToString().Trim()
            txtPrjName.Text = ldtProject.Rows(0)("project_Name").ToString()
            ' Selects the item whose text matches the project type; the selection stays as it is
            ' when no item matches. The drop-down must be filled first.
            Dim liPrjType As ListItem = ddPrjType.Items.FindByText(ldtProject.Rows(0)("clc_project_type_name").ToString())
            If liPrjType IsNot Nothing Then
                ddPrjType.ClearSelection()
                liPrjType.Selected = True
            End If

            txtBillClient.Text = ldtProject.Rows(0)("contact_name").ToString()
            Session("clientname") = txtBillClient.Text 'ajax
            Session("clientid") = ldtProject.Rows(0)("contact_id").ToString() 'ajax
            Session("pname") = ldtProject.Rows(0)("project_Name").ToString() 'ajax
            Session("pnumber") = ldtProject.Rows(0)("project_Number").ToString() 'ajax
            txtDepartment.Text = ldtProject.Rows(0)("department").ToString()
            ' Setting Text on a list control selects the item whose Value equals the status
            ' string.
            ddPrjStatus.Text = ldtProject.Rows(0)("status").ToString()
            ' This is empty when the project has no address row. fp_Billing_Client_Address later
            ' parses it as a Guid.
            Me.ViewState("prj_address_id") = ldtProject.Rows(0)("project_address_id").ToString

            '-- address

            txtAddress1.Text = ldtProject.Rows(0)("project_address1").ToString
            txtAddress2.Text = ldtProject.Rows(0)("project_address2").ToString
            txtCity.Text = ldtProject.Rows(0)("project_city").ToString
            txtState.Text = ldtProject.Rows(0)("project_state").ToString
            txtZip.Text = ldtProject.Rows(0)("project_zip").ToString
            txtCountry.Text = ldtProject.Rows(0)("project_country").ToString
            '-------------------------------------------------------------------------------------
            'Assign the Client's contact ID (not billing contact) to the ViewState("contactId").
            Me.ViewState("contactId") = ldtProject.Rows(0)("contact_id").ToString()
            ' Determine the project type (Billable, RFP, Internal)
            If ((ldtProject.Rows(0)("flag_billable").ToString() <> "0" And ldtProject.Rows(0)("project_type_display").ToString() = "Billable")) Then
                ' A type applies only when its flag text is not "0" and project_type_display names
                ' that same type. The three checks run in order, and if none match, the radio
                ' buttons and hidden type fields keep their current state. For example, flag_rfp
                ' "1" with display "RFP" checks radRFP and stores gfgetProjectType("RFP").
                radBillable.Checked = True
                radRFP.Checked = False
                radInternal.Checked = False
                hdnProjectType.Value = "Billable"
                hdnProjectTypeId.Value = Project.gfgetProjectType("Billable")
            End If

            If ((ldtProject.Rows(0)("flag_rfp").ToString() <> "0" And ldtProject.Rows(0)("project_type_display").ToString() = "RFP")) Then
                radBillable.Checked = False
                radRFP.Checked = True
                radInternal.Checked = False
                hdnProjectType.Value = "RFP"

                hdnProjectTypeId.Value = Project.gfgetProjectType("RFP")
            End If

            If ((ldtProject.Rows(0)("flag_internal").ToString() <> "0" And ldtProject.Rows(0)("project_type_display").ToString() = "Internal")) Then
                radBillable.Checked = False
                radRFP.Checked = False
                radInternal.Checked = True
                hdnProjectType.Value = "Internal"

                hdnProjectTypeId.Value = Project.gfgetProjectType("Internal")
            End If


            '------------- Copied and altered to keep it in sync with changes done there -------------
            ' Display the correct department name
            strSQL = "SELECT department FROM preferences;"
            ' An empty result falls back to the label "Department". A name longer than 10
            ' characters keeps its full text in the tooltip and shows
            ' TypeHelper.TruncateString(text, 13, True). For example, a 15-character name is
            ' shortened on screen but appears whole on hover.
            lblDepartment.Text = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            If lblDepartment.Text = "" Then lblDepartment.Text = "Department"
            If Len(lblDepartment.Text) > 10 Then
                lblDepartment.ToolTip = lblDepartment.Text
                lblDepartment.Text = TypeHelper.TruncateString(lblDepartment.Text, 13, True)
            End If

            'get employee name in the drop downs
            strSQL = "SELECT clc_user_name FROM user_table WHERE user_id='" & Replace(ldtProject.Rows(0)("originator_id").ToString(), "'", "''") & "' "
            ' Each of the three roles looks up a display name by user id. The raw id goes into a
            ' hidden field so the page keeps the id separate from the shown name.
            txtOriginator.Text = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            HiddenOriginator.Value = ldtProject.Rows(0)("originator_id").ToString()


            strSQL = "SELECT clc_user_name FROM user_table WHERE user_id='" & Replace(ldtProject.Rows(0)("principle_id").ToString(), "'", "''") & "' "
            txtPrincipal.Text = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            HiddenPrincipal.Value = ldtProject.Rows(0)("principle_id").ToString()

            strSQL = "SELECT clc_user_name FROM user_table WHERE user_id='" & Replace(ldtProject.Rows(0)("project_leader_id").ToString(), "'", "''") & "' "
            txtProjectLeader.Text = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            HiddenProjectLeader.Value = ldtProject.Rows(0)("project_leader_id").ToString()

        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region


#Region " Formatting "
    ''' <summary>
    ''' Copies the client's billing address into this project's address row, then redisplays the
    ''' project. It depends on BindData having already set ViewState("contactId") and
    ''' ViewState("prj_address_id"). If no billing address exists, or either Guid fails to parse,
    ''' the exception is swallowed and nothing changes.
    ''' </summary>
    Private Sub fp_Billing_Client_Address()
        '**********************************************
        'Purpose: This funtion handles the place of the 
        '         project where the work will be done.
        ' Inputs: Project ID, billing flag, client ID
        'Returns: 1 table row, address1, address2, 
        '	      city, state, zip, country
        '**********************************************
        Dim strsql As String
        Dim dt As New DataTable
        Dim prjAddress As project_address
        Dim lgProjectId As System.Guid
        Dim strProjectType As String
        Try
            lgProjectId = System.Guid.Parse(Session("pid"))

            ' Only address rows with ol_client_id 1 and billing_flag 1 for the contact are read.
            ' If several match, Rows(0) takes the first.
            strsql = "SELECT address1, address2, city, state, country, zip from address WHERE ol_client_id=1"
            strsql = strsql & " AND contact_id ='" & Replace(ViewState("contactId").ToString(), "'", "''") & "'"
            strsql = strsql & " AND billing_flag =1"
            dt = New DataTable
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strsql)


            'Update the project address
            prjAddress = New project_address
            prjAddress.project_address1 = dt.Rows(0)("address1").ToString()
            prjAddress.project_address2 = dt.Rows(0)("address2").ToString()
            prjAddress.project_city = dt.Rows(0)("city").ToString()
            prjAddress.project_state = dt.Rows(0)("state").ToString()
            prjAddress.project_zip = dt.Rows(0)("zip").ToString()
            prjAddress.project_country = dt.Rows(0)("country").ToString()
            prjAddress.Update_project_address(Guid.Parse(ViewState("prj_address_id")))
            'refresh project info
            strProjectType = ddPrjType.SelectedValue
            BindData()
            ddPrjType.SelectedValue = strProjectType


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for DBNull and otherwise the value converted with CBool. A value that cannot
    ''' be converted returns False. For example, 1 gives True, 0 gives False, "True" gives True and
    ''' "abc" gives False.
    ''' </summary>
    Public Function ff_IsNull(ByVal objParam As Object) As Boolean

        Try
            If IsDBNull(objParam) Then
                ff_IsNull = False
                Exit Function
            End If

            Return CBool(objParam)
        Catch e As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Lists the users who belong to the current project, with their role, rate and approval flag,
    ''' highest sort_order first. The WHERE on PM.project_id drops users with no member row, despite
    ''' the LEFT JOIN.
    ''' </summary>
    Protected Sub bindGrid()

        Try

            Dim datatable1 As New DataTable


            Dim strSelect As String
            Dim projid As String

            projid = Session("pid").ToString
            ' PPTM links a member to a preference team only when both the team id and the user id
            ' match.
            strSelect = "SELECT UT.[user_id],PPTM.pref_project_team_id,UT.user_logon,UT.clc_user_name,PM.project_member_id,PM.sort_order,PM.member_role,PM.bill_rate,isnull(PM.flag_approve_slips,0) as flag_approve_slips,PM.flag_active from [user_table] UT"
            strSelect = strSelect + " LEFT JOIN project_member PM "
            strSelect = strSelect + "ON UT.[user_id]=PM.user_id"
            strSelect = strSelect + " LEFT JOIN pref_project_team_member PPTM"
            strSelect = strSelect + " ON PM.project_team_id=PPTM.pref_project_team_id and PM.user_id=PPTM.user_id"
            strSelect = strSelect + " where PM.project_id= "
            strSelect = strSelect & "'" & Replace(projid, "'", "''") & "' ORDER BY  PM.sort_order desc;"
            datatable1 = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strSelect)

            ' The width (400) is in the markup: Mono's DataGrid cannot reload a control style set
            ' from code on post-back.
            grid.DataSource = datatable1
            grid.DataBind()

            ' The query runs a second time, so grid_active binds to its own table and not to
            ' datatable1.
            grid_active.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strSelect)
            grid_active.DataBind()

            ' The bound table is kept in view state so it outlives this request.
            Me.ViewState("vsGridDatasource") = datatable1

        Catch ex As Exception

            ' On failure, steps back one page when not on the first, and binds again with whatever
            ' data source grid still holds.
            If grid.CurrentPageIndex > 0 Then
                grid.CurrentPageIndex = grid.CurrentPageIndex - 1
            End If
            grid.DataBind()

        End Try


    End Sub
    ''' <summary>
    ''' Roots are phases with no parent, in sort_order. Each row carries childnodecount, which
    ''' fp_PopulateNodes needs, and any error leaves the tree as it is.
    ''' </summary>
    Private Sub fp_PopulateRootLevel()
        '**********************************************
        'Purpose: Populate the treeview hierarchy
        ' Inputs: None
        'Returns: TreeView
        '**********************************************
        Try
            Dim strSQL As String
            Dim dt As DataTable
            Dim strProjectID As String

            strProjectID = Session("pid")
            strSQL = "SELECT project_phase_id,phase_name,(SELECT COUNT(*) FROM project_phase WHERE parent_id=PP.project_phase_id) childnodecount" & _
                " FROM project_phase PP" & _
                " WHERE parent_id IS NULL And PP.project_id='" & Replace(strProjectID, "'", "''") & "' order by sort_order asc"
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strSQL)
            fp_PopulateNodes(dt, Me.treeviewPhases.Nodes)

        Catch ex As Exception

        End Try
    End Sub
    'Create Root
    Private Sub fp_PopulateNodes(ByVal dt As DataTable, ByVal nodes As TreeNodeCollection)
        '**********************************************
        'Purpose: Populate treeview with database data
        'Inputs: Datatable, Treview nodes
        'Returns: TreeView
        '**********************************************
        Try
            ' An empty result returns early, which also leaves treeviewJobCodes visibility
            ' unchanged.
            If dt Is Nothing OrElse dt.Rows.Count < 1 Then Return
            Dim tn As TreeNode
            For Each dr As DataRow In dt.Rows
                'create the node

                tn = New TreeNode()
                tn.Text = dr("phase_name").ToString()
                tn.Value = dr("project_phase_id").ToString()
                ' Clicking a node both selects it and expands it.
                tn.SelectAction = TreeNodeSelectAction.SelectExpand
                nodes.Add(tn)

                ' A node with at least one child is marked PopulateOnDemand, so its children are
                ' added only when it expands. fp_PopulateSubLevel builds them from the parent id.
                tn.PopulateOnDemand = (CType(dr("childnodecount"), Integer) > 0)
            Next

            ' Only the first row of each batch decides this, for root and child batches alike. For
            ' example, roots A (2 children) and B (0 children) hide the job-code tree.
            If dt.Rows(0)("childnodecount") > 0 Then
                treeviewJobCodes.Visible = False
            Else
                treeviewJobCodes.Visible = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    'Create Child
    Private Sub fp_PopulateSubLevel(ByVal pParent_id As String, ByVal pParentNode As TreeNode)
        '*********************************************
        'Purpose: Populate treeview with database data
        'Inputs: Parent ID, TreeView Node
        'Returns: TreeView
        '**********************************************
        Try
            Dim strSQL As String
            Dim dt As DataTable


            ' This uses the same columns as the root query, so fp_PopulateNodes handles both
            ' levels.
            strSQL = "SELECT project_phase_id,phase_name,(SELECT COUNT(*) FROM project_phase WHERE parent_id=PP.project_phase_id) childnodecount" & _
                " FROM project_phase PP" & _
                " where parent_id='" & Replace(pParent_id, "'", "''") & "' order by sort_order asc;"

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strSQL)

            fp_PopulateNodes(dt, pParentNode.ChildNodes)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Marks each job code as checked when it is linked to the selected phase. With no phase
    ''' selected it returns without changing anything.
    ''' </summary>
    Protected Sub fp_fillCheckList()

        Try
            If (treeviewPhases.SelectedNode Is Nothing) Then
                Return
            End If
            Dim dtJobCode As DataTable
            Dim node As System.Web.UI.WebControls.TreeNode
            Dim drJobcode As DataRow
            Dim strsql, strprojid As String

            strprojid = Session("pid")
            ' The LEFT JOIN to the selected phase's links returns every job code of the project.
            ' assigned_flag is 1 for linked codes and 0 for the rest.
            strsql = " SELECT (CASE WHEN [project_phase_job_code].project_phase_id IS NULL THEN 0 ELSE 1 END) AS assigned_flag, "
            strsql = strsql & " project_job_code.project_job_code_id, project_job_code.job_code_name, [project_phase_job_code].project_phase_job_code_id"
            strsql = strsql & " FROM project_job_code"
            strsql = strsql & " LEFT JOIN (SELECT * FROM project_phase_job_code WHERE project_phase_job_code.project_phase_id = '" & Replace(treeviewPhases.SelectedNode.Value, "'", "''") & "') AS project_phase_job_code"
            strsql = strsql & " ON project_job_code.project_job_code_id=project_phase_job_code.project_job_code_id"
            ' Session("gs_ol_client") is appended without quotes, so it must hold a number.
            strsql += " WHERE project_job_code.project_id='" & Replace(strprojid, "'", "''") & "' AND project_job_code.ol_client_id = " & Session("gs_ol_client") & ""

            dtJobCode = New DataTable
            dtJobCode = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strsql)
            For Each drJobcode In dtJobCode.Rows

                ' FindNode takes a value path, so a bare id matches only a top-level node. For
                ' example, a child whose path is "parent/X" is not found by "X". Such rows are
                ' skipped here and set through fp_SetChildCheck.
                node = treeviewJobCodes.FindNode(drJobcode("project_job_code_id").ToString)

                If node Is Nothing Then
                Else

                    If drJobcode("assigned_flag") = 1 Then
                        node.Checked = True
                    Else
                        node.Checked = False
                    End If
                    '' Start from the parent check box to child by recursively call this function
                    If node.ChildNodes.Count > 0 Then
                        fp_SetChildCheck(node, dtJobCode)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Walks the children of pNode and sets each child's check from its row in _dt, then recurses
    ''' into that child's own children. A child with no matching row keeps its current check state.
    ''' </summary>
    Private Sub fp_SetChildCheck(ByVal pNode As TreeNode, ByVal _dt As DataTable)
        Try
            Dim node As TreeNode
            Dim dtChildDr As DataRow
            For Each node In pNode.ChildNodes
                ' DataTable.Select takes a filter expression, so quotes in the node value are
                ' doubled.
                If _dt.Select("project_job_code_id = '" & Replace(node.Value, "'", "''") & "'").Length >= 1 Then

                    dtChildDr = _dt.Select("project_job_code_id = '" & Replace(node.Value, "'", "''") & "'")(0)

                    If dtChildDr Is Nothing Then Continue For

                    If dtChildDr("assigned_flag") = 1 Then
                        node.Checked = True
                    Else
                        node.Checked = False
                    End If
                    If node.ChildNodes.Count > 0 Then
                        fp_SetChildCheck(node, _dt)
                    End If

                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first node whose Value equals pValue, searching only the direct children of the
    ''' job-code tree's top-level nodes. Top-level and deeper nodes never match, and the result is
    ''' Nothing when there is no match.
    ''' </summary>
    Private Function fp_GetChildNote(ByVal pValue As String) As TreeNode
        Try
            For Each node As TreeNode In treeviewJobCodes.Nodes
                If node.ChildNodes.Count > 0 Then
                    For Each nd As TreeNode In node.ChildNodes
                        If nd.Value = pValue Then
                            Return nd
                        End If
                    Next
                End If
            Next
            Return Nothing
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "grid updating"


#End Region

End Class
