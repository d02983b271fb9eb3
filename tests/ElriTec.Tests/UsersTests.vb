' Preferences > Users and WorkGroups, behind the licence gate: each test opens the Admin user's session
' with the login's session routine (gp_OpenUserSession) on a new company file and works through the
' classes the Users pages call (pref_User_functions, users, user_security_privilege, Security).
Public Class UsersTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
        f_Db.NewSession(CompanyDatabase.AdminID)
    End Sub

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return gf_ExecuteQueryScalar(pSQL, f_Db.Connection)
    End Function

    ' UsersDetails' btnDone: a new user gets the default workgroup with its privileges, an HR and a
    ' sync record, and a contact with the company's address tabs.
    <Fact>
    Public Sub InsertUser_AddsTheUserWithWorkgroupRightsAndContact()
        pref_User_functions.InsertUser("Eve Long", "EL", "elong", "pw1")

        Dim ls_ID As String = fp_Scalar("SELECT user_id FROM user_table WHERE user_logon = 'elong';")
        Assert.NotEqual("", ls_ID)
        Dim ls_Group As String = fp_Scalar("SELECT security_group_id FROM security_group WHERE is_default <> 0;")
        Assert.Equal(ls_Group.ToUpper, fp_Scalar("SELECT security_group_id FROM user_table WHERE user_id = '" & ls_ID & "';").ToUpper)
        Assert.Equal(fp_Scalar("SELECT COUNT(*) FROM security_group_privilege WHERE security_group_id = '" & ls_Group & "';"), _
                     fp_Scalar("SELECT COUNT(*) FROM user_security_privilege WHERE user_id = '" & ls_ID & "';"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM user_hr WHERE user_id = '" & ls_ID & "';"))
        Assert.Equal("Outlook", fp_Scalar("SELECT pc_client FROM user_sync_options WHERE user_id = '" & ls_ID & "';"))
        Assert.Equal("Eve Long", fp_Scalar("SELECT contact_name FROM contact WHERE user_id = '" & ls_ID & "';"))
        Assert.NotEqual("0", fp_Scalar("SELECT COUNT(*) FROM address a INNER JOIN user_table u ON a.contact_id = u.contact_id WHERE u.user_id = '" & ls_ID & "';"))
    End Sub

    ' The harmless mistake the Details page checks: a login name already in use.
    <Fact>
    Public Sub ValidateUser_RefusesALoginInUse()
        pref_User_functions.InsertUser("Finn Hart", "FH", "fhart", "pw2")

        Assert.Equal("", pref_User_functions.gf_ValidateUser("Gus Ray^GR^gray^pw3"))
        Assert.StartsWith("The user login fhart is already in use", pref_User_functions.gf_ValidateUser("Gus Ray^GR^fhart^pw3"))
    End Sub

    ' UsersSecurity's save: a privilege taken from a user closes the Preferences groups to that user
    ' once the login's session routine opens the user's session (Preference.aspx reads it).
    <Fact>
    Public Sub PrivilegeTakenAway_ClosesPreferencesToThatUser()
        pref_User_functions.InsertUser("Hal Moss", "HM", "hmoss", "pw4")
        Dim ls_ID As String = fp_Scalar("SELECT user_id FROM user_table WHERE user_logon = 'hmoss';")
        Dim ls_Privilege As String = fp_Scalar("SELECT P.user_security_privilege_id FROM user_security_privilege P INNER JOIN security_privilege SP ON P.security_privilege_id = SP.security_privilege_id " & _
                                               "WHERE SP.code = 'preferences' AND P.user_id = '" & ls_ID & "';")
        Dim lo_Privilege As New user_security_privilege With {.is_allowed = 1, .is_custom = 1}
        lo_Privilege.Update_user_security_privilege(Guid.Parse(ls_Privilege))
        f_Db.NewSession(ls_ID)
        Assert.True(Security.gf_GetOneSecurity(Security.SecModules.System, Security.SystemPrivilege.preferences.ToString))

        lo_Privilege = New user_security_privilege With {.is_allowed = 0, .is_custom = 1}
        lo_Privilege.Update_user_security_privilege(Guid.Parse(ls_Privilege))
        f_Db.NewSession(ls_ID)

        Assert.False(Security.gf_GetOneSecurity(Security.SecModules.System, Security.SystemPrivilege.preferences.ToString))
    End Sub

    ' UsersSecurity's "reset password": the new password is the one the login checks.
    <Fact>
    Public Sub ResetPassword_IsTheOneTheLoginChecks()
        pref_User_functions.InsertUser("Ida Lane", "IL", "ilane", "old")
        Dim ls_ID As String = fp_Scalar("SELECT user_id FROM user_table WHERE user_logon = 'ilane';")

        Dim lo_User As New users With {.user_password = "n3w"}
        lo_User.Update_users(Guid.Parse(ls_ID))

        Assert.Equal("n3w", fp_Scalar("SELECT user_password FROM user_table WHERE user_id = '" & ls_ID & "';"))
    End Sub

End Class
