Option Explicit On


Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic


Partial Class SubmittalsSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Load on each request; the search reads it later in the same request.
    ''' </summary>
    Dim bRequestFromReport As Boolean

#Region "Main"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim lobjHidden As HiddenField
        Dim strTableName As String

        '-- StAM Security
        If Session("ID") <> Session.SessionID Then
            ' Response.End stops the page here, so nothing below runs for an expired session.
            Me.MaintainScrollPositionOnPostBack = False
            Call mdlGlobalProcs.gp_DisplaySessionTimeOutMessage() '-- Session Time Out
            Response.Write(gs_SessionExpireMessageRoot) '-- This will close and process parent refresh
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        strTableName = "submittal_contact"
        txtcontact_id_ft.Attributes.Add("tablename", strTableName)
        txtcontact_id_ft.Attributes.Add("tablename", strTableName)
        txtcontact_id_ft.Attributes.Add("HiddenField", "hdncontact_id_ft")

        strTableName = "project"
        txtproject_number_ft.Attributes.Add("tablename", strTableName)
        txtproject_name_ft.Attributes.Add("tablename", strTableName)
        ''submittal_type and status
        strTableName = "value_lists_values"
        ' "V1" is the alias for the status lookup and must match the relation added for it in the
        ' search.
        txtstatus_id_ft.Attributes.Add("tablename", "V1")
        txtsubmittal_type_id_ft.Attributes.Add("tablename", strTableName)


        Try
            '-- Initialize Form LoadUp 
            If Not IsPostBack Then
                '- get the security value for the "Address Book Name" for current user logged in.. and Store in Page Level Session Variable
                If Session("ProjectSec") Is Nothing Then
                    ' Security is fetched once per session and reused until the session value is
                    ' cleared.
                    Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
                End If

                ' Restores the field values stored under this key after the last search.
                Search.gf_InitilizeControlsValues(Me, "SubmittalsSearchFindControl")
            End If

            If Search.gb_RequestFromReportCenter = True Then
                bRequestFromReport = True
                ' Dynamic controls are not kept across postbacks, so the hidden field is added
                ' again on every load.
                lobjHidden = New HiddenField()  '//Create Hidden field
                lobjHidden.ID = "requestFrom"
                lobjHidden.Value = "report"
                '//Add Hidden Field to Page Controls List
                pnlmain.Controls.Add(lobjHidden)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub


    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
    End Sub

#End Region


#Region "Search"

    Protected Sub btnsearch_Click(sender As Object, e As EventArgs) Handles btnsearch.Click, btnextend.Click, btnreduce.Click
        Dim lobjButtonClicked As WebControls.Button
        Dim strButtonClicked As String

        lobjButtonClicked = CType(sender, Button) 'get the latest button clicked
        ' The upper-cased ClientID must equal the literal cases below. If a button is moved into a
        ' naming container, its ClientID gains a prefix and the click does nothing.
        strButtonClicked = lobjButtonClicked.ClientID.ToUpper

        'Incorporated code to do incremental (addititive) search and to reduce the result set from
        'a previous search.  The formerly existing "btnsearch" only processed one search condition, rendering
        'it necessary to clean search fields after performing a search.
        Select Case strButtonClicked
            Case "BTNSEARCH"
                Call fp_SearchSubmittals("NEW") 'Initial search
            Case "BTNREDUCE"
                Call fp_SearchSubmittals("REDUCE") 'Reduce result set and search from previous result
            Case "BTNEXTEND"
                Call fp_SearchSubmittals("EXTEND")

        End Select

    End Sub

    Private Sub fp_SearchSubmittals(ByVal pSearchType As String)

        Dim ldtSearch As DataTable
        Dim lobjSearch As Search
        Dim strWhereClause, strUrlList, strOtherTablesClaus As String

        Try
            strUrlList = "../ListForms/SubmittalsList.aspx?requestFromSearch=true&page=" & Request.QueryString("page")
            If Search.gb_RequestFromReportCenter = True Then
                strUrlList = Search.ReportCenterURL
            End If

            'Modified to avoid multiple search methods invoked for each search field.
            lobjSearch = New Search

            'Build the list of relations between tables in "SubmittalsList.aspx" query and 
            'the search fields in this page.
            '------------------------------------------------------------------
            'Search fields can have join relations with:
            lobjSearch.ListOfRelation.Add("user_table")
            'project
            lobjSearch.ListOfRelation.Add("submittal_project")
            lobjSearch.ListOfRelation.Add("project")
            'submittal_type
            lobjSearch.ListOfRelation.Add("value_lists_values")
            ' Same alias the status textbox uses as its table name.
            lobjSearch.ListOfRelation.Add("V1")
            'submittal_status

            '------------------------------------------------------------------
            strWhereClause = String.Empty
            ldtSearch = Nothing
            strOtherTablesClaus = String.Empty



            'select only submittals created by current user if he doesn't have security for view all
            'use the where claus of the list page
            If Session("ProjectSec")(50) = "0" Then
                ' Position 50 of the project security string set to "0" limits results to
                ' submittals the user created. Single quotes in the user id are doubled to keep it
                ' inside the SQL literal.
                strOtherTablesClaus = " Where Submittal.created_by_id='" & Replace(Session("gs_user_id").ToString, "'", "''") & "'"
            End If

            ' Extend and reduce need a stored query from an earlier search; without one, either
            ' button runs as a new search.
            If Session("PreviousSearchQuerySubmittal") = Nothing Then pSearchType = "NEW"

            If pSearchType = "EXTEND" Then 'Search and extend the result set opportunistically. Do not reduce the result set
                Dim ldtPrevQueryTable As DataTable
                ldtPrevQueryTable = Nothing


                If Session("dtPreviousSearchTableSubmittal") Is Nothing Then
                    ' With no cached table, the previous set is rebuilt by running the stored
                    ' query again.
                    ldtPrevQueryTable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQuerySubmittal").ToString)
                Else
                    ldtPrevQueryTable = Session("dtPreviousSearchTableSubmittal")
                End If

                '6- Call Global Search Method
                ldtSearch = lobjSearch.SearchResultSet(Me, SubmittalsList.gs_SQL, "submittal", SubmittalsList.gs_JoinClaus, strOtherTablesClaus, strWhereClause, "EXTEND", "")
                If ldtSearch IsNot Nothing Then
                    ' The stored query and table change only when the search returned a table;
                    ' otherwise the previous set is shown unchanged.
                    Session("PreviousSearchQuerySubmittal") = strWhereClause
                    '-- Add search results to the previous result set datatable
                    ldtSearch.Merge(ldtPrevQueryTable)
                    '-- Remove the duplicate rows by applying DISTINCT() method                
                    Session("dtPreviousSearchTableSubmittal") = ldtSearch.DefaultView.ToTable(True)
                    Search.SearchedDataTable = Session("dtPreviousSearchTableSubmittal")
                Else
                    Search.SearchedDataTable = ldtPrevQueryTable
                End If
            ElseIf pSearchType = "REDUCE" Then
                Dim ldtPrevQueryTable, ldtTypedTable As DataTable
                Dim enumerable As IEnumerable(Of DataRow)

                ldtPrevQueryTable = Nothing

                ''-- Retrieve last search result set (table != joined table)
                If Session("dtPreviousSearchTableSubmittal") Is Nothing Then
                    ldtPrevQueryTable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQuerySubmittal").ToString)
                Else
                    ldtPrevQueryTable = Session("dtPreviousSearchTableSubmittal")
                End If

                '6- Call Global Search Method (the str. ca'nt be equal to NOTHING)
                ldtSearch = lobjSearch.SearchResultSet(Me, SubmittalsList.gs_SQL, "submittal", SubmittalsList.gs_JoinClaus, strOtherTablesClaus, strWhereClause, "", "")

                If ldtSearch IsNot Nothing Then
                    Session("PreviousSearchQuerySubmittal") = strWhereClause
                    ldtTypedTable = Nothing

                    ' Drops every row of the previous set that also appears in the new results,
                    ' comparing all column values. Example: previous 10 rows, new search matches 3
                    ' of them, leaving 7.
                    enumerable = ldtPrevQueryTable.AsEnumerable().Except(ldtSearch.AsEnumerable(), DataRowComparer.Default)

                    If enumerable IsNot Nothing AndAlso enumerable.Count > 0 Then
                        ldtTypedTable = enumerable.CopyToDataTable
                    Else
                        ldtTypedTable = ldtPrevQueryTable.Clone()
                    End If

                    ' When every previous row matched, this stores an empty table with the same
                    ' columns.
                    Session("dtPreviousSearchTableSubmittal") = ldtTypedTable
                    If ldtTypedTable IsNot Nothing Then
                        Search.SearchedDataTable = ldtTypedTable
                    Else
                        Search.SearchedDataTable = ldtPrevQueryTable
                    End If
                End If 'IF SEARCH RESULT false
            ElseIf pSearchType = "NEW" Then  'A new search. Obliterate the former result set

                Session("PreviousSearchQuerySubmittal") = Nothing

                '6- Call Global Search Method
                ldtSearch = lobjSearch.SearchResultSet(Me, SubmittalsList.gs_SQL, "submittal", SubmittalsList.gs_JoinClaus, strOtherTablesClaus, strWhereClause, "", "")
                Session("PreviousSearchQuerySubmittal") = strWhereClause
                '-- Clear the previous search results
                Session("dtPreviousSearchTableSubmittal") = Nothing
                Search.SearchedDataTable = ldtSearch
            End If

            '-- Store Controls/Values for clearing them before returning to the list page
            Session("SubmittalsSearchFindControl") = lobjSearch.PageControlsWithValues
            Session("SubmittalsSearchFindControlHidden") = lobjSearch.PageControlsWithHiddenFields


            'Pre-2012R2
            If bRequestFromReport = True Then
                Dim recCount As Integer = 0
                If IsNothing(Search.SearchedDataTable) = False Then
                    recCount = Search.SearchedDataTable.Rows.Count
                End If
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ' Reports the row count of the resulting set to the report screen instead of
                ' opening the list.
                ClientScript.RegisterStartupScript(Me.Page.GetType, "close", "<script>fp_SetRecordCount(" & recCount & ");</script>")
                ' Cleared so the next search goes to the list page.
                Search.gb_RequestFromReportCenter = False
            Else
                Server.Transfer(strUrlList)
            End If
        Catch ex As Exception
            Throw
        End Try


    End Sub
#End Region


End Class
