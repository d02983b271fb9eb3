' Shows and saves the registration details (company name, license key and license count) of the
' client whose id is held in the session. On the first load the page reads the client's row into
' the text boxes. It also passes the company name to client script. Save looks up that row's id
' and inserts a new row or updates the existing one. Validate checks the entered name and key
' through the licensing check, then compares the entered count with the paid-user count.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Public Class RegisterInfo
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On a session mismatch the timeout message is written and Response.End stops the request,
        ' so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False

            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields are registered on every request, postbacks included.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Filling only on the first load keeps postbacks from overwriting edits before Save reads
        ' the boxes.
        If Not IsPostBack Then
            fp_fillControls()
        End If

    End Sub

    Private Sub fp_fillControls()

        Dim ls_Sql As String
        Dim dt As DataTable

        ' Doubling apostrophes keeps the session client id inside the quoted SQL literal.
        ls_Sql = "SELECT company_name, license, license_count" & _
                 " FROM ol_client" & _
                 " WHERE ol_client_id = '" & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_Sql)

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            txtCompanyName.Text = dt.Rows(0).Item("company_name").ToString
            txtClientLicenseCode.Text = dt.Rows(0).Item("license").ToString
            txtLicenseCount.Text = dt.Rows(0).Item("license_count").ToString
        End If

        ' JavaScriptStringEncode lets a name such as O'Brien sit safely inside the single-quoted
        ' script literal.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "JAVASCRIPT", "<script type='text/javascript'>var lsCompanyName= '" & HttpUtility.JavaScriptStringEncode(txtCompanyName.Text) & "';</script>")

    End Sub

    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        Dim ol_client As New ol_client()
        Dim ls_Sql As String
        Dim ls_ID As String


        ol_client.company_name = txtCompanyName.Text
        ol_client.license = txtClientLicenseCode.Text
        ' A blank count becomes 0; otherwise the text is assigned as entered.
        ol_client.license_count = If(txtLicenseCount.Text.Trim = "", 0, txtLicenseCount.Text)


        ls_Sql = "SELECT id" & _
                 " FROM ol_client" & _
                 " WHERE ol_client_id = '" & Replace(CStr(Session("gs_ol_client")), "'", "''") & "';"
        ls_ID = gf_ExecuteQueryScalar(ls_Sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        ' An empty id means no row exists yet, so a row is inserted with a fresh Guid and the
        ' numeric session client id; productcode is set only when updating.
        If ls_ID = "" Then
            ol_client.ol_client_id = CInt(Session("gs_ol_client"))
            ol_client.id = Guid.NewGuid()
            ol_client.Insert_ol_Client() ''Insert into ol_Client
        Else
            ol_client.productcode = gs_ProdCode
            ol_client.Update_ol_Client(Guid.Parse(ls_ID))
        End If
    End Sub

    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs) Handles lnkSave.Click
        ' The save handler ignores its arguments, so passing Nothing is enough; the message
        ' appears only if the save returns.
        cmdSave_Click(Nothing, Nothing)

        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

    End Sub

    Protected Sub btnValidateLicense_Click(sender As Object, e As System.EventArgs) Handles btnValidateLicense.Click
        Dim ls_Msg As String = String.Empty
        Dim ls_Out As String = String.Empty


        ls_Msg = ff_ValidateKeys(txtCompanyName.Text.Trim(), txtClientLicenseCode.Text.Trim())

        If ls_Msg <> "OK" Then
            ls_Out = ls_Msg
        ElseIf gvi_NumOfPaidUsers <> CDbl(txtLicenseCount.Text) Then
            ls_Out = "Cannot validate License Key for the specified license count(s)"
        Else
            ls_Out = "License key is valid" & vbCr & "Total Licenses = " & CStr(CInt(gvi_NumOfPaidUsers)) & "\n" & _
                     "Product Type = " & gs_ProdFlavorFullName
            HttpContext.Current.Session("ProdFlavorFullName") = gs_ProdFlavorFullName
        End If

        Alert.Show(ls_Out)
    End Sub

    Protected Function ff_ValidateKeys(pCompanyName As String, _
                                       pLicKey As String) As String
        ''Validate key
        If pCompanyName.Trim = "" Or pLicKey.Trim = "" Then
            Return "Company Name and License Key cannot be blank"
        End If

        Dim li_Ret As Integer

        li_Ret = gf_CheckLicensing(CType(Session("CnGlobal"), SqlConnection), _
                                          pCompanyName, _
                                          "AO2014", _
                                          "ElriTec2014", _
                                          "2014V150", _
                                          pLicKey)

        ' Only a return of 0 from the licensing check counts as a valid key.
        If li_Ret <> 0 Then
            Return "Invalid License Key"
        Else
            Return "OK"
        End If


    End Function


End Class
