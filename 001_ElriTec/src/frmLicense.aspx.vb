Imports System.Web

''' <summary>
''' Web form where a user enters a company name and license key, checks them with the licensing
''' routine, and saves them to the client table. Saving and closing both redirect to the URL held in
''' Session("ReturnURL").
''' </summary>
Public Class frmLicense
		Inherits System.Web.UI.Page

		Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
		Protected WithEvents cmdHelp As Global.System.Web.UI.WebControls.ImageButton
		Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
		Protected WithEvents cmdValidate As Global.System.Web.UI.WebControls.ImageButton
		Protected WithEvents lnkValidate As Global.System.Web.UI.WebControls.LinkButton
		Protected WithEvents cmdSave As Global.System.Web.UI.WebControls.ImageButton
		Protected WithEvents lnkSave As Global.System.Web.UI.WebControls.LinkButton
		Protected WithEvents cmdClose As Global.System.Web.UI.WebControls.ImageButton
		Protected WithEvents lnkClose As Global.System.Web.UI.WebControls.LinkButton
		Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
		Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
		Protected WithEvents lblCompName As Global.System.Web.UI.WebControls.Label
		Protected WithEvents txtCompName As Global.System.Web.UI.WebControls.TextBox
		Protected WithEvents lblAddress As Global.System.Web.UI.WebControls.Label
		Protected WithEvents txtLicKey As Global.System.Web.UI.WebControls.TextBox
		Protected WithEvents Label19 As Global.System.Web.UI.WebControls.Label
		Protected WithEvents txtRegKey As Global.System.Web.UI.WebControls.TextBox
		Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label
		Protected WithEvents btnSave As Global.System.Web.UI.WebControls.ImageButton
		Protected WithEvents btnValidate As Global.System.Web.UI.WebControls.ImageButton

		Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
			' Put user code to initialize the page here
			JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
			JS.RegisterHiddenField("hdnMode",gs_ProductMode)
			If Page.IsPostBack = False Then
				' The stored message is shown once and then cleared, so a page refresh does not
				' repeat it.
				If Session("ReturnedSubscriptionValidationMsg") IsNot Nothing AndAlso Session("ReturnedSubscriptionValidationMsg") <> "" Then
					Alert.Show(Session("ReturnedSubscriptionValidationMsg"))
					Session("ReturnedSubscriptionValidationMsg") = Nothing
				End If
				' This runs before fp_GetData, which reads the client table through
				' Session("cnGlobal").
				gp_cnGlobal(True)
				fp_ControlAttributes()
				fp_GetData()
			End If
		End Sub

		Protected Sub btnValidate_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnValidate.Click
			fp_ValidateClick()
		End Sub

		Protected Sub fp_ValidateClick()
			Dim ls_ErrMsg As String = ff_ValidateKeys(txtCompName.Text.Trim, txtLicKey.Text.Trim)
			' The validator returns the literal "OK" on success and otherwise returns the text to
			' display.
			If ls_ErrMsg <> "OK" Then
				lblMessage.Text = ls_ErrMsg
				lblMessage.ForeColor = System.Drawing.Color.Maroon
			Else
				' These values are read right after ff_ValidateKeys, so they reflect whatever
				' state the licensing check and the count validation left behind.
				lblMessage.Text = "License key is valid." & _
							"<BR>Total Licenses = " & gvi_NumOfPaidUsers & _
							"<BR> Product Type = " & gs_ProdFlavorFullName & _
							"<BR> Application Mode = " & gs_ProductMode
				lblMessage.ForeColor = System.Drawing.Color.Green
				HttpContext.Current.Session("ProdFlavorFullName") = gs_ProdFlavorFullName
			End If
		End Sub

		''' <summary>
		''' Returns "OK" or a user-facing error string. Both fp_ValidateClick and fp_Save compare
		''' against that exact literal.
		''' </summary>
		Protected Function ff_ValidateKeys(pCompanyName As String, pLicKey As String) As String
			Dim li_result As Integer

			' Or evaluates both sides. A name of "   " trims to "" and returns the blank message
			' before any licensing call.
			If pCompanyName.Trim = "" Or pLicKey.Trim = "" Then
				Return "Company Name and License Key cannot be blank"
			End If
			' ToUpper makes the match case-insensitive, so "elritec" also takes this branch, as
			' does an empty mode. Any other mode uses the second set of product arguments.
			If gs_ProductMode.ToUpper = "ELRITEC" OrElse gs_ProductMode = "" Then
				li_result = TimeLockRegLic.gf_CheckLicensing(CType(Session("CnGlobal"), SqlClient.SqlConnection), pCompanyName, "AO2014", "ElriTec2014", "2014V150", pLicKey)
			Else
				li_result = TimeLockRegLic.gf_CheckLicensing(CType(Session("CnGlobal"), SqlClient.SqlConnection), pCompanyName, "EO2014", "EngineerOffice2014", "2014V150", pLicKey)
			End If
            ' Only a result of 0 is accepted. Every nonzero code collapses into the same message.
            If li_result <> 0 Then Return "Invalid License Key"

            Dim ls_ErrMsg As String = ""
            ' A failed paid-user count does not reject the key. It resets the additional keys, and
            ' the function still returns "OK".
            If gf_ValidatePaidUserLicenseCount(ls_ErrMsg) = False Then
                gp_ResetAdditionalLicenceKeys()
            End If

            Return "OK"
		End Function

		Protected Sub fp_Save()
			Dim ls_ErrMsg As String = ff_ValidateKeys(txtCompName.Text.Trim, txtLicKey.Text.Trim)
			If ls_ErrMsg <> "OK" Then
				lblMessage.Text = ls_ErrMsg
				lblMessage.ForeColor = System.Drawing.Color.Maroon
				Exit Sub
			End If
			' These session values are set only after validation succeeds, from the globals
			' populated during the check.
			Session("gvi_NumOfPaidWebUsers") = gvi_NumOfPaidUsers
			Session("gs_ProdFlavor") = gs_ProdFlavor
			Session("ProdCode") = gs_ProdCode
			Session("gs_ProdName") = gs_ProdName
			Dim ls_Date As String = String.Empty
			' The UTC timestamp is wrapped in quotes as a SQL literal. It is used only by the
			' user_table insert below.
			ls_Date &= "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"

			Dim ls_SQL As String = "SELECT COUNT(id) FROM ol_client;"
			' If the table already has rows, the UPDATE has no WHERE, so it applies to every row.
			' If the table is empty, the INSERT stores only an id, the company name and
			' ol_client_id 1, without license or count.
			If CInt(gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))) > 0 Then
				ls_SQL = "UPDATE ol_client "
				ls_SQL &= "SET company_name = '" & gf_CleanString(txtCompName.Text.Trim) & "',"
				ls_SQL &= " license = '" & txtLicKey.Text.Trim.Replace("'", "''") & "',"
				ls_SQL &= " ProductCode = '" & gs_ProdCode & "',"
				ls_SQL += " license_count = " & Session("gvi_NumOfPaidWebUsers") & ";"
			Else
				ls_SQL = "INSERT INTO ol_client (id, company_name, ol_client_id)"
				ls_SQL += " VALUES('" & Guid.NewGuid.ToString & "' , '" & gf_CleanString(txtCompName.Text.Trim) & "', 1);"
			End If
			Try
				' Any exception from the write is caught and discarded, and the method carries on.
				gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)
			Catch ex As Exception
			End Try

			ls_SQL = "SELECT COUNT(user_id) FROM [user_table];"

			' A default admin account is inserted only when user_table has no rows at all.
			If CInt(gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))) <= 0 Then
				'Enter a record in the user_table.
				ls_SQL = "INSERT INTO user_table (user_id, initials, user_logon, user_password, is_active, is_licensed, create_date)"
				ls_SQL = ls_SQL & " VALUES('" & Guid.NewGuid.ToString & "', 'Mr','Admin','admin',1,1," & ls_Date & ");"
			End If
			Try
				gf_ExecuteQuery(Session("cnGlobal"), ls_SQL)
			Catch ex As Exception
			End Try

			' The redirect happens whatever the outcome of the writes above.
			Response.Redirect(Session("ReturnURL"))
		End Sub

		Protected Sub fp_GetData()
			Dim lCmd_User As SqlClient.SqlCommand = Nothing
			Dim lReader_User As SqlClient.SqlDataReader = Nothing
			Dim ls_SQL As String = "SELECT * FROM [ol_client] ;"
			Try
				lCmd_User = New SqlClient.SqlCommand(ls_SQL, Session("cnGlobal"))
				lReader_User = lCmd_User.ExecuteReader
				While lReader_User.Read
					' Concatenating with "" turns a DBNull column into an empty string.
					Session("CurrentDBCompanyName") = lReader_User("company_name") & ""
					txtCompName.Text = lReader_User("company_name") & ""
					' Only the first row returned is used.
					Exit While
				End While
			Catch ex As Exception
			Finally
				' The reader is closed in Finally whether or not reading threw.
				If lReader_User IsNot Nothing Then If lReader_User.IsClosed = False Then lReader_User.Close()
			End Try
		End Sub

		Protected Sub btnSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
			fp_Save()
		End Sub

		Protected Sub cmdClose_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click
			' Passing True ends the current response after redirecting.
			Response.Redirect(Session("ReturnURL"), True)
		End Sub

		Protected Sub lnkClose_Click(sender As Object, e As System.EventArgs) Handles lnkClose.Click
			Response.Redirect(Session("ReturnURL"), True)
		End Sub
		Private Sub fp_ControlAttributes()
			Me.lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/License_Request.htm',false)")
			' If the session label is missing, the text becomes just " Name:".
			Me.lblCompName.Text = Session("CompanyCustomLabel") & " Name:"
		End Sub

End Class
