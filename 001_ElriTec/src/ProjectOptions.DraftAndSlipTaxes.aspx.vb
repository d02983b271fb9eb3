Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class ProjectOptions
    Inherits Page

#Region "Subs"

    Private Sub lnkDelDraft_Click(sender As Object, e As EventArgs) Handles lnkDelDraft.Click

        Dim rsRead As SqlDataReader
        Dim bSuccess As Boolean
        Dim oSql As New SQLNative

        'Delete draft invoice

        bSuccess = True

        Try

            'Chk for Draft Invoice
            Dim strSql As String = "SELECT invoice_id, alt_invoice_number from invoice " & "WHERE project_id = '" & Replace(Session("pid") & "", "'", "''") & "' AND flag_draft = 1"

            rsRead = oSql.ExecuteSqlReader(strSql)

            If rsRead.HasRows Then
                rsRead.Read()
                bSuccess = Invoice.deleteAnyInvoice(rsRead(0).ToString(), Session("pid").ToString(), Session("gs_ol_client").ToString(), True)
            End If

            'Read and Set current phase, status date

            lf_fillprojectPhase()

            If bSuccess Then
                'hide invoice controls
                hdnDraftExists.Value = 0
                lnkViewDraft.Visible = False
                lnkDelDraft.Visible = False
                lnkFinDraft.Visible = False
                lnkFinRetDraft.Visible = False
            End If

        Catch ex As Exception

        Finally
            If rsRead IsNot Nothing Then rsRead.Close()
            fp_fillDates()
        End Try

    End Sub

#End Region

#Region "functions"

    Protected Function fixnull(ByVal blnIn As Object) As Integer
        If IsDBNull(blnIn) Then
            Return 0
        Else
            Return CInt(blnIn)
        End If
    End Function

#End Region

#Region "drafting Control events-continue" 'continue

    'Continue-Recalculate taxes
    Protected Sub btntaxdone_Click(sender As Object, e As EventArgs) Handles btntaxdone.Click
        Dim taxValues() As String
        Dim dbSql As New SQLNative
        Dim dt As DataTable = New DataTable
        Dim dtadd As DataTable = New DataTable
        Dim taxrate1 As Decimal
        Dim taxrate2 As Decimal
        Dim taxtotal As Decimal
        Dim taxrow As DataRow
        Dim taxrow_add As DataRow
        Dim j As Integer
        Dim time_exp As Time_Expense
        Dim aList As ArrayList
        Dim strSql As String

        ReDim taxValues(5)
        aList = New ArrayList
        fp_SaveAll()
        Dim projbill As project_bill = New project_bill
        fp_SaveTaxDets(projbill)

        strSql = "SELECT tax_method, tax_rate1, tax_rate2, tax_rate_time, tax_rate_exp FROM project_bill" & " WHERE project_id = '" & Replace(Session("pid") & "", "'", "''") & "' AND ol_client_id = " & Session("gs_ol_client") & ""
        dt = dbSql.ExecuteSqlDatatable(strSql)

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                taxValues(0) = dt.Rows(0).Item(0).ToString 'store in array
                taxValues(1) = dt.Rows(0).Item(1).ToString
                taxValues(2) = dt.Rows(0).Item(2).ToString
                taxValues(3) = dt.Rows(0).Item(3).ToString
                taxValues(4) = dt.Rows(0).Item(4).ToString

                strSql = "SELECT PJC.project_job_code_id, PJC.tax_tworates_userate1, PJC.tax_tworates_userate2, PJC.tax_slipspecific_rate" & " FROM project_job_code PJC" & " WHERE project_id = '" & Replace(Session("pid") & "", "'", "''") & "'  AND ol_client_id = " & Session("gs_ol_client") & " "
                dtadd = dbSql.ExecuteSqlDatatable(strSql)

                strSql = "SELECT t.time_expense_id, t.tax1, t.tax2, t.charge_status_id, t.slip_type_id, t.rate_type_id, t.hours, t.bill_rate, t.flag_tax1, t.tax1, t.flag_tax2, t.tax2, t.total, t.job_code_id FROM time_expense t" &
                    " WHERE project_id = '" & Replace(Session("pid") & "", "'", "''") & "'  AND ol_client_id = " & Session("gs_ol_client") & " AND " &
                    "(completion_image LIKE '%slip_complete%' OR completion_image LIKE '%slip_approved%' OR completion_image LIKE '%slip_incomplete.png%')"
                dt = dbSql.ExecuteSqlDatatable(strSql)

                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then

                        For j = 0 To dt.Rows.Count - 1
                            taxrow = dt.Rows(j)
                            time_exp = New Time_Expense
                            taxtotal = 0
                            If IsNumeric(taxValues(1)) Then
                                taxrate1 = CDec(taxValues(1))
                            Else
                                taxrate1 = IIf(IsNumeric(taxrow("tax1").ToString), taxrow("tax1"), 0)
                            End If

                            If IsNumeric(taxValues(2)) Then
                                taxrate2 = CDec(taxValues(2))
                            Else
                                taxrate2 = IIf(IsNumeric(taxrow("tax2").ToString), taxrow("tax2"), 0)
                            End If


                            Select Case taxValues(0)
                                Case "no_tax" 'no tax
                                    time_exp.tax1 = 0
                                    time_exp.tax2 = 0
                                    time_exp.flag_tax1 = 0
                                    time_exp.flag_tax2 = 0
                                    aList.Add("tax1")
                                    aList.Add("tax2")
                                    aList.Add("flag_tax1")
                                    aList.Add("flag_tax2")
                                Case "flat_rate"
                                    time_exp.tax1 = taxrate1
                                    time_exp.flag_tax1 = 1
                                    time_exp.flag_tax2 = 0
                                    aList.Add("tax1")
                                    aList.Add("flag_tax1")
                                    aList.Add("flag_tax2")
                                Case "slip_specific"
                                    'This part of code gets executed wrongly if job_code_id is null, so check for that
                                    If dtadd.Select("project_job_code_id = '" & taxrow("job_code_id").ToString & "'").Length = 0 Then
                                        Continue For
                                    End If
                                    taxrow_add = dtadd.Select("project_job_code_id = '" & taxrow("job_code_id").ToString & "'")(0)
                                    If IsNumeric(taxrow_add("tax_slipspecific_rate") & "") AndAlso taxrow_add("tax_slipspecific_rate") > 0 Then
                                        'set slip specfic rate if not null
                                        time_exp.tax1 = taxrow_add("tax_slipspecific_rate")
                                    Else
                                        'set value based on slip_type_id
                                        If taxrow("slip_type_id") & "" = 1 Then
                                            time_exp.tax1 = IIf(IsNumeric(taxValues(3)), taxValues(3), 0)
                                        Else
                                            time_exp.tax1 = IIf(IsNumeric(taxValues(4)), taxValues(4), 0)
                                        End If
                                    End If
                                    time_exp.tax2 = 0
                                    time_exp.flag_tax1 = 1
                                    time_exp.flag_tax2 = 0
                                    aList.Add("tax1")
                                    aList.Add("tax2")
                                    aList.Add("flag_tax1")
                                    aList.Add("flag_tax2")

                                Case "two_rates"
                                    'This part of code gets executed wrongly if job_code_id is null, so check for that
                                    If IsDBNull(taxrow("job_code_id")) OrElse taxrow("job_code_id") = Nothing OrElse dtadd.Select("project_job_code_id = '" & taxrow("job_code_id").ToString & "'").Length = 0 Then
                                        Continue For
                                    End If
                                    taxrow_add = dtadd.Select("project_job_code_id = '" & taxrow("job_code_id").ToString & "'")(0)
                                    If taxrow_add("tax_tworates_userate1") = 1 Then
                                        time_exp.tax1 = taxrate1
                                        time_exp.flag_tax1 = 1
                                    Else
                                        time_exp.tax1 = 0
                                        time_exp.flag_tax1 = 0
                                    End If

                                    If taxrow_add("tax_tworates_userate2") = 1 Then
                                        time_exp.tax2 = taxrate2
                                        time_exp.flag_tax2 = 1
                                    Else
                                        time_exp.tax2 = 0
                                        time_exp.flag_tax2 = 0
                                    End If
                                    aList.Add("tax1")
                                    aList.Add("tax2")
                                    aList.Add("flag_tax1")
                                    aList.Add("flag_tax2")

                            End Select

                            'set total
                            If taxrow("charge_status_id") = 0 And taxrow("slip_type_id") = 1 Then
                                'hold($0.00)
                                time_exp.total = 0
                                taxtotal = 0
                            ElseIf taxrow("rate_type_id") & "" <> "" AndAlso taxrow("rate_type_id") = 1 And taxrow("hours") & "" <> "" And taxrow("bill_rate") & "" <> "" Then
                                'hours * bill_rate
                                time_exp.total = taxrow("hours") * taxrow("bill_rate")
                            ElseIf taxrow("rate_type_id") & "" <> "" AndAlso taxrow("rate_type_id") = 2 And taxrow("bill_rate") & "" <> "" Then
                                'bill_rate
                                time_exp.total = taxrow("bill_rate")
                            Else
                                'keep original
                                time_exp.total = taxrow("total")
                            End If
                            aList.Add("total")

                            'set total_with_tax
                            If taxrow("flag_tax1") & "" <> "" And taxrow("tax1") & "" <> "" And (taxValues(0) & "" <> "" And taxValues(0) & "" <> "no_tax") Then
                                taxtotal = time_exp.tax1 * time_exp.total
                            End If
                            If taxrow("flag_tax2") & "" <> "" And taxrow("tax2") & "" <> "" And taxValues(0) & "" <> "" AndAlso taxValues(0) & "" <> "no_tax" Then
                                taxtotal += time_exp.tax2 * time_exp.total
                            End If
                            time_exp.total_with_tax = time_exp.total + taxtotal
                            aList.Add("total_with_tax")
                            'set tax_method
                            time_exp.tax_method = taxValues(0)
                            aList.Add("tax_method")

                            time_exp.time_expense_id = taxrow("time_expense_id")
                            aList.Add("time_expense_id")
                            time_exp.ParamList = aList

                            time_exp.CreateUpdateTimeExpense(True, False)

                            taxrow = Nothing
                        Next
                    End If
                End If
            End If
        End If

    End Sub

    'Continue -Draft invoice event
    Private Sub btnContinue_Click(sender As Object, e As EventArgs) Handles btnContinue.Click

        Dim purpose As String = "Project Balance"
        Dim cutoffFlag As Boolean = False
        Dim cutoffDate As Date
        Dim draftInvoice As Invoice = New Invoice
        Dim iResult As Integer

        Dim draftInvNumber As String

        fp_SaveAll()

        If cutofstartdateTxt.Text.Trim <> "" Then
            cutoffFlag = True
            cutoffDate = AOCulture.gf_ConvertToSystemDate(hdncutofstartdate.Value)
        Else
            cutoffDate = CDate("01/01/2000")
        End If

        If showinvoicetotalRdo.Checked Then
            purpose = "Invoice Total"
        End If

        draftInvoice.invoice_message = invoicemessageTxt.Text.Trim
        draftInvoice.invoice_title = invoicetitleTxt.Text.Trim
        If Not IsNumeric(hourlyAmountTxb.Text) Then
            hourlyAmountTxb.Text = 0
        End If
        If Not IsNumeric(hourlySlpAdjLst.Text) Then
            hourlySlpAdjLst.Text = 0
        End If

        If Not IsNumeric(expmarkupTxb.Text.Trim) Then
            expmarkupTxb.Text = 0
        End If

        draftInvoice.project_id = Guid.Parse(Session("pid").ToString)
        draftInvoice.ol_client_id = Session("gs_ol_client")
        draftInvoice.cutOffStart = cutoffDate
        draftInvoice.cutOffEnd = AOCulture.gf_ConvertToSystemDate(hdncutofenddate.Value)
        draftInvoice.invoice_date = AOCulture.gf_ConvertToSystemDate(hdninvoicedate.Value) ' Put in Inv Date Here
        draftInvoice.invoice_method = InvoiceMethodLst.SelectedItem.ToString
        draftInvoice.user_id = Guid.Parse(Session("gs_user_id").ToString)
        draftInvoice.expense_markup_by = pmarkupLst.SelectedValue
        If pmarkupLst.SelectedValue = 0 And IsNumeric(expmarkupTxb.Text.Trim()) Then
            draftInvoice.expenseMarkup = expmarkupTxb.Text.Trim / 100
        Else
            draftInvoice.expenseMarkup = expmarkupTxb.Text.Trim 'Hidden Expense %
        End If
        draftInvoice.timeShow = invoicetimeslipChk.Checked
        draftInvoice.expenseShow = invoiceexpenceChk.Checked

        Select Case draftInvoice.invoice_method
            Case "Stipulated Sum"
                draftInvoice.adjustmentMethod = ssAdjLst.SelectedValue 'ssType
                draftInvoice.adjustmentBy = ssAdjbyLst.SelectedItem.ToString
                draftInvoice.adjustmentApplyTo = ssApplytoLst.SelectedValue
                draftInvoice.adjustmentValue = IIf(IsNumeric(ssAdjTxb.Text.Trim), ssAdjTxb.Text.Trim, 0)
                draftInvoice.cap = 0
                draftInvoice.capAmount = 0

            Case "Multiple of DSE/DPE"
                draftInvoice.adjustmentBy = modAdjbyLst.SelectedItem.ToString
                draftInvoice.adjustmentMethod = modAdjLst.SelectedValue
                draftInvoice.adjustmentApplyTo = modApplytoLst.SelectedValue
                draftInvoice.adjustmentValue = IIf(IsNumeric(modAdjVal.Text.Trim), modAdjVal.Text.Trim, 0)
                draftInvoice.cap = modcapChk.Checked * -1
                draftInvoice.capAmount = IIf(IsNumeric(modAmountTxb.Text.Trim), modAmountTxb.Text.Trim, 0)
                draftInvoice.dpesMult = IIf(IsNumeric(modrateTxb.Text.Trim), modrateTxb.Text.Trim, 0)
                draftInvoice.dpesType = modLst.SelectedItem.ToString

            Case "Percent of Construction"
                draftInvoice.adjustmentMethod = pocAdjLst.SelectedValue
                draftInvoice.adjustmentBy = pocAdjbyLst.SelectedItem.ToString
                draftInvoice.adjustmentApplyTo = pocApplyLst.SelectedValue
                draftInvoice.adjustmentValue = IIf(IsNumeric(pocAdjTxb.Text.Trim), pocAdjTxb.Text.Trim, 0)
                draftInvoice.cap = 0
                draftInvoice.capAmount = 0

            Case "Unit Cost"
                draftInvoice.adjustmentMethod = ucAdjLst.SelectedValue
                draftInvoice.adjustmentBy = unitcostAdjbyLst.SelectedItem.ToString
                draftInvoice.adjustmentApplyTo = unitcostApplyLst.SelectedValue
                draftInvoice.adjustmentValue = IIf(IsNumeric(unitcostAdjTxt.Text.Trim), unitcostAdjTxt.Text.Trim, 0)
                draftInvoice.cap = 0
                draftInvoice.capAmount = 0

            Case Else
                draftInvoice.adjustmentBy = hourlyAdjbyLst.SelectedItem.ToString
                draftInvoice.adjustmentMethod = hourlySlpAdjLst.SelectedValue
                draftInvoice.adjustmentApplyTo = hourlyApplytoLst.SelectedValue
                draftInvoice.adjustmentValue = IIf(IsNumeric(hourlyAdjTxb.Text.Trim), hourlyAdjTxb.Text.Trim, 0)
                draftInvoice.cap = hourlyCapChk.Checked * -1
                draftInvoice.capAmount = IIf(IsNumeric(hourlyAmountTxb.Text.Trim), hourlyAmountTxb.Text.Trim, 0)

        End Select

        draftInvNumber = ""

        If hdnPermitted.Value = String.Empty Then
            hdnPermitted.Value = False
        End If

        If hdnCustInvNo.Value <> hdnInvNo.Value Then
            Invoice.invoiceNumber_decrement(hdnInvNo.Value)
        End If

        draftInvoice.alt_invoice_number = hdnCustInvNo.Value

        iResult = Invoice.gf_CreateInvoice(True, draftInvoice, cutoffFlag, showretainerChk.Checked, showprojectbalanceRdo.Checked * -1, draftInvNumber, CBool(hdnPermitted.Value), True)

        hdnDraftInvNo.Value = draftInvNumber 'Set Draft Invoice number to hidden variable
        fp_setRetainerCtrls()

        If iResult = 0 Then
            'Created fine
            hdnDraftExists.Value = 1
            lnkViewDraft.Visible = True
            lnkDelDraft.Visible = True
            lnkFinDraft.Visible = True
            fp_setRetainerCtrls()
            If IsNumeric(txtRetAvail.Text) Then
                If txtRetAvail.Text > 0 Then
                    lnkFinRetDraft.Visible = True
                End If
            End If
            lf_fillprojectPhase()
            'Open PROJECT PREVIEW WINDOW for General Drafting tab
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "<script language=Javascript>window.open('" + "../ReportCenter/Reportview.aspx?SessionName=" + Chr(34) + "','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")

        ElseIf iResult = 1 Then
            'already exists
            Alert.Show("Draft Invoice already there")
            lnkViewDraft.Visible = True
            lnkDelDraft.Visible = True
            lnkFinDraft.Visible = True
            If IsNumeric(txtRetAvail.Text) Then
                If txtRetAvail.Text > 0 Then
                    lnkFinRetDraft.Visible = True
                End If
            End If

        ElseIf iResult = 4 Then
            'Project has been selected, but not Client, return and ask them to check
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "sDialog = 4;", True)

        ElseIf iResult = 5 Then
            ' taxes not defined correctly
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "sDialog = 5;", True)

        ElseIf iResult = 6 Then
            ' there is invalid data in the system.  please contact your administrator
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "sDialog = 6;", True)

        ElseIf iResult = 7 Then
            'there are no invoicable time sips for this selection
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "sDialog = 7;", True)

        End If

    End Sub

#End Region

End Class
