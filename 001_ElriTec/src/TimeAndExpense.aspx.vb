' Runs the time and expense page. Page_Load checks the session, loads or builds the user's slip
' defaults in Session("UserTEPref"), lets query-string values override them, and writes the
' results into hidden fields for client script. The open slip is kept in Session("_timeExpObj");
' the delete and duplicate handlers act on that object and then clear or replace it. The shared
' helpers copy project details into a slip, adding each changed field name to a list, and read or
' rebuild the defaults from user_hr and the user's newest slip.
Imports System.Data.SqlClient
Imports CrystalDecisions.ReportAppServer.Controllers

Public Class TimeAndExpense
    Inherits System.Web.UI.Page
    Public sharedFrameSrc As Object = "TEDetail.aspx"
    ''' <summary>
    ''' Holds a copy of the session structure, because UserTESetting is a value type; edits reach
    ''' the session only when the page stores it back at the end of Page_Load.
    ''' </summary>
    Private userTePref As UserTESetting
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current SessionID counts as expired, so the
        ' page writes the timeout message and ends the response before any settings are read.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        hdnAOMode.Value = Session("Mode")

        gf_SetUserPageView(Me, Security.SecModules.TimeExpense)
        hdnFlavour.Value = gs_ProdFlavorFullName
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Try

            ' Only the first request takes the slip id from the query string and drops any slip
            ' cached by an earlier page, so a postback keeps the slip it is working on.
            If Not Page.IsPostBack Then


                If Page.Request.QueryString("id") IsNot Nothing Then TEID.Value = Page.Request.QueryString("id")
                Session("_timeExpObj") = Nothing
            End If
            If Session("UserTEPref") IsNot Nothing Then
                userTePref = CType(Session("UserTEPref"), UserTESetting)
            Else
                ' Builds the defaults and stores them in the session, so the cast on the next line
                ' gets real values and not an empty structure.
                SetsettingforTimeExpesne(Page)
                userTePref = CType(Session("UserTEPref"), UserTESetting)
            End If
            Time_Expense.SetUserSecurity(Me)
            ' pagename picks the view: the destinationpage query value wins, otherwise the
            ' preferred slip type ("Time" or "Expense") is used, and a non-empty cancel value
            ' below overrides both.
            If Page.Request.QueryString("destinationpage") IsNot Nothing Then
                pagename.Value = Page.Request.QueryString("destinationpage")
            Else
                pagename.Value = userTePref.time_expense_slip_type
            End If
            'new code to maintain expense or time in new update
            If Request.QueryString("cancel") IsNot Nothing Then
                If Request.QueryString("cancel") <> "" Then
                    pagename.Value = Request.QueryString("cancel")
                End If
            End If


            hdnloginusrid.Value = Session("gs_user_id")
            projctnamedisplayFormat.Value = Time_Expense.gf_GetProjectDisplayListFormat(userTePref.time_project_vl_format_Code)
            If Page.Request.QueryString("ProjectId") IsNot Nothing Then
                ' The employee's id and the requested project go through a membership check; a
                ' non-member or unparseable project comes back as an empty string.
                Dim projctstr As String = lf_CheckUserProject(Me, userTePref.time_expense_slip_emp.ToString(), Page.Request.QueryString("ProjectId"))
                ' A failed Guid.TryParse sets its output to Guid.Empty, so the preferred project
                ' id is cleared whenever the check returns an empty string, and hasProjectID then
                ' keeps its earlier value.
                If Guid.TryParse(projctstr, userTePref.time_expense_slip_proj_id) Then
                    userTePref.hasProjectID = True
                End If

                ' When slipType is present, only "EXSLIP" in any letter case selects Expense; any
                ' other value selects Time.
                If Page.Request.QueryString("slipType") IsNot Nothing Then
                    userTePref.time_expense_slip_type = "Time"
                    If Page.Request.QueryString("slipType").ToString.ToUpper = "EXSLIP" Then
                        userTePref.time_expense_slip_type = "Expense"
                    End If
                End If
            End If
            ' Stores the edited copy back, since the changes above went to a local copy of the
            ' structure.
            Session("UserTEPref") = userTePref
        Catch ex As Exception
            Throw

        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Copied on every read from the session, so a caller must store it back after changing it.
    ''' </summary>
    Public Structure UserTESetting 'To hold users settings that need to be maintained as Session
        Public time_expense_slip_date As Date
        Public time_expense_slip_emp As Guid
        Public time_expense_slip_proj_name As String
        Public time_expense_slip_proj_id As Guid
        Public time_expense_slip_type As String
        Public time_project_vl_format As String
        Public time_project_vl_orderBy As String
        Public time_project_vl_format_Code As Byte
        Public defaultProject As String
        Public hasProjectID As Boolean
        Public flag_prefilledTE As Boolean 'False=Linked otherwise prefilled
        Public flagIsCurrentDate As Boolean
    End Structure

    ''' <summary>Column names of time_expense, for the lists of changed fields (TEType.x.ToString).</summary>
    Public Enum TEType
        time_expense_id
        ol_client_id
        created_by_id
        modified_by_id
        create_date
        modify_date
        slip_date
        user_id
        slip_type_id
        hours
        rate_type_id
        description
        cost_rate
        charge_status_id
        completion_image
        job_code_id
        phase_id
        task_id
        tax_method
        tax1
        tax2
        flag_tax1
        flag_tax2
        total
        total_with_tax
        clc_total
        clc_time_hours
        clc_time_total
        clc_display_jobcodename
        clc_display_phasename
        clc_display_taskname
        clc_display_user_name
    End Enum

    ''' <summary>
    ''' Deletes the cached slip unless its status image contains slip_draft or slip_billed, or
    ''' contains slip_approved while flag_approved is 1; blocked cases and a missing cached slip
    ''' return without any message.
    ''' </summary>
    Protected Sub LinkButton1_Click(sender As Object, e As EventArgs) Handles lnkdelete.Click
        Try
            Dim timeobj As Time_Expense
            If Session("_timeExpObj") IsNot Nothing Then
                timeobj = Session("_timeExpObj")
                If timeobj.completion_image IsNot Nothing Then
                    If timeobj.completion_image.Trim.Contains("slip_draft") = True Then
                        Exit Sub
                    ElseIf timeobj.completion_image.Trim.Contains("slip_billed") = True Then
                        Exit Sub
                    ElseIf timeobj.completion_image.Trim.Contains("slip_approved") = True Then
                        If timeobj.flag_approved = 1 Then
                            Exit Sub
                        End If
                    End If
                End If
                Time_Expense.DeleteTE(timeobj.time_expense_id)
                Session("_timeExpObj") = Nothing
                ' After a delete the page reloads to TEDetail, and the saved page view is set to
                ' Time.
                pagename.Value = "TEDetail" 'showing time and charges when page gets refreshed.
                gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "Time", "")
            End If
        Catch ex As Exception
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Parses the project id into the slip, loads the project's name, number and approval flag, and
    ''' appends each property it sets to ParamFieldList. It returns False for an empty or
    ''' unparseable id, an unknown project, or an exception.
    ''' </summary>
    Public Shared Function gf_setProjectInfo(projctid As String, ByRef _timeexpobj As Time_Expense, ByRef ParamFieldList As ArrayList) As Boolean
        Dim result As Boolean = True
        Dim proj As DataTable = Nothing
        Try
            If Not String.IsNullOrEmpty(projctid) Then
                If Not Guid.TryParse(projctid, _timeexpobj.project_id) Then
                    _timeexpobj.project_id = Guid.Empty
                    result = False
                End If

            Else
                _timeexpobj.project_id = Guid.Empty
                result = False
            End If

            _timeexpobj.project_id = New Guid(projctid)
            ParamFieldList.Add("project_id")
            proj = gf_GetDataTable("select isnull(flag_slip_approval,0) as flag_slip_approval,  project_Name,Project_Number from project where project_id='" & _timeexpobj.project_id.ToString & "'")
            If proj IsNot Nothing AndAlso proj.Rows.Count > 0 Then
                _timeexpobj.clc_project_name = proj.Rows(0).Item("project_Name").ToString
                ParamFieldList.Add("clc_project_name")
                _timeexpobj.clc_project_number = proj.Rows(0).Item("Project_Number").ToString
                ParamFieldList.Add("clc_project_number")
                ' isnull turns a missing approval flag into 0; any value other than 1 counts as
                ' not requiring approval.
                If proj.Rows(0).Item("flag_slip_approval") = 1 Then
                    _timeexpobj.clc_project_requires_approval = 1
                    ParamFieldList.Add("clc_project_requires_approval")
                Else
                    _timeexpobj.clc_project_requires_approval = 0
                    ParamFieldList.Add("clc_project_requires_approval")
                End If
            Else
                result = False
            End If
            Return result
        Catch ex As Exception
            Return False
        Finally
            ' Finally runs after both Returns, but it checks result and not the returned value, so
            ' an exception raised while result is still True returns False and leaves the fields
            ' as they are.
            If result = False Then
                ' Only slips that already exist have their project fields cleared and recorded; a
                ' new slip keeps its values.
                If _timeexpobj.State <> BoState.[New] Then
                    _timeexpobj.clc_project_name = Nothing
                    ParamFieldList.Add("clc_project_name")
                    _timeexpobj.clc_project_number = Nothing
                    ParamFieldList.Add("clc_project_number")
                    _timeexpobj.clc_project_requires_approval = 0
                    ParamFieldList.Add("clc_project_requires_approval")
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Saves the cached slip as a new record with a new id, no approval, current dates, an empty
    ''' qblinkid and the current user as creator and modifier. The cached slip and TEID then point
    ''' to the copy, and on error the cache is cleared and the error rethrown.
    ''' </summary>
    Protected Sub lnkduplicate_Click(sender As Object, e As EventArgs) Handles Linkduplicate.Click
        Dim timeobj As Time_Expense
        Try
            If Session("_timeExpObj") IsNot Nothing Then
                timeobj = Session("_timeExpObj")
                If timeobj IsNot Nothing Then
                    timeobj.time_expense_id = Guid.NewGuid()
                    timeobj.flag_approved = 0
                    If timeobj.completion_image IsNot Nothing Then
                        ' An approved original becomes complete in the copy, since flag_approved
                        ' has just been reset.
                        timeobj.completion_image = timeobj.completion_image.Replace("slip_approved.png", "slip_complete.png")
                    End If
                    timeobj.modify_date = Date.Now
                    timeobj.create_date = Date.Now
                    timeobj.qblinkid = ""
                    If Session("gs_user_id") IsNot Nothing Then
                        timeobj.created_by_id = New Guid(Session("gs_user_id").ToString)
                        timeobj.modified_by_id = timeobj.created_by_id
                    End If

                    ' Billed or draft slips are reset to complete, and their invoice amount,
                    ' number and id are cleared, so the copy is not tied to the original's
                    ' invoice.
                    If timeobj.completion_image IsNot Nothing AndAlso (timeobj.completion_image.Contains("slip_billed.png") OrElse timeobj.completion_image.Contains("slip_draft.png")) Then
                        timeobj.completion_image = timeobj.completion_image.Replace("slip_billed.png", "slip_complete.png").Replace("slip_draft.png", "slip_complete.png")
                        timeobj.invoiced_amount = 0
                        timeobj.clc_invoice_number = ""
                        timeobj.invoice_id = Nothing
                    End If
                    timeobj.CreateUpdateTimeExpense(False, True)
                End If
                Session("_timeExpObj") = timeobj
                TEID.Value = timeobj.time_expense_id.ToString
            End If
        Catch ex As Exception
            Session("_timeExpObj") = Nothing
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the session defaults when resetSession is True or no defaults are stored. A
    ''' sessionPref argument takes priority over the session value. Any exception is swallowed, and
    ''' the caller then gets a default structure with empty Guids, Nothing strings and False flags.
    ''' </summary>
    Public Shared Function gf_GetUserPrefSetting(ByRef rpage As Page, Optional sessionPref As Object = Nothing, Optional resetSession As Boolean = False) As UserTESetting
        Dim result As UserTESetting = Nothing
        Try
            If resetSession OrElse (rpage IsNot Nothing AndAlso rpage.Session("UserTEPref") Is Nothing) Then
                SetsettingforTimeExpesne(rpage)
            End If
            If sessionPref IsNot Nothing Then
                result = CType(sessionPref, UserTESetting)
            Else
                If rpage.Session("UserTEPref") IsNot Nothing Then
                    result = CType(rpage.Session("UserTEPref"), UserTESetting)
                End If
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Builds the user's time and expense defaults from user_hr and keeps them in Session("UserTEPref").
    ''' The slip options are "Current Date", "Current User", "Blank" (no project) and "Time"/"Expense";
    ''' any other choice takes the value from the user's newest slip. time_project_vl_format 1 to 4 picks
    ''' how projects are listed (name, number, number : name, name : number).
    ''' </summary>
    Public Shared Sub SetsettingforTimeExpesne(ByRef rpage As Page)
        ' Reads the session from HttpContext.Current, so the rpage argument is not used here.
        Dim session As SessionState.HttpSessionState = HttpContext.Current.Session
        Dim pref As New UserTESetting
        Dim userId As String = session("gs_user_id").ToString
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, Guid.Parse(userId))
        Dim hr As DataTable = nativeSql.ExecuteSqlDatatable("SELECT time_expense_slip_date_option, time_expense_slip_proj_option, time_expense_slip_emp_option, " &
            "time_expense_slip_type_option, time_project_vl_format, is_te_prefilled FROM user_hr LEFT JOIN user_table ON user_hr.user_id = user_table.user_id WHERE user_hr.user_id = @user_id;")
        ' Returns "" when the user has no user_hr row, and DBNull.ToString also gives "", so a
        ' missing option falls to its default branch below.
        Dim lsOption As Func(Of String, String) = Function(col) If(hr IsNot Nothing AndAlso hr.Rows.Count > 0, hr.Rows(0)(col).ToString, "")
        nativeSql = New SQLNative
        nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, Guid.Parse(userId))
        ' The newest slip the user created, ordered by create_date; its user_id can be another
        ' employee and its project can be null.
        Dim last As DataTable = nativeSql.ExecuteSqlDatatable("SELECT TOP 1 te.user_id, te.slip_date, te.slip_type_id, te.project_id, p.project_name FROM time_expense te " &
            "LEFT JOIN project p ON p.project_id = te.project_id WHERE te.created_by_id = @user_id ORDER BY te.create_date DESC;")
        Dim lastSlip As DataRow = If(last IsNot Nothing AndAlso last.Rows.Count > 0, last.Rows(0), Nothing)

        pref.time_expense_slip_emp = Guid.Parse(userId)
        ' The employee stays the current user unless an option other than "Current User" is set
        ' and a previous slip exists; a null user_id on that slip gives Guid.Empty.
        If lsOption("time_expense_slip_emp_option") <> "" AndAlso lsOption("time_expense_slip_emp_option") <> "Current User" AndAlso lastSlip IsNot Nothing Then
            Guid.TryParse(lastSlip("user_id").ToString, pref.time_expense_slip_emp)
        End If
        ' The current date is used when the option is empty, equals "Current Date", or no previous
        ' slip exists; the client's date from the session takes priority over the server's.
        pref.flagIsCurrentDate = (lsOption("time_expense_slip_date_option") = "" OrElse lsOption("time_expense_slip_date_option") = "Current Date" OrElse lastSlip Is Nothing)
        If pref.flagIsCurrentDate Then
            pref.time_expense_slip_date = If(session("ClientDate") IsNot Nothing, CDate(session("ClientDate")).Date, Date.Today)
        Else
            ' If the previous slip date can't be parsed, Date.TryParse leaves Date.MinValue.
            Date.TryParse(lastSlip("slip_date").ToString, pref.time_expense_slip_date)
        End If
        ' Any option other than "Blank" copies the previous slip's project and marks
        ' defaultProject as "PREV"; with no previous slip the project stays empty.
        If lsOption("time_expense_slip_proj_option") <> "" AndAlso lsOption("time_expense_slip_proj_option") <> "Blank" AndAlso lastSlip IsNot Nothing Then
            pref.defaultProject = "PREV"
            Guid.TryParse(lastSlip("project_id").ToString, pref.time_expense_slip_proj_id)
            pref.time_expense_slip_proj_name = lastSlip("project_name").ToString
        End If
        ' The comparison ignores case: "expense" gives Expense and an empty option gives Time; any
        ' other option follows the previous slip, where slip_type_id "2" gives Expense and
        ' everything else, including no slip, gives Time.
        Select Case lsOption("time_expense_slip_type_option").ToUpper
            Case "EXPENSE" : pref.time_expense_slip_type = "Expense"
            Case "TIME", "" : pref.time_expense_slip_type = "Time"
            Case Else : pref.time_expense_slip_type = If(lastSlip IsNot Nothing AndAlso lastSlip("slip_type_id").ToString = "2", "Expense", "Time")
        End Select
        ' Non-numeric or empty values give 1. CByte rounds, so "2.6" becomes 3, and a value above
        ' 255 makes CByte throw.
        pref.time_project_vl_format_Code = If(IsNumeric(lsOption("time_project_vl_format")), CByte(lsOption("time_project_vl_format")), CByte(1))
        Select Case pref.time_project_vl_format_Code
            ' These values are SQL column expressions for the project list's display text and sort
            ' column; codes outside 2 to 4, such as 7, list by name.
            Case 2 : pref.time_project_vl_format = "project_number" : pref.time_project_vl_orderBy = "project_number"
            Case 3 : pref.time_project_vl_format = "project_number + ' : ' + project_name" : pref.time_project_vl_orderBy = "project_number"
            Case 4 : pref.time_project_vl_format = "project_name + ' : ' + project_number" : pref.time_project_vl_orderBy = "project_name"
            Case Else : pref.time_project_vl_format = "project_name" : pref.time_project_vl_orderBy = "project_name"
        End Select
        ' Only the exact text "1" marks slips as prefilled.
        pref.flag_prefilledTE = (lsOption("is_te_prefilled") = "1")
        session("UserTEPref") = pref
    End Sub

    ''' <summary>
    ''' Returns a project id as text, or an empty string when the id can't be parsed or no row
    ''' matches.
    ''' </summary>
    Private Shared Function lf_CheckUserProject(senderPage As Page, userid As String, Optional projectid As String = "") As String
        Dim result As String
        Dim SQLText As String
        If String.IsNullOrEmpty(projectid.Trim) Then
            ' With no project given, this picks the project of the user's newest slip, by
            ' create_date. project_member is joined on the project only, so any project with at
            ' least one member qualifies.
            SQLText = "select top (1) p.project_id from time_expense te inner join project p on p.project_id=te.project_id " & _
                " inner join project_member pm on pm.project_id=p.project_id " & _
                " where te.user_id='" & userid & "' " & _
                " order by te.create_date desc"
        Else
            Dim projectGuid As Guid
            ' An unparseable id returns early with an empty string, so no query runs and the
            ' caller's Guid.TryParse fails.
            If Not Guid.TryParse(projectid.Trim, projectGuid) Then
                Return String.Empty
            End If
            SQLText = " SELECT Project_id FROM project_member WHERE project_member.project_id ='" & projectGuid.ToString & "' AND " & _
                "project_member.user_id ='" & userid & "'"
        End If

        ' Runs on the session's cnGlobal connection; no row gives Nothing, which is turned into an
        ' empty string below.
        result = gf_ExecuteQueryScalar(SQLText, senderPage.Session("cnGlobal"))

        If result Is Nothing Then
            result = String.Empty
        End If

        Return result
    End Function

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' The update group is shown only when the product flavour is Enterprise, in any letter
        ' case.
        If gs_ProdFlavorFullName.ToUpper <> "ENTERPRISE" Then
            divUpdateGroup.Visible = False
        End If

    End Sub
End Class
