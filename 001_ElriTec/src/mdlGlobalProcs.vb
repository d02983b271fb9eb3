''' <summary>
''' Application-wide procedures (gp_): session guard, folder permissions, error log, date
''' ranges, report launch and the host-mode connection.
''' </summary>
Public Module mdlGlobalProcs

    ''' <summary>
    ''' Builds gs_SessionExpireMessageRoot for a request whose Session("ID") no longer matches:
    ''' the top window goes back to Default.aspx, which shows its divSessionExpired message
    ''' because gb_SessionTimeOutFlag is set. The link is there for browsers without script.
    ''' </summary>
    Public Sub gp_DisplaySessionTimeOutMessage()
        Dim ls_Url As String = VirtualPathUtility.ToAbsolute("~/Default.aspx")
        gb_SessionTimeOutFlag = True
        gs_SessionExpireMessageRoot = "<html><head><title>Session expired</title></head><body>" & _
            "<p>Your session has expired. Please log in again.</p>" & _
            "<p><a href=""" & ls_Url & """ target=""_top"">Return to the login page</a></p>" & _
            "<script type=""text/javascript"">window.top.location.href='" & ls_Url & "';</script>" & _
            "</body></html>"
    End Sub

    ''' <summary>
    ''' Gives the web server's accounts full control of a folder: the conversion tool's rules
    ''' (AOConvertMain, 002), which 001 and the admin pages share. Where the platform has no
    ''' Windows ACLs (Mono) the folder is left as it is.
    ''' </summary>
    Public Sub gp_ApplyFolderPermission(ByVal pDir As IO.DirectoryInfo)
        Try
            AOConvert.AOConvertMain.gp_ApplyFolderPermission(pDir)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The same for a file (AOConvertMain, 002).
    ''' </summary>
    Public Sub gp_ApplyFolderFilePermission(ByVal pPath As String)
        Try
            AOConvert.AOConvertMain.gp_ApplyFolderFilePermission(pPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends the exception to ErrorLog.txt in the folder given by the ini's LogPath
    ''' (Session("LogFilePath")), or in the application's Setting folder when none is set, and
    ''' to the trace output. It never throws.
    ''' </summary>
    Public Sub gp_ExceptionHandler(ByVal pEx As Exception)
        Try
            Trace.WriteLine(pEx.ToString)
            Dim ls_Folder As String = ""
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
                ls_Folder = HttpContext.Current.Session("LogFilePath") & ""
                If ls_Folder = "" AndAlso HttpContext.Current.Session("gs_SettingPath") & "" <> "" Then
                    ls_Folder = IO.Path.GetDirectoryName(ff_LocalPath(HttpContext.Current.Session("gs_SettingPath")))
                End If
            End If
            If ls_Folder = "" Then Exit Sub
            ls_Folder = ff_LocalPath(ls_Folder)
            If Not IO.Directory.Exists(ls_Folder) Then IO.Directory.CreateDirectory(ls_Folder)
            IO.File.AppendAllText(IO.Path.Combine(ls_Folder, "ErrorLog.txt"), _
                Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & pEx.GetType.FullName & ": " & pEx.Message & vbCrLf & pEx.StackTrace & vbCrLf & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Turns a saved range name (the value of a DateTimeRangeSelector's ddlrange, e.g.
    ''' "This Month") into its first and last day, counted from today. Case, spaces and hyphens
    ''' are ignored. An unknown name leaves both dates unchanged.
    ''' </summary>
    Public Sub gp_selStaticDate(ByVal pRange As String, ByRef pFromDate As Date, ByRef pToDate As Date)
        Dim ld_Today As Date = Today
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing AndAlso IsDate(HttpContext.Current.Session("ClientDate")) Then
            ld_Today = CDate(HttpContext.Current.Session("ClientDate")).Date
        End If
        Dim ld_Week As Date = ld_Today.AddDays(-CInt(ld_Today.DayOfWeek))
        Dim ld_Month As New Date(ld_Today.Year, ld_Today.Month, 1)
        Dim ld_Quarter As New Date(ld_Today.Year, ((ld_Today.Month - 1) \ 3) * 3 + 1, 1)
        Dim ld_Year As New Date(ld_Today.Year, 1, 1)

        Select Case (pRange & "").ToUpper.Replace(" ", "").Replace("-", "")
            Case "TODAY"
                pFromDate = ld_Today : pToDate = ld_Today
            Case "YESTERDAY"
                pFromDate = ld_Today.AddDays(-1) : pToDate = pFromDate
            Case "THISWEEK"
                pFromDate = ld_Week : pToDate = ld_Week.AddDays(6)
            Case "LASTWEEK"
                pFromDate = ld_Week.AddDays(-7) : pToDate = ld_Week.AddDays(-1)
            Case "NEXTWEEK"
                pFromDate = ld_Week.AddDays(7) : pToDate = ld_Week.AddDays(13)
            Case "THISMONTH"
                pFromDate = ld_Month : pToDate = ld_Month.AddMonths(1).AddDays(-1)
            Case "LASTMONTH"
                pFromDate = ld_Month.AddMonths(-1) : pToDate = ld_Month.AddDays(-1)
            Case "NEXTMONTH"
                pFromDate = ld_Month.AddMonths(1) : pToDate = ld_Month.AddMonths(2).AddDays(-1)
            Case "MONTHTODATE"
                pFromDate = ld_Month : pToDate = ld_Today
            Case "THISQUARTER"
                pFromDate = ld_Quarter : pToDate = ld_Quarter.AddMonths(3).AddDays(-1)
            Case "LASTQUARTER"
                pFromDate = ld_Quarter.AddMonths(-3) : pToDate = ld_Quarter.AddDays(-1)
            Case "QUARTERTODATE"
                pFromDate = ld_Quarter : pToDate = ld_Today
            Case "THISYEAR"
                pFromDate = ld_Year : pToDate = ld_Year.AddYears(1).AddDays(-1)
            Case "LASTYEAR"
                pFromDate = ld_Year.AddYears(-1) : pToDate = ld_Year.AddDays(-1)
            Case "YEARTODATE"
                pFromDate = ld_Year : pToDate = ld_Today
            Case "LAST7DAYS"
                pFromDate = ld_Today.AddDays(-6) : pToDate = ld_Today
            Case "LAST30DAYS"
                pFromDate = ld_Today.AddDays(-29) : pToDate = ld_Today
            Case "LAST12MONTHS"
                pFromDate = ld_Month.AddMonths(-11) : pToDate = ld_Month.AddMonths(1).AddDays(-1)
        End Select
    End Sub

    ''' <summary>
    ''' Fills both lists with the times of day in half-hour steps ("12:00 AM" ... "11:30 PM").
    ''' Times in pTimes that are not on the grid (e.g. "10:15 AM") are added in order, so the
    ''' caller can select them afterwards.
    ''' </summary>
    Public Sub gp_PopulateValueListWithTimes(ByVal pStart As DropDownList, ByVal pEnd As DropDownList, ByVal pTimes() As String)
        Dim lo_Times As New List(Of Date)
        Dim lo_US As New Globalization.CultureInfo("en-US")
        For li_Min As Integer = 0 To 23 * 60 + 30 Step 30
            lo_Times.Add(Date.MinValue.AddMinutes(li_Min))
        Next
        If pTimes IsNot Nothing Then
            For Each ls_Time As String In pTimes
                Dim ld_Time As Date
                If ls_Time <> "" AndAlso Date.TryParse(ls_Time, lo_US, Globalization.DateTimeStyles.NoCurrentDateDefault, ld_Time) Then
                    ld_Time = Date.MinValue.Add(ld_Time.TimeOfDay)
                    If Not lo_Times.Contains(ld_Time) Then lo_Times.Add(ld_Time)
                End If
            Next
        End If
        lo_Times.Sort()
        For Each lo_List As DropDownList In New DropDownList() {pStart, pEnd}
            If lo_List Is Nothing Then Continue For
            lo_List.Items.Clear()
            For Each ld_Time As Date In lo_Times
                Dim ls_Text As String = ld_Time.ToString("h:mm tt", lo_US)
                lo_List.Items.Add(New ListItem(ls_Text, ls_Text))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Puts the client-side values every page script reads into the page: product flavour and
    ''' mode, and the company's date and currency formats.
    ''' </summary>
    Public Sub gp_AddGlobalClientVar(ByVal pPage As Page)
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        AOCulture.gf_AddDateFormatAndCurrencyInfo(pPage)
    End Sub

    ''' <summary>
    ''' Opens ReportCenter/ReportView.aspx for the report pReportCode (e.g. "IR", invoice review);
    ''' the caller has put what the viewer reads (CalledFrom, IR_InvNum) into pSession. pNewWindow opens it in a pop-up window,
    ''' otherwise the current window goes there; pCloseCaller closes the calling window after
    ''' the pop-up is opened.
    ''' </summary>
    Public Sub gp_OpenReport(ByVal pReportCode As String, ByVal pSession As HttpSessionState, ByVal pPage As Page, ByVal pNewWindow As Boolean, ByVal pCloseCaller As Boolean)
        Dim ls_Url As String = pPage.ResolveUrl("~/ReportCenter/ReportView.aspx") & "?SessionName=" & HttpUtility.UrlEncode(pReportCode)
        Dim ls_Script As String
        If pNewWindow Then
            ls_Script = "window.open('" & ls_Url & "','_blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');"
            If pCloseCaller Then ls_Script &= "window.close();"
        Else
            ls_Script = "window.location.href='" & ls_Url & "';"
        End If
        pPage.ClientScript.RegisterStartupScript(GetType(mdlGlobalProcs), "OpenReport", ls_Script, True)
    End Sub

    ''' <summary>
    ''' Puts the company culture (AOCulture) into the session once the company file is open.
    ''' </summary>
    Public Sub gp_SetCultureSessions()
        AOCulture.gf_GetAoCulture()
    End Sub

    ''' <summary>
    ''' HOST mode: opens (pFlag True) or closes the connection to the hosting portal's account
    ''' database, kept in Session("cnGlobalHost"). Its connection string is the web.config
    ''' connection string named "cnGlobalHost".
    ''' </summary>
    Public Sub gp_cnGlobalHost(Optional ByVal pFlag As Boolean = True)
        Dim lo_Cn As SqlClient.SqlConnection = CType(HttpContext.Current.Session("cnGlobalHost"), SqlClient.SqlConnection)
        If pFlag Then
            If lo_Cn Is Nothing Then
                lo_Cn = New SqlClient.SqlConnection(New Connection().GetConnectionStringByName("cnGlobalHost"))
                HttpContext.Current.Session("cnGlobalHost") = lo_Cn
            End If
            If lo_Cn.State = ConnectionState.Closed Then lo_Cn.Open()
        ElseIf lo_Cn IsNot Nothing AndAlso lo_Cn.State = ConnectionState.Open Then
            lo_Cn.Close()
        End If
    End Sub

    ''' <summary>
    ''' HOST mode: once the portal's account is set up in the session, the main page opens.
    ''' </summary>
    Public Sub gp_LaunchMainPageForHost()
        HttpContext.Current.Response.Redirect("Main/Dashboard.aspx", True)
    End Sub

#Region "Login and licence"

    ''' <summary>
    ''' Opens the session of a user who has passed the login (gf_LoginValidateCode, its only
    ''' caller): the session id that the pages' guard compares, the user and company ids, the
    ''' user's name and security privileges. The company connection (Session("cnGlobal")) is open.
    ''' </summary>
    Public Sub gp_OpenUserSession(ByVal pUserID As String)
        Dim lo_Session As HttpSessionState = HttpContext.Current.Session
        Dim ls_UserName As String = ""
        Using lo_Cmd As New SqlClient.SqlCommand("SELECT clc_user_name, user_logon FROM [user_table] WHERE user_id = @user_id;", CType(lo_Session("cnGlobal"), SqlClient.SqlConnection))
            lo_Cmd.Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = New Guid(pUserID)
            Using lo_Reader As SqlClient.SqlDataReader = lo_Cmd.ExecuteReader()
                If lo_Reader.Read() Then
                    ls_UserName = lo_Reader("clc_user_name") & ""
                    If ls_UserName = "" Then ls_UserName = lo_Reader("user_logon") & ""
                End If
            End Using
        End Using

        lo_Session("ID") = lo_Session.SessionID
        lo_Session("gs_user_id") = pUserID
        lo_Session("gs_ol_client") = 1
        lo_Session("UserName") = ls_UserName
        Dim lo_Security As New Security(pUserID)
    End Sub

    ''' <summary>
    ''' Once a licence key allows fewer users than are marked as licensed, the users beyond the
    ''' allowed number lose their licence: administrators keep theirs first, then the oldest users.
    ''' </summary>
    Public Sub gp_ResetAdditionalLicenceKeys()
        If TimeLockRegLic.gvi_NumOfPaidUsers <= 0 Then Exit Sub
        Dim lo_Cn As SqlClient.SqlConnection = CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection)
        Dim ldt_Users As DataTable = gf_GetDataTable2(lo_Cn, "SELECT user_id FROM [user_table] WHERE is_licensed <> 0 ORDER BY CASE WHEN security_group_id = '00000001-0000-0000-0000-000000000000' THEN 0 ELSE 1 END, create_date;")
        For li_Row As Integer = TimeLockRegLic.gvi_NumOfPaidUsers To ldt_Users.Rows.Count - 1
            Using lo_Cmd As New SqlClient.SqlCommand("UPDATE [user_table] SET is_licensed = 0 WHERE user_id = @user_id;", lo_Cn)
                lo_Cmd.Parameters.Add("@user_id", SqlDbType.UniqueIdentifier).Value = ldt_Users.Rows(li_Row)("user_id")
                lo_Cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The usage ping to the vendor after a login. The vendor's service is not part of this
    ''' project and is not contacted: a plain stand-in.
    ''' </summary>
    Public Sub POSTElriTecPingToBRINOMEX()
    End Sub

#End Region

End Module
