' Lets a signed-in user view and change the backup schedule stored in the ol_client row for the
' client id held in the session. On the first request the hour and frequency lists are bound and
' then set from the saved row, and on every request the Daily option decides which of the two
' schedule panels is visible. Saving reads the controls into an ol_client object and either
' inserts a new row with a fresh GUID or updates the row whose id the lookup returns. Both save
' controls share one routine, and the link also shows a confirmation message.
Imports System.Web
Imports System.Web.UI
Public Class SystemBackup
    Inherits System.Web.UI.Page

    Private Sub SystemBackup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current session id is treated as expired, and
        ' Response.End stops the page before any control is touched.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()

            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' This runs on every request, so after a postback the visible panel follows the radio
        ' button the user last chose.
        If optDaily.Checked Then
            pnlDaily.Style.Add("display", "block")
            pnlHourly.Style.Add("display", "none")
        Else
            pnlDaily.Style.Add("display", "none")
            pnlHourly.Style.Add("display", "block")
            pnlHourly.Style.Add("top", "216px")
        End If

        If Not Page.IsPostBack Then
            'First Time load here
            pnlHourly.Style.Add("display", "none") 'set default
            ' The lists are bound before fp_fillControls because that method picks SelectedValue
            ' from these items, so they must already exist.
            fp_fillBackUpHourDropdowns()
            fp_fillFrequencyDropdown()
            fp_fillControls()
        End If


    End Sub

    'Fill the controls from the saved settings

    Private Sub fp_fillControls()
        Dim ls_sql As String
        Dim dt As DataTable

        ' The client id is embedded in the SQL text, with each single quote doubled so that it
        ' stays inside the string literal.
        ls_sql = "Select * FROM ol_client WHERE ol_client_id = '" _
                & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), ls_sql)

        ' If no table or no row comes back, every control keeps its default and the form starts
        ' blank.
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                txtServerOS.Text = dt.Rows(0).Item("backup_server").ToString
                txtBackupPath.Text = dt.Rows(0).Item("backup_path").ToString

                ' A saved backup_type of "1" means daily, and any other value, including an empty
                ' one, loads the hourly fields.
                If dt.Rows(0).Item("backup_type").ToString = "1" Then
                    'Daily
                    optDaily.Checked = True
                    ddBackupHour.SelectedValue = dt.Rows(0).Item("backup_daily_hour").ToString
                    pnlDaily.Style.Add("display", "block")
                    pnlHourly.Style.Add("display", "none")
                Else
                    'Per hour
                    optHourly.Checked = True
                    pnlDaily.Style.Add("display", "none")
                    pnlHourly.Style.Add("display", "block")
                    pnlHourly.Style.Add("top", "216px")
                    ddBetweenA.SelectedValue = dt.Rows(0).Item("backup_hourly_start_hour").ToString
                    ddBetweenB.SelectedValue = dt.Rows(0).Item("backup_hourly_end_hour").ToString
                    ddFrequency.SelectedValue = dt.Rows(0).Item("backup_hourly_frequency").ToString

                    ' The weekdays value is the Chr(254)-joined list written by cmdSave_Click, and
                    ' each day is detected by a substring test, so the order of the days does not
                    ' matter.
                    Dim ls_Day As String = dt.Rows(0).Item("backup_hourly_weekdays").ToString
                    If ls_Day.Contains("Monday") Then
                        chkMonday.Checked = True
                    End If
                    If ls_Day.Contains("Tuesday") Then
                        chkTuesday.Checked = True
                    End If
                    If ls_Day.Contains("Wednesday") Then
                        chkWednesday.Checked = True
                    End If
                    If ls_Day.Contains("Thursday") Then
                        chkThursday.Checked = True
                    End If
                    If ls_Day.Contains("Friday") Then
                        chkFriday.Checked = True
                    End If
                    If ls_Day.Contains("Saturday") Then
                        chkSaturday.Checked = True
                    End If
                    If ls_Day.Contains("Sunday") Then
                        chkSunday.Checked = True
                    End If

                End If

            End If
        End If
    End Sub

    Private Sub fp_fillBackUpHourDropdowns()
        Dim dt = New DataTable()


        ' One table of hours 0 to 23 is bound to all three hour lists, so the text and value of
        ' each item are the same number.
        dt.Columns.Add("Hour")
        dt.Rows.Add(0)
        dt.Rows.Add(1)
        dt.Rows.Add(2)
        dt.Rows.Add(3)
        dt.Rows.Add(4)
        dt.Rows.Add(5)
        dt.Rows.Add(6)
        dt.Rows.Add(7)
        dt.Rows.Add(8)
        dt.Rows.Add(9)
        dt.Rows.Add(10)
        dt.Rows.Add(11)
        dt.Rows.Add(12)
        dt.Rows.Add(13)
        dt.Rows.Add(14)
        dt.Rows.Add(15)
        dt.Rows.Add(16)
        dt.Rows.Add(17)
        dt.Rows.Add(18)
        dt.Rows.Add(19)
        dt.Rows.Add(20)
        dt.Rows.Add(21)
        dt.Rows.Add(22)
        dt.Rows.Add(23)

        ddBackupHour.DataSource = dt
        ddBackupHour.DataValueField = "Hour"
        ddBackupHour.DataTextField = "Hour"
        ddBackupHour.DataBind()

        ddBetweenA.DataSource = dt
        ddBetweenA.DataValueField = "Hour"
        ddBetweenA.DataTextField = "Hour"
        ddBetweenA.DataBind()

        ddBetweenB.DataSource = dt
        ddBetweenB.DataValueField = "Hour"
        ddBetweenB.DataTextField = "Hour"
        ddBetweenB.DataBind()

    End Sub

    Private Sub fp_fillFrequencyDropdown()
        Dim dt = New DataTable()
        ' Frequency choices run from 1 to 24, and the saved backup_hourly_frequency must be one of
        ' these for fp_fillControls to select it.
        dt.Columns.Add("Frequency")
        dt.Rows.Add(1)
        dt.Rows.Add(2)
        dt.Rows.Add(3)
        dt.Rows.Add(4)
        dt.Rows.Add(5)
        dt.Rows.Add(6)
        dt.Rows.Add(7)
        dt.Rows.Add(8)
        dt.Rows.Add(9)
        dt.Rows.Add(10)
        dt.Rows.Add(11)
        dt.Rows.Add(12)
        dt.Rows.Add(13)
        dt.Rows.Add(14)
        dt.Rows.Add(15)
        dt.Rows.Add(16)
        dt.Rows.Add(17)
        dt.Rows.Add(18)
        dt.Rows.Add(19)
        dt.Rows.Add(20)
        dt.Rows.Add(21)
        dt.Rows.Add(22)
        dt.Rows.Add(23)
        dt.Rows.Add(24)

        ddFrequency.DataSource = dt
        ddFrequency.DataValueField = "Frequency"
        ddFrequency.DataTextField = "Frequency"
        ddFrequency.DataBind()

    End Sub


    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click


        ' A daily save fills only the daily hour, while an hourly save fills the start hour, end
        ' hour, frequency and weekdays.
        Dim ao_Client As New ol_client

        ao_Client.backup_server = txtServerOS.Text
        ao_Client.backup_path = txtBackupPath.Text

        If optDaily.Checked Then
            'Daily
            ao_Client.backup_type = 1
            ao_Client.backup_daily_hour = CInt(ddBackupHour.SelectedValue)
        Else
            'Hourly 
            Dim ls_Weekdays As String = ""
            If chkMonday.Checked Then
                ' Plain assignment works here because ls_Weekdays is still empty at this point,
                ' and each later day appends itself plus a Chr(254) separator.
                ls_Weekdays = "Monday" & Chr(254)
            End If
            If chkTuesday.Checked Then
                ls_Weekdays &= "Tuesday" & Chr(254)
            End If
            If chkWednesday.Checked Then
                ls_Weekdays &= "Wednesday" & Chr(254)
            End If
            If chkThursday.Checked Then
                ls_Weekdays &= "Thursday" & Chr(254)
            End If
            If chkFriday.Checked Then
                ls_Weekdays &= "Friday" & Chr(254)
            End If
            If chkSaturday.Checked Then
                ls_Weekdays &= "Saturday" & Chr(254)
            End If
            If chkSunday.Checked Then
                ls_Weekdays &= "Sunday" & Chr(254)
            End If
            ' This drops the trailing separator, so Monday and Friday become "Monday" & Chr(254) &
            ' "Friday", and no days checked stays an empty string.
            If ls_Weekdays.Length > 0 Then
                ls_Weekdays = ls_Weekdays.Substring(0, ls_Weekdays.Length - 1)
            End If

            ao_Client.backup_type = 2
            ao_Client.backup_hourly_start_hour = CInt(ddBetweenA.SelectedValue)
            ao_Client.backup_hourly_end_hour = CInt(ddBetweenB.SelectedValue)
            ao_Client.backup_hourly_frequency = CInt(ddFrequency.SelectedValue)
            ao_Client.backup_hourly_weekdays = ls_Weekdays

        End If


        ' An empty result means the client has no settings row yet, so a new one is inserted with
        ' the session client id and a new GUID as its key.
        Dim ls_client As String = gf_ExecuteQueryScalar("SELECT id FROM ol_client WHERE ol_client_id = '" _
                               & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';", CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))

        If ls_client = "" Then
            ao_Client.ol_client_id = CInt(Session("gs_ol_client"))
            ao_Client.id = System.Guid.NewGuid
            ao_Client.Insert_ol_Client()
        Else
            'Update existing
            ao_Client.Update_ol_Client(System.Guid.Parse(ls_client))
        End If


    End Sub


    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSave.Click
        ' The click handler never reads its arguments, so Nothing is passed for both before the
        ' success alert script is registered.
        cmdSave_Click(Nothing, Nothing)
        System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

    End Sub


End Class
