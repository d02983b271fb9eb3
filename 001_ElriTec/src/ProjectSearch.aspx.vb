' Runs a project search from this page's filter controls and hands the result either to the
' project list page or back to a report center. Page_Load checks the session, restores saved
' control values on first load and flags report-center requests. The three buttons all call
' fp_SearchProject with NEW, REDUCE or EXTEND. That method combines the new result with the
' previous one kept in Session under "PreviousSearchQueryProject" and
' "dtPreviousSearchTableProject", then publishes it through Search.SearchedDataTable.
' Page_PreRender tags the filter controls with the table each one filters and marks two fields for
' exact matching.
Imports System.Data
Imports BelsaDex.BQTimeLock2014Net
Imports ElriTec.mdlGlobalDeclarations
Imports System.Linq
Imports System.Web.UI


Public Class ProjectSearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page instances are per request, so this starts False on every request until Page_Load sets
    ''' it; fp_SearchProject reads it to choose between report output and a transfer.
    ''' </summary>
    Private bRequestFromReport As Boolean
    ' ==================||=======================================||=================== 
    ' ==================||             P A G E   L O A D              ||
    ' ==================||_______________________________________||=================== 
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the stored ID does not match the current session, the timeout message is written
        ' and Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)
        Try
            ' Saved filter values are restored only on the first load, because view state keeps
            ' them across postbacks.
            If Not IsPostBack Then
                Search.gf_InitilizeControlsValues(Me, "ProjectSearchFindControl")
            End If
            ' The flag is read through the Search type rather than an instance, and it stays set
            ' until a report search clears it in fp_SearchProject.
            If Search.gb_RequestFromReportCenter = True Then
                bRequestFromReport = True

                ' Dynamic controls are lost between requests, so the "requestFrom" marker is added
                ' to pnlmain again on every load while the flag is set.
                Dim requestFromHiddenField As New WebControls.HiddenField
                requestFromHiddenField.ID = "requestFrom"
                requestFromHiddenField.Value = "report"

                Me.pnlmain.Controls.Add(requestFromHiddenField)

            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub



    ' ==================||===================================================||=================== 
    ' ==================||        C O N T R O L    P R O C E D U R E         ||
    ' ==================||___________________________________________________||=================== 
    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnsearch.Click, _
                                                                                              btnreduce.Click, _
                                                                                              btnextend.Click

        ' DirectCast throws if the sender is not a Button; all three wired handlers are Buttons.
        Dim clickedButton As WebControls.Button = DirectCast(sender, WebControls.Button)

        ' ClientID carries any naming-container prefix, so a match needs the ClientID to equal the
        ' bare ID; any other value falls through and does nothing.
        Select Case clickedButton.ClientID.ToUpper

            Case "BTNSEARCH"
                fp_SearchProject("NEW")
            Case "BTNREDUCE"
                fp_SearchProject("REDUCE")
            Case "BTNEXTEND"
                fp_SearchProject("EXTEND")
        End Select

    End Sub

    ' ==================||===================================================||=================== 
    ' ==================||       S E A R C H   F O R   P R O J E C T          ||
    ' ==================||___________________________________________________||=================== 

    Private Sub fp_SearchProject(ByVal pSearchType As String)
        Dim dt As DataTable
        Dim objSearch As Search

        Dim sSearchQuery As String
        Dim pathProjectList As String

        Try
            pathProjectList = "../Project/ProjectList.aspx?requestFromSearch=true&Page=Project&SelectTab=true"

            If Search.gb_RequestFromReportCenter = True Then
                pathProjectList = Search.ReportCenterURL
            End If

            objSearch = New Search
            objSearch.ListOfRelation.Add("Project")
            objSearch.ListOfRelation.Add("Contact")
            objSearch.ListOfRelation.Add("User_table")

            ' After the search call, the value held here is what gets saved as the previous query.
            sSearchQuery = String.Empty
            dt = Nothing

            ' With no saved query, EXTEND and REDUCE run as NEW. Under this late-bound comparison
            ' an empty string also equals Nothing.
            If Session("PreviousSearchQueryProject") = Nothing Then
                pSearchType = "NEW"
            End If

            If pSearchType = "EXTEND" Then

                Dim dtPrevious As DataTable = Nothing

                ' The cached table is used when present; otherwise the previous result is rebuilt
                ' from the saved query text.
                If Session("dtPreviousSearchTableProject") Is Nothing Then
                    dtPrevious = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryProject").ToString)
                Else
                    dtPrevious = DirectCast(Session("dtPreviousSearchTableProject"), DataTable)
                End If

                dt = objSearch.SearchResultSet(Me, ProjectList.sSQLALL, "Project", ProjectList.sJOINSTR, "", sSearchQuery, "EXTEND", "")

                If dt IsNot Nothing Then
                    Session("PreviousSearchQueryProject") = sSearchQuery
                    ' Merge adds the previous rows to the new ones, and ToTable(True) then keeps
                    ' distinct rows over all columns. For example, previous A,B plus new B,C gives
                    ' A,B,C.
                    dt.Merge(dtPrevious)
                    Session("dtPreviousSearchTableProject") = dt.DefaultView.ToTable(True)
                    Search.SearchedDataTable = DirectCast(Session("dtPreviousSearchTableProject"), DataTable)
                Else
                    ' If the search returns Nothing, the previous result is shown and the saved
                    ' query and cache are left as they were.
                    Search.SearchedDataTable = dtPrevious
                End If

            ElseIf pSearchType = "REDUCE" Then

                Dim dtPrevious As DataTable = Nothing

                If Session("dtPreviousSearchTableProject") Is Nothing Then
                    dtPrevious = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryProject").ToString)
                Else
                    dtPrevious = DirectCast(Session("dtPreviousSearchTableProject"), DataTable)
                End If

                dt = objSearch.SearchResultSet(Me, ProjectList.sSQLALL, "Project", ProjectList.sJOINSTR, "", sSearchQuery, "", "")

                If dt IsNot Nothing Then
                    Session("PreviousSearchQueryProject") = sSearchQuery

                    ' Every previous row that also matches the new search is removed, comparing
                    ' all column values. For example, previous A,B,C minus new B gives A,C.
                    Dim drows = dtPrevious.AsEnumerable.Except(dt.AsEnumerable, DataRowComparer.Default)
                    Dim dt1 As DataTable = Nothing
                    If drows IsNot Nothing Then
                        ' CopyToDataTable throws on an empty sequence, which is why an empty
                        ' result uses Clone instead to keep the columns.
                        If drows.Count > 0 Then dt1 = drows.CopyToDataTable() Else dt1 = dtPrevious.Clone()
                    End If
                    ' When nothing remains, the cache is an empty table with the same columns.
                    Session("dtPreviousSearchTableProject") = dt1
                    If dt1 IsNot Nothing Then
                        Search.SearchedDataTable = dt1
                    Else
                        Search.SearchedDataTable = dtPrevious
                    End If

                End If

            ElseIf pSearchType = "NEW" Then
                ' Clearing the cached table at the end makes the next EXTEND or REDUCE rebuild its
                ' previous result from this new query.
                Session("PreviousSearchQueryProject") = Nothing

                dt = objSearch.SearchResultSet(Me, ProjectList.sSQLALL, "Project", ProjectList.sJOINSTR, "", sSearchQuery, "", "")

                Session("PreviousSearchQueryProject") = sSearchQuery
                Session("dtPreviousSearchTableProject") = Nothing
                Search.SearchedDataTable = dt
            End If
            ' This is the same key Page_Load passes to gf_InitilizeControlsValues, so the filters
            ' reappear on the next first load.
            Session("ProjectSearchFindControl") = objSearch.PageControlsWithValues

            If bRequestFromReport = True Then
                ' The count stays 0 when no table was produced.
                Dim recordAvail As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    recordAvail = Search.SearchedDataTable.Rows.Count
                End If
                ' The table is written into index 1, so the report-center ArrayList must hold at
                ' least two items.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ' The startup script hands the row count to client-side fp_SetRecordCount.
                ClientScript.RegisterStartupScript(Me.Page.GetType(), "close", "<script>fp_SetRecordCount(" & recordAvail & ");</script>")
                ' Resetting the flag sends later searches to the project list unless a report
                ' request sets it again.
                Search.gb_RequestFromReportCenter = False
            Else
                If Request.QueryString("AssignProject") = "y" Then
                    ' Each assignment parameter is URL-encoded and passed through, and _id is sent
                    ' both as _id and as assignId. Server.Transfer runs the target page in this
                    ' same request without changing the browser URL.
                    Server.Transfer(pathProjectList & "&LogPage=" & Server.UrlEncode(Request.QueryString("LogPage")) & "&_id=" & Server.UrlEncode(Request.QueryString("_id")) & "&assignId=" & Server.UrlEncode(Request.QueryString("_id")) & "&Pid=" & Server.UrlEncode(Request.QueryString("Pid")) & "&AssignProject=y&caller=" & Server.UrlEncode(Request.QueryString("caller")) & "&LogID=" & Server.UrlEncode(Request.QueryString("LogID")) & "&PName=" & Server.UrlEncode(Request.QueryString("PName")) & "")

                Else
                    Server.Transfer(pathProjectList)

                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub


    ' ==================||===================================================||=================== 
    ' ==================||    P A G E   P R E   R E N D E R   E V E N T    ||
    ' ==================||___________________________________________________||=================== 
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim sTableName As String

        sTableName = "project_address"

        ' Each control gets a "tablename" attribute naming the table its filter value belongs to.
        txtproject_address1_ft.Attributes.Add("tablename", sTableName)
        txtproject_address2_ft.Attributes.Add("tablename", sTableName)
        txtproject_city_ft.Attributes.Add("tablename", sTableName)
        txtproject_zip_ft.Attributes.Add("tablename", sTableName)
        txtproject_state_ft.Attributes.Add("tablename", sTableName)
        txtproject_country_ft.Attributes.Add("tablename", sTableName)

        sTableName = "value_lists_values"

        sTableName = "project_job_code"
        txtjob_code_name_ft.Attributes.Add("tablename", sTableName)

        sTableName = "project_Phase"
        txtphase_name_ft.Attributes.Add("tablename", sTableName)

        sTableName = "project_bill"

        txtinterest_terms_ft.Attributes.Add("tablename", sTableName)
        txtinvoice_method_ft.Attributes.Add("tablename", sTableName)
        txtpayment_terms_ft.Attributes.Add("tablename", sTableName)

        sTableName = "project_misc"
        txtmisc_ft.Attributes.Add("tablename", sTableName)
        txtconstruction_cost_ft.Attributes.Add("tablename", sTableName)

        ' The two date-range controls are tagged with project_misc along with the misc and
        ' construction cost fields.
        drscompletion_date_ft.Attributes.Add("tablename", sTableName)
        drsstart_date_ft.Attributes.Add("tablename", sTableName)

        sTableName = "project_member"
        txtmember_role_ft.Attributes.Add("tablename", sTableName)
        txtbill_rate_ft.Attributes.Add("tablename", sTableName)
        chkflag_approve_slips_ft.Attributes.Add("tablename", sTableName)
        chkflag_active_ft.Attributes.Add("tablename", sTableName)
        txtproject_team_id_ft.Attributes.Add("tablename", sTableName)
        txtmember_role_ft.Attributes.Add("tablename", sTableName)


        sTableName = "project_contact"

        chkis_default_ft.Attributes.Add("tablename", sTableName)
        txtcontact_id_ft.Attributes.Add("tablename", sTableName)
        txtcontact_role_ft.Attributes.Add("tablename", sTableName)

        sTableName = "project_function_codes"
        txtprojectfunctioncode_fm.Attributes.Add("tablename", sTableName)
        txtprojectfunctiondesc_fm.Attributes.Add("tablename", sTableName)

        sTableName = "project_profile_codes"
        txtprojectprofilecode_fm.Attributes.Add("tablename", sTableName)
        txtprojectprofiledesc_fm.Attributes.Add("tablename", sTableName)

        ' "exect" is kept exactly as written, because that attribute value is what gets rendered
        ' for status and project number.
        txtstatus.Attributes.Add("MatchType", "exect")
        txtproject_number.Attributes.Add("MatchType", "exect")
    End Sub


End Class
