Option Strict Off
Imports System.Data.SqlTypes
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Lists projects in a pageable, sortable grid and lets the user switch between list types,
''' quick-search, delete, print the shown projects, or assign a record to a chosen project.
''' Page_Load checks the session, loads the saved sort through fp_getGridSortOrder on first load,
''' then calls BindGrid, which builds SQL for the list type, appends ViewState("OrderBy") and
''' retries as "All" when the result is empty. State survives postbacks in ViewState: ListType,
''' OrderBy, strSQL, the last sort field and order, and CurrentList, a quick-search table that
''' paging and sorting re-sort in memory instead of requerying. fp_Sort saves the clicked column
''' index, its header class and the ORDER BY text to user settings, and fp_getGridSortOrder parses
''' the same three parts back. Row handlers read the project id, number and name from the labels
''' lblpid, lblpnum and lblpname.
''' </summary>
Public Class ProjectList
    Inherits System.Web.UI.Page
    Private uid As String

    ''' <summary>
    ''' Select list that ends in "FROM "; BindGrid appends " Project" and the contact and user joins
    ''' itself, and those joins supply the C and U aliases used here.
    ''' </summary>
    Public Shared sSQLALL = "SELECT Project.project_id, Project.project_number," & _
                        "Project.project_name,Project.clc_project_type_name,Project.status,Project.project_type_display, C.clc_contact_name_display AS clc_contact_name, U.clc_user_name AS clc_project_leader_name FROM "

    ''' <summary>
    ''' Same two joins that BindGrid writes inline, matching the C and U aliases in sSQLALL.
    ''' </summary>
    Public Shared sJOINSTR = "LEFT JOIN contact C ON project.contact_id = C.contact_id " & _
                              "LEFT JOIN user_table U ON project.project_leader_id = U.user_id"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Check for valid Session('User_ID')

        If Session("ID") <> Session.SessionID Then
            ' A stored session ID that differs from the current SessionID is treated as expired:
            ' the message is written and Response.End stops the request before any security or
            ' grid work.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'Check for valid User Security for this Page
        Dim aoWebPage As System.Web.UI.Page = Me
        ' The Projects module passed here is the same one gf_SaveUserPageView receives further
        ' down on first load.
        AOCulture.gf_SetUserPageView(aoWebPage, Security.SecModules.Projects)

        ' Hidden fields give client script the product flavor and mode on every request, postbacks
        ' included.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' Any exception from here on is caught and discarded, so the page still renders with
        ' whatever was bound before the failure.
        Try

            ' An empty assignId compares equal to Nothing in VB string comparison, so only a
            ' non-empty value shows column 8.
            If Not Request.QueryString("assignId") = Nothing Then
                gridProject.Columns(8).Visible = True
            Else
                gridProject.Columns(8).Visible = False
            End If

            If Session("ID") <> Session.SessionID Then
                MaintainScrollPositionOnPostBack = False
                gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                Response.End()
            End If

            ' This is the hidden field named in the JS.Confirm call in gridProject_DeleteCommand;
            ' a posted "1" deletes before the first-load branch, so it takes effect on any request
            ' that carries it.
            If Request.Form("hdnDeleteProject") IsNot Nothing Then
                If Request.Form("hdnDeleteProject").ToString = "1" Then
                    ff_DeleteAllProject()
                End If
            End If

            If Page.IsPostBack = False Then
                If Session("pid") <> Nothing Then
                    ' Assign_project reads this as the old project id for its callback URLs and
                    ' uses the new project id when it is absent.
                    ViewState("old_ProjectId") = Session("pid")
                End If

                'Get design of grid
                fp_getGridSortOrder()

                ' The security value is cached in Session only on first load, and postbacks reuse
                ' it; element 7 drives hdnCanCreatePro here and element 12 is checked in
                ' gridProject_ItemDataBound.
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
                If Session("ProjectSec")(7) = "1" Then
                    hdnCanCreatePro.Value = True
                Else
                    hdnCanCreatePro.Value = False
                End If

                'checking for filtered project list condition
                If Not Request.QueryString("isFiltered") = Nothing Then
                    ' BindGrid restricts the "All" and "List" queries to
                    ' Session("flteredProjList") only while this flag is True; lnkAll_Click sets
                    ' it to False.
                    ViewState("FilteredProjectList") = True
                End If

                ' A missing ListType lets BindGrid fall back to "MyList".
                If Request.QueryString("ListType") <> Nothing Then
                    Call BindGrid(Request.QueryString("ListType").Trim())
                Else
                    Call BindGrid()
                End If
                ' The hidden fields start out pointing at the first row shown; with no rows only
                ' hdnPid is cleared, and hdnPnum and hdnPname keep their previous values.
                If gridProject.Items.Count > 0 Then
                    hdnPid.Value = DirectCast(gridProject.Items(0).Cells(11).FindControl("lblpid"), Label).Text
                    hdnPnum.Value = DirectCast(gridProject.Items(0).Cells(0).FindControl("lblpnum"), Label).Text
                    hdnPname.Value = DirectCast(gridProject.Items(0).Cells(1).FindControl("lblpname"), Label).Text
                Else
                    hdnPid.Value = ""
                End If

                If Not Page.IsPostBack Then
                    'save Page History
                    aoWebPage = Me
                    ' The view is saved as "MyList" whatever ListType was actually bound.
                    AOCulture.gf_SaveUserPageView(aoWebPage, Security.SecModules.Projects, "MyList", "")
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    '''   Builds Result Grids to display the search results
    ''' </summary>
    Private Sub BindGrid2()
        ' Builds a fixed query over the Project table, keeps the unsorted text in
        ' ViewState("strSQL") and appends the saved sort; exceptions are discarded.
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT project_number,project_name,clc_project_type_name,clc_contact_name,clc_project_leader_name," & _
                        "status,project_type_display, project_id FROM Project"
            ViewState("strSQL") = strSQL

            strSQL += " ORDER BY  " & ViewState("OrderBy") & ""
            ' Without requestFromSearch the SQL is passed with True; with it, False and an empty
            ' string are passed, so the built SQL is not used.
            If Me.Page.Request.QueryString("requestFromSearch") Is Nothing Then
                Search.gf_BindGrid(Me, gridProject, "project", True, strSQL, 15)
            Else
                Search.gf_BindGrid(Me, gridProject, "project", False, String.Empty, 15)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    '''   Builds the 'Project' grid
    ''' </summary>
    Private Sub BindGrid(Optional ByVal Listtype As String = "", Optional ByVal flag As Short = 0, Optional ByRef pRespectCurrentList As Boolean = False)
        ' Listtype picks the query: "All" and "List" read every project, optionally limited to the
        ' filtered id list; "MyList" reads active projects where the session user is an active
        ' member; "AllActive" reads every Active project. flag = 1 forces the SQL path even on a
        ' search request, and pRespectCurrentList = True rebinds a cached quick-search table when
        ' one exists. The result's project ids go to Session, and a client script receives the
        ' total row count.
        Dim sSQL As String
        Dim objDt As DataTable
        Try
            ' Paging and sorting pass pRespectCurrentList True; a cached table is re-sorted by
            ' OrderBy through a DataView and rebound. The method then exits without touching
            ' ListType or strSQL, and if the cached value is not a DataTable it exits with nothing
            ' rebound.
            If ViewState("CurrentList") IsNot Nothing Then
                If pRespectCurrentList Then
                    Dim ar_currentList As DataTable = TryCast(ViewState("CurrentList"), DataTable)
                    If ar_currentList IsNot Nothing Then
                        Dim dvW2 As New DataView(ar_currentList)
                        If ViewState("OrderBy") IsNot Nothing Then
                            dvW2.Sort = ViewState("OrderBy")
                        End If
                        gridProject.DataSource = dvW2
                        gridProject.DataBind()
                    End If
                    Exit Sub
                End If
            End If
            ' Every query path drops the quick-search cache, so later paging and sorting requery
            ' instead of reusing it.
            ViewState("CurrentList") = Nothing
            If Listtype = "" Then
                Listtype = "MyList"
            End If
            ' The loop retries with "All" when the chosen list comes back empty; for example, a
            ' "MyList" with zero rows makes a second pass that binds all projects and stores "All"
            ' as ListType. An empty "All" result exits without registering a record count.
            Do While 1
                If Listtype = "All" Or Listtype = "List" Then
                    ' Concatenating with "" turns a missing session value into an empty string.
                    ' The id list goes into IN (...) unchanged, so it must already be a
                    ' comma-separated list of SQL literals.
                    If Session("flteredProjList") & "" <> "" AndAlso ViewState("FilteredProjectList") = True Then
                        sSQL = sSQLALL + " Project LEFT JOIN contact C ON project.contact_id = C.contact_id LEFT JOIN user_table U ON project.project_leader_id = U.user_id " + "WHERE project_id in (" + Session("flteredProjList") + ") "
                    Else
                        sSQL = sSQLALL + " Project LEFT JOIN contact C ON project.contact_id = C.contact_id LEFT JOIN user_table U ON project.project_leader_id = U.user_id"
                    End If
                ElseIf Listtype = "MyList" Then
                    ' Starting from project_member limits rows to projects where
                    ' Session("gs_user_id") has a member row with ol_client_id 1 and flag_active
                    ' 1, and the project status is Active.
                    sSQL = "SELECT P.project_id, P.project_number," & _
                        "P.project_name,P.clc_project_type_name,P.status,P.project_type_display,C.clc_contact_name_display AS clc_contact_name, PM.project_id, C.clc_contact_name_display,U.clc_user_name AS clc_project_leader_name  FROM project_member PM " & _
                        " INNER JOIN project P ON PM.project_id = P.project_id LEFT JOIN contact C ON P.contact_id = C.contact_id LEFT JOIN user_table U ON P.project_leader_id = U.user_id " & _
                        "WHERE 	PM.user_id = '" & Session("gs_user_id") & "' AND " & _
                        "PM.ol_client_id = 1 AND " & _
                        "PM.flag_active =1 AND " & _
                        "P.status = '" & "Active" & "'"
                ElseIf Listtype = "AllActive" Then
                    ' Only the project status is filtered here, with no membership condition.
                    sSQL = "SELECT project_number,project_name,clc_project_type_name,clc_project_leader_name," & _
                    "project.status,project_type_display, project_id,clc_contact_name_display AS clc_contact_name FROM Project LEFT JOIN contact C ON project.contact_id = C.contact_id LEFT JOIN user_table U ON project.project_leader_id = U.user_id WHERE project.status='Active'"
                End If

                ' ListType and the SQL without its ORDER BY are kept so paging and sorting can
                ' rebuild the same list.
                ViewState("ListType") = Listtype
                ViewState("strSQL") = sSQL
                ' With OrderBy "project_number ASC" the query ends in "ORDER BY  project_number
                ' ASC".
                sSQL += " ORDER BY  " & ViewState("OrderBy") & ""

                objDt = New DataTable
                ' The Or operator evaluates both sides. On the SQL path the built query goes to
                ' Search.gf_BindGrid with True; otherwise False and no SQL are passed, and the
                ' resulting DataSource is re-sorted here by OrderBy through a DataView. Both paths
                ' cast gridProject.DataSource to DataTable, so gf_BindGrid must leave a DataTable
                ' there.
                If Me.Page.Request.QueryString("requestFromSearch") Is Nothing Or flag = 1 Then
                    Search.gf_BindGrid(Me, gridProject, "project", True, sSQL, 15)
                    objDt = CType(gridProject.DataSource, DataTable)
                Else
                    Search.gf_BindGrid(Me, gridProject, "project", False, String.Empty, 15)
                    objDt = CType(gridProject.DataSource, DataTable)
                    Dim ar_W2 As DataTable = TryCast(gridProject.DataSource, DataTable)
                    If ar_W2 IsNot Nothing Then
                        Dim dvW2 As New DataView(ar_W2)
                        dvW2.Sort = ViewState("OrderBy")
                        gridProject.DataSource = dvW2
                        gridProject.DataBind()
                    End If
                End If
                ' Passes the full result table, not just the current page, under "ProjectListIDs";
                ' the DataBinding handler makes the same call under "ProjectIDs", which the print
                ' handler reads.
                TypeHelper.gf_SetSessionListID(objDt, "project_id", "ProjectListIDs", ",")
                If objDt Is Nothing OrElse objDt.Rows.Count = 0 Then
                    If Listtype = "All" AndAlso objDt.Rows.Count < 1 Then
                        Exit Sub
                    Else
                        Listtype = "All"
                    End If
                Else
                    Exit Do
                End If
            Loop
            ' recCnt stays 0 when the grid has no DataSource; otherwise it is the result table's
            ' total row count.
            Dim recCnt As Single

            If gridProject.DataSource IsNot Nothing Then
                recCnt = objDt.Rows.Count
            End If
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('gridProject', " & recCnt & ", 25)", True)

        Catch ex As Exception
            ' Resetting to the first page before rebinding means that after a failure the grid
            ' shows page 1 of its current DataSource.
            gridProject.CurrentPageIndex = 0
            gridProject.DataBind()
        End Try
    End Sub

    ''' <summary>
    '''   Updates the necessary variables with the Session Variables
    ''' </summary>
    Private Sub gridProject_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridProject.DataBinding
        With gridProject
            ' DataBinding runs on every DataBind of this grid, including the quick-search and
            ' cached-list paths, so "ProjectIDs" follows whatever was bound most recently.
            TypeHelper.gf_SetSessionListID(.DataSource, "project_id", "ProjectIDs", ",")
        End With
    End Sub

    ''' <summary>
    '''   Delete the Project
    ''' </summary>
    Private Sub gridProject_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridProject.DeleteCommand
        Dim lid As String

        ' Guid.Parse throws FormatException for text that is not a GUID, and this handler has no
        ' Try.
        lid = CType(e.Item.FindControl("lblpid"), Label).Text

        ' A False result from gf_DeleteAllProjectDetails registers an alert. On True, JS.Confirm
        ' is called with hdnDeleteProject, the field Page_Load checks for "1" before calling
        ' ff_DeleteAllProject.
        If Not Project.gf_DeleteAllProjectDetails(Guid.Parse(lid)) Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "AlertProjectNotDelete();", True)
        Else
            JS.Confirm("Are you sure you want to delete this project.", "hdnDeleteProject")
        End If
        If gridProject.Items.Count < 1 Then
            hdnPid.Value = ""
        End If

    End Sub

    ''' <summary>
    ''' Delete All data from data Bases for that Project
    ''' </summary>
    Private Sub ff_DeleteAllProject()

        Dim objProject As New Project
        ' Deletes the project whose id is stored in Session("projecttobedeletedID"), blanks that
        ' key, and rebinds with BindGrid's default "MyList" instead of the list shown before.
        Project.gf_DeleteAllProject(Session("projecttobedeletedID"))

        'Clean the Session variables
        Session("projecttobedeletedID") = String.Empty

        'Rebind the Grid
        BindGrid()

    End Sub

    ''' <summary>
    '''   manages the Item Command for the project grid
    ''' </summary>
    Private Sub gridProject_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridProject.ItemCommand

        ' Copies the clicked row's labels into the hidden fields before assigning. LogID must be
        ' in the query string, because a missing key gives Nothing and ToString then throws
        ' outside any Try.
        If (e.CommandName = "cmdAssign") Then

            hdnPid.Value = CType(e.Item.FindControl("lblpid"), Label).Text
            hdnPnum.Value = CType(e.Item.FindControl("lblpnum"), Label).Text
            hdnPname.Value = CType(e.Item.FindControl("lblpname"), Label).Text

            Dim strAssignId As String = Request.QueryString("LogID").ToString()
            Assign_project(strAssignId, hdnPid.Value, hdnPnum.Value, hdnPname.Value)

        End If

    End Sub

    ''' <summary>
    '''   Manages the back end event as an item is data bound to the grid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub gridProject_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridProject.ItemDataBound
        ' Header cells get "Sort by " plus the column's header text, so a header "Name" shows
        ' "Sort by Name"; this covers every column, sortable or not.
        Dim toolTipString As String

        'Programatically sets the ToolTip attribute for each column heading as it is added to the grid
        If e.Item.ItemType = ListItemType.Header Then
            For i As Integer = 0 To gridProject.Columns.Count - 1
                toolTipString = "Sort by " & gridProject.Columns(i).HeaderText
                Dim headerCell As TableCell = e.Item.Cells(i)
                headerCell.ToolTip = toolTipString
            Next
        End If

        Dim sNumber As String = String.Empty
        ' sPrjId stays the empty Guid for rows that are not data rows, and that value goes into
        ' the onclick URL built below.
        Dim sPrjId As System.Guid = Nothing
        Dim sName As String = String.Empty

        If e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.EditItem Or _
            e.Item.ItemType = ListItemType.SelectedItem Or _
            e.Item.ItemType = ListItemType.AlternatingItem Then

            ' SqlGuid.Parse returns a SqlGuid that is narrowed to Guid implicitly, which Option
            ' Strict Off allows.
            sPrjId = SqlGuid.Parse(DirectCast(e.Item.FindControl("lblpid"), Label).Text)
            sName = DirectCast(e.Item.FindControl("lblpname"), Label).Text
            sNumber = DirectCast(e.Item.FindControl("lblpnum"), Label).Text
            ' Only the label is shortened; sName keeps the full name for the detail-view URL. For
            ' example, a 40-character name displays as its first 35 characters plus "..".
            If sName.Length > 35 Then
                DirectCast(e.Item.FindControl("lblpname"), Label).Text = sName.Substring(0, 35) & ".."
            End If

            ' The length test and the cut differ: texts of 20 characters or fewer are shown whole,
            ' while a 21-character text drops to its first 10 characters plus "..". The same rule
            ' applies to cells 5 and 4.
            If e.Item.Cells(3).Text.Length > 20 Then
                e.Item.Cells(3).Text = e.Item.Cells(3).Text.Substring(0, 10) & ".."
            End If

            If e.Item.Cells(5).Text.Length > 20 Then
                e.Item.Cells(5).Text = e.Item.Cells(5).Text.Substring(0, 10) & ".."
            End If

            'Previously when we click on 'Activities' link the status 
            'column's information is showing for different projects. Now the status information is showing correct.
            If e.Item.Cells(4).Text.Length > 20 Then
                e.Item.Cells(4).Text = e.Item.Cells(4).Text.Substring(0, 10) & ".."
            End If

        End If

        If e.Item.ItemType <> ListItemType.Footer And e.Item.ItemType <> ListItemType.Header Then
            ' Number and name are URL-encoded and then JavaScript-string-encoded, so they fit both
            ' the query string and the single-quoted JavaScript string that sets window.location.
            DirectCast(e.Item.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.location='../Project/ProjectDetailView.aspx?pid=" & Convert.ToString(sPrjId) & " &pnum= " & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Convert.ToString(sNumber))) & " &pname= " & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(sName)) & "&Page=Project';")
            ' Unless element 12 of the cached security value is "1", the delete button shows a
            ' security message and returns false, so its postback never reaches
            ' gridProject_DeleteCommand.
            If Session("ProjectSec")(12) <> "1" Then
                DirectCast(e.Item.FindControl("cmd_deleteProject"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Projects', 'Projects');return false;")
            End If
        End If
    End Sub

    ''' <summary>
    '''   calls the BindGrid to rebind the grids depending on the Current page being accessed
    ''' </summary>
    Private Sub gridProject_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridProject.PageIndexChanged
        ' Rebinds the same list with pRespectCurrentList True, so a quick-search result is paged
        ' from its cached table. A missing ListType arrives as Nothing, which equals "" in VB, so
        ' BindGrid falls back to "MyList".
        gridProject.CurrentPageIndex = e.NewPageIndex
        BindGrid(CType(ViewState("ListType"), String), , True)
    End Sub

    ''' <summary>
    '''   Manages the back end event on Index change of the Datagrid
    ''' </summary>
    ''' <remarks>
    ''' Logic : NOT currently used, later used if required.
    ''' </remarks>
    Private Sub gridProject_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridProject.SelectedIndexChanged
    End Sub

    ''' <summary>
    '''   Manages the back end event on Sorting the grid according to specified header in a specified direction
    ''' </summary>
    Private Sub gridProject_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridProject.SortCommand
        fp_Sort(e)
    End Sub

    ''' <summary>
    '''   Performs the sorting of Data grid
    ''' </summary>
    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)

        ' The first pass toggles direction by remembered field and order: a new field starts DESC,
        ' and a repeat click flips ASC and DESC.
        If ViewState("fs_LastSortField") = e.SortExpression.ToString() Then
            'If last sort was ascending then do a descending sort and vice versa
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("OrderBy") = e.SortExpression.ToString() & " " & "DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("OrderBy") = e.SortExpression.ToString() & " " & "ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            'sort the data in new column in descending order
            ViewState("OrderBy") = e.SortExpression.ToString() & " " & "DESC"
            'remember this column and sort order for the next time
            ViewState("fs_LastSortField") = e.SortExpression.ToString()
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        Dim sSortGrid As String
        ' The loop starts at column 1, so column 0's header class is never changed here. For a
        ' matching column the class then decides OrderBy: NoSort or ASC becomes DESC and DESC
        ' becomes ASC, overriding the first pass when the two disagree. Every other sortable
        ' column is reset to NoSort.
        For i As Integer = 1 To gridProject.Columns.Count - 1
            If gridProject.Columns(i).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = gridProject.Columns(i).SortExpression Then
                If gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sSortGrid = CType(i, String) & "|" & "gridHeaderSortDESC"
                    ViewState("OrderBy") = e.SortExpression.ToString() & " " & "DESC"
                ElseIf gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sSortGrid = CType(i, String) & "|" & "gridHeaderSortDESC"
                    ViewState("OrderBy") = e.SortExpression.ToString() & " " & "DESC"
                ElseIf gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    sSortGrid = CType(i, String) & "|" & "gridHeaderSortASC"
                    ViewState("OrderBy") = e.SortExpression.ToString() & " " & "ASC"
                Else
                    gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                gridProject.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next

        'Save the grid sort order into the database
        Dim sKey As String = "ProjectListSortOrder" & "|" & Session("gs_user_Id").ToString()
        ' The saved value has the form "index|class|orderby", for example
        ' "2|gridHeaderSortDESC|project_name DESC". When no column from 1 upward matched,
        ' sSortGrid is Nothing and the value starts with "|", so fp_getGridSortOrder's parse fails
        ' and it uses its default sort.
        Dim sValue As String = sSortGrid & "|" & ViewState("OrderBy")
        gf_WriteSettings("", sKey, sValue)
        ' Rebinds with the cache respected, so a quick-search result is re-sorted in memory rather
        ' than replaced.
        BindGrid(CType(ViewState("ListType"), String), , True)
    End Sub

    Protected Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        ' Clearing the cache first means a blank search binds the full "All" list, and a Nothing
        ' search result leaves the previous rows shown but no longer cached.
        ViewState("CurrentList") = Nothing
        If txtFinder.Text.Trim() = "" Then
            BindGrid("All", flag:=0)
            Exit Sub
        End If

        Dim ProjectDT As New DataTable
        ' Session("pid") and the trimmed text go to Project.gf_ProjectQuickSearch.
        ProjectDT = Project.gf_ProjectQuickSearch(Session("pid"), txtFinder.Text.Trim())

        If ProjectDT IsNot Nothing Then
            Dim sSQL As String = ""
            ' The result is bound on page 0 and cached in CurrentList for paging and sorting.
            ' ListType is left unchanged, and this path registers no record-count script.
            gridProject.CurrentPageIndex = 0
            gridProject.DataSource = ProjectDT
            gridProject.DataBind()
            ViewState("CurrentList") = ProjectDT
        End If

    End Sub

    'Implement AssignID for Projects
    Private Sub Assign_project(ByVal assignid As String, ByVal prjid As String, ByVal prjnumber As String, ByVal prjname As String)

        Dim sCallback As String
        Dim sModule As String
        Dim caller As String
        Dim objprjNotes As note_project
        Dim objprjSubmittal As submittal_project
        Dim objprjDrawing As drawing_project
        Dim objprjRFI As rfi_project
        Dim strid As String
        Dim strname As String
        Dim strnumber As String

        Try

            ' Without a remembered project from first load, the old and new project ids in the
            ' callback are the same.
            Dim sOldProjectId As String = ViewState("old_ProjectId")
            If sOldProjectId Is Nothing Then
                sOldProjectId = prjid
            End If

            objprjNotes = New note_project

            objprjSubmittal = New submittal_project

            objprjDrawing = New drawing_project

            objprjRFI = New rfi_project

            sCallback = ""
            ' Only the callers "Notes", "Submittals", "Drawings" and "RFI" update a record. Any
            ' other caller leaves sCallback as "", and the client function is still called with
            ' it.
            caller = Request.QueryString("caller")
            Dim projectId As String = Request.QueryString("pid")

            Select Case caller

                Case "Notes"

                    With objprjNotes
                        .project_id = Guid.Parse(prjid)

                        ' Each branch parses LogID as a Guid for the update and also passes it as
                        ' text. In ItemCommand assignid also comes from LogID, so the update and
                        ' the callback URL carry the same id. A LogID that is not a GUID throws,
                        ' and the Catch shows the assignment alert.
                        .Update_note_project(Guid.Parse(Request.QueryString("LogID").ToString()), Request.QueryString("LogID").ToString())
                        sModule = "Notes"
                        sCallback = " ../Project/ProjectNotesDetailView.aspx?noteID=" & assignid.ToString() & "&oldProjectId=" & sOldProjectId & "&newProjectId=" & .project_id.ToString() & "&Project_ID=" & .project_id.ToString() & " "
                    End With

                Case "Submittals"

                    With objprjSubmittal
                        .project_id = Guid.Parse(prjid)

                        .Update_submittal_project(Guid.Parse(Request.QueryString("LogID").ToString()), Request.QueryString("LogID").ToString())
                        sModule = "Submittals"
                        sCallback = " ../Project/ProjectSubmittalDetailView.aspx?submittalID=" & assignid.ToString() & "&oldProjectId=" & sOldProjectId & "&newProjectId=" & .project_id.ToString() & " "

                    End With

                Case "Drawings"

                    With objprjDrawing
                        .project_id = Guid.Parse(prjid)

                        .Update_drawing_project(Guid.Parse(Request.QueryString("LogID").ToString()), Request.QueryString("LogID").ToString())
                        sModule = "Drawings"
                        sCallback = " ../Project/ProjectDrawingDetailView.aspx?drawingID=" & assignid.ToString() & "&oldProjectId=" & sOldProjectId & "&newProjectId=" & .project_id.ToString() & " "

                    End With

                Case "RFI"

                    With objprjRFI
                        .project_id = Guid.Parse(prjid)

                        .Update_rfi_project(Guid.Parse(Request.QueryString("LogID").ToString()), Request.QueryString("LogID").ToString())
                        sModule = "RFI"
                        sCallback = " ../Project/ProjectRFIDetailView.aspx?RFI_ID=" & assignid.ToString() & "&oldProjectId=" & sOldProjectId & "&newProjectId=" & .project_id.ToString() & "&Project_Id=" & .project_id.ToString() & " "

                    End With


            End Select
            strid = prjid.ToString()
            strname = prjname
            strnumber = prjnumber
            ' The key "_go" registers this block once per request; it hands the callback URL built
            ' above to the client function.
            ClientScript.RegisterClientScriptBlock(Page.GetType(), "_go", "<script language='javascript'>_openAssignedWindowsURL('" + sCallback + "')</script>")

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "assignErr", "alert('The record could not be assigned to the project.');", True)
        End Try

    End Sub

    ''' <summary>
    ''' requestFromSearch makes BindGrid skip the SQL path, so flag 1 is passed to force the list
    ''' query; the same pattern is used for "AllActive" and "All".
    ''' </summary>
    Protected Sub lnkMyList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkMyList.Click
        If Me.Page.Request.QueryString("requestFromSearch") IsNot Nothing Then
            BindGrid("MyList", flag:=1, pRespectCurrentList:=False)
        Else
            BindGrid("MyList", flag:=0, pRespectCurrentList:=False)
        End If

    End Sub

    Protected Sub lnkAllActive_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAllActive.Click
        If Me.Page.Request.QueryString("requestFromSearch") IsNot Nothing Then
            BindGrid("AllActive", flag:=1, pRespectCurrentList:=False)
        Else
            BindGrid("AllActive", flag:=0, pRespectCurrentList:=False)
        End If

    End Sub

    Protected Sub lnkAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAll.Click
        ' Dropping the filtered flag makes "All" show every project instead of the filtered id
        ' list.
        ViewState("FilteredProjectList") = False
        If Me.Page.Request.QueryString("requestFromSearch") IsNot Nothing Then
            BindGrid("All", flag:=1, pRespectCurrentList:=False)
        Else
            BindGrid("All", flag:=0, pRespectCurrentList:=False)
        End If
    End Sub

    ''' <summary>
    '''   Retrieves the Grid order for this page from the database
    ''' </summary>    
    Private Sub fp_getGridSortOrder()

        ' The stored value is parsed as "index|class|orderby": "2|gridHeaderSortDESC|project_name
        ' DESC" sets OrderBy to "project_name DESC" and column 2's header class. An empty value,
        ' or any parse or index failure, falls back to "project_number ASC".
        Try
            Dim connStr As String = ""
            Dim key As String = "ProjectListSortOrder" + "|" + Session("gs_user_Id")
            Dim strOrder As String = gf_GetSettings(connStr, key, "", "String")
            Dim iIndex As Integer

            If strOrder = "" Then
                ViewState("OrderBy") = "project_number ASC"
            Else
                ViewState("OrderBy") = strOrder.Split("|")(2)
                iIndex = strOrder.Split("|")(0)
                gridProject.Columns(iIndex).HeaderStyle.CssClass = strOrder.Split("|")(1)
            End If
        Catch ex As Exception
            ViewState("OrderBy") = "project_number ASC"
        End Try

    End Sub

    Private Sub lnkPrintProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintProject.Click
        Dim RepQuery As String
        Dim logicalExpression As String
        Try
            Dim ReportName As String = "Project List"


            ' The filter reuses Session("ProjectIDs"), which the DataBinding handler sets, so the
            ' report covers the rows last bound, including quick-search results.
            logicalExpression = "PROJID IN (" & Session("ProjectIDs") & ")"
            Dim sessionReportName As String = "ReportDocument_" & ReportName
            ' The report window opens only when PrintReport returns String.Empty and Session
            ' already holds "ReportDocument_Project List"; otherwise nothing opens and no message
            ' is shown unless an exception occurs.
            If report.PrintReport(ReportName, 0, RepQuery, Nothing, Nothing, Nothing, False, logicalExpression, "") = String.Empty AndAlso Session(sessionReportName) IsNot Nothing Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(sessionReportName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
            End If
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "printErr", "alert('The project list report could not be generated.');", True)
        End Try
    End Sub
End Class
