' Formats percentage labels in a nested project-phase grid, and binds each parent row's child grid
' from a phase table held in ViewState under "PhaseTable", filtered by parent_id. It also
' finalizes the project's draft invoice, refreshes project balance fields and the visibility of
' the draft links, and can then apply available retainer to that invoice by saving a Transaction
' and running follow-up SQL updates. Helper routines fill two payment-term dropdowns from one
' value list, load date settings into text boxes and hidden fields, work out the retainer amounts
' shown, and double single quotes in SQL literals. ViewState("PhaseTable") must be set before any
' grid binds.
#Region "Imports"

Imports System.Web.UI.WebControls
Imports System.Drawing
Imports CrystalDecisions.Web
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

#End Region

Partial Public Class ProjectOptions
    Inherits System.Web.UI.Page

#Region "----------------------EVENTS---------------------"

    ''' <summary>
    ''' Top-level grid handler. It formats percentages on data rows, then binds the row's child grid
    ''' "ProjectPhaseGrd1" when the row counts as a parent.
    ''' </summary>
    Private Sub ProjectPhaseGrd_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles ProjectPhaseGrd.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim lbl As Label = TryCast(e.Row.FindControl("percentagelbl"), Label)
            ' Drops the last two characters (the " %" suffix), parses the rest and rounds it to 2
            ' places. For example, "12.345 %" becomes "12.345", which rounds to 12.35 and is shown
            ' as "12.35 %". Text of 2 characters or fewer is left unchanged.
            lbl.Text = If(lbl.Text.Length > 2, Math.Round(CDec(lbl.Text.Substring(0, lbl.Text.Length - 2).ToString().Trim()), 2, MidpointRounding.AwayFromZero) & " %", lbl.Text)
            lbl = TryCast(e.Row.FindControl("actualpercentlbl"), Label)
            lbl.Text = If(lbl.Text.Length > 2, Math.Round(CDec(lbl.Text.Substring(0, lbl.Text.Length - 2).ToString().Trim()), 2, MidpointRounding.AwayFromZero) & " %", lbl.Text)
            lbl = TryCast(e.Row.FindControl("lblPastPercent"), Label)
            lbl.Text = If(lbl.Text.Length > 2, Math.Round(CDec(lbl.Text.Substring(0, lbl.Text.Length - 2).ToString().Trim()), 2, MidpointRounding.AwayFromZero) & " %", lbl.Text)

        End If

        ' Header and footer rows carry no DataItem, so they stop here before any column is read.
        Dim gr As GridViewRow = e.Row
        If gr.DataItem Is Nothing Then
            Exit Sub
        End If

        ' Appending "" turns DBNull into "". At this top level, a missing flag is treated the same
        ' as "1", so the amount boxes become read-only and children are looked up.
        If (e.Row.DataItem("node_has_children") & "" = "") Or (e.Row.DataItem("node_has_children") & "" = "1") Then
            DirectCast(e.Row.FindControl("txtcurrpct"), TextBox).ReadOnly = True
            DirectCast(e.Row.FindControl("txtcurramt"), TextBox).ReadOnly = True
            Dim gridview As GridView = DirectCast(gr.FindControl("ProjectPhaseGrd1"), GridView)

            ' Selects only the phases whose parent_id equals this row's project_phase_id, compared
            ' as a quoted string literal.
            gridview.DataSource = Me.ff_GridSource("parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            gridview.DataBind()
        End If


    End Sub


    ''' <summary>
    ''' Shared handler for the nested grids, with no Handles clause. It derives the ID of the next
    ''' level's grid from the last character of the sender's ID.
    ''' </summary>
    Protected Sub ProjectPhaseGrdN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim gr As GridViewRow = e.Row
        If gr.DataItem Is Nothing Then
            Exit Sub
        End If

        Dim Name As String = DirectCast(sender, GridView).ID
        ' For example, "ProjectPhaseGrd1" gives r = "1", and the Replace produces
        ' "ProjectPhaseGrd2", the grid nested one level deeper in this row. Replace changes every
        ' occurrence of that character in the ID.
        Dim r As String = Name.Substring(Name.Length - 1, 1) ' last character to know the level
        Name = Name.Replace(r, CStr(CDbl(r) + 1))

        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim lbl As Label = TryCast(e.Row.FindControl("percentagelbl"), Label)
            lbl.Text = If(lbl.Text.Length > 2, Math.Round(CDec(lbl.Text.Substring(0, lbl.Text.Length - 2).ToString().Trim()), 2, MidpointRounding.AwayFromZero) & " %", lbl.Text)
            lbl = TryCast(e.Row.FindControl("actualpercentlbl"), Label)
            ' Unlike the other two labels, this call passes no digits argument, so the value is
            ' rounded to a whole number. For example, "12.5 %" is shown as "13 %".
            lbl.Text = If(lbl.Text.Length > 2, Math.Round(CDec(lbl.Text.Substring(0, lbl.Text.Length - 2).ToString().Trim()), MidpointRounding.AwayFromZero) & " %", lbl.Text)
            lbl = TryCast(e.Row.FindControl("lblPastPercent"), Label)
            lbl.Text = If(lbl.Text.Length > 2, Math.Round(CDec(lbl.Text.Substring(0, lbl.Text.Length - 2).ToString().Trim()), 2, MidpointRounding.AwayFromZero) & " %", lbl.Text)

        End If


        ' At nested levels, only an explicit "1" makes a row a parent. An empty flag does not.
        If e.Row.DataItem("node_has_children") & "" = "1" Then
            DirectCast(e.Row.FindControl("txtcurrpct"), TextBox).ReadOnly = True
            DirectCast(e.Row.FindControl("txtcurramt"), TextBox).ReadOnly = True
            Dim gridview As GridView = DirectCast(gr.FindControl(Name), GridView)

            gridview.DataSource = Me.ff_GridSource("parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            gridview.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' Builds a detached copy of the matching rows. Clone copies only the schema, Select applies
    ''' the filter and orders by sort_order, and ImportRow copies each row, so binding never works
    ''' on the ViewState table itself. No match yields an empty table with the full set of columns.
    ''' </summary>
    Private Function ff_GridSource(ByVal pFilter As String) As System.Data.DataTable
        Dim rows() As System.Data.DataRow
        Dim dtResult As New System.Data.DataTable
        ' The table created on the line above is replaced by this clone.
        dtResult = CType(Me.ViewState("PhaseTable"), System.Data.DataTable).Clone()
        rows = CType(Me.ViewState("PhaseTable"), System.Data.DataTable).Select(pFilter, "sort_order")
        For Each row As System.Data.DataRow In rows
            dtResult.ImportRow(row)
        Next
        Return dtResult
    End Function
    Private Sub lnkFinDraft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkFinDraft.Click
        fp_FinalizeDraft()
    End Sub
    ''' <summary>
    ''' Returns True only after a successful finalization. The failure branch never assigns the
    ''' result, so the function returns False. Both outcomes end by reloading the phase grid and the
    ''' dates.
    ''' </summary>
    Private Function fp_FinalizeDraft() As Boolean
        Dim project_id As Guid


        '*******Finalize Draft*******'
        project_id = Guid.Parse(Session("pid"))

        If Invoice.finalizeInvoice(project_id.ToString) = True Then

            'Update CLC fields
            '1. Get project information
            Dim dtProject As System.Data.DataTable
            dtProject = New System.Data.DataTable
            ' Loads the client's project row for the session project. The balances read from it
            ' are copied into a new Project and written back.
            dtProject = Project.gf_GetClientProjects(Guid.Parse(Session("clientid").ToString), 1, Session("pid").ToString)
            If Not dtProject Is Nothing Then
                If dtProject.Rows.Count > 0 Then
                    'read t_project_balance
                    Dim prj As New Project
                    'retainer balance
                    prj.clc_project_retainer_balance = Convert.ToDouble(Decimal.Parse((dtProject.Rows(0)("clc_project_retainer_balance"))))
                    'project balance
                    prj.clc_t_project_balance = Convert.ToDouble(Decimal.Parse(dtProject.Rows(0)("clc_t_project_balance")))
                    ' The update is issued twice, once with the project_id from the loaded row and
                    ' once with the session project id.
                    prj.Update_project(Guid.Parse(dtProject.Rows(0)("project_id").ToString), False)
                    prj.Update_project(Guid.Parse(Session("pid")), False)
                End If
            End If


            'Update allcolor = 1
            Contact.gf_BillingColor(Session("clientid").ToString)

            ' Clearing the hidden flag and hiding all four draft links shows that no draft remains
            ' after finalization.
            hdnDraftExists.Value = 0
            lnkViewDraft.Visible = False
            lnkDelDraft.Visible = False
            lnkFinDraft.Visible = False
            lnkFinRetDraft.Visible = False
            fp_FinalizeDraft = True

        Else
            lnkViewDraft.Visible = True
            lnkDelDraft.Visible = True
            lnkFinDraft.Visible = True
            ' The finalize-with-retainer link is shown again only when the available retainer text
            ' is numeric and greater than zero.
            If IsNumeric(txtRetAvail.Text) Then

                If CDbl(txtRetAvail.Text) > 0 Then
                    lnkFinRetDraft.Visible = True
                End If
            End If
        End If


        lf_fillprojectPhase()


        fp_fillDates()

    End Function
    ''' <summary>
    ''' Binds one value-list table to both term dropdowns. The blank row inserted at index 0 gives
    ''' each list an empty first choice. Any exception is swallowed, which leaves the lists unbound.
    ''' </summary>
    Private Sub fp_FloodDD()
        Dim qry As String
        Dim dt As New System.Data.DataTable
        Try
            qry = "SELECT vl_values_id, description FROM value_lists_values where vl_id = 6"

            dt = gf_GetDataTable2(CType(Context.Session("cnGlobal"), SqlClient.SqlConnection), qry)
            If Not dt Is Nothing Then
                dt.Rows.InsertAt(dt.NewRow, 0)
                ddlInterestTerm.DataSource = dt

                ddlInterestTerm.DataTextField = "description"
                ddlInterestTerm.DataValueField = "vl_values_id"
                ddlInterestTerm.DataBind()

                ddlpaymentterm.DataSource = dt

                ddlpaymentterm.DataTextField = "description"
                ddlpaymentterm.DataValueField = "vl_values_id"
                ddlpaymentterm.DataBind()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs before rendering, so the formatting here applies to whatever values the event handlers
    ''' left in the controls.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try

            gf_ApplyFormat(AOCulture.Format.Controls, pocfeeTxb, hourlyAmountTxb, txtTotActFee, txtTotPastAmt, txtTotCurrAmt _
                           , txtTotRem, txtRetAvail, txtRetApply, txtInvAmt, txtInvBal)

            Dim annualRateText As String = txtannualrate.Text
            Dim parsedRate As Decimal = 0
            ' The rate is shown as a percentage of the stored number. For example, "5" is divided
            ' by 100 to give 0.05, and "P" turns that into "5.00 %" in the current culture's
            ' style.
            If Decimal.TryParse(annualRateText, parsedRate) Then
                txtannualrate.Text = (Single.Parse(txtannualrate.Text) / 100).ToString("P")
            End If

            ' Checks position 77 of the session's ProjectSec value. When it is "0", clicking the
            ' view link shows a client-side message and cancels the postback.
            If Session("ProjectSec")(77) = "0" Then
                lnkViewDraft.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Preview and Print Invoices','Billing & Payments');return false;")
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Finalizes the draft and then, if an amount to apply was entered, pays that invoice from the
    ''' retainer.
    ''' </summary>
    Private Sub lnkFinRetDraft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkFinRetDraft.Click

        Dim strInvoiceID, qry As String
        Dim dtCurrentInvoice As System.Data.DataTable

        '1. Get Invoice ID to get the retainer amount
        strInvoiceID = gf_ExecuteQueryScalar("SELECT invoice_id FROM invoice WHERE project_id = '" & fp_SqlText(Session("pid").ToString) & "' AND flag_draft=1", CType(Context.Session("cnGlobal"), SqlClient.SqlConnection))

        '*******Finalize Draft*******'
        If Not fp_FinalizeDraft() Then
            Exit Sub
        End If

        ' Strips the culture formatting so that IsNumeric, TryParse and Val see plain numbers.
        gf_RemoveFormat(AOCulture.Format.Controls, txtRetApply, txtRetAvail, txtInvAmt)
        '******Finalize Retainer Draft******
        If IsNumeric(txtRetApply.Text) Then

            Dim tran As Transaction
            Dim transaction_item As TransactionDetailInvoiceList
            If IsNumeric(txtRetApply.Text) Then
                dtCurrentInvoice = New System.Data.DataTable
                tran = New Transaction(Guid.Parse(Session("pid").ToString), Guid.Parse(Session("clientid").ToString), CByte(Session("ol_client_id")))
                transaction_item = New TransactionDetailInvoiceList


                dtCurrentInvoice = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), "SELECT * FROM invoice WHERE invoice_id = '" & fp_SqlText(strInvoiceID) & "'")

                tran.trans_id = Guid.NewGuid
                tran.clc_retainer = 0
                tran.clc_credit = 0
                tran.clc_payment = 0
                tran.clc_refund = 0

                ' A text that fails to parse leaves the amount at 0.
                Decimal.TryParse(txtRetApply.Text, tran.amount)
                tran.clc_transaction_type = "Retainer"
                tran.clc_retainer = tran.amount
                tran.flag_payment = 0
                tran.flag_payment_to_retainer = 0
                tran.flag_credit = 0
                tran.flag_refund = 0

                Decimal.TryParse(txtRetAvail.Text, tran.clc_retainer_balance)

                tran.clc_amount_remaining = 0
                tran.created_by_id = New Guid(Session("gs_user_id").ToString)
                tran.cl_client_id = 1
                tran.transaction_date = Now.Date

                tran.InvoiceCollection = New List(Of Invoice)

                tran.InvoiceCollection.Add(Invoice.convertToInvoice(dtCurrentInvoice.Rows(0)))
                tran.AfecttedInvoices = tran.InvoiceCollection
                tran.helperInvocieFields = "invoice_id,invoice_number, invoice_date, invoice_amount, invoice_method, invoice_paid, invoice_remaining, flag_fully_paid"
                Decimal.TryParse(txtRetApply.Text, tran.amounttoapply)
                tran.flag_exported_to_accounting = 0
                tran.flag_retainer = 1
                tran.flag_payment_from_retainer = 1
                tran.create_date = Now.Date
                tran.Modify_date = Now.Date

                ' Applies the retainer to the first (and only) invoice in the collection, using
                ' available plus applied as the figure. For example, 100 available and 40 applied
                ' pass 140.
                transaction_item.applyToInvoice(tran.InvoiceCollection(0).invoice_id, CDec(Val(txtRetAvail.Text) + Val(txtRetApply.Text)), tran)
                tran.gf_save()

                'Make sure the invoice.flag_show_retainer is 1
                qry = "UPDATE invoice_options SET flag_show_retainer = 1 WHERE invoice_id = '" & fp_SqlText(strInvoiceID) & "'"
                ' Makes sure the retainer section is shown for this invoice.
                gf_ExecuteQuery(Session("cnGlobal"), qry)

                'update the invoices retainer balance and account balance due to negative affect on retainer draft
                qry = "UPDATE invoice SET retainer_payment_from= isnull(retainer_payment_from,0) + amount, retainer_balance = ISNULL(retainer_balance, 0) - amount, " _
                    + "account_balance = ISNULL(account_balance, 0) - amount FROM transaction_items " _
                    + "TI INNER JOIN invoice ON TI.invoice_id = invoice.invoice_id WHERE TI.invoice_id='" + fp_SqlText(strInvoiceID) + "' AND invoice_id_on IS NULL"
                ' For each transaction item on this invoice that has no invoice_id_on, adds its
                ' amount to retainer_payment_from and subtracts it from the retainer and account
                ' balances. This must run before the next statement, because that statement fills
                ' invoice_id_on, after which these items would no longer match.
                gf_ExecuteQuery(Session("cnGlobal"), qry)

                'Update invoice_id_on so report can display the transaction item correctly until finalization
                qry = "UPDATE transaction_items SET invoice_id_on = '" + fp_SqlText(strInvoiceID) + "' FROM transaction_items " + _
                    "TI WHERE TI.invoice_id='" + fp_SqlText(strInvoiceID) + "' AND invoice_id_on IS NULL"
                ' Once stamped, these items are excluded from the balance update above if it runs
                ' again.
                gf_ExecuteQuery(Session("cnGlobal"), qry)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills the available-retainer and invoice amount boxes for the current draft.
    ''' </summary>
    Private Sub fp_setRetainerCtrls()

        Dim decTransAmt As Decimal

        Dim tran As New Transaction(Guid.Parse(Session("pid").ToString), Guid.Parse(Session("clientid").ToString), CByte(Session("ol_client_id")))

        Dim retainerAmt As Decimal

        Dim qry As String
        Dim invoiceAmt As Decimal

        ' Totals the retainer payments for this project that were created after the current draft
        ' invoice's create date. The query returns 0 when there are none.
        qry = "SELECT ISNULL(SUM(ISNULL(amount, 0)), 0) FROM transaction_items TI WHERE flag_retainer_payment_to = 1 " _
            + "AND TI.project_id = '" + fp_SqlText(Session("pid").ToString) + "' AND TI.create_date > " _
            + "(SELECT create_date FROM invoice WHERE flag_draft=1 AND project_id = '" + fp_SqlText(Session("pid").ToString) + "')"

        decTransAmt = gf_ExecuteQueryScalar(qry, CType(Context.Session("cnGlobal"), SqlClient.SqlConnection))

        ' Uses the retainer balance held by the Transaction built for this project and client, or
        ' 0 when the balance has no value.
        txtRetAvail.Text = If(tran.clc_retainer_balance.HasValue, tran.clc_retainer_balance.Value, 0)

        If IsNumeric(txtRetAvail.Text) Then
            retainerAmt = CDec(txtRetAvail.Text)
        End If
        txtRetAvail.Text = Decimal.Round(retainerAmt, 2, MidpointRounding.AwayFromZero)
        ' If those later payments use up the balance, the box shows 0 and the invoice boxes are
        ' left as they were. For example, 50 available less 50 paid gives 0.
        If CDbl(txtRetAvail.Text) - decTransAmt <= 0 Then
            txtRetAvail.Text = 0
            Exit Sub
        End If

        ' qry is reused to hold the scalar result, which is the draft invoice's amount.
        qry = gf_ExecuteQueryScalar("SELECT invoice_amount FROM invoice WHERE project_id = '" + fp_SqlText(Session("pid").ToString) + "' AND flag_draft=1", CType(Context.Session("cnGlobal"), SqlClient.SqlConnection))
        If IsNumeric(qry) Then
            invoiceAmt = Decimal.Round(qry, 2, MidpointRounding.AwayFromZero)
            txtInvAmt.Text = invoiceAmt
            txtInvBal.Text = invoiceAmt
            txtRetApply.Text = 0
        End If

    End Sub
    ''' <summary>
    ''' Reads three date settings with an empty section name, formats each one for the culture, and
    ''' writes it to both a visible text box and a hidden field.
    ''' </summary>
    Private Sub fp_fillDates()
        Dim invoicedate, cutofenddate, cutofstartdate As String
        Dim settingSection As String
        Dim settingKey As String
        settingSection = ""
        settingKey = "INVOICEDATE"
        invoicedate = AOCulture.gf_ApplyDateFormat(mdlGlobalFunctions.gf_GetSettings(settingSection, settingKey))
        settingSection = ""
        settingKey = "CUTOFENDDATE"
        cutofenddate = AOCulture.gf_ApplyDateFormat(mdlGlobalFunctions.gf_GetSettings(settingSection, settingKey))
        settingSection = ""
        settingKey = "CUTOFSTARTDATE"
        cutofstartdate = AOCulture.gf_ApplyDateFormat(mdlGlobalFunctions.gf_GetSettings(settingSection, settingKey))

        hdncutofenddate.Value = cutofenddate
        hdninvoicedate.Value = invoicedate
        invoicedateTxt.Text = invoicedate
        cutofenddateTxt.Text = cutofenddate
        hdncutofstartdate.Value = cutofstartdate
        cutofstartdateTxt.Text = cutofstartdate
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. For example,
    ''' "O'Neil" becomes "O''Neil", and Nothing becomes "".
    ''' </summary>
    Private Function fp_SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

#End Region
End Class
