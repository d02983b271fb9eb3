' New company files (frmNewdatabase, mode NEW): AONewDB runs the schema script in a new database.
Public Class CompanyFileTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    <Fact>
    Public Sub NewCompanyFile_IsAValidDatabaseWithTheAdminUser()
        f_Db.NewSession()
        Assert.Equal("", ElriTecAdmin.mdlGProc.fp_checkValidDB(f_Db.Connection))
        Assert.Equal("Admin", gf_ExecuteQueryScalar("SELECT user_password FROM user_table WHERE user_logon = 'Admin';", f_Db.Connection))
    End Sub

    <Fact>
    Public Sub NewCompanyFile_WithANameInUse_IsRefusedWithTheServersMessage()
        Dim ls_Err As String = ""
        Assert.False(CompanyDatabase.NewCompanyFile(f_Db.Name).gf_CreateDatabase(ls_Err))
        Assert.Contains("already exists", ls_Err)
    End Sub

    <Fact>
    Public Sub CheckValidDB_NamesADatabaseThatIsNoCompanyFile()
        Using lo_Cn As New SqlClient.SqlConnection(CompanyDatabase.ConnectionString("master"))
            lo_Cn.Open()
            Assert.NotEqual("", ElriTecAdmin.mdlGProc.fp_checkValidDB(lo_Cn))
        End Using
    End Sub

End Class
