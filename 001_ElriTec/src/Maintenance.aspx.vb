Partial Public Class Maintenance
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Response.End stops the request here when the stored ID no longer matches the current
        ' session, for example after a new session replaces an expired one, so nothing below runs
        ' for such a request.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'This is to put the ao mode in Session variable in ViewState
        'So that when Session is expired we can reload the application with proper mode
        hdnAOMode.Value = Session("Mode")

        ' These hidden fields pass the product flavor name and product mode to client script on
        ' each load, postbacks included.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
    End Sub

    ''' <summary>
    ''' Runs six repair steps in a fixed order, and a failed step does not stop the later ones. Each
    ''' step appends one numbered line to sMessage, and any failure clears bolNoError.
    ''' </summary>
    Private Sub btnOptimize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOptimize.Click
        Dim bolNoError As Boolean = True
        Dim sMessage As String

        If DataRepaireUtility.gf_CheckProjectBill() Then
            sMessage = "1. Project Bill check successfull."
        Else
            sMessage = "1. Project Bill check not successfull."
            bolNoError = False
        End If

        ' The checkbox state is passed to the orphan removal call, so the user chooses whether
        ' documents are deleted along with the orphaned records.
        If DataRepaireUtility.gf_RemoveOrphanedRecords(chkDelDocs.Checked) Then
            ' VB has no escape sequences, so "\n" stays a literal backslash and n. Any line break
            ' in the alert depends on how Alert.Show emits the text.
            sMessage = sMessage & "\n2. Orphan record removal successfull."
        Else
            sMessage = sMessage & "\n2. Orphan record removal not successfull."
            bolNoError = False
        End If

        If DataRepaireUtility.gf_RepaireDashboardSetting() Then
            sMessage = sMessage & "\n3. Dashboard settings repair successfull."
        Else
            sMessage = sMessage & "\n3. Dashboard settings repair not successfull."
            bolNoError = False
        End If

        If DataRepaireUtility.gf_ResetInvoiceFullyPaid() Then
            sMessage = sMessage & "\n4. Invoice repair successfull."
        Else
            sMessage = sMessage & "\n4. Invoice repair not successfull."
            bolNoError = False
        End If

        If DataRepaireUtility.gf_RepairTimeEntries() Then
            sMessage = sMessage & "\n5. Time Entry repair successfull."
        Else
            sMessage = sMessage & "\n5. Time Entry repair not successfull."
            bolNoError = False
        End If

        If DataRepaireUtility.gf_SetDefaultInvoiceTemplates() Then
            sMessage = sMessage & "\n6. Default Invoice templates set successfull."
        Else
            sMessage = sMessage & "\n6. Default Invoice templates not set successfull."
            bolNoError = False
        End If

        ' The numbered report is shown only when some step failed. If only step 2 fails, all six
        ' lines appear, the five successes included. If all pass, only the short success text is
        ' shown.
        If bolNoError Then
            Alert.Show("Database optimized successfully")
        Else
            Alert.Show(sMessage)
        End If

    End Sub

    Private Sub btnRecAcct_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRecAcct.Click
        ' Account summaries are recalculated only from this separate button, never from the
        ' optimize run above.
        If DataRepaireUtility.gf_ReCalculateAccSumms() Then
            Alert.Show("Account summary recalculations done successfully.")
        Else
            Alert.Show("Account summary recalculations not successfull.")
        End If
    End Sub
End Class
