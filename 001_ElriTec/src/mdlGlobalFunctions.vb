''' <summary>
''' Application-wide functions (gf_): stored settings, date and number text for SQL, error
''' pages, quick search, sort orders, and module-level access to AOCulture's helpers.
''' </summary>
Public Module mdlGlobalFunctions

#Region "Settings"

    ''' <summary>
    ''' Reads a stored setting from the company's settings file (Session("gs_SettingPath"),
    ''' Setting\AO2014Setting.ini). pSection is a user id, a group such as "Preferences", or ""
    ''' for application-wide values, which live in [APPSETTINGS]. A missing value gives
    ''' pDefault. Values come back as text whatever pType says.
    ''' </summary>
    Public Function gf_GetSettings(ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As String = "", Optional ByVal pType As String = "String") As String
        Dim ls_Value As String = ff_GetSettings(lf_SettingsSection(pSection), pKey, lf_SettingsPath())
        If ls_Value = "" Then Return pDefault & ""
        Return ls_Value
    End Function

    ''' <summary>
    ''' Stores a setting read back by gf_GetSettings with the same section and key.
    ''' </summary>
    Public Sub gf_WriteSettings(ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object)
        ff_WriteSettings(lf_SettingsSection(pSection), pKey, pValue & "", lf_SettingsPath())
    End Sub

    Private Function lf_SettingsSection(ByVal pSection As String) As String
        If (pSection & "").Trim = "" Then Return "APPSETTINGS"
        Return pSection.Trim
    End Function

    Private Function lf_SettingsPath() As String
        If HttpContext.Current.Session("gs_SettingPath") & "" = "" Then gp_InitializeSettingsFilePath()
        Return HttpContext.Current.Session("gs_SettingPath")
    End Function

#End Region

#Region "Dates, numbers and strings"

    ''' <summary>
    ''' Gives a date as "yyyy-MM-dd" (with " HH:mm:ss" when it has a time of day), text that SQL
    ''' statements and CDate read the same in every culture. Input is a Date, a Date? or date
    ''' text in the server's culture; Nothing, "" or text that is not a date gives "".
    ''' </summary>
    Public Function gf_GetMeDate(ByVal pDate As Object) As String
        If pDate Is Nothing OrElse IsDBNull(pDate) Then Return ""
        If Not TypeOf pDate Is Date AndAlso Not IsDate(pDate) Then Return ""
        Dim ld_Date As Date = CDate(pDate)
        If ld_Date.TimeOfDay = TimeSpan.Zero Then Return ld_Date.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Return ld_Date.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A date as US text, "MM/dd/yyyy", with " HH:mm:ss" when pWithTime is True.
    ''' </summary>
    Public Function MakeUSDATE(ByVal pDate As Date, Optional ByVal pWithTime As Boolean = False) As String
        Return pDate.ToString(If(pWithTime, "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Doubles single quotes so user text can sit inside a quoted SQL literal. Nothing gives "".
    ''' </summary>
    Public Function gf_CleanString(ByVal pValue As String) As String
        If pValue Is Nothing Then Return ""
        Return pValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' A number written the US way ("1,234.5") as text in the server's culture, so CDec reads
    ''' it. Text that is not such a number comes back unchanged.
    ''' </summary>
    Public Function gf_ConvertUSNumToGlobalDecimal(ByVal pValue As String) As String
        Dim ld_Value As Decimal
        If Decimal.TryParse(pValue, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ld_Value) Then
            Return ld_Value.ToString(Globalization.CultureInfo.CurrentCulture)
        End If
        Return pValue
    End Function

    ''' <summary>
    ''' A number in the server's culture as plain US text ("1234.5") for SQL. Text that is not
    ''' a number comes back unchanged.
    ''' </summary>
    Public Function gf_ConvertNumToUSDecimal(ByVal pValue As String) As String
        Dim ld_Value As Decimal
        If Decimal.TryParse(pValue, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, ld_Value) Then
            Return ld_Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return pValue
    End Function

    ''' <summary>
    ''' The error page shown when the company file cannot be used: the message, what to do, and
    ''' when pAdminPage is given a link to the company file options (Admin/frmStartupOptions).
    ''' </summary>
    Public Function gf_BuildHTMLErrMsg(ByVal pMsgText As String, ByVal pMsgInfo As String, ByVal pAdminPage As Object) As String
        Dim ls_Product As String = ""
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then ls_Product = HttpContext.Current.Session("gs_MyProductName") & ""
        If ls_Product = "" Then ls_Product = "ElriTec"
        Dim sb As New StringBuilder
        sb.Append("<html><head><title>" & ls_Product & " - Error</title></head>")
        sb.Append("<body style=""font-family:Verdana,Arial,sans-serif;font-size:10pt;"">")
        sb.Append("<h3>" & ls_Product & " Error</h3>")
        sb.Append("<p>" & pMsgText & "</p>")
        If pMsgInfo & "" <> "" Then sb.Append("<p>" & pMsgInfo & "</p>")
        If pAdminPage & "" <> "" Then sb.Append("<p><a href=""" & pAdminPage & """>Go to Company File Options</a></p>")
        sb.Append("</body></html>")
        Return sb.ToString
    End Function

#End Region

#Region "Data"

    ''' <summary>
    ''' Runs pSQL (a list form's select with its joins) and keeps the rows where any of pFields
    ''' contains pFind, case-insensitive. Fields are result columns, named bare or as
    ''' "table.column"; names the result does not have are skipped. The result is kept as the
    ''' page's searched result set under pTableName, so paging shows the same rows.
    ''' </summary>
    Public Function gf_QuickSearchTable(ByVal pSQL As String, ByVal pTableName As String, ByVal pFields() As String, ByVal pFind As String) As DataTable
        Dim lo_All As DataTable = TypeHelper.gf_GetDataTable(pSQL)
        Dim lo_Result As DataTable = lo_All.Clone()
        Dim lo_Cols As New List(Of DataColumn)
        For Each ls_Field As String In pFields
            Dim ls_Name As String = ls_Field.Substring(ls_Field.LastIndexOf(".") + 1).Trim(" "c, "["c, "]"c)
            If lo_All.Columns.Contains(ls_Name) Then lo_Cols.Add(lo_All.Columns(ls_Name))
        Next
        pFind = (pFind & "").Trim
        For Each lo_Row As DataRow In lo_All.Rows
            If pFind = "" OrElse lo_Cols.Exists(Function(c) (lo_Row(c) & "").IndexOf(pFind, StringComparison.OrdinalIgnoreCase) >= 0) Then
                lo_Result.ImportRow(lo_Row)
            End If
        Next
        Dim lo_Page As Page = TryCast(HttpContext.Current.Handler, Page)
        If lo_Page IsNot Nothing Then SearchedResultSet.FillSearchedResultSet(lo_Page, pTableName.Trim, lo_Result)
        Return lo_Result
    End Function

    ''' <summary>
    ''' The highest pField in pTable (0 when there is none); pWhere is a whole "WHERE ..."
    ''' clause or "", pJoin any joins the WHERE needs. Callers add 1 for the next row.
    ''' </summary>
    Public Function gf_GetSortOrder(ByVal pTable As String, ByVal pWhere As String, ByVal pJoin As String, ByVal pField As String) As Short
        Dim ls_SQL As String = "SELECT ISNULL(MAX(" & pField & "),0) FROM " & pTable & " " & pJoin & " " & pWhere
        Return CShort(Val(gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))))
    End Function

    ''' <summary>
    ''' The next number of a numbered series. "DRAFT": the number a new draft invoice gets,
    ''' one above the highest "&lt;n&gt;" invoice number in the company file.
    ''' </summary>
    Public Function gf_AutoIncrement(ByVal pSession As HttpSessionState, ByVal pSeries As String) As Integer
        Dim li_Max As Integer = 0
        Select Case pSeries.ToUpper
            Case "DRAFT"
                Dim lo_dt As DataTable = gf_GetDataTable2(CType(pSession("cnGlobal"), SqlClient.SqlConnection), "SELECT invoice_number FROM invoice WHERE invoice_number LIKE '<%>'")
                If lo_dt IsNot Nothing Then
                    For Each lo_Row As DataRow In lo_dt.Rows
                        Dim li_Num As Integer
                        If Integer.TryParse((lo_Row(0) & "").Trim("<"c, ">"c), li_Num) AndAlso li_Num > li_Max Then li_Max = li_Num
                    Next
                End If
        End Select
        Return li_Max + 1
    End Function

    ''' <summary>
    ''' The map link for a contact's address tab (pTabName given, pId a contact_id) or for a
    ''' project's address (pTabName "", pId a project_id). pType "StreetMap" shows the place,
    ''' "Direction" asks for a route to it.
    ''' </summary>
    Public Function gf_getMapURL(ByVal pId As Object, ByVal pType As String, ByVal pTabName As String) As String
        Dim lo_Sql As New SQLNative
        Dim lo_dt As DataTable
        Dim ls_Address As String = ""
        lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, New Guid(pId.ToString))
        If pTabName & "" <> "" Then
            lo_Sql.AddParameter("@tab_name", SqlDbType.NVarChar, pTabName)
            lo_dt = lo_Sql.ExecuteSqlDatatable("SELECT address1, address2, city, state, zip, country FROM address WHERE contact_id = @id AND CONVERT(nvarchar(100), tab_name) = @tab_name")
        Else
            lo_dt = lo_Sql.ExecuteSqlDatatable("SELECT project_address1, project_address2, project_city, project_state, project_zip, project_country FROM project_address WHERE project_id = @id")
        End If
        If lo_dt IsNot Nothing AndAlso lo_dt.Rows.Count > 0 Then
            For Each lo_Value As Object In lo_dt.Rows(0).ItemArray
                If (lo_Value & "").Trim <> "" Then ls_Address &= If(ls_Address = "", "", ", ") & (lo_Value & "").Trim
            Next
        End If
        If pType = "Direction" Then Return "https://maps.google.com/maps?daddr=" & HttpUtility.UrlEncode(ls_Address)
        Return "https://maps.google.com/maps?q=" & HttpUtility.UrlEncode(ls_Address)
    End Function

#End Region

#Region "Files and start-up"

    ''' <summary>
    ''' Creates the folder when it does not exist yet. False when it cannot be created.
    ''' </summary>
    Public Function gf_Create_Directory(ByVal pPath As String) As Boolean
        Try
            If Not IO.Directory.Exists(pPath) Then IO.Directory.CreateDirectory(pPath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the company's locale (currency culture, date, time and phone formats) from
    ''' preferences_locale into the session's AOCulture, once the company file is open. The company
    ''' file holds one company, ol_client 1, as Default.aspx sets it after the settings are loaded.
    ''' </summary>
    Public Sub gs_InitializeGlobilization()
        If HttpContext.Current.Session("gs_ol_client") Is Nothing Then HttpContext.Current.Session("gs_ol_client") = 1
        AOCulture.gf_Reset()
    End Sub

#End Region

#Region "AOCulture helpers called without the class name"

    Public Function gf_ConvertToSystemDate(ByVal value As String) As DateTime
        Return AOCulture.gf_ConvertToSystemDate(value)
    End Function
    Public Function gf_ApplyCurrencyFormat(ByVal value As Object, Optional ByVal pDecPlaces As Integer = 2) As String
        Return AOCulture.gf_ApplyCurrencyFormat(value, pDecPlaces)
    End Function
    Public Function gf_ApplyDateFormat(ByVal value As String) As String
        Return AOCulture.gf_ApplyDateFormat(value)
    End Function
    Public Function gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(ByVal value As String) As Decimal
        Return AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(value)
    End Function
    Public Function gf_getCurrencySymbol() As String
        Return AOCulture.gf_getCurrencySymbol()
    End Function
    Public Function gf_getDecimalSeparator() As String
        Return AOCulture.gf_getDecimalSeparator()
    End Function
    Public Sub gf_ApplyFormat(ByVal AOformat As AOCulture.Format, ByVal ParamArray _cntr() As Control)
        AOCulture.gf_ApplyFormat(AOformat, _cntr)
    End Sub
    Public Sub gf_RemoveFormat(ByVal AOformat As AOCulture.Format, ByVal ParamArray _cntr() As Control)
        AOCulture.gf_RemoveFormat(AOformat, _cntr)
    End Sub
    Public Sub gf_AddDateFormatAndCurrencyInfo(ByRef sender As Page)
        AOCulture.gf_AddDateFormatAndCurrencyInfo(sender)
    End Sub
    Public Sub gf_AddSystemCurrencyInfo(ByRef sender As Page)
        AOCulture.gf_AddSystemCurrencyInfo(sender)
    End Sub
    Public Sub gf_AddDateFormatInfo(ByRef sender As Page)
        AOCulture.gf_AddDateFormatInfo(sender)
    End Sub
    Public Sub gf_AddDateFormatInfo(ByRef sender As DateTimeRangeSelector)
        AOCulture.gf_AddDateFormatInfo(sender)
    End Sub
    Public Sub gf_SaveUserPageView(ByRef sender As Page, ByVal sendermodule As Security.SecModules, ByVal tabName As String, Optional ByVal id As String = "")
        AOCulture.gf_SaveUserPageView(sender, sendermodule, tabName, id)
    End Sub
    Public Sub gf_SetUserPageView(ByRef sender As Page, ByVal sendermodule As Security.SecModules)
        AOCulture.gf_SetUserPageView(sender, sendermodule)
    End Sub

#End Region

#Region "Login, licence and the settings file's encryption"

    ''' <summary>
    ''' The login of Default.aspx. The user name and password come as gf_CleanString text (quotes
    ''' doubled). The user must exist with that password, be active (is_active, status 'Active')
    ''' and licensed (is_licensed); then the licence or a running evaluation must hold
    ''' (gf_IsInEvalMode). On success gp_OpenUserSession opens the user's session and True comes
    ''' back; pEvalMsg then carries the evaluation notice, if any. On failure pStatusMsg tells
    ''' why, or pEvalMsg holds the subscription message that sends Default.aspx to the licence page.
    ''' </summary>
    Public Function gf_LoginValidateCode(ByVal pUserName As String, ByVal pPassword As String, ByRef pEvalMsg As String, ByRef pStatusMsg As String) As Boolean
        pEvalMsg = ""
        pStatusMsg = ""
        If (pUserName & "").Trim = "" Then
            pStatusMsg = "Please enter your user name."
            Return False
        End If

        Dim ldt_User As New DataTable
        Using lo_Cmd As New SqlClient.SqlCommand("SELECT user_id, is_active, status, is_licensed FROM [user_table] WHERE user_logon = @user_logon AND user_password = @user_password AND (is_deleted = 0 OR is_deleted IS NULL);", _
                                                  CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            lo_Cmd.Parameters.AddWithValue("@user_logon", pUserName.Trim.Replace("''", "'"))
            lo_Cmd.Parameters.AddWithValue("@user_password", (pPassword & "").Replace("''", "'"))
            Using lo_DA As New SqlClient.SqlDataAdapter(lo_Cmd)
                lo_DA.Fill(ldt_User)
            End Using
        End Using
        If ldt_User.Rows.Count = 0 Then
            pStatusMsg = "Invalid user name or password."
            Return False
        End If
        Dim lo_Row As DataRow = ldt_User.Rows(0)
        If Val(lo_Row("is_active") & "") = 0 OrElse (lo_Row("status") & "") <> "Active" Then
            pStatusMsg = "Your user account is not active. Please contact your administrator."
            Return False
        End If
        If Val(lo_Row("is_licensed") & "") = 0 Then
            pStatusMsg = "You are not a licensed " & gs_ProductMode & " user. Please contact your administrator."
            Return False
        End If

        Dim ls_SubscriptionMsg As String = ""
        If gf_IsInEvalMode(pEvalMsg, ls_SubscriptionMsg) Then
            If ls_SubscriptionMsg <> "" Then
                pEvalMsg = ls_SubscriptionMsg
                Return False
            End If
        ElseIf Not gf_ValidatePaidUserLicenseCount(pStatusMsg) Then
            Return False
        End If

        gp_OpenUserSession(lo_Row("user_id").ToString)
        Return True
    End Function

    ''' <summary>
    ''' True when the company runs without a valid licence key: during a running evaluation
    ''' (pEvalMsg tells so) and once it is over or cannot be validated (pEvalMsg, and
    ''' pSubscriptionMsg with the text that sends the login to the licence page). False when
    ''' the key is valid or the product is registered. The native licensing library decides
    ''' (TimeLockRegLic).
    ''' </summary>
    Public Function gf_IsInEvalMode(ByRef pEvalMsg As String, ByRef pSubscriptionMsg As String) As Boolean
        pEvalMsg = ""
        pSubscriptionMsg = ""
        Dim lo_Cn As SqlClient.SqlConnection = CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection)
        Dim ls_CoName As String = gf_ExecuteQueryScalar("SELECT company_name FROM ol_client;", lo_Cn)
        Dim ls_ProdCode As String = "AO2014"
        Dim ls_ProdName As String = "ElriTec2014"
        If gs_ProductMode.ToUpper = "ENGINEEROFFICE" Then
            ls_ProdCode = "EO2014"
            ls_ProdName = "EngineerOffice2014"
        End If

        If TimeLockRegLic.gf_CheckLicensing(lo_Cn, ls_CoName, ls_ProdCode, ls_ProdName, "2014V150") = 0 Then Return False
        Select Case TimeLockRegLic.gf_CheckTimeLock(ls_CoName, ls_ProdCode, ls_ProdName, "2014V150")
            Case 0
                Return False
            Case 999, 1000
                If TimeLockRegLic.gvi_NumOfPaidUsers = 0 Then TimeLockRegLic.gvi_NumOfPaidUsers = 5
                pEvalMsg = "You are using an evaluation copy of " & gs_ProductMode & "."
            Case Else
                pEvalMsg = "The evaluation period of " & gs_ProductMode & " has ended."
                pSubscriptionMsg = "Application is unable to validate your subscription.\n\nPlease enter a valid license key, or contact us at " & _
                                   HttpContext.Current.Session("PhoneNo") & " or " & HttpContext.Current.Session("Email") & "."
        End Select
        Return True
    End Function

    ''' <summary>
    ''' False, with pErrMsg, when more users are marked as licensed than the licence key allows
    ''' (TimeLockRegLic.gvi_NumOfPaidUsers; 0 is no known limit).
    ''' </summary>
    Public Function gf_ValidatePaidUserLicenseCount(ByRef pErrMsg As String) As Boolean
        pErrMsg = ""
        If TimeLockRegLic.gvi_NumOfPaidUsers <= 0 Then Return True
        Dim ls_Count As String = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM [user_table] WHERE is_licensed <> 0;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        If Val(ls_Count) <= TimeLockRegLic.gvi_NumOfPaidUsers Then Return True
        pErrMsg = "Number of authorized users: " & CStr(TimeLockRegLic.gvi_NumOfPaidUsers) & vbCrLf
        pErrMsg += "Number of Users Marked as " & gs_ProductMode & " Users: " & ls_Count & vbCrLf
        pErrMsg += "Please mark fewer users as licensed, or enter a license key for more users."
        Return False
    End Function

    '**--Start of first encryption Code

    Function gf_crypt(ByVal Action As String, ByVal Key As String, _
       ByVal Src As String, Optional ByVal doReverseCheck As Boolean = True) As Object

        ' -- ' First encryption Code ; MultiUser(5039) Win and SQL version.
        ' --Fixed the problem of mismatch crypted passwords for .mdb and .ldb files
        ' --for ranges 1-9 (nested range 0-11),100-999 (nested range 0-116) & 10000-
        ' --For any .mdb, when stored directly to a new text file(frmOpen.vb; Setting.ini),
        ' --In ASCII, [removing repeated NULL chars(NewLine chars)] even .ldb file(s) work fine...
        Dim i As Short
        Dim j As Short
        Dim k As Short
        Dim KeyLen As Short
        Dim Offset As Short
        Dim Tmp As String
        Dim Result As String = String.Empty

        Tmp = Src

        KeyLen = Key.Length 'Len(Key)

        If Action = "E" Then
            Randomize()
            Offset = Rnd() * 10000 Mod 255 + 1 ' Get the offset
            Result = Hex(Offset) ' Convert it to a Hex

            For i = 1 To Len(Src)
                j = (Asc(Mid(Src, i, 1)) + Offset) Mod 255
                If k < KeyLen Then
                    k = k + 1
                Else
                    k = 1
                End If
                j = j Xor Asc(Mid(Key, k, 1))
                Result = Result & Hex(j) ' Append encrypted char
                Offset = j ' New offset for next round
            Next
        Else
            ' This is the decrypt part

            Offset = Val("&H" & Left(Src, 2))

            For i = 3 To Len(Src) Step 2
                j = Val("&H" & Trim(Mid(Src, i, 2)))
                If k < KeyLen Then
                    k = k + 1
                Else
                    k = 1
                End If
                Dim tempResult As Short = j Xor Asc(Mid(Key, k, 1))

                If tempResult <= Offset Then
                    tempResult = 255 + tempResult - Offset
                Else
                    tempResult = tempResult - Offset
                End If

                Result = Result & Chr(tempResult)
                Offset = j
            Next
        End If
        Return Result

    End Function

    'Pass the original mdb Password into this function to get a properly encrypted password stream for
    'Storing as a fake password hidden in the set info file(we do not store clear text passwords!).
    Public Function DoEncrypt(ByVal StringPassed As String) As String
        'Checks the sub routine that encrypts the password to make sure that the
        'mdb password sub encrypt can not have a null character in it which will truncate
        'the encrypted value at the call from VB6 file open command when it encounters a null character

        'Counter will limit the number of times we run to find a null free encrypted string
        Dim counter As Integer

        'StringPassed is the original password.
        'EncryptedPassword will hold the encrypted password, which does not have any NULL
        'characters in it.
        'PlainTextPassword will hold the plain text value of the encrypted password for
        'testing purposes only.
        Dim EncryptedPassword As String = ""
        Dim PlainTextPassword As String = ""

        If StringPassed Is Nothing Then StringPassed = ""  'Go report a blank instead of crashing

        'Loop until a NULL Free encryption is found or 100 tries has occurred.
        For counter = 0 To 100
            'We know the outcome of DoEncrypt if the original password has
            'a NULL encrypted in it, so we will ignore this result and run
            'DoEncrypt again looking for a result with no NULL characters in it.
            EncryptedPassword = gf_crypt("E", "BRINOMEX", StringPassed)
            EncryptedPassword = EncryptedPassword.Replace(Chr(0), "")

            'PlainTextPassword is only used to verify that the pw has encrypted and decrypted back
            'to what it should be and SHOULD NEVER be used any where else in the code!!!
            PlainTextPassword = gf_crypt("D", "BRINOMEX", EncryptedPassword)
            PlainTextPassword = PlainTextPassword.Replace(Chr(0), "")

            If PlainTextPassword = StringPassed Then 'A clean loop has been found so get out of here with the results
                Return EncryptedPassword
            End If
        Next

        Return EncryptedPassword 'If we broke out of the loop finally then no good encrypted password free of NULL characters have been established
    End Function

    'Pass a fake password stored in the setInfo.mdb file in here and the real password of the original .mdb for that set
    'info file will be returned by this function in clear text!
    Public Function DoDecrypt(ByVal StringPassed As String) As String
        'Checks the sub routine that encrypts the password to make sure that the
        'mdb password sub encrypt can not have a null character in it which will truncate
        'the encrypted value at the call from VB6 file open command when it encounters a null character

        If StringPassed Is Nothing Then StringPassed = ""

        'Counter will limit the number of times we run to find a null free encrypted string
        Dim counter As Integer

        'EncryptedPassword will hold the fake password from the set info file, which does not have any NULL
        'characters in it and is actually the encrypted value of the original password.
        'PlainTextPassword will hold the plain text value of the original password from the fake password.
        Dim EncryptedPassword As String = ""
        Dim PlainTextPassword As String = ""

        'Loop until a NULL Free decryption is found or 100 tries has occurred.
        For counter = 0 To 100
            'We know the outcome of DoEncrypt if the original password has
            'a NULL encrypted in it, so we will ignore this result and run
            'DoEncrypt again looking for a result with no NULL characters in it.
            PlainTextPassword = gf_crypt("D", "BRINOMEX", StringPassed)
            PlainTextPassword = PlainTextPassword.Replace(Chr(0), "")

            'PlainTextPassword is only used to verify that the pw has encrypted and decrypted back
            'to what it should be and SHOULD NEVER be used any where else in the code!!!
            EncryptedPassword = gf_crypt("E", "BRINOMEX", PlainTextPassword)
            EncryptedPassword = EncryptedPassword.Replace(Chr(0), "")

            If PlainTextPassword = gf_crypt("D", "BRINOMEX", EncryptedPassword) Then 'A clean loop has been found so get out of here with the results
                Return PlainTextPassword
            End If
        Next

        Return PlainTextPassword 'If we broke out of the loop finally then no good encrypted password free of NULL characters has been established
    End Function

    ''' <summary>
    ''' HOST mode: the hosting portal's sealed MagicString. Its scheme belongs to the portal, which
    ''' is not part of this project (host mode stays off), so nothing is decoded and "" comes back:
    ''' the host-mode start then finds no DBID/SID.
    ''' </summary>
    Public Function DoDecryptSafeMode(ByVal pValue As String) As String
        Return ""
    End Function

#End Region

End Module
