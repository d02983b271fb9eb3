' The login of Default.aspx (gf_LoginValidateCode), the licence gate behind it, and the routine that
' opens a user's session once the gate is passed (gp_OpenUserSession), on a new company file with
' the licence stand-in (stubs/Licensing) that refuses every key.
Public Class LoginTests
    Implements IClassFixture(Of LoginDatabase)

    Private ReadOnly f_Db As LoginDatabase

    Public Sub New(ByVal pDb As LoginDatabase)
        f_Db = pDb
    End Sub

    <Fact>
    Public Sub Login_WrongPassword_IsRefusedWithTheStatusMessage()
        Dim lo_Session = f_Db.NewSession()
        Dim ls_Eval As String = "", ls_Status As String = ""

        Assert.False(gf_LoginValidateCode("Admin", "wrong", ls_Eval, ls_Status))
        Assert.Equal("Invalid user name or password.", ls_Status)
        Assert.Equal("", ls_Eval)
        Assert.Null(lo_Session("ID"))
    End Sub

    <Fact>
    Public Sub Login_InactiveUser_IsRefused()
        Dim lo_Session = f_Db.NewSession()
        Dim ls_Eval As String = "", ls_Status As String = ""

        Assert.False(gf_LoginValidateCode("Former", "Former", ls_Eval, ls_Status))
        Assert.Equal("Your user account is not active. Please contact your administrator.", ls_Status)
        Assert.Null(lo_Session("gs_user_id"))
    End Sub

    <Fact>
    Public Sub Login_RightPassword_IsStoppedAtTheLicenceGate()
        Dim lo_Session = f_Db.NewSession()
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
        Dim lo_Session = f_Db.NewSession()

        gp_OpenUserSession(LoginDatabase.AdminID)

        ' The guard every page starts with: Session("ID") <> Session.SessionID means expired.
        Assert.Equal(lo_Session.SessionID, lo_Session("ID"))
        Assert.Equal(LoginDatabase.AdminID, lo_Session("gs_user_id"))
        Assert.Equal("Admin", lo_Session("UserName"))
        ' Dashboard reads the chart privileges by position: edit_charts, use_charts.
        Assert.Equal(New String() {"0", "1"}, Security.gf_getSecurity(Security.SecModules.Charts))
    End Sub

    <Fact>
    Public Sub PaidUserCount_ExtraLicensedUsersLoseTheirLicence()
        f_Db.NewSession()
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

' The company file of CompanyDatabase with a licence key stored, a terminated user, a newer user,
' and the administrator's edit_charts privilege taken away.
Public Class LoginDatabase
    Inherits CompanyDatabase

    Public Sub New()
        fp_Execute("UPDATE ol_client SET license = 'TEST-KEY-0001', ProductCode = 'AO2014E', license_count = 5;")
        fp_Execute("INSERT INTO user_table (user_id, user_logon, user_password, clc_user_name, is_active, status, is_licensed, is_deleted, ol_client_id, security_group_id, create_date) VALUES " & _
                   "('0000a002-0000-0000-0000-000000000000', 'Former', 'Former', 'Former Employee', 0, 'Terminated', 1, 0, 1, '00000002-0000-0000-0000-000000000000', '2014-03-02'), " & _
                   "('0000a003-0000-0000-0000-000000000000', 'Newest', 'Newest', 'Newest Employee', 1, 'Active', 1, 0, 1, '00000002-0000-0000-0000-000000000000', '2099-03-03');")
        fp_Execute("UPDATE user_security_privilege SET is_allowed = 0 WHERE user_id = '" & AdminID & "' AND security_privilege_id IN " & _
                   "(SELECT security_privilege_id FROM security_privilege WHERE code = 'edit_charts');")
    End Sub

    Private Sub fp_Execute(ByVal pSQL As String)
        Using lo_Cmd As New SqlClient.SqlCommand(pSQL, Connection)
            lo_Cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
