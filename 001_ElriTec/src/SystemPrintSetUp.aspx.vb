' Edits the current client's printer preferences, which are the standard paper, label and envelope
' choices, plus a stored inline-report print setting. On first load the label and envelope lists
' are filled from document templates before the client's saved row is read, so the saved titles
' can be matched against existing items. Saving copies the three selected texts into a
' preferences_printer object, then inserts a new row or updates the client's existing one. The
' link-style save calls the same handler and, once it returns, shows a confirmation and resets a
' hidden flag.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Public Class SystemPrintSetUp
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot) : Response.End()
        End If
        ' This value is refreshed from the session mode on every request, postbacks included.
        hdnAOMode.Value = CStr(Session("Mode"))

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            fp_FillStandardLabelDropdown()
            fp_FillStandardEnvelopDropdown()
            fp_SelectInDropdowns()
            ' A missing setting defaults to "0", which CBool reads as False, while a stored "-1"
            ' reads as True.
            chkReportPrint.Checked = CBool(gf_GetSettings("Preferences", "PrintInlineReport", CStr(0), "String"))
        End If

        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Print:SystemPrintSetUp", "")
        End If
    End Sub

    Private Sub fp_SelectInDropdowns()

        Dim data As DataTable
        ' Single quotes in the client value are doubled before it is placed in the literal. Only
        ' the first row is read, and with no row the lists keep their first items selected.
        data = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), "SELECT * FROM preferences_printer WHERE ol_client_id = '" & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';")

        If Not data Is Nothing Then
            If data.Rows.Count > 0 Then
                ddStandardPaper.SelectedValue = data.Rows(0).Item("standard_paper").ToString()
                ddStandardLabel.SelectedValue = data.Rows(0).Item("standard_label").ToString()
                ddStandardEnvelope.SelectedValue = data.Rows(0).Item("standard_envelope").ToString
            End If
        End If
    End Sub

    Private Sub fp_FillStandardLabelDropdown()
        Dim lsSQL As String
        Dim lid As Guid = Guid.Empty

        lsSQL = "SELECT pref_document_template.pref_document_template_id, pref_document_template.file_title"
        ' The table is joined to itself, with parent_doc as the folder row. Only typed templates
        ' whose parent is the system folder titled 'Labels' are listed.
        lsSQL = lsSQL & " FROM pref_document_template, pref_document_template as parent_doc "
        lsSQL = lsSQL & " WHERE (pref_document_template.pref_document_type_id Is Not NULL)"
        lsSQL = lsSQL & " AND pref_document_template.parent_id = parent_doc.pref_document_template_id AND parent_doc.is_system_folder =1 AND parent_doc.file_title = 'Labels' ;"

        ' Value and text are both the title, so the text saved by cmdSave_Click is the same string
        ' that fp_SelectInDropdowns later matches as a value.
        ddStandardLabel.DataValueField = "file_title"
        ddStandardLabel.DataTextField = "file_title"
        ddStandardLabel.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSQL)
        ddStandardLabel.DataBind()
    End Sub
    Private Sub fp_FillStandardEnvelopDropdown()
        Dim lsSQL As String
        Dim lid As Guid = Guid.Empty

        lsSQL = "SELECT pref_document_template.pref_document_template_id, pref_document_template.file_title"
        lsSQL = lsSQL & " FROM pref_document_template, pref_document_template as parent_doc "
        lsSQL = lsSQL & " WHERE (pref_document_template.pref_document_type_id Is Not NULL)"
        lsSQL = lsSQL & " AND pref_document_template.parent_id = parent_doc.pref_document_template_id AND parent_doc.is_system_folder =1 AND parent_doc.file_title = 'Envelopes' ;"

        ddStandardEnvelope.DataValueField = "file_title"
        ddStandardEnvelope.DataTextField = "file_title"
        ddStandardEnvelope.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSQL)
        ddStandardEnvelope.DataBind()
    End Sub

    Protected Sub cmdSave_Click(sender As Object, e As ImageClickEventArgs) Handles cmdSave.Click

        Dim lo_Printer As New preferences_printer
        Dim lsSQL As String
        Dim lsId As String

        ' An empty label or envelope list leaves that choice unset. A failing lookup, insert or
        ' update raises its error to the caller, so the inline-report setting below is not written.
        On Error Resume Next

        lo_Printer.standard_paper = ddStandardPaper.SelectedItem.Text
        lo_Printer.standard_label = ddStandardLabel.SelectedItem.Text
        lo_Printer.standard_envelope = ddStandardEnvelope.SelectedItem.Text
        On Error GoTo 0

        lsSQL = "SELECT preferences_printer_id FROM preferences_printer WHERE ol_client_id = '" & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';"
        lsId = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))

        ' An empty scalar means the client has no row yet, so one is created with a fresh GUID;
        ' otherwise the returned text is parsed back into the row's GUID key.
        If lsId = "" Then
            lo_Printer.ol_client_id = CInt(Session("gs_ol_client"))
            lo_Printer.preferences_printer_id = Guid.NewGuid
            lo_Printer.Insert_preferences_printer()
        Else
            lo_Printer.Update_preferences_printer(Guid.Parse(lsId))
        End If

        ' For example, a checked box gives CInt(True) = -1, which is stored as "-1", while an
        ' unchecked box stores "0".
        gf_WriteSettings("Preferences", "PrintInlineReport", CStr(CInt(chkReportPrint.Checked)))

    End Sub
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSave.Click
        ' The handler ignores its arguments, so Nothing is passed for both.
        cmdSave_Click(Nothing, Nothing)
        ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        hdnBufferState.Value = "0"

    End Sub

End Class
