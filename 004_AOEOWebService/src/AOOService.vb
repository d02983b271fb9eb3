''' <summary>
''' The remote time and expense service (IAOOService) over the company database that the web
''' application uses. ValidateUser runs the web login (gf_LoginValidateCode, licence checks
''' included) and, once it passes, hands out a token; every other operation takes that token.
''' The database and files are those of the settings file named by the appSetting
''' "SettingFilePath" (001's Setting\AO2014Setting.ini). WCF operations have no HttpContext, so
''' data goes through SQLNative with the connection string the token holds.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class AOOService
    Implements IAOOService

#Region "Tokens and settings"

    ''' <summary>What a token stands for: the user and the company database it was issued on.</summary>
    Private Class AOOToken
        Public UserID As Guid
        Public UserName As String = ""
        Public Connection As AOEOOHostWebServices.AOEOConnection
        Public LastUsed As Date
    End Class

    Private Shared ReadOnly fo_Tokens As New Concurrent.ConcurrentDictionary(Of String, AOOToken)
    ''' <summary>Minutes a token stays valid after its last use (as the web session's timeout).</summary>
    Private Const fi_TokenMinutes As Integer = 60
    Private Const fi_CommandTimeout As Integer = 30

    ''' <summary>Full path of the settings file 001 reads.</summary>
    Public Shared Function gf_SettingPath() As String
        Dim ls_Path As String = ConfigurationManager.AppSettings("SettingFilePath") & ""
        If ls_Path = "" Then ls_Path = "..\..\001_ElriTec\site\Setting\AO2014Setting.ini"
        Return IO.Path.GetFullPath(IO.Path.Combine(Hosting.HostingEnvironment.ApplicationPhysicalPath & "", ff_LocalPath(ls_Path)))
    End Function

    ''' <summary>
    ''' The company database of the settings file, as gp_cnGlobal reads it; pDataFileID, when
    ''' given, names another database on the same server.
    ''' </summary>
    Public Shared Function gf_GetConnection(Optional ByVal pDataFileID As String = "") As AOEOOHostWebServices.AOEOConnection
        Dim ls_Ini As String = gf_SettingPath()
        Dim lo_Cn As New AOEOOHostWebServices.AOEOConnection
        lo_Cn.ServerName = ff_GetSettings("APPSETTINGS", "ServerName", ls_Ini)
        lo_Cn.DatabaseName = If((pDataFileID & "").Trim <> "", pDataFileID.Trim, ff_GetSettings("APPSETTINGS", "InitialCatalog", ls_Ini))
        lo_Cn.UserID = ff_GetSettings("APPSETTINGS", "UID", ls_Ini)
        lo_Cn.Password = DoDecrypt(ff_GetSettings("APPSETTINGS", "PWD", ls_Ini))
        lo_Cn.UseWinAuth = ff_GetSettings("APPSETTINGS", "UseWinAuth", ls_Ini).Trim = "1"
        If lo_Cn.ServerName = "" OrElse lo_Cn.DatabaseName = "" Then Throw New AOOServiceException("No company file is set up for this service.")
        Return lo_Cn
    End Function

    ''' <summary>The connection string gp_cnGlobal builds from the same settings.</summary>
    Public Shared Function gf_ConnectString(ByVal pCn As AOEOOHostWebServices.AOEOConnection) As String
        Dim lo_Builder As New SqlClient.SqlConnectionStringBuilder
        lo_Builder.DataSource = pCn.ServerName
        lo_Builder.InitialCatalog = pCn.DatabaseName
        If pCn.UseWinAuth Then
            lo_Builder.IntegratedSecurity = True
        Else
            lo_Builder.UserID = pCn.UserID
            lo_Builder.Password = pCn.Password
        End If
        lo_Builder.ConnectTimeout = 180
        Return lo_Builder.ConnectionString
    End Function

    ''' <summary>
    ''' Behind the login's checks: issues the token for user pUserID on database pConnection and
    ''' answers with the user's data. Called by ValidateUser once gf_LoginValidateCode passes.
    ''' </summary>
    Public Shared Function gf_OpenServiceSession(ByVal pUserID As String, ByVal pConnection As AOEOOHostWebServices.AOEOConnection) As ValidateUser
        Dim lo_Token As New AOOToken With {.UserID = New Guid(pUserID), .Connection = pConnection, .LastUsed = Date.UtcNow}
        Dim lo_Sql As New SQLNative(gf_ConnectString(pConnection), fi_CommandTimeout)
        lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, lo_Token.UserID)
        Dim ldt_User As DataTable = lo_Sql.ExecuteSqlDatatable("SELECT u.clc_user_name, u.Initials, u.user_logon, (SELECT TOP 1 company_name FROM ol_client) AS company_name FROM user_table u WHERE u.user_id = @user_id;")
        If ldt_User.Rows.Count = 0 Then Throw New AOOServiceException("The user was not found.")
        Dim lo_Row As DataRow = ldt_User.Rows(0)
        lo_Token.UserName = lo_Row("user_logon") & ""
        Dim ls_Token As String = Guid.NewGuid.ToString
        fo_Tokens(ls_Token) = lo_Token
        Return New ValidateUser With {.IsValid = True, .Message = "", .TokenID = ls_Token, .EmployeeID = pUserID.ToLower,
                                      .EmployeeName = lo_Row("clc_user_name") & "", .Initials = lo_Row("Initials") & "", .CompanyName = lo_Row("company_name") & ""}
    End Function

    ''' <summary>The token's session; refuses (401) an unknown or expired token.</summary>
    Private Function lf_Token(ByVal pTokenID As String) As AOOToken
        Dim lo_Token As AOOToken = Nothing
        If Not fo_Tokens.TryGetValue((pTokenID & "").Trim.ToLower, lo_Token) OrElse lo_Token.LastUsed.AddMinutes(fi_TokenMinutes) < Date.UtcNow Then
            If lo_Token IsNot Nothing Then fo_Tokens.TryRemove(pTokenID.Trim.ToLower, lo_Token)
            Throw New AOOServiceException("Invalid or expired token. Please log in again.", Net.HttpStatusCode.Unauthorized)
        End If
        lo_Token.LastUsed = Date.UtcNow
        Return lo_Token
    End Function

    Private Function lf_Sql(ByVal pToken As AOOToken) As SQLNative
        Return New SQLNative(gf_ConnectString(pToken.Connection), fi_CommandTimeout)
    End Function

    ''' <summary>The employee an operation is about: pEmployeeID when it is an id, else the token's user.</summary>
    Private Function lf_Employee(ByVal pToken As AOOToken, ByVal pEmployeeID As String) As Guid
        Dim lo_ID As Guid
        If Guid.TryParse(pEmployeeID & "", lo_ID) Then Return lo_ID
        Return pToken.UserID
    End Function

    Private Shared Function lf_Guid(ByVal pValue As String) As Object
        Dim lo_ID As Guid
        If Guid.TryParse(pValue & "", lo_ID) AndAlso lo_ID <> Guid.Empty Then Return lo_ID
        Return DBNull.Value
    End Function

    ''' <summary>Adds the list filters: modify_date at or after pLastUpdated, pWhereClause as a search text on pNameColumn.</summary>
    Private Function lf_Filter(ByVal pSql As SQLNative, ByVal pLastUpdated As String, ByVal pWhereClause As String, ByVal pDateColumn As String, ByVal pNameColumn As String) As String
        Dim ls_Filter As String = ""
        Dim ld_Date As Date
        If pDateColumn <> "" AndAlso Date.TryParse(pLastUpdated & "", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ld_Date) Then
            ls_Filter &= " AND " & pDateColumn & " >= @lastupdated"
            pSql.AddParameter("@lastupdated", SqlDbType.DateTime, ld_Date)
        End If
        If (pWhereClause & "").Trim <> "" Then
            ls_Filter &= " AND " & pNameColumn & " LIKE @search"
            pSql.AddParameter("@search", SqlDbType.NVarChar, "%" & pWhereClause.Trim & "%")
        End If
        Return ls_Filter
    End Function

    Private Shared Function lf_Text(ByVal pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Return pValue.ToString
    End Function

    Private Shared Function lf_Num(ByVal pValue As Object) As Double
        If pValue Is Nothing OrElse IsDBNull(pValue) OrElse Not IsNumeric(pValue) Then Return 0
        Return CDbl(pValue)
    End Function

    Private Shared Function lf_Date(ByVal pValue As Object, Optional ByVal pWithTime As Boolean = False) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) OrElse Not IsDate(pValue) Then Return ""
        Return CDate(pValue).ToString(If(pWithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function lf_ParseDate(ByVal pValue As String) As Date
        Dim ld_Date As Date
        If Not Date.TryParse(pValue & "", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ld_Date) Then Throw New AOOServiceException("Invalid date: " & pValue)
        Return ld_Date.Date
    End Function

#End Region

#Region "Login"

    ''' <summary>
    ''' The web login (gf_LoginValidateCode with its licence checks) on the company database, in
    ''' a request context of its own that carries what Default.aspx's session carries at that
    ''' point; a refusal comes back with the login's message and no token.
    ''' </summary>
    Public Function ValidateUser(ByVal pUserID As String, ByVal pPassword As String, Optional ByVal pBaseUrl As String = "", Optional pDataFileID As String = "") As ValidateUser Implements IAOOService.ValidateUser
        Dim lo_Conn As AOEOOHostWebServices.AOEOConnection = gf_GetConnection(pDataFileID)
        Dim ls_EvalMsg As String = "", ls_StatusMsg As String = ""
        Dim lb_LoggedIn As Boolean
        Dim ls_UserID As String = ""
        Dim lo_Previous As HttpContext = HttpContext.Current
        Using lo_Cn As New SqlClient.SqlConnection(gf_ConnectString(lo_Conn))
            lo_Cn.Open()
            Try
                HttpContext.Current = lf_LoginContext(lo_Cn)
                lb_LoggedIn = gf_LoginValidateCode(gf_CleanString(pUserID), gf_CleanString(pPassword), ls_EvalMsg, ls_StatusMsg)
                If lb_LoggedIn Then ls_UserID = HttpContext.Current.Session("gs_user_id") & ""
            Finally
                HttpContext.Current = lo_Previous
            End Try
        End Using
        If Not lb_LoggedIn OrElse ls_UserID = "" Then
            Dim ls_Msg As String = If(ls_StatusMsg <> "", ls_StatusMsg, ls_EvalMsg).Replace("\n\n", " ").Replace("\n", " ")
            Return New ValidateUser With {.IsValid = False, .Message = If(ls_Msg = "", "Login failed.", ls_Msg)}
        End If
        Return gf_OpenServiceSession(ls_UserID, lo_Conn)
    End Function

    ''' <summary>
    ''' A request context with a session holding the open company connection and the settings
    ''' file, as gp_LoadApplicationSettings and gp_cnGlobal leave them before the login runs, and the
    ''' contact details that the login page (Default.aspx) sets for the licence messages.
    ''' </summary>
    Private Function lf_LoginContext(ByVal pCn As SqlClient.SqlConnection) As HttpContext
        Dim lo_Context As New HttpContext(New HttpRequest("", "http://127.0.0.1/AOOService.svc/ValidateUser", ""), New HttpResponse(IO.TextWriter.Null))
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, New SessionState.HttpSessionStateContainer(Guid.NewGuid.ToString("N"),
            New SessionState.SessionStateItemCollection, New HttpStaticObjectsCollection, fi_TokenMinutes, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
        Dim ls_Ini As String = gf_SettingPath()
        Dim ls_Mode As String = ff_GetSettings("APPSETTINGS", "ProductMode", ls_Ini)
        gs_ProductMode = If(ls_Mode = "" OrElse ls_Mode.ToUpper = "ELRITEC", "ElriTec", "EngineerOffice")
        With lo_Context.Session
            .Item("Mode") = ""
            .Item("gs_MyProductName") = "ElriTec"
            .Item("ProductMode") = gs_ProductMode
            .Item("gs_SettingPath") = ls_Ini
            .Item("gs_ConnectString") = pCn.ConnectionString
            .Item("cnGlobal") = pCn
            .Item("PhoneNo") = "(555) 010-0199"
            .Item("Email") = "sales@vendor.example"
        End With
        Return lo_Context
    End Function

#End Region

#Region "Lists"

    Public Function GetProjectList(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ProjectData) Implements IAOOService.GetProjectList
        Dim lo_Sql As SQLNative = lf_Sql(lf_Token(pTokenID))
        Dim ls_SQL As String = "SELECT project_id, project_number, project_name, status, flag_use_tasks_for_time, modify_date FROM project WHERE upper(status) = 'ACTIVE'" &
            lf_Filter(lo_Sql, pLastUpdated, pWhereClause, "modify_date", "project_number + ' ' + project_name") & " ORDER BY project_number, project_name;"
        Return lo_Sql.ExecuteSqlDatatable(ls_SQL).AsEnumerable.Select(Function(r) New ProjectData With {
            .ProjectID = lf_Text(r("project_id")), .ProjectNumber = lf_Text(r("project_number")), .ProjectName = lf_Text(r("project_name")),
            .Status = lf_Text(r("status")), .UseTasksForTime = CInt(lf_Num(r("flag_use_tasks_for_time"))), .ModifyDate = lf_Date(r("modify_date"), True)}).ToList
    End Function

    Public Function GetProjectPhasesList(ByVal pTokenID As String, pProjectID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ProjectPhasesData) Implements IAOOService.GetProjectPhasesList
        Dim lo_Sql As SQLNative = lf_Sql(lf_Token(pTokenID))
        lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lf_Guid(pProjectID))
        ' project_phase.modify_date is not a date column, so pLastUpdated does not filter phases.
        Dim ls_SQL As String = "SELECT project_phase_id, project_id, parent_id, phase_name, sort_order FROM project_phase WHERE project_id = @project_id" &
            lf_Filter(lo_Sql, "", pWhereClause, "", "phase_name") & " ORDER BY sort_order, phase_name;"
        Return lo_Sql.ExecuteSqlDatatable(ls_SQL).AsEnumerable.Select(Function(r) New ProjectPhasesData With {
            .PhaseID = lf_Text(r("project_phase_id")), .ProjectID = lf_Text(r("project_id")), .ParentID = lf_Text(r("parent_id")),
            .PhaseName = lf_Text(r("phase_name")), .SortOrder = CInt(lf_Num(r("sort_order")))}).ToList
    End Function

    ''' <summary>The project's job codes; with pPhaseId only those joined to that phase (project_phase_job_code).</summary>
    Public Function GetProjectJobCodeList(ByVal pTokenID As String, pUserId As String, pLastUpdated As String, pProjectID As String, pPhaseId As String, Optional pWhereClause As String = "") As List(Of ProjectJobCodeData) Implements IAOOService.GetProjectJobCodeList
        Dim lo_Sql As SQLNative = lf_Sql(lf_Token(pTokenID))
        lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lf_Guid(pProjectID))
        Dim ls_SQL As String = "SELECT project_job_code_id, project_id, parent_id, job_code_name, bill_rate, modify_date FROM project_job_code WHERE project_id = @project_id"
        If Not IsDBNull(lf_Guid(pPhaseId)) Then
            ls_SQL &= " AND project_job_code_id IN (SELECT project_job_code_id FROM project_phase_job_code WHERE project_phase_id = @phase_id)"
            lo_Sql.AddParameter("@phase_id", SqlDbType.UniqueIdentifier, lf_Guid(pPhaseId))
        End If
        ls_SQL &= lf_Filter(lo_Sql, pLastUpdated, pWhereClause, "modify_date", "job_code_name") & " ORDER BY sort_order, job_code_name;"
        Return lo_Sql.ExecuteSqlDatatable(ls_SQL).AsEnumerable.Select(Function(r) New ProjectJobCodeData With {
            .JobCodeID = lf_Text(r("project_job_code_id")), .ProjectID = lf_Text(r("project_id")), .PhaseID = If(IsDBNull(lf_Guid(pPhaseId)), "", pPhaseId.Trim),
            .ParentID = lf_Text(r("parent_id")), .JobCodeName = lf_Text(r("job_code_name")), .BillRate = lf_Num(r("bill_rate")), .ModifyDate = lf_Date(r("modify_date"), True)}).ToList
    End Function

    Public Function GetProjectTasksList(ByVal pTokenID As String, pUserId As String, pLastUpdated As String, pProjectID As String, pPhaseId As String, Optional pWhereClause As String = "") As List(Of ProjectTasksData) Implements IAOOService.GetProjectTasksList
        Dim lo_Sql As SQLNative = lf_Sql(lf_Token(pTokenID))
        lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lf_Guid(pProjectID))
        Dim ls_SQL As String = "SELECT project_task_id, project_id, phase_id, task, status, percent_complete_estimated, modify_date FROM project_task WHERE project_id = @project_id"
        If Not IsDBNull(lf_Guid(pPhaseId)) Then
            ls_SQL &= " AND phase_id = @phase_id"
            lo_Sql.AddParameter("@phase_id", SqlDbType.UniqueIdentifier, lf_Guid(pPhaseId))
        End If
        ls_SQL &= lf_Filter(lo_Sql, pLastUpdated, pWhereClause, "modify_date", "task") & " ORDER BY sort_order, task;"
        Return lo_Sql.ExecuteSqlDatatable(ls_SQL).AsEnumerable.Select(Function(r) New ProjectTasksData With {
            .TaskID = lf_Text(r("project_task_id")), .ProjectID = lf_Text(r("project_id")), .PhaseID = lf_Text(r("phase_id")), .TaskName = lf_Text(r("task")),
            .Status = lf_Text(r("status")), .PercentComplete = lf_Num(r("percent_complete_estimated")), .ModifyDate = lf_Date(r("modify_date"), True)}).ToList
    End Function

    ''' <summary>The licensed, active users, as the login page lists them.</summary>
    Public Function GetEmployeeList(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of EmployeeData) Implements IAOOService.GetEmployeeList
        Dim lo_Sql As SQLNative = lf_Sql(lf_Token(pTokenID))
        Dim ls_SQL As String = "SELECT user_id, clc_user_name, Initials, is_active, modify_date FROM user_table WHERE is_licensed = 1 AND status = 'Active' AND (is_deleted = 0 OR is_deleted IS NULL)" &
            lf_Filter(lo_Sql, pLastUpdated, pWhereClause, "modify_date", "clc_user_name") & " ORDER BY clc_user_name;"
        Return lo_Sql.ExecuteSqlDatatable(ls_SQL).AsEnumerable.Select(Function(r) New EmployeeData With {
            .EmployeeID = lf_Text(r("user_id")), .EmployeeName = lf_Text(r("clc_user_name")), .Initials = lf_Text(r("Initials")),
            .IsActive = CInt(lf_Num(r("is_active"))), .ModifyDate = lf_Date(r("modify_date"), True)}).ToList
    End Function

    ''' <summary>The expense types (account codes of type Expense) that the slip pages offer.</summary>
    Public Function GetExpenseList(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pProjectID As String = "", Optional pWhereClause As String = "") As List(Of ExpenseData) Implements IAOOService.GetExpenseList
        Dim lo_Sql As SQLNative = lf_Sql(lf_Token(pTokenID))
        Dim ls_SQL As String = "SELECT account_code_id, code, name, cost_rate, default_amount, default_quantity, mark_up, emp_reimbursable, modify_date FROM account_code WHERE upper(account_type) = 'EXPENSE'" &
            lf_Filter(lo_Sql, pLastUpdated, pWhereClause, "modify_date", "name") & " ORDER BY name;"
        Return lo_Sql.ExecuteSqlDatatable(ls_SQL).AsEnumerable.Select(Function(r) New ExpenseData With {
            .ExpenseID = lf_Text(r("account_code_id")), .Code = lf_Text(r("code")), .Name = lf_Text(r("name")), .CostRate = lf_Num(r("cost_rate")),
            .DefaultAmount = lf_Num(r("default_amount")), .DefaultQuantity = CInt(lf_Num(r("default_quantity"))), .MarkUp = CInt(lf_Num(r("mark_up"))),
            .Reimbursable = CInt(lf_Num(r("emp_reimbursable"))), .ModifyDate = lf_Date(r("modify_date"), True)}).ToList
    End Function

    ''' <summary>The employee's slips of one type (1 time, 2 expense), newest first.</summary>
    Private Function lf_Slips(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String, ByVal pSlipType As Integer) As DataTable
        Dim lo_Token As AOOToken = lf_Token(pTokenID)
        Dim lo_Sql As SQLNative = lf_Sql(lo_Token)
        lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, lf_Employee(lo_Token, pEmployeeID))
        lo_Sql.AddParameter("@slip_type_id", SqlDbType.Int, pSlipType)
        Dim ls_SQL As String = "SELECT te.*, p.project_name AS te_project_name FROM time_expense te LEFT JOIN project p ON p.project_id = te.project_id WHERE te.user_id = @user_id AND te.slip_type_id = @slip_type_id" &
            lf_Filter(lo_Sql, pLastUpdated, pWhereClause, "te.modify_date", "te.description") & " ORDER BY te.slip_date DESC;"
        Return lo_Sql.ExecuteSqlDatatable(ls_SQL)
    End Function

    Public Function GetTimeEntry(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of TimeEntryData) Implements IAOOService.GetTimeEntry
        Return lf_Slips(pTokenID, pEmployeeID, pLastUpdated, pWhereClause, 1).AsEnumerable.Select(Function(r) New TimeEntryData With {
            .TimeEntryID = lf_Text(r("time_expense_id")), .EmployeeID = lf_Text(r("user_id")), .ProjectID = lf_Text(r("project_id")), .ProjectName = lf_Text(r("te_project_name")),
            .PhaseID = lf_Text(r("phase_id")), .JobCodeID = lf_Text(r("job_code_id")), .TaskID = lf_Text(r("task_id")), .SlipDate = lf_Date(r("slip_date")),
            .Hours = lf_Num(r("hours")), .BillRate = lf_Num(r("bill_rate")), .Total = lf_Num(r("total")), .Description = lf_Text(r("description")),
            .Notes = lf_Text(r("notes")), .Approved = CInt(lf_Num(r("flag_approved"))), .ModifyDate = lf_Date(r("modify_date"), True)}).ToList
    End Function

    Public Function GetExpenseLog(ByVal pTokenID As String, pEmployeeID As String, pLastUpdated As String, Optional pWhereClause As String = "") As List(Of ExpenseLogData) Implements IAOOService.GetExpenseLog
        Return lf_Slips(pTokenID, pEmployeeID, pLastUpdated, pWhereClause, 2).AsEnumerable.Select(Function(r) New ExpenseLogData With {
            .ExpenseEntryID = lf_Text(r("time_expense_id")), .EmployeeID = lf_Text(r("user_id")), .ProjectID = lf_Text(r("project_id")), .ProjectName = lf_Text(r("te_project_name")),
            .PhaseID = lf_Text(r("phase_id")), .ExpenseID = lf_Text(r("account_code_id")), .SlipDate = lf_Date(r("slip_date")), .Quantity = lf_Num(r("hours")),
            .Amount = lf_Num(r("cost_rate")), .Total = lf_Num(r("total")), .Description = lf_Text(r("description")), .Notes = lf_Text(r("notes")),
            .Reimbursable = CInt(lf_Num(r("flag_reimbursable"))), .ReceiptAttached = lf_Text(r("clc_display_receipt_attached")),
            .Approved = CInt(lf_Num(r("flag_approved"))), .ModifyDate = lf_Date(r("modify_date"), True)}).ToList
    End Function

#End Region

#Region "Saving entries"

    ''' <summary>
    ''' Saves one slip: updates the employee's slip pID when there is one, else adds it (with pID
    ''' when that is an id, so a client may choose it), chargeable (charge status 1) as a new slip of the
    ''' slip page is. pValues are the columns and values to write.
    ''' </summary>
    Private Function lf_SaveSlip(ByVal pToken As AOOToken, ByVal pUserID As Guid, ByVal pID As String, ByVal pValues As Dictionary(Of String, Object)) As ReturnStatus
        Dim lo_ID As Guid
        If Not Guid.TryParse(pID & "", lo_ID) OrElse lo_ID = Guid.Empty Then lo_ID = Guid.NewGuid
        Dim lo_Sql As SQLNative = lf_Sql(pToken)
        lo_Sql.AddParameter("@time_expense_id", SqlDbType.UniqueIdentifier, lo_ID)
        lo_Sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, pUserID)
        Dim lb_Exists As Boolean = Val(lo_Sql.ExecuteScalar("SELECT COUNT(*) FROM time_expense WHERE time_expense_id = @time_expense_id;")) > 0
        If lb_Exists AndAlso Val(lo_Sql.ExecuteScalar("SELECT COUNT(*) FROM time_expense WHERE time_expense_id = @time_expense_id AND user_id = @user_id;")) = 0 Then
            Return New ReturnStatus With {.ID = lo_ID.ToString, .Status = False, .Message = "The entry belongs to another employee."}
        End If
        pValues("modify_date") = Date.Now
        pValues("modified_by_id") = pToken.UserID
        If Not lb_Exists Then
            pValues("ol_client_id") = 1
            pValues("create_date") = Date.Now
            pValues("created_by_id") = pToken.UserID
            pValues("flag_approved") = 0
            pValues("charge_status_id") = 1
        End If
        For Each lo_Pair In pValues
            lo_Sql.AddParameter("@" & lo_Pair.Key, lf_SqlType(lo_Pair.Value), lo_Pair.Value)
        Next
        If lb_Exists Then
            lo_Sql.ExecuteSql("UPDATE time_expense SET " & String.Join(", ", pValues.Keys.Select(Function(k) k & " = @" & k)) & " WHERE time_expense_id = @time_expense_id AND user_id = @user_id;")
        Else
            lo_Sql.ExecuteSql("INSERT INTO time_expense (time_expense_id, user_id, " & String.Join(", ", pValues.Keys) & ") VALUES (@time_expense_id, @user_id, " &
                              String.Join(", ", pValues.Keys.Select(Function(k) "@" & k)) & ");")
        End If
        Return New ReturnStatus With {.ID = lo_ID.ToString, .Status = True, .Message = If(lb_Exists, "Updated", "Added")}
    End Function

    Private Shared Function lf_SqlType(ByVal pValue As Object) As SqlDbType
        If TypeOf pValue Is Guid OrElse IsDBNull(pValue) Then Return SqlDbType.UniqueIdentifier
        If TypeOf pValue Is Date Then Return SqlDbType.DateTime
        If TypeOf pValue Is Integer Then Return SqlDbType.Int
        If TypeOf pValue Is Double Then Return SqlDbType.Float
        Return SqlDbType.NVarChar
    End Function

    ''' <summary>Runs pSave for each row; a row that fails gets its error as its status, the others go on.</summary>
    Private Function lf_SaveRows(Of T)(ByVal pRows As List(Of T), ByVal pRowID As Func(Of T, String), ByVal pSave As Func(Of T, ReturnStatus)) As List(Of ReturnStatus)
        Dim lo_Result As New List(Of ReturnStatus)
        For Each lo_Row As T In If(pRows, New List(Of T))
            Try
                lo_Result.Add(pSave(lo_Row))
            Catch ex As Exception
                lo_Result.Add(New ReturnStatus With {.ID = pRowID(lo_Row) & "", .Status = False, .Message = ex.Message})
            End Try
        Next
        Return lo_Result
    End Function

    ''' <summary>One row of pSql's first result, or Nothing.</summary>
    Private Function lf_Row(ByVal pToken As AOOToken, ByVal pSQL As String, ByVal pID As Object) As DataRow
        Dim lo_Sql As SQLNative = lf_Sql(pToken)
        lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, pID)
        Dim ldt As DataTable = lo_Sql.ExecuteSqlDatatable(pSQL)
        Return If(ldt.Rows.Count > 0, ldt.Rows(0), Nothing)
    End Function

    ''' <summary>Time slips (slip_type_id 1), priced with the job code's bill rate, else the employee's.</summary>
    Public Function SaveTimeEntryData(ByVal pTokenID As String, pEmployeeID As String, pTimeEntryList As List(Of SaveTimeEntry)) As List(Of ReturnStatus) Implements IAOOService.SaveTimeEntryData
        Dim lo_Token As AOOToken = lf_Token(pTokenID)
        Dim lo_User As Guid = lf_Employee(lo_Token, pEmployeeID)
        Return lf_SaveRows(pTimeEntryList, Function(e) e.TimeEntryID, Function(e)
            If IsDBNull(lf_Guid(e.ProjectID)) Then Throw New AOOServiceException("A project is required.")
            Dim lo_Code As DataRow = lf_Row(lo_Token, "SELECT job_code_name, bill_rate FROM project_job_code WHERE project_job_code_id = @id;", lf_Guid(e.JobCodeID))
            Dim lo_HR As DataRow = lf_Row(lo_Token, "SELECT bill_rate, cost_rate FROM user_hr WHERE user_id = @id;", lo_User)
            Dim ld_Rate As Double = If(lo_Code IsNot Nothing, lf_Num(lo_Code("bill_rate")), 0)
            If ld_Rate = 0 AndAlso lo_HR IsNot Nothing Then ld_Rate = lf_Num(lo_HR("bill_rate"))
            Dim lo_Values As New Dictionary(Of String, Object) From {
                {"slip_type_id", CInt(SlipType.Time)}, {"project_id", lf_Guid(e.ProjectID)}, {"phase_id", lf_Guid(e.PhaseID)}, {"job_code_id", lf_Guid(e.JobCodeID)},
                {"task_id", lf_Guid(e.TaskID)}, {"slip_date", lf_ParseDate(e.SlipDate)}, {"hours", e.Hours}, {"bill_rate", ld_Rate},
                {"cost_rate", If(lo_HR IsNot Nothing, lf_Num(lo_HR("cost_rate")), 0.0)}, {"total", e.Hours * ld_Rate},
                {"clc_slip_code", If(lo_Code IsNot Nothing, lf_Text(lo_Code("job_code_name")), "")}, {"description", e.Description & ""}, {"notes", e.Notes & ""}}
            Return lf_SaveSlip(lo_Token, lo_User, e.TimeEntryID, lo_Values)
        End Function)
    End Function

    ''' <summary>Expense slips (slip_type_id 2): Quantity in hours, Amount as the cost and bill rate, as the expense page keeps them.</summary>
    Public Function SaveExpenseEntryData(ByVal pTokenID As String, pEmployeeID As String, pBaseUrl As String, pExpenseEntryList As List(Of SaveExpenseEntry)) As List(Of ReturnStatus) Implements IAOOService.SaveExpenseEntryData
        Dim lo_Token As AOOToken = lf_Token(pTokenID)
        Dim lo_User As Guid = lf_Employee(lo_Token, pEmployeeID)
        Return lf_SaveRows(pExpenseEntryList, Function(e) e.ExpenseEntryID, Function(e)
            If IsDBNull(lf_Guid(e.ProjectID)) Then Throw New AOOServiceException("A project is required.")
            Dim lo_Code As DataRow = lf_Row(lo_Token, "SELECT name FROM account_code WHERE account_code_id = @id AND upper(account_type) = 'EXPENSE';", lf_Guid(e.ExpenseID))
            If lo_Code Is Nothing Then Throw New AOOServiceException("Unknown expense type: " & e.ExpenseID)
            Dim lo_Values As New Dictionary(Of String, Object) From {
                {"slip_type_id", CInt(SlipType.Expense)}, {"project_id", lf_Guid(e.ProjectID)}, {"phase_id", lf_Guid(e.PhaseID)}, {"account_code_id", lf_Guid(e.ExpenseID)},
                {"slip_date", lf_ParseDate(e.SlipDate)}, {"hours", e.Quantity}, {"cost_rate", e.Amount}, {"bill_rate", e.Amount},
                {"total", e.Quantity * e.Amount}, {"clc_slip_code", lf_Text(lo_Code("name"))}, {"flag_reimbursable", e.Reimbursable},
                {"description", e.Description & ""}, {"notes", e.Notes & ""}}
            Return lf_SaveSlip(lo_Token, lo_User, e.ExpenseEntryID, lo_Values)
        End Function)
    End Function

    ''' <summary>
    ''' Approves (Approved 1) or un-approves (0) entries, as the slip approval does; only a
    ''' member of the entry's project who may approve its slips can.
    ''' </summary>
    Public Function SaveSubmitalInfo(ByVal pTokenID As String, pEmployeeID As String, pWorkFlowList As List(Of WorkFlowData)) As List(Of ReturnStatus) Implements IAOOService.SaveSubmitalInfo
        Dim lo_Token As AOOToken = lf_Token(pTokenID)
        Return lf_SaveRows(pWorkFlowList, Function(w) w.EntryID, Function(w)
            Dim lo_Sql As SQLNative = lf_Sql(lo_Token)
            lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, lf_Guid(w.EntryID))
            lo_Sql.AddParameter("@approver", SqlDbType.UniqueIdentifier, lo_Token.UserID)
            lo_Sql.AddParameter("@flag", SqlDbType.Int, If(w.Approved <> 0, 1, 0))
            lo_Sql.AddParameter("@date", SqlDbType.DateTime, If(w.Approved <> 0, CObj(Date.Now), DBNull.Value))
            lo_Sql.AddParameter("@now", SqlDbType.DateTime, Date.Now)
            Dim li_Rows As Integer = lo_Sql.ExecuteSql("UPDATE time_expense SET flag_approved = @flag, approved_by_id = @approver, approved_date = @date, modify_date = @now " &
                "WHERE time_expense_id = @id AND EXISTS (SELECT 1 FROM project_member pm WHERE pm.project_id = time_expense.project_id AND pm.user_id = @approver AND pm.flag_approve_slips = 1);")
            Return New ReturnStatus With {.ID = w.EntryID & "", .Status = li_Rows > 0, .Message = If(li_Rows > 0, "Saved", "The entry was not found, or you may not approve it.")}
        End Function)
    End Function

    ''' <summary>Accounts are opened on the hosting portal; this service runs self-hosted (HostMode off).</summary>
    Public Function CreateNewAccount(pAccount As AccountData) As ReturnStatus Implements IAOOService.CreateNewAccount
        Return New ReturnStatus With {.Status = False, .Message = "New accounts can't be created here: this installation is not hosted."}
    End Function

#End Region

#Region "Linked files"

    ''' <summary>The folder of the files linked to entries: the settings' FileAttachmentPath (001's LinkedFilePath), else App_Data\LinkedFiles.</summary>
    Private Function lf_FileRoot() As String
        Dim ls_Root As String = ff_GetSettings("APPSETTINGS", "FileAttachmentPath", gf_SettingPath())
        If ls_Root = "" Then ls_Root = IO.Path.Combine(Hosting.HostingEnvironment.ApplicationPhysicalPath & "", "App_Data", "LinkedFiles")
        Return ff_LocalPath(ls_Root)
    End Function

    ''' <summary>The entry's file folder; pEntryID must be an entry of the database.</summary>
    Private Function lf_EntryFolder(ByVal pToken As AOOToken, ByVal pEntryID As String) As String
        Dim lo_Row As DataRow = lf_Row(pToken, "SELECT time_expense_id FROM time_expense WHERE time_expense_id = @id;", lf_Guid(pEntryID))
        If lo_Row Is Nothing Then Throw New AOOServiceException("The entry was not found: " & pEntryID)
        Return IO.Path.Combine(lf_FileRoot(), lf_Text(lo_Row(0)).ToLower)
    End Function

    ''' <summary>The file of a LinkedFileID ("entry id/file name").</summary>
    Private Function lf_LinkedFile(ByVal pToken As AOOToken, ByVal pLinkedFileID As String) As String
        Dim ls_Parts() As String = (pLinkedFileID & "").Split({"/"c}, 2)
        If ls_Parts.Length < 2 OrElse ls_Parts(1) = "" OrElse IO.Path.GetFileName(ls_Parts(1)) <> ls_Parts(1) Then Throw New AOOServiceException("Invalid file id: " & pLinkedFileID)
        Dim ls_File As String = IO.Path.Combine(lf_EntryFolder(pToken, ls_Parts(0)), ls_Parts(1))
        If Not IO.File.Exists(ls_File) Then Throw New AOOServiceException("The file was not found: " & pLinkedFileID)
        Return ls_File
    End Function

    ''' <summary>Marks the entry's receipt as the slip pages show it (flag_receipt, clc_display_receipt_attached).</summary>
    Private Sub lp_MarkReceipt(ByVal pToken As AOOToken, ByVal pFolder As String)
        Dim ls_Files() As String = If(IO.Directory.Exists(pFolder), IO.Directory.GetFiles(pFolder), New String() {})
        Dim lo_Sql As SQLNative = lf_Sql(pToken)
        lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, New Guid(IO.Path.GetFileName(pFolder)))
        lo_Sql.AddParameter("@flag", SqlDbType.Int, If(ls_Files.Length > 0, 1, 0))
        lo_Sql.AddParameter("@name", SqlDbType.NVarChar, If(ls_Files.Length > 0, CObj(IO.Path.GetFileName(ls_Files.Max)), DBNull.Value))
        lo_Sql.ExecuteSql("UPDATE time_expense SET flag_receipt = @flag, clc_display_receipt_attached = @name WHERE time_expense_id = @id;")
    End Sub

    Public Function UploadFile(ByVal pTokenID As String, pEmployeeID As String, ByVal pfileName As String, plinkedRecordID As String, pEntryType As Integer, pBaseUrl As String, imageStream As IO.Stream) As ReturnStatus Implements IAOOService.UploadFile
        Dim lo_Token As AOOToken = lf_Token(pTokenID)
        Dim ls_Name As String = IO.Path.GetFileName((pfileName & "").Replace("\"c, "/"c))
        If ls_Name = "" Then Throw New AOOServiceException("A file name is required.")
        Dim ls_Folder As String = lf_EntryFolder(lo_Token, plinkedRecordID)
        IO.Directory.CreateDirectory(ls_Folder)
        Using lo_File As IO.FileStream = IO.File.Create(IO.Path.Combine(ls_Folder, ls_Name))
            imageStream.CopyTo(lo_File)
        End Using
        lp_MarkReceipt(lo_Token, ls_Folder)
        Return New ReturnStatus With {.ID = IO.Path.GetFileName(ls_Folder) & "/" & ls_Name, .Status = True, .Message = "Uploaded", .Value = ls_Name}
    End Function

    Public Function GetLinkedFiles(ByVal pTokenID As String, pEmployeeID As String, plinkedRecordID As String) As List(Of LinkedFile) Implements IAOOService.GetLinkedFiles
        Dim lo_Token As AOOToken = lf_Token(pTokenID)
        Dim ls_Folder As String = lf_EntryFolder(lo_Token, plinkedRecordID)
        Dim lo_Type As DataRow = lf_Row(lo_Token, "SELECT slip_type_id FROM time_expense WHERE time_expense_id = @id;", lf_Guid(plinkedRecordID))
        If Not IO.Directory.Exists(ls_Folder) Then Return New List(Of LinkedFile)
        Return New IO.DirectoryInfo(ls_Folder).GetFiles.OrderBy(Function(f) f.Name).Select(Function(f) New LinkedFile With {
            .LinkedFileID = IO.Path.GetFileName(ls_Folder) & "/" & f.Name, .LinkedRecordID = IO.Path.GetFileName(ls_Folder), .FileName = f.Name,
            .EntryType = CInt(lf_Num(lo_Type(0))), .FileSize = f.Length, .CreateDate = lf_Date(f.LastWriteTime, True)}).ToList
    End Function

    Public Function DownloadFile(ByVal pTokenID As String, pEmployeeID As String, pLinkedFileID As String, pBaseUrl As String) As IO.Stream Implements IAOOService.DownloadFile
        Dim ls_File As String = lf_LinkedFile(lf_Token(pTokenID), pLinkedFileID)
        WebOperationContext.Current.OutgoingResponse.ContentType = "application/octet-stream"
        WebOperationContext.Current.OutgoingResponse.Headers("Content-Disposition") = "attachment; filename=""" & IO.Path.GetFileName(ls_File) & """"
        Return IO.File.OpenRead(ls_File)
    End Function

    ''' <summary>pOperation 1 deletes the linked file; the entry's receipt mark follows the files left.</summary>
    Public Function SaveLinkedFiles(ByVal pTokenID As String, pEmployeeID As String, pLinkedFileID As String, pOperation As Integer) As List(Of ReturnStatus) Implements IAOOService.SaveLinkedFiles
        Dim lo_Token As AOOToken = lf_Token(pTokenID)
        If pOperation <> 1 Then Return New List(Of ReturnStatus) From {New ReturnStatus With {.ID = pLinkedFileID & "", .Status = False, .Message = "Unknown operation: " & pOperation}}
        Dim ls_File As String = lf_LinkedFile(lo_Token, pLinkedFileID)
        IO.File.Delete(ls_File)
        lp_MarkReceipt(lo_Token, IO.Path.GetDirectoryName(ls_File))
        Return New List(Of ReturnStatus) From {New ReturnStatus With {.ID = pLinkedFileID, .Status = True, .Message = "Deleted"}}
    End Function

#End Region

#Region "Version and settings"

    ''' <summary>The application's version as the login page shows it (file version, else the settings' AppVer), as text.</summary>
    Public Function GetVersion() As IO.Stream Implements IAOOService.GetVersion
        Dim ls_Version As String = FileVersionInfo.GetVersionInfo(GetType(SQLNative).Assembly.Location).FileVersion
        If String.IsNullOrEmpty(ls_Version) Then ls_Version = GetType(SQLNative).Assembly.GetName().Version.ToString
        WebOperationContext.Current.OutgoingResponse.ContentType = "text/plain; charset=utf-8"
        Return New IO.MemoryStream(Encoding.UTF8.GetBytes(ls_Version))
    End Function

    ''' <summary>
    ''' Application settings as gf_GetSettings("", key, default) reads them, one status per key of
    ''' pParamID (comma-separated), Value the setting or pDefaultValue. The database log-on keys are not given out.
    ''' </summary>
    Public Function GetGlobalSettings(ByVal pTokenID As String, pParamID As String, pDefaultValue As String) As List(Of ReturnStatus) Implements IAOOService.GetGlobalSettings
        lf_Token(pTokenID)
        Dim ls_Ini As String = gf_SettingPath()
        Return (pParamID & "").Split(","c).Select(Function(k) k.Trim).Where(Function(k) k <> "").Select(Function(k)
            If {"UID", "PWD", "SERVERNAME", "INITIALCATALOG"}.Contains(k.ToUpper) Then Return New ReturnStatus With {.ID = k, .Status = False, .Message = "Not available"}
            Dim ls_Value As String = ff_GetSettings("APPSETTINGS", k, ls_Ini)
            Return New ReturnStatus With {.ID = k, .Status = True, .Value = If(ls_Value = "", pDefaultValue & "", ls_Value)}
        End Function).ToList
    End Function

#End Region

End Class
