Imports System.Data.Sqlclient
Partial Class calenderslip
    Inherits System.Web.UI.Page
    Dim ls_sql As String = ""
    ''' <summary>
    ''' Failure flag for the current request: only the catch block in fp_CreateSlip sets it, and
    ''' fp_saverecord reads it to choose between an error alert and closing the window.
    ''' </summary>
    Private mb_SlipFailed As Boolean = False

#Region "Form Events"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ls_EventID As String
        Dim lsSQL As String

        ' If the stored session ID differs from the current one, the timeout message is written
        ' and Response.End stops the request, so none of the page setup below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            ' window.opener which is the Calender Page to the caller "Refresh Page"
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            ' The arguments parameter is a comma list: item 0 is the project id used for the
            ' member query and Hidden_Project_id, and item 1 is the event id. An optional item 2
            ' of True turns on team member selection, so "P,42,True" shows the list and stores 42.
            Dim argument As String = Request.Params.Get("arguments")
            Dim myArray As Array
            myArray = argument.Split(Char.Parse(","))
            ls_EventID = myArray(0)
            ' The event id is kept in ViewState so fp_CreateSlip can read it on the later postback
            ' from the OK button or link.
            Me.ViewState("event_id") = myArray(1)

            If myArray.Length = 3 Then
                If myArray(2) = True Then


                    Me.Label3.Text = "Please select a Team Member, Project Phase, and Code to be used on the Time Sheet"
                    ' Making the dropdown visible also acts as the marker that fp_CreateSlip
                    ' checks, by this same display style, to create a slip only for the chosen
                    ' member instead of for every event attendee.
                    lblTM.Style.Add("display", "block")
                    ddTeamMembers.Style.Add("display", "block")


                    lsSQL = "SELECT contact.contact_name, project_member.user_id "
                    lsSQL &= "FROM project_member, [user_table] u, contact "
                    ' Doubling single quotes keeps an apostrophe in the id inside the SQL string
                    ' literal.
                    lsSQL &= "WHERE project_member.project_id = '" & ls_EventID.Replace("'", "''") & "' "
                    lsSQL &= "AND u.user_id = project_member.user_id "
                    lsSQL &= "AND contact.contact_id = u.contact_id "
                    lsSQL &= "ORDER BY contact.contact_name ASC"

                    ' The dropdown lists the project's members by contact name, and its values are
                    ' user ids that fp_CreateSlip looks up in user_table.
                    ddTeamMembers.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), lsSQL)
                    ddTeamMembers.DataValueField = "user_id"
                    ddTeamMembers.DataTextField = "contact_name"
                    ddTeamMembers.DataBind()

                End If
            End If

            ' pass event id for click of "create time slip" link
            Hidden_Project_id.Value = ls_EventID



        End If
    End Sub
    Private Sub calenderslip_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
    End Sub
    Private Sub fp_Close()
        ' The script block is emitted with the response, so the browser closes the popup window
        ' once that response loads.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(calenderslip), "Alert Message", "<script language=Javascript> window.close(); </script>")
    End Sub
#End Region
#Region "Button Events"

    ''' <summary>
    ''' The OK link and OK image button share one save path.
    ''' </summary>
    Protected Sub LnkOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkOk.Click
        fp_saverecord()
    End Sub

    Protected Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdOk.Click
        fp_saverecord()
    End Sub

    Protected Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click
        fp_Close()
    End Sub

    Protected Sub lnkClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkClose.Click
        fp_Close()
    End Sub
#End Region
#Region "Proc Procedures"

    ''' <summary>
    ''' Any exception inside fp_CreateSlip ends up here as mb_SlipFailed, giving an alert and
    ''' leaving the window open. If there is no exception, the window closes, even if zero slips
    ''' were created.
    ''' </summary>
    Private Sub fp_saverecord()
        fp_CreateSlip()
        If mb_SlipFailed Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(calenderslip), "Slip Error", "<script language=Javascript> alert('The time slips could not be created.'); </script>")
        Else
            fp_Close()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds and saves one Time_Expense slip per selected user from a single event row.
    ''' PropertyToSaveList records each property that was given a value, and it is handed to the
    ''' save as ParamList. A missing value does not stop the save; it only marks the slip
    ''' incomplete.
    ''' </summary>
    Public Sub fp_CreateSlip()
        Dim lds_ds1 As DataTable
        Dim lds_ds2 As DataTable
        Dim ls_sql As String
        Dim tempDataRowValue As String
        Dim IncompleteSlip As Boolean
        Dim elementToSave As Time_Expense
        Dim PropertyToSaveList As ArrayList
        Dim rowUsers As Object
        Dim ll_EventID As Long

        Try
            ' If the event id in ViewState is not a whole number, the method returns without
            ' setting mb_SlipFailed, so the caller closes the window as if the save had worked.
            If Not Long.TryParse(CStr(Me.ViewState("event_id")), ll_EventID) Then
                Exit Sub
            End If

            ' With the dropdown shown, the users are just the selected member. Otherwise they are
            ' every attendee of the event whose user_id is not null.
            If ddTeamMembers.Style.Item("display").ToLower = "block" Then
                lds_ds2 = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), "select user_id, clc_user_name from user_table where user_id='" & ddTeamMembers.SelectedValue.Replace("'", "''") & "';")
            Else
                lds_ds2 = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), "SELECT event_attendee.user_id, user_table.clc_user_name FROM event_attendee INNER JOIN user_table ON event_attendee.user_id = user_table.user_id WHERE (event_attendee.user_id IS NOT NULL) AND event_id = " & ll_EventID.ToString & ";")
            End If


            ' Get time values.
            lds_ds1 = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), "select * from event where event_id=" & ll_EventID.ToString & "")

            ' Each row becomes one slip. With no rows, nothing is saved. The lookups use
            ' lds_ds1(0), so an event id with no event row throws, and the outer catch records the
            ' failure.
            For Each rowUsers In lds_ds2.Rows
                elementToSave = New Time_Expense
                PropertyToSaveList = New ArrayList
                ' IncompleteSlip is reset for each user. Any missing date, project, job code,
                ' phase, hours, cost rate or project info sets it, and it later chooses the
                ' completion image.
                IncompleteSlip = False

                elementToSave.time_expense_id = Guid.NewGuid
                PropertyToSaveList.Add("time_expense_id")

                ' 1 - is default clientid - always...
                elementToSave.ol_client_id = 1
                PropertyToSaveList.Add("ol_client_id")

                ' Appending "" turns a DBNull date into an empty string, so a null and an empty
                ' value are both treated as missing.
                If (lds_ds1(0)("event_date") & "") <> "" Then
                    elementToSave.slip_date = CDate(lds_ds1(0)("event_date")).Date
                    PropertyToSaveList.Add("slip_date")
                Else
                    IncompleteSlip = True
                End If

                If Not IsDBNull(lds_ds1(0)("project_id")) Then
                    elementToSave.project_id = CType(lds_ds1(0)("project_id"), Guid)
                    PropertyToSaveList.Add("project_id")
                Else
                    IncompleteSlip = True
                End If

                ' An empty job code text marks the slip incomplete. Text with an empty hidden
                ' value leaves job_code_id unsaved but does not mark it incomplete.
                If txt_jobcode.Text <> "" Then
                    If Hidden_jobcode.Value <> "" Then

                        ' When the hidden value contains "|.", only the part before the first "|"
                        ' is parsed, so "A|.B" parses "A". A value that is not a GUID throws, and
                        ' the outer catch turns that into a failed save.
                        elementToSave.job_code_id = Guid.Parse(CStr(IIf(Hidden_jobcode.Value.Contains("|."), Hidden_jobcode.Value.Split("|"c)(0), Hidden_jobcode.Value)))
                        PropertyToSaveList.Add("job_code_id")
                    End If
                Else
                    IncompleteSlip = True
                End If



                If txt_projectphase.Text <> "" Then
                    If Hidden_projectphase.Value <> "" Then
                        ' Phase ids follow the same "|." rule and the same incomplete rule as the
                        ' job code above.
                        elementToSave.phase_id = Guid.Parse(CStr(IIf(Hidden_projectphase.Value.Contains("|."), Hidden_projectphase.Value.Split("|"c)(0), Hidden_projectphase.Value)))
                        PropertyToSaveList.Add("phase_id")
                    End If
                Else
                    IncompleteSlip = True
                End If

                elementToSave.user_id = CType(rowUsers("user_id"), Guid)
                PropertyToSaveList.Add("user_id")

                '1 = product level access only  (2 = Project Level Access)
                elementToSave.slip_type_id = 1
                PropertyToSaveList.Add("slip_type_id")

                ' An empty or zero duration leaves hours unset and marks the slip incomplete.
                If lds_ds1(0)("duration") & "" <> "" AndAlso lds_ds1(0)("duration") <> 0 Then
                    elementToSave.hours = CDbl(lds_ds1(0)("duration"))
                    PropertyToSaveList.Add("hours")
                Else
                    IncompleteSlip = True
                End If


                ' Calendar process - save time fields from DTO fields.
                Try
                    ' Each time is rebuilt as the event's date joined to the text of the stored
                    ' time. If a conversion fails, the inner catch skips the remaining time fields
                    ' without marking the slip incomplete.
                    elementToSave.start_time = CDate(CStr(CDate(lds_ds1(0)("event_date")).Date) & " " & CStr((CDate(lds_ds1(0)("start_time")))))
                    PropertyToSaveList.Add("start_time")
                    elementToSave.end_time = CDate(CStr(CDate(lds_ds1(0)("event_date")).Date) & " " & CStr((CDate(lds_ds1(0)("end_time")))))
                    PropertyToSaveList.Add("end_time")
                Catch ex As Exception

                End Try

                ' 1=Billable (2=Non - Billable)
                elementToSave.rate_type_id = 1
                PropertyToSaveList.Add("rate_type_id")

                '1 = "wait for approval", the status every entry starts in
                elementToSave.charge_status_id = 1
                PropertyToSaveList.Add("charge_status_id")

                elementToSave.description = CStr(lds_ds1(0)("description") & "")
                PropertyToSaveList.Add("description")

                ' 0 - no flag
                elementToSave.flag_reimbursable = 0
                PropertyToSaveList.Add("flag_reimbursable")

                ' Today holds the date with no time part.
                elementToSave.create_date = Today
                PropertyToSaveList.Add("create_date")

                elementToSave.modify_date = Today
                PropertyToSaveList.Add("modify_date")

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'Calculate the cost from selected user.
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                ' Get cost rate from current create userid.
                ls_sql = "SELECT Cost_rate FROM User_Hr WHERE User_ID='" & rowUsers("user_id").ToString + "'"
                ' A missing cost rate comes back empty, so the slip keeps a cost rate of 0 and is
                ' marked incomplete.
                tempDataRowValue = gf_ExecuteQueryScalar(ls_sql, CType(Session("cnGlobal"), SqlClient.SqlConnection))
                PropertyToSaveList.Add("cost_rate")
                If tempDataRowValue <> "" Then
                    elementToSave.cost_rate = CDbl(tempDataRowValue)
                    PropertyToSaveList.Add("cost_rate")
                Else
                    IncompleteSlip = True
                    elementToSave.cost_rate = 0
                    PropertyToSaveList.Add("cost_rate")
                End If

                ' Copy total to clc_total
                elementToSave.clc_total = elementToSave.total
                PropertyToSaveList.Add("clc_total")

                ' Copy hours to clc_time_hours
                elementToSave.clc_time_hours = elementToSave.hours
                PropertyToSaveList.Add("clc_time_hours")

                ' Copy total to clc_time_total
                elementToSave.clc_time_total = elementToSave.total
                PropertyToSaveList.Add("clc_time_total")

                ' Text for project phase name
                elementToSave.clc_display_phasename = txt_projectphase.Text
                PropertyToSaveList.Add("clc_display_phasename")

                ' Text for  jobcode name
                elementToSave.clc_display_jobcodename = txt_jobcode.Text
                PropertyToSaveList.Add("clc_display_jobcodename")

                ' Text for user name
                elementToSave.clc_display_user_name = rowUsers("clc_user_name")
                PropertyToSaveList.Add("clc_display_user_name")

                ' Job code rates and project details need a project id, so slips without one skip
                ' them. A False result from gf_setProjectInfo marks the slip incomplete.
                If IsDBNull(lds_ds1(0)("project_id")) = False Then
                    Call Time1.gf_SetJobCodeRate(elementToSave, PropertyToSaveList, True, False, False)
                    If TimeAndExpense.gf_setProjectInfo(lds_ds1(0)("project_id").ToString, elementToSave, PropertyToSaveList) = False Then
                        IncompleteSlip = True
                    End If
                End If

                ' The tax fields are added to the save list only when ApplyTax reports that tax
                ' was applied.
                If TEDetail.ApplyTax(elementToSave) Then
                    PropertyToSaveList.Add("tax_method")
                    PropertyToSaveList.Add("tax1")
                    PropertyToSaveList.Add("tax2")
                    PropertyToSaveList.Add("flag_tax1")
                    PropertyToSaveList.Add("flag_tax2")
                End If

                ' Totals are worked out after the rate, project and tax steps so that they include
                ' them.
                TEDetail.SetTotals(elementToSave)
                PropertyToSaveList.Add("total")
                PropertyToSaveList.Add("total_with_tax")
                ' The earlier copies into clc_total and clc_time_total were taken before SetTotals
                ' recomputed total, so they are refreshed here.
                elementToSave.clc_total = elementToSave.total
                elementToSave.clc_time_total = elementToSave.total

                'Process the completion image.
                'Default the Image_path to the AO_IMAGES.
                Session("IMAGE_PATH") = "../AO_Images/"

                ' Set value after the calculation.
                If IncompleteSlip Then
                    ' The image path comes from the session value set just above, which overwrites
                    ' any IMAGE_PATH already in the session.
                    elementToSave.completion_image = CType(Session("IMAGE_PATH") & "slip_incomplete.png", String)
                    PropertyToSaveList.Add("completion_image")
                Else
                    elementToSave.completion_image = CType(Session("IMAGE_PATH") & "slip_complete.png", String)
                    PropertyToSaveList.Add("completion_image")
                End If

                ' ParamList tells CreateUpdateTimeExpense which of the properties set above to
                ' write.
                elementToSave.ParamList = PropertyToSaveList
                'Create new time.
                elementToSave.CreateUpdateTimeExpense(False, False)
            Next

        Catch ex As Exception
            ' An exception ends the loop, so users after the failing row get no slip, and slips
            ' saved earlier in the loop are not undone here.
            Trace.Write(ex.ToString)
            mb_SlipFailed = True
        End Try

    End Sub

    Protected Sub txt_projectphase_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_projectphase.TextChanged

    End Sub


End Class
