Imports BQTimeLock2014Net
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Web.HttpServerUtility
Imports System.Web.UI.Page
Imports System.IO
Imports System.Reflection
Imports System.Configuration
Imports System.Web.Configuration


''' <summary>
''' Builds the per-session startup configuration: it reads Web.config and a settings file and stores
''' the mode, product name, help link, version, connection details, paths and culture in Session,
''' plus module-level values such as gs_ProdFlavor, gvi_NumOfPaidUsers, gs_ProductMode and
''' gs_PatchUpdateURL. After the common mode setup, control splits into two paths. The host path
''' builds connection strings from session-supplied server and database IDs and Web.config
''' credentials. The settings-file path reads everything from the ini file and redirects to the
''' admin startup page when the application is not yet configured. gp_InitializeSettingsFilePath
''' must run before any ff_GetSettings call, because every read takes its file location from
''' Session("gs_SettingPath"). Any database open failure writes an HTML error page and ends the
''' response.
''' </summary>
Public Module mdlStartUp
    ''' <summary>
    ''' To get the value from Web Config file and Setting File.
    ''' </summary>
    Public Sub gp_LoadApplicationSettings()
        Dim ls_Version As String
        Dim ls_Coname As String = ""
        Dim ls_EnableSecureLogin As String
        Dim ls_UserName As String
        Dim ls_SQL As String
        Dim lo_dt As DataTable
        ' A missing HostMode key and a false value both give the same non-host defaults; CBool
        ' throws if the key holds text that is not a boolean.
        If ConfigurationManager.AppSettings("HostMode") IsNot Nothing Then
            If CBool(ConfigurationManager.AppSettings("HostMode")) Then
                HttpContext.Current.Session("Mode") = "HOST"
                HttpContext.Current.Session("HelpFileLink") = "WebiHelp/elriteconline.htm"

                ' In host mode the product name must be present in Web.config, since calling
                ' ToString on a missing key throws.
                HttpContext.Current.Session("gs_MyProductName") = WebConfigurationManager.AppSettings("MyProductName").ToString
            Else
                HttpContext.Current.Session("Mode") = ""
                HttpContext.Current.Session("HelpFileLink") = "ElriTec2014Help/index.htm"
                HttpContext.Current.Session("gs_MyProductName") = "ElriTec"
            End If
        Else
            HttpContext.Current.Session("Mode") = ""
            HttpContext.Current.Session("HelpFileLink") = "ElriTec2014Help/index.htm"

            HttpContext.Current.Session("gs_MyProductName") = "ElriTec"
        End If


        ' Must come before the version fallback below, which reads AppVer from the file path this
        ' call stores in Session.
        Call gp_InitializeSettingsFilePath()

        ' The file version is taken from the DLL of the executing assembly on disk.
        Dim lo_Ver As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)

        ls_Version = lo_Ver.FileVersion


        If ls_Version Is Nothing Or ls_Version = "" Or ls_Version = "0.0.0.0" Then
            ls_Version = ff_GetSettings("APPSETTINGS", "AppVer", HttpContext.Current.Session("gs_SettingPath"))
        End If

        ' The "Version: " label is stored with the value, so pages can show it as it is.
        ls_Version = "Version: " & ls_Version
        HttpContext.Current.Session("ls_Version") = ls_Version

        ' The host branch reads DBID, SID, LicKey, NumOfLicUser and adID from Session, so they
        ' must already be there; ToString on a missing DBID or SID throws.
        If HttpContext.Current.Session("Mode") = "HOST" Then
            ' If either ID is empty, all host setup is skipped and only the mode, help link,
            ' product name, version and the product mode set at the end are filled in.
            If HttpContext.Current.Session("DBID").ToString.ToUpper = "" Or HttpContext.Current.Session("SID").ToString.ToUpper = "" Then
            Else

                ' Only BQOP gives the PRO flavor. BQOE, BQOEPlus, any other key and a missing key
                ' all fall through to ENT.
                Select Case HttpContext.Current.Session("LicKey")
                    Case "BQOP" 'PREMIUM Online
                        gs_ProdFlavor = "PRO"
                    Case "BQOE", "BQOEPlus" 'PREMIUM ENTERPRISE Online
                        gs_ProdFlavor = "ENT"
                    Case Else
                        gs_ProdFlavor = "ENT"
                End Select

                ' Appending "" turns a missing value into an empty string, so an absent count also
                ' gives the default of 2000. CShort throws for values above 32767.
                If HttpContext.Current.Session("NumOfLicUser") & "" = "" Then
                    gvi_NumOfPaidUsers = 2000
                Else
                    gvi_NumOfPaidUsers = CShort(HttpContext.Current.Session("NumOfLicUser"))
                End If

                ' Called before the lookup below, which takes its connection from
                ' Session("cnGlobalHost").
                Call gp_cnGlobalHost(True)

                ls_SQL = "SELECT adEmail, IsOwner FROM AccountDetail "
                ' Single quotes in adID are doubled and the value is wrapped in braces, so adID
                ' abc becomes WHERE adID ='{abc}'.
                ls_SQL += " WHERE adID ='{" & Replace(HttpContext.Current.Session("adID") & "", "'", "''") & "}';"
                lo_dt = gf_GetDataTable(CType(HttpContext.Current.Session("cnGlobalHost"), SqlClient.SqlConnection), ls_SQL, 1, 1000, 1000, True)
                ' IsOwner is preset to 0, so it stays defined when the lookup returns no table or
                ' no rows.
                HttpContext.Current.Session("IsOwner") = 0
                If Not lo_dt Is Nothing Then
                    If lo_dt.Rows.Count > 0 Then
                        HttpContext.Current.Session("adEmail") = lo_dt.Rows(0).Item("adEmail")
                        HttpContext.Current.Session("IsOwner") = lo_dt.Rows(0).Item("IsOwner")
                    End If
                End If

                ' The server comes from SID and the catalog from DBID. The login comes from the
                ' SQLsaUserID and SQLsaPassword keys in Web.config, which must exist or ToString
                ' throws.
                HttpContext.Current.Session("gs_DataProvider") = "SQL"
                HttpContext.Current.Session("gs_ServerName") = HttpContext.Current.Session("SID").ToString
                HttpContext.Current.Session("gs_InitialCatalog") = HttpContext.Current.Session("DBID").ToString
                HttpContext.Current.Session("gs_saUID") = WebConfigurationManager.AppSettings("SQLsaUserID").ToString
                HttpContext.Current.Session("gs_saPWD") = WebConfigurationManager.AppSettings("SQLsaPassword").ToString


                ' Four strings are built; the SQLNative ones match the plain ones. The
                ' WithoutPassword forms end at "User ID=...;" and are used for logging and for the
                ' comparison with an existing connection.
                HttpContext.Current.Session("gs_ConnectString") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";Password=" & HttpContext.Current.Session("gs_saPWD")
                HttpContext.Current.Session("gs_ConnectStringWithoutPassword") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";"
                HttpContext.Current.Session("gs_ConnectStringSQLNative") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";Password=" & HttpContext.Current.Session("gs_saPWD")
                HttpContext.Current.Session("gs_ConnectStringSQLNativeWithoutPassword") = "Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";"

                Dim ls_ErrorMessage As String = ""
                Dim ls_AdditionalVariables As String = ""
                ' There are three cases. A session connection whose string matches is reopened if
                ' closed. A session connection with a different string is replaced by a new one.
                ' With no session connection, a new one is opened.
                If Not HttpContext.Current.Session("cnGlobal") Is Nothing Then
                    ' An opened SqlConnection reports its ConnectionString without the password by
                    ' default, so a connection to the same server, catalog and user compares equal
                    ' to the password-less form.
                    If CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).ConnectionString = HttpContext.Current.Session("gs_ConnectStringWithoutPassword") Then
                        If CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).State = ConnectionState.Closed Then
                            Try
                                CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).Open()
                            Catch ex As Exception
                                ' Only the password-less string is traced, so the password stays
                                ' out of the log.
                                System.Diagnostics.Trace.TraceError("Database Connection String : " & HttpContext.Current.Session("gs_ConnectStringWithoutPassword") & " " & ex.ToString())
                                ls_ErrorMessage = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                                ls_ErrorMessage = ls_ErrorMessage & "Please contact your administrator.<BR><BR><BR>"

                                ls_AdditionalVariables = ""
                                HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(ls_ErrorMessage, ls_AdditionalVariables, HttpContext.Current.Session("strAdminPage")))
                                ' Response.End stops the request here, so none of the setup below
                                ' runs after a failed open.
                                HttpContext.Current.Response.End()
                            End Try
                        End If
                    Else
                        Dim MsSqlCn As SqlClient.SqlConnection
                        MsSqlCn = New SqlClient.SqlConnection(HttpContext.Current.Session("gs_ConnectString"))
                        Try
                            ' The new connection is opened before the old one is disposed, so a
                            ' failed open leaves the previous session connection untouched.
                            MsSqlCn.Open()
                            CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).Dispose()
                            HttpContext.Current.Session("cnGlobal") = MsSqlCn
                        Catch exsql As SqlClient.SqlException

                            System.Diagnostics.Trace.TraceError("Database Connection String : " & HttpContext.Current.Session("gs_ConnectStringWithoutPassword") & " " & exsql.ToString())
                            ls_ErrorMessage = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            ls_ErrorMessage = ls_ErrorMessage & "Please contact your administrator.<BR><BR><BR>"

                            ls_AdditionalVariables = ""
                            HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(ls_ErrorMessage, ls_AdditionalVariables, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()

                        End Try
                    End If
                Else
                    Dim MsSqlCn As SqlClient.SqlConnection
                    MsSqlCn = New SqlClient.SqlConnection(HttpContext.Current.Session("gs_ConnectString"))
                    Try
                        MsSqlCn.Open()

                        HttpContext.Current.Session("cnGlobal") = MsSqlCn
                    Catch exsql As SqlClient.SqlException
                        ' A login failure gets its own message pointing administrators to the
                        ' database screen. Response.End stops there, so the generic message below
                        ' appears only for other SQL errors.
                        If exsql.Message.ToLower.Contains("login failed for user") Then

                            ls_ErrorMessage = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            ls_ErrorMessage = ls_ErrorMessage & "Your database password is incorrect. "
                            ls_AdditionalVariables = "If you are administrator, please click on below link and open your existing data file."""
                            ls_AdditionalVariables = ls_AdditionalVariables & "To open database screen, you will be prompted with Windows Authentication Logon Dialog.<BR>"
                            HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(ls_ErrorMessage, ls_AdditionalVariables, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()
                        End If
                        System.Diagnostics.Trace.TraceError("Database Connection String : " & HttpContext.Current.Session("gs_ConnectStringWithoutPassword") & " " & exsql.ToString())
                        ls_ErrorMessage = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        ls_ErrorMessage = ls_ErrorMessage & "Please contact your administrator.<BR><BR><BR>"

                        ls_AdditionalVariables = ""
                        HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(ls_ErrorMessage, ls_AdditionalVariables, HttpContext.Current.Session("strAdminPage")))
                        HttpContext.Current.Response.End()
                    Catch ex As Exception
                        System.Diagnostics.Trace.TraceError("Database Connection String : " & HttpContext.Current.Session("gs_ConnectStringWithoutPassword") & " " & ex.ToString())
                        ls_ErrorMessage = HttpContext.Current.Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        ls_ErrorMessage = ls_ErrorMessage & "Please contact your administrator.<BR><BR><BR>"

                        ls_AdditionalVariables = ""
                        HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(ls_ErrorMessage, ls_AdditionalVariables, HttpContext.Current.Session("strAdminPage")))
                        HttpContext.Current.Response.End()

                    End Try

                End If

                ' The command timeout comes from Web.config and defaults to 30 when the key is
                ' missing or empty; CInt throws on text that is not a number.
                If Not ConfigurationManager.AppSettings("AOCommandTimeOut") Is Nothing AndAlso ConfigurationManager.AppSettings("AOCommandTimeOut") <> "" Then
                    HttpContext.Current.Session("AOCommandTimeOut") = CInt(ConfigurationManager.AppSettings("AOCommandTimeOut"))
                Else
                    HttpContext.Current.Session("AOCommandTimeOut") = 30
                End If

                ' No member is called on this object and it is released at once, so only what its
                ' constructor does with the connection string and timeout takes effect.
                Dim lo_SQLNative As SQLNative
                lo_SQLNative = New SQLNative(HttpContext.Current.Session("gs_ConnectString").ToString, CInt(HttpContext.Current.Session("AOCommandTimeOut")))
                lo_SQLNative = Nothing

                ls_SQL = "SELECT company_name FROM ol_client;"
                ' The first company name in ol_client goes into both gs_Coname and
                ' UserCompanyName; an empty result gives empty strings in both.
                ls_Coname = gf_ExecuteQueryScalar(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                If ls_Coname = "" Then
                    HttpContext.Current.Session("gs_Coname") = ""
                    HttpContext.Current.Session("UserCompanyName") = ""
                Else
                    HttpContext.Current.Session("gs_Coname") = ls_Coname
                    HttpContext.Current.Session("UserCompanyName") = ls_Coname
                End If

                Call gs_InitializeGlobilization()
                Call gp_SetCultureSessions()

                ' The settings path is stored again before the report-path reads below.
                Call gp_InitializeSettingsFilePath()
                HttpContext.Current.Session("ID") = HttpContext.Current.Session.SessionID

                ' A non-empty CustomInvoiceReportsPath replaces both the invoice and report
                ' folders. When it is empty they fall back to InvoicesPath and ReportsPath already
                ' in Session, with "" turning a missing value into an empty string.
                HttpContext.Current.Session("CustomInvoiceReportsPath") = ff_GetSettings("APPSETTINGS", "CustomInvoiceReportsPath", HttpContext.Current.Session("gs_SettingPath"))
                If HttpContext.Current.Session("CustomInvoiceReportsPath") = "" Then
                    HttpContext.Current.Session("gs_CustomInvoicesPath") = HttpContext.Current.Session("InvoicesPath") & ""
                    HttpContext.Current.Session("gs_CustomReportsPath") = HttpContext.Current.Session("ReportsPath") & ""
                Else
                    HttpContext.Current.Session("gs_CustomInvoicesPath") = HttpContext.Current.Session("CustomInvoiceReportsPath") & ""
                    HttpContext.Current.Session("gs_CustomReportsPath") = HttpContext.Current.Session("CustomInvoiceReportsPath") & ""
                    ' Failures to create the folder are swallowed, so a bad path does not stop
                    ' startup; problems show up only when the folder is later used.
                    If Not Directory.Exists(HttpContext.Current.Session("CustomInvoiceReportsPath")) Then
                        Try
                            Directory.CreateDirectory(HttpContext.Current.Session("CustomInvoiceReportsPath"))
                        Catch
                        End Try
                    End If
                End If
                HttpContext.Current.Session("gs_ReportExportsPath") = ff_GetSettings("APPSETTINGS", "ReportExportsPathHostMode", HttpContext.Current.Session("gs_SettingPath"))
                ' With no setting, exports go under the application's physical root; a root of
                ' C:\site\ gives C:\site\ReportExports\.
                If HttpContext.Current.Session("gs_ReportExportsPath") = "" Then
                    HttpContext.Current.Session("gs_ReportExportsPath") = HttpContext.Current.Request.PhysicalApplicationPath & "ReportExports\"
                End If
                If Not Directory.Exists(HttpContext.Current.Session("gs_ReportExportsPath")) Then
                    Try
                        Directory.CreateDirectory(HttpContext.Current.Session("gs_ReportExportsPath"))
                    Catch
                    End Try
                End If
            End If

        Else
            ' The number of records per AJAX load defaults to 29 when the setting is empty.
            HttpContext.Current.Session("NOOFAJAXRECORDS") = ff_GetSettings("APPSETTINGS", "NOOFAJAXRECORDS", HttpContext.Current.Session("gs_SettingPath"))
            If HttpContext.Current.Session("NOOFAJAXRECORDS") = "" Then
                HttpContext.Current.Session("NOOFAJAXRECORDS") = 29
            End If

            Dim ls_Url As String
            Dim ls_ReturnURL As String
            Dim ls_ReturnPath As String
            Dim ls_AdminPage As String
            ' The last path segment of the request URL is dropped, so ".../app/Login.aspx" becomes
            ' ".../app". The return URL is that base plus /Default.aspx, and the admin page is
            ' /Admin/frmStartupOptions.aspx under it.
            ls_Url = HttpContext.Current.Request.Url.OriginalString
            ls_Url = ls_Url.Substring(0, ls_Url.LastIndexOf("/"))
            ls_ReturnURL = ls_Url & "/Default.aspx"
            ' The physical folder of the current request is passed with backslashes turned into
            ' forward slashes, after the return URL in the query string.
            ls_ReturnPath = "ReturnURL=" & ls_ReturnURL & "&ReturnPath=" & HttpContext.Current.Server.MapPath(".").Replace("\", "/")
            ls_AdminPage = ls_Url & "/Admin/frmStartupOptions.aspx?" & ls_ReturnPath
            HttpContext.Current.Session("strAdminPage") = ls_AdminPage
            HttpContext.Current.Session("BQAppMode") = ff_GetSettings("APPSETTINGS", "BQAPPMODE", HttpContext.Current.Session("gs_SettingPath"))
            If Not HttpContext.Current.Session("BQAppMode") Is Nothing Then
                ' An empty BQAPPMODE, or one containing NEW, is treated as unconfigured and sends
                ' the user to the admin startup page. The True argument ends the response, so
                ' nothing below runs.
                If HttpContext.Current.Session("BQAppMode") = "" Or CType(HttpContext.Current.Session("BQAppMode"), String).ToUpper.Contains("NEW") Then
                    HttpContext.Current.Response.Redirect(ls_AdminPage, True)
                End If
            End If

            HttpContext.Current.Session("gs_DataProvider") = ff_GetSettings("APPSETTINGS", "DataProvider", HttpContext.Current.Session("gs_SettingPath"))
            ' ProdCode and PWD are stored encrypted in the settings file and decrypted here; the
            ' other values are used as read.
            HttpContext.Current.Session("ProdCode") = DoDecrypt(ff_GetSettings("APPSETTINGS", "ProdCode", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("gs_ServerName") = ff_GetSettings("APPSETTINGS", "ServerName", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_InitialCatalog") = ff_GetSettings("APPSETTINGS", "InitialCatalog", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saUID") = ff_GetSettings("APPSETTINGS", "UID", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saPWD") = DoDecrypt(ff_GetSettings("APPSETTINGS", "PWD", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("UseWinAuth") = ff_GetSettings("APPSETTINGS", "UseWinAuth", HttpContext.Current.Session("gs_SettingPath"))

            ' Only the SQL provider with no catalog redirects to setup; other providers with an
            ' empty catalog continue into the connection code.
            If HttpContext.Current.Session("gs_InitialCatalog") = "" And HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                HttpContext.Current.Response.Redirect(HttpContext.Current.Session("strAdminPage"), True)
                Exit Sub
            Else

                ' Unlike the host branch, an existing session connection is reused without
                ' checking its connection string and is only reopened if closed.
                If Not HttpContext.Current.Session("cnGlobal") Is Nothing Then
                    If CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).State = ConnectionState.Closed Then
                        CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).Open()
                    End If
                Else
                    Call gp_cnGlobal(True)
                End If
                Try
                    ' Any query failure is swallowed and leaves gs_SecuredLogin unset, while an
                    ' empty result stores 0.
                    ls_EnableSecureLogin = gf_ExecuteQueryScalar("SELECT flag_secure_login FROM ol_client;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                    If ls_EnableSecureLogin.Trim() <> "" Then
                        HttpContext.Current.Session("gs_SecuredLogin") = ls_EnableSecureLogin
                    Else
                        HttpContext.Current.Session("gs_SecuredLogin") = 0
                    End If
                Catch
                End Try

                Try
                    ' A failure here clears UserCompanyName instead of aborting startup.
                    ls_UserName = gf_ExecuteQueryScalar("SELECT company_name, ol_client_id FROM ol_client", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                    HttpContext.Current.Session("UserCompanyName") = ls_UserName
                Catch
                    HttpContext.Current.Session("UserCompanyName") = ""
                End Try

                HttpContext.Current.Session("LinkedFilePath") = ff_GetSettings("APPSETTINGS", "FileAttachmentPath", HttpContext.Current.Session("gs_SettingPath"))
                HttpContext.Current.Session("LogFilePath") = ff_GetSettings("APPSETTINGS", "LogPath", HttpContext.Current.Session("gs_SettingPath"))

                ' Culture setup runs only after the session connection has been opened and the
                ' ol_client reads are done.
                Call gs_InitializeGlobilization()
                Call gp_SetCultureSessions()

                ' Called with False as the last step of the settings-file branch, after every
                ' query on the session connection.
                Call gp_cnGlobal(False)
            End If
        End If
        ' Runs on both branches, including host sessions that skipped setup because of empty IDs.
        HttpContext.Current.Session("ProductMode") = ff_GetSettings("APPSETTINGS", "ProductMode", HttpContext.Current.Session("gs_SettingPath"))
        ' The IsNot Nothing check covers a settings read that returns no value, which also gives
        ' the default mode.
        If HttpContext.Current.Session("ProductMode") IsNot Nothing Then
            ' An empty value or a case-insensitive match of the default name selects the default
            ' mode; any other non-empty value, even a misspelled one, selects EngineerOffice.
            If HttpContext.Current.Session("ProductMode") = "" OrElse CType(HttpContext.Current.Session("ProductMode"), String).ToUpper = "ELRITEC" Then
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

        ' The update-list address depends only on gs_ProductMode, compared in upper case.
        If gs_ProductMode.ToUpper = "ENGINEEROFFICE" Then
            gs_PatchUpdateURL = "http://updates.example/UserService/EO2014Updates.txt"
        Else
            gs_PatchUpdateURL = "http://updates.example/UserService/AO2014Updates.txt"
        End If


    End Sub
    ''' <summary>
    ''' Stores the setting file path in the session.
    ''' </summary>
    Public Sub gp_InitializeSettingsFilePath()
        Dim ls_SettingFilePath As String

        ' The application's virtual root is mapped to its physical folder and
        ' Setting\AO2014Setting.ini is appended, so a root of C:\site gives
        ' C:\site\Setting\AO2014Setting.ini.
        ls_SettingFilePath = System.Web.HttpContext.Current.Server.MapPath(System.Web.HttpContext.Current.Request.ApplicationPath) & "\Setting\AO2014Setting.ini"
        HttpContext.Current.Session("gs_SettingPath") = ls_SettingFilePath
    End Sub

End Module
