Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Web

Partial Public Class Time1
    Inherits System.Web.UI.Page

#Region "Auto-Generated Variables by Visual Studio"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Auto-Generated Variables by Visual Studio

#End Region

#Region "Fill Grids Code"
    ''' <summary>
    ''' Fills the grid with the slips of the week held in ViewState("TEWeek"), or of the single day
    ''' pDayContext. The default equals Nothing for Date, so leaving the argument out selects the
    ''' week.
    ''' </summary>
    Private Sub fp_FillTE_grid(Optional ByRef pDayContext As Date = #12:00:00 AM#)

        Dim cmd As SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dtFrmDateFirstFound As Date
        Dim lb_AddedBlankRow As Boolean



        Try
            ls_SQL = "SELECT  "
            ls_SQL += "time_expense.time_expense_id as time_expense_id,time_expense.modified_by_id,time_expense.phase_id,time_expense.project_id,time_expense.job_code_id,"

            ' Description joins task and slip text: task "Drafting" with description "Walls" gives
            ' "Drafting / Walls", a task with no description gives "Drafting", and an empty or
            ' null task gives the description alone. tedesc keeps the raw description. Charge is 0
            ' when charge_status_id is null, -1 or 0, otherwise 1.
            ls_SQL += "CONVERT(VARCHAR(10),Slip_Date,101) AS Slip_Date,Initials AS EmpName,p.project_name AS clc_project_name,p.project_number as clc_project_number,pp.phase_name as clc_display_phasename" _
                & "" _
            & "  , pjc.job_code_name  as job_code_name" _
            & " " _
            & "" _
            & " ,case when LEN( pt.task)>0 then  pt.task " _
            & "+ case when description is null then '' else ' / ' end +ISNULL( Description ,'') else Description  end as Description" _
            & ", Description as tedesc " _
          & ", task_id,pt.task as  clc_display_taskname" _
          & ", case when charge_status_id is  null or charge_status_id= -1 or charge_status_id= 0 then 0 " _
            & " else 1 end   AS Charge  " _
        & "" _
& "" _
              & "  ,Hours,"
            ls_SQL += "REPLACE(REPLACE (Completion_Image,'media:///','../AO_Images/'),'IMAGE_PATH','" & Session("IMAGE_PATH") & "') AS Completion_Image,Time_Expense.bill_rate,tax1,tax2  "
            ' A null flag_use_tasks_for_time reads as 0 in FUTFT.
            ls_SQL += " ,Time_Expense.user_id,User_Table.initials,ISNULL(flag_use_tasks_for_time, 0) As FUTFT FROM Time_Expense " _
            & " left JOIN User_Table ON Time_Expense.user_id = User_Table.user_id " _
              & " " _
        & " left join project_phase pp on time_expense.phase_id=pp.project_phase_id " _
        & "   left join project_job_code pjc on time_expense.job_code_id=pjc.project_job_code_id  " _
        & "  left join project_task pt on time_expense.task_id=pt.project_task_id " _
      & "  left JOIN project p on p.project_id=time_expense.project_id WHERE"

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Only add employee filter when it is necessary
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Select Case ddEmployee.SelectedValue
                ' The Guid.Empty value is the blank all-users item that fp_FillEmployeeDD inserts,
                ' so no employee filter is applied for it.
                Case Guid.Empty.ToString
                    ' Do Nothing
                Case Else
                    ' The trailing And is completed by the date condition appended below, so this
                    ' filter must be added before it.
                    ls_SQL = ls_SQL & "  Time_Expense.user_id=@empID  And "
            End Select

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' The following logic the SELECT statement that determines the days that
            ' will be displayed. 
            '
            ' If this is the first time that the data are displayed, the dates are 
            ' based on the beginning of the week _as context.
            '
            ' If an individual date is _as context, that specific date is displayed.
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Date.TryParse(Me.ViewState("TEWeek"), dtFrmDateFirstFound)

            ' The command uses the connection held in the session. If that connection is closed,
            ' Fill opens it and closes it again.
            cmd = CType(Session("cnGlobal"), SqlClient.SqlConnection).CreateCommand
            ' The week range is half-open: @sDate is included and @eDate excluded. A week starting
            ' 3/5 therefore takes every slip from 3/5 00:00 up to, but not including, 3/12 00:00,
            ' so slips with a time part on the seventh day are kept.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@sDate", SqlDbType.DateTime)).Value = dtFrmDateFirstFound
            cmd.Parameters.Add(New SqlClient.SqlParameter("@eDate", SqlDbType.DateTime)).Value = dtFrmDateFirstFound.AddDays(7)
            ' This parameter is added even when the SQL does not reference @empID.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@empID", SqlDbType.NVarChar, 50)).Value = ddEmployee.SelectedValue

            ' If the day _As context is not specified, display the first 7 days
            If pDayContext = Nothing Then
                ls_SQL = ls_SQL & " Slip_Date  >= @sDate AND Slip_Date < @eDate "
                ' If the day _As context is specified, only display this date.
            Else
                ' Converting through style 107 and back drops the time part, so slips match by
                ' calendar day alone.
                ls_SQL = ls_SQL & " Convert(DateTime, Convert(varchar(50), slip_date, 107))= '" & mdlGlobalFunctions.gf_GetMeDate(pDayContext) & "' "
            End If
            ls_SQL = ls_SQL & " and slip_type_id=1 " ' added to show only rows where this is a slip. there are some records that are added using this table as an ACIVATY log

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Limit the display rows for only this user if the user does not have 
            ' access to everyone's records
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If gf_GetOneSecurity(SecModules.TimeExpense, "view_all") = False Then
                ls_SQL = ls_SQL & " AND Time_Expense.user_id =@userID "
                cmd.Parameters.Add(New SqlClient.SqlParameter("@userID", SqlDbType.NVarChar, 50)).Value = Session("gs_user_id").ToString
            End If

            ' There is no leading space here because both possible preceding fragments end with
            ' one. Within a day, the most recently created slips come first.
            ls_SQL = ls_SQL & "ORDER BY CONVERT(VARCHAR(8),Time_Expense.Slip_Date,112),Time_Expense.create_date DESC;"

            cmd.CommandText = ls_SQL
            da = New SqlClient.SqlDataAdapter(cmd)

            dt = New DataTable
            da.Fill(dt)

            ' If there are no rows returned, add a blank row that is not visible.
            If Not dt Is Nothing AndAlso dt.Rows.Count = 0 Then
                ' A hidden placeholder row stands in for an empty result so the grid still binds
                ' one row. Only Charge gets a value; the other columns stay DBNull.
                dr = dt.NewRow()
                dr("Charge") = 0
                dt.Rows.InsertAt(dr, 0)
                lb_AddedBlankRow = True
            End If

            gridTE.DataSource = dt
            gridTE.DataBind()
            If lb_AddedBlankRow Then
                ' The placeholder was inserted at index 0 and is the only row.
                gridTE.Rows(0).Visible = False
            End If

            Try
                ' SelectedItem is Nothing when no item is selected; the label is then left
                ' unchanged.
                lbl_EmpNameAndWeekDay.Text = ddEmployee.SelectedItem.Text
            Catch ex As Exception

            End Try

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Set the date in the header of the add new section. Will only be enabled 
            ' when the new button is clicked but it needs a default value.
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If HiddenContextDayDate.Value = "" OrElse HiddenContextDayDate.Value.Contains("#12:00:00 AM#") OrElse Not HiddenContextDayDate.Value.Contains("Div") Then
                txtSlipDateheader.Text = AOCulture.gf_ApplyDateFormat(Session("ClientDate").Date.ToString)
            Else
                txtSlipDateheader.Text = AOCulture.gf_ApplyDateFormat(Split(HiddenContextDayDate.Value, "*")(0))
            End If
            ' Store all of the slips-ID in a session variable. This will  be used to 
            ' navigate through each record when editing or viewing the record.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Session("slipsid") = "'1'"
            ElseIf dt.Rows.Count > 0 Then
                Time_Expense.gf_SetSessionSlipsID(Me, dt, "time_expense_id", False, Nothing, Nothing)
                If Not String.IsNullOrEmpty(Session("slipsNavigationID").ToString) Then
                    Session("slipsid") = Session("slipsNavigationID")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not dt Is Nothing AndAlso dt.Columns.Contains("Hours") Then
                ' This runs in Finally so the total is set even when the query fails. sum skips
                ' null Hours, such as those in the placeholder row.
                txttotaltime.Text = dt.Compute("sum(Hours)", String.Empty).ToString
            Else
                txttotaltime.Text = "0.00"
            End If

            If Not dt Is Nothing Then dt.Dispose()

        End Try


    End Sub

#End Region
    Private Sub Time1_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles MyBase.Load
        Try
            ' A session whose stored ID differs from the current SessionID, including one where ID
            ' was never stored, is treated as expired.
            If Session("ID") <> Session.SessionID Then
                MaintainScrollPositionOnPostBack = False
                'Added to detect if Session is expired
                mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                ' Response.End stops the request by aborting the thread. The Finally block below
                ' still runs.
                Response.End()
            End If
            If Not IsPostBack Then
                Me.ViewState("StartOfWeek") = fp_getStartOfWeek()

                fp_FillEmployeeDD()
                'Sets week to begining of current week
                fp_SetTimeCardWeek(False, True, False)
                'added for updating from check box
                gridTE_HiddenuserID.Value = ddEmployee.SelectedValue
                lf_InitializeControls(True)
            End If
            If Not Request.Form(postEventSourceID) Is Nothing Then
                ' The event source is compared in upper case, so any casing of RunReport triggers
                ' the report.
                If Request.Form(postEventSourceID).ToUpper = "RUNREPORT" Then
                    RunReport()
                End If
            End If
            AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
            ' The page view is saved only on the first load, not on postbacks.
            If Not Page.IsPostBack Then
                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "Time", "")

            End If
        Catch ex As Exception
            Throw
        Finally

            ' This is in Finally so the hidden fields are registered even when the body throws.
            JS.RegisterHiddenField("hdnFlavour", TimeLockRegLic.gs_ProdFlavorFullName)

            JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        End Try
    End Sub

    Private Sub fp_FillEmployeeDD()
        Dim dt As DataTable
        Try
            'Creates datatable for employee data
            dt = New DataTable
            'Gets User's Employees or all if user 
            dt = TEDetail.gf_GetTEEmployees(Session("gs_user_id").ToString)
            'Sets DDL datasource to dt datasource
            ddEmployee.DataSource = dt
            'Sets the User_Logon to the value and text for DDL
            ddEmployee.DataTextField = "User_Logon"
            ddEmployee.DataValueField = "User_ID"
            'Binds Datasource to DD
            ddEmployee.DataBind()
            If gf_GetOneSecurity(SecModules.TimeExpense, "view_all") Then
                If gf_GetOneSecurity(SecModules.TimeExpense, "view_hours_all") Then
                    If gf_GetOneSecurity(SecModules.TimeExpense, "edit_all") Then
                        ' Added to select ALL Users
                        ddEmployee.SelectedIndex = -1
                        ' The blank all-users item is added only when view_all, view_hours_all and
                        ' edit_all all hold. Its value Guid.Empty is what fp_FillTE_grid tests
                        ' for.
                        ddEmployee.Items.Insert(0, New System.Web.UI.WebControls.ListItem("", Guid.Empty.ToString()))
                    Else
                        'Selects user if user has 
                        ' all view security but no edit all security security
                        ddEmployee.SelectedIndex = -1
                        ' Selects the user's own row, the only item gf_GetTEEmployees returns here. No
                        ' blank item is inserted in this branch.
                        ddEmployee.SelectedIndex = 0
                    End If
                Else
                    'Selects user if user has 
                    ' all view security but no
                    ' view all hours security
                    ddEmployee.SelectedIndex = -1
                    ddEmployee.SelectedIndex = 0
                End If
            Else
                'Selects user if user does not have 
                ' all view security 
                ddEmployee.SelectedIndex = -1
                ddEmployee.SelectedIndex = 0
            End If

            Dim llFromEditExpense As Boolean
            llFromEditExpense = False
            'check if the user is coming from edit expense 
            If Not Session("TEselectedEmpID") Is Nothing Then
                ' Only the presence of TEselectedEmpID in the session sets the flag; its value is
                ' not read here.
                llFromEditExpense = True
            End If

            'Sets empID
            cmdMe_Click(Nothing, Nothing, llFromEditExpense)   ': Call is necessary here
        Catch ex As Exception
            Throw

        End Try

    End Sub

End Class
