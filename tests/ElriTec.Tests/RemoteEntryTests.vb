' The WCF service for remote time and expense (004). Its ValidateUser is the web login with its
' licence gate (LoginTests); behind the gate the operations run on the token that
' gf_OpenServiceSession hands out for a company database.
Public Class RemoteEntryTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase
    Private ReadOnly f_Service As New AOEOWebService.AOOService

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    <Fact>
    Public Sub TimeEntries_SavedWithATokenAreReadBack_AndAnUnknownTokenIsRefused()
        f_Db.NewSession()
        Dim ls_Project As String = Guid.NewGuid.ToString
        Dim lo_Sql As New SQLNative
        lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, New Guid(ls_Project))
        lo_Sql.ExecuteSql("INSERT INTO project (project_id, project_name, ol_client_id) VALUES (@id, 'Library', 1);", True)
        Dim ls_Token As String = AOEOWebService.AOOService.gf_OpenServiceSession(CompanyDatabase.AdminID, New AOEOWebService.AOEOOHostWebServices.AOEOConnection With {
            .ServerName = CompanyDatabase.Server, .DatabaseName = f_Db.Name, .UserID = "sa", .Password = "sa"}).TokenID

        Dim lo_Saved = f_Service.SaveTimeEntryData(ls_Token, "", New List(Of AOEOWebService.SaveTimeEntry) From {
            New AOEOWebService.SaveTimeEntry With {.ProjectID = ls_Project, .SlipDate = "2026-12-01", .Hours = 2.5, .Description = "Site visit"},
            New AOEOWebService.SaveTimeEntry With {.ProjectID = ls_Project, .SlipDate = "2026-12-02", .Hours = 4, .Description = "Drawings"}})
        Assert.All(lo_Saved, Sub(s) Assert.True(s.Status, s.Message))

        Dim lo_Read = f_Service.GetTimeEntry(ls_Token, "", "")
        Assert.Equal({"Drawings", "Site visit"}, lo_Read.Select(Function(t) t.Description).ToArray)
        Assert.Equal(6.5, lo_Read.Sum(Function(t) t.Hours))
        Assert.Equal("Library", lo_Read(0).ProjectName)
        ' chargeable, as a new slip of the slip page is: the quick view and billing count them
        lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, New Guid(ls_Project))
        Assert.Equal("2", lo_Sql.ExecuteScalar("SELECT COUNT(*) FROM time_expense WHERE project_id = @id AND charge_status_id = 1;"))

        Dim lo_Refused = Assert.Throws(Of AOEOWebService.AOOServiceException)(Function() f_Service.GetTimeEntry(Guid.NewGuid.ToString, "", ""))
        Assert.Equal(Net.HttpStatusCode.Unauthorized, lo_Refused.StatusCode)
    End Sub

    ' A page's request reads under a transaction that its connection's close rolls back (the Time card's
    ' phase percentage, Time_Expense.gf_GetPhasePercentComplete) while the service saves and approves a slip:
    ' what the service saved is its own and stays.
    <Fact>
    Public Sub TimeEntries_SavedWhileAnotherRequestsTransactionIsOpen_Stay()
        f_Db.NewSession()
        Dim ls_Project As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_name, ol_client_id) VALUES ('" & ls_Project & "', 'Annex', 1);" &
            "INSERT INTO project_member (project_member_id, project_id, user_id, flag_approve_slips, ol_client_id) VALUES (NEWID(), '" & ls_Project & "', '" & CompanyDatabase.AdminID & "', 1, 1);")
        Dim ls_Token As String = AOEOWebService.AOOService.gf_OpenServiceSession(CompanyDatabase.AdminID, New AOEOWebService.AOEOOHostWebServices.AOEOConnection With {
            .ServerName = CompanyDatabase.Server, .DatabaseName = f_Db.Name, .UserID = "sa", .Password = "sa"}).TokenID

        Using lo_Cn As New SqlClient.SqlConnection(CompanyDatabase.ConnectionString(f_Db.Name))
            lo_Cn.Open()
            Dim lo_Cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM time_expense;", lo_Cn, lo_Cn.BeginTransaction)
            lo_Cmd.ExecuteScalar()
            Dim lo_Saved = f_Service.SaveTimeEntryData(ls_Token, "", New List(Of AOEOWebService.SaveTimeEntry) From {
                New AOEOWebService.SaveTimeEntry With {.ProjectID = ls_Project, .SlipDate = "2026-12-03", .Hours = 3, .Description = "Survey"}})
            Assert.True(f_Service.SaveSubmitalInfo(ls_Token, "", New List(Of AOEOWebService.WorkFlowData) From {
                New AOEOWebService.WorkFlowData With {.EntryID = lo_Saved(0).ID, .Approved = 1}})(0).Status)
        End Using

        Dim lo_Read = f_Service.GetTimeEntry(ls_Token, "", "").Where(Function(t) t.ProjectID = ls_Project).ToList
        Assert.Equal("Survey", lo_Read.Single.Description)
        Assert.Equal(1, lo_Read.Single.Approved)
    End Sub

    ' The host that AOOService.svc's factory makes, opened on this thread as the service's first request opens
    ' it: a slip the service saves on this thread afterwards is committed, seen from another connection.
    <Fact>
    Public Sub TimeEntries_SavedOnTheThreadThatOpenedTheHost_AreCommitted()
        f_Db.NewSession()
        Dim ls_Project As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_name, ol_client_id) VALUES ('" & ls_Project & "', 'Depot', 1);")
        Dim ls_Token As String = AOEOWebService.AOOService.gf_OpenServiceSession(CompanyDatabase.AdminID, New AOEOWebService.AOEOOHostWebServices.AOEOConnection With {
            .ServerName = CompanyDatabase.Server, .DatabaseName = f_Db.Name, .UserID = "sa", .Password = "sa"}).TokenID
        Dim lo_Host As ServiceModel.ServiceHostBase = New AOEOWebService.AOOServiceHostFactory().CreateServiceHost("AOEOWebService.AOOService", {New Uri("http://127.0.0.1:18731/AOOService.svc")})
        lo_Host.AddServiceEndpoint("AOEOWebService.IAOOService", New ServiceModel.WebHttpBinding, "").Behaviors.Add(New ServiceModel.Description.WebHttpBehavior)
        lo_Host.Open()
        Try
            Assert.True(f_Service.SaveTimeEntryData(ls_Token, "", New List(Of AOEOWebService.SaveTimeEntry) From {
                New AOEOWebService.SaveTimeEntry With {.ProjectID = ls_Project, .SlipDate = "2026-12-04", .Hours = 1, .Description = "Inspection"}})(0).Status)
            Assert.Equal("1", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM time_expense WHERE project_id = '" & ls_Project & "';", f_Db.Connection))
        Finally
            lo_Host.Close()
        End Try
    End Sub

End Class
