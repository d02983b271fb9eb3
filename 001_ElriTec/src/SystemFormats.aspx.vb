' Implements a preferences page for one client's phone, currency, date and time display formats.
' On first load it fills the phone and currency dropdowns, then selects each dropdown and checkbox
' from the stored locale row. The save handler copies the controls into a preferences_locale
' object, inserting a new row when none exists and updating the existing one otherwise. It then
' reselects the controls from the database. The link-save and restore-default handlers both funnel
' through that same save handler.
Imports System.Web
Imports System.Data
Imports System.Data.sqlclient
Imports System.Web.UI
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Globalization

Public Class SystemFormats
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the values to persist; it is populated only inside cmdSave_Click.
    ''' </summary>
    Dim obj_preferences_locale As New preferences_locale
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID no longer matches the current session gets the expiry message
        ' and the response ends, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()

        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Dropdowns are filled before selection because selecting a value requires the items to
        ' exist already.
        If Not IsPostBack Then
            fp_fillPhoneNumberFormatDropdown()
            fp_fillCurrencyFormatDropdown()
            fp_SelectInDropdowns()
        End If
        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Formats:SystemFormats", "")
        End If
    End Sub

    Private Sub fp_fillPhoneNumberFormatDropdown()
        Dim dt As DataTable
        Dim sql As String
        sql = "Select vl_values_id, description" & _
        " FROM value_lists_values" & _
        " WHERE vl_id = 21 ;"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)
        ddPhoneNumberFormat.DataSource = dt
        ' Value and text are both the description, so the stored phone_number_format is the
        ' description text itself.
        ddPhoneNumberFormat.DataValueField = "description"
        ddPhoneNumberFormat.DataTextField = "description"
        ddPhoneNumberFormat.DataBind()
    End Sub

    Private Sub fp_fillCurrencyFormatDropdown()
        Dim ArCulture As CultureInfo
        Dim dt = New DataTable

        dt.Columns.Add("NameValue")
        dt.Columns.Add("DisplayName")
        dt.Columns.Add("CurrencySample")

        Dim index = 0
        For Each f As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)
            ' Skips the invariant culture and neutral cultures, keeping only names such as "fr-CA"
            ' that carry a region.
            If f.Name = "" Or Not f.Name.Contains("-") Then
                Continue For
            End If
            ArCulture = New CultureInfo(f.Name)
            ' The sample column is 1234.56 formatted with that culture's currency pattern.
            dt.Rows.Add(f.Name, f.DisplayName, 1234.56.ToString("c", ArCulture))
        Next
        ' A DataTable used as a DataSource binds through its DefaultView, so both dropdowns
        ' receive the same sorted row order.
        dt.DefaultView.Sort = "DisplayName"

        ddCurrencyFormat.DataSource = dt
        ddCurrencyFormat.DataValueField = "NameValue"
        ddCurrencyFormat.DataTextField = "DisplayName"
        ddCurrencyFormat.DataBind()
        ddCurrencySample.DataSource = dt
        ddCurrencySample.DataValueField = "CurrencySample"
        ddCurrencySample.DataBind()

    End Sub

    Private Sub fp_SelectInDropdowns()
        Dim dtLocale As DataTable = pref_User_functions.gf_GetPreferenceLocaleDataTable()

        If Not dtLocale Is Nothing Then
            If dtLocale.Rows.Count > 0 Then
                ddPhoneNumberFormat.SelectedValue = dtLocale.Rows(0).Item("phone_number_format").ToString
                ' The stored locale uses an underscore, so "en_US" becomes "en-US" to match the
                ' culture names in the list.
                ddCurrencyFormat.SelectedValue = dtLocale.Rows(0).Item("currency_locale").ToString().Replace("_", "-")
                ddDateFormat.SelectedValue = dtLocale.Rows(0).Item("date_format").ToString
                ddTimeFormat.SelectedValue = dtLocale.Rows(0).Item("time_format").ToString

                ' An empty field counts as 0, so a missing flag leaves the checkbox unchecked
                ' instead of failing CBool.
                chkSplitExtension.Checked = CBool(If(dtLocale.Rows(0).Item("phone_number_split_extension").ToString() = "", 0, dtLocale.Rows(0).Item("phone_number_split_extension")))
                chkUnformatted.Checked = CBool(If(dtLocale.Rows(0).Item("flag_use_no_phone_format").ToString() = "", 0, dtLocale.Rows(0).Item("flag_use_no_phone_format")))

            End If
        End If
        ' Because both dropdowns share the row order, the same index picks the sample for the
        ' selected culture.
        ddCurrencySample.SelectedIndex = ddCurrencyFormat.SelectedIndex
        lblSampleCurrencyFormat.Text = ddCurrencySample.SelectedValue
    End Sub

    Protected Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        obj_preferences_locale.phone_number_format = ddPhoneNumberFormat.SelectedItem.Value
        obj_preferences_locale.currency_locale = ddCurrencyFormat.SelectedItem.Value
        obj_preferences_locale.date_format = ddDateFormat.SelectedItem.Value
        obj_preferences_locale.time_format = ddTimeFormat.SelectedItem.Value
        obj_preferences_locale.phone_number_split_extension = If(chkSplitExtension.Checked, 1, 0)
        obj_preferences_locale.flag_use_no_phone_format = If(chkUnformatted.Checked, 1, 0)

        ' An empty id means no locale row exists yet for this user.
        Dim dbPreference_locale_id As String = pref_User_functions.gf_GetPreferenceLocaleValue("preferences_locale_id")
        If dbPreference_locale_id = "" Then
            ' A new row takes the client id from the session and a freshly generated key.
            obj_preferences_locale.ol_client_id = CInt(Session("gs_ol_client"))
            obj_preferences_locale.preferences_locale_id = Guid.NewGuid()
            obj_preferences_locale.Insert_preferences_locale()
        Else
            obj_preferences_locale.Update_preferences_locale(Guid.Parse(dbPreference_locale_id))
        End If

        ' Reloads the controls from the database so they show what was actually stored.
        fp_SelectInDropdowns()
        AOCulture.gf_Reset()

    End Sub

    Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        ' cmdSave_Click never reads its arguments, so passing Nothing is enough to reuse it.
        cmdSave_Click(Nothing, Nothing)
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        hdnBufferState.Value = "0"
    End Sub

    Protected Sub btnrestoreDefault_Click(sender As Object, e As System.EventArgs) Handles btnrestoreDefault.Click
        Try
            ' Clearing the selection first avoids a DropDownList holding two selected items when
            ' one item's Selected is set.
            ddCurrencyFormat.SelectedIndex = -1
            ' If no item matches, FindByValue returns Nothing and the exception goes to the Catch
            ' block. Time format and the checkboxes keep their current values.
            ddCurrencyFormat.Items.FindByValue("en-US").Selected = True

            ddDateFormat.SelectedIndex = -1
            ddDateFormat.Items.FindByValue("MM/dd/yyyy").Selected = True

            ddPhoneNumberFormat.SelectedValue = "(###) ###-####"

            cmdSave_Click(Nothing, Nothing)
            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
            hdnBufferState.Value = "0"
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Default formats could not be restored.','MID');", True)
        End Try
    End Sub
End Class
