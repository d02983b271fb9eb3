Imports System.Configuration.ConfigurationSettings
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports System.Data

Partial Public Class SubmittalsList
    Inherits System.Web.UI.Page

    Public Shared gs_SQL = " select distinct  submittal.created_by_id,submittal.submittal_id,submittal.clc_event_date,submittal.submittal_nr,value_lists_values.description as submittal_type,submittal.clc_event_description,v1.description as SubStatus,   project.project_number,  project.project_name, [user_table].clc_user_Name from "
    Public Shared gs_JoinClaus = " left Outer join submittal_project on submittal_project.submittal_id=submittal.submittal_id left Outer join submittal_contact sc1 on sc1.submittal_id=submittal.submittal_id Left Outer join project on submittal_project.project_id=project.project_id   Left Outer Join [user_table] on [user_table].user_id=submittal.created_by_id  Left Outer Join value_lists_values  on value_lists_values.vl_values_id=submittal.submittal_type_id  Left Outer Join value_lists_values v1 on v1.vl_values_id=submittal.status_id "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session.Item("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'Put user code to initialize the page here
        ' Write the product flavor and edition hidden values so that java function can fetch them and others can utilize..
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not Page.IsPostBack Then
            Session("Submittal") = Security.gf_getSecurity(Security.SecModules.Submittals)

            lf_BindGrid()

        End If
    End Sub 'Page_Load

    Private Sub lf_BindGrid(Optional ByVal _findAll As Boolean = False, Optional ByVal pFind As Boolean = False)
        Dim wstr_WhereClause = ""
        Dim subMittalcount As Single

        If Not Request.QueryString("pid") Is Nothing Then
            If Request.QueryString("pid").ToString <> "" Then
            wstr_WhereClause = " WHERE submittal_project.project_id='" & Request.QueryString("pid").Replace("'", "''") & "'"
            End If
        End If

        If Not Request.QueryString("Contact_Id") Is Nothing Then
            If Request.QueryString("Contact_Id").ToString <> "" Then
            wstr_WhereClause = " WHERE sc1.contact_id='" & Request.QueryString("Contact_Id").Replace("'", "''") & "'"
            End If
        End If

        'Two Versions of search
        'Findall - seraches the contents of the grids Data Source
        'Find - Inserts a temp table as the DataSource
        'Normal -  Standard Open Find page and load grid directly from DB

        If _findAll = True Then
            Search.gf_BindGrid(Me, Me.GridSubmittalsList, "submittal", True, gs_SQL & " submittal " & gs_JoinClaus, 15)


        Else
            If Me.Page.Request.QueryString("requestFromSearch") Is Nothing And pFind = False Then

                Search.gf_BindGrid(Me, Me.GridSubmittalsList, "submittal", True, gs_SQL & " submittal " & gs_JoinClaus & wstr_WhereClause, 15)

            Else

                If pFind = True Then

                    Dim FindIn As String()
                    FindIn = {"user_table.clc_user_Name", "submittal.submittal_nr", "value_lists_values.description", "project.project_number", "project.project_name", "submittal.clc_event_description"}
                    Me.GridSubmittalsList.DataSource = gf_QuickSearchTable(gs_SQL & " submittal " & gs_JoinClaus, " submittal", FindIn, txtFind.Text.Trim)
                    Me.GridSubmittalsList.DataBind()
                Else
                    Search.gf_BindGrid(Me, Me.GridSubmittalsList, "submittal", False, String.Empty, 15)

                End If
            End If
        End If


        fp_getGridSortOrder()
        If Me.GridSubmittalsList.DataSource IsNot Nothing Then

            Dim dt As New DataTable
            dt = Me.GridSubmittalsList.DataSource

            subMittalcount = dt.Rows.Count


        End If

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", _
        "gf_SetGridTotalRecords('GridSubmittalsList', " & subMittalcount & ", 25)", True)

    End Sub 'lf_BindGrid

    Private Sub GridSubmittalsList_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridSubmittalsList.DataBinding

        'create a variable so can get the records ID and put it in Session variable 
        'this Session variable can be used to get the next set of next/prev records between the pages.
        With Me.GridSubmittalsList
            TypeHelper.gf_SetSessionListID(.DataSource, "submittal_id", "SubmittalIDs", ",")
        End With


    End Sub


    Private Sub GridSubmittalsList_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles GridSubmittalsList.PageIndexChanging
        GridSubmittalsList.PageIndex = e.NewPageIndex
        lf_BindGrid(CBool(Me.ViewState("FindAll") = True), CBool(Me.ViewState("QuickFind") = True))
    End Sub


    Private Sub GridSubmittalsList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridSubmittalsList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim txtCommID As String = CType(e.Row.FindControl("hdnsubmittalid"), HiddenField).Value
            Dim SubmuserID As String = CType(e.Row.FindControl("hdnSubmuserid"), HiddenField).Value


            If Session("Submittal")(SecFields.ViewingAccess) = "0" And Session("gs_user_id") = SubmuserID Then
                CType(e.Row.FindControl("selectedsubmittal"), WebControls.Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Submittal (Personal)','Submittal');return false;")

            ElseIf Session("Submittal")(SecFields.SeeOthers) = "0" And Not Session("gs_user_id") = SubmuserID Then
                CType(e.Row.FindControl("selectedsubmittal"), WebControls.Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Submittal (Others)','Submittal');return false;")
            Else
                CType(e.Row.FindControl("selectedsubmittal"), WebControls.Image).Attributes.Add("onclick", "window.open('../Project/ProjectSubmittalDetailview.aspx?LogPage=Project&FromList=true&submittalID=" & txtCommID & "&createUserID=" & SubmuserID & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=666,width=1108,left=80,top=10');")

            End If
            End If

    End Sub


    Protected Sub GridSubmittalsList_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles GridSubmittalsList.Sorting
        'rebind gris with sortExpression from the control that was clicked
        If Me.ViewState("FindAll") = True Then
            'if clicked findAll then don't put back in default find grid
            lf_BindGrid(True)
        Else
            lf_BindGrid(False, CBool(Me.ViewState("QuickFind") = True))
        End If

        If Not Me.ViewState("sSortDir") Is Nothing Then
            If Me.ViewState("sSortDir").ToString() = "Asc" Then
                Me.ViewState("sSortDir") = "Desc"
            Else
                Me.ViewState("sSortDir") = "Asc"
            End If
        Else
            Me.ViewState("sSortDir") = "Asc"
        End If
        Me.ViewState("sortBy") = e.SortExpression

        'Change css to show what column is being sorted on.
        'ASC and DESC arrows come from standard css
        'ie.. .gridHeaderSortDESC

        'Set all headers to unsorted
        Dim ip_startColumn As Integer = 1   'ensure that checkbox column does not get altered
        Dim s_currentSort As String = Nothing
        For ip_index As Integer = ip_startColumn To Me.GridSubmittalsList.Columns.Count - 1
            If Me.GridSubmittalsList.Columns(ip_index).SortExpression <> "" Then
                If e.SortExpression = Me.GridSubmittalsList.Columns(ip_index).SortExpression Then
                    If Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        s_currentSort = ip_index & "|" & "gridHeaderSortDESC"
                        Me.ViewState("sSortDir") = "Desc"
                    ElseIf Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        s_currentSort = ip_index & "|" & "gridHeaderSortDESC"
                        Me.ViewState("sSortDir") = "Desc"
                    ElseIf Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderSortASC"
                        s_currentSort = ip_index & "|" & "gridHeaderSortASC"
                        Me.ViewState("sSortDir") = "Asc"
                    Else
                        Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    Me.GridSubmittalsList.Columns(ip_index).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next

        gf_WriteSettings("", "ListSubmittalListSortOrder|" & Session("gs_user_Id").ToString, s_currentSort & "|" & Me.ViewState("sortBy"))

        Dim dv As DataView = New DataView(TryCast(Me.GridSubmittalsList.DataSource, DataTable))

        dv.Sort = e.SortExpression & " " & Me.ViewState("sSortDir").ToString()
        'rebind grid
        Me.GridSubmittalsList.DataSource = dv
        Me.GridSubmittalsList.DataBind()
    End Sub 'GridSubmittalsList_Sorting

    Private Sub lnkbtnFindAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkbtnFindAll.Click
        'Find All clicked, load all records as if from the standard shortcut link.
        lf_BindGrid(True)
        Me.ViewState("FindAll") = True
        Me.ViewState("QuickFind") = False
    End Sub 'lnkbtnFindAll_Click

    Private Sub lnk_return_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnk_return.Click
        If Not (Request.QueryString("Contact_id") Is Nothing) Then
            Response.Redirect("../Contact/ContactEdit.aspx?ContactId=" & Request.QueryString("Contact_id") & "&Page=Contact&PanelToShow=Contact_Log.aspx&InnerLink=pnlSubmitals")

        ElseIf Not (Request.QueryString("requestFromSearch") Is Nothing) Then
            If Request.QueryString("Page") = "Contact" Then
                Response.Redirect("../Search/SubmittalsSearch.aspx?Page=Contact")
            Else
                Response.Redirect("../Search/SubmittalsSearch.aspx?Page=Project")
            End If

        ElseIf Not (Request.QueryString("pid") Is Nothing) Then
            'Build Url and display
            'add panels
            Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & Request.QueryString("pid") & "&Page=Project&PanelToShow=ProjectLogs.aspx&InnerLink=pnlSubmitals")



        End If
    End Sub 'lnk_return_Click

    Private Sub SubmittalsList_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        'if page request from back from the detail view, any grid options cleared
        Dim findCommentOptions As String = "page=" & Server.UrlEncode(Request.QueryString("page"))
        If Request.QueryString("page") IsNot Nothing Then
            If Me.submittalsListFindLink.HRef.IndexOf(findCommentOptions) = -1 Then
                If Me.submittalsListFindLink.HRef.IndexOf("?") = -1 Then
                    Me.submittalsListFindLink.HRef = Me.submittalsListFindLink.HRef & "?page=" & Server.UrlEncode(Request.QueryString("Page"))
                Else
                    Me.submittalsListFindLink.HRef = Me.submittalsListFindLink.HRef & "&page=" & Server.UrlEncode(Request.QueryString("Page"))
                End If
            End If
            If Me.submittalsListReFindLink.HRef.IndexOf(findCommentOptions) = -1 Then
                If Me.submittalsListReFindLink.HRef.IndexOf("?") = -1 Then
                    Me.submittalsListReFindLink.HRef = Me.submittalsListReFindLink.HRef & "?page=" & Server.UrlEncode(Request.QueryString("Page"))
                Else
                    Me.submittalsListReFindLink.HRef = Me.submittalsListReFindLink.HRef & "&page=" & Server.UrlEncode(Request.QueryString("Page"))
                End If
            End If

        End If
    End Sub 'SubmittalList_PreRender

    Private Sub fp_getGridSortOrder()
        Try
            '****
            'gets the grid sort order of the column that was last clicked and applies the sort
            'description- string of number header text, ie = commentdate and pipe bar and last clicked header style 
            '****
            Dim s_sortInfo As String
            s_sortInfo = gf_GetSettings("", "ListSubmittalListSortOrder|" + Session("gs_user_Id"), "", "String")
            'exit if no settings yet
            If s_sortInfo = "" Then
                Me.ViewState("sortBy") = "note_comment"
                Exit Sub
            End If

            Me.ViewState("sortBy") = s_sortInfo.Split("|")(2)

            'get index of colunm for later to set css
            Dim ip_sortColumnIndex As Integer = CInt(s_sortInfo.Split("|")(0))
            Me.GridSubmittalsList.Columns(ip_sortColumnIndex).HeaderStyle.CssClass = s_sortInfo.Split("|")(1)
        Catch ex As Exception
        End Try
    End Sub 'fp_getGridSortOrder

    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        'When find command button is clicked, search according to user input
        lf_BindGrid(0, 1)
        Me.ViewState("FindAll") = False
        Me.ViewState("QuickFind") = True
    End Sub


    Private Sub lnkPrintSubmittallist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintSubmittallist.Click
        Dim _filterSubmitlist As String
        Dim _viewer As String
        Dim _SessionName As String
        Dim _reportType As String
        Try
            'Filter on selected Submittal ids
            _reportType = "Submittal List"
            _filterSubmitlist = "SUBMITTALID IN (" & Session("SubmittalIDs") & ")"

            'Print - usually called from grid toolbar page print button
            'Name of calling form
            _SessionName = "ReportDocument_" & _reportType
            'Pass to Report Selector - Users may opt to use standard listing or select another report from report selector
            If report.PrintReport(_reportType, 0, _viewer, Nothing, Nothing, Nothing, False, _filterSubmitlist, "") = String.Empty Then
                If Not Session(_SessionName) Is Nothing Then 'Response from user dialog. User set criteria and submitted
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(_SessionName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If

            End If

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "PrintErr", "alert('Unable to print the submittal list.');", True)
        End Try
    End Sub
End Class 'SubmittalsList
