Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Text

Public Class ContactFormats
    Inherits Page

    ''' <summary>
    ''' The session check runs before anything else, so an expired or mismatched session gets the
    ''' timeout message and the response ends before any other work happens.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields and the script array are registered on every request, including
        ' postbacks, so client script can always read them.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        fp_FillArray()

        ' Filling the controls only on first load keeps whatever the user has typed across
        ' postbacks.
        If Not IsPostBack Then
            fp_fillControls()
        End If


        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Formats:ContactFormats", "")
        End If

    End Sub

    Protected Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        ' The object is filled with just the display format. If no preference row exists yet, it
        ' is inserted with a fresh GUID and the session's client id. Otherwise the existing row is
        ' updated.
        Dim lo_preferences_locale As New preferences_locale
        Dim ls_preferences_locale_id As String

        lo_preferences_locale.contact_name_display_format = txtContactNameFormat.Text

        ls_preferences_locale_id = pref_User_functions.gf_GetPreferenceLocaleValue("preferences_locale_id")
        If ls_preferences_locale_id = "" Then
            lo_preferences_locale.ol_client_id = CInt(Session("gs_ol_client"))
            lo_preferences_locale.preferences_locale_id = Guid.NewGuid

            lo_preferences_locale.Insert_preferences_locale()
        Else
            ' Guid.Parse throws if the stored id is not a valid GUID.
            lo_preferences_locale.Update_preferences_locale(Guid.Parse(ls_preferences_locale_id))
        End If

        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

    End Sub

    Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        ' cmdSave_Click never reads its arguments, so passing Nothing is enough to reuse it.
        cmdSave_Click(Nothing, Nothing)
    End Sub

    Private Sub btnDeleteContactFormat_Click(sender As Object, e As ImageClickEventArgs) Handles btnDeleteContactFormat.Click
        Dim lo_preferences_locale As New preferences_locale
        Dim ls_preferences_locale_id As String

        ' The format is cleared only when a preference row already exists. No row is inserted
        ' here, and the text boxes are emptied either way.
        lo_preferences_locale.contact_name_display_format = ""

        ls_preferences_locale_id = pref_User_functions.gf_GetPreferenceLocaleValue("preferences_locale_id")
        If ls_preferences_locale_id <> "" Then
            lo_preferences_locale.Update_preferences_locale(Guid.Parse(ls_preferences_locale_id))
        End If
        txtContactNameFormat.Text = ""
        txtSample.Text = ""

    End Sub

    Private Sub fp_fillControls()
        Dim ls_contact_name_display_format As String = ""
        ls_contact_name_display_format = pref_User_functions.gf_GetPreferenceLocaleValue("contact_name_display_format")
        If ls_contact_name_display_format <> "" Then
            ' Angle brackets in the stored value are shown as braces, the token form that
            ' btnUpdate_Click replaces, so "<firstname>" appears as "{firstname}".
            txtContactNameFormat.Text = ls_contact_name_display_format.Replace("<", "{").Replace(">", "}")
        End If

    End Sub

    Private Sub fp_FillArray()
        Dim ldt_Data As DataTable
        Dim lsb_ClientScript As StringBuilder

        ' The current user's name row is queried only on first load and cached in
        ' Session("ldt_User"). Later postbacks rebuild the script from that cached table. Single
        ' quotes in the session values are doubled so they fit inside the SQL string literals.
        If Not IsPostBack Then
            Dim ls_sql As String

            ls_sql = "SELECT first_name, middle_initial, last_name FROM contact INNER JOIN [user_table]"
            ls_sql = ls_sql & " ON [user_table].contact_id = contact.contact_id "
            ls_sql += " WHERE [user_table].[user_id] = '" & Convert.ToString(Session("gs_user_id")).Replace("'", "''") & "' AND contact.ol_client_id = '" & Convert.ToString(Session("gs_ol_client")).Replace("'", "''") & "';"

            Session("ldt_User") = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_sql)
        End If

        ldt_Data = Session("ldt_User")

        lsb_ClientScript = New StringBuilder
        lsb_ClientScript.Append("<script type='text/javascript'> " & vbCrLf)
        ' Index 0 of st is never set. Slots 1 to 5 hold first initial, first name, middle initial,
        ' last name and last initial. For first name "Ann", st[1] is 'A' and st[2] is 'Ann'.
        lsb_ClientScript.Append("var st=new Array();" & vbCrLf)

        If Not ldt_Data Is Nothing AndAlso ldt_Data.Rows.Count > 0 Then

            lsb_ClientScript.AppendFormat("st[1] = '{0}';" & vbCrLf, HttpUtility.JavaScriptStringEncode(If(ldt_Data.Rows(0)("first_name").ToString.Length > 0, ldt_Data.Rows(0)("first_name").ToString.Substring(0, 1), "")))
            lsb_ClientScript.AppendFormat("st[2] = '{0}';" & vbCrLf, HttpUtility.JavaScriptStringEncode(ldt_Data.Rows(0)("first_name").ToString))

            lsb_ClientScript.AppendFormat("st[3] = '{0}';" & vbCrLf, HttpUtility.JavaScriptStringEncode(ldt_Data.Rows(0)("middle_initial").ToString))
            lsb_ClientScript.AppendFormat("st[4] = '{0}';" & vbCrLf, HttpUtility.JavaScriptStringEncode(ldt_Data.Rows(0)("last_name").ToString))

            ' st[5] is written only when the trimmed last name is non-empty, so it stays undefined
            ' in the script for a blank last name.
            If ldt_Data.Rows(0)("last_name").ToString.Trim <> "" Then
                lsb_ClientScript.AppendFormat("st[5] = '{0}';" & vbCrLf, HttpUtility.JavaScriptStringEncode(ldt_Data.Rows(0)("last_name").ToString.Substring(0, 1)))
            End If

        Else
            ' With no matching user row, all five slots are set to empty strings.
            lsb_ClientScript.AppendFormat("st[1] = '{0}';" & vbCrLf, "")
            lsb_ClientScript.AppendFormat("st[2] = '{0}';" & vbCrLf, "")

            lsb_ClientScript.AppendFormat("st[3] = '{0}';" & vbCrLf, "")
            lsb_ClientScript.AppendFormat("st[4] = '{0}';" & vbCrLf, "")
            lsb_ClientScript.AppendFormat("st[5] = '{0}';" & vbCrLf, "")
        End If


        lsb_ClientScript.Append("</script>" & vbCrLf)
        ClientScript.RegisterClientScriptBlock(Me.GetType, "sbArray", lsb_ClientScript.ToString)

    End Sub

    Protected Sub btnUpdate_Click(sender As Object, e As System.EventArgs) Handles btnUpdate.Click
        Dim ls_FormatText As String = ""
        Dim ls_firstname As String = ""
        Dim ls_firstinitial As String = ""
        Dim ls_lastname As String = ""
        Dim ls_lastinitial As String = ""
        Dim ls_middleinitial As String = ""
        Dim ld_ds As New DataSet
        Dim ls_Display As String = ""
        Dim ls_sql As String
        Dim da As SqlDataAdapter
        Dim cb As SqlCommandBuilder

        ' get the preferences
        ls_FormatText = pref_User_functions.gf_GetPreferenceLocaleValue("contact_name_display_format")

        ' If the text box differs from the stored format, the page saves it first and then applies
        ' the typed text.
        If ls_FormatText <> txtContactNameFormat.Text Then
            lnkSave_Click(Nothing, Nothing)

            ls_FormatText = txtContactNameFormat.Text


        End If

        'If pref is not set, set it
        If ls_FormatText.Trim = "" Then
            ' An empty format falls back to the first name alone.
            ls_FormatText = "{firstname}"
        End If

        'Get Contacts
        ls_sql = "SELECT contact_id,contact_name, first_name, last_name,middle_initial, clc_contact_name_display FROM contact"
        ls_sql += " WHERE ol_client_id = @ol_client_id"

        da = New SqlDataAdapter(ls_sql, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        da.SelectCommand.Parameters.AddWithValue("@ol_client_id", Session("gs_ol_client"))
        da.Fill(ld_ds)
        ' The command builder derives an update command from the select, so that da.Update can
        ' write back clc_contact_name_display.
        cb = New SqlCommandBuilder(da)

        ' Each contact of the client gets its display name rebuilt from the format tokens.
        For Each dr In ld_ds.Tables(0).Rows
            ls_Display = ls_FormatText
            With dr
                If .Item("first_name").ToString <> "" Then
                    ls_firstname = .Item("first_name").ToString
                    ' Indexing the string takes its first character as the initial.
                    ls_firstinitial = .Item("first_name").ToString()(0)
                End If

                If .Item("middle_initial").ToString <> "" Then
                    ls_middleinitial = .Item("middle_initial")
                End If

                If .Item("last_name").ToString <> "" Then
                    ls_lastname = .Item("last_name").ToString
                    ls_lastinitial = .Item("last_name").ToString()(0)
                End If
            End With


            ' Any token with no matching field on this contact is replaced by an empty string,
            ' because the name variables are reset at the end of each pass.
            ls_Display = ls_Display.Replace("{firstname}", ls_firstname)
            ls_Display = ls_Display.Replace("{lastname}", ls_lastname)
            ls_Display = ls_Display.Replace("{first-initial}", ls_firstinitial)
            ls_Display = ls_Display.Replace("{last-initial}", ls_lastinitial)
            ls_Display = ls_Display.Replace("{middle-initial}", ls_middleinitial)
            ls_Display = ls_Display.Trim
            ' A single leading comma is stripped and the rest trimmed. A trailing comma is removed
            ' only when there is no leading one. For "{lastname}, {firstname}" with an empty last
            ' name, ", Ann" becomes "Ann".
            If ls_Display.StartsWith(",") Then
                ls_Display = ls_Display.Substring(1).Trim
            ElseIf ls_Display.EndsWith(",") Then
                ls_Display = ls_Display.Substring(0, ls_Display.Length - 1)
            End If
            dr("clc_contact_name_display") = ls_Display
            ' Changes are sent to the database once per row, inside the loop.
            da.Update(ld_ds)

            ' The reset stops one contact's name parts from leaking into the next contact that
            ' lacks them.
            ls_firstname = ""
            ls_firstinitial = ""
            ls_lastinitial = ""
            ls_lastname = ""
            ls_middleinitial = ""
        Next

    End Sub
End Class
