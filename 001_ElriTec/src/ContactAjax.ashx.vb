Imports System.Web.SessionState
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Resources

''' <summary>
''' Handles the contact page's AJAX calls. ProcessRequest picks a handler from the "operation" query
''' string value. Each handler reads form fields and session values, builds SQL against the
''' connection in Session("cnGlobal"), and writes a plain-text or JSON string back. Implementing
''' IRequiresSessionState is what makes context.Session usable here. Most handlers catch every
''' exception and write an empty string (or "false"), so the client always receives a body.
''' </summary>
Public Class ContactAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

#Region "Public Variable"
    ''' <summary>
    ''' Set by ProcessRequest just before calling saveContactActiveInactive, which reads it to
    ''' choose between its active/inactive branch and its checkbox branch.
    ''' </summary>
    Dim ls_FunctionName As String
#End Region

    ''' <summary>
    ''' The match ignores case because of ToUpper, so "saveNewContactName" matches
    ''' SAVENEWCONTACTNAME. An unknown operation writes nothing. A request with no "operation" value
    ''' throws from ToUpper, because this method has no Try block.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        'Here we will call the different functions depending on the opertaion passed in the querystring
        If context.Request.QueryString("operation").ToUpper = "SAVECONTACTACTIVEINACTIVE" Then
            ls_FunctionName = "saveContactActiveInactive"
            saveContactActiveInactive(context)
        ElseIf context.Request.QueryString("operation").ToUpper = "SAVECONTACTBILLINGCHECKBOX" Then
            ls_FunctionName = "saveContactBillingCheckbox"
            ' Both flag operations share one method; the ls_FunctionName value set on the previous
            ' line decides which part of it runs.
            saveContactActiveInactive(context)
        ElseIf context.Request.QueryString("operation").ToUpper = "SAVENEWCONTACTNAME" Then
            ls_FunctionName = "SaveNewContactName"
            SaveNewContactName(context)
        ElseIf context.Request.QueryString("operation").ToUpper = "RENAMEADDRESSTAB" Then
            RenameAddressTab(context)
        ElseIf context.Request.QueryString("operation").ToUpper = "SWAPADDRESSTABS" Then
            SwapAddressTabs(context)
        ElseIf context.Request.QueryString("operation").ToUpper = "CHECKFORDEFAULTTABNAMES" Then
            CheckForDefaultTabNames(context)
        ElseIf context.Request.QueryString("operation").ToUpper = "CANDELETETAB" Then
            CanDeleteTab(context)
        ElseIf context.Request.QueryString("operation").ToUpper = "GETNEWCOMMUNICATIONTYPE" Then
            GetNewCommunicationType(context)
        End If
    End Sub

    'Doubles the single quotes of a value that is placed inside a quoted SQL literal
    Private Shared Function SqlText(ByVal value As String) As String
        ' Nothing passes through unchanged, so concatenating it between quotes produces an empty
        ' SQL literal ''.
        If value Is Nothing Then
            Return Nothing
        End If
        ' For example, O'Brien becomes O''Brien, which SQL Server reads back as O'Brien inside a
        ' quoted literal.
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Replies with {"URL":...,"System_ID":...} for the chosen communication type. On any failure
    ''' it writes nothing, because the Catch block is empty.
    ''' </summary>
    Protected Sub GetNewCommunicationType(ByVal context As HttpContext)
        Try
            Dim sContactId As String = context.Session("ContactId")
            Dim sCommunicationTypeId As String = context.Request.Form("Communication_type")
            Dim sImageName, sCleanImageName As String
            Dim iImageType As Integer
            Dim sSystemTypeId As String

            ' item_image holds a number that is used below as a value of the Image_Type_Vale enum.
            sImageName = gf_ExecuteQueryScalar("Select item_image FROM pref_communication_types where communication_type_id='" & SqlText(sCommunicationTypeId) & "'", HttpContext.Current.Session("cnGlobal"))

            ' An image value that is blank after removing "&nbsp;" maps to 0. Otherwise the string
            ' is converted implicitly, e.g. "3" becomes 3; text that is not numeric throws.
            iImageType = IIf(sImageName.Replace("&nbsp;", "") & "" = "", 0, sImageName)
            ' The enum member name becomes the file name, with "__" turned into ".", e.g. a member
            ' x__gif yields ../images/x.gif. A number with no member makes GetName return Nothing,
            ' and Replace then throws.
            sCleanImageName = "../images/" & [Enum].GetName(GetType(pref_communication_types.Image_Type_Vale), iImageType).Replace("__", ".")
            ' The system type comes from the DataTable cached in Session("CommunicationDD"), not
            ' from the database. If no row matches, indexing (0) throws.
            sSystemTypeId = CType(HttpContext.Current.Session("CommunicationDD"), DataTable).Select("communication_type_id ='" & SqlText(sCommunicationTypeId) & "'")(0).Item("system_type_id").ToString()
            Dim RetVal As String = ""
            ' JavaScriptStringEncode escapes quotes and backslashes so the values cannot break the
            ' hand-built JSON.
            RetVal = "{" & """URL"":" & """" & HttpUtility.JavaScriptStringEncode(sCleanImageName) & """," & """System_ID"":" & """" & HttpUtility.JavaScriptStringEncode(sSystemTypeId) & """}"
            context.Response.Write(RetVal)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes the new tab name, then reads it back, so the client shows the value as stored in the
    ''' database.
    ''' </summary>
    Protected Sub RenameAddressTab(ByVal context As HttpContext)
        Try
            Dim RetVal As String = ""
            Dim LsContactId As String = context.Request.Form("ContactId")
            Dim sAddressId As String = context.Request.Form("adressid")
            Dim sTabName As String = context.Request.Form("tab_name")
            RetVal = "UPDATE address SET tab_name='" & SqlText(sTabName) & "' WHERE address_id='" & SqlText(sAddressId) & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), RetVal)
            RetVal = "Select tab_name FROM address WHERE address_id='" & SqlText(sAddressId) & "'"
            context.Response.Write(gf_ExecuteQueryScalar(RetVal, HttpContext.Current.Session("cnGlobal")))
        Catch ex As Exception
            context.Response.Write("")
        End Try
    End Sub

    Protected Sub SwapAddressTabs(ByVal context As HttpContext)
        Try
            Dim RetVal As String = ""
            ' Tabs is a "#"-separated list of name/id pairs, e.g. "Home#A1#Work#B2".
            Dim AddressTabs() As String = context.Request.Form("Tabs").Split("#"c)
            Dim LsContactId As String = context.Request.Form("ContactId")
            Dim nt As Integer = 1
            Dim i As Integer
            Dim b = ""
            ' Step 2 visits each pair, and only the odd positions (ids) are used. With the example
            ' above, A1 gets tab_number 1 and B2 gets 2. With an odd element count, AddressTabs(i
            ' + 1) goes out of range; updates already run stay applied, and "" is written.
            For i = 0 To AddressTabs.Length - 1 Step 2
                ' The contact_id condition limits each update to addresses of this contact.
                RetVal = "UPDATE address SET tab_number='" & nt.ToString & "' WHERE contact_id='" & SqlText(LsContactId) & "' AND address_id='" & SqlText(AddressTabs(i + 1).ToString.Trim) & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), RetVal)
                nt = nt + 1
            Next
            ' Re-reads the names in their new order, so the client can redraw the tabs from the
            ' stored sequence.
            RetVal = "Select tab_name FROM address WHERE contact_id='" & SqlText(LsContactId) & "' ORDER BY tab_number"
            For Each dtRow As DataRow In gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), RetVal).Rows
                ' Blank names are skipped when joining, e.g. rows "Work", "", "Home" produce
                ' "Work#Home".
                If Not dtRow("tab_name").ToString.Trim = "" Then
                    If b = "" Then
                        b = dtRow("tab_name")
                    Else
                        b = b & "#" & dtRow("tab_name")
                    End If
                End If
            Next
            context.Response.Write(b.Trim)
        Catch ex As Exception
            context.Response.Write("")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the default tab names not yet used by the contact's addresses, as JSON.
    ''' </summary>
    Protected Sub CheckForDefaultTabNames(ByVal context As HttpContext)
        Try
            Dim strSQL As String
            Dim SourceAddressTable As DataTable
            Dim retVal As String
            Dim LsContactId As String = ""
            Dim li_contactid As Integer = 0
            strSQL = ""
            LsContactId = context.Request.Form("ContactId")
            retVal = ""
            ' The test is true whenever the ContactId field is present, even when empty. Nothing &
            ' "" gives "", so the Else branch runs only when the field is absent.
            If Not LsContactId Is Nothing OrElse "" & LsContactId & "" <> "" Then
                ' Takes descriptions from value list 19 for the session's client, excluding blank
                ' ones and those already used as this contact's tab_name. A stored tab_name of
                ' 'undefined' is compared as '', and a blank description is output as 'undefined'.
                strSQL = "SELECT DISTINCT " & "" & " Case WHEN convert(varchar(100),[value_lists_values].description)='' THEN 'undefined' ELSE convert(varchar(100),[value_lists_values].description) END  AS tab_name"
                strSQL = strSQL & " from  [value_lists_values] where vl_id=19 AND "
                strSQL = strSQL & "convert(varchar(100),[value_lists_values].description ) NOT IN "
                strSQL = strSQL & "(SELECT Case WHEN convert(varchar(100),tab_name)='undefined' THEN '' Else convert(varchar(100),tab_name)  END  from address"
                strSQL = strSQL & " where contact_id = '" & SqlText(LsContactId.ToString()) & "') and ol_client_id = " & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND description <> '';"
            Else
                ' With no contact, it offers pref_address_tab descriptions that no address at all
                ' uses as a tab name.
                strSQL = "SELECT DISTINCT " & "" & " convert(varchar(100),[pref_address_tab].description) AS tab_name"
                strSQL = strSQL & " from  [pref_address_tab] WHERE convert(varchar(100),[pref_address_tab].description ) NOT IN (SELECT convert(varchar(100),tab_name) from address) "
            End If
            SourceAddressTable = gf_GetDataTable(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL, 0, 4, HttpContext.Current.Session("MaximumRecords"), True)
            context.Response.ContentType = "application/json"
            ' Output is {"valuesLeft":"false"} when empty. Otherwise names are keyed by row index,
            ' e.g. {"valuesLeft":"true","0":"Home","1":"Work"}.
            If SourceAddressTable.Rows.Count <= 0 Then
                retVal = "{" & """valuesLeft"":""false""}"
            Else
                retVal = "{" & """valuesLeft"":""true"""
                For li_contactid = 0 To SourceAddressTable.Rows.Count - 1
                    retVal = retVal & "," & """" & li_contactid.ToString() & """:""" & HttpUtility.JavaScriptStringEncode(SourceAddressTable.Rows(li_contactid)("tab_name").ToString()) & """"
                Next
                retVal = retVal & "}"
            End If
            context.Response.Write(retVal)
        Catch ex As Exception
            context.Response.Write("")
        End Try
    End Sub

    ''' <summary>
    ''' Replies {"canDelete":"yes"} or {"canDelete":"no"}. A non-billing address can always be
    ''' deleted. A billing address can be deleted only if the contact has no invoice rows and no
    ''' transaction_table rows.
    ''' </summary>
    Protected Sub CanDeleteTab(ByVal context As HttpContext)
        Try
            Dim retVal As String = ""
            Dim billingFlag As String = ""
            Dim LsContactId As String = context.Request.Form("ContactId")
            Dim sAddressId As String = context.Request.Form("AddressId")
            Dim countInvoices As String = ""
            retVal = ""
            ' When AddressId is missing, sAddressId.ToString throws and the Catch writes "".
            If Not LsContactId Is Nothing OrElse "" & LsContactId & "" <> "" Then
                retVal = "Select billing_flag from address where contact_id='" & SqlText(LsContactId.ToString()) & "' and address_id='" & SqlText(sAddressId.ToString()) & "'"
            End If
            billingFlag = Convert.ToString(gf_ExecuteQueryScalar(retVal, HttpContext.Current.Session("cnGlobal")))
            ' Any flag other than "1", including "" for a null result, counts as non-billing.
            If billingFlag <> "1" Then
                'Not a billing address, so it can be deleted
                retVal = ("{" & """canDelete"":""yes""}")
                context.Response.Write(retVal)
                Exit Sub
            End If

            ' Check if contact is has any link in invoice/Transaction table

            retVal = "SELECT COUNT(contact_id) FROM invoice WHERE contact_id='" & SqlText(LsContactId) & "'"
            countInvoices = gf_ExecuteQueryScalar(retVal, HttpContext.Current.Session("cnGlobal"))
            If Not countInvoices = "" Then
                ' -(IsNumeric(x)) is 1 for numeric text and 0 otherwise. Comparing with False (0)
                ' and negating lets only numeric counts continue, e.g. "2" goes on and "abc" falls
                ' through to "no".
                If Not -(IsNumeric(countInvoices)) = False Then
                    If CInt(countInvoices) = 0 Then
                        '' Check if contact is linked in Transaction_table
                        retVal = "SELECT COUNT(contact_id) FROM transaction_table WHERE contact_id='" & SqlText(LsContactId) & "'"
                        countInvoices = gf_ExecuteQueryScalar(retVal, HttpContext.Current.Session("cnGlobal"))
                        ' Here the transaction count is converted without the numeric check
                        ' applied to the invoice count.
                        If Not CInt(countInvoices) = 0 Then
                            ' Contact is linked in Transaction_Table, => cannot delete
                            retVal = ("{" & """canDelete"":""no""}")
                            context.Response.Write(retVal)
                            Exit Sub
                        Else
                            ' Contact is not linked in Transaction_Table, => can delete
                            retVal = ("{" & """canDelete"":""yes""}")
                            context.Response.Write(retVal)
                            Exit Sub
                        End If

                    Else
                        ' Contact is linked in Invoices-> cannot delete
                        retVal = ("{" & """canDelete"":""no""}")
                        context.Response.Write(retVal)
                        Exit Sub
                    End If
                End If

            End If
            ' Reached when the invoice count is empty or not numeric, so the answer defaults to
            ' "no".
            retVal = ("{" & """canDelete"":""no""}")
            context.Response.Write(retVal)
        Catch ex As Exception
            context.Response.Write("")
        End Try
    End Sub

    ''' <summary>
    ''' With IsSave it updates the contact's name fields; in every case it then returns the stored
    ''' name parts.
    ''' </summary>
    Protected Sub SaveNewContactName(ByVal context As HttpContext)
        Try
            Dim RetVal As String = ""
            Dim LsContactId As String = context.Request.Form("hiddenContactId")
            Dim CFN As String = context.Request.Form("CFN")
            Dim CMI As String = context.Request.Form("CMI")
            Dim CLN As String = context.Request.Form("CLN")
            ' The implicit conversion accepts text such as "true"/"false"; text it cannot convert
            ' throws, and "" is written.
            Dim IsSave As Boolean = context.Request.Form("IsSave")
            Dim CLC_Display As String = context.Request.Form("Clc_Name")
            If IsSave Then
                ' The N prefix keeps Unicode literals. contact_name joins the three parts with
                ' single spaces, so an empty middle initial gives two spaces, e.g. "Ann  Lee".
                RetVal = "UPDATE Contact SET first_name = N'" & SqlText(CFN) & "',middle_initial = N'" & SqlText(CMI) & "',last_name = N'" & SqlText(CLN) & "', clc_contact_name_display = N'" & SqlText(CLC_Display) & "',contact_name = N'" & SqlText(CFN) & " " & SqlText(CMI) & " " & SqlText(CLN) & "' WHERE contact_id='" & SqlText(LsContactId) & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), RetVal)

                ' Keeps the linked user's display name in step with the contact, using first and
                ' last name only.
                RetVal = "UPDATE user_table SET clc_user_name = N'" & SqlText(CFN) & "' + ' ' + N'" & SqlText(CLN) & "' WHERE contact_id='" & SqlText(LsContactId) & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), RetVal)
            End If
            ' Returns "first|middle|last" with nulls as empty parts. Load mode adds a
            ' "FillDialog|" prefix, e.g. "FillDialog|Ann||Lee", so the client can tell a load
            ' reply from a save reply.
            RetVal = "select ISNULL(first_name,'') + '|' + ISNULL(middle_initial,'') + '|' + ISNULL(last_name,'') as Name from Contact WHERE contact_id='" & SqlText(LsContactId) & "'"
            If Not IsSave Then
                context.Response.Write("FillDialog|" & gf_ExecuteQueryScalar(RetVal, HttpContext.Current.Session("cnGlobal")))
            Else
                context.Response.Write(gf_ExecuteQueryScalar(RetVal, HttpContext.Current.Session("cnGlobal")))
            End If
        Catch ex As Exception
            context.Response.Write("")
        End Try
    End Sub

    ''' <summary>
    ''' Serves both SAVECONTACTACTIVEINACTIVE and SAVECONTACTBILLINGCHECKBOX. It writes "true" when
    ''' all steps finish and "false" on any exception; statements that already ran stay applied.
    ''' </summary>
    Protected Sub saveContactActiveInactive(ByVal context As HttpContext)
        Dim ls_retVal As String = ""

        Try
            context.Response.ContentType = "text/plain"
            Dim LsContactId As String = context.Request.Form("hiddenContactId")
            ' Guid.Parse throws on a missing or malformed id, so the request ends with "false"
            ' before any write.
            Dim conAdd As New Contact(System.Guid.Parse(LsContactId))
            Dim objTempAddressDetailsObj As New ContactAddressdetails
            conAdd.contact_id = System.Guid.Parse(LsContactId)
            objTempAddressDetailsObj.contact_id = System.Guid.Parse(LsContactId)
            ' Mid is 1-based and takes only the third character, e.g. "tab2" gives "2" and "tab12"
            ' gives "1". A value shorter than three characters gives "", which skips the
            ' address-level update below.
            Dim slectedtab As String = Mid(context.Request.Form("selectedtab"), 3, 1)
            If Not slectedtab = "" Then
                objTempAddressDetailsObj.tab_number = CType(slectedtab, Integer) ' fetches tab number from the tab and asign it to the address to update billing and directory flag
            End If
            ls_retVal = ""

            If Me.ls_FunctionName = "saveContactActiveInactive" Then
                ' Activating links the contact to the current session user and client in
                ' user_contact; deactivating removes that link.
                If CBool(context.Request.Form("clc_flag_active")) Then
                    conAdd.clc_flag_active = 1
                    'When Contact is Make Active Then Insert Values  into Table User_Contact
                    ls_retVal = "INSERT INTO user_contact (user_contact_id,contact_id, user_id,ol_client_id) VALUES (NEWID(), '" & LsContactId & "', '" & HttpContext.Current.Session("gs_user_id") & "', '" & HttpContext.Current.Session("gs_ol_client") & "')"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_retVal)

                Else
                    conAdd.clc_flag_active = 0
                    'When Contact is InActive Then Delete Values from Table User_Contact
                    ls_retVal = "DELETE FROM user_contact WHERE contact_id = '" & LsContactId & "' AND user_id = '" & HttpContext.Current.Session("gs_user_id") & "'AND ol_client_id = '" & HttpContext.Current.Session("gs_ol_client") & "'"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_retVal)
                End If
            End If

            If Me.ls_FunctionName = "saveContactBillingCheckbox" Then
                Select Case context.Request.Form("ObjId")
                    Case "chkBilling"
                        ' The left join counts one row per invoice/transaction match, but only
                        ' zero versus non-zero is used below. When the count is non-zero,
                        ' clc_flag_billing is left unchanged.
                        ls_retVal = "SELECT COUNT(I.contact_id) FROM invoice I LEFT JOIN transaction_table T ON I.contact_id=T.contact_id WHERE I.contact_id='" & LsContactId & "'"
                        ls_retVal = gf_ExecuteQueryScalar(ls_retVal, HttpContext.Current.Session("cnGlobal"))
                        If CBool(context.Request.Form("objFlag")) Then ''If Billing Flag is Checked
                            If (CInt(ls_retVal) = 0) Then ''If No. of Invoices for this contact is zero
                                'Then set billing flag as yellow 
                                conAdd.clc_flag_billing = "yellow"
                            End If
                            objTempAddressDetailsObj.billing_flag = 1
                            conAdd.Update()
                        Else
                            If (CInt(ls_retVal) = 0) Then ''If No. of Invoices for this contact is zero
                                'Then set billing flag as white
                                conAdd.clc_flag_billing = "white"
                            End If
                            objTempAddressDetailsObj.billing_flag = 0
                            conAdd.Update()
                        End If
                    Case "chkDirectory"
                        If CBool(context.Request.Form("objFlag")) Then
                            objTempAddressDetailsObj.directory_flag = 1 ''If Directory Flag is Checked
                            conAdd.Update()
                        Else
                            objTempAddressDetailsObj.directory_flag = 0 ''If Directory Flag is Not Checked
                            conAdd.Update()
                        End If
                    Case "chkMailing"
                        If CBool(context.Request.Form("objFlag")) Then
                            objTempAddressDetailsObj.mailing_flag = 1 ''If mailing Flag is Checked
                            conAdd.Update()
                        Else
                            objTempAddressDetailsObj.mailing_flag = 0 ''If mailing Flag is Not Checked
                            conAdd.Update()
                        End If
                    Case "chkSync"

                        If CBool(context.Request.Form("objFlag")) Then
                            objTempAddressDetailsObj.sync_flag = 1 ''If Sync Flag is Checked
                            conAdd.Update()
                        Else
                            objTempAddressDetailsObj.sync_flag = 0 ''If Sync Flag is Not Checked
                            conAdd.Update()
                        End If


                End Select


            End If

            ' Saves the contact once more after both branches; in the active/inactive path, this
            ' is the call that stores clc_flag_active.
            conAdd.Update()
            ' The address flag is written per contact and tab number, using the value chosen in
            ' the Select Case above; an unrecognised ObjId writes nothing here.
            If Not slectedtab = "" Then
                Dim objIdType As String = context.Request.Form("ObjId")
                If objIdType = "chkBilling" Then
                    'Billing Flag is Updated to the address table
                    objTempAddressDetailsObj.Update_AddressBillingFlag(objTempAddressDetailsObj.contact_id, objTempAddressDetailsObj.tab_number, objTempAddressDetailsObj.billing_flag)
                ElseIf objIdType = "chkDirectory" Then
                    'Directory Flag is Updated to the address table
                    objTempAddressDetailsObj.Update_AddressDirectoryFlag(objTempAddressDetailsObj.contact_id, objTempAddressDetailsObj.tab_number, objTempAddressDetailsObj.directory_flag)

                ElseIf objIdType = "chkMailing" Then
                    'mailing Flag is Updated to the address table
                    objTempAddressDetailsObj.Update_AddressMailingFlag(objTempAddressDetailsObj.contact_id, objTempAddressDetailsObj.tab_number, objTempAddressDetailsObj.mailing_flag)
                ElseIf objIdType = "chkSync" Then
                    'Sync Flag is Updated to the address table
                    objTempAddressDetailsObj.Update_AddressSyncFlag(objTempAddressDetailsObj.contact_id, objTempAddressDetailsObj.tab_number, objTempAddressDetailsObj.sync_flag)
                End If
            End If

            context.Response.Write("true")
        Catch ex As Exception
            context.Response.Write("false")
        End Try
    End Sub

    ''' <summary>
    ''' Returning False makes ASP.NET use a new handler instance for each request, so
    ''' ls_FunctionName is never shared between requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
