' Edits the single ol_client row tied to the session's client id. On first load it copies that row
' into the text boxes and keeps its id in ViewState, or keeps a new Guid when no row exists. Save
' copies the controls into an ol_client object and inserts or updates depending on whether a row
' with the ViewState id exists. Validation checks the license key through TimeLockRegLic and then
' compares the paid user count with the entered count. Logo upload and removal both work on the
' home_logo field.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports System.Web
Imports System.Web.UI

Public Class Company
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Session("ID") must equal the current session id; otherwise the timeout message is
        ' written and Response.End stops the request, so no event handler runs on an expired
        ' session.
        If Not Session("ID") = Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields give client script the product flavor and mode on every request,
        ' postbacks included.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            'if not a postback, get the phone format user preference
            fp_GetFromat()
            ' Runs only on first load, so postbacks keep the user's edits instead of reloading
            ' database values; it also sets ViewState("id"), which lnkSave_Click depends on.
            fp_FillControls()
        End If

        If Page.IsPostBack = False Then
            ' The page view is recorded once per first load, not on postbacks.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Company:ProjectDefaults", "")
        End If

    End Sub

    Private Sub fp_GetFromat()
        ' Any failure reading the preferences is ignored and leaves the hidden fields unchanged.
        Try
            phone_format.Value = pref_User_functions.gf_GetPreferenceLocaleValue("phone_number_format")
            phone_format_flag.Value = pref_User_functions.gf_GetPreferenceLocaleValue("flag_use_no_phone_format")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click

        Dim lo_Client As New ol_client
        'Movo los valores de los contrles a las propiedades de la clase

        lo_Client.company_name = txtCompanyName.Text
        lo_Client.address1 = txtAddress1.Text
        lo_Client.address2 = txtAddress2.Text
        lo_Client.city = txtCity.Text
        lo_Client.state = txtState.Text
        lo_Client.zip = txtZip.Text
        lo_Client.country = txtCountry.Text
        lo_Client.phone = txtPhone.Text
        lo_Client.email = txtEmail.Text
        lo_Client.fax = txtFax.Text
        lo_Client.license = txtClientLicenseCode.Text
        ' An empty or non-numeric count leaves license_count unset on the object.
        If IsNumeric(txtLicenseCount.Text) Then
            lo_Client.license_count = CInt(txtLicenseCount.Text)
        End If
        ' ol_client_id comes from the session, while the row id comes from ViewState.
        lo_Client.ol_client_id = Session("gs_ol_client")
        lo_Client.flag_secure_login = If(chkUseSecuredLg.Checked, 1, 0)
        lo_Client.productcode = TimeLockRegLic.gs_ProdCode

        Dim strDBroject As String = String.Empty
        ' The shared session connection may already be open; lb_Opened records whether this code
        ' opened it, so the Finally block closes it only in that case.
        Dim lo_Conn As SqlConnection = CType(HttpContext.Current.Session("cnGlobal"), SqlConnection)
        Dim lb_Opened As Boolean = False
        Using lo_Cmd As New SqlCommand("SELECT COUNT(*) FROM ol_client WHERE id = @id ;", lo_Conn)
            ' ViewState("id") must already be set by fp_FillControls, or ToString fails here.
            lo_Cmd.Parameters.AddWithValue("@id", ViewState.Item("id").ToString)
            If lo_Conn.State = ConnectionState.Closed Then
                lo_Conn.Open()
                lb_Opened = True
            End If
            Try
                strDBroject = Convert.ToString(lo_Cmd.ExecuteScalar())
            Finally
                If lb_Opened Then lo_Conn.Close()
            End Try
        End Using
        ' A count of "0" or an empty result means no row exists yet, so the row is inserted with
        ' the ViewState id (for example the Guid made in fp_FillControls); any other count, such
        ' as "1", updates the existing row.
        If strDBroject = "0" Or strDBroject & "" = "" Then
            lo_Client.id = ViewState.Item("id")
            lo_Client.Insert_ol_Client()
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Company), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Saved successfully.'); </script>")
        Else
            lo_Client.Update_ol_Client(ViewState.Item("id"))
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Company), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Updated successfully.'); </script>")
        End If

        ' The session's secured-login flag is set to match the saved checkbox, so the rest of the
        ' session sees the new value without a reload.
        Session("gs_SecuredLogin") = If(chkUseSecuredLg.Checked, 1, 0)

        ' This startup script goes through ScriptManager, in addition to the script block
        ' registered above.
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

        ' The buffer state is reset to "0" once the save has finished.
        hdnBufferState.Value = "0"
    End Sub

    Private Sub fp_FillControls()
        Dim ldt_Data As DataTable

        ' Reads the rows for the session's client id; only the first row is used.
        ldt_Data = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), "SELECT * FROM ol_client WHERE ol_client_id =" & Session("gs_ol_client") & ";")

        If Not ldt_Data Is Nothing Then
            If ldt_Data.Rows.Count = 0 Then
                ' With no row, a new Guid is kept so the first save inserts under that id.
                ViewState.Item("id") = System.Guid.NewGuid
                Exit Sub
            Else
                txtCompanyName.Text = ldt_Data.Rows(0).Item("company_name") & ""
                txtAddress1.Text = ldt_Data.Rows(0).Item("address1") & ""
                txtAddress2.Text = ldt_Data.Rows(0).Item("address2") & ""
                txtCity.Text = ldt_Data.Rows(0).Item("city") & ""
                txtState.Text = ldt_Data.Rows(0).Item("state") & ""
                txtZip.Text = ldt_Data.Rows(0).Item("zip") & ""
                txtCountry.Text = ldt_Data.Rows(0).Item("country") & ""
                txtPhone.Text = ldt_Data.Rows(0).Item("phone") & ""
                txtEmail.Text = ldt_Data.Rows(0).Item("email") & ""
                txtFax.Text = ldt_Data.Rows(0).Item("fax") & ""
                txtClientLicenseCode.Text = ldt_Data.Rows(0).Item("license") & ""
                txtLicenseCount.Text = ldt_Data.Rows(0).Item("license_count") & ""

                ViewState.Item("id") = ldt_Data.Rows(0).Item("id")
                ' The box is checked only when the value's text is exactly "1"; a null becomes ""
                ' and leaves it unchecked.
                chkUseSecuredLg.Checked = IIf((ldt_Data.Rows(0).Item("flag_secure_login") & "") = "1", True, False)

                'Logo
                If Not IsDBNull(ldt_Data.Rows(0).Item("home_logo")) Then
                    imgLogo.ImageAlign = Web.UI.WebControls.ImageAlign.Middle
                    imgLogo.ImageUrl = "../Preference/frmDisplayImage.aspx?pField=home_logo"
                End If
            End If
        End If
    End Sub
    Protected Sub btnValidate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnValidate.Click
        Dim ls_Msg As String
        Dim ls_Valid As String = String.Empty
        ls_Msg = String.Empty
        ' The key is checked first; the count comparison runs only when the key result is "OK".
        ls_Valid = ff_ValidateKeys(txtCompanyName.Text.Trim, txtClientLicenseCode.Text.Trim)
        If Not (ls_Valid = "OK") Then
            ls_Msg = ls_Valid
        ElseIf Not txtLicenseCount.Text = "" And IsNumeric(txtLicenseCount.Text) Then
            ' For example, 10 entered with 10 paid users gives the valid message, while 12 entered
            ' gives the count error.
            If Not (TimeLockRegLic.gvi_NumOfPaidUsers = CDbl(txtLicenseCount.Text)) Then
                ls_Msg = "Cannot validate License Key for the specified license count(s)"
            Else
                ls_Msg = "License key is valid " & vbCrLf & _
                         "Total Licenses = " & TimeLockRegLic.gvi_NumOfPaidUsers & vbCrLf & _
                            "Product Type = " & TimeLockRegLic.gs_ProdFlavorFullName & vbCrLf & _
                            "Application Mode = " & gs_ProductMode
                HttpContext.Current.Session("ProdFlavorFullName") = TimeLockRegLic.gs_ProdFlavorFullName
            End If
        Else
            ' Reached when the key is valid but the count is blank or non-numeric.
            ls_Msg = "Invalid data"
        End If
        Alert.Show(ls_Msg)
    End Sub
    ''' <summary>
    ''' Returns "OK" or an error message; the caller shows any other text as the alert.
    ''' </summary>
    Protected Function ff_ValidateKeys(ByVal pCompanyName As String, ByVal pLicKey As String) As String

        Dim liRetValue As Integer
        If pCompanyName.Trim = "" Or pLicKey.Trim = "" Then
            ff_ValidateKeys = "Company Name and License Key cannot be blank"
            Exit Function
        End If
        '***  Check License
        If gs_ProductMode.ToUpper = "ELRITEC" OrElse gs_ProductMode = "" Then
            liRetValue = TimeLockRegLic.gf_CheckLicensing(CType(Session("CnGlobal"), SqlClient.SqlConnection), pCompanyName, "AO2014", "ElriTec2014", "2014V150", pLicKey)
        Else
            liRetValue = TimeLockRegLic.gf_CheckLicensing(CType(Session("CnGlobal"), SqlClient.SqlConnection), pCompanyName, "EO2014", "EngineerOffice2014", "2014V150", pLicKey)
        End If
        ' Any nonzero return from the license check counts as an invalid key.
        If liRetValue <> 0 Then
            ff_ValidateKeys = "Invalid License Key"
            Exit Function
        End If
        ff_ValidateKeys = "OK"

    End Function

    Private Sub cmdAddLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddLogo.Click
        Dim ls_return As String
        ' fp_AddLogo returns an empty string on success; any other text is shown as an alert.
        ls_return = fp_AddLogo("home_logo", myFile, imgLogo)

        If ls_return <> "" Then
            ' The returned text is placed inside a single-quoted JavaScript string.
            Me.Page.ClientScript.RegisterStartupScript(GetType(Page), "Show Alert", "<script language=Javascript> alert('" & ls_return & "');</script>")
        End If
    End Sub

    Private Sub btnRemoveLogo_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRemoveLogo.Click
        fp_RemoveLogo("home_logo", imgLogo)
    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The onblur handlers are added on every render, so they are still present after
        ' postbacks; each call passes the name of a hidden field to the formatter.
        txtFax.Attributes.Add("onblur", "javascript:fp_phoneformat(this,'hdnFax')")
        txtPhone.Attributes.Add("onblur", "javascript:fp_phoneformat(this,'hdnPhone')")
    End Sub

End Class
