Option Strict Off
Imports System.Web.UI.MobileControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Text
Imports System.IO
Imports System.Web.Configuration
Imports System.Web.HttpContext
Imports TimeLockRegLic
''' <summary>
''' Page for pointing the application at a SQL Server database in one of three modes taken from the
''' query string: create a new database, open an existing one, or copy and attach the bundled
''' sample. On success it writes the connection settings to the settings INI file, seeds or updates
''' the company and user rows through the session-held connection, and redirects to the follow-up
''' settings page.
''' </summary>
Public Class frmNewdatabase
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Starts as evaluation mode; gf_LicKeyCheck60 sets it on every path through its Select,
    ''' clearing it only when the time-lock result is 0.
    ''' </summary>
    Private gb_InEvalMode As Boolean = True

#Region "Local Variable Declaration"
    ''' <summary>
    ''' Holds the database-creation helper built in gf_CreateSQLDatabaseUsingScript; it is created
    ''' afresh on each create request, so nothing from it survives across postbacks.
    ''' </summary>
    Private f_ObjDBCreate As AONewDB = Nothing
    ''' <summary>
    ''' Last creation error text, reset at the start of gf_CreateSQLDatabaseUsingScript and shown by
    ''' cmdOK_Click when creation fails.
    ''' </summary>
    Private f_ErrorMessage As String = Nothing
    Private f_IsDBCreated As Boolean = False
#End Region
    Protected WithEvents Hyperlink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblVersion As System.Web.UI.WebControls.Label
    Protected WithEvents lblCompany As System.Web.UI.WebControls.Label
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents lblCaption As System.Web.UI.WebControls.Label
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdHelp As System.Web.UI.WebControls.ImageButton
    Protected WithEvents pnlLogin As System.Web.UI.WebControls.Panel
    Protected WithEvents pnlDatabaseName As System.Web.UI.WebControls.Panel
    Protected WithEvents lblDBName As System.Web.UI.WebControls.Label
    Protected WithEvents txtDatabaseName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCompanyName As System.Web.UI.WebControls.Label
    Protected WithEvents txtCompanyName As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlSQLServer As System.Web.UI.WebControls.Panel
    Protected WithEvents lblServerName As System.Web.UI.WebControls.Label
    Protected WithEvents txtSQLServerName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSQLUserID As System.Web.UI.WebControls.Label
    Protected WithEvents txtSQLUserID As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSQLPassword As System.Web.UI.WebControls.Label
    Protected WithEvents txtSQLPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblChooseAuthMethod As System.Web.UI.WebControls.Label
    Protected WithEvents chkAuthenticationMode As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents lblTips As System.Web.UI.WebControls.Label
    Protected WithEvents txtMessage As System.Web.UI.WebControls.Label
    Protected WithEvents pnlLogFile As System.Web.UI.WebControls.Panel
    Protected WithEvents chkLogPath As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblLogPath As System.Web.UI.WebControls.Label
    Protected WithEvents txtLogPath As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseLogPath As System.Web.UI.WebControls.Image
    Protected WithEvents chkMigratePreviousFilterSettings As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdCancel As System.Web.UI.WebControls.Button
    Protected WithEvents cmdOK As System.Web.UI.WebControls.Button
    Protected WithEvents pnlReportsLocation As System.Web.UI.WebControls.Panel
    Protected WithEvents lblReportsLocation As System.Web.UI.WebControls.Label
    Protected WithEvents txtReportsLocation As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseReports As System.Web.UI.WebControls.Image
    Protected WithEvents txtInvoicesLocation As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseInvoices As System.Web.UI.WebControls.Image
    Protected WithEvents lblInvoicesLocation As System.Web.UI.WebControls.Label
    Protected WithEvents ImageProgressBars As System.Web.UI.WebControls.Image

#Region "Page Events"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Returning false from the client handler stops the Cancel button from posting back, so it
        ' only steps the browser back one page.
        cmdCancel.OnClientClick = "javascript:window.history.go(-1);return false;"
        ' The version label comes from the file version of the running assembly. It is cached in
        ' session so cmdOK_Click can restore the label on postback.
        lblVersion.Text = Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
        Session("ls_Version") = lblVersion.Text

        Dim strMessage As String = ""

        ' Mode and provider are read only on the first request and kept upper-cased in session.
        ' Postbacks rely on those session values, not on the query string.
        If (Not IsPostBack) Then
            Dim ls_Mode As String = "NEW"
            Dim ls_DataProvider As String = "SQL"
            If Request.QueryString.Count > 0 Then
                ls_Mode = Request.QueryString("Mode")
                ls_DataProvider = Request.QueryString("DataProviderType")
            End If
            Session("DBMode") = ls_Mode.ToUpper
            Session("DBProviderType") = ls_DataProvider.ToUpper

            ' For any provider other than JET, the form is pre-filled from the INI file at
            ' gs_SettingPath; the stored password is decrypted before display. Any failure while
            ' reading is swallowed and leaves the fields blank.
            Try
                If Not (Session("DBProviderType").ToString().ToUpper() = "JET") Then
                    txtSQLServerName.Text = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ServerName", Session("gs_SettingPath"))
                    txtDatabaseName.Text = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InitialCatalog", Session("gs_SettingPath"))
                    txtSQLUserID.Text = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UID", Session("gs_SettingPath"))
                    txtSQLPassword.Text = DoDecrypt(TimeLockRegLic.ff_GetSettings("APPSETTINGS", "PWD", Session("gs_SettingPath")))
                    Dim Uwini As String = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UseWinAuth", Session("gs_SettingPath"))
                    ' A stored UseWinAuth of "0" or empty selects item 0 (SQL logon); any other
                    ' value, such as the -1 written by cmdOK_Click, selects item 1 (Windows
                    ' authentication).
                    If Uwini = "0" Or Uwini = "" Then
                        chkAuthenticationMode.Items(0).Selected = True
                    Else
                        chkAuthenticationMode.Items(1).Selected = True
                    End If
                End If
                
            Catch ex As Exception

            End Try

            ' The leading "".ToUpper binds to the empty string, so this only turns a missing
            ' session value into "" before comparing; the stored mode is already upper-cased. In
            ' NEW mode the pre-filled catalog is cleared so an existing database name is not
            ' reused by mistake.
            If Session("DBMode") & "".ToUpper = "NEW" Then
                txtDatabaseName.Text = ""
            End If
        End If
        
        ' This layout step runs on every request, postbacks included, and is driven by the session
        ' mode, so the captions, client scripts and visibility stay consistent after each round
        ' trip.
        Select Case Session("DBMode").ToString().ToUpper
            Case "OPENSAMPLE"
                Dim strOpenSampleScript As String
                strOpenSampleScript = "Opening Sample database.<BR/>Please wait!<BR/><BR/>"
                ' ShowLoadingImage is a client-side function that receives the HTML message shown
                ' while the server works; the message must not contain a single quote or the
                ' generated script breaks.
                cmdOK.OnClientClick = "javascript:ShowLoadingImage('" + strOpenSampleScript + "');"
                txtMessage.Text = ""
                lblCaption.Text = "Open Sample Database"
                cmdOK.Text = "Open"
                Page.Header.Title = Session("gs_MyProductName") & "- Open Sample Database"
                ' The help links open a topic through the client-side DisplayHelp, passing the
                ' session ProductMode; return false keeps the link from posting back.
                lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Open_Existing_Company_File.htm',false,'" + Session("ProductMode") & "".Trim() + "');return false;")
                cmdHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Open_Existing_Company_File.htm',false,'" + Session("ProductMode") & "".Trim() + "');return false;")
                strMessage = "Please enter SQL Server Name and SQL Server system administrator's User ID and Password."

                lblDBName.Visible = False
                txtDatabaseName.Visible = False
                lblCompanyName.Visible = False
                txtCompanyName.Visible = False
                pnlReportsLocation.Visible = False
                pnlLogFile.Visible = False
                ' Hiding the name and company fields leaves a gap, so the database panel is shrunk
                ' and the server panel moved up to 85px to close it.
                pnlDatabaseName.Style("height") = "33px"
                pnlSQLServer.Style("top") = "85px"
            Case "OPEN"
                Dim strOpenScript As String
                strOpenScript = "Opening existing database.<BR/>Please wait!<BR/><BR/>"
                cmdOK.OnClientClick = "javascript:ShowLoadingImage('" + strOpenScript + "');"
                lblCaption.Text = "Open an existing Database"
                Page.Header.Title = Session("gs_MyProductName") & "- Open an existing Database"
                cmdOK.Text = "Open"
                txtCompanyName.Visible = False
                lblCompanyName.Visible = False
                txtMessage.Text = ""
                strMessage = "Please enter your SQL Server Name, Database Name and Login credentials. By default "
                strMessage = strMessage & "ElriTec 2014 SQL Server User ID is <b>AOEOSQL</b> and Password is <b>admin</b>"
                ' The fixed product name inside the tip text is swapped for gs_ProductMode, so
                ' each product mode shows its own name.
                strMessage = strMessage.Replace("ElriTec", gs_ProductMode)
                lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Open_Existing_Company_File.htm',false,'" + Session("ProductMode") & "".Trim() + "');return false;")
                cmdHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Open_Existing_Company_File.htm',false,'" + Session("ProductMode") & "".Trim() + "');return false;")

                pnlDatabaseName.Visible = True
                lblDBName.Visible = True
                txtDatabaseName.Visible = True
                lblCompanyName.Visible = False
                txtCompanyName.Visible = False
                pnlReportsLocation.Visible = False
                pnlLogFile.Visible = False
                pnlSQLServer.Style("top") = "120px"
            Case "NEW"
                Dim strNewDBScript As String
                strNewDBScript = "New database being created.<BR/>Please wait!<BR/><BR/>"
                cmdOK.OnClientClick = "javascript:ShowLoadingImage('" + strNewDBScript + "');"
                lblCaption.Text = "Create a new database"
                Page.Header.Title = Session("gs_MyProductName") & "- Create a new database"
                cmdOK.Text = "Create"
                txtMessage.Text = ""
                strMessage = "Please enter SQL Server Name, Database Name and SQL Server system administrator's User ID and Password."

                txtCompanyName.Enabled = True
                lblCompanyName.Enabled = True
                ' When the company box loses focus and the database name box is still empty, the
                ' company name is copied into it; typing "Acme" into an empty form fills the
                ' database name with "Acme", while a name already typed is kept.
                txtCompanyName.Attributes.Add("onblur", "javascript:if(document.getElementById('txtDatabaseName').value=='') document.getElementById('txtDatabaseName').value=this.value;")
                lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/New_Company.htm',false,'" + Session("ProductMode") & "".Trim() + "');return false;")
                cmdHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/New_Company.htm',false,'" + Session("ProductMode") & "".Trim() + "');return false;")
                pnlReportsLocation.Visible = False
                pnlLogFile.Visible = False
                pnlSQLServer.Style("top") = "120px"
        End Select
        lblTips.Text = strMessage
        ' Only the SQL and MSDE providers show the server panel; the server, user and password
        ' boxes are editable only while SQL logon (item 0) is selected. Other providers leave the
        ' panel as designed.
        Select Case Session("DBProviderType").ToString().ToUpper
            Case "SQL", "MSDE"
                pnlSQLServer.Visible = True
                If chkAuthenticationMode.Items(0).Selected = True Then
                    txtSQLUserID.Enabled = True
                    txtSQLPassword.Enabled = True
                    txtSQLServerName.Enabled = True
                Else
                    txtSQLUserID.Enabled = False
                    txtSQLPassword.Enabled = False
                    txtSQLServerName.Enabled = False
                End If

        End Select
    End Sub

    Protected Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        ' The browse images open folderlist.aspx in a popup, passing this page and the target
        ' textbox id in the query string so the chosen folder can be sent back to that box.
        cmdBrowseReports.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtReportsLocation&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseInvoices.Attributes.Add("onClick", "javascript:var Nwnd= window.open('folderlist.aspx?frm=frmNewDatabase&txtBox=txtInvoicesLocation&RootFolder=&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")

    End Sub

#End Region


#Region "Local Procedures"

    Protected Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim LocalCN As SqlClient.SqlConnection
        Dim ltmpConnectstr As String
        Dim strmode As String
        Dim strfilename As String = ""
        Dim strSQLSrv As String = ""
        Dim strUserID As String = ""
        Dim strPassword As String = ""
        Dim strDBprefix As String = "admin"
        ' A 255-character blank buffer for an error message.
        Dim vlErrMsg As String = Microsoft.VisualBasic.Space(255)
        Dim IsDBCreated As Boolean
        Dim strdbname As String = ""
        strdbname = txtDatabaseName.Text.Trim()
        txtMessage.ForeColor = Drawing.Color.Maroon
        txtMessage.Text = ""
        ' Restores the version label from the value cached in session during Page_Load.
        lblVersion.Text = Session("ls_Version")

        strSQLSrv = txtSQLServerName.Text
        strfilename = txtDatabaseName.Text
        strUserID = txtSQLUserID.Text
        strPassword = txtSQLPassword.Text
        ' As in Page_Load, the & "" only guards against a missing session value; the mode was
        ' stored upper-cased.
        strmode = Session("DBMode") & "".ToString().ToUpper
        Select Case strmode
            Case "NEW" 'Create a database and also its template database if not exists
                ' NEW mode requires a company name because fp_updateCompanyTable writes it into
                ' ol_client later in this handler.
                If txtCompanyName.Text.Trim() = "" Then
                    txtMessage.Text = "Company Name is required to create the data file. Please enter your company name."
                    Exit Sub
                End If
                ' SQL logon needs all four inputs; Windows authentication needs only server and
                ' database, since the credentials come from the process identity.
                If chkAuthenticationMode.Items(0).Selected = True Then 'User selected to connecting to database using SQL logon
                    If strSQLSrv = "" Or strfilename = "" Or strUserID = "" Or strPassword = "" Then
                        txtMessage.Text = "You need to provide SQL Server name, database name, User ID and Password."
                        Exit Sub
                    End If
                Else ' User wants to connect via windows Authentication Mode
                    If strSQLSrv = "" Or strfilename = "" Then
                        txtMessage.Text = "You need to provide SQL Server Name and Database Name."
                        Exit Sub
                    End If
                End If
                txtMessage.Text = "New database being created.Please wait!"
                Dim strErrMsg As String = ""
                ' The error text comes back through the ByRef argument, so a failed creation can
                ' be shown without an exception reaching this handler.
                IsDBCreated = gf_CreateSQLDatabaseUsingScript(True, strErrMsg)
                If IsDBCreated = True Then
                    ' Flags the session so later pages can treat this as the first use of a
                    ' freshly created database.
                    Session("isFirstTime") = True
                    txtMessage.ForeColor = Drawing.Color.Green
                    txtMessage.Text = "Database created successfully."
                Else
                    IsDBCreated = False
                    f_ErrorMessage = strErrMsg
                    txtMessage.Text = "An error occurred while creating a new data base : <br/><br/>" & f_ErrorMessage
                    txtMessage.ForeColor = Drawing.Color.Maroon
                    Exit Sub
                End If
            Case "OPEN"

                'If checking All database check box or want to check a specific database, check all required fields
                If chkAuthenticationMode.Items(1).Selected = False Then
                    If strSQLSrv = "" Or strfilename = "" Or strUserID = "" Or strPassword = "" Then
                        txtMessage.Text = "You need to provide SQL Server Name, Database Name, User ID and Password."
                        Exit Sub
                    Else
                        ltmpConnectstr = "Data Source=" & strSQLSrv & ";Initial Catalog=" & strfilename & ";User ID=" & strUserID & ";Password=" & strPassword
                    End If
                Else
                    If strSQLSrv = "" Or strfilename = "" Then
                        txtMessage.Text = "You need to provide SQL Server Name, Database Name."
                        Exit Sub
                    Else
                        ltmpConnectstr = "Data Source=" & strSQLSrv & ";Initial Catalog=" & strfilename & ";Integrated Security = SSPI;Persist Security Info=False;"
                    End If
                End If

                LocalCN = New SqlClient.SqlConnection(ltmpConnectstr)
                Try
                    ' Opening the connection proves the server, catalog and credentials;
                    ' fp_checkValidDB then returns a non-empty message when the database is not
                    ' acceptable, and that message ends the request without saving settings.
                    LocalCN.Open()
                    IsDBCreated = True
                    Dim strResult As String = mdlGProc.fp_checkValidDB(LocalCN)
                    If strResult <> "" Then
                        txtMessage.Text = strResult
                        IsDBCreated = False
                        LocalCN.Close()
                        Exit Sub
                    End If
                Catch lx_SQL As SqlException
                    ' SQL errors are shown inline with their code, and the handler exits before
                    ' any settings are written.
                    txtMessage.Text = lx_SQL.Message & "<BR>" & "Error Code: " & lx_SQL.ErrorCode
                    LocalCN.Close()
                    Exit Sub
                Catch exp As Exception
                    ' Any other failure replaces the page with an HTML error report (session
                    ' connection string, message, stack trace and source) plus a hint with the
                    ' product name substituted. Response.End then stops the request.
                    Dim msg As String = "ElriTec encountered problem when trying to open your database.<BR><BR>"
                    msg += "Database Connection String : " & System.Web.HttpContext.Current.Session("gs_ConnectString") & "<BR>"
                    msg += "Error Message:-  " + exp.Message + "<BR>"
                    msg += "Error Stack Trace :-  " + exp.StackTrace + "<BR>"
                    msg += "Error Source :-  " + exp.Source + "<BR><BR><BR>"
                    Dim solution As String = "Please contact ElriTec administrator and refer to installation guide section - Security Permission.<BR>"
                    solution = solution.Replace("ElriTec", gs_ProductMode)
                    System.Web.HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(msg, solution, ""))
                    System.Web.HttpContext.Current.Response.End()
                    IsDBCreated = False
                    Exit Sub
                End Try
                ' After a successful check the test connection is closed; the app later works
                ' through the session-held connection instead.
                If LocalCN.State = ConnectionState.Open Then
                    LocalCN.Close()
                    LocalCN = Nothing
                    IsDBCreated = True
                End If
            Case "OPENSAMPLE"
                ' The sample catalog name is a fixed prefix picked by product mode plus the
                ' SampleDBVersion value from the sample INI file, so a new sample version gets a
                ' new catalog name.
                strfilename = ""
                If gs_ProductMode.ToUpper() = "ENGINEEROFFICE" Then
                    strfilename = "EO2014_Sample_Datafile2014_" + TimeLockRegLic.ff_GetSettings("APPSETTINGS", "SampleDBVersion", Server.MapPath("Database_SQLScripts/Sample2014DBVersion.ini"))
                Else
                    strfilename = "AO2014_Sample_Datafile2014_" + TimeLockRegLic.ff_GetSettings("APPSETTINGS", "SampleDBVersion", Server.MapPath("Database_SQLScripts/Sample2014DBVersion.ini"))
                End If

                Dim strErr As String = ""
                Dim strResult As String = ""
                Dim localDBcn As SqlClient.SqlConnection = Nothing
                Dim DBcnStrBuilder As System.Data.SqlClient.SqlConnectionStringBuilder = Nothing
                ' Order matters: fp_CopySampleDatafile stores the destination path in
                ' Session("SampleDBpath"), which fp_AttachSQLDatabase reads on the next line. Both
                ' run before the input checks below.
                fp_CopySampleDatafile(strfilename)
                fp_AttachSQLDatabase(strSQLSrv, strUserID, strPassword, Session("SampleDBpath"), strfilename)
                'If user wants to use SQL server authentication
                If chkAuthenticationMode.Items(1).Selected = False Then
                    If strSQLSrv = "" Or strfilename = "" Or strUserID = "" Or strPassword = "" Then
                        txtMessage.Text = "You need to provide SQL Server Name, Database Name, User ID and Password."
                        Exit Sub
                    Else
                        ltmpConnectstr = "Data Source=" & strSQLSrv & ";Initial Catalog=" & strfilename & ";User ID=" & strUserID & ";Password=" & strPassword
                    End If
                Else
                    If strSQLSrv = "" Or strfilename = "" Then
                        txtMessage.Text = "You need to provide SQL Server Name, Database Name."
                        Exit Sub
                    Else
                        ltmpConnectstr = "Data Source=" & strSQLSrv & ";Initial Catalog=" & strfilename & ";Integrated Security = SSPI;Persist Security Info=False;"
                    End If
                End If
                ' The connection is opened against the newly attached catalog to confirm the
                ' attach and run fp_checkValidDB. The Finally block closes it on every path.
                Try
                    localDBcn = New SqlClient.SqlConnection(ltmpConnectstr)
                    localDBcn.Open()
                    IsDBCreated = True
                    strErr = ""
                    strResult = mdlGProc.fp_checkValidDB(localDBcn)
                    If strResult <> "" Then
                        txtMessage.Text = strResult
                        IsDBCreated = False
                        Exit Sub
                    End If
                Catch sqlExc As SqlException
                    txtMessage.ForeColor = Drawing.Color.Maroon
                    txtMessage.Text = sqlExc.Message & "<BR>" & "Error Code: " & sqlExc.ErrorCode
                    IsDBCreated = False
                    Exit Sub
                Catch exp As Exception
                    Dim msg As String = "ElriTec encountered problem when trying to open your database.<BR><BR>"
                    msg += "Database Connection String : " & System.Web.HttpContext.Current.Session("gs_ConnectString") & "<BR>"
                    msg += "Error Message:-  " + exp.Message + "<BR>"
                    msg += "Error Stack Trace :-  " + exp.StackTrace + "<BR>"
                    msg += "Error Source :-  " + exp.Source + "<BR><BR><BR>"
                    Dim solution As String = "Please contact ElriTec administrator and refer to installation guide section - Security Permission.<BR>"
                    solution = solution.Replace("ElriTec", gs_ProductMode)
                    System.Web.HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(msg, solution, ""))
                    System.Web.HttpContext.Current.Response.End()
                    IsDBCreated = False
                    Exit Sub
                Finally
                    If localDBcn IsNot Nothing Then localDBcn.Close()
                End Try
                If localDBcn.State = ConnectionState.Open Then
                    localDBcn.Close()
                    localDBcn = Nothing
                    IsDBCreated = True
                End If
                ' Success is reported once the validity check passes; the settings save and
                ' redirect follow below.
                txtMessage.ForeColor = Drawing.Color.Green
                txtMessage.Text = "Sample Opened successfully."

        End Select

        'Saving the DB Connection Information in the INI File
        If Session("gs_SettingPath") Is Nothing Then Session("gs_SettingPath") = Server.MapPath(".") & "\Setting\AO2014Setting.ini"

        ' Only a verified database updates the INI: provider, server, catalog and an encrypted
        ' product code are always written. User id and encrypted password are written only for SQL
        ' logon.
        If IsDBCreated Then
            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "BQAPPMODE", "Exists", Session("gs_SettingPath"))
            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DataProvider", "SQL", Session("gs_SettingPath"))
            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ServerName", strSQLSrv, Session("gs_SettingPath"))
            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "InitialCatalog", strfilename, Session("gs_SettingPath"))
            TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ProdCode", DoEncrypt("AO2014"), Session("gs_SettingPath"))
            If chkAuthenticationMode.Items(0).Selected = False Then
                ' If user wants to use Windows authentication Mode
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "UseWinAuth", CInt(chkAuthenticationMode.Items(1).Selected), Session("gs_SettingPath"))
            Else
                ' In this branch item 0 is selected, so item 1 normally is not and UseWinAuth is
                ' stored as 0.
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "UseWinAuth", CInt(chkAuthenticationMode.Items(1).Selected), Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "UID", strUserID, Session("gs_SettingPath"))
                TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "PWD", DoEncrypt(strPassword), Session("gs_SettingPath"))
            End If
            Session("gs_DataProvider") = "SQL"
            ' Every call after this one, up to the redirects, works through Session("cnGlobal"),
            ' so it must be opened first.
            gp_cnGlobal(True) 'Creating cnGlobal connection to SetInfo DB

            ' Updating ol_client table and users.
            If (Session("DBMode") = "NEW" Or Session("DBMode") = "OPENSAMPLE") AndAlso Not txtCompanyName.Text.Trim() = "" Then
                Session("gs_CoName") = txtCompanyName.Text.Trim()
            End If
            ' The session user is set to ADMIN before the connection is rebuilt on the next line.
            Session("gs_UserID") = "ADMIN"
            gp_cnGlobal(True)

            ' Must follow the connection setup: the company and admin rows are inserted or updated
            ' through Session("cnGlobal"), and gp_GetCompanyInfo then reads the stored name back
            ' into session.
            fp_updateCompanyTable()

            gp_GetCompanyInfo()

            Session("ID") = Session.SessionID()
            Session("gb_SecurityOn") = False
            ' The global connection is closed here except for the sample, which still needs it for
            ' the preferences query below; that query closes it afterwards.
            If (Session("DBMode") & "".ToUpper() <> "OPENSAMPLE") Then
                gp_cnGlobal(False)
            End If
            Select Case Session("DBMode") & "".ToUpper()
                Case "NEW"
                    ' Passing True to Redirect ends the request, so nothing after a redirect runs.
                    Response.Redirect("frmOtherSettings.aspx?requestfrom=frmnewdatabase&mode=new", True)
                Case "OPEN"
                    Response.Redirect("frmOtherSettings.aspx?requestfrom=frmnewdatabase&mode=open", True)
                Case "OPENSAMPLE"
                    Dim tDataRows As DataRowCollection = Nothing
                    tDataRows = gf_GetDataRows("SELECT doc_storage_path_win, doc_link_path_win FROM preferences;")
                    Dim bHasValidPathSettings As Boolean = True
                    ' The sample counts as ready only when preferences has a row and both Windows
                    ' document paths are non-null and non-empty. Otherwise the user is sent to
                    ' frmOtherSettings to fill them in.
                    If (Not tDataRows Is Nothing) AndAlso tDataRows.Count > 0 Then
                        If tDataRows(0)("doc_storage_path_win") Is DBNull.Value OrElse tDataRows(0)("doc_storage_path_win") = "" Then
                            bHasValidPathSettings = False
                        End If
                        If tDataRows(0)("doc_link_path_win") Is DBNull.Value OrElse tDataRows(0)("doc_link_path_win") = "" Then
                            bHasValidPathSettings = False
                        End If
                    Else
                        bHasValidPathSettings = False
                    End If
                    gp_cnGlobal(False)
                    If Not bHasValidPathSettings Then
                        Response.Redirect("frmOtherSettings.aspx?requestfrom=frmnewdatabase&mode=opensample", True)
                    End If
                    ' Only reached when the sample's paths are valid. A stored return URL is cut
                    ' back to its last "/", so "app/sub/page.aspx" becomes "app/sub", and the
                    ' client-side fp_Redirect is registered to run on load.
                    Dim strRequestReturnURL As String = Session("strRequestReturnURL") & ""
                    If strRequestReturnURL.Length > 0 Then
                        strRequestReturnURL = strRequestReturnURL.Substring(0, strRequestReturnURL.LastIndexOf("/"))
                        ClientScript.RegisterStartupScript(Me.GetType(), "Close-n-Refresh", "fp_Redirect()", True)
                    End If
            End Select

        End If

    End Sub

    Public Sub gp_GetCompanyInfo()
        Try
            Dim lstrSql As String = ""
            Dim tmpValue As String = ""
            lstrSql = ""
            ' Reads the first company_name of ol_client as a scalar through the session
            ' connection.
            lstrSql = "SELECT company_name FROM ol_client;"
            tmpValue = gf_ExecuteQueryScalar(lstrSql, Session("cnGlobal"))

            ' In Visual Basic a Nothing string equals "", so a missing result also stores an empty
            ' company name. Any exception is swallowed and leaves the previous session value as it
            ' was.
            If tmpValue = "" Then
                Session("gs_CoName") = ""
            Else
                Session("gs_CoName") = tmpValue
            End If
           

        Catch Exp As Exception

        End Try
    End Sub

    Public Sub fp_updateCompanyTable()

        Dim lstrSql As String = ""
        Dim lCoName As String = ""
        Dim lclient_id As Integer
        Dim lcoId As String = ""
        Dim bnewRecord As Boolean = False
        'Update ol_client table
        'Creating ne record in the ol_client
        Dim intRecs As Integer = Integer.Parse(gf_ExecuteQueryScalar("SELECT COUNT(id) FROM ol_client;", Session("cnGlobal")))

        ' An empty ol_client gets one row with a new GUID id, the cleaned typed company name,
        ' client id 1 and eo_version 1 or 0 by product mode.
        If intRecs = 0 Then
            lstrSql = "INSERT INTO ol_client (id, company_name, ol_client_id ,eo_version)"
            lstrSql += " VALUES('" & System.Guid.NewGuid().ToString() & "' , '" & gf_CleanString(txtCompanyName.Text.Trim()) & "', 1 , '" & If(gs_ProductMode.ToUpper() = "ENGINEEROFFICE", 1, 0) & "');"
            gf_ExecuteQuery(CType(Session("cnGlobal"), SqlClient.SqlConnection), lstrSql)
            bnewRecord = True
        End If
        intRecs = Integer.Parse(gf_ExecuteQueryScalar("SELECT COUNT(user_id) FROM user_table;", Session("cnGlobal")))
        ' An empty user_table gets one active, licensed Admin logon tied to client id 1, so a
        ' fresh database can be logged into.
        If intRecs = 0 Then
            lstrSql = "INSERT INTO user_table (user_id, user_logon,user_password,is_active, status, is_licensed, ol_client_id )"
            lstrSql += " VALUES('" & System.Guid.NewGuid().ToString() & "' , 'Admin','Admin',1, 'Active', 1, 1 );"
            gf_ExecuteQuery(CType(Session("cnGlobal"), SqlClient.SqlConnection), lstrSql)
            bnewRecord = True
        End If
        ' Updates run only when neither insert happened; if either table was empty, the existing
        ' client row is left untouched.
        If bnewRecord = False Then ' Update Existing record
            Dim rows As DataRowCollection = Nothing
            rows = gf_GetDataRows("SELECT id, company_name, ol_client_id FROM ol_client;")
            If Not rows Is Nothing AndAlso rows.Count > 0 Then
                If rows(0)("id") IsNot DBNull.Value Then lcoId = rows(0)("id").ToString()
                ' A stored non-empty company name is kept; otherwise the session name is used, so
                ' opening a database never overwrites a name it already holds.
                If (rows(0)("company_name") IsNot DBNull.Value) AndAlso rows(0)("company_name") <> "" Then lCoName = rows(0)("company_name").ToString() Else lCoName = Session("gs_CoName") & ""
                ' A null ol_client_id falls back to 1, the same value the insert uses.
                If rows(0)("ol_client_id") IsNot DBNull.Value Then lclient_id = CInt(rows(0)("ol_client_id")) Else lclient_id = 1
                lstrSql = "UPDATE ol_client "
                lstrSql += "SET company_name = '" & gf_CleanString(lCoName) & "' ,"
                lstrSql += " ol_client_id = " & lclient_id & ", "
                lstrSql += " eo_version = " & If(gs_ProductMode.ToUpper() = "ENGINEEROFFICE", 1, 0) & " "
                ' Only the first row's id is updated, with any single quote doubled inside the
                ' literal.
                lstrSql += " WHERE id = '" & lcoId.Replace("'", "''") & "';"
                gf_ExecuteQuery(CType(Session("cnGlobal"), SqlClient.SqlConnection), lstrSql)
            End If
        End If
    End Sub

    Public Function gf_LicKeyCheck60(ByRef pCN As SqlClient.SqlConnection) As Integer
        Dim liLicResult As Integer
        Dim liReturn As Integer
        Dim liTimeLockResult As Integer

        ' Licensing and time lock are checked only when the session has a company name. Otherwise
        ' liTimeLockResult keeps its default of 0 and the Select below takes Case 0.
        If Session("gs_CoName") <> "" Then
            liLicResult = TimeLockRegLic.gf_CheckLicensing(pCN, CStr(Session("gs_CoName")), "AO2014", "ElriTec2014", "2014V150")
            liTimeLockResult = TimeLockRegLic.gf_CheckTimeLock(CStr(Session("gs_CoName")), "AO2014", "ElriTec2014", "2014V150")
        Else
            gb_InEvalMode = True
            liReturn = 0
        End If

        Select Case liTimeLockResult
            Case 0
                ' A time-lock result of 0 rechecks licensing with the current product code and
                ' leaves evaluation mode; the function returns 0.
                liLicResult = TimeLockRegLic.gf_CheckLicensing(pCN, CStr(Session("gs_CoName")), TimeLockRegLic.gs_ProdCode, "ElriTec2014", "2014V150")
                gb_InEvalMode = False
                liReturn = 0
            ' Results 999 and 1000 are handled the same way: the paid-user count defaults to 5
            ' when it is 0, a non-zero licensing result resets the product flavor, code and name,
            ' and evaluation mode stays on.
            Case 999
                If TimeLockRegLic.gvi_NumOfPaidUsers = 0 Then
                    TimeLockRegLic.gvi_NumOfPaidUsers = 5
                End If
                If liLicResult <> 0 Then
                    TimeLockRegLic.gs_ProdFlavor = "ENT"
                    TimeLockRegLic.gs_ProdCode = "AO2014"
                    TimeLockRegLic.gs_ProdName = "ElriTec Enterprise"
                    ' The second assignment to gs_ProdName is the value that stands.
                    TimeLockRegLic.gs_ProdName = "ElriTec2014"
                End If
                gb_InEvalMode = True
                liReturn = 0
            Case 1000
                If TimeLockRegLic.gvi_NumOfPaidUsers = 0 Then
                    TimeLockRegLic.gvi_NumOfPaidUsers = 5
                End If
                If liLicResult <> 0 Then
                    TimeLockRegLic.gs_ProdFlavor = "ENT"
                    TimeLockRegLic.gs_ProdCode = "AO2014"
                    TimeLockRegLic.gs_ProdName = "ElriTec Enterprise"
                    TimeLockRegLic.gs_ProdName = "ElriTec2014"
                End If
                gb_InEvalMode = True
                liReturn = 0
            ' Any other time-lock result keeps evaluation mode and is returned to the caller as
            ' is; the listed cases all return 0.
            Case Else
                gb_InEvalMode = True
                liReturn = liTimeLockResult
        End Select

        Return liReturn
    End Function
#End Region

#Region "Create Database Using Script"


    ''' <summary>
    ''' Function to create database and initialize the necessary tables.
    ''' </summary>
    Private Function gf_CreateSQLDatabaseUsingScript(ByVal pBlankDB As Boolean, ByRef pCreateDBErrorMsg As String) As Boolean
        ' Any exception from setup or creation is turned into an error string (message, an HTML
        ' break, then stack trace) returned through pCreateDBErrorMsg, with result False.
        Try
            f_ErrorMessage = ""

            ' A new creation helper is filled from the trimmed form fields before
            ' gf_CreateDatabase runs, so the inputs validated in cmdOK_Click are what it uses.
            f_ObjDBCreate = New AONewDB()
            ' Setting Property
            f_ObjDBCreate.gs_ServerName = txtSQLServerName.Text.Trim()
            f_ObjDBCreate.gs_UserName = txtSQLUserID.Text.Trim()
            f_ObjDBCreate.gs_Password = txtSQLPassword.Text.Trim()
            f_ObjDBCreate.gs_DatabaseName = txtDatabaseName.Text.Trim()
            ' gb_IsAppModeAO is set to False only in the alternate product mode; otherwise it
            ' keeps the helper's own default.
            If gs_ProductMode.ToUpper() = "ENGINEEROFFICE" Then
                f_ObjDBCreate.gb_IsAppModeAO = False
            End If
            ' Both the table-creation script and the master database file are resolved under the
            ' site's Database_SQLScripts folder.
            f_ObjDBCreate.gs_ScriptPath = Server.MapPath("Database_SQLScripts/AO2014_CreateTables.sql")
            f_ObjDBCreate.gs_MasterDBPath = Server.MapPath("Database_SQLScripts/MasterDB.cdb")
            ' Windows authentication on the helper follows radio item 1, matching how cmdOK_Click
            ' validated the inputs.
            If chkAuthenticationMode.Items(1).Selected Then
                f_ObjDBCreate.gb_WindowsAuthentication = True
            Else
                f_ObjDBCreate.gb_WindowsAuthentication = False
            End If
            Dim strErrMsg As String = ""
            ' The helper writes its own error text straight into the caller's ByRef argument, and
            ' its Boolean result is passed back unchanged.
            If True = f_ObjDBCreate.gf_CreateDatabase(pCreateDBErrorMsg) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            f_ErrorMessage = ex.Message & "<BR>" & ex.StackTrace
            pCreateDBErrorMsg = f_ErrorMessage
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Function copies the sample database to location specified by ini settings
    ''' </summary>
    Private Sub fp_CopySampleDatafile(ByVal pstrSampleDataFileName As String)
        Dim lstrSampleFullPathAndFileName As String = String.Empty
        Dim lstrDestFullPathAndFileName As String = String.Empty
        Dim strSampleDataFileName As String = String.Empty
        strSampleDataFileName = pstrSampleDataFileName
        ' The destination is built on the site's own drive: the text up to and including the first
        ' ":" of the mapped site path, such as "D:" from "D:\site", followed by a product-specific
        ' data folder. With no colon the prefix is empty and the path starts at "\".
        If gs_ProductMode.ToUpper() = "ENGINEEROFFICE" Then
            lstrDestFullPathAndFileName = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "\EngineerOfficeData\2014\" & strSampleDataFileName & ".mdf"
        Else
            lstrDestFullPathAndFileName = Server.MapPath(".").Substring(0, Server.MapPath(".").IndexOf(":") + 1) & "\ElriTecData\2014\" & strSampleDataFileName & ".mdf"
        End If
        ' The built path is passed through ff_LocalPath before use.
        lstrDestFullPathAndFileName = ff_LocalPath(lstrDestFullPathAndFileName)

        ' The same installed sample data file is the source for every product mode; only the
        ' destination name differs.
        lstrSampleFullPathAndFileName = Server.MapPath("Database_SQLScripts/AOEO2014_Sample_Datafile2014.mdf")

        Dim lobjFileInfo As FileInfo = New FileInfo(lstrDestFullPathAndFileName)
        ' Copying happens only when the destination data file does not exist yet, so a sample
        ' already copied is reused as it stands.
        If Not lobjFileInfo.Exists() Then
            ' Folder creation and permission errors are swallowed here; a missing folder will then
            ' make the copies below fail silently.
            If Not Directory.Exists(lobjFileInfo.DirectoryName) Then
                Try
                    Directory.CreateDirectory(lobjFileInfo.DirectoryName)
                    Dim strGivenPath As String = lobjFileInfo.DirectoryName
                    Try
                        Dim DirInfo As New System.IO.DirectoryInfo(strGivenPath)
                        Call gp_ApplyFolderPermission(DirInfo)
                    Catch objEx As Exception
                    End Try
                Catch objEx As Exception
                End Try
            End If

            Dim fromFileName As String = (lstrSampleFullPathAndFileName)
            If IO.File.Exists(fromFileName) Then
                Dim ToDirName As String = lobjFileInfo.DirectoryName
                If Not Directory.Exists(ToDirName) = True Then
                    Try
                        Directory.CreateDirectory(ToDirName)
                    Catch exp As Exception
                    End Try
                End If
                Try
                    Dim DirInfo As New System.IO.DirectoryInfo(ToDirName)
                    Call gp_ApplyFolderPermission(DirInfo)
                Catch objEx As Exception
                End Try
                Try
                    ' The data file is copied first, then the handler waits 6000 ms (6 seconds)
                    ' and reports whether the copy is still busy. Copy errors are swallowed.
                    IO.File.Copy(fromFileName, ff_LocalPath(ToDirName & "\" & strSampleDataFileName & ".mdf"))
                    Threading.Thread.Sleep(6000)
                    Dim strMesg As String = ""
                    If FileIsBusy(ff_LocalPath(ToDirName & "\" & strSampleDataFileName & ".mdf"), strMesg) = True Then
                        txtMessage.ForeColor = Drawing.Color.Maroon
                        txtMessage.Text = strMesg
                    End If
                Catch exp As Exception
                End Try
                Try
                    ' The log file is found by swapping ".mdf" for "_log.ldf", so "x.mdf" becomes
                    ' "x_log.ldf". It is copied and checked the same way.
                    Dim DataLogFromfile As String = fromFileName.Replace(".mdf", "_log.ldf")
                    IO.File.Copy(DataLogFromfile, ff_LocalPath(ToDirName & "\" & strSampleDataFileName & "_log.ldf"))
                    Threading.Thread.Sleep(6000)
                    Dim strMesg As String = ""
                    If FileIsBusy(ff_LocalPath(ToDirName & "\" & strSampleDataFileName & "_log.ldf"), strMesg) = True Then
                        txtMessage.ForeColor = Drawing.Color.Maroon
                        txtMessage.Text = strMesg
                    End If
                Catch exp As Exception
                End Try
            Else
                ' Without the installed sample nothing is copied, and the message is shown in
                ' maroon.
                txtMessage.ForeColor = Drawing.Color.Maroon
                txtMessage.Text = "Installed Sample Data file could not be located."
            End If
        End If
        ' Permissions are applied to the destination path and the path is stored in session even
        ' when no copy took place, so fp_AttachSQLDatabase always gets a path.
        gp_ApplyFolderFilePermission(lstrDestFullPathAndFileName)
        Session("SampleDBpath") = lstrDestFullPathAndFileName

    End Sub


    ''' <summary>
    ''' Function to attach SQL database by given file name and initial catalog
    ''' </summary>
    Private Sub fp_AttachSQLDatabase(ByVal pstrServerName As String, ByVal pstrUserID As String, ByVal pstrUserPWD As String, ByVal pstrSampleDataFilePathAndName As String, ByVal pstrSampleDBName As String)

        Dim ltmpConnectstr As String
        Dim lqryStringToAttachDB As String
        Try
            ltmpConnectstr = ""
            lqryStringToAttachDB = ""
            ' The server-level connection has no Initial Catalog: item 0 uses SQL logon with the
            ' given credentials, and otherwise integrated security is used.
            If chkAuthenticationMode.Items(0).Selected = True Then
                'Connection String To Attach SQL Data File on SQL Server,User provided SQL Server Authendication
                ltmpConnectstr = "Data Source=" & pstrServerName & ";"
                ltmpConnectstr = ltmpConnectstr & "Persist Security Info=True;User ID=" & pstrUserID & ";Password=" & pstrUserPWD & ";"
            Else
                'Connection String To Attach SQL Data File on SQL Server, User provided TRUSTED Security 
                ltmpConnectstr = "Data Source=" & pstrServerName & ";"
                ltmpConnectstr = ltmpConnectstr & "Persist Security Info=False;Integrated Security = SSPI;"
            End If
            'Script to Attach SQL Database from a single sample file
            lqryStringToAttachDB = "CREATE DATABASE [" & pstrSampleDBName.Replace("]", "]]") & "] ON "
            lqryStringToAttachDB = lqryStringToAttachDB & "( FILENAME = N'" & pstrSampleDataFilePathAndName.Replace("'", "''") & "' ), "
            ' The log path is derived the same way as in fp_CopySampleDatafile, so both files must
            ' sit together under the matching names.
            Dim pstrSampleLogFilePathAndName As String = pstrSampleDataFilePathAndName.Replace(".mdf", "_log.ldf")
            lqryStringToAttachDB = lqryStringToAttachDB & " ( FILENAME = N'" & pstrSampleLogFilePathAndName.Replace("'", "''") & "' )"
            lqryStringToAttachDB = lqryStringToAttachDB & "FOR ATTACH;"
            Dim dbConStrBuilder As New SqlConnectionStringBuilder(ltmpConnectstr)
            Using dbCon As New SqlConnection(dbConStrBuilder.ConnectionString)
                dbCon.Open()
                Try
                    ' gf_CreateSQLAccounts runs on the session connection before the attach, and
                    ' any error from it is ignored.
                    gf_CreateSQLAccounts(CType(Session("cnGlobal"), SqlConnection))
                Catch ex As Exception

                End Try
                If dbCon.State = ConnectionState.Open Then
                    Using dbCommand As New SqlCommand
                        dbCommand.CommandText = lqryStringToAttachDB
                        dbCommand.Connection = dbCon
                        ' The CREATE DATABASE ... FOR ATTACH runs on the server connection. Every
                        ' exception in this method is swallowed, so a failed attach (for example,
                        ' a catalog that already exists) shows up only when cmdOK_Click opens the
                        ' catalog.
                        dbCommand.ExecuteNonQuery()
                    End Using
                End If

            End Using
        Catch ex As Exception

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Mirrors the rule in Page_Load: the server, user and password boxes are editable only while
    ''' SQL logon (item 0) is selected.
    ''' </summary>
    Protected Sub chkAuthenticationMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAuthenticationMode.SelectedIndexChanged
        If chkAuthenticationMode.Items(0).Selected = True Then
            txtSQLUserID.Enabled = True
            txtSQLPassword.Enabled = True
            txtSQLServerName.Enabled = True
        Else
            txtSQLUserID.Enabled = False
            txtSQLPassword.Enabled = False
            txtSQLServerName.Enabled = False
        End If
    End Sub

End Class
