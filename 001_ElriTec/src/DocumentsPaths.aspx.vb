' Shows and saves the session client's Mac and Windows document storage and link paths and a
' legacy invoices path. On first load, and on a postback whose source is "ReloadPage",
' fp_fillControls fills the text boxes from the preferences and invoice_defaults rows for
' Session("gs_ol_client"). Saving writes the invoices path with a direct UPDATE, then inserts or
' updates the preferences row through the preferences object. PreRender points three browse
' buttons at a settings popup. Every query uses the connection held in Session("cnGlobal").
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.Data.SqlClient


Public Class DocumentsPaths
    Inherits Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the stored "ID" differs from the current SessionID, a timeout message is written
        ' and Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False 'to reset scroll position and avoid scrolling the new opened url
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields pass the product flavor and mode to client script.
        Call JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        Call JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            Call fp_fillControls()
        End If

        If Page.IsPostBack Then
            ' The form field named by postEventSourceID holds the postback source, and only the
            ' value "ReloadPage" refills the controls from the database.
            If Not IsNothing(Request.Form(postEventSourceID)) Then
                Select Case Request.Form(postEventSourceID).Trim
                    Case "ReloadPage"
                        Call fp_fillControls()
                End Select
            End If
        End If

        'Log page access
        If Not IsPostBack Then Call gf_SaveUserPageView(Me, SecModules.Preferances, "Paths:DocumentsPaths", "")
    End Sub

    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        Dim objpreferences As New preferences
        Dim sSQL As String

        objpreferences.doc_storage_path_mac = txtStoragePathMac.Text
        objpreferences.doc_storage_path_win = txtStoragePathWin.Text
        objpreferences.doc_link_path_mac = txtLinkPathMac.Text
        objpreferences.doc_link_path_win = txtLinkPathWin.Text

        ' Single quotes are doubled so the path stays inside the SQL literal, e.g. O'Brien becomes
        ' O''Brien.
        sSQL = "UPDATE invoice_defaults SET invoices_path_pc = '" & txtLegacyInvoices.Text.Replace("'", "''") & "' " & _
                "WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        Call gf_ExecuteQuery(CType(Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)

        sSQL = "SELECT pref_id FROM preferences WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        ' sSQL is reused to hold the existing pref_id as text, and an empty result means this
        ' client has no preferences row yet.
        sSQL = gf_ExecuteQueryScalar(sSQL, CType(Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))

        If sSQL = "" Then
            ' A new row gets a fresh Guid, and CInt throws if the session client value is not
            ' numeric.
            objpreferences.ol_client_id = CInt(Session("gs_ol_client"))
            objpreferences.pref_id = System.Guid.NewGuid
            Call objpreferences.Insert_preferences()
        Else
            ' Guid.Parse needs the returned pref_id text to be a valid GUID string and throws
            ' otherwise.
            Call objpreferences.Update_preferences(Guid.Parse(sSQL))
        End If

        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' The link shares the image button's logic, and passing Nothing works because the handler
        ' never reads sender or e.
        cmdSave_Click(Nothing, Nothing)
    End Sub

    Private Sub fp_fillControls()
        Dim sSQL As String
        Dim dtDataCombobox As DataTable

        sSQL = "SELECT doc_storage_path_win, doc_storage_path_mac, doc_link_path_win, doc_link_path_mac FROM [preferences] " & _
                "WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        dtDataCombobox = gf_GetDataTable2(CType(Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)

        ' Only the first row is read, and with no rows the text boxes keep whatever they already
        ' held.
        If Not dtDataCombobox Is Nothing AndAlso dtDataCombobox.Rows.Count > 0 Then
            txtStoragePathMac.Text = dtDataCombobox.Rows(0)("doc_storage_path_mac").ToString
            txtStoragePathWin.Text = dtDataCombobox.Rows(0)("doc_storage_path_win").ToString
            txtLinkPathMac.Text = dtDataCombobox.Rows(0)("doc_link_path_mac").ToString
            txtLinkPathWin.Text = dtDataCombobox.Rows(0)("doc_link_path_win").ToString
        End If

        sSQL = "SELECT invoices_path_pc from invoice_defaults WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        dtDataCombobox = gf_GetDataTable2(CType(Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sSQL)

        If Not dtDataCombobox Is Nothing AndAlso dtDataCombobox.Rows.Count > 0 Then
            txtLegacyInvoices.Text = dtDataCombobox.Rows(0)("invoices_path_pc").ToString
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim strSetting_Path As String = Web.HttpContext.Current.Server.MapPath(Web.HttpContext.Current.Request.ApplicationPath) & "/Setting/"
        ' Backslashes from the physical path become forward slashes so the path can be embedded in
        ' the popup URL string.
        strSetting_Path = strSetting_Path.Replace("\", "/")

        Dim strOtherSetting As String = String.Empty
        ' Session("strAdminPage") must be set, or ToString on Nothing throws, and its startup page
        ' name is swapped for the other-settings page with the document-path mode.
        strOtherSetting = Web.HttpContext.Current.Session("strAdminPage").ToString().Replace("frmStartupOptions.aspx", "frmOtherSettings.aspx?Mode=SavePrefDocPaths&DataProviderType=SQL")

        ' All three buttons open the same URL in the window named frmOtherSettings, so a later
        ' click reuses that window.
        btnStoragePathWin.Attributes.Add("onclick", "javascript:OpenCustomizedPage('" + strOtherSetting + "&sfromPage=Preferences&SettingPath=" + strSetting_Path + "','frmOtherSettings','status=1,top=20,left=70,toolbar=0,width=850,height=650,scrollbars=1,resizable=1');")
        btnLinkPathWin.Attributes.Add("onclick", "javascript:OpenCustomizedPage('" + strOtherSetting + "&sfromPage=Preferences&SettingPath=" + strSetting_Path + "','frmOtherSettings','status=1,top=20,left=70,toolbar=0,width=850,height=650,scrollbars=1,resizable=1');")
        btnLinkLegacyInvoices.Attributes.Add("onclick", "javascript:OpenCustomizedPage('" + strOtherSetting + "&sfromPage=Preferences&SettingPath=" + strSetting_Path + "','frmOtherSettings','status=1,top=20,left=70,toolbar=0,width=850,height=650,scrollbars=1,resizable=1');")
    End Sub
End Class
