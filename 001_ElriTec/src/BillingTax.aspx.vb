' Lets a client edit its tax settings: tax ID numbers, one tax method (flat rate, two rates, slip
' specific or no tax), and per-job-code tax choices stored in pref_job_codes. On first load the
' client's single tax row fills every method's fields, then the method handler shows the matching
' panel and binds its grid. Saving writes the tax row, inserting it if the client has none, then
' writes only the grid rows marked as changed in the browser. Header rates are shown as percents
' but stored as fractions; slip grid rates are stored as whole percents.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class BillingTax
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session ID that differs from the one stored at login ends the request here, so nothing
        ' below runs for an expired session.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not IsPostBack Then
            fp_fillControls()
            ' Runs the method handler directly after the fields are filled, so the panel and grid
            ' for the stored method show on first load.
            ddTaxMethod_SelectedIndexChanged(Nothing, Nothing)
        End If
        ' Records the page view only on the initial request, not on each postback.
        If Not IsPostBack Then AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Tax:BillingTax", "")
    End Sub

    Protected Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        Dim oRecord As New tax
        Dim dblRate As String
        With oRecord
            .federal_tax_id_number = txtFederalTaxIDNo.Text
            .state_tax_id_number = txtStateTaxIDNo.Text
            .tax_method = ddTaxMethod.SelectedItem.Value
            If ddTaxMethod.SelectedValue = "flat_rate" Then
                .tax_label1 = txtFlatRateLabel.Text
                dblRate = txtFlatRateRate.Text.Replace("%", "")
                ' Strips "%" and turns a percent into a fraction: "7.5%" becomes "7.5", then 7.5 /
                ' 100 = 0.075. Blank or non-numeric text stores 0.
                .flat_rate_percent = If(IsNumeric(dblRate), dblRate / 100, 0)
            ElseIf ddTaxMethod.SelectedValue = "two_rates" Then
                .tax_label1 = txtTwoRatesLabel1.Text
                .tax_label2 = txtTwoRatesLabel2.Text
                Dim dblRate1, dblRate2 As String
                dblRate1 = txtTwoRatesRate1.Text.Replace("%", "")
                dblRate2 = txtTwoRatesRate2.Text.Replace("%", "")
                .rate1_percent = If(IsNumeric(dblRate1), dblRate1 / 100, 0)
                .rate2_percent = If(IsNumeric(dblRate2), dblRate2 / 100, 0)
            ElseIf ddTaxMethod.SelectedValue = "slip_specific" Then
                .tax_label1 = txtSlipLabel1.Text
                .tax_label2 = txtSlipLabel2.Text
                Dim dblTimeSlip, dblExpenseSlip As String
                dblTimeSlip = txtSlipRate1.Text.Replace("%", "")
                dblExpenseSlip = txtSlipRate2.Text.Replace("%", "")
                .time_slip_rate_percent = If(IsNumeric(dblTimeSlip), dblTimeSlip / 100, 0)
                .expense_slip_rate_percent = If(IsNumeric(dblExpenseSlip), dblExpenseSlip / 100, 0)
                .time_slip_rate_is_default = chkSlipDefault1.Checked
                .expense_slip_rate_is_default = chkSlipDefault2.Checked
            End If
            Dim sSQL As String = "SELECT tax_id FROM tax WHERE ol_client_id = '" & CInt(Session("gs_ol_client")) & "';"
            ' One tax row per client. An empty lookup result inserts a new row under a fresh Guid;
            ' otherwise the found tax_id is parsed and that row is updated.
            Dim sGUID As String = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
            If sGUID = "" Then
                .ol_client_id = Session("gs_ol_client")
                .tax_id = Guid.NewGuid
                .Insert_tax()
            Else
                .Update_tax(Guid.Parse(sGUID))
            End If
        End With
        ' Picks the grid by the dropdown's position, not its value. Reordering the dropdown items
        ' changes which grid gets saved.
        If ddTaxMethod.SelectedIndex = 2 Then
            With New pref_job_codes
                For idx As Integer = 0 To (gridExpense.Items.Count - 1)
                    ' The hidden field is set in the browser by fpSetRowChangedState, which the
                    ' ItemDataBound handlers attach. Only flagged rows are written, and the flag
                    ' is cleared so a later save skips them. Appending "" turns a missing value
                    ' into an empty string.
                    If (CType(gridExpense.Items(idx).FindControl("hdnRowChanged"), HiddenField).Value & "") = "RowChanged" Then
                        CType(gridExpense.Items(idx).FindControl("hdnRowChanged"), HiddenField).Value = ""
                        ' CInt(True) is -1 in VB, so Math.Abs stores 1 for checked and 0 for
                        ' unchecked.
                        .use_tax_rate_1 = Math.Abs(CInt(CType(gridExpense.Items(idx).FindControl("chkTaxRate1"), CheckBox).Checked))
                        .use_tax_rate_2 = Math.Abs(CInt(CType(gridExpense.Items(idx).FindControl("chkTaxRate2"), CheckBox).Checked))
                        ' Expects the first cell to hold the row's pref_job_code_id as text. The
                        ' bind query selects that column first.
                        .Update_pref_job_codes(Guid.Parse(gridExpense.Items(idx).Cells(0).Text))
                    End If
                Next
            End With
            ' Rebinds so the grid shows what was just saved.
            bindExpenseGrid()
        ElseIf ddTaxMethod.SelectedIndex = 3 Then
            With New pref_job_codes
                For idx As Integer = 0 To (gridSlip.Items.Count - 1)
                    If (CType(gridSlip.Items(idx).FindControl("hdnRowChanged"), HiddenField).Value & "") = "RowChanged" Then
                        CType(gridSlip.Items(idx).FindControl("hdnRowChanged"), HiddenField).Value = ""
                        ' Grid rates are stored as whole percents, so "7.5%" becomes 7.5. Header
                        ' rates are stored as fractions. A blank or non-numeric entry stores 0,
                        ' as it does for the header rates.
                        Dim sSlipRate As String = CType(gridSlip.Items(idx).FindControl("txtTaxRate"), TextBox).Text.Replace("%", "")
                        .tax_rate_percent = If(IsNumeric(sSlipRate), CDbl(sSlipRate), 0)
                        .Update_pref_job_codes(Guid.Parse(gridSlip.Items(idx).Cells(0).Text))
                    End If
                Next
            End With
            ' Rebinding shows the stored whole percent through the SQL format, so 7.5 comes back
            ' as "7.50%".
            bindSlipGrid()
        End If

        ' Shows the confirmation in the browser after the postback. It runs even when the no-tax
        ' method saved only the header.
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs) Handles lnkSave.Click
        ' The link shares the image button's save logic. The handler never reads its arguments, so
        ' Nothing is passed.
        cmdSave_Click(Nothing, Nothing)
    End Sub

    Private Sub gridSlip_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridSlip.ItemDataBound
        ' Only data rows contain the rate textbox; header and footer rows are skipped.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Marks the row as changed when its rate text changes, so the save loop writes that
            ' row.
            CType(e.Item.FindControl("txtTaxRate"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
        End If
    End Sub

    Private Sub ddTaxMethod_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddTaxMethod.SelectedIndexChanged
        ' Hides every panel first, then shows the selected method's panels. Hidden panels are
        ' still rendered, so their fields keep their values across postbacks.
        pnlFlatRate.Style.Add("display", "none")
        pnlTwoRates.Style.Add("display", "none")
        pnlGridTwoRates.Style.Add("display", "none")
        pnlGridSlip.Style.Add("display", "none")
        pnlSlip.Style.Add("display", "none")
        If ddTaxMethod.SelectedValue = "two_rates" Then
            pnlTwoRates.Style.Add("display", "block")
            pnlGridTwoRates.Style.Add("display", "block")
            ' The two-rates grid is bound only when that method is shown; the save path rebinds it
            ' separately.
            bindExpenseGrid()
        ElseIf ddTaxMethod.SelectedValue = "slip_specific" Then
            pnlSlip.Style.Add("display", "block")
            pnlGridSlip.Style.Add("display", "block")
            bindSlipGrid()
        ElseIf ddTaxMethod.SelectedValue = "flat_rate" Then
            pnlFlatRate.Style.Add("display", "block")
        ElseIf ddTaxMethod.SelectedValue = "no_tax" Then
            'do nothing
        End If
    End Sub

    Private Sub bindExpenseGrid()
        ' Returns every job code of the client with its two rate flags. The DataGrid's templates
        ' bind these to chkTaxRate1 and chkTaxRate2.
        Dim sSQL As String = "SELECT pref_job_code_id, [description], use_tax_rate_1, use_tax_rate_2 FROM [pref_job_codes] WHERE ol_client_id = " & CInt(Session("gs_ol_client")) & ";"
        Dim cn As SqlConnection = HttpContext.Current.Session("cnGlobal")
        Dim dt As DataTable = gf_GetDataTable2(cn, sSQL)
        gridExpense.DataSource = dt
        gridExpense.DataBind()
    End Sub

    Private Sub bindSlipGrid()
        ' Formats the whole-percent value to two decimals with a "%" suffix for display. The save
        ' path strips the "%" before parsing.
        Dim sSQL As String = "SELECT pref_job_code_id, [description], Cast(CONVERT(DECIMAL(10,2),tax_rate_percent) as varchar(100) ) + '%'" & _
                                " AS tax_rate_percent FROM [pref_job_codes] WHERE ol_client_id = " & CInt(Session("gs_ol_client")) & ";"
        Dim cn As SqlConnection = HttpContext.Current.Session("cnGlobal")
        Dim dt As DataTable = gf_GetDataTable2(cn, sSQL)
        gridSlip.DataSource = dt
        gridSlip.DataBind()
    End Sub

    Private Sub fp_fillControls()
        Dim sSQL As String
        sSQL = "SELECT [federal_tax_id_number], [state_tax_id_number], [tax_method], [tax_label1], [tax_label2]," & _
                " [rate1_percent], [rate2_percent], [flat_rate_percent], [time_slip_rate_percent], [expense_slip_rate_percent]," & _
                " [time_slip_rate_is_default], [expense_slip_rate_is_default]" & _
                " FROM tax WHERE ol_client_id = " & CInt(Session("gs_ol_client")) & ";"

        Dim cn As SqlConnection = HttpContext.Current.Session("cnGlobal")
        Dim dt As DataTable = gf_GetDataTable2(cn, sSQL)
        ' With no tax row for the client, all fields and the dropdown keep their initial values.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            txtFederalTaxIDNo.Text = dt.Rows(0)("federal_tax_id_number").ToString
            txtStateTaxIDNo.Text = dt.Rows(0)("state_tax_id_number").ToString
            ' Setting SelectedValue needs a dropdown item whose value matches the stored
            ' tax_method.
            ddTaxMethod.SelectedValue = dt.Rows(0)("tax_method").ToString
            txtFlatRateLabel.Text = dt.Rows(0)("tax_label1").ToString
            ' Fractions become display percents: 0.075 * 100 gives 7.5, shown as "7.5%". This
            ' matches the parse done on save.
            txtFlatRateRate.Text = (CDbl(dt.Rows(0)("flat_rate_percent").ToString) * 100) & "%"
            ' tax_label1 and tax_label2 fill the labels of every method, so switching method on
            ' screen still shows the saved labels.
            txtTwoRatesLabel1.Text = dt.Rows(0)("tax_label1").ToString
            txtTwoRatesLabel2.Text = dt.Rows(0)("tax_label2").ToString
            txtTwoRatesRate1.Text = (CDbl(dt.Rows(0)("rate1_percent").ToString) * 100) & "%"
            txtTwoRatesRate2.Text = (CDbl(dt.Rows(0)("rate2_percent").ToString) * 100) & "%"
            txtSlipLabel1.Text = dt.Rows(0)("tax_label1").ToString
            txtSlipLabel2.Text = dt.Rows(0)("tax_label2").ToString
            txtSlipRate1.Text = (CDbl(dt.Rows(0)("time_slip_rate_percent").ToString) * 100) & "%"
            txtSlipRate2.Text = (CDbl(dt.Rows(0)("expense_slip_rate_percent").ToString) * 100) & "%"
            ' CBool on the text form of the bit column, e.g. "True", sets the slip default
            ' checkboxes.
            chkSlipDefault1.Checked = CBool(dt.Rows(0)("time_slip_rate_is_default").ToString)
            chkSlipDefault2.Checked = CBool(dt.Rows(0)("expense_slip_rate_is_default").ToString)
        End If
    End Sub

    ''' <summary>
    ''' Converts a value to Boolean. A database null, or a value CBool cannot convert, gives False
    ''' instead of an exception.
    ''' </summary>
    Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then Return False
            Return CBool(objParam)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub gridExpense_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridExpense.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Checkboxes use onclick rather than onchange to flag the row. The effect is the same
            ' as the slip grid's textbox flag.
            CType(e.Item.FindControl("chkTaxRate1"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkTaxRate2"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")
        End If
    End Sub

End Class
