Imports System.Web
Imports System.Web.UI

''' <summary>
''' Page for viewing and saving one client's billing defaults, stored as a single invoice_defaults
''' row matched on the session's gs_ol_client value.
''' </summary>
Public Class BillingDefaults
    Inherits System.Web.UI.Page

#Region " Page setup "
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' If Session("ID") no longer matches the current session id, the page writes the expiry
        ' message and Response.End stops the request, so nothing below it runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields are registered on every request, postbacks included, unlike the
        ' filling steps below.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' The dropdowns are filled first because fp_fillControls sets SelectedValue on
        ' ddPaymentTerms and ddInvoiceTemplate, which needs their items already bound.
        If Not IsPostBack Then
            fp_fillDropdowns()
            fp_fillControls()
        End If

        If Not IsPostBack Then ' have to do the below for every page
            gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Defaults:BillingDefaults", "")
        End If
    End Sub
    ''' <summary>
    ''' Builds a new invoice_defaults object from the form, then inserts it or updates the client's
    ''' existing row, depending on the lookup below.
    ''' </summary>
    Protected Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        Dim oInvoiceDefaults = New invoice_defaults

        oInvoiceDefaults.invoice_number = txtInvNo.Text
        ' This stores the Guid of the chosen value-list item (vl_values_id), not a number of days.
        oInvoiceDefaults.payment_terms_days = Guid.Parse(ddPaymentTerms.SelectedItem.Value)
        ' In VB CInt(True) is -1, so Math.Abs turns checked into 1 and unchecked into 0.
        oInvoiceDefaults.slips_require_approval = Math.Abs(CInt(chkSlipRequire.Checked))
        oInvoiceDefaults.flag_show_header_footer = Math.Abs(CInt(chkShowBillingHeaderFooter.Checked))

        ' 0 means show the project balance and 1 the invoice total; fp_fillControls reads the same
        ' mapping back.
        if optShowProjectBalance.Checked Then oInvoiceDefaults.invoice_balance_due = 0 _
              else oInvoiceDefaults.invoice_balance_due = 1

        ' Empty boxes leave the property unset; text that is not numeric makes CType throw.
        If Not txtTimerRound.Text = "" Then oInvoiceDefaults.timer_round_to_minutes = CType(txtTimerRound.Text, Integer)

        If Not txtExpenseMarkup.Text = "" Then oInvoiceDefaults.expense_markup = CType(txtExpenseMarkup.Text, Double)
        oInvoiceDefaults.expense_markup_use_percent = CType(ddExpenseMarkup.SelectedItem.Value, Integer)
        If Not txtBillingEfficiency.Text = "" Then oInvoiceDefaults.billing_eff_target_prcnt = CType(txtBillingEfficiency.Text, Double)
        oInvoiceDefaults.billing_period_timespan = ddBillingPeriod.SelectedItem.Value

        ' invoice_report is set only when an item is selected and its value is non-empty.
        If Not ddInvoiceTemplate.SelectedItem Is Nothing Then
            If Not ddInvoiceTemplate.SelectedItem.Value & "" = "" _
                        Then oInvoiceDefaults.invoice_report = Guid.Parse(ddInvoiceTemplate.SelectedItem.Value)
        End If
        ' Output codes: PDF is 0, RTF is 1, and anything else becomes 2, the viewer, matching how
        ' fp_fillControls restores them.
        If optPDF.Checked Then
            oInvoiceDefaults.pref_invoice_output = 0
        ElseIf optRTF.Checked Then
            oInvoiceDefaults.pref_invoice_output = 1
        Else
            oInvoiceDefaults.pref_invoice_output = 2
        End If

        oInvoiceDefaults.invoices_path_mac = txtInvoicePathMAC.Text
        oInvoiceDefaults.invoices_path_pc = txtInvoicePathPC.Text

        Dim sSQL As String
        sSQL = "SELECT invoice_defaults_id FROM invoice_defaults WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        ' sSQL is reused to hold the returned invoice_defaults_id, or an empty string when there
        ' is no row.
        sSQL = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))

        ' With no existing row, a fresh Guid id and the client id are set before Insert; otherwise
        ' the found id is parsed and passed to Update.
        If sSQL = "" Then
            oInvoiceDefaults.ol_client_id = Session("gs_ol_client")
            oInvoiceDefaults.invoice_defaults_id = Guid.NewGuid 'Could use oInvoiceDefaults.Insert but returns the id update in progress
            oInvoiceDefaults.Insert()
        Else
            oInvoiceDefaults.Update(Guid.Parse(sSQL))
        End If
        ' Shows the confirmation in the browser once the postback finishes.
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

    End Sub
    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' sender and e are passed as Nothing, which cmdSave_Click never reads.
        cmdSave_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Only the first matching row is read; if there is none, every control keeps its initial
    ''' state.
    ''' </summary>
    Sub fp_fillControls()
        'Fill Data
        Dim dr As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM invoice_defaults WHERE ol_client_id = " & Session("gs_ol_client") & ";"

        dr = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        If Not dr Is Nothing Then
            If dr.Rows.Count > 0 Then
                txtInvNo.Text = dr.Rows(0).Item("invoice_number") & ""
                ddPaymentTerms.SelectedValue = dr.Rows(0).Item("payment_terms_days").ToString
                ' A DBNull slips_require_approval leaves the box unchecked.
                chkSlipRequire.Checked = If(IsDBNull(dr.Rows(0).Item("slips_require_approval")), False, dr.Rows(0).Item("slips_require_approval"))
                chkShowBillingHeaderFooter.Checked = dr.Rows(0).Item("flag_show_header_footer")

                ' Exactly one of the two balance options ends up checked.
                If dr.Rows(0).Item("invoice_balance_due") = 0 Then optShowProjectBalance.Checked = True : optShowInvoiceTotal.Checked = False _
                Else optShowProjectBalance.Checked = False : optShowInvoiceTotal.Checked = True

                ' Appending "" turns DBNull into an empty string, so missing values show as blank
                ' boxes or an empty selected value.
                txtTimerRound.Text = dr.Rows(0).Item("timer_round_to_minutes") & ""
                txtExpenseMarkup.Text = dr.Rows(0).Item("expense_markup") & ""
                ddExpenseMarkup.SelectedValue = dr.Rows(0).Item("expense_markup_use_percent") & ""
                txtBillingEfficiency.Text = dr.Rows(0).Item("billing_eff_target_prcnt") & ""
                ddBillingPeriod.SelectedValue = dr.Rows(0).Item("billing_period_timespan") & ""
                If dr.Rows(0).Item("invoice_report").ToString <> "" Then ddInvoiceTemplate.SelectedValue = dr.Rows(0).Item("invoice_report").ToString
                ' For example, a stored 1 gives "1", so RTF is checked; a null gives "", which
                ' falls through to the viewer.
                If dr.Rows(0).Item("pref_invoice_output") & "" = "0" Then optPDF.Checked = True : optRTF.Checked = False : optViewer.Checked = False _
                Else If dr.Rows(0).Item("pref_invoice_output") & "" = "1" Then optPDF.Checked = False : optRTF.Checked = True : optViewer.Checked = False _
                Else optPDF.Checked = False : optRTF.Checked = False : optViewer.Checked = True 'default is 2 which will be viewer

                txtInvoicePathMAC.Text = dr.Rows(0).Item("invoices_path_mac") & ""
                txtInvoicePathPC.Text = dr.Rows(0).Item("invoices_path_pc") & ""

            End If
        End If
    End Sub
    Sub fp_fillDropdowns()
        Dim dr As DataTable
        Dim sSQL As String

        'Fill Paytment terms dropdown 
        sSQL = "SELECT vl_values_id, description FROM value_lists_values WHERE  ISNUMERIC(description)=1 and vl_id = 6 order by cast( description as float )"

        dr = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)
        ddPaymentTerms.DataSource = dr
        ddPaymentTerms.DataValueField = "vl_values_id"
        ddPaymentTerms.DataTextField = "description"
        ddPaymentTerms.DataBind()

        gp_FillTemplateDD(ddInvoiceTemplate)
    End Sub
    ''' <summary>
    ''' In HOST mode no click handler is added. Otherwise the admin page URL from strAdminPage has
    ''' its page name swapped for frmOtherSettings.aspx. The application's physical path, with
    ''' backslashes turned into forward slashes and /Setting/ appended, is added as SettingPath.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim sPageName As String = String.Empty
        If HttpContext.Current.Session("Mode") = ("HOST") Then
        Else
            sPageName = HttpContext.Current.Session("strAdminPage").ToString.Replace("frmStartupOptions.aspx", "frmOtherSettings.aspx?Mode=SavePrefInvoicePaths&DataProviderType=SQL")
            ImgPC.Attributes.Add("onclick", "javascript:OpenCustomizedPage('" & sPageName & "&sfromPage=Preferences&SettingPath=" & Server.MapPath(Request.ApplicationPath).Replace("\", "/") & "/Setting/','frmOtherSettings','status=1,top=20,left=70,toolbar=0,width=850,height=650,scrollbars=1,resizable=1');")
        End If
    End Sub

#End Region

End Class
