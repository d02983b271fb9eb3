' Fills the time and expense detail page's filter lists, entry drop-downs and one-day slip grid,
' and sets the slip status display before rendering. fp_FillEmployeeDD loads employees limited by
' TimeExpense permissions, fp_FillProjectDD then loads that employee's projects, and
' fp_SetGridDate settles the day in Session("gridDate"). fp_FillTEGrid reads that session date, so
' it must run after the date is set. The Session keys DVEMP and DVPRJ carry the employee and
' project choices across requests: the grid writes them and the list fillers restore from them.
' Changing the employee or project re-queries the grid and resets the entry controls.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports einstein.BusinessObjects
Imports einstein.BusinessTiers


Partial Public Class TEDetail
    Inherits System.Web.UI.Page

#Region "Functions"

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal; for example
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function fp_SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Picks the grid day in priority order: a valid date already in Session, else the employee's
    ''' earliest Slip_Date when no TEDate is given in the query string, else TEDate itself. Only the
    ''' last two branches rewrite txtGridDate.
    ''' </summary>
    Private Sub fp_SetGridDate()
        Try
            Dim strgridDate As String
            If Session("gridDate") IsNot Nothing AndAlso IsDate(Session("gridDate")) Then
                strgridDate = Session("gridDate")

            ElseIf Request.QueryString("TEDate") = "" Then
                ' If the employee has no slips, MIN returns NULL, IsDate fails and txtGridDate
                ' keeps its old text, but the scalar result is still written to Session below.
                strgridDate = gf_ExecuteQueryScalar("SELECT MIN(Slip_Date) FROM Time_Expense WHERE user_ID='" & fp_SqlText(ddEmployee.SelectedValue) & "' ", Session("cnGlobal"))

                If IsDate(strgridDate) Then
                    ' The format is the English three-letter weekday from the DayOfWeek enum, the
                    ' unpadded day, the culture's short month name and the year, as in "Tue, 5
                    ' Mar, YYYY".
                    txtGridDate.Text = CDate(strgridDate).DayOfWeek.ToString().Substring(0, 3) & ", " & CDate(strgridDate).Day & " " & CDate(strgridDate).ToString("MMM") & ", " & CDate(strgridDate).Year
                End If
            Else
                ' An unparsable TEDate makes CDate throw, so control jumps to the empty Catch and
                ' Session("gridDate") keeps its previous value.
                strgridDate = CDate(Request.QueryString("TEDate"))
                txtGridDate.Text = CDate(Request.QueryString("TEDate")).DayOfWeek.ToString().Substring(0, 3) & ", " & CDate(Request.QueryString("TEDate")).Day & " " & CDate(Request.QueryString("TEDate")).ToString("MMM") & ", " & CDate(Request.QueryString("TEDate")).Year
            End If

            ' strgridDate is a String, so in the TEDate branch the date is converted back to text
            ' using the current culture before it is stored.
            Session("gridDate") = strgridDate

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs only for the Enterprise product flavour. It builds the query as one string whose
    ''' TE_Type, BackColor and TEID columns are used by gridDetails_RowDataBound and by the slip
    ''' navigation list below.
    ''' </summary>
    Private Sub fp_FillTEGrid(Optional ByVal pChoice As String = "ALL")

        Try
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper <> "ENTERPRISE" Then
                Exit Sub
            End If

            Dim strSQL As String
            Dim dt As DataTable

            strSQL = "SELECT "

            strSQL &= "time_expense_id AS TEID,"
            strSQL &= "CASE Slip_Type_Id WHEN 1 THEN 'Time' ELSE 'Expense' END AS TE_Type,"
            strSQL &= "p.project_name as  Project,"
            strSQL &= "isnull( CONVERT(VARCHAR(10),Hours) ,0)AS Hours,"
            strSQL &= "CASE Slip_Type_Id WHEN 1 THEN '#B5D2EC' ELSE '#C0D8A8' END AS BackColor,"
            strSQL &= "isnull(total,0) as total, "
            strSQL &= " hours "

            strSQL &= "FROM Time_Expense TE left join project P on TE.project_id=P.project_id "

            ' A real employee choice excludes both the empty value and the Guid.Empty "all
            ' employees" item. Without such a choice, WHERE 1=1 lets the later AND clauses be
            ' appended unconditionally.
            If ddEmployee.SelectedValue <> "" AndAlso ddEmployee.SelectedValue <> Guid.Empty.ToString Then
                ' A user lacking either view_all or view_hours_all is held to their own user_id
                ' even when another employee is selected.
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False OrElse Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                    strSQL = strSQL + " WHERE TE.user_id ='" & fp_SqlText(Session("gs_user_id").ToString) & "' "
                Else
                    strSQL = strSQL & " WHERE user_ID='" & fp_SqlText(ddEmployee.SelectedValue) & "' "
                End If
            Else
                strSQL = strSQL & "WHERE 1=1 "
            End If
            ' This restriction is repeated for every branch above, so a limited user only ever
            ' sees their own slips, even with the "all employees" item selected.
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False OrElse Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                strSQL = strSQL & " and TE.user_id ='" & fp_SqlText(Session("gs_user_id").ToString) & "' "
            End If
            ' The blank first item of ddProject has value "", which means no project filter.
            If ddProject.SelectedValue <> "" Then
                strSQL = strSQL & "AND te.project_id='" & fp_SqlText(ddProject.SelectedValue) & "' "
            Else
                strSQL = strSQL & "AND 1=1 "
            End If

            ' The grid shows a single day. CDate on Session("gridDate") throws when fp_SetGridDate
            ' has not stored a date, and then nothing is bound.
            strSQL = strSQL & "AND slip_date ='" & gf_GetMeDate(CDate(Session("gridDate"))) & "' "
            strSQL = strSQL & "ORDER BY Slip_Date "

            dt = New DataTable
            dt = gf_GetDataTable2(Session("cnGlobal"), strSQL)

            gridDetails.DataSource = dt
            ViewState("CommunicationDetails") = gridDetails.DataSource
            gridDetails.DataBind()

            ' These are the values fp_FillEmployeeDD and fp_FillProjectDD restore on later fills.
            Session("DVEMP") = ddEmployee.SelectedValue
            Session("DVPRJ") = ddProject.SelectedValue

            ' Only when the postback came from "selctrowid" are the shown slip ids joined into a
            ' comma list, e.g. rows with TEIDs a, b and c give "a,b,c", which is stored under both
            ' session keys.
            If Request.Form(postEventSourceID).Trim = "selctrowid" Then
                If dt IsNot Nothing = True AndAlso dt.Rows.Count > 0 Then
                    Dim slipsArray() As String = (From DataRow In dt Select slipId = DataRow("TEID").ToString).ToArray
                    Dim slipsIDs As String = String.Join(",", slipsArray)
                    If String.IsNullOrEmpty(slipsIDs) = False Then
                        Session("slipsid") = slipsIDs
                        Session("slipsNavigationID") = slipsIDs
                    End If
                End If
            End If


        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills two lists. ddlteemployee is the entry's employee list, loaded by gf_GetTEEmployees.
    ''' ddEmployee is the grid filter, loaded by its own query.
    ''' </summary>
    Private Sub fp_FillEmployeeDD()
        Try

            Dim strSQL As String
            Dim dt As New DataTable

            dt = gf_GetTEEmployees(Session("gs_user_id").ToString)

            ddlteemployee.DataSource = dt
            ddlteemployee.DataTextField = "User_Logon"
            ddlteemployee.DataValueField = "User_ID"

            ddlteemployee.DataBind()
            ' Limited users get just their own row at index 0. Everyone else gets a blank item
            ' whose value is Guid.Empty, which fp_FillTEGrid and fp_FillProjectDD treat as "all
            ' employees".
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False OrElse Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                ddlteemployee.SelectedIndex = -1
                ddlteemployee.SelectedIndex = 0
            Else
                ddlteemployee.SelectedIndex = -1
                ddlteemployee.Items.Insert(0, New ListItem("", Guid.Empty.ToString))
            End If

            If Request.QueryString("Emp") = "" Then
                ' Math.Min picks the first real employee after the blank item when one exists.
                ' With a single own row, Count - 1 = 0 gives index 0. An empty list gives Min(1,
                ' -1) = -1, which leaves nothing selected.
                ddlteemployee.SelectedIndex = Math.Min(1, ddlteemployee.Items.Count - 1)
            Else
                ' Setting SelectedValue to a value not in the bound list throws, which ends the
                ' method in the Catch before ddEmployee is filled.
                ddlteemployee.SelectedValue = Request.QueryString("Emp")
            End If

            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False OrElse Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                strSQL = "SELECT clc_user_name as User_Logon,User_ID,Initials FROM User_Table where user_id='" & fp_SqlText(Session("gs_user_id").ToString) & "' and (is_deleted is null or is_deleted =0) and rtrim(Ltrim(upper(status)))='ACTIVE' order by User_Logon;"
            Else
                strSQL = "SELECT clc_user_name as User_Logon,User_ID,Initials FROM User_Table where (is_deleted is null or is_deleted =0) and rtrim(Ltrim(upper(status)))='ACTIVE' order by User_Logon ;  "
            End If
            dt = gf_GetDataTable2(Session("cnGlobal"), strSQL)
            ddEmployee.DataSource = dt
            ddEmployee.DataTextField = "User_Logon"
            ddEmployee.DataValueField = "User_ID"
            ddEmployee.DataBind()

            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False OrElse Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                ddEmployee.SelectedIndex = -1
                ddEmployee.SelectedIndex = 0
            Else
                ddEmployee.SelectedIndex = -1
                ddEmployee.Items.Insert(0, New ListItem("", Guid.Empty.ToString))
            End If

            If Request.QueryString("Emp") = "" Then
                ddEmployee.SelectedIndex = Math.Min(1, ddEmployee.Items.Count - 1)
            Else
                ddEmployee.SelectedValue = Request.QueryString("Emp")
            End If

            ' A stored DVEMP overrides both the default and the Emp query string. If that id is no
            ' longer listed, FindByValue returns Nothing and the method stops in the Catch.
            If Session("DVEMP") IsNot Nothing Then
                ddEmployee.SelectedIndex = -1
                ddEmployee.Items.FindByValue(Session("DVEMP")).Selected = True
            Else
                Session("DVEMP") = ddEmployee.SelectedValue
            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Only a user holding all three of view_all, view_hours_all and edit_all gets every active,
    ''' undeleted user. Any missing right narrows the list to loginuser alone. Returns Nothing if
    ''' the query fails.
    ''' </summary>
    Public Shared Function gf_GetTEEmployees(ByVal loginuser As String) As DataTable

        Try
            Dim dt As New DataTable
            Dim strSQL As String
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") Then
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") Then
                    If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_all") Then
                        strSQL = "SELECT clc_user_name as User_Logon,User_ID,Initials FROM User_Table where (is_deleted is null or is_deleted =0) and rtrim(Ltrim(upper(status)))='ACTIVE' order by User_Logon ;"
                    Else
                        strSQL = "SELECT clc_user_name as User_Logon,User_ID,Initials FROM User_Table where (is_deleted is null or is_deleted =0) and rtrim(Ltrim(upper(status)))='ACTIVE' and user_id='" & fp_SqlText(loginuser) & "' order by User_Logon ;"
                    End If
                Else
                    strSQL = "SELECT clc_user_name as User_Logon,User_ID,Initials FROM User_Table where (is_deleted is null or is_deleted =0) and rtrim(Ltrim(upper(status)))='ACTIVE' and user_id='" & fp_SqlText(loginuser) & "' order by User_Logon ;"
                End If
            Else
                strSQL = "SELECT clc_user_name as User_Logon,User_ID,Initials FROM User_Table where (is_deleted is null or is_deleted =0) and rtrim(Ltrim(upper(status)))='ACTIVE' and user_id='" & fp_SqlText(loginuser) & "' order by User_Logon ;"
            End If
            ' Unlike the other fillers, this runs through TypeHelper rather than the
            ' Session("cnGlobal") connection.
            dt = TypeHelper.gf_GetDataTable(strSQL)
            gf_GetTEEmployees = dt
        Catch ex As Exception
            gf_GetTEEmployees = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Colours each row's div_Hrs with the BackColor column from fp_FillTEGrid: #B5D2EC for time
    ''' slips and #C0D8A8 for expense slips.
    ''' </summary>
    Private Sub gridDetails_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridDetails.RowDataBound
        Try
            If e.Row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
                Dim div1 As HtmlControls.HtmlGenericControl = e.Row.FindControl("div_Hrs")
                div1.Style.Add("background-color", e.Row.DataItem("BackColor"))

                If Request.QueryString("TEID") <> "" Then
                    If e.Row.DataItem("TEID").ToString = Request.QueryString("TEID") Then
                        ' Records the grid position of the slip named by the TEID query string.
                        ' The empty check keeps the first value written to the hidden field, so
                        ' later binds do not replace it.
                        If HiddenIndexWanted.Value = "" Then
                            HiddenIndexWanted.Value = e.Row.DataItemIndex
                        End If
                    End If
                End If


            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Enterprise only. Lists the distinct projects the selected employee is a member of, or every
    ''' project with any member when "all employees" or no employee is chosen. It reads ddEmployee,
    ''' so that list must be filled first.
    ''' </summary>
    Private Sub fp_FillProjectDD()

        Try
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper <> "ENTERPRISE" Then
                Exit Sub
            End If

            Dim strSQL As String
            Dim dt As New DataTable

            strSQL = "SELECT distinct project_name,Project.Project_ID From Project INNER JOIN Project_Member ON Project.Project_ID=Project_Member.Project_ID "

            If ddEmployee.SelectedValue <> "" AndAlso ddEmployee.SelectedValue <> Guid.Empty.ToString Then
                strSQL = strSQL & "WHERE Project_Member.user_id='" & fp_SqlText(ddEmployee.SelectedValue) & "'"
            End If
            strSQL = strSQL & " order by project_name"

            dt = gf_GetDataTable2(Session("cnGlobal"), strSQL)

            ddProject.DataSource = dt
            ddProject.DataTextField = "project_name"
            ddProject.DataValueField = "Project_ID"
            ddProject.DataBind()

            ' The blank first item with value "" is the "no project filter" choice that
            ' fp_FillTEGrid checks for.
            Dim li As New ListItem("", "")
            ddProject.Items.Insert(0, li)

            If Session("DVPRJ") IsNot Nothing Then
                ddProject.SelectedIndex = -1
                ' When DVPRJ holds a project missing from the new list, FindByValue returns
                ' Nothing and the method stops in the Catch.
                ddProject.Items.FindByValue(Session("DVPRJ")).Selected = True
            Else
                Session("DVPRJ") = ddProject.SelectedValue
            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Builds a fixed two-row list in code, with no database read: 1 is Employee and 2 is Fixed
    ''' Rate.
    ''' </summary>
    Private Sub fp_FillRateTypeDD()

        Try

            Dim dt As New DataTable
            Dim dr As DataRow
            dt.Columns.Add("ID")
            dt.Columns.Add("Rate_Type")
            dr = dt.NewRow
            dr(0) = 1
            dr(1) = "Employee"
            dt.Rows.Add(dr)
            dr = dt.NewRow
            dr(0) = 2
            dr(1) = "Fixed Rate"
            dt.Rows.Add(dr)

            ddRateType.DataSource = dt
            ddRateType.DataTextField = "Rate_Type"
            ddRateType.DataValueField = "ID"
            ddRateType.DataBind()

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Fixed charge statuses built in code: 1 is Charge, 0 is No Charge and -1 is Hold.
    ''' </summary>
    Private Sub fp_FillChargeTypeDD()

        Try

            Dim dt As New DataTable
            Dim dr As DataRow
            dt.Columns.Add("ID")
            dt.Columns.Add("Charge_Type")
            dr = dt.NewRow
            dr(0) = 1
            dr(1) = "Charge"
            dt.Rows.Add(dr)
            dr = dt.NewRow
            dr(0) = 0
            dr(1) = "No Charge"
            dt.Rows.Add(dr)
            dr = dt.NewRow
            dr(0) = -1
            dr(1) = "Hold"
            dt.Rows.Add(dr)

            ddChargeStatus.DataSource = dt
            ddChargeStatus.DataTextField = "Charge_Type"
            ddChargeStatus.DataValueField = "ID"
            ddChargeStatus.DataBind()

        Catch ex As Exception
        End Try

    End Sub
    Private Sub fp_FillRolesDD()

        Try

            Dim strSQL As String
            Dim dt As New DataTable

            strSQL = "SELECT vl_values_id, description From value_lists_values WHERE vl_id=4 order by description;"

            dt = gf_GetDataTable2(Session("cnGlobal"), strSQL)

            ddRole.DataSource = dt
            ddRole.DataTextField = "description"
            ddRole.DataValueField = "vl_values_id"
            ddRole.DataBind()
            ' A blank first item lets the role be left unset.
            ddRole.Items.Insert(0, New ListItem("", ""))

        Catch ex As Exception
        End Try

    End Sub
    Private Sub fp_FillddExpenseTypeDD()

        Try
            Dim strSQL As String
            Dim dt As New DataTable
            ' The client id is concatenated without quotes, so Session("gs_ol_client") must hold a
            ' numeric value. The account_type comparison ignores case through upper().
            strSQL = "SELECT name,account_code_id AS ID From account_code " & _
                     " WHERE upper(account_type) = 'EXPENSE'" & _
                         " AND ol_client_id = " & Session("gs_ol_client") & " order by name ASC;;"

            dt = gf_GetDataTable2(Session("cnGlobal"), strSQL)

            ddExpenseType.DataSource = dt
            ddExpenseType.DataTextField = "name"
            ddExpenseType.DataValueField = "ID"
            ddExpenseType.DataBind()
            ddExpenseType.Items.Insert(0, New ListItem("", ""))
        Catch ex As Exception
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Sets the values the client side reads: the entry type from _istime, and the status label
    ''' derived from the slip status image URL.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            If _istime Then
                HiddenEntryType.Value = "TIME"
            Else
                HiddenEntryType.Value = "EXPENSE"
            End If

            imgSlipstatus.ImageUrl = imgSlipstatus.ImageUrl.Replace("media:///", "../AO_Images/")
            If String.IsNullOrEmpty(imgSlipstatus.ImageUrl) Then
                lblTEStatus.Text = "Incomplete"
            ElseIf imgSlipstatus.ImageUrl.ToUpper().Contains("SLIP_COMPLETE") Then
                lblTEStatus.Text = "complete"
            ElseIf imgSlipstatus.ImageUrl.ToUpper().Contains("SLIP_INCOMPLETE") Then
                lblTEStatus.Text = "Incomplete"
            ElseIf imgSlipstatus.ImageUrl.ToUpper().Contains("SLIP_DRAFT") Then
                lblTEStatus.Text = "Draft"
            ElseIf imgSlipstatus.ImageUrl.ToUpper().Contains("SLIP_BILLED") Then
                lblTEStatus.Text = "Billed"
            ElseIf imgSlipstatus.ImageUrl.ToUpper().Contains("SLIP_APPROVED") Then
                lblTEStatus.Text = "Approved"
            End If
            Label1.Focus()
            If _timeexpenseObj IsNot Nothing Then

                ' Shows the approval controls only for a saved slip whose project requires
                ' approval and whose completion image exists and is not the incomplete one.
                ' Nothing here hides the panel again.
                If Not (String.IsNullOrEmpty(_timeexpenseObj.completion_image)) AndAlso _timeexpenseObj.State <> BoState.New AndAlso _timeexpenseObj.clc_project_requires_approval = 1 AndAlso Not (_timeexpenseObj.completion_image.ToUpper().Contains("SLIP_INCOMPLETE")) Then
                    pnlApprovedcontrols.Visible = True
                    pnlApprovedcontrols.Enabled = True
                End If
                ' This Contains check is case-sensitive, unlike the upper-cased matches above, so
                ' only the lower-case slip_approved.png file name locks the text fields.
                If _timeexpenseObj.flag_approved = 1 AndAlso _timeexpenseObj.completion_image.Contains("slip_approved.png") Then
                    pnlTextFields.Attributes.Add("disabled", "disabled")
                Else
                    pnlTextFields.Attributes.Remove("disabled")
                End If


            End If
            If _timeexpenseObj IsNot Nothing AndAlso _timeexpenseObj.flag_approved = 1 Then
                lblApprovedBy.Visible = True

            Else
                lblApprovedBy.Visible = False

            End If


            If String.IsNullOrEmpty(txtDate.Text) Then
            Else
            End If

        Catch ex As Exception

        Finally
            ' The Finally block runs even when the checks above throw. For the Basic flavour it
            ' hides the task box, makes the start and end times editable, and locks the cost rate
            ' for Draft, Billed and Approved slips.
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC" Then
                txttask.Visible = False
                txtStartTime.ReadOnly = False
                txtEndTime.ReadOnly = False
                If "Draft Billed Approved".Contains(lblTEStatus.Text) Then
                    txtusercostrate.Enabled = False
                End If

            End If
        End Try
    End Sub
    ''' <summary>
    ''' Refills the project list before the grid so the grid query uses a project list built for the
    ''' newly chosen employee. It then resets the entry controls and reapplies the preferred
    ''' employee.
    ''' </summary>
    Private Sub ddEmployee_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddEmployee.SelectedIndexChanged
        Try
            fp_FillProjectDD()
            fp_FillTEGrid()
            fp_InitilizeControl()
            hdnBufferState.Value = "0"
            setUserName()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies the user-preference employee to the entry form only when the preference is non-empty
    ''' and that id is in ddlteemployee. In that case txtEmpName gets the display name and
    ''' HiddenEmpName gets the id. Otherwise the form is left as it was.
    ''' </summary>
    Private Sub setUserName()
        Try
            Dim userID As Guid = Guid.Empty
            If Not TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).time_expense_slip_emp = Guid.Empty Then

                userID = TimeAndExpense.gf_GetUserPrefSetting(Me, Nothing, False).time_expense_slip_emp
                ddlteemployee.SelectedIndex = -1
                If ddlteemployee.Items.FindByValue(userID.ToString) IsNot Nothing Then

                    ddlteemployee.Items.FindByValue(userID.ToString).Selected = True
                    txtEmpName.Text = ddlteemployee.SelectedItem.Text
                    HiddenEmpName.Value = ddlteemployee.SelectedValue
                    userID = Guid.Parse(HiddenEmpName.Value.Trim())
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same sequence as the employee change, minus the project refill. It has no Try block, so an
    ''' exception from these calls propagates out of the handler.
    ''' </summary>
    Private Sub ddProject_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddProject.SelectedIndexChanged
        fp_FillTEGrid()
        fp_InitilizeControl()
        hdnBufferState.Value = "0"
        setUserName()

    End Sub

    Private Sub cmdAddUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddUpdate.Click
        fp_CreateUpdate_TimeExpense(False)

    End Sub

End Class
