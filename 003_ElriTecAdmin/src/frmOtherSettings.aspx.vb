Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Page for viewing and saving three folder paths: the templates folder, the project contacts
''' folder and the legacy invoices folder. On first load it fills the text boxes from defaults or
''' the database, and on save it writes them back to the preferences and invoice_defaults tables.
''' </summary>
Public Class frmOtherSettings
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' PreRender runs after Load and sets this property again to window.close, so this
        ' history-back script is not the one the button renders with.
        cmdCancel.OnClientClick = "javascript:window.history.go(-1);return false;"

        ' Set on every request, postbacks included, unlike everything inside the IsPostBack check
        ' below.
        lblVersion.Text = Session("ls_Version")

        Dim ls_sql, psDetails, pSettingPath As String

        If Not IsPostBack Then
            ' The settings file path is taken from the query string only when the session has none
            ' yet and the caller is the Preferences page. For example, SettingPath=C:\Cfg\ gives
            ' C:\Cfg\AO2014Setting.ini, so the query value must already end with a separator.
            If (Session("gs_SettingPath") Is Nothing) AndAlso (Request.QueryString("sfromPage") IsNot Nothing) AndAlso Request.QueryString("sfromPage") = "Preferences" AndAlso (Request.QueryString("SettingPath") IsNot Nothing) Then
                pSettingPath = Request.QueryString("SettingPath") + "AO2014Setting.ini"
                Session("gs_SettingPath") = pSettingPath
                ' The DirectoryInfo wraps the raw folder, not the ini file. Any failure while
                ' applying permissions is swallowed so the page still loads.
                Try
                    Dim dirInfo As New System.IO.DirectoryInfo(Request.QueryString("SettingPath"))
                    gp_ApplyFolderPermission(dirInfo)
                Catch ex As Exception

                End Try
            End If
            ' Blank, missing or ELRITEC in any case becomes ElriTec, and any other value becomes
            ' EngineerOffice. The session value and gs_ProductMode are kept in step because
            ' fp_GetSetPaths, Page_PreRender and cmdSave_Click all branch on gs_ProductMode, so
            ' this must run before them.
            HttpContext.Current.Session("ProductMode") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ProductMode", CType(HttpContext.Current.Session("gs_SettingPath"), String))
            If HttpContext.Current.Session("ProductMode") IsNot Nothing Then
                If ((HttpContext.Current.Session("ProductMode") = "")) OrElse CStr(HttpContext.Current.Session("ProductMode")).ToUpper = "ELRITEC" Then
                    HttpContext.Current.Session("ProductMode") = "ElriTec"
                    gs_ProductMode = "ElriTec"
                Else
                    HttpContext.Current.Session("ProductMode") = "EngineerOffice"
                    gs_ProductMode = "EngineerOffice"
                End If
            Else
                HttpContext.Current.Session("ProductMode") = "ElriTec"
                gs_ProductMode = "ElriTec"
            End If

            ' The shared connection is reopened when it is missing or not Open, before
            ' fp_GetSetPaths("open") queries through it.
            If (Session("cnGlobal") Is Nothing) OrElse (Not CType(HttpContext.Current.Session("cnGlobal"), SqlConnection).State = ConnectionState.Open) Then
                gp_cnGlobal(True)
            End If

            ' Only the SavePrefDocPaths and SavePrefInvoicePaths modes load stored paths; any
            ' other Mode leaves the text boxes as they are in the markup.
            If Request.QueryString("sfromPage") IsNot Nothing AndAlso Request.QueryString("sfromPage") = "Preferences" Then
                psDetails = Request.QueryString("Mode")
                If psDetails = "SavePrefDocPaths" OrElse psDetails = "SavePrefInvoicePaths" Then
                    Call fp_GetSetPaths("open")
                End If
            End If
            ' A missing mode becomes "", which matches no branch in fp_GetSetPaths, so the boxes
            ' stay unfilled. If both query conditions hold, this call runs after the one above and
            ' can overwrite its values.
            If Request.QueryString("requestfrom") IsNot Nothing AndAlso Request.QueryString("requestfrom").ToLower = "frmnewdatabase" Then
                psDetails = If(Request.QueryString("mode") IsNot Nothing, Request.QueryString("mode").ToLower, "")
                Call fp_GetSetPaths(psDetails)
            End If
            ' Called only on the first load, after ProductMode has been settled above.
            fp_AddControlAttributes()
        End If
    End Sub

    ''' <summary>
    ''' The expression &amp; "".Trim trims only the empty literal, so the third DisplayHelp argument
    ''' keeps its leading space, giving for example ' ElriTec'.
    ''' </summary>
    Private Sub fp_AddControlAttributes()
        '--- Add dynamic attributes
        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Preferences_-_Document_-_Path_Browse.htm',false,' " + HttpContext.Current.Session("ProductMode") & "".Trim & "');return false;")
        cmdHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Preferences_-_Document_-_Path_Browse.htm',false,' " + HttpContext.Current.Session("ProductMode") & "".Trim & "');return false;")
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included. Each browse button opens folderlist.aspx in a
    ''' popup named List_Form and passes in txtBox the id of the text box to fill, asking for a
    ''' folder selection with absolute paths.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        cmdBrowseTemplateLocation.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmOtherSettings&txtBox=txtTemplateLocation&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseDocLocationPath.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmOtherSettings&txtBox=txtProjContactLocation&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseLegacyInvoicesLocPath.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmOtherSettings&txtBox=txtLegacyInvoicesLoc&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdCancel.OnClientClick = "javascript:window.close(); return false;"
        ' In EngineerOffice mode the product name in the tip text is swapped, so the markup text
        ' is expected to contain "ElriTec".
        If gs_ProductMode.ToUpper = "ENGINEEROFFICE" Then
            lblPathTip.Text = lblPathTip.Text.Replace("ElriTec", gs_ProductMode)
        End If
    End Sub

    ''' <summary>
    ''' The default root uses the drive of the application folder. For example, Server.MapPath(".")
    ''' = D:\inetpub\site gives "D:" &amp; "/ElriTecData/2014", which becomes D:\ElriTecData\2014.
    ''' With no colon in the path, IndexOf returns -1, Substring(0, 0) gives "", and the root
    ''' becomes \ElriTecData\2014.
    ''' </summary>
    Private Sub fp_GetSetPaths(ByVal pDBMode As String)
        Dim ls_SQL As String = "",
            ls_DefaultPath As String = "",
            ls_DBPath As String = ""
        If gs_ProductMode.ToUpper = "ENGINEEROFFICE" Then
            ls_DefaultPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "/EngineerOfficeData/2014"
        Else
            ls_DefaultPath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "/ElriTecData/2014"
        End If

        ls_DefaultPath = ls_DefaultPath.Replace("/", "\")
        If ls_DefaultPath <> "" AndAlso ls_DefaultPath.EndsWith("\") Then
            ls_DefaultPath = ls_DefaultPath.Substring(0, ls_DefaultPath.Length - 1)
        End If
        ' In "new" mode the boxes always get the defaults, and only the template box keeps a
        ' trailing backslash.
        If pDBMode.ToLower = "new" Then
            txtTemplateLocation.Text = ls_DefaultPath & "\Templates2014\"
            txtProjContactLocation.Text = ls_DefaultPath
            txtLegacyInvoicesLoc.Text = ls_DefaultPath
            Dim pTempPath As String
            pTempPath = ls_DefaultPath
            ' A default path that is not already UNC is passed to GetRemoteName. When that returns
            ' a \\ path, its trailing backslash is removed and MakeSharedFolder is called with
            ' EO2014_Docs or AO2014_Docs according to the mode. Otherwise
            ' ConvertLocalPathToUNCPath is tried instead.
            If Not pTempPath.StartsWith("\\") Then
                pTempPath = GetRemoteName(pTempPath)
                If Not pTempPath.StartsWith("\\") Then
                    pTempPath = ConvertLocalPathToUNCPath(pTempPath)
                Else
                    If pTempPath.EndsWith("\") Then
                        pTempPath = pTempPath.Substring(0, pTempPath.Length - 1)
                    End If
                    If gs_ProductMode.ToUpper = "ENGINEEROFFICE" Then
                        MakeSharedFolder(pTempPath, "EO2014_Docs", "")
                    Else
                        MakeSharedFolder(pTempPath, "AO2014_Docs", "")
                    End If
                End If
            End If
            If pTempPath = "" Then pTempPath = ls_DefaultPath
            If Not pTempPath.EndsWith("\") Then pTempPath += "\"
        ElseIf pDBMode.ToLower = "open" Then
            ' In "open" mode the defaults are written first, then each stored column overrides its
            ' box only when it is non-empty, with one trailing backslash stripped.
            txtTemplateLocation.Text = ls_DefaultPath & "\Templates2014\"
            txtProjContactLocation.Text = ls_DefaultPath
            txtLegacyInvoicesLoc.Text = ls_DefaultPath

            'Set TEMPLATE TEXT BOX VALUE FROM preferences.doc_storage_path_win FIELD
            ls_SQL = "SELECT doc_storage_path_win FROM preferences;"
            ls_DBPath = gf_ExecuteQueryScalar(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If ls_DBPath <> "" Then
                If ls_DBPath.EndsWith("\") Then ls_DBPath = ls_DBPath.Substring(0, ls_DBPath.Length - 1)
                txtTemplateLocation.Text = ls_DBPath
            End If
            'Set doc contacts text box value from preferences.doc_link_path_win field
            ls_SQL = "SELECT doc_link_path_win FROM preferences;"
            ls_DBPath = gf_ExecuteQueryScalar(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If ls_DBPath <> "" Then
                If ls_DBPath.EndsWith("\") Then ls_DBPath = ls_DBPath.Substring(0, ls_DBPath.Length - 1)
                txtProjContactLocation.Text = ls_DBPath
            End If
            'Set legacy invoices textbox value
            ls_SQL = "SELECT invoices_path_pc FROM invoice_defaults;"
            ls_DBPath = gf_ExecuteQueryScalar(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If ls_DBPath <> "" Then
                If ls_DBPath.EndsWith("\") Then ls_DBPath = ls_DBPath.Substring(0, ls_DBPath.Length - 1)
                txtLegacyInvoicesLoc.Text = ls_DBPath
            End If
        ElseIf pDBMode.ToLower = "opensample" Then
            If txtTemplateLocation.Text = "" Then txtTemplateLocation.Text = ls_DefaultPath & "\Templates2014\"
            If txtProjContactLocation.Text = "" Then txtProjContactLocation.Text = ls_DefaultPath
            If txtLegacyInvoicesLoc.Text = "" Then txtLegacyInvoicesLoc.Text = ls_DefaultPath
        End If
    End Sub

    ''' <summary>
    ''' The invoices path is saved first, with no normalising or existence check. The template and
    ''' contacts paths are normalised twice, before and after GetUNCPath, and are written only when
    ''' both folders are found. The closing client script comes last.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim ls_Paths, ls_DefaultSamplePath, ls_DefaultRealDataPath, ls_DefaultRealDataPath_1, gs_SQL, psTemplatePath As String
        ' Single quotes are doubled for the SQL literal, so D:\Data's becomes D:\Data''s.
        Dim pSQL As String = "UPDATE invoice_defaults SET invoices_path_pc = '" & txtLegacyInvoicesLoc.Text.Replace("'", "''") & "'"

        gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), pSQL)

        gs_SQL = String.Empty
        If (Session("cnGlobal") Is Nothing) OrElse (Not CType(HttpContext.Current.Session("cnGlobal"), SqlConnection).State = ConnectionState.Open) Then
            gp_cnGlobal(True)
        End If
        ls_Paths = ""
        ls_DefaultSamplePath = ""
        If gs_ProductMode.ToUpper = "ENGINEEROFFICE" Then
            ' This sample root keeps its trailing backslash, for example D:\ElriTecData\2014\, so
            ' "Templates2014\" is appended without a separator.
            ls_DefaultSamplePath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "\EngineerOfficeData\2014\"
        Else
            ls_DefaultSamplePath = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "\ElriTecData\2014\"
        End If
        If txtTemplateLocation.Text = "" Then txtTemplateLocation.Text = ls_DefaultSamplePath & "Templates2014\"
        If txtProjContactLocation.Text = "" Then txtProjContactLocation.Text = ls_DefaultSamplePath

        txtTemplateLocation.Text = txtTemplateLocation.Text.Trim
        txtProjContactLocation.Text = txtProjContactLocation.Text.Trim

        txtTemplateLocation.Text = txtTemplateLocation.Text.Replace("/", "\")
        txtProjContactLocation.Text = txtProjContactLocation.Text.Replace("/", "\")

        If txtTemplateLocation.Text.EndsWith("\") Then txtTemplateLocation.Text = txtTemplateLocation.Text.Substring(0, txtTemplateLocation.Text.Length - 1)
        If txtProjContactLocation.Text.EndsWith("\") Then txtProjContactLocation.Text = txtProjContactLocation.Text.Substring(0, txtProjContactLocation.Text.Length - 1)
        ' A trailing STORAGE in any case is cut by 7 characters. For example, \\srv\docs\Storage
        ' becomes \\srv\docs\, and the backslash left behind is removed by the second pass below.
        If txtProjContactLocation.Text.ToUpper.EndsWith("STORAGE") Then txtProjContactLocation.Text = txtProjContactLocation.Text.Substring(0, txtProjContactLocation.Text.Length - 7)

        ' If GetUNCPath returns empty, the defaults are reapplied. Normalising is then repeated
        ' because the result may again contain forward slashes, a trailing backslash or the
        ' STORAGE suffix.
        txtTemplateLocation.Text = GetUNCPath(txtTemplateLocation.Text.Trim)
        txtProjContactLocation.Text = GetUNCPath(txtProjContactLocation.Text.Trim)
        If txtTemplateLocation.Text = "" Then txtTemplateLocation.Text = ls_DefaultSamplePath & "Templates2014\"
        If txtProjContactLocation.Text = "" Then txtProjContactLocation.Text = ls_DefaultSamplePath

        txtTemplateLocation.Text = txtTemplateLocation.Text.Replace("/", "\")
        txtProjContactLocation.Text = txtProjContactLocation.Text.Replace("/", "\")

        If txtTemplateLocation.Text.EndsWith("\") Then txtTemplateLocation.Text = txtTemplateLocation.Text.Substring(0, txtTemplateLocation.Text.Length - 1)
        If txtProjContactLocation.Text.EndsWith("\") Then txtProjContactLocation.Text = txtProjContactLocation.Text.Substring(0, txtProjContactLocation.Text.Length - 1)
        If txtProjContactLocation.Text.ToUpper.EndsWith("STORAGE") Then txtProjContactLocation.Text = txtProjContactLocation.Text.Substring(0, txtProjContactLocation.Text.Length - 7)

        ' Existence is tested on the ff_LocalPath form of each path. The "\n" pieces are literal
        ' backslash-n text, which turn into line breaks once placed inside the JavaScript string
        ' passed to fp_Redirect.
        If Not System.IO.Directory.Exists(ff_LocalPath(txtTemplateLocation.Text.Trim)) Then
            ls_Paths = "Unable to locate the Templates folder\n"
        End If

        If Not System.IO.Directory.Exists(ff_LocalPath(txtProjContactLocation.Text.Trim)) Then
            ls_Paths = ls_Paths & "Unable to locate the Project Contacts folder\n"
        End If

        ' When either folder is missing, only the message is built and no preferences row is
        ' changed, although the invoices path was already saved above.
        If ls_Paths <> "" Then
            ls_Paths = ls_Paths & "\n" & "Either the UNC folder path do not exist or you do not have proper permissions" & "\n"
            ls_Paths = ls_Paths & "to access these folder(s)" & "\n"
            ls_Paths = ls_Paths & "\n" & "For help with setting the folder paths and permissions, please refer to " & "\n"
            ls_Paths = ls_Paths & "the installation guide and help file."
            ls_Paths = ls_Paths & "\n" & "You can specify this path later under " & "\n" & "Preferences -> Documents -> Paths."
        Else
            'Replace legacy data file paths with Unc path
            gs_SQL = "UPDATE pref_document_template SET file_unc_path = REPLACE([file_unc_path],'/','\');"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), gs_SQL)
            gs_SQL = "UPDATE preferences SET doc_storage_path_win = REPLACE([doc_storage_path_win],'/','\');"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), gs_SQL)
            ls_DefaultRealDataPath = ""
            gs_SQL = "SELECT doc_storage_path_win FROM preferences;"
            ls_DefaultRealDataPath = gf_ExecuteQueryScalar(gs_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            ls_DefaultRealDataPath_1 = ""
            gs_SQL = "SELECT doc_link_path_win FROM preferences;"
            ls_DefaultRealDataPath_1 = gf_ExecuteQueryScalar(gs_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            ' With no stored template root and a call from the new-database page, every template
            ' row is prefixed with the new folder and a backslash. For example, invoice.dot
            ' becomes \\srv\Templates2014\invoice.dot.
            If ls_DefaultRealDataPath = "" Then
                If Request.QueryString("requestfrom") IsNot Nothing AndAlso Request.QueryString("requestfrom").ToLower = "frmnewdatabase" Then
                    gs_SQL = "UPDATE pref_document_template SET file_unc_path = '" & txtTemplateLocation.Text.Replace("'", "''") & "\' + file_unc_path"
                    gf_ExecuteQuery(CType(Session("cnGlobal"), SqlConnection), gs_SQL)
                End If
            Else
                ' Otherwise the old root is replaced inside each template path when it differs
                ' case-insensitively. For example, with old \\a\T and new \\b\T, \\a\T\x.dot
                ' becomes \\b\T\x.dot.
                If ls_DefaultRealDataPath.EndsWith("\") Then ls_DefaultRealDataPath = ls_DefaultRealDataPath.Substring(0, ls_DefaultRealDataPath.Length - 1)
                If ls_DefaultRealDataPath.ToUpper.Trim <> txtTemplateLocation.Text.ToUpper.Trim Then
                    gs_SQL = "UPDATE pref_document_template SET file_unc_path = REPLACE([file_unc_path],'" & ls_DefaultRealDataPath.Replace("'", "''") & "','" & txtTemplateLocation.Text.Replace("'", "''") & "');"
                    gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), gs_SQL)
                End If
            End If
            ' Document paths are rewritten only when a stored contacts root exists and
            ' chkUpdateProjDocPath is ticked; an empty stored root changes nothing.
            If ls_DefaultRealDataPath_1 = "" Then
            ElseIf chkUpdateProjDocPath.Checked Then
                If ls_DefaultRealDataPath_1.EndsWith("\") Then ls_DefaultRealDataPath_1 = ls_DefaultRealDataPath_1.Substring(0, ls_DefaultRealDataPath_1.Length - 1)
                If ls_DefaultRealDataPath_1.ToUpper.Trim <> txtProjContactLocation.Text.ToUpper.Trim Then
                    gs_SQL = "UPDATE [document] SET file_unc_path = REPLACE([file_unc_path],'" & ls_DefaultRealDataPath_1.Replace("'", "''") & "','" & txtProjContactLocation.Text.Replace("'", "''") & "');"
                    gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), gs_SQL)
                End If
            End If
            ' The new roots are written after the REPLACE updates so that the comparisons above
            ' still see the old stored values.
            gs_SQL = "UPDATE preferences SET doc_storage_path_win = '" & txtTemplateLocation.Text.Trim.Replace("'", "''") & "', doc_link_path_win = '" & txtProjContactLocation.Text.Replace("'", "''") & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), gs_SQL)
        End If

        ' For a call from the new-database page with a non-empty return URL, fp_Redirect receives
        ' 1 when DBMode is NEW and 0 otherwise, together with any missing-folder message.
        If Request.QueryString("requestfrom") IsNot Nothing AndAlso Request.QueryString("requestfrom").ToLower = "frmnewdatabase" Then
            psTemplatePath = CStr(Session("strRequestReturnURL") & "")
            If psTemplatePath.Length > 0 Then
                psTemplatePath = psTemplatePath.Substring(0, psTemplatePath.LastIndexOf("/"))
                If Session("DBMode") = "NEW" Then
                    Me.ClientScript.RegisterStartupScript(Me.GetType(), _
                                   "Close-n-Refresh", _
                                   "fp_Redirect(1, '" & ls_Paths & "')", _
                                   True)
                Else
                    Me.ClientScript.RegisterStartupScript(Me.GetType(), _
                                   "Close-n-Refresh", _
                                   "fp_Redirect(0, '" & ls_Paths & "')", _
                                   True)
                End If
            End If
        End If
        ' This script uses the same type and key as the fp_Redirect scripts, and
        ' ClientScriptManager ignores a second registration with an existing key. So the
        ' close-and-reload script is emitted only when no fp_Redirect script was registered above.
        Me.ClientScript.RegisterStartupScript(Me.GetType(), "Close-n-Refresh", "window.close(); parent.window.opener.document.location.reload();", True)
    End Sub

End Class
