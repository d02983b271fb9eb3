' The login of Default.aspx (gf_LoginValidateCode), the licence gate behind it, and the routine that
' opens a user's session once the gate is passed (gp_OpenUserSession). They run against the SQL
' Server stand-in on 127.0.0.1,1433, in a company database the fixture creates with the rows the
' login reads, and with the licence stand-in (stubs/Licensing) that refuses every key.
Public Class LoginTests
    Implements IClassFixture(Of LoginDatabase)

    Private ReadOnly f_Db As LoginDatabase

    Public Sub New(ByVal pDb As LoginDatabase)
        f_Db = pDb
    End Sub

    ' A request with a fresh session on the company connection, as Default.aspx leaves it before
    ' the login button is clicked.
    Private Function fp_NewSession() As Web.SessionState.HttpSessionState
        Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("Default.aspx", "http://127.0.0.1/Default.aspx", ""), New Web.HttpResponse(New IO.StringWriter()))
        Dim lo_Container As New Web.SessionState.HttpSessionStateContainer(Guid.NewGuid.ToString("N"), New Web.SessionState.SessionStateItemCollection(), _
            New Web.HttpStaticObjectsCollection(), 20, True, Web.HttpCookieMode.UseCookies, Web.SessionState.SessionStateMode.InProc, False)
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, lo_Container)
        Web.HttpContext.Current = lo_Context
        mdlGlobalDeclarations.gs_ProductMode = "ElriTec"
        lo_Context.Session("cnGlobal") = f_Db.Connection
        lo_Context.Session("gs_ol_client") = 1
        Return lo_Context.Session
    End Function

    <Fact>
    Public Sub Login_WrongPassword_IsRefusedWithTheStatusMessage()
        Dim lo_Session = fp_NewSession()
        Dim ls_Eval As String = "", ls_Status As String = ""

        Assert.False(gf_LoginValidateCode("Admin", "wrong", ls_Eval, ls_Status))
        Assert.Equal("Invalid user name or password.", ls_Status)
        Assert.Equal("", ls_Eval)
        Assert.Null(lo_Session("ID"))
    End Sub

    <Fact>
    Public Sub Login_InactiveUser_IsRefused()
        Dim lo_Session = fp_NewSession()
        Dim ls_Eval As String = "", ls_Status As String = ""

        Assert.False(gf_LoginValidateCode("Former", "Former", ls_Eval, ls_Status))
        Assert.Equal("Your user account is not active. Please contact your administrator.", ls_Status)
        Assert.Null(lo_Session("gs_user_id"))
    End Sub

    <Fact>
    Public Sub Login_RightPassword_IsStoppedAtTheLicenceGate()
        Dim lo_Session = fp_NewSession()
        Dim ls_Eval As String = "", ls_Status As String = ""

        ' The stored key is offered to the licence library and refused; the evaluation is over.
        Assert.False(gf_LoginValidateCode("Admin", "Admin", ls_Eval, ls_Status))
        ' Default.aspx sends this message on to Company/frmlicense.aspx.
        Assert.StartsWith("Application is unable to validate your subscription", ls_Eval)
        Assert.Equal("", ls_Status)
        Assert.Null(lo_Session("ID"))
        Assert.Null(lo_Session("gs_user_id"))
    End Sub

    <Fact>
    Public Sub OpenUserSession_OpensTheSessionThePagesCheck()
        Dim lo_Session = fp_NewSession()

        gp_OpenUserSession(LoginDatabase.AdminID)

        ' The guard every page starts with: Session("ID") <> Session.SessionID means expired.
        Assert.Equal(lo_Session.SessionID, lo_Session("ID"))
        Assert.Equal(LoginDatabase.AdminID, lo_Session("gs_user_id"))
        Assert.Equal("Administrator", lo_Session("UserName"))
        ' Dashboard reads the chart privileges by position: edit_charts, use_charts.
        Assert.Equal(New String() {"0", "1"}, Security.gf_getSecurity(Security.SecModules.Charts))
    End Sub

    <Fact>
    Public Sub PaidUserCount_ExtraLicensedUsersLoseTheirLicence()
        fp_NewSession()
        TimeLockRegLic.gvi_NumOfPaidUsers = 2
        Try
            Dim ls_Msg As String = ""
            Assert.False(gf_ValidatePaidUserLicenseCount(ls_Msg))
            Assert.StartsWith("Number of authorized users: 2", ls_Msg)

            gp_ResetAdditionalLicenceKeys()

            Assert.True(gf_ValidatePaidUserLicenseCount(ls_Msg))
            ' The administrator keeps the licence, then the oldest user.
            Assert.Equal("1", gf_ExecuteQueryScalar("SELECT is_licensed FROM user_table WHERE user_logon = 'Admin';", f_Db.Connection))
            Assert.Equal("1", gf_ExecuteQueryScalar("SELECT is_licensed FROM user_table WHERE user_logon = 'Former';", f_Db.Connection))
            Assert.Equal("0", gf_ExecuteQueryScalar("SELECT is_licensed FROM user_table WHERE user_logon = 'Newest';", f_Db.Connection))
        Finally
            TimeLockRegLic.gvi_NumOfPaidUsers = 0
        End Try
    End Sub

End Class

' A new company database on the SQL Server stand-in, with the rows the login path reads: the
' company with a stored licence key, an active administrator (Admin/Admin), a terminated user and
' a newer user, and the administrator's two chart privileges.
Public Class LoginDatabase
    Implements IDisposable

    Public Const AdminID As String = "0000a001-0000-0000-0000-000000000000"
    Public ReadOnly Connection As SqlClient.SqlConnection
    Private Const fc_Server As String = "Data Source=127.0.0.1,1433;User ID=sa;Password=sa;Encrypt=false;"

    Public Sub New()
        Dim ls_Name As String = "LoginTests_" & Guid.NewGuid.ToString("N")
        Using lo_Master As New SqlClient.SqlConnection(fc_Server & "Initial Catalog=master;")
            lo_Master.Open()
            fp_Execute(lo_Master, "CREATE DATABASE [" & ls_Name & "];")
        End Using
        Connection = New SqlClient.SqlConnection(fc_Server & "Initial Catalog=" & ls_Name & ";")
        Connection.Open()
        fp_Execute(Connection, "CREATE TABLE ol_client (id uniqueidentifier NOT NULL PRIMARY KEY, company_name nvarchar(100) NULL, ol_client_id int NULL, license nvarchar(255) NULL, ProductCode nvarchar(50) NULL, license_count int NULL);")
        fp_Execute(Connection, "CREATE TABLE user_table (user_id uniqueidentifier NOT NULL PRIMARY KEY, user_logon nvarchar(50) NULL, user_password nvarchar(50) NULL, clc_user_name nvarchar(100) NULL, is_active int NULL, status nvarchar(20) NULL, is_licensed int NULL, is_deleted int NULL, ol_client_id int NULL, security_group_id uniqueidentifier NULL, create_date datetime NULL);")
        fp_Execute(Connection, "CREATE TABLE security_privilege_category (security_privilege_category_id uniqueidentifier NOT NULL PRIMARY KEY, name nvarchar(50) NULL);")
        fp_Execute(Connection, "CREATE TABLE security_privilege (security_privilege_id uniqueidentifier NOT NULL PRIMARY KEY, security_privilege_category_id uniqueidentifier NULL, code nvarchar(50) NULL);")
        fp_Execute(Connection, "CREATE TABLE user_security_privilege (user_security_privilege_id uniqueidentifier NOT NULL PRIMARY KEY, user_id uniqueidentifier NULL, security_privilege_id uniqueidentifier NULL, is_allowed int NULL);")

        fp_Execute(Connection, "INSERT INTO ol_client (id, company_name, ol_client_id, license, ProductCode, license_count) VALUES ('0000c001-0000-0000-0000-000000000000', 'Test Company', 1, 'TEST-KEY-0001', 'AO2014E', 5);")
        fp_Execute(Connection, "INSERT INTO user_table (user_id, user_logon, user_password, clc_user_name, is_active, status, is_licensed, is_deleted, ol_client_id, security_group_id, create_date) VALUES " & _
                               "('" & AdminID & "', 'Admin', 'Admin', 'Administrator', 1, 'Active', 1, 0, 1, '00000001-0000-0000-0000-000000000000', '2014-03-01'), " & _
                               "('0000a002-0000-0000-0000-000000000000', 'Former', 'Former', 'Former Employee', 0, 'Terminated', 1, 0, 1, '00000002-0000-0000-0000-000000000000', '2014-03-02'), " & _
                               "('0000a003-0000-0000-0000-000000000000', 'Newest', 'Newest', 'Newest Employee', 1, 'Active', 1, 0, 1, '00000002-0000-0000-0000-000000000000', '2014-03-03');")
        fp_Execute(Connection, "INSERT INTO security_privilege_category (security_privilege_category_id, name) VALUES ('0000b001-0000-0000-0000-000000000000', 'Charts');")
        fp_Execute(Connection, "INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, code) VALUES " & _
                               "('0000b101-0000-0000-0000-000000000000', '0000b001-0000-0000-0000-000000000000', 'use_charts'), " & _
                               "('0000b102-0000-0000-0000-000000000000', '0000b001-0000-0000-0000-000000000000', 'edit_charts');")
        fp_Execute(Connection, "INSERT INTO user_security_privilege (user_security_privilege_id, user_id, security_privilege_id, is_allowed) VALUES " & _
                               "('0000b201-0000-0000-0000-000000000000', '" & AdminID & "', '0000b101-0000-0000-0000-000000000000', 1), " & _
                               "('0000b202-0000-0000-0000-000000000000', '" & AdminID & "', '0000b102-0000-0000-0000-000000000000', 0);")
    End Sub

    Private Shared Sub fp_Execute(ByVal pCn As SqlClient.SqlConnection, ByVal pSQL As String)
        Using lo_Cmd As New SqlClient.SqlCommand(pSQL, pCn)
            lo_Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Close()
    End Sub

End Class
