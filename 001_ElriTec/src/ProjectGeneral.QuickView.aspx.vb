' Builds and binds the quick-view figures for one project: per-phase totals from time on job codes
' with Flag_Cap=1, and per-job-code totals for job codes with Flag_Cap=0, plus the project header,
' the code grids and some lookup tables. Each grid binder runs two queries. One gives one
' aggregate row per item and is kept in a page-level table (dtBasic or dtAddl). The other pairs
' items with their ancestors, and its leaf rows are summed into the parent rows before
' ff_GridSource copies out the top-level rows for binding. Every query is scoped by Session("pid")
' and runs on the SqlConnection in Session("cnGlobal"), so both must be set first.
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class ProjectGeneral
    Inherits System.Web.UI.Page


    '04032008

    'Quickview

    Private Function lf_SqlText(ByVal value As Object) As String
        ' Doubles each single quote so the value can sit inside a T-SQL quoted literal, turning
        ' it's into it''s; Convert.ToString makes Nothing an empty string.
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Order matters: dt2 is loaded first, then dtBasic is loaded and the totals labels filled,
    ''' then parent rows in dtBasic are overwritten from dt2, and only then are the top-level rows
    ''' bound.
    ''' </summary>
    Private Sub fp_BindBasicQVGrid()

        Dim sbSQL As String
        Dim dt2 As DataTable
        '04/29/2008
        sbSQL = "WITH FindParent ([project_phase_id], [parent_id], pid) AS "
        sbSQL += "( SELECT a.[project_phase_id], a.[parent_id], a.[project_phase_id] as pid "
        sbSQL += "FROM project_phase a LEFT JOIN project_phase b" & vbTab & "ON a.project_phase_id=b.parent_id "
        sbSQL += "UNION ALL "
        sbSQL += "SELECT c.[project_phase_id], c.[parent_id], pid "
        sbSQL += "FROM project_phase AS c INNER JOIN FindParent AS d ON c.[project_phase_id] = d.[parent_id] ) "
        sbSQL += "SELECT * "
        ' Per phase, TotalHours comes from aHours (slip type 1 only), while OverBudgetedHours
        ' below uses [Hours] (every slip type); with 120 hours against a budget of 100 it gives
        ' 20, with 80 hours it gives 0, and with no budget it gives 0.
        sbSQL += "FROM FindParent INNER JOIN ( SELECT P.Project_ID, P.Project_phase_id, MAX(Phase_Name) AS phase_name,Round(ISNULL(MAX([aHours]),0),0) AS TotalHours, "
        sbSQL += "MAX(CONVERT(VARCHAR(36), P.parent_id)) As parent_id, MAX(ISNULL(P.node_has_children, 0)) As node_has_children, Round(ISNULL(MAX(P.budget_hours),0),0) AS BudgetedHours, "
        sbSQL += "Round(CASE WHEN ISNULL(MAX(P.budget_hours),0)=0 THEN 0 ELSE  "
        sbSQL += "CASE  WHEN ISnull(MAX([Hours]),0) -ISNULL(MAX(P.budget_hours),0)  <0 THEN 0 ELSE ISnull(MAX([Hours]),0) -ISNULL(MAX(P.budget_hours),0)  END END,0) AS OverBudgetedHours, "
        ' Remaining is the hourly fee budget when Flag_hourly_fee is 1, otherwise the fixed fee
        ' budget, minus billed: a fixed budget of 5000 with 3200 billed gives 1800, 6000 billed
        ' gives -1000, and a zero or null budget gives 0.
        sbSQL += "MAX(CostAmt) AS clc_qv_cost,ISNULL(SUM(I.Amount),0) AS clc_qv_billed, CASE WHEN MAX(P.Flag_hourly_fee)=1 THEN  "
        sbSQL += "CASE WHEN ISNULL(MAX(budget_fees_hourly),0)=0 THEN 0 ELSE  ISNULL(MAX(budget_fees_hourly),0)-ISNULL(SUM(I.Amount),0) END ELSE "
        sbSQL += "CASE WHEN  ISNULL(MAX(budget_fees_fixed),0)=0 THEN 0 ELSE ISNULL(MAX(budget_fees_fixed),0)-ISNULL(SUM(I.Amount),0) END END  " & _
                "AS clc_qv_remaining FROM Project_Phase P "
        'Modified to cost approach 08-27-09
        sbSQL += "LEFT JOIN  (SELECT phase_id, SUm(cost_rate* hours) as CostAmt,Sum(TE.hours) as hours, SUM(CASE WHEN slip_type_id = 1 THEN hours ELSE 0 END) as aHours " & _
                     "FROM (SELECT  hours,job_code_id,phase_id,completion_image,cost_rate,slip_type_id   " & _
                        "FROM Time_Expense WHERE Project_ID = '" & lf_SqlText(Session("pid")) & "') TE INNER JOIN "
        ' Only time on Flag_Cap=1 job codes counts, and UPPER makes the INCOMPLETE test
        ' case-insensitive; a null completion_image makes the NOT LIKE test unknown, so that row
        ' is left out too.
        sbSQL += "Project_Job_Code PJ ON PJ.Project_Job_Code_id= TE.Job_code_id WHERE PJ.Flag_Cap=1  AND UPPER(completion_image) NOT LIKE '%INCOMPLETE%' Group By phase_id ) TE ON TE.Phase_id=P.Project_Phase_ID "
        ' Only line items on invoices whose flag_draft is 0 or null are billed; time is already
        ' grouped to one row per phase, so joining line items does not repeat the time sums.
        sbSQL += "LEFT JOIN (Invoice_lineitems I INNER JOIN invoice Inv On I.invoice_id=Inv.invoice_id AND Isnull(Inv.flag_draft,0) =0) " & _
               "ON I.Project_Phase_id=P.Project_Phase_ID WHERE  P.project_id = '" & lf_SqlText(Session("pid")) & "' "
        ' Each ancestor pairing gets the aggregates of the phase in pid, and pairings whose
        ' parent_id is null are dropped.
        sbSQL += "GROUP BY P.Project_ID,P.Project_phase_id) E ON FindParent.pid= E.Project_phase_id  " & _
                "Where FindParent.Parent_id is not null"

        Dim iRow As Integer
        ' dt2 is used only as the source of the child sums in the loop below.
        dt2 = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sbSQL)

        ' The per-phase query behind the grid; here the hours column is the slip type 1 sum, so
        ' TotalHours and OverBudgetedHours both count only slip type 1 time.
        sbSQL = "SELECT P.Project_ID, P.Project_phase_id, MAX(Phase_Name) AS phase_name,Round(ISNULL(MAX([Hours]),0),0) AS TotalHours, "
        sbSQL += "MAX(CONVERT(VARCHAR(36), P.parent_id)) As parent_id, MAX(ISNULL(P.node_has_children, 0)) As node_has_children, "
        sbSQL += "Round(ISNULL(MAX(P.budget_hours),0),0) AS BudgetedHours, Round(CASE WHEN ISNULL(MAX(P.budget_hours),0)=0 THEN 0 ELSE  " & _
                "CASE  WHEN ISnull(MAX([Hours]),0) -ISNULL(MAX(P.budget_hours),0)  <0 THEN 0 ELSE ISnull(MAX([Hours]),0) -ISNULL(MAX(P.budget_hours),0)  END END,0) AS OverBudgetedHours, "

        sbSQL += "MAX(CostAmt) AS clc_qv_cost,ISNULL(SUM(I.Amount),0) AS clc_qv_billed, "
        sbSQL += "CASE WHEN MAX(P.Flag_hourly_fee)=1 THEN  CASE WHEN ISNULL(MAX(budget_fees_hourly),0)=0 THEN 0 ELSE  " & _
                "ISNULL(MAX(budget_fees_hourly),0)-ISNULL(SUM(I.Amount),0) END ELSE CASE WHEN  " & _
                "ISNULL(MAX(budget_fees_fixed),0)=0 THEN 0 ELSE ISNULL(MAX(budget_fees_fixed),0)-ISNULL(SUM(I.Amount),0) END END  AS clc_qv_remaining "
        'Modified to cost approach 08-27-09
        sbSQL += "FROM Project_Phase P LEFT JOIN  (SELECT phase_id, SUM(cost_rate* hours) as CostAmt,Sum(CASE WHEN slip_type_id = 1 THEN [hours] ELSE 0 END) as hours" & _
               " FROM (SELECT phase_id,hours,cost_rate,Job_code_id,completion_image,slip_type_id  FROM Time_Expense  WHERE project_id ='" & lf_SqlText(Session("pid")) & "') TE "
        sbSQL += "INNER JOIN Project_Job_Code PJ ON PJ.Project_Job_Code_id= TE.Job_code_id WHERE PJ.Flag_Cap=1  AND UPPER(completion_image) NOT LIKE '%INCOMPLETE%' Group By phase_id ) TE "
        sbSQL += "ON TE.Phase_id=P.Project_Phase_ID LEFT JOIN (Invoice_lineitems I INNER JOIN invoice Inv On I.invoice_id=Inv.invoice_id AND Isnull(Inv.flag_draft,0) =0) ON I.Project_Phase_id=P.Project_Phase_ID "
        sbSQL += "WHERE P.project_id = '" & lf_SqlText(Session("pid")) & "' GROUP BY P.Project_ID,P.Project_phase_id"
        ' Sorting by sort_order sets the order in which the top-level rows reach the grid.
        sbSQL += " ORDER BY MAX(P.sort_order)"
        dtBasic = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sbSQL)
        ' The labels sum only rows with node_has_children=0, so filling them before the parent
        ' rows are overwritten does not change their values.
        Call lf_fillBasicServices(dtBasic, True)
        ' Update the cost by adding up the values in the child nodes.

        Dim arrViewFilter() As DataRow
        ' Only parent phases are recomputed; leaf rows keep the values from the query.
        arrViewFilter = dtBasic.Select("node_has_children=1")
        For iRow = 0 To arrViewFilter.Length - 1
            ' When no row matches, Compute returns DBNull, which concatenated with "" becomes an
            ' empty string that Val turns into 0, so a parent with no matching leaves shows 0.
            arrViewFilter(iRow)("clc_qv_cost") = Val(dt2.Compute("SUM(clc_qv_cost)", "parent_id='" & arrViewFilter(iRow)("project_phase_id").ToString & "' AND node_has_children=0") & "")
            arrViewFilter(iRow)("clc_qv_billed") = Val(dt2.Compute("SUM(clc_qv_billed)", "parent_id='" & arrViewFilter(iRow)("project_phase_id").ToString & "' AND node_has_children=0") & "")
            arrViewFilter(iRow)("clc_qv_remaining") = Val(dt2.Compute("SUM(clc_qv_remaining)", "parent_id='" & arrViewFilter(iRow)("project_phase_id").ToString & "' AND node_has_children=0") & "")
            arrViewFilter(iRow)("TotalHours") = Val(dt2.Compute("SUM(TotalHours)", "parent_id='" & arrViewFilter(iRow)("project_phase_id").ToString & "'  AND node_has_children=0") & "")
            arrViewFilter(iRow)("BudgetedHours") = Val(dt2.Compute("SUM(BudgetedHours)", "parent_id='" & arrViewFilter(iRow)("project_phase_id").ToString & "'  AND node_has_children=0") & "")
            ' OverBudgetedHours is replaced only when the summed hours exceed the summed budget,
            ' so 150 against 120 stores 30, while 90 against 120 keeps the value the query gave
            ' the parent's own row.
            If arrViewFilter(iRow)("TotalHours") - arrViewFilter(iRow)("BudgetedHours") > 0 Then
                arrViewFilter(iRow)("OverBudgetedHours") = arrViewFilter(iRow)("TotalHours") - arrViewFilter(iRow)("BudgetedHours")
            End If
        Next
        ' Only rows with no parent are bound, so each grid row shows a top-level item with its
        ' rolled-up figures.
        gridBasicServices.DataSource = ff_GridSource(True, "parent_id IS NULL")
        gridBasicServices.DataBind()

    End Sub

    ''' <summary>
    ''' Sets three totals labels from the leaf rows of the given table; True fills the lblB labels
    ''' and False writes the same cost, billed and remaining sums into the lblATot labels.
    ''' </summary>
    Public Sub lf_fillBasicServices(ByVal _tbl As DataTable, ByVal serviceType As Boolean)
        If serviceType = True Then
            lblBCostToDate.Text = lf_convertoDecimal(_tbl.Compute("SUM(clc_qv_cost)", "node_has_children=0"))
            lblBBilledToDate.Text = lf_convertoDecimal(_tbl.Compute("SUM(clc_qv_billed)", "node_has_children=0"))
            lblBTotalBilled.Text = lf_convertoDecimal(_tbl.Compute("SUM(clc_qv_remaining)", "node_has_children=0"))
        Else
            lblATotTotalHours.Text = lf_convertoDecimal(_tbl.Compute("SUM(clc_qv_cost)", "node_has_children=0"))
            lblATotBudHours.Text = lf_convertoDecimal(_tbl.Compute("SUM(clc_qv_billed)", "node_has_children=0"))
            lblATotOverBudHours.Text = lf_convertoDecimal(_tbl.Compute("SUM(clc_qv_remaining)", "node_has_children=0"))
        End If
    End Sub
    ''' <summary>
    ''' A SUM over zero rows gives DBNull, whose ToString is empty, so the result is 0 rather than a
    ''' conversion error.
    ''' </summary>
    Private Function lf_convertoDecimal(fld As Object) As Decimal
        If String.IsNullOrEmpty(fld.ToString) Then
            Return 0.0
        Else
            Return Convert.ToDecimal(fld)
        End If
    End Function
    ''' <summary>
    ''' Works like fp_BindBasicQVGrid but over job codes with Flag_Cap=0, with dt as the
    ''' ancestor-pairing table and dtAddl as the per-item table behind the grid.
    ''' </summary>
    Private Sub fp_BindAddlQVGrid()

        '04/29/2008

        Dim vlstrSQL As String
        Dim arrViewFilter() As DataRow
        Dim dt As DataTable
        Dim iRow As Integer
        ' The same ancestor pairing as in the phase query, applied to project_job_code, with pid
        ' carrying the starting job code.
        vlstrSQL = "WITH FindParent ([project_Job_Code_id], [parent_id], pid) AS "
        vlstrSQL += " ( SELECT a.[project_Job_Code_id], a.[parent_id], a.[project_Job_Code_id] as pid"
        vlstrSQL += " FROM project_job_code a LEFT JOIN project_job_code b" & vbTab & "ON a.[project_Job_Code_id]=b.parent_id"
        vlstrSQL += " UNION ALL"
        vlstrSQL += "  SELECT c.[project_Job_Code_id], c.[parent_id], pid"
        vlstrSQL += " FROM project_job_code AS c INNER JOIN FindParent AS d ON c.[project_Job_Code_id] = d.[parent_id] )"
        vlstrSQL += " SELECT *"
        vlstrSQL += " FROM FindParent   INNER JOIN (SELECT P.Project_ID,P.Project_Job_Code_ID,MAX(Job_code_Name) AS Job_Code,ROUND(ISNULL(SUM([Hours]),0),0) AS TotalHours,"
        vlstrSQL += "  MAX(CONVERT(VARCHAR(36), P.parent_id)) As parent_id,MAX(ISNULL(P.node_has_children, 0)) As node_has_children, ROUND(ISNULL(MAX(P.budget_hours),0),0) AS BudgetedHours, "
        ' Unlike the phase query, over-budget hours are 0 when no hours were logged, not when
        ' there is no budget: 50 hours with no budget gives 50, and 0 hours against a budget of 40
        ' gives 0.
        vlstrSQL += " ROUND(CASE WHEN ISnull(SUM([Hours]),0)=0 THEN 0 ELSE "
        vlstrSQL += " CASE WHEN ISnull(SUM([Hours]),0) -ISNULL(MAX(P.budget_hours),0) <0 THEN 0 ELSE ISnull(SUM([Hours]),0) -ISNULL(MAX(P.budget_hours),0)  END END,0) AS OverBudgetedHours, "

        ' Invoice amounts are summed per job code before the join, so MAX picks that single sum
        ' and is not multiplied by the time rows; these line items are not checked against invoice
        ' draft status.
        vlstrSQL += " SUM([Hours]*Cost_Rate) AS clc_qv_cost,ISNULL(MAX(I.Amount),0) AS clc_qv_billed, "
        vlstrSQL += " CASE WHEN ISNULL(MAX(budget_fees),0)=0 THEN 0 Else ISNULL(MAX(budget_fees),0)-ISNULL(MAX(I.Amount),0) END AS clc_qv_remaining "
        ' This time join has no slip type condition, so hours and cost in dt cover every slip
        ' type.
        vlstrSQL += "  FROM Project_Job_Code P LEFT JOIN  Time_Expense TE ON TE.Job_Code_ID = P.Project_Job_Code_ID LEFT JOIN (Select Project_JobCode_ID,SUM(Amount) as Amount "
        vlstrSQL += " FROM Invoice_lineitems  Group By Project_jobcode_id) I  ON I.Project_JobCode_ID=P.Project_Job_Code_ID  WHERE P.Flag_Cap = 0 AND "
        vlstrSQL += "  P.project_id = '" & lf_SqlText(Session("pid")) & "' GROUP BY P.Project_ID, P.Project_Job_Code_ID) Q"
        vlstrSQL += "  ON Q.project_job_code_id=FindParent.pid  WHERE FindParent.parent_id is not null"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), vlstrSQL)

        ' The per-job-code rows for the grid; no ORDER BY is given, so row order is whatever the
        ' server returns.
        vlstrSQL = "SELECT P.Project_ID,P.Project_Job_Code_ID,MAX(Job_code_Name) AS Job_Code,ROUND(ISNULL(SUM([Hours]),0),0) AS TotalHours, MAX(CONVERT(VARCHAR(36), P.parent_id)) As parent_id,"
        vlstrSQL += "MAX(ISNULL(P.node_has_children, 0)) As node_has_children, ROUND(ISNULL(MAX(P.budget_hours),0),0) AS BudgetedHours, ROUND(CASE WHEN ISnull(SUM([Hours]),0)=0 THEN 0 ELSE" & _
              " CASE WHEN ISnull(SUM([Hours]),0) -ISNULL(MAX(P.budget_hours),0) <0 THEN 0 ELSE ISnull(SUM([Hours]),0) -ISNULL(MAX(P.budget_hours),0)  END END,0) AS OverBudgetedHours, "

        vlstrSQL += "SUM([Hours]*Cost_Rate) AS clc_qv_cost,ISNULL(MAX(I.Amount),0) AS clc_qv_billed, CASE WHEN ISNULL(MAX(budget_fees),0)=0 THEN 0 Else ISNULL(MAX(budget_fees),0)-ISNULL(MAX(I.Amount),0) END AS clc_qv_remaining  "
        vlstrSQL += "FROM Project_Job_Code P LEFT JOIN  Time_Expense TE ON TE.Job_Code_ID = P.Project_Job_Code_ID AND TE.Slip_type_ID=1 LEFT JOIN "

        vlstrSQL += "(Select Project_JobCode_ID,SUM(Amount) as Amount FROM Invoice_lineitems  Group By Project_jobcode_id) I "
        vlstrSQL += " ON I.Project_JobCode_ID=P.Project_Job_Code_ID "
        ' The slip type test sits in the join condition, so job codes with no slip type 1 time
        ' still keep their row after the LEFT JOIN.
        vlstrSQL += " WHERE P.Flag_Cap = 0 AND P.project_id = '" & lf_SqlText(Session("pid")) & "' GROUP BY P.Project_ID, P.Project_Job_Code_ID "

        dtAddl = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), vlstrSQL)
        ' The False branch fills the lblATot labels from leaf rows before any parent row is
        ' overwritten.
        Call lf_fillBasicServices(dtAddl, False)

        ' Update the cost by adding up the values in the child nodes.
        arrViewFilter = dtAddl.Select("node_has_children=1") 'filter based on new column
        For iRow = 0 To arrViewFilter.Length - 1
            arrViewFilter(iRow)("clc_qv_cost") = Val(dt.Compute("SUM(clc_qv_cost)", "parent_id='" & arrViewFilter(iRow)("project_job_code_id").ToString & "' AND node_has_children=0") & "")
            arrViewFilter(iRow)("clc_qv_billed") = Val(dt.Compute("SUM(clc_qv_billed)", "parent_id='" & arrViewFilter(iRow)("project_job_code_id").ToString & "' AND node_has_children=0") & "")
            arrViewFilter(iRow)("clc_qv_remaining") = Val(dt.Compute("SUM(clc_qv_remaining)", "parent_id='" & arrViewFilter(iRow)("project_job_code_id").ToString & "' AND node_has_children=0") & "")
            arrViewFilter(iRow)("TotalHours") = Val(dt.Compute("SUM(TotalHours)", "parent_id='" & arrViewFilter(iRow)("project_job_code_id").ToString & "' AND node_has_children=0") & "")
            arrViewFilter(iRow)("BudgetedHours") = Val(dt.Compute("SUM(BudgetedHours)", "parent_id='" & arrViewFilter(iRow)("project_job_code_id").ToString & "' AND node_has_children=0") & "")
            ' Unlike the phase grid, over-budget hours are summed from the leaves: children over
            ' by 5 and 0 give the parent 5, even when its summed hours stay under its summed
            ' budget.
            arrViewFilter(iRow)("OverBudgetedHours") = Val(dt.Compute("SUM(OverBudgetedHours)", "parent_id='" & arrViewFilter(iRow)("project_job_code_id").ToString & "' AND node_has_children=0") & "")
        Next

        ' Binds only the top-level job codes, using the rolled-up values written into dtAddl
        ' above.
        gridAdditionalServices.DataSource = ff_GridSource(False, "parent_id IS NULL")
        gridAdditionalServices.DataBind()
    End Sub


    ''' <summary>
    ''' Copies the rows of dtBasic or dtAddl that match pFilter into a new table with the same
    ''' columns; Clone copies only the schema, and ImportRow adds each matching row.
    ''' </summary>
    Private Function ff_GridSource(ByVal pIsBasic As Boolean, ByVal pFilter As String) As DataTable

        Dim tblView As New DataTable
        Dim arrFilter() As DataRow
        Dim row As DataRow

        If pIsBasic = True Then
            tblView = dtBasic.Clone
            arrFilter = dtBasic.Select(pFilter)
        Else
            tblView = dtAddl.Clone
            arrFilter = dtAddl.Select(pFilter)
        End If

        For Each row In arrFilter
            tblView.ImportRow(row)
        Next

        Return tblView

    End Function

    Private Sub _showHidePanels()
        ' A posted panel name is stored in the session; when none is posted, the stored name is
        ' restored, so the choice survives later requests.
        If hdnPanelToShow.Value <> String.Empty Then
            Session("_currwindowGeneral") = hdnPanelToShow.Value
        End If

        If Not Session("_currwindowGeneral") Is Nothing Then
            hdnPanelToShow.Value = Session("_currwindowGeneral")
        End If

        ' Any name not listed, including an empty one, shows the Info caption.
        Select Case hdnPanelToShow.Value
            Case "pnlInfo"
                lblcurrentform.InnerHtml = "Info"
            Case "pnlMisc"
                lblcurrentform.InnerHtml = "Misc"
            Case "pnlData"
                lblcurrentform.InnerHtml = "Data"
            Case "pnlCharts"
                lblcurrentform.InnerHtml = "Charts"
            Case "pnlSF330"
                lblcurrentform.InnerHtml = "SF330"
            Case "pnlQuickview"
                lblcurrentform.InnerHtml = "Performance"
            Case Else
                lblcurrentform.InnerHtml = "Info"
        End Select

    End Sub
    ''' <summary>
    ''' Fills the project number, name and billing client for the header; the LEFT JOIN still
    ''' returns the project when it has no contact.
    ''' </summary>
    Private Sub fp_FillQuickViewData()
        Dim strSQL As String
        strSQL = "SELECT p.project_number,p.project_name,c.contact_id,c.contact_name FROM project p "
        strSQL = strSQL & "LEFT JOIN contact c ON p.contact_id=c.contact_id "
        strSQL = strSQL & "WHERE p.project_id='" & Session("pid").ToString.Replace("'", "''") & "';"
        Dim rstGeneral As New DataTable
        rstGeneral = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        If rstGeneral.Rows.Count > 0 Then
            txtProjNo.Text = rstGeneral.Rows(0)("project_number")
            txtProjName.Text = rstGeneral.Rows(0)("project_name")
            ' A project with no contact shows an empty client name instead of failing on DBNull.
            txtBillingClient.Text = If(IsDBNull(rstGeneral.Rows(0)("contact_name")) = False, rstGeneral.Rows(0)("contact_name"), "")
            ' The click changes the parent window's location to the contact edit page and returns
            ' false so the link does no postback of its own; with no contact, ContactId is empty.
            lnkBillingClient.Attributes.Add("onclick", "javascript: parent.window.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & rstGeneral.Rows(0)("contact_id").ToString & "'; return false;")
        End If
    End Sub

    ''' <summary>
    ''' Caches four value lists in the session as one-column tables named ID; any exception is
    ''' swallowed and leaves the session entries as they were.
    ''' </summary>
    Protected Sub fillAjaxSessions()

        Try
            ' Each entry is the code and description followed by ' |. ' and the vl_values_id;
            ' lists 5 and 6 below use the description alone.
            Session("Project_Function_Code") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), "Select [code]+': '+[description] + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) AS ID FROM [value_lists_values] WHERE vl_id=15;")
            Session("Project_Profile_Code") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), "Select [code]+': '+[description] + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) AS ID FROM [value_lists_values] WHERE vl_id=16;")
            Session("Project_Contacts") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), "Select [description] + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) AS ID FROM [value_lists_values] WHERE vl_id=5;")

            Session("Project_Milestones") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), "Select [description] + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) AS ID FROM [value_lists_values] WHERE vl_id=6;")

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Binds the function codes linked to the project, each shown as code: description from value
    ''' list 15; on any error the grid keeps its earlier binding.
    ''' </summary>
    Private Sub fp_bindGridFunctionCode()
        Dim strSQL As String
        Dim strProjectId As String

        Try
            strProjectId = Session("pid").ToString.Replace("'", "''")

            strSQL = "SELECT PFC.project_function_code_id,VLV.code +': '+ VLV.[description]as [description],VLV.vl_values_id FROM value_lists_values VLV INNER JOIN project_function_codes PFC"
            strSQL &= " ON PFC.function_code_id = VLV.vl_values_id WHERE VLV.vl_id='15' AND PFC.function_code_id IS NOT NULL"
            strSQL &= " AND PFC.project_id="
            strSQL &= "'" & strProjectId & "' ;"

            gridFunctionCodes.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            ' The width (400) is in the markup: Mono's DataGrid cannot reload a control style set
            ' from code on post-back.
            gridFunctionCodes.DataBind()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Binds the project's profile codes the same way; unlike function codes, this join places no
    ''' vl_id condition on the value list rows.
    ''' </summary>
    Private Sub fp_bindGridProfileCode()
        Dim strSQL As String
        Dim strProjectId As String

        Try
            strProjectId = Session("pid").ToString.Replace("'", "''")

            strSQL = "SELECT PFC.project_profile_code_id,VLV.code +': '+ VLV.[description]as [description],VLV.vl_values_id FROM value_lists_values VLV INNER JOIN project_profile_code PFC"
            strSQL &= " ON PFC.profile_code_id = VLV.vl_values_id WHERE PFC.profile_code_id IS NOT NULL"
            strSQL &= " AND PFC.project_id="
            strSQL &= "'" & strProjectId & "';"

            gridProfileCodes.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            ' The width (400) is in the markup: Mono's DataGrid cannot reload a control style set
            ' from code on post-back.
            gridProfileCodes.DataBind()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Prepares the contact-role list and the event status choices in ViewState; any exception is
    ''' swallowed, so later readers may find the entries absent.
    ''' </summary>
    Private Sub fp_fillDropDown()
        Dim dt As DataTable
        Dim strSql As String
        Dim rowDefault As DataRow
        Dim strarr() As String
        Try
            dt = New DataTable
            strSql = "SELECT description,vl_values_id FROM value_lists_values WHERE vl_id=5 "
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSql)

            ' A blank first row with Guid.Empty as its id gives the list an empty choice above the
            ' real roles.
            rowDefault = dt.NewRow
            rowDefault.Item(1) = Guid.Empty
            rowDefault.Item(0) = ""
            dt.Rows.InsertAt(rowDefault, 0)

            ' Keeping the table in ViewState lets later requests of this page read it without
            ' querying again.
            Me.ViewState.Add("ContactRoleDataTable", dt)
            ' ReDim with an upper bound of 2 gives three slots: blank, Pending and Achieved at
            ' indexes 0 to 2.
            ReDim strarr(2)

            strarr(0) = " "
            strarr(1) = "Pending"
            strarr(2) = "Achieved"
            Me.ViewState.Add("Event_staus", strarr)

        Catch ex As Exception

        End Try
    End Sub

End Class
