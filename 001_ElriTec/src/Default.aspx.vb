Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Configuration
Imports TimeLockRegLic
Imports BRINOMEX.UtilityCode
Partial Class _Default
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on every request. First it sets Session("IsLocalRequest") from the caller's address. On
    ''' the first load only, it picks the mode and, in host mode, builds the per-database session
    ''' from the decrypted MagicString. In every mode it then makes sure Session("cnGlobal") is open
    ''' and fills the status and patch messages. Postbacks skip all of that and only refresh the
    ''' user list and the evaluation banner at the end.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Put user code to initialize the page here
        Dim ls_ipaddress As String = Request.UserHostAddress

        If (Request.IsLocal) Then
            Session("IsLocalRequest") = True
        ElseIf ls_ipaddress.StartsWith("192.168") Or ls_ipaddress.StartsWith("10.") _
        Or (ls_ipaddress.Substring(0, 6) >= "172.16" And ls_ipaddress.Substring(0, 6) <= "172.31") Then
            Session("IsLocalRequest") = True
        Else
            Session("IsLocalRequest") = False
        End If

        ' The setup below runs once per page visit. The values it puts in session and in controls
        ' carry through later postbacks such as the login click.
        If Not Page.IsPostBack Then

            ' A "loginaction=destroy" parameter, in any letter case, wipes the whole session
            ' before anything else reads it. Everything below then rebuilds session state from
            ' nothing.
            If Me.Page.Request.QueryString("loginaction") IsNot Nothing Then
                If Me.Page.Request.QueryString("loginaction").ToLower() = "destroy" Then
                     Current.Session.Clear()
                End If
            End If

            ' The flag is shared outside this page. It is cleared right after the banner is shown,
            ' so the session-expired notice appears on one load only.
            If gb_SessionTimeOutFlag = True Then
                divSessionExpired.Visible = True
                gb_SessionTimeOutFlag = False
            End If

            ' A missing HostMode key and a false value lead to the same non-host defaults,
            ' including the call to gp_LoadApplicationSettings. A true value selects "HOST", and
            ' the product name then comes from the MyProductName key. CBool throws if the setting
            ' is not a Boolean string.
            If Not System.Configuration.ConfigurationManager.AppSettings("HostMode") Is Nothing Then
                If CBool(System.Configuration.ConfigurationManager.AppSettings("HostMode")) Then
                    Current.Session("Mode") = "HOST"
                    Current.Session("HelpFileLink") = "ElriTecHelp/elriteconline.htm"
                    Current.Session("gs_MyProductName") = (System.Web.Configuration.WebConfigurationManager.AppSettings("MyProductName").ToString())
                Else
                    Current.Session("Mode") = ""
                    Current.Session("HelpFileLink") = "ElriTec2014Help/index.htm"
                    Current.Session("gs_MyProductName") = "ElriTec"
                    gp_LoadApplicationSettings()
                End If
            Else
                Current.Session("Mode") = ""
                Current.Session("HelpFileLink") = "ElriTec2014Help/index.htm"
                Current.Session("gs_MyProductName") = "ElriTec"
                gp_LoadApplicationSettings()
            End If

            Dim ls_strErrorMessage As String
            Dim ls_MessageToSupport As String

            ' Host mode takes its database identity from the request, not from local
            ' configuration. Requests with no query string at all are sent to HostAppURL instead.
            If Current.Session("Mode") = "HOST" Then
                '1. Get querystring values and initialize database.Once initiated and set it be permanent 
                '   so that restart of browser without querystring do not change DB
                If Request.QueryString IsNot Nothing AndAlso Request.QueryString.Count > 0 Then
                    ' MagicString is decrypted and then parsed as a query string of its own. A
                    ' value repeated in it yields its first occurrence through GetValues(...)(0),
                    ' and a missing key yields "".
                    Dim ls_MagicString As String
                    ls_MagicString = Request.QueryString("MagicString")
                    ls_MagicString = DoDecryptSafeMode(ls_MagicString)
                    Dim params As Specialized.NameValueCollection = HttpUtility.ParseQueryString(ls_MagicString)
                    Dim ls_DBID As String = If(params.GetValues("DBID") Is Nothing, "", params.GetValues("DBID")(0))
                    Dim ls_SID As String = If(params.GetValues("SID") Is Nothing, "", params.GetValues("SID")(0))

                    ' Both DBID and SID must be present. If either is empty, this whole block is
                    ' skipped without a redirect, and the page falls through to the shared
                    ' connection code with whatever connection string the session already holds.
                    If ls_DBID <> "" And ls_SID <> "" Then
                        Current.Session("DBID") = ls_DBID
                        Current.Session("SID") = ls_SID
                        Current.Session("actID") = If(params.GetValues("actID") Is Nothing, "", params.GetValues("actID")(0))
                        Current.Session("adID") = If(params.GetValues("adID") Is Nothing, "", params.GetValues("adID")(0))
                        Current.Session("LicKey") = If(params.GetValues("LicKey") Is Nothing, "", params.GetValues("LicKey")(0))

                        ' "BQOP" maps to the Professional flavor. "BQOE", "BQOEPlus", an empty key
                        ' and any other value all end up as Enterprise, because the second Case
                        ' and Case Else set the same values.
                        Select Case Current.Session("LicKey")
                            Case "BQOP"
                                gs_ProdFlavor = "PRO"
                                gs_ProdFlavorFullName = "Professional"
                            Case "BQOE", "BQOEPlus"
                                gs_ProdFlavor = "ENT"
                                gs_ProdFlavorFullName = "Enterprise"
                            Case Else
                                gs_ProdFlavor = "ENT"
                                gs_ProdFlavorFullName = "Enterprise"
                        End Select

                        ' A missing NumOfLicUser gives 2000 paid users. Otherwise CShort converts
                        ' the text, so it must be numeric and within -32768..32767. For example,
                        ' "25" gives 25 and "40000" throws.
                        Current.Session("NumOfLicUser") = If(params.GetValues("NumOfLicUser") Is Nothing, "", params.GetValues("NumOfLicUser")(0))
                        If Current.Session("NumOfLicUser") = "" Then
                            gvi_NumOfPaidUsers = 2000
                        Else
                            gvi_NumOfPaidUsers = CShort(Current.Session("NumOfLicUser"))
                        End If

                        ' The session entry is replaced with the numeric count, so an empty
                        ' parameter is stored as 2000 rather than "".
                        Current.Session("NumOfLicUser") = gvi_NumOfPaidUsers
                        Current.Session("EvaluateTORTAZASampleDBView") = If(params.GetValues("EvaluateTORTAZASampleDBView") Is Nothing, "False", params.GetValues("EvaluateTORTAZASampleDBView")(0))


                        ' This sets up Session("cnGlobalHost"), which the account lookup just
                        ' below passes to gf_GetDataTable. It has to run before that query.
                        gp_cnGlobalHost(True) 'initialize cnGlobal host variable

                        Dim ls_strSQLGetAccount As String
                        ls_strSQLGetAccount = "SELECT adEmail, IsOwner FROM AccountDetail "

                        ' adID is wrapped in braces, and any single quote inside it is doubled to
                        ' stay within the SQL literal. An adID of abc produces WHERE adID
                        ' ='{abc}'.
                        ls_strSQLGetAccount += " WHERE adID ='{" & Replace(CStr(Session("adID")), "'", "''") & "}';"

                        Dim tblAccount As DataTable = gf_GetDataTable(CType(Session("cnGlobalHost"), SqlConnection), ls_strSQLGetAccount, 1, 1000, 1000, True)

                        ' IsOwner starts at 0 so that a missing account row still leaves a defined
                        ' value. In that case adEmail is not set at all.
                        Current.Session("IsOwner") = 0

                        If tblAccount IsNot Nothing AndAlso tblAccount.Rows.Count > 0 Then
                            Current.Session("adEmail") = tblAccount.Rows(0).Item("adEmail")
                            Current.Session("IsOwner") = tblAccount.Rows(0).Item("IsOwner")
                        End If

                        ' These fixed defaults are assigned again by the shared block after the
                        ' mode branch. The later values are the ones the session keeps; for
                        ' example, CompanyName ends as the shorter string.
                        Current.Session("CSS") = "blue.css"
                        Current.Session("gs_ol_client") = 1
                        Current.Session("CompanyName") = "Sample Vendor Inc"
                        Current.Session("PhoneNo") = "(555) 010-0199"
                        Current.Session("Email") = "sales@vendor.example"
                        Current.Session("NoOfAjaxRecords") = 30
                        Current.Session("constant_projectTypeBillable") = New Guid("{00000001-0000-0000-0000-000000000000}")
                        Current.Session("constant_projectTypeRFP") = New Guid("{00000002-0000-0000-0000-000000000000}")
                        Current.Session("constant_DocumentTypeFolder") = New Guid("{00000016-0000-0000-0000-000000000000}")

                        Current.Session("gs_DataProvider") = "SQL"
                        ' Server and catalog repeat the SID and DBID parameters checked above. The
                        ' connection therefore targets exactly the database the caller named.
                        Current.Session("gs_ServerName") = If(params.GetValues("SID") Is Nothing, "", params.GetValues("SID")(0))
                        Current.Session("gs_InitialCatalog") = If(params.GetValues("DBID") Is Nothing, "", params.GetValues("DBID")(0))

                        ' The SQL credentials come from appSettings. ToString throws if
                        ' SQLsaUserID or SQLsaPassword is missing.
                        Current.Session("gs_saUID") = System.Web.Configuration.WebConfigurationManager.AppSettings("SQLsaUserID").ToString()
                        Current.Session("gs_saPWD") = System.Web.Configuration.WebConfigurationManager.AppSettings("SQLsaPassword").ToString()

                        ' gs_ConnectString is the string actually opened, and
                        ' fp_IsSameConnectString compares against it. The two "WithoutPassword"
                        ' variants are only used in messages shown to the user, and the first of
                        ' them adds an OLE DB Provider prefix.
                        Current.Session("gs_ConnectString") = "Data Source=" & Current.Session("gs_ServerName") & ";" _
                                & "Initial Catalog=" & Current.Session("gs_InitialCatalog") & ";" _
                                & "User ID=" & Current.Session("gs_saUID") & ";" & "Password=" & Current.Session("gs_saPWD")

                        Current.Session("gs_ConnectStringWithoutPassword") = "Provider=SQLOLEDB;Data Source=" & Current.Session("gs_ServerName") & ";" _
                                & "Initial Catalog=" & Current.Session("gs_InitialCatalog") & ";" _
                                & "User ID=" & Current.Session("gs_saUID") & ";"

                        Current.Session("gs_ConnectStringSQLNative") = "Data Source=" & Current.Session("gs_ServerName") & ";" _
                                & "Initial Catalog=" & Current.Session("gs_InitialCatalog") & ";" _
                                & "User ID=" & Current.Session("gs_saUID") & ";" & "Password=" & Current.Session("gs_saPWD")

                        Current.Session("gs_ConnectStringSQLNativeWithoutPassword") = "Data Source=" & Current.Session("gs_ServerName") & ";" _
                                & "Initial Catalog=" & Current.Session("gs_InitialCatalog") & ";" _
                                & "User ID=" & Current.Session("gs_saUID") & ";"

                        ' An existing connection is kept when it matches on everything except the
                        ' password, and it is reopened if it is closed. A different target opens a
                        ' new connection first and closes the old one only on success. A failed
                        ' switch therefore leaves the old connection in session.
                        If Not (Current.Session("cnGlobal") Is Nothing) Then
                            If fp_IsSameConnectString(CType(Current.Session("cnGlobal"), SqlConnection), CStr(Current.Session("gs_ConnectString"))) Then
                                If CType(Current.Session("cnGlobal"), SqlConnection).State = ConnectionState.Closed Then

                                    Try
                                        CType(Current.Session("cnGlobal"), SqlConnection).Open()
                                    Catch ex As Exception

                                        ' Each failure builds an HTML error page, writes it and
                                        ' calls Response.End. Response.End stops the request, so
                                        ' no later setup runs against a missing connection.
                                        ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                                        ls_strErrorMessage += "Database Connection String : " & Current.Session("gs_ConnectStringWithoutPassword") & "<BR>"
                                        ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                                        ls_strErrorMessage += "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
                                        ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                                        ls_MessageToSupport = ""
                                        Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                                        Current.Response.End()
                                    End Try
                                End If
                            Else
                                Dim cn As New System.Data.SqlClient.SqlConnection(CStr(Current.Session("gs_ConnectString")))

                                Try
                                    cn.Open()
                                    CType(Current.Session("cnGlobal"), SqlConnection).Close()
                                    Current.Session("cnGlobal") = cn
                                    ' Culture state is reset only when the session switches to a
                                    ' different database, so cached culture data from the previous
                                    ' database is dropped.
                                    AOCulture.gf_Reset()
                                Catch ex As System.Data.SqlClient.SqlException

                                    ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                                    ls_strErrorMessage += "Database Connection String : " & Current.Session("gs_ConnectStringWithoutPassword") & "<BR>"
                                    ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                                    ls_strErrorMessage += "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
                                    ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                                    ls_MessageToSupport = ""
                                    Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                                    Current.Response.End()
                                End Try
                            End If
                        Else
                            ' No connection in session yet, so a fresh one is opened and stored as
                            ' Session("cnGlobal").
                            Dim cn As New System.Data.SqlClient.SqlConnection(CStr(Current.Session("gs_ConnectString")))
                            Try
                                cn.Open()
                                Current.Session("cnGlobal") = cn
                            Catch ex As System.Data.SqlClient.SqlException

                                ' A bad password is recognised by the lowercased server message
                                ' text. That case gets its own message and ends the response, so
                                ' the generic report below it only runs for other SQL errors.
                                If ex.Message.ToLower.Contains("login failed for user") Then

                                    ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                                    ls_strErrorMessage += "Database Connection String : " & Current.Session("gs_ConnectStringWithoutPassword") & "<BR>"
                                    ls_strErrorMessage += "Your database password is incorrect. "
                                    ls_MessageToSupport = "If you are administrator, please click on below link and open your existing data file."""
                                    ls_MessageToSupport += "To open database screen, you will be prompted with Windows Authentication Logon Dialog.<BR>"
                                    Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                                    Current.Response.End()
                                End If

                                ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                                ls_strErrorMessage += "Database Connection String : " & Current.Session("gs_ConnectStringWithoutPassword") & "<BR>"
                                ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                                ls_strErrorMessage += "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
                                ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                                ls_MessageToSupport = ""
                                Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                                Current.Response.End()
                            Catch ex As Exception

                                ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                                ls_strErrorMessage += "Database Connection String : " & Current.Session("gs_ConnectStringWithoutPassword") & "<BR>"
                                ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                                ls_strErrorMessage += "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
                                ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                                ls_MessageToSupport = ""
                                Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                                Current.Response.End()
                            End Try
                        End If

                        ' A missing or empty AOCommandTimeOut falls back to 30. Otherwise CInt
                        ' converts it, so "120" gives 120 and non-numeric text throws.
                        If Not System.Configuration.ConfigurationManager.AppSettings("AOCommandTimeOut") Is Nothing Then
                            If Not String.Compare(System.Configuration.ConfigurationManager.AppSettings("AOCommandTimeOut"), "") = 0 Then
                                Current.Session("AOCommandTimeOut") = CInt(System.Configuration.ConfigurationManager.AppSettings("AOCommandTimeOut"))
                            Else
                                Current.Session("AOCommandTimeOut") = 30
                            End If
                        Else
                            Current.Session("AOCommandTimeOut") = 30
                        End If

                        ' Only the constructor runs here: the object is released at once. Whatever
                        ' this step does comes from building a SQLNative with the current
                        ' connection string and timeout.
                        Dim objBQDataHost As New SQLNative(Current.Session("gs_ConnectString").ToString(), CInt(Session("AOCommandTimeOut")))
                        objBQDataHost = Nothing

                        Dim ls_SQL As String
                        Dim ls_Coname As String

                        ' The company name is read through the session connection. Both branches
                        ' store the same value in the label and in Session("gs_Coname").
                        ls_SQL = "SELECT company_name FROM ol_client;"
                        ls_Coname = gf_ExecuteQueryScalar(ls_SQL, Current.Session("cnGlobal"))

                        If ls_Coname = "" Then
                            Me.lblCompanyName.Text = ""
                            Current.Session("gs_Coname") = ""
                        Else
                            Me.lblCompanyName.Text = ls_Coname
                            Current.Session("gs_Coname") = ls_Coname
                        End If

                        ' Globalization is initialized before the culture session values are set
                        ' from it, and the settings file path is set after both.
                        gs_InitializeGlobilization()
                        gp_SetCultureSessions() 'set culture sessions

                        gp_InitializeSettingsFilePath()

                        '------------------------------------------------------------
                        '********************************* Set Session variales
                        Current.Session("UPLOADPATH") = System.Configuration.ConfigurationManager.AppSettings("UploadPath")
                        ' Session("ID") mirrors the ASP.NET session identifier for code that reads
                        ' it under that key.
                        Current.Session("ID") = Current.Session.SessionID

                        lblStatus.Visible = True
                        lblStatus.Text = ""

                        ' In host mode, application settings load only here, once the database
                        ' connection and settings path exist. In non-host mode they were loaded
                        ' earlier, during mode selection.
                        gp_LoadApplicationSettings()

                        gp_LaunchMainPageForHost()
                    End If
                Else
                    ' Redirect with endResponse True stops this request, so none of the shared
                    ' setup below runs when the host page is opened without parameters.
                    Dim magicString As String = System.Web.Configuration.WebConfigurationManager.AppSettings("HostAppURL").ToString()
                    Response.Redirect(magicString, True)
                End If

            Else
                ' Non-host mode keeps Mode empty, and the shared code below then relies on the
                ' connection string already held in session.
                Current.Session("Mode") = ""
            End If

            Dim ls_ProductBuildVersion As String
            ls_ProductBuildVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
            lblCompanyName.Text = CStr(Session("UserCompanyName"))

            Current.Session("ls_Version") = ls_ProductBuildVersion
            ls_ProductBuildVersion = "(V" + ls_ProductBuildVersion.Split("."c)(2) + ")"  ' 3rd token

            lblCurrentVersion.Text = ls_ProductBuildVersion & ""

            ' The Options link opens the page held in Session("strAdminPage") in a sized popup
            ' through the client function OpenCustomizedPage.
            lnkStartUpOptions.Attributes.Add("href", "javascript:OpenCustomizedPage('" & Current.Session("strAdminPage") & "','Options','status=1,top=20,left=70,toolbar=0,width=850,height=800,scrollbars=1,resizable=1')")

            Current.Session("CSS") = "blue.css"
            Current.Session("gs_ol_client") = 1
            ' The product name is rebuilt from ProductMode, replacing the value set during mode
            ' selection. A ProductMode of "X" gives "X 2014", and a missing one gives " 2014".
            Current.Session("gs_MyProductName") = System.Web.HttpContext.Current.Session("ProductMode") & "" & " 2014"

            Current.Session("CompanyName") = "Sample Vendor"
            Current.Session("PhoneNo") = "(555) 010-0199"
            Current.Session("Email") = "sales@vendor.example"
            Current.Session("NoOfAjaxRecords") = 30
            Current.Session("constant_projectTypeBillable") = New Guid("{00000001-0000-0000-0000-000000000000}")
            Current.Session("constant_projectTypeRFP") = New Guid("{00000002-0000-0000-0000-000000000000}")
            Current.Session("constant_DocumentTypeFolder") = New Guid("{00000016-0000-0000-0000-000000000000}")

            ' This repeats the reuse-or-replace logic used in host mode, for every mode.
            ' Session("gs_ConnectString") must be set by now. Messages here strip the password
            ' with fp_ConnectStringWithoutPassword, and switching databases here does not reset
            ' culture state.
            If Not (Current.Session("cnGlobal") Is Nothing) Then
                If fp_IsSameConnectString(CType(Current.Session("cnGlobal"), SqlConnection), CStr(Current.Session("gs_ConnectString"))) Then
                    If CType(Current.Session("cnGlobal"), SqlConnection).State = ConnectionState.Closed Then
                        Try
                            CType(Current.Session("cnGlobal"), SqlConnection).Open()
                        Catch ex As Exception
                            ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            ls_strErrorMessage += "Database Connection String : " & fp_ConnectStringWithoutPassword(CStr(Current.Session("gs_ConnectString"))) & "<BR>"
                            ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                            ls_strErrorMessage += "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
                            ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                            ls_MessageToSupport = "Please contact System administrator and refer to installation guide section - Security Permission.<BR>"

                            Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                            Current.Response.End()
                        End Try
                    End If
                Else
                    Dim cn As New System.Data.SqlClient.SqlConnection(CStr(Current.Session("gs_ConnectString")))


                    Try
                        cn.Open()
                        CType(Current.Session("cnGlobal"), SqlConnection).Close()
                        Current.Session("cnGlobal") = cn
                    Catch ex As System.Data.SqlClient.SqlException


                        ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        ls_strErrorMessage += "Database Connection String : " & fp_ConnectStringWithoutPassword(CStr(Current.Session("gs_ConnectString"))) & "<BR>"
                        ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                        ls_strErrorMessage += "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
                        ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                        ls_MessageToSupport = "Please contact System administrator and refer to installation guide section - Security Permission.<BR>"

                        Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                        Current.Response.End()
                    End Try
                End If
            Else
                Dim cn As New System.Data.SqlClient.SqlConnection(CStr(Current.Session("gs_ConnectString")))

                Try
                    cn.Open()
                    Current.Session("cnGlobal") = cn
                Catch ex As System.Data.SqlClient.SqlException
                    ' As in host mode, a login failure gets the password-specific message and ends
                    ' the response before the generic message is built.
                    If ex.Message.ToLower.Contains("login failed for user") Then

                        ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        ls_strErrorMessage += "Database Connection String : " & fp_ConnectStringWithoutPassword(CStr(Current.Session("gs_ConnectString"))) & "<BR>"
                        ls_strErrorMessage += "Your database password is incorrect. "
                        ls_MessageToSupport = "If you are administrator, please click on below link and open your existing data file."""
                        ls_MessageToSupport += "To open database screen, you will be prompted with Windows Authentication Logon Dialog.<BR>"
                        Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                        Current.Response.End()
                    End If

                    ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    ls_strErrorMessage += "Database Connection String : " & fp_ConnectStringWithoutPassword(CStr(Current.Session("gs_ConnectString"))) & "<BR>"
                    ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                    ' This handler's message leaves out the stack trace. Instead the exception
                    ' goes to gp_ExceptionHandler before the source is appended.
                    gp_ExceptionHandler(ex)
                    ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                    ls_MessageToSupport = "Please contact System administrator and refer to installation guide section - Security Permission.<BR>"

                    Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                    Current.Response.End()
                Catch ex As Exception

                    ls_strErrorMessage = Session("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    ls_strErrorMessage += "Database Connection String : " & fp_ConnectStringWithoutPassword(CStr(Current.Session("gs_ConnectString"))) & "<BR>"
                    ls_strErrorMessage += "Error Message:-  " & ex.Message & "<BR>"
                    ls_strErrorMessage += "Error Stack Trace :-  " & ex.StackTrace & "<BR>"
                    ls_strErrorMessage += "Error Source :-  " & ex.Source & "<BR><BR><BR>"
                    ls_MessageToSupport = "Please contact System administrator and refer to installation guide section - Security Permission.<BR>"

                    Current.Response.Write(gf_BuildHTMLErrMsg(ls_strErrorMessage, ls_MessageToSupport, Current.Session("strAdminPage")))
                    Current.Response.End()
                End Try
            End If
            ' The timeout is computed again for every mode with the same rule: missing or empty
            ' means 30, otherwise the integer value of the setting.
            If Not System.Configuration.ConfigurationManager.AppSettings("AOCommandTimeOut") Is Nothing Then
                If Not String.Compare(System.Configuration.ConfigurationManager.AppSettings("AOCommandTimeOut"), "") = 0 Then
                    Current.Session("AOCommandTimeOut") = CInt(System.Configuration.ConfigurationManager.AppSettings("AOCommandTimeOut"))
                Else
                    Current.Session("AOCommandTimeOut") = 30
                End If
            Else
                Current.Session("AOCommandTimeOut") = 30

            End If

            Dim objBQData As New SQLNative(Current.Session("gs_ConnectString").ToString(), CInt(Session("AOCommandTimeOut")))
            objBQData = Nothing


            ' DBMode=NEW marks a freshly created database. The company name is read from it for
            ' the login page. If the read fails, UserCompanyName is set to "" rather than failing
            ' the page.
            If Not Request.QueryString("DBMode") Is Nothing AndAlso Request.QueryString("DBMode").ToUpper = "NEW" Then 'New(empty)DB Created
                Try
                    Dim lsSQL As String = "SELECT company_name, ol_client_id FROM ol_client"
                    Dim l_coname As String = gf_ExecuteQueryScalar(lsSQL, Current.Session("cnGlobal"))
                    Current.Session("UserCompanyName") = l_coname
                    Current.Session("gs_CoName") = l_coname
                Catch ex As Exception
                    Current.Session("UserCompanyName") = ""
                End Try

                ' This status text gives the default credentials of a new database and links to a
                ' getting started guide.
                lblStatus.Text = "Your data file was created successfully.To get started, please login in with User Name as <b>Admin</b> and Password as <b>Admin</b>. <BR> "
                lblStatus.Text += "It is highly recommended to view <a href=""http://docs.vendor.example/media/PDF/ao/2014/ElriTec-Getting-Started-Guide-2014.pdf"" target=""_blank"">getting started tutorial.</a>"

            End If


            ' The patch message shows only when the setting is exactly "-1", and any other value
            ' hides both the label and the info element. When the key is missing, the label shows
            ' but info keeps its markup visibility. Either visible case caches the text in
            ' Session("PatchUpdateMessage").
            If Not ConfigurationManager.AppSettings("ShowPatchUpdateMessageOnDefault") Is Nothing Then
                If Not String.Compare(ConfigurationManager.AppSettings("ShowPatchUpdateMessageOnDefault"), "-1") = 0 Then
                    lblPatchUpdateMessage.Visible = False
                    info.Visible = False
                Else
                    lblPatchUpdateMessage.Visible = True
                    info.Visible = True
                    lblPatchUpdateMessage.Text = gp_GetUpdates(True)
                    Session("PatchUpdateMessage") = lblPatchUpdateMessage.Text
                End If
            Else
                lblPatchUpdateMessage.Visible = True
                lblPatchUpdateMessage.Text = gp_GetUpdates(True)
                Session("PatchUpdateMessage") = lblPatchUpdateMessage.Text
            End If

        End If

        ' This runs on postbacks too, so the user list is refetched on each request. It needs
        ' Session("cnGlobal") from the first load to still be in session.
        fillAjaxSessions()

        Dim lii_EvalModeMsg As String = ""
        Dim str_SubscriptionValidationMsg As String = ""

        ' The banner appears only when gf_IsInEvalMode returns True and the message variable is
        ' non-empty afterwards.
        If gf_IsInEvalMode(lii_EvalModeMsg, str_SubscriptionValidationMsg) Then
            If lii_EvalModeMsg <> "" Then
                lblEvalMsg.Text = lii_EvalModeMsg
                pnlEvalAlert.Visible = True
            End If
        End If

        ' The company label is set last from UserCompanyName, overriding the earlier assignments.
        ' A missing value becomes "" through the string concatenation.
        lblCompanyName.Text = Session("UserCompanyName") & ""
        ' The hidden field hands the product mode to client script.
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
    End Sub

    ''' <summary>
    ''' Sets client-side attributes on the login controls just before rendering. Any exception is
    ''' swallowed so the login page still renders.
    ''' </summary>
    Private Sub _Default_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            txtUserName.Attributes.Add("autocomplete", "off")

            ' When gs_SecuredLogin is "0", typing or focusing in the user name box calls GetItems
            ' with 'user_ajax', the session key filled by fillAjaxSessions. A value containing '['
            ' is cleared first.
            If Current.Session("gs_SecuredLogin") = "0" Then
                txtUserName.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'user_ajax',false);")
                txtUserName.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'user_ajax',false);")
            End If

            ' The purchase link's product id depends on gs_ProductMode, compared without regard to
            ' letter case, and every other mode uses the default one.
            If gs_ProductMode.ToUpper() = "ENGINEEROFFICE" Then
                lnkReadyToBuy.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('http://www.vendor.example/ProductOverview.asp?prodId=EO','EngineerOffice','status=1,resizable=1'); Nwnd.focus();return false;")
            Else 'Default ElriTec
                lnkReadyToBuy.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('http://www.vendor.example/ProductOverview.asp?prodId=AO','ElriTec','status=1,resizable=1'); Nwnd.focus();return false;")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Caches the selectable user names in Session("user_ajax") for the name autocomplete. Errors
    ''' are rethrown to Page_Load.
    ''' </summary>
    Protected Sub fillAjaxSessions()
        Try
            Dim l_sql As String = ""
            ' Each row is one text column in the form "logon |. id", for example "admin |. 7".
            ' Only licensed, active users of client 1 are listed, ordered by logon.
            l_sql = "SELECT user_logon + ' |. ' +  CAST(user_id AS VARCHAR(100)) as ID FROM [user_table] u WHERE u.ol_client_id = 1 AND u.is_licensed = 1 AND u.status = 'Active' ORDER BY u.user_logon;"

            Session("user_ajax") = gf_GetDataTable2(CType(Current.Session("cnGlobal"), SqlConnection), l_sql)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Handles the login button. A pending database update blocks the attempt. On success it
    ''' prepares the session and redirects to the dashboard; on failure it shows the evaluation and
    ''' status messages.
    ''' </summary>
    Protected Sub ibOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibOk.Click
        Try
            Session("PatchUpdateNotificationClosed") = False
            Dim s_EvalMsg As String = ""
            Dim s_StatusMsg As String = ""
            Dim l_blnLoggedIn As Boolean = False
            Dim li_DateDiffInMinutes As Integer

            Dim ls_UpdatesInProgress As String = gf_GetSettings("", "UPDATES_IN_PROGRESS", "0", "String") ' if 1 updates are in progress. If updates are stuck this setting will never reset.
            If ls_UpdatesInProgress = "1" Then
                ' If the timestamp setting is missing, the fallback is now plus 20 minutes, so the
                ' difference is -20 and the user is told to wait. The string is parsed with the
                ' current culture's date rules and compared against UTC now.
                Dim ldtt_SP2UpdateDateTime As String = CStr(gf_GetSettings("", "SP2_Update_DateTime", CStr(DateAdd(DateInterval.Minute, 20, DateTime.UtcNow)), "String"))
                li_DateDiffInMinutes = DateDiff(DateInterval.Minute, CType(ldtt_SP2UpdateDateTime, Date), DateTime.UtcNow)
                ' DateDiff subtracts the stored time from now. A stored 10:00 checked at 10:20
                ' gives 20, which is over 15, so the flag is cleared and the user is told the
                ' updates failed. Login is still not attempted on this click.
                If li_DateDiffInMinutes > 15 Then
                    gf_WriteSettings("", "UPDATES_IN_PROGRESS", "0")
                    s_StatusMsg = "It seems that the recent updates were not applied to your database. Please contact our customer care."
                    lblStatus.Visible = True
                    lblStatus.Text = s_StatusMsg
                Else
                    s_StatusMsg = "Some important updates are being applied to the database. Please wait and try again later."
                    lblStatus.Visible = True
                    lblStatus.Text = s_StatusMsg
                End If
                Return
            End If

            ' Both inputs go through gf_CleanString before validation. The two message variables
            ' are read afterwards to decide what to show.
            l_blnLoggedIn = gf_LoginValidateCode(gf_CleanString(txtUserName.Text), gf_CleanString(txtPassword.Text), s_EvalMsg, s_StatusMsg) 'If login is successful no messages will be returned


            If l_blnLoggedIn = True Then 'successful login
                ' The session connection is made usable before the steps below run against it: it
                ' is reopened when closed, or created through gp_cnGlobal when missing.
                If Not CType(Current.Session("cnGlobal"), SqlConnection) Is Nothing Then
                    If CType(Current.Session("cnGlobal"), SqlConnection).State = ConnectionState.Closed Then
                        CType(Current.Session("cnGlobal"), SqlConnection).Open()
                    End If
                Else
                    gp_cnGlobal(True)
                End If
                ' --------------------------------------------------------
                ' ******************************************* Set Session variales
                Dim objAccount As New Security(Session("gs_user_id").ToString)

                ' These dashboard date settings are reset to today for the user id that the
                ' successful validation put into session.
                gf_WriteSettings(CStr(Session("gs_user_id")), "DASH_TEDate", FormatDateTime(Date.Now, DateFormat.ShortDate))
                gf_WriteSettings(CStr(Session("gs_user_id")), "DASH_MilestoneDate", FormatDateTime(Date.Now, DateFormat.ShortDate))

                ' Schema patches run on every successful login, before the user reaches the
                ' dashboard.
                DeployDatabaseChanges.ApplySchemaPatches()

                'Load a report in RAM to avoid cold report launch problem
                Dim thread1 As System.Threading.Thread = New System.Threading.Thread(AddressOf Load_A_Report)
                ' Marked as background so the warm-up thread does not hold the process open, and
                ' started without waiting so the redirect is not delayed.
                thread1.IsBackground = True
                thread1.Start()

                ' The evaluation message travels to the next page through session, and it is
                ' cleared when there is none.
                If s_EvalMsg <> "" Then
                    Session("ReturnedSubscriptionValidationMsg") = s_EvalMsg
                Else
                    Session("ReturnedSubscriptionValidationMsg") = Nothing
                End If

                Try
                    ' Any error from the connectivity check or the ping is ignored, so it cannot
                    ' block a login that already succeeded.
                    If fp_IsInternetConnectionAvailable() Then
                        POSTElriTecPingToBRINOMEX()
                    End If
                Catch ex As Exception
                End Try


                ' Redirect with endResponse True stops the request here, so the message handling
                ' below applies only to failed logins.
                Response.Redirect("Main/Dashboard.aspx", True)
            End If

            ' When both messages are present, both are shown. The text "\n" here is two literal
            ' characters, not a line break. Alert.Show gets the raw text, and the label then turns
            ' "\n\n" into "<br>" and drops single "\n" sequences: "A\n\nB\nC" becomes "A<br>BC".
            If s_EvalMsg <> "" And s_StatusMsg <> "" Then

                If s_EvalMsg.Contains("\n") = True Then
                    Alert.Show(s_EvalMsg)
                    s_EvalMsg = s_EvalMsg.Replace("\n\n", "<br>").Replace("\n", "")
                End If

                lblEvalMsg.Text = s_EvalMsg
                pnlEvalAlert.Visible = True
                lblStatus.Text = s_StatusMsg
                lblStatus.Visible = True

            ElseIf s_EvalMsg <> "" Then

                ' A subscription that cannot be validated sends the user to the license page, with
                ' a return address back to this page. The redirect ends the request, so the lines
                ' after it do not run.
                If s_EvalMsg.Contains("Application is unable to validate your subscription") Then
                    Session("ReturnedSubscriptionValidationMsg") = s_EvalMsg

                    Session("ReturnURL") = "../Default.aspx"
                    Response.Redirect("Company/frmlicense.aspx", True)
                    Response.End()

                End If
                If s_EvalMsg.Contains("\n") = True Then
                    Alert.Show(s_EvalMsg)
                    s_EvalMsg = s_EvalMsg.Replace("\n\n", "<br>").Replace("\n", "")
                End If
                lblEvalMsg.Text = s_EvalMsg
                pnlEvalAlert.Visible = True
                lblStatus.Visible = False
            Else
                pnlEvalAlert.Visible = False
                lblStatus.Visible = True
                lblStatus.Text = s_StatusMsg
            End If

        Catch ex As Exception
            ' Any failure during login shows one generic message instead of the exception text.
            lblStatus.Visible = True
            lblStatus.Text = "Unable to log in at this time. Please try again later."
        End Try
    End Sub

    ''' <summary>
    ''' Parses the string with SqlConnectionStringBuilder and drops the Password key. The result is
    ''' used for on-screen messages and for comparing connections. A malformed connection string
    ''' makes the builder throw.
    ''' </summary>
    Private Function fp_ConnectStringWithoutPassword(ByVal ls_ConnectString As String) As String
        Dim lo_Builder As New SqlConnectionStringBuilder(ls_ConnectString)
        lo_Builder.Remove("Password")
        Return lo_Builder.ConnectionString
    End Function

    ''' <summary>
    ''' Two connections count as the same when their strings are equal after the password is
    ''' removed, so a change of password alone does not trigger a reconnect.
    ''' </summary>
    Private Function fp_IsSameConnectString(ByVal cn As SqlConnection, ByVal ls_ConnectString As String) As Boolean
        Return fp_ConnectStringWithoutPassword(cn.ConnectionString) = fp_ConnectStringWithoutPassword(ls_ConnectString)
    End Function


    ''' <summary>
    ''' On Error Resume Next makes every failure in loading or closing the report silent. This is
    ''' how a background warm-up can fail without affecting the user.
    ''' </summary>
    Private Sub Load_A_Report()
        On Error Resume Next
        Dim MyRpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        MyRpt.Load(Server.MapPath("~\Reports\Project List.rpt"))
        MyRpt.Close()
    End Sub

    ''' <summary>
    ''' With Show=TRUE in the query string, this writes the process, request and page identities to
    ''' the response and then ends it. Any other Show value writes nothing.
    ''' </summary>
    Private Sub fp_DebugUserEnvironment()

        If Not Request.QueryString("Show") Is Nothing Then
            If Request.QueryString("Show").ToUpper = "TRUE" Then
                ' 1. This will give you NT Login (e.g. what your app pool user account is running under). 
                '   So this needs to be given access to the SQL database in question. 
                '2. You can get the current users identity from Page.User.Identity.Identity.Name, or
                '   Request.LogonUserIdentity.Name Or it can be found in Environment.UserName 
                Try


                ' Only a NullReferenceException from an identity property is turned into the word
                ' "Error". Other exceptions still pass through the outer Finally.
                Try
                    Response.Write("<DIV>")

                    'NT Login (e.g. what your app pool user account is running under). 
                    'So this needs to be given access to the SQL database in question. 
                    Response.Write("Request LogonUserIdentity VARIABLE -------------------------")
                    Response.Write("<BR>")
                    Response.Write("<BR>Request LogonUserIdentity Name: " & Request.LogonUserIdentity.Name)
                    Response.Write("<BR>")

                    Response.Write("<BR>Request LogonUserIdentity User: " & Request.LogonUserIdentity.User.ToString)
                    Response.Write("<BR>")
                    Response.Write("<BR>Request LogonUserIdentity Owner: " & Request.LogonUserIdentity.Owner.ToString)
                    Response.Write("<BR>")
                    Response.Write("<BR>")

                    Response.Write("ENVIRONMENT VARIABLE-----------------------------------------")
                    Response.Write("<BR>")

                    Response.Write("<BR>Environment Username: " & System.Environment.UserName.ToString)
                    Response.Write("<BR>")

                    Response.Write("<br>Environment User Domain Name: " & System.Environment.UserDomainName.ToString)
                    Response.Write("<BR>")


                    'You can get the current users identity from Page.User.Identity.Identity.Name
                    Response.Write("<BR>")
                    Response.Write("Page User Identity VARIABLE----------------------------------")
                    Response.Write("<BR>")

                    Response.Write("<br>Page User Identity Name: " & Me.Page.User.Identity.Name.ToString)
                    Response.Write("<BR>")

                    Response.Write("<br>Page User IsAuthenticated: " & Me.Page.User.Identity.IsAuthenticated.ToString)
                    Response.Write("<BR>")

                    Response.Write("<br>Page User AuthenticationType: " & Me.Page.User.Identity.AuthenticationType.ToString)

                    Response.Write("<DIV>")
                    Response.Write("<BR>")
                    Response.Write("<BR>")
                    Response.Write("<DIV>")


                Catch oEx As NullReferenceException


                    Response.Write("Error")
                End Try

                Finally

                    ' The response ends in every case once Show=TRUE matched, whether the output
                    ' was complete or not.
                    Response.End()
                End Try

            End If

        End If
    End Sub

    ''' <summary>
    ''' ReturnURL lets the license page send the user back here after the license step.
    ''' </summary>
    Protected Sub lnkLicense_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkLicense.Click
        Session("ReturnURL") = "../Default.aspx"
        Response.Redirect("Company/frmlicense.aspx", True)
    End Sub
End Class
