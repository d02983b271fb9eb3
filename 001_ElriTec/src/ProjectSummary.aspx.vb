' Builds a project's budget, actual and invoiced summary as two nested grids, one for project
' phases and one for job codes, with column totals. lf_fillGrids runs one SQL query per grid and
' rolls child values up into their ancestor rows with fp_VerifyColSums or
' fp_VerifyColSumsAdditional. It then stores each table in ViewState and binds only the rows that
' have no parent_id. Each RowDataBound handler binds that row's child grid from the same ViewState
' table through ff_GridSource, so the table must be stored before any DataBind. The total methods
' sum root rows into the Protected fields and label tooltips, phase totals first because the
' job-code totals add them into grand totals.
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Xml.XPath

Partial Public Class ProjectSummary
    Inherits System.Web.UI.Page

    Private _projectId As Guid?
    ''' <summary>
    ''' Filled by lf_fillPhaseTotal from the root rows of the phase table: b_feeExp holds the
    ''' BudHourlyFee sum and b_HoursFee holds the BudFeeExp sum, a pairing the grand totals depend
    ''' on.
    ''' </summary>
    Protected b_Percent As Decimal = Decimal.Zero
    Protected b_Hours As Decimal = Decimal.Zero
    Protected b_feeExp As Decimal = Decimal.Zero
    Protected b_HoursFee As Decimal = Decimal.Zero
    Protected b_budgetRate As Decimal = Decimal.Zero
    ''' <summary>
    ''' a_Percent is the ActFeeExp total divided by b_feeExp + b_HoursFee, and the other a_ fields
    ''' are plain sums of ActRate, BasicHours and ActFeeExp.
    ''' </summary>
    Protected a_Percent As Decimal = Decimal.Zero
    Protected a_actRate As Decimal = Decimal.Zero
    Protected a_Hours As Decimal = Decimal.Zero
    Protected a_feeExp As Decimal = Decimal.Zero
    ''' <summary>
    ''' i_HoursFee holds the InvFeeExp sum, i_feeExp the InvHRFee sum, i_remain the InvRem sum, and
    ''' i_Percent their ratio to the combined budget.
    ''' </summary>
    Protected i_Percent As Decimal = Decimal.Zero
    Protected i_HoursFee As Decimal = Decimal.Zero
    Protected i_feeExp As Decimal = Decimal.Zero
    Protected i_remain As Decimal = Decimal.Zero
    ''' <summary>
    ''' Job-code totals set by lf_filljobTotal from the root rows of the job-code table; like every
    ''' field here they start at zero on each request, because a new page object serves each
    ''' request.
    ''' </summary>
    Protected jb_Hours As Decimal = Decimal.Zero
    Protected jb_feeExp As Decimal = Decimal.Zero
    Protected jb_brate As Decimal = Decimal.Zero
    Protected jb_HoursFee As Decimal = Decimal.Zero
    Protected ja_Percent As Decimal = Decimal.Zero
    Protected ja_Hours As Decimal = Decimal.Zero
    Protected ja_brate As Decimal = Decimal.Zero
    Protected ja_feeExp As Decimal = Decimal.Zero
    Protected ji_Percent As Decimal = Decimal.Zero
    Protected ji_Fee As Decimal = Decimal.Zero
    Protected ji_remain As Decimal = Decimal.Zero

    ''' <summary>
    ''' Handles the Load event of the Page control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' The page runs only when Session("ID") equals the current SessionID; otherwise scroll
        ' restoration is turned off, a timeout message is written and Response.End stops the
        ' request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
            Exit Sub
        End If

        ' Initializing page level details, which will be used in javascript functions.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Any failure during first-load setup is only written to the page trace, so the page still
        ' renders with whatever was bound before the failure.
        Try
            ' Postbacks do not rebind here; rptProjectSummary_Click calls lf_fillGrids itself.
            If Not Page.IsPostBack Then
                ' New Guid throws on text that is not a GUID, and ToString throws when the key is
                ' missing; either sends control to the catch and skips the rest of the setup.
                _projectId = New Guid(Session("Pid").ToString())
                If Not Session("clientid").ToString() = String.Empty Then
                    hdnClientId.Value = Session("clientid").ToString()
                End If
                billingclientTxt.Text = Session("clientname").ToString()
                lf_fillGrids()
                gf_AddSystemCurrencyInfo(Me)
                ' Unit captions are built from the system currency symbol; a symbol of '$', for
                ' example, gives '$/Hours' here and '$/Hr' for the hour-rate labels.
                lblperhourtext.Text = gf_getCurrencySymbol() & "/Hours"
                jobCodeHourlyRadiotext.Text = lblperhourtext.Text
                dollarhours.Text = gf_getCurrencySymbol() & "/Hr"
                dollardhrdbudget.Text = dollarhours.Text
                dollarhoursbudgetAdd.Text = dollarhours.Text
                dollarActhours.Text = dollarhours.Text

                'Disable the Fee, Exp and Total amounts based on view_values
                If Not gf_GetOneSecurity(SecModules.TimeExpense, "view_values") Then
                    hdnviewslipvalue.Value = "false"
                End If
                ' Records this page view under the Projects module with the billing-tab query
                ' string and the session project id.
                gf_SaveUserPageView(Me, SecModules.Projects, "ProjectBilling&BillingTab=btnsummary", Session("pid"))
            End If
        Catch ex As Exception
            ' Turning trace on here makes the exception text visible in this request's trace
            ' output.
            Trace.IsEnabled = True
            Trace.Write(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Truncates the string.
    ''' </summary>
    ''' <param name="strText">The string text.</param>
    ''' <param name="truncteove">The truncteove.</param>
    ''' <returns></returns>
    Public Function TruncateString(ByVal strText As String, ByVal truncteove As Integer) As String
        ' Long text keeps its first truncteove - 3 characters plus ' ...', which is four
        ' characters, so the result is one longer than the limit: 'ABCDEFGHIJ' with 8 gives 'ABCDE
        ' ...' (9 characters). Text at or below the limit comes back unchanged, and a limit below
        ' 3 with longer text makes Substring throw.
        If strText.Length > truncteove Then
            Return strText.Substring(0, truncteove - 3) + " ..."
        Else
            Return strText
        End If
    End Function
    ''' <summary>
    ''' Fills the grids.
    ''' </summary>
    Private Sub lf_fillGrids()

        ' Single quotes are doubled because the id is embedded inside quoted SQL literals in both
        ' queries; session keys are case-insensitive, so this is the same value Page_Load parsed
        ' from Session("Pid").
        Dim sProjectId As String = Replace(CStr(Session("pid")), "'", "''")

        'Insert TE returns the slip total under Fee/Exp column... other TE slips total under Hours*Hour Rate column. Not sure what Reimbursable Hours Flag does, the totals have been used as is.
        Dim sb As String
        ' ActPerc divides the actual FeeExp by budget_fees_hourly when flag_hourly_fee is 1 and by
        ' budget_fees_fixed otherwise, giving 0 when that budget is not positive; e.g. 1500 over a
        ' fixed budget of 6000 gives 0.25. InvFeeExp is filled only for fixed rows and InvHRFee
        ' only for hourly rows, so each invoiced amount lands in one column, and InvRem is the
        ' chosen budget minus the invoiced amount.
        sb = "SELECT pp.*, ROUND(ISNULL(pp.clc_budget_percent, 0), 2) AS clc_budget_percent, ROUND(ISNULL(pp.budget_hours, 0), 2) As budget_hours, pp.phase_name, pp.budget_rate, pp.budget_fees_fixed AS BudFeeExp, pp.budget_fees_hourly As BudHourlyFee, CASE WHEN pp.flag_hourly_fee = 1 THEN (CASE WHEN ISNULL(budget_fees_hourly,0) > 0 THEN ISNULL(te.FeeExp,0)/budget_fees_hourly ELSE 0 END)ELSE (CASE WHEN ISNULL(budget_fees_fixed,0) > 0 THEN ISNULL(te.FeeExp,0)/budget_fees_fixed ELSE 0 END) END As ActPerc,ROUND(ISNULL(BasicHours, 0), 2) AS BasicHours, CASE WHEN ISNULL(BasicHours, 0) > 0 THEN ISNULL(te.FeeExp,0)/BasicHours ELSE 0 END As ActRate, ISNULL(te.FeeExp,0) As ActFeeExp,CASE WHEN pp.flag_hourly_fee = 1 THEN CASE WHEN ISNULL(budget_fees_hourly,0) > 0 THEN ISNULL(Invcd, 0)/budget_fees_hourly ELSE 0 END ELSE CASE WHEN ISNULL(budget_fees_fixed,0) > 0 THEN ISNULL(Invcd, 0)/budget_fees_fixed ELSE 0 END END As InvPerc, CASE WHEN pp.flag_hourly_fee = 1 THEN NULL ELSE Invcd END As InvFeeExp, CASE WHEN pp.flag_hourly_fee = 1 THEN Invcd ELSE NULL END As InvHRFee, CASE WHEN pp.flag_hourly_fee = 1 THEN ISNULL(budget_fees_hourly, 0) ELSE ISNULL(budget_fees_fixed, 0) END - ISNULL(Invcd, 0) As InvRem " & _
            "From project_phase pp " & _
            "LEFT JOIN (SELECT SUM(CASE WHEN slip_type_id = 2 AND flag_cap = 0 THEN 0 ELSE ISNULL(total, 0) END) As FeeExp, SUM(CASE WHEN slip_type_id <> 2 THEN hours ELSE 0 END) As BasicHours, phase_id FROM (SELECT * FROM time_expense WHERE project_id ='" & sProjectId & "') te " & _
            "INNER JOIN project_job_code PJC ON te.job_code_id = PJC.project_job_code_id WHERE ISNULL(flag_reimbursable, 0) = 1 OR (flag_cap =1 AND slip_type_id <> 2) " & _
            "GROUP BY phase_id) te ON pp.project_phase_id=te.phase_id " & _
            "LEFT JOIN (SELECT SUM(ISNULL(IL.amount, 0)) AS Invcd, IL.project_phase_id FROM invoice_lineitems IL INNER JOIN invoice I ON I.invoice_id=IL.invoice_id " & _
            "WHERE ISNULL(i.flag_draft, 0) <> 1 GROUP BY IL.project_phase_id) IL ON pp.project_phase_id=IL.project_phase_id " & _
            "Where project_id = '" & sProjectId & "' " & _
            "ORDER BY sort_order"

        ' One row per phase of the project in sort_order. FeeExp comes from reimbursable slips and
        ' capped slips that are not type 2, with uncapped type-2 slips adding zero. BasicHours
        ' counts only hours of slips that are not type 2, and Invcd sums line amounts on invoices
        ' not flagged as draft.
        Dim fillPhaseTbl As DataTable
        fillPhaseTbl = gf_GetDataTable(sb)

        ' This code is added to handle the decimal values sums in the grid more precisely rather than to do on dotnet code level which trims few precisions
        fp_VerifyColSums(fillPhaseTbl)

        ' fp_VerifyColSums catches its own exceptions, so a Nothing result passes through it and
        ' skips everything here, leaving the phase totals at zero.
        If Not (fillPhaseTbl Is Nothing) Then
            ' Stored first because ff_GridSource and every RowDataBound handler read child rows
            ' from this ViewState entry.
            Me.ViewState.Add("PhaseTable", fillPhaseTbl)

            grdprojectPhase.DataSource = ff_GridSource("parent_id IS NULL", 0)
            grdprojectPhase.DataBind()

            ' Runs after the roll-up, so root rows already carry their children's sums.
            lf_fillPhaseTotal(fillPhaseTbl)

        End If

        Dim _sb As String
        ' ActPerc and InvPct divide the actual and billed totals by budget_fees, giving 0 when it
        ' is not positive; e.g. FeeExp 400 over 1600 gives 0.25. Actual totals come from type-1
        ' slips and reimbursable type-2 slips, InvFee counts only those whose completion_image is
        ' the billed image, and only job codes with flag_cap = 0 are listed.
        _sb = "SELECT PJC.*, ISNULL(FeeExp, 0) As FeeExp, AddHours, CASE WHEN ISNULL(budget_fees,0) > 0 THEN ISNULL(te.FeeExp,0)/budget_fees ELSE 0 END As ActPerc, CASE WHEN ISNULL(AddHours, 0) > 0 THEN ISNULL(te.FeeExp,0)/AddHours ELSE 0 END As ActRate, InvFee, CASE WHEN ISNULL(budget_fees,0) > 0 THEN ISNULL(InvFee, 0)/budget_fees ELSE 0 END As InvPct, ISNULL(budget_fees, 0) - ISNULL(InvFee, 0) As InvRem " & _
        "FROM project_job_code PJC " & _
        "LEFT JOIN (SELECT job_code_id, SUM(ISNULL(total, 0)) As FeeExp, SUM(hours) As AddHours " & _
        "FROM time_expense WHERE slip_type_id = 1 OR (slip_type_id = 2 AND flag_reimbursable = 1) " & _
        "GROUP BY job_code_id) TE ON PJC.project_job_code_id = TE.job_code_id " & _
        "LEFT JOIN (SELECT job_code_id, SUM(ISNULL(total, 0)) As InvFee " & _
        "FROM time_expense WHERE completion_image = '../AO_Images/slip_billed.png' AND (slip_type_id = 1 OR (slip_type_id = 2 AND flag_reimbursable = 1)) " & _
        "GROUP BY job_code_id) TEB ON PJC.project_job_code_id = TEB.job_code_id Where project_id = '" & sProjectId & "' AND flag_cap = 0 ORDER BY sort_order"

        Dim filladditionalTbl As DataTable = gf_GetDataTable(_sb)
        ' This code is added to handle the decimal values sums in the grid more precisely rather than to do on dotnet code level which trims few precisions
        fp_VerifyColSumsAdditional(filladditionalTbl)

        If Not (filladditionalTbl Is Nothing) Then
            ' Read back by ff_GridSource when pOption is 1.
            Me.ViewState.Add("JobCodeTable", filladditionalTbl)
            grdprojectjobcode.DataSource = ff_GridSource("parent_id IS NULL", 1)
            grdprojectjobcode.DataBind()
            ' Must follow lf_fillPhaseTotal, since its grand totals add the phase fields set
            ' there.
            lf_filljobTotal(filladditionalTbl)
        End If

    End Sub
    ''' <summary>
    ''' Fills the phase total.
    ''' </summary>
    ''' <param name="tbl">The table.</param>
    Private Sub lf_fillPhaseTotal(ByVal tbl As DataTable)
        ' Only rows without a parent_id are summed, because fp_VerifyColSums has already written
        ' each subtree's sums into its root for the rolled-up columns, and adding children as well
        ' would count them twice.
        b_Percent = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("clc_budget_percent"))).Sum()
        b_Hours = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("budget_hours"))).Sum()
        b_budgetRate = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("budget_rate"))).Sum()
        b_feeExp = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("BudHourlyFee"))).Sum()
        b_HoursFee = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("BudFeeExp"))).Sum()


        ' Rates are plain sums of the root rows' rates, so two roots at 50 and 70 give 120;
        ' b_budgetRate above works the same way.
        a_actRate = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("ActRate"))).Sum()
        a_Hours = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("BasicHours"))).Sum()
        a_feeExp = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("ActFeeExp"))).Sum()

        ' Example: BudHourlyFee total 1000, BudFeeExp total 3000 and ActFeeExp total 2000 give
        ' 2000 / 4000 = 0.5; with no positive budget a_Percent keeps its zero start value.
        If (b_feeExp + b_HoursFee) > Decimal.Zero Then
            a_Percent = a_feeExp / (b_feeExp + b_HoursFee)
        End If

        i_HoursFee = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("InvFeeExp"))).Sum()
        i_feeExp = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("InvHRFee"))).Sum()

        ' Sums InvFeeExp only for root rows whose flag_hourly_fee reads "0", compared as text
        ' against the late-bound column value.
        Dim hourlyFees As Decimal = (From t In tbl Where IsDBNull(t("parent_id")) And t("flag_hourly_fee") = "0" Select lf_convertoDecimal(t("InvFeeExp"))).Sum()

        i_remain = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("InvRem"))).Sum()

        ' Example: InvHRFee total 500 plus 1000 from the sum above, over a combined budget of
        ' 4000, gives 0.375.
        If (b_feeExp + b_HoursFee) > Decimal.Zero Then
            i_Percent = (i_feeExp + hourlyFees) / (b_feeExp + b_HoursFee)
        End If


        ' Totals are shown through ToolTip properties; N2 gives two decimals with the culture's
        ' group separator, e.g. 1234.5 becomes 1,234.50 under an English culture.
        Label2.ToolTip = b_Hours.ToString("N2")

        Label3.ToolTip = gf_ApplyCurrencyFormat(b_budgetRate.ToString(), 2)

        lblbHrFees.ToolTip = gf_ApplyCurrencyFormat(b_HoursFee.ToString(), 2)

        Label4.ToolTip = gf_ApplyCurrencyFormat(b_feeExp.ToString(), 2)

        lblActHrs.ToolTip = a_Hours.ToString("N2")

        lblactRate.ToolTip = gf_ApplyCurrencyFormat(a_actRate.ToString(), 2)

        lblAFeeExp.ToolTip = gf_ApplyCurrencyFormat(a_feeExp.ToString(), 2)

        lblIhrsFee.ToolTip = gf_ApplyCurrencyFormat(i_HoursFee.ToString(), 2)

        lblIfeeExp.ToolTip = gf_ApplyCurrencyFormat(i_feeExp.ToString(), 2)

        lblremain.ToolTip = gf_ApplyCurrencyFormat(i_remain.ToString(), 2)

    End Sub
    ''' <summary>
    ''' Fills the job total.
    ''' </summary>
    ''' <param name="tbl">The table.</param>
    Private Sub lf_filljobTotal(ByVal tbl As DataTable)
        ' Same root-only summing over the job-code table, relying on fp_VerifyColSumsAdditional's
        ' roll-up; hours and fees come from the clc_budget_hours and clc_budget_fees columns.
        jb_Hours = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("clc_budget_hours"))).Sum()
        jb_brate = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("budget_rate"))).Sum()
        jb_feeExp = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("clc_budget_fees"))).Sum()

        ' Total FeeExp over total clc_budget_fees, or zero when that total is not positive; e.g.
        ' 900 over 3600 gives 0.25. ji_Percent below does the same with InvFee.
        ja_Percent = If(jb_feeExp > Decimal.Zero, (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("FeeExp"))).Sum() / jb_feeExp, Decimal.Zero)
        ja_Hours = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("AddHours"))).Sum()
        ja_brate = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("ActRate"))).Sum()
        ja_feeExp = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("FeeExp"))).Sum()

        ji_Percent = If(jb_feeExp > Decimal.Zero, (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("InvFee"))).Sum() / jb_feeExp, Decimal.Zero)
        ji_Fee = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("InvFee"))).Sum()
        ji_remain = (From t In tbl Where IsDBNull(t("parent_id")) Select lf_convertoDecimal(t("InvRem"))).Sum()

        lbljbhours.ToolTip = jb_Hours.ToString("n2")

        lbljbudgetrate.ToolTip = gf_ApplyCurrencyFormat(jb_brate.ToString(), 2)

        lbljb_feeexp.ToolTip = gf_ApplyCurrencyFormat(jb_feeExp.ToString(), 2)

        lbljahours.ToolTip = ja_Hours.ToString("N2")
        lbljbAvgActaulRate.ToolTip = gf_ApplyCurrencyFormat(ja_brate.ToString(), 2)
        lbljaFeeEXp.ToolTip = gf_ApplyCurrencyFormat(ja_feeExp.ToString(), 2)

        lbljiFee.ToolTip = gf_ApplyCurrencyFormat(ji_Fee.ToString(), 2)
        lbljiremain.ToolTip = gf_ApplyCurrencyFormat(ji_remain.ToString(), 2)

        'Grand total
        lblGrandBHrs.ToolTip = (b_Hours + jb_Hours).ToString("n2")
        ' Grand totals add the phase and job-code fields. The hourly-fee budget and hourly
        ' invoiced columns use only the phase values b_feeExp and i_feeExp, since the job-code
        ' totals have no hourly counterpart.
        lblGrandBHourRate.ToolTip = gf_ApplyCurrencyFormat((b_budgetRate + jb_brate).ToString(), 2)
        lblGrandBFeeExpFee.ToolTip = gf_ApplyCurrencyFormat((b_HoursFee + jb_feeExp).ToString(), 2)
        lblGrandBHrFee.ToolTip = gf_ApplyCurrencyFormat(b_feeExp.ToString(), 2)
        lblGrandAHrs.ToolTip = (a_Hours + ja_Hours).ToString("N2")
        lblGrandAHourRate.ToolTip = gf_ApplyCurrencyFormat((a_actRate + ja_brate).ToString(), 2)
        lblGrandAFeeExp.ToolTip = gf_ApplyCurrencyFormat((a_feeExp + ja_feeExp).ToString(), 2)
        lblGrandInvFeeExp.ToolTip = gf_ApplyCurrencyFormat((i_HoursFee + ji_Fee).ToString(), 2)
        lblGrandInvHRFee.ToolTip = gf_ApplyCurrencyFormat((i_feeExp).ToString(), 2)
        lblGrandRem.ToolTip = gf_ApplyCurrencyFormat((i_remain + ji_remain).ToString(), 2)

    End Sub

    ''' <summary>
    ''' Converto decimals.
    ''' </summary>
    ''' <param name="fld">The FLD.</param>
    ''' <returns></returns>
    Private Function lf_convertoDecimal(ByVal fld As Object) As Decimal
        ' DBNull and empty strings become zero because their text is empty; a Nothing argument
        ' makes ToString throw, and text that is not a number makes Convert.ToDecimal throw.
        If String.IsNullOrEmpty(fld.ToString()) Then
            Return Decimal.Zero
        End If
        Return Convert.ToDecimal(fld)
    End Function
    ''' <summary>
    ''' Handles the PreRender event of the ProjectSummary control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub ProjectSummary_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

    End Sub
    ''' <summary>
    ''' Projects the phase GRD N_ row bound.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="GridViewRowEventArgs"/> instance containing the event data.</param>
    Protected Sub ProjectPhaseGrdN_RowBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs)
        ' Rows without a DataItem, such as header and footer rows, are skipped before any cell
        ' work.
        Dim row As GridViewRow = e.Row
        If row.DataItem Is Nothing Then
            Return
        End If

        Dim grdSender As GridView = CType(sender, GridView)
        Dim grName As String = grdSender.ID
        ' The child grid's ID is this grid's ID with its last character incremented: for
        ' grdprojectPhase1, "1" + 1 evaluates to 2, giving grdprojectPhase2.
        Dim lastValue As String = grName.Substring(grName.Length - 1, 1)
        grName = grName.Replace(lastValue, lastValue + 1)

        Dim childControl As GridView

        ' Appending "" turns a DBNull flag into an empty string, so the test is false instead of
        ' failing; child rows are selected from PhaseTable by this row's project_phase_id.
        If e.Row.DataItem("node_has_children") & "" = "1" Then
            childControl = DirectCast(row.FindControl(grName), GridView)
            childControl.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_phase_id").ToString + "'", 0)
            childControl.DataBind()
        End If

        'This method is to truncate the decimals more than two and add " %"
        If e.Row.RowType = DataControlRowType.DataRow Then


            Dim lblBudPer As Label = TryCast(e.Row.FindControl("lblBudPer"), Label)
            ' The label text is expected to end in two characters such as " %", which are dropped;
            ' the rest goes through CInt, e.g. '45.67 %' gives 46, and then through
            ' TypeHelper.TruncateString before " %" is appended. Text of two characters or fewer
            ' is left as is, and a remainder that is not numeric makes CInt throw.
            lblBudPer.Text = If(lblBudPer.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblBudPer.Text.Substring(0, lblBudPer.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblBudPer.Text)

            Dim lblPrjActPct As Label = TryCast(e.Row.FindControl("lblPrjActPct"), Label)
            lblPrjActPct.Text = If(lblPrjActPct.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblPrjActPct.Text.Substring(0, lblPrjActPct.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblPrjActPct.Text)


            Dim lblInvPct As Label = TryCast(e.Row.FindControl("lblInvPct"), Label)
            lblInvPct.Text = If(lblInvPct.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblInvPct.Text.Substring(0, lblInvPct.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblInvPct.Text)
        End If


    End Sub
    ''' <summary>
    ''' Handles the RowDataBound event of the grdprojectPhase control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="GridViewRowEventArgs"/> instance containing the event data.</param>
    Private Sub grdprojectPhase_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdprojectPhase.RowDataBound
        ' Handles the root phase grid. Its child grid has the fixed ID grdprojectPhase1, which is
        ' the suffix the N handlers increment for deeper levels.
        Dim row As GridViewRow = e.Row
        If row.DataItem Is Nothing Then
            Return
        End If

        Dim childControl As GridView

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            ' Every row flagged with children must contain a grdprojectPhase1 control; otherwise
            ' the cast yields Nothing and setting DataSource throws.
            childControl = DirectCast(row.FindControl("grdprojectPhase1"), GridView)
            childControl.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_phase_id").ToString + "'", 0)

            childControl.DataBind()
        End If

        'This method is to truncate the decimals more than two and add " %"
        If e.Row.RowType = DataControlRowType.DataRow Then


            Dim lblBudPer As Label = TryCast(e.Row.FindControl("lblBudPer"), Label)
            ' CInt rounds halves to the nearest even number, so '12.5 %' becomes 12 while '13.5 %'
            ' becomes 14; the AwayFromZero rounding that follows works on an already whole number.
            lblBudPer.Text = If(lblBudPer.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblBudPer.Text.Substring(0, lblBudPer.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblBudPer.Text)

            Dim lblPrjActPct As Label = TryCast(e.Row.FindControl("lblPrjActPct"), Label)
            lblPrjActPct.Text = If(lblPrjActPct.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblPrjActPct.Text.Substring(0, lblPrjActPct.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblPrjActPct.Text)

            Dim lblInvPct As Label = TryCast(e.Row.FindControl("lblInvPct"), Label)
            lblInvPct.Text = If(lblInvPct.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblInvPct.Text.Substring(0, lblInvPct.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblInvPct.Text)
        End If


    End Sub
    ''' <summary>
    ''' Ffs the grid source.
    ''' </summary>
    ''' <param name="pFilter">The p filter.</param>
    ''' <param name="pOption">The p option.</param>
    ''' <returns></returns>
    Private Function ff_GridSource(ByVal pFilter As String, ByVal pOption As Short) As DataTable
        ' pOption 0 reads PhaseTable and any other value reads JobCodeTable; the table must
        ' already be in ViewState, or the cast gives Nothing and Clone throws.
        Dim newTbl As New DataTable
        Dim rows As DataRow()

        If pOption = 0 Then
            ' Clone copies only the schema, so the returned table holds just the rows matching
            ' pFilter, ordered by sort_order.
            newTbl = DirectCast(ViewState("PhaseTable"), DataTable).Clone()
            rows = DirectCast(ViewState("PhaseTable"), DataTable).Select(pFilter, "sort_order")
        Else
            newTbl = DirectCast(ViewState("JobCodeTable"), DataTable).Clone()
            rows = DirectCast(ViewState("JobCodeTable"), DataTable).Select(pFilter, "sort_order")
        End If

        ' ImportRow copies each row's values into the new table, so the grids bind to copies
        ' rather than to the stored rows.
        For Each row As DataRow In rows
            newTbl.ImportRow(row)
        Next

        Return newTbl

    End Function
    ''' <summary>
    ''' Handles the RowDataBound event of the grdprojectjobcode control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="GridViewRowEventArgs"/> instance containing the event data.</param>
    Private Sub grdprojectjobcode_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdprojectjobcode.RowDataBound
        ' Unlike the phase handlers, this one reformats a percent label only when its text already
        ' contains '%'; other text is left as rendered.
        Dim row As GridViewRow = e.Row
        If row.DataItem Is Nothing Then
            Return
        End If

        Dim childControl As GridView

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            childControl = DirectCast(row.FindControl("grdprojectjobcode1"), GridView)
            ' Children come from JobCodeTable (pOption 1), matched on this row's
            ' project_job_code_id.
            childControl.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_job_code_id").ToString + "'", 1)

            childControl.DataBind()
        End If


        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim lblJCActPercent As Label = TryCast(e.Row.FindControl("lblJCActPercent"), Label)

            If lblJCActPercent.Text.Contains("%") Then
                lblJCActPercent.Text = If(lblJCActPercent.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblJCActPercent.Text.Substring(0, lblJCActPercent.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblJCActPercent.Text)
            End If


            Dim lblInvPercent As Label = TryCast(e.Row.FindControl("lblInvPercent"), Label)

            If lblInvPercent.Text.Contains("%") Then
                lblInvPercent.Text = If(lblInvPercent.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblInvPercent.Text.Substring(0, lblInvPercent.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblInvPercent.Text)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Projects the job code grd N_ row bound.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="GridViewRowEventArgs"/> instance containing the event data.</param>
    Protected Sub JobCodeGrdN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        ' Job-code counterpart of ProjectPhaseGrdN_RowBound: the next level's grid ID is this
        ' grid's ID with its last character incremented, e.g. grdprojectjobcode1 gives
        ' grdprojectjobcode2.
        Dim row As GridViewRow = e.Row
        If row.DataItem Is Nothing Then
            Return
        End If

        Dim grdSender As GridView = CType(sender, GridView)
        Dim grName As String = grdSender.ID
        Dim lastValue As String = grName.Substring(grName.Length - 1, 1)
        ' Only one character is read, and Replace changes every occurrence of it in the ID; an ID
        ' ending in 9 becomes one ending in 10.
        grName = grName.Replace(lastValue, lastValue + 1)

        Dim childControl As GridView

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            childControl = DirectCast(row.FindControl(grName), GridView)
            childControl.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_job_code_id").ToString + "'", 1)
            childControl.DataBind()

        End If

        'This method is to truncate the decimals more than two and add " %"
        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim lblJCActPercent As Label = TryCast(e.Row.FindControl("lblJCActPercent"), Label)

            If lblJCActPercent.Text.Contains("%") Then
                lblJCActPercent.Text = If(lblJCActPercent.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblJCActPercent.Text.Substring(0, lblJCActPercent.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblJCActPercent.Text)
            End If

            Dim lblInvPercent As Label = TryCast(e.Row.FindControl("lblInvPercent"), Label)

            If lblInvPercent.Text.Contains("%") Then
                lblInvPercent.Text = If(lblInvPercent.Text.Length > 2, TypeHelper.TruncateString(Math.Round(New Decimal(CInt(lblInvPercent.Text.Substring(0, lblInvPercent.Text.Length - 2).ToString().Trim())), MidpointRounding.AwayFromZero), 3, True) + " %", lblInvPercent.Text)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Fps the verify col sums.
    ''' </summary>
    ''' <param name="_tbl">The _TBL.</param>
    Private Sub fp_VerifyColSums(ByRef _tbl As DataTable)
        ' First each listed column is summed from leaf rows up into their ancestors. Then the
        ' ratio columns on parent rows, where a plain sum has no meaning, are recomputed from the
        ' rolled-up totals.
        Dim sColNames() As String = {"BasicHours", "ActRate", "ActFeeExp", "InvFeeExp", "InvHRFee", "InvPerc", "ActPerc", "InvRem"}
        ' An exception ends the whole pass silently; rows changed before it keep their new values.
        Try
            ' It Should verify the sum values for the columns where column in parent node and child grid value 
            For Each sColName As String In sColNames
                ' Do parent grid columns
                fp_CheckTableCalcs(_tbl, sColName)
            Next

            ' Added to Set the actual percentage value for phase Parent...
            For Each trow As DataRow In _tbl.Rows
                ' Example: children with ActFeeExp 1000 and 2000 over BasicHours 20 and 40 give
                ' their parent an ActRate of 3000 / 60 = 50 instead of the summed 50 + 50 = 100.
                ' ActPerc uses BudHourlyFee when flag_hourly_fee is 1, otherwise BudFeeExp, and is
                ' zero when that budget is not positive.
                If trow("node_has_children").ToString() = "1" Then
                    Dim dActBudget As Decimal = lf_convertoDecimal(If(trow("flag_hourly_fee").ToString() = "1", trow("BudHourlyFee"), trow("BudFeeExp")))
                    trow("ActPerc") = If(dActBudget > Decimal.Zero, lf_convertoDecimal(trow("ActFeeExp")) / dActBudget, Decimal.Zero)
                    trow("ActRate") = If(lf_convertoDecimal(trow("BasicHours")) > Decimal.Zero, lf_convertoDecimal(trow("ActFeeExp")) / lf_convertoDecimal(trow("BasicHours")), Decimal.Zero)
                    ' Reset so that the block below either recomputes InvPerc from the parent's
                    ' own budget and invoiced totals or leaves it at zero.
                    trow("InvPerc") = Decimal.Zero
                End If

                ' Runs for every row, parents and leaves alike: hourly rows divide InvHRFee by
                ' BudHourlyFee and the rest divide InvFeeExp by BudFeeExp, e.g. 750 over 3000
                ' gives 0.25. A value that is not numeric, including DBNull whose text is empty,
                ' or a zero budget leaves InvPerc as it was.
                If trow("flag_hourly_fee").ToString() = "1" Then ' it means it is a hourly Fixed
                    If IsNumeric(trow("BudHourlyFee").ToString) And IsNumeric(trow("InvHRFee").ToString) Then
                        If trow("BudHourlyFee").ToString() <> 0 Then
                            trow("InvPerc") = trow("InvHRFee") / trow("BudHourlyFee")
                        End If
                    End If
                Else
                    ' Added to Set the Percentage value for invoice section 
                    If IsNumeric(trow("BudFeeExp").ToString) And IsNumeric(trow("InvFeeExp").ToString) Then
                        If trow("BudFeeExp").ToString() <> 0 Then
                            trow("InvPerc") = trow("InvFeeExp") / trow("BudFeeExp")
                        End If
                    End If
                End If


            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fps the verify col sums additional.
    ''' </summary>
    ''' <param name="_tbl">The _TBL.</param>
    Private Sub fp_VerifyColSumsAdditional(ByRef _tbl As DataTable)
        ' The same two-step process for the job-code table, keyed by project_job_code_id.
        ' clc_budget_fees is rolled up as well, and ActRate is summed here but not recomputed on
        ' parents below.
        Dim sColNames() As String = {"AddHours", "ActRate", "FeeExp", "clc_budget_fees", "InvFee", "InvPct", "ActPerc", "InvRem"}
        Try
            ' It Should verify the sum values for the columns where column in parent node and child grid value 
            For Each sColName As String In sColNames
                ' Do parent grid columns
                fp_CheckTableCalcs(_tbl, sColName, True)
            Next

            For Each trow As DataRow In _tbl.Rows
                ' On parent rows ActPerc becomes FeeExp over budget_fees when budget_fees and
                ' clc_budget_fees are both numeric and budget_fees is non-zero, e.g. 600 over 2400
                ' gives 0.25.
                If trow("node_has_children").ToString() = "1" Then
                    If IsNumeric(trow("budget_fees").ToString()) And IsNumeric(trow("clc_budget_fees").ToString) Then
                        If trow("budget_fees").ToString() <> 0 Then
                            trow("ActPerc") = trow("FeeExp") / trow("budget_fees")
                        End If
                    End If
                End If

                ' InvPct is recomputed on every row from InvFee and budget_fees under the same
                ' numeric and non-zero checks; otherwise it keeps its value.
                If IsNumeric(trow("budget_fees").ToString) And IsNumeric(trow("InvFee").ToString()) Then
                    If trow("budget_fees").ToString() <> 0 Then
                        trow("InvPct") = trow("InvFee") / trow("budget_fees")
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fps the check table calcs.
    ''' </summary>
    ''' <param name="_tbl">The _TBL.</param>
    ''' <param name="sColName">Name of the s col.</param>
    ''' <param name="isAdditional">if set to <c>true</c> [is additional].</param>
    Private Sub fp_CheckTableCalcs(ByRef _tbl As DataTable, ByVal sColName As String, Optional isAdditional As Boolean = False)
        ' For each parent of a leaf row, writes the sum of sColName over all rows with that
        ' parent_id into the parent row, then passes the parent ids to fp_UpdateParents to carry
        ' sums further up. The table is changed in place, and an exception leaves the remaining
        ' parents untouched.
        Try
            ' Get All child Nodes
            Dim childNodes() As DataRow
            Dim uniqueList As New List(Of String)
            ' Leaves are rows whose node_has_children is null or 0 and that have a parent_id, so
            ' root rows without children are not included.
            childNodes = _tbl.Select("(node_has_children IS NULL OR node_has_children = 0) AND (parent_id IS NOT NULL OR parent_id <> '')")


            ' Add them by their parent_id
            If childNodes.Length > 0 Then
                Dim tmpParentSum As String
                For Each childRow In childNodes
                    ' uniqueList makes each parent summed once even when several leaves share it;
                    ' e.g. leaves worth 2.5 and 4 under one parent give that parent 6.5.
                    If Not uniqueList.Contains(childRow("parent_id").ToString) Then
                        uniqueList.Add(childRow("parent_id").ToString)
                        ' Update the SUM value in the ParentRow
                        tmpParentSum = _tbl.Compute("SUM(" + sColName + ")", "parent_id='" + childRow("parent_id").ToString + "'").ToString

                        ' Compute returns DBNull when every value is null, and its empty text
                        ' fails IsNumeric, so such a parent keeps its own value. The parent row
                        ' must also exist, matched on project_job_code_id for the job-code table
                        ' and on project_phase_id otherwise.
                        If IsNumeric(tmpParentSum) AndAlso _tbl.Select(If(isAdditional, "project_job_code_id='", "project_phase_id='") + childRow("parent_id").ToString + "'").Length > 0 Then

                            If isAdditional Then
                                ' The sum is passed as text and the row converts it to the
                                ' column's type on assignment.
                                _tbl.Select("project_job_code_id='" + childRow("parent_id").ToString + "'")(0)(sColName) = tmpParentSum
                            Else
                                _tbl.Select("project_phase_id='" + childRow("parent_id").ToString + "'")(0)(sColName) = tmpParentSum
                            End If

                        End If
                    End If
                Next


                ' Updating parent values
                If isAdditional Then
                    ' Passes this level's parent ids so that grandparents and higher ancestors
                    ' also receive sums.
                    fp_UpdateParents(_tbl, uniqueList, sColName, True)
                Else
                    fp_UpdateParents(_tbl, uniqueList, sColName)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fps the update parents.
    ''' </summary>
    ''' <param name="_tbl">The _TBL.</param>
    ''' <param name="pParents">The p parents.</param>
    ''' <param name="sColName">Name of the s col.</param>
    ''' <param name="isAdditional">if set to <c>true</c> [is additional].</param>
    Private Sub fp_UpdateParents(ByRef _tbl As DataTable, ByVal pParents As List(Of String), ByVal sColName As String, Optional isAdditional As Boolean = False)
        ' Moves up one level per call: for each id it finds that row, reads its parent_id, re-sums
        ' the column over all children of that grandparent into the grandparent row, and then
        ' recurses with the grandparent ids. E.g. for leaf L under B under A, fp_CheckTableCalcs
        ' fills B, this call fills A, and the next call stops at A.
        Try
            Dim childRow(), parentRow() As DataRow
            Dim uniqueList As New List(Of String)
            Dim tmpParentSum As String

            For idx As Integer = 0 To pParents.Count - 1
                If isAdditional Then
                    childRow = _tbl.Select("project_job_code_id = '" + pParents(idx) + "'")
                Else
                    childRow = _tbl.Select("project_phase_id = '" + pParents(idx) + "'")
                End If

                If childRow.Length > 0 Then
                    ' A root row's parent_id is DBNull, which gives empty text, and the filter
                    ' then matches only rows whose parent_id is the empty string, so for roots
                    ' parentRow is normally empty and no further level is queued.
                    parentRow = _tbl.Select("parent_id = '" + childRow(0)("parent_id").ToString + "'")
                End If

                ' AndAlso keeps parentRow from being read when the id was not found, because it is
                ' assigned only when a row was found.
                If childRow.Length > 0 AndAlso parentRow.Length > 0 Then
                    ' we have 1 value to work on ParentRow(i)
                    With parentRow(0)
                        ' Ids that share a grandparent lead to one sum per call, because
                        ' uniqueList is rebuilt on each call.
                        If Not uniqueList.Contains(.Item("parent_id").ToString) Then
                            uniqueList.Add(.Item("parent_id").ToString)

                            ' Update the SUM value in the ParentRow
                            tmpParentSum = _tbl.Compute("SUM(" + sColName + ")", "parent_id='" + .Item("parent_id").ToString + "'").ToString


                            If IsNumeric(tmpParentSum) AndAlso _tbl.Select(If(isAdditional, "project_job_code_id='", "project_phase_id='") + .Item("parent_id").ToString + "'").Length > 0 Then


                                If isAdditional Then
                                    _tbl.Select("project_job_code_id='" + .Item("parent_id").ToString + "'")(0)(sColName) = tmpParentSum
                                Else
                                    _tbl.Select("project_phase_id='" + .Item("parent_id").ToString + "'")(0)(sColName) = tmpParentSum
                                End If

                            End If
                        End If
                    End With
                End If
            Next

            ' Recursion continues only while this level found at least one grandparent to update.
            If uniqueList.Count > 0 Then
                If isAdditional Then
                    fp_UpdateParents(_tbl, uniqueList, sColName, True)
                Else
                    fp_UpdateParents(_tbl, uniqueList, sColName)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rpts the project summary_ click.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub rptProjectSummary_Click(sender As Object, e As EventArgs) Handles rptProjectSummary.Click
        ' An exception anywhere in the report call skips the rest, including the rebind at the
        ' end.
        Try
            Dim sReportTitle As String = "Project Summary"
            Dim sValue() As String = {Session("pid").ToString().TrimEnd}
            Dim sReportKey As String = "ReportDocument_" + sReportTitle
            ' PrintReport gets the title and the trimmed project id, and an empty return counts as
            ' success. The popup is registered only when the report document was left in Session
            ' under "ReportDocument_Project Summary".
            If report.PrintReport(sReportTitle, 0, vbNullString, Nothing, Nothing, sValue, False, Nothing, "") = String.Empty Then
                If Not Session(sReportKey) Is Nothing Then
                    ' The session key is URL-encoded because it contains a space, and
                    ' ReportView.aspx receives it as SessionName in a new 900 by 800 window.
                    Dim popupScript As [String] = "<script language=Javascript>" + "window.open('../ReportCenter/ReportView.aspx?SessionName=" + Server.UrlEncode(sReportKey) + "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');<" + "/script>"
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", popupScript)
                End If
            End If
            ' Rebinds the grids and recomputes the totals, because this postback's Page_Load
            ' skipped lf_fillGrids and the total fields start at zero; ViewState.Add replaces the
            ' stored tables.
            lf_fillGrids()
        Catch ex As Exception
        End Try
    End Sub


End Class
