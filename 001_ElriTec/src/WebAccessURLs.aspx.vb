Imports System.Web
Imports System.Web.UI
Imports BQTimeLock2014Net.TimeLockRegLic

Public Class WebAccessURLs
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A stale or foreign session gets the expiry message. Response.End stops all later
        ' processing, including the postback handlers.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields expose the edition and mode to client script.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not Page.IsPostBack Then
            fp_fillddDefaultWebsite()
            fp_fillControls()
        ElseIf Request.Form(postEventSourceID).Equals("fp_addNewUrl") Then
            fp_addNewUrl(Request.Form(postEventArgumentID))
        End If
        ' The page view is logged only on the first load, not on postbacks.
        If Not IsPostBack Then gf_SaveUserPageView(Me, Security.SecModules.Preferances, "URLs:WebAccessURLs", "")
    End Sub


    Private Sub fp_addNewUrl(ByVal pVal)
        Dim value_lists_valuesClass As New value_lists_values
        Dim preferences_webClass As New preferences_web
        ' The same new id keys the value row and becomes the client's default, so a newly added
        ' name is selected after the refill.
        Dim lNewID As Guid = Guid.NewGuid
        Dim tQuery As String
        'add a value into value_lists_value table then fill web SITE drop down and go to the new value selected


        value_lists_valuesClass.name = pVal
        value_lists_valuesClass.vl_id = 22
        value_lists_valuesClass.ol_client_id = CInt(Session("gs_ol_client"))
        value_lists_valuesClass.vl_values_id = lNewID
        value_lists_valuesClass.Insert_value_lists_values()
        'update preferences_web TABLE for the new default default_preferences_web_map_id
        tQuery = "SELECT preferences_web_id FROM preferences_web WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        tQuery = gf_ExecuteQueryScalar(tQuery, HttpContext.Current.Session("cnGlobal")) 'open the connection and apply the query
        'tQuery already has the preferences_web_id
        preferences_webClass.default_preferences_web_map_id = lNewID ' sets the new map value to the value_list_value table id
        ' Each client has at most one preferences_web row. It is updated when found and created
        ' only when the scalar query returns nothing.
        If tQuery = "" Then
            'make an insert
            tQuery = System.Guid.NewGuid.ToString
            preferences_webClass.preferences_web_id = System.Guid.Parse(tQuery)
            preferences_webClass.ol_client_id = CInt(Session("gs_ol_client"))
            preferences_webClass.Insert_preferences_web()
        Else
            preferences_webClass.Update_preferences_web(System.Guid.Parse(tQuery))
        End If
        ' The drop-down must be refilled first, because fp_fillControls reads its selected value.
        fp_fillddDefaultWebsite()
        fp_fillControls()
    End Sub

    Private Sub fp_fillddDefaultWebsite()
        Dim tSQLQuery As String
        Dim tSQLQueryResults As DataTable
        tSQLQuery = "SELECT vl_values_id, name FROM value_lists_values WHERE ol_client_id = '" & Session("gs_ol_client") & "' AND vl_id = 22;"
        Dim tConnection As System.Data.SqlClient.SqlConnection = HttpContext.Current.Session("cnGlobal")
        tSQLQueryResults = gf_GetDataTable2(tConnection, tSQLQuery) 'open the connection and apply the query
        'fill in the values already stored on value_lists_values for the name
        ddDefaultWebSite.DataSource = tSQLQueryResults
        ddDefaultWebSite.DataValueField = "vl_values_id"
        ddDefaultWebSite.DataTextField = "name"
        ddDefaultWebSite.DataBind()

        Dim ex As Exception
        'select in the drop down the default_preferences_web_map_id from preferences_web
        tSQLQuery = "SELECT preferences_web.default_preferences_web_map_id " 'must come as a GUID
        tSQLQuery += "FROM value_lists_values INNER JOIN preferences_web " 'must come as a GUID
        tSQLQuery += "ON vl_values_id=default_preferences_web_map_id WHERE value_lists_values.ol_client_id = '" & Session("gs_ol_client") & "' AND value_lists_values.vl_id = 22;"
        tSQLQuery = gf_ExecuteQueryScalar(tSQLQuery, HttpContext.Current.Session("cnGlobal")) 'open the connection and apply the query
        ' If the stored default is empty or not in the list, the assignment throws and the first
        ' item stays selected. fp_fillControls then loads that item.
        Try
            ddDefaultWebSite.SelectedValue = tSQLQuery 'set the selected value
        Catch ex
            'do nothing keep on loading and fill the TEXT information
        End Try
    End Sub
    Private Sub fp_fillControls()
        Dim tSQLQuery As String
        Dim templatesTable As DataTable
        ' With no entries in the list, the fields are cleared rather than read.
        If ddDefaultWebSite.SelectedValue Is Nothing OrElse ddDefaultWebSite.SelectedValue = "" Then
            txtName.Text = ""
            txtMapURL.Text = ""
            txtDirectionsURL.Text = ""

        Else
            'Get the values already stored
            tSQLQuery = "SELECT name, code, description FROM value_lists_values WHERE value_lists_values.vl_values_id = '" & System.Guid.Parse(ddDefaultWebSite.SelectedValue).ToString & "';"
            Dim tConnection As System.Data.SqlClient.SqlConnection = HttpContext.Current.Session("cnGlobal")
            templatesTable = gf_GetDataTable2(tConnection, tSQLQuery) 'open the connection and apply the query

            ' This assumes the selected id still has a row. An empty table would fail here.
            txtName.Text = templatesTable.Rows(0)("name").ToString
            ' Stored angle brackets are shown as braces. cmdSave_Click writes the box text
            ' unchanged, so saving stores the braces.
            txtMapURL.Text = templatesTable.Rows(0)("code").ToString.Replace("<", "{").Replace(">", "}")
            txtDirectionsURL.Text = templatesTable.Rows(0)("description").ToString.Replace("<", "{").Replace(">", "}")

        End If
        'show help text in flash web page
        'capture the correct value for the product mode
        If HttpContext.Current.Session("Mode") = "HOST" Then
            txtFlashHelpURL.Text = "http://www.onlinehelp.example/help/"
        Else
            ' Example: a ProductMode of "Pro" gives .../pro2014/help/index.htm.
            txtFlashHelpURL.Text = "http://www.vendor.example/" & Session("ProductMode").ToString.ToLower & "2014/help/index.htm"
        End If
        ' The URL is fixed into the script when the page renders. Editing the box in the browser
        ' does not change what opens.
        imgGo.Attributes.Add("onclick", "javascript:window.open('" & txtFlashHelpURL.Text & "');")
    End Sub

    ''' <summary>
    ''' Saving always makes the shown entry the client's default as well as updating its text.
    ''' </summary>
    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        'save the changes to the database

        If ddDefaultWebSite.SelectedValue Is Nothing Then
        ElseIf ddDefaultWebSite.SelectedValue = "" Then
            Exit Sub
        Else
            'check if a record for the vl_values_id exists on value_lists_values or insert it

            'update or create a value list and SET it as default
            'update or create a preference_web

            Dim value_lists_valuesClass As New value_lists_values
            Dim preferences_webClass As New preferences_web
            Dim tQuery As String
            Dim tPrefQuery As String
            'first verify whether a value exist for value_lists_values vl_values_id

            value_lists_valuesClass.name = txtName.Text
            value_lists_valuesClass.code = txtMapURL.Text
            value_lists_valuesClass.description = txtDirectionsURL.Text
            tQuery = "SELECT vl_values_id FROM value_lists_values WHERE ol_client_id = '" & Session("gs_ol_client") & "' AND vl_values_id = '" & System.Guid.Parse(ddDefaultWebSite.SelectedValue).ToString & "';"
            tQuery = gf_ExecuteQueryScalar(tQuery, HttpContext.Current.Session("cnGlobal")) 'open the connection and apply the query
            ' An empty result means the selected id is not stored for this client. A fresh id is
            ' inserted instead, and that new id becomes the default below.
            If tQuery = "" Then
                'make an insert
                tQuery = System.Guid.NewGuid.ToString
                value_lists_valuesClass.vl_id = 22 'vl_id 22 = webadress for vl_system_value_type_id=2 users
                value_lists_valuesClass.ol_client_id = CInt(Session("gs_ol_client"))
                value_lists_valuesClass.vl_values_id = System.Guid.Parse(tQuery)
                value_lists_valuesClass.Insert_value_lists_values()
            Else
                value_lists_valuesClass.Update_value_lists_values(System.Guid.Parse(tQuery))
            End If

            'update preferences_web TABLE for the new default default_preferences_web_map_id
            tPrefQuery = "SELECT preferences_web_id FROM preferences_web WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
            tPrefQuery = gf_ExecuteQueryScalar(tPrefQuery, HttpContext.Current.Session("cnGlobal")) 'open the connection and apply the query
            'tPrefQuery already has the preferences_web_id
            preferences_webClass.default_preferences_web_map_id = System.Guid.Parse(tQuery) ' sets the new map value to the value_list_value table id
            If tPrefQuery = "" Then
                'make an insert
                tPrefQuery = System.Guid.NewGuid.ToString
                preferences_webClass.preferences_web_id = System.Guid.Parse(tPrefQuery)
                preferences_webClass.ol_client_id = CInt(Session("gs_ol_client"))
                preferences_webClass.Insert_preferences_web()
            Else
                preferences_webClass.Update_preferences_web(System.Guid.Parse(tPrefQuery))
            End If
        End If
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' cmdSave_Click does not read its arguments, so Nothing is passed for both.
        cmdSave_Click(Nothing, Nothing)
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDelete.Click

        If ddDefaultWebSite.SelectedValue Is Nothing Then
        ElseIf ddDefaultWebSite.SelectedValue = "" Then
            Exit Sub
        Else
            Dim value_lists_valuesClass As New value_lists_values 'used as the container to delete the value
            ' preferences_web is not changed here, so its default can still hold the deleted id.
            ' The refill then falls back to the first item.
            value_lists_valuesClass.Delete_value_lists_values(System.Guid.Parse(ddDefaultWebSite.SelectedValue))
            fp_fillddDefaultWebsite()
            fp_fillControls()
        End If
    End Sub

    Private Sub ddDefaultWebSite_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddDefaultWebSite.SelectedIndexChanged
        fp_fillControls()
    End Sub
End Class
