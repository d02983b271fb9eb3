Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ContactEdit
    Inherits System.Web.UI.Page

    ' === Start Changes 2014.05.16 Common declaration

    Dim dt As DataTable = Nothing
    ''' <summary>
    ''' dt and dr are shared scratch slots that fp_GetTabs and fp_AfterRecordDelete overwrite with
    ''' their own query results. Their contents only mean something right after the method that last
    ''' filled them.
    ''' </summary>
    Dim dr As DataRow = Nothing
    ''' <summary>
    ''' Shared SQL text buffer reused by several methods. fp_GetAddressDetails and
    ''' fp_viewcontactdetails declare a local of the same name, so they do not touch this one.
    ''' </summary>
    Dim ls_SQL As String = ""
    ''' <summary>
    ''' Holds the last result of fp_viewcontactdetails or fp_GetAddressDetails, and Page_Load reads
    ''' it right after fp_viewcontactdetails. It starts as a DataSet with no tables. If that query
    ''' throws before assigning it, Tables.Count stays 0 and Page_Load takes the address-loading
    ''' branch instead of resetting the form.
    ''' </summary>
    Dim data_set As New DataSet

    ''' <summary>
    ''' A new instance is created at the start of each of the two methods that read data through it,
    ''' so no state carries over between calls.
    ''' </summary>
    Dim objSqlNative As SQLNative

    ''' <summary>
    ''' These fs_ fields buffer the address text boxes inside fp_SaveAddressDetails.
    ''' fp_saveaddressfields copies the boxes in, fp_ClearAddressFields blanks the boxes for the
    ''' other tabs, and fp_GetSavedAddressField restores them for the tab being saved. The page
    ''' object is created per request, so the buffer does not outlive one save.
    ''' </summary>
    Dim fs_companies As String = ""
    Dim fs_salutation As String = ""
    Dim fs_firstname As String = ""
    Dim fs_middlename As String = ""
    Dim fs_lastname As String = ""
    Dim fs_address1 As String = ""
    Dim fs_address2 As String = ""
    Dim fs_city As String = ""
    Dim fs_state As String = ""
    Dim fs_country As String = ""
    ''' <summary>
    ''' Unlike the other buffers, this one has no initializer and stays Nothing until
    ''' fp_saveaddressfields runs. fp_GetSavedAddressField is only called after that.
    ''' </summary>
    Dim fs_zip As String
    ' === End Changes 2014.05.16 Common declaration

    ' === Start Changes 2014.05.16 Common subroutines

#Region " page events "

    ''' <summary>
    ''' Runs on every request. A first load opens the contact named in the query string, or a blank
    ''' form, and fills tabs, lists and communications. A full postback handles the map, sync and
    ''' print commands named in the posted event target. An async postback passes the event argument
    ''' to fp_DoTabOperations. The closing steps refresh the billing marker and the hidden id fields
    ''' whichever path ran.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A stored session ID that differs from the current one is treated as an expired session.
        ' The message is written and Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        hdnAOMode.Value = Session("Mode")

        ' HOST mode hides both sync check boxes. The mode is also mirrored into hdnAOMode for
        ' client script.
        If hdnAOMode.Value = "HOST" Then
            chkSync.Visible = False
            chkOutlook.Visible = False
        End If
        ' save constant values on page to be used in javascript
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            If Not Me.IsPostBack Then
                fp_SetMacSetting()
                ' When ContactId contains "?", only the part before the first "?" is kept. For
                ' example, "abc?x=1" gives "abc". Single quotes are doubled so the id can sit
                ' inside the quoted SQL literals built throughout this page.
                If Request.QueryString("ContactId") <> "" Then
                    If Request.QueryString("ContactId").Contains("?") Then
                        Dim words As String() = Request.QueryString("ContactId").Split(New Char() {"?"})
                        Me.ViewState("ContactId") = words(0).Replace("'", "''")
                    Else
                        Me.ViewState("ContactId") = Request.QueryString("ContactId").Replace("'", "''")
                    End If

                    ' The Session copy is what the map commands, the communication delete and
                    ' fp_DuplicateContact read. Most other methods use the ViewState copy.
                    Session("ContactId") = Me.ViewState("ContactId")


                    fp_viewcontactdetails(Me.ViewState("ContactId"))
                    ' A table with zero rows means the query ran but found no tab-1 address joined
                    ' to a contact row. The form is then reset as a new contact, which also clears
                    ' both ContactId copies.
                    If data_set.Tables.Count > 0 AndAlso data_set.Tables(0).Rows.Count = 0 Then
                        fp_NewContact()
                    Else

                        fp_GetAddressDetails("#t1")

                    End If
                Else
                    fp_NewContact()

                End If

                ' The cancel parameter carries the frame page to reopen and, after the first "@",
                ' the contact id. For example, "Contact_Event@abc" reopens the event frame and
                ' reloads contact "abc".
                If Request.QueryString("cancel") IsNot Nothing Then
                    If Request.QueryString("cancel") <> "" Then
                        fp_SelectTabOnSearchReturn()
                        If Request.QueryString("cancel").IndexOf("@") <> -1 Then
                            Me.ViewState("ContactId") = Request.QueryString("cancel").Substring((Request.QueryString("cancel").IndexOf("@")) + 1).Replace("'", "''")
                            Session("ContactId") = Me.ViewState("ContactId")
                            If Me.ViewState("ContactId") IsNot Nothing Then
                                If Me.ViewState("ContactId") <> "" Then
                                    fp_viewcontactdetails(Me.ViewState("ContactId"))
                                    fp_GetAddressDetails("#t1")

                                End If
                            End If
                        End If
                    End If

                End If

                ' These run after the contact is loaded because fp_GetTabs,
                ' fp_FillContactCommunication and the page-view log read ViewState ContactId.
                ' fp_FillContactCommunication also needs the address_id that fp_GetAddressDetails
                ' stored.
                fp_FillEnvelopesAndLabels()
                fp_GetTabs()
                ' A first load always marks tab 1 as selected, even when the cancel branch
                ' reopened another frame page.
                hdnSelectedTab.Value = "#t1"
                fp_GetDatForAjaxSearch()
                fp_getFormat()
                fp_FillContactCommunication()
                ' The side frame gets a page only when the product flavor name is not BASIC. HOST
                ' mode gets the log page and every other mode gets the documents page.
                If (TimeLockRegLic.gs_ProdFlavorFullName.ToUpper <> "BASIC") Then
                    If (HttpContext.Current.Session("Mode") = "HOST") Then
                        ifContact.Attributes.Add("src", "Contact_Log.aspx")
                    Else
                        ifContact.Attributes.Add("src", "Contact_Documents.aspx")

                    End If
                End If
                If Not Request.QueryString("PanelToShow") Is Nothing Then
                    ' PanelToShow and InnerLink are JavaScript-string encoded before being
                    ' embedded in the startup call.
                    Me.Page.ClientScript.RegisterStartupScript(GetType(ContactEdit), "Function Call", "<script language=Javascript> openContactDetils('" & HttpUtility.JavaScriptStringEncode(Request.QueryString("PanelToShow")) & "','" & HttpUtility.JavaScriptStringEncode(Request.QueryString("InnerLink")) & "'); </script>")
                End If
                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "EditContact", Me.ViewState("ContactId"))
            End If

            If Me.Page.IsPostBack Then

                If Not IsNothing(Request.Form(postEventSourceID)) Then
                    ' The tab name is picked from the "#"-joined hdnTabName by the last character
                    ' of hdnSelectedTab. For example, names "Home#Work" with "#t2" give val 2 and
                    ' arr(1) = "Work". A trailing "0" is treated as tab 1.
                    If Request.Form(postEventSourceID).Trim = "StreetMap" Or Request.Form(postEventSourceID).Trim = "Direction" Then
                        Dim arr As String() = hdnTabName.Value.Split("#")
                        Dim val As Integer
                        Dim strtabname As String
                        Dim strurel As String
                        If CInt(Right(hdnSelectedTab.Value, 1)) = 0 Then
                            val = 1
                        Else
                            val = Right(hdnSelectedTab.Value, 1)
                        End If

                        strtabname = arr(val - 1).ToString()
                        ' The map URL is built from the Session copy of the contact id, so an
                        ' unsaved contact gets only an alert.
                        If String.IsNullOrEmpty(Session("ContactId")) Then
                            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Alert", "alert('this contact is not saved in the database');", True)
                        Else
                            If Request.Form(postEventSourceID).Trim = "StreetMap" Then
                                strurel = gf_getMapURL(Session("ContactId"), "StreetMap", strtabname)
                                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "map", "window.open('" & strurel & "');", True)
                            Else
                                strurel = gf_getMapURL(Session("ContactId"), "Direction", strtabname)
                                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "map", "window.open('" & strurel & "');", True)
                            End If
                        End If
                    ElseIf Request.Form(postEventSourceID).Trim.ToUpper() = "SYNC" Then
                        Dim g As Guid
                        Dim id As String = Me.ViewState("ContactId")
                        ' Reloading happens only when the ViewState id parses as a GUID, so a
                        ' blank new form is left as it is. The reload uses the currently selected
                        ' tab rather than tab 1.
                        If Guid.TryParse(id, g) Then
                            fp_viewcontactdetails(Me.ViewState("ContactId"))
                            fp_GetAddressDetails(hdnSelectedTab.Value)
                            fp_FillContactCommunication()
                            If Not Request.QueryString("PanelToShow") Is Nothing Then
                                Me.Page.ClientScript.RegisterStartupScript(GetType(ContactEdit), "Function Call", "<script language=Javascript> openContactDetils('" & HttpUtility.JavaScriptStringEncode(Request.QueryString("PanelToShow")) & "','" & HttpUtility.JavaScriptStringEncode(Request.QueryString("InnerLink")) & "'); </script>")
                            End If
                        End If

                    ElseIf Request.Form(postEventSourceID).Trim = "imgEnvelope" Then
                        fp_PrintEnvelopesAndLabels("Envelope")
                    ElseIf Request.Form(postEventSourceID).Trim = "imgLabel" Then
                        fp_PrintEnvelopesAndLabels("Label")
                    End If
                End If

            End If

            ' Every async postback re-registers ReassignList and hands the posted event argument
            ' to fp_DoTabOperations, which does nothing when the argument is empty.
            If ScriptManager_Contact.IsInAsyncPostBack = True Then

                ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "", "javascript: ReassignList();", True)

                Dim sEventArguments As String = Request.Params(postEventArgumentID)
                fp_DoTabOperations(sEventArguments)
            End If
            ' This runs on every request. It calls ToString on ViewState ContactId, so when no
            ' contact is set the exception lands in the Catch below and the remaining lines of
            ' Page_Load do not run.
            fp_HasInvoicesTransactions()
            hdncurrentID.Value = Me.ViewState("ContactId")


            ' ContactListIDs is the "|."-joined list of ids that fp_SaveContact and
            ' fp_DuplicateContact append to. Without it, only the current id is published to the
            ' client.
            If Not Session("ContactListIDs") Is Nothing Then
                hdnIDcollection.Value = Session("ContactListIDs")
            Else
                hdnIDcollection.Value = Me.ViewState("ContactId")
            End If
            ' The address id posted back in hdnCurrentAddressID becomes ViewState address_id at
            ' the end of every request. That value is what the next save, communication insert or
            ' update uses.
            Me.ViewState("address_id") = hdnCurrentAddressID.Value.Replace("'", "''")

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Binds the label and envelope template dropdowns. Each value is the template path with "copy"
    ''' put in front of the file name by the SQL replace. For example, a path ending "\a.doc" with
    ''' file name "a.doc" becomes "...\copya.doc". fp_PrintEnvelopesAndLabels removes "copy" again
    ''' to find the source file.
    ''' </summary>
    Public Sub fp_FillEnvelopesAndLabels()
        Dim ls_sql As String
        Dim dt As DataTable
        ls_sql = "SELECT file_title,replace(file_unc_path,file_name,'copy' + file_name) as file_unc_path FROM pref_document_template WHERE is_label=1 AND parent_id IS NOT NULL ORDER BY file_title;"
        dt = New DataTable
        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        ' An empty or missing result skips binding and leaves the dropdown with whatever items it
        ' already had.
        If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
            ddLabel.DataSource = dt
            ddLabel.DataTextField = "file_title"
            ddLabel.DataValueField = "file_unc_path"
            ddLabel.DataBind()
        End If
        ls_sql = "SELECT file_title,replace(file_unc_path,file_name,'copy' + file_name)as file_unc_path FROM pref_document_template WHERE is_envelope=1 AND parent_id IS NOT NULL ORDER BY file_title;"
        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
            ddEnvelope.DataSource = dt
            ddEnvelope.DataTextField = "file_title"
            ddEnvelope.DataValueField = "file_unc_path"
            ddEnvelope.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Picks the frame page to reopen from the cancel parameter. The tests run in order and the
    ''' first matching substring wins. When nothing matches, an empty URL is passed to
    ''' openContactDetils.
    ''' </summary>
    Public Sub fp_SelectTabOnSearchReturn()

        Dim iFrameUrl As String = ""
        If Request.QueryString("cancel").Contains("Contact_Documents") Then
            iFrameUrl = "Contact_Documents.aspx"
        ElseIf Request.QueryString("cancel").Contains("Contact_Event") Then
            iFrameUrl = "Contact_Event.aspx"
        ElseIf Request.QueryString("cancel").Contains("Contact_Projects") Then
            iFrameUrl = "Contact_Projects.aspx"
        ElseIf Request.QueryString("cancel").Contains("Contact_Miscellaneous") Then
            iFrameUrl = "Contact_Miscellaneous.aspx"
        ElseIf Request.QueryString("cancel").Contains("Contact_Invoice") Then
            iFrameUrl = "Contact_Invoice.aspx"
        ElseIf Request.QueryString("cancel").Contains("Contact_Transaction") Then
            iFrameUrl = "Contact_Transaction.aspx"
        ElseIf Request.QueryString("cancel").Contains("Contact_Log") Then
            iFrameUrl = "Contact_Log.aspx"
            ' For the log page, the text after "^^" is kept in hdnLogTab. For example,
            ' "Contact_Log^^2" stores "2".
            If Request.QueryString("cancel").Contains("^^") Then
                Dim arrStr() As String = Split(Request.QueryString("cancel"), "^^")
                hdnLogTab.Value = arrStr(1)
            End If
        End If

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "setIframe", "javascript:openContactDetils('" & iFrameUrl & "');", True)

    End Sub

    Private Sub fp_SetMacSetting()
        chkOutlook.Text = Contact.gf_GetMACSetting()
    End Sub

    ''' <summary>
    ''' Sets Hidden_chkbilling for client script. It is "hasProject" when the project count is
    ''' exactly 1, "yes" when there are invoices, or no invoices but some transactions, and "no"
    ''' when there are neither. An empty invoice-count result leaves the field unchanged.
    ''' </summary>
    Private Sub fp_HasInvoicesTransactions()
        Dim iCount As String = ""
        Dim sSQL As String = "SELECT COUNT(contact_id) FROM project WHERE contact_id='" & Me.ViewState("ContactId").ToString + "'"
        ' Appending "" turns a Nothing result into "" so the string comparison below works.
        iCount = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal")) & ""


        ' Only a count of exactly "1" stops here. A count of 0 or of 2 or more falls through to
        ' the invoice check.
        If iCount = "1" Then
            Hidden_chkbilling.Value = "hasProject"
            Exit Sub
        End If
        sSQL = "SELECT COUNT(contact_id) FROM invoice WHERE contact_id='" & Me.ViewState("ContactId").ToString + "'"
        iCount = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
        If iCount = "" Then
            Exit Sub
        End If
        ' Worked case: 0 projects, 0 invoices and 3 transactions give "yes"; 0 of each give "no";
        ' 2 invoices give "yes" without reading transactions.
        If IsNumeric(iCount) AndAlso CInt(iCount) = 0 Then
            sSQL = "SELECT COUNT(contact_id) FROM transaction_table WHERE contact_id='" & Me.ViewState("ContactId") & "'"
            iCount = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))

            If CInt(iCount) = 0 Then
                Hidden_chkbilling.Value = "no"
            Else
                Hidden_chkbilling.Value = "yes"
            End If
            Exit Sub
        Else
            Hidden_chkbilling.Value = "yes"
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Loads four value lists by their vl_id into Session under the keys shown, each sorted by
    ''' description in descending order, for the page's search lookups.
    ''' </summary>
    Private Sub fp_GetDatForAjaxSearch()

        ls_SQL = "SELECT [description] as ID From [value_lists_values] WHERE vl_id= 8 ORDER BY description DESC;"
        Session("Contact_Salutation") = gf_GetDataTable(HttpContext.Current.Session("cnGlobal"), ls_SQL, 0, 4, Session("MaximumRecords"), True)

        ls_SQL = "SELECT [description] as ID From [value_lists_values] WHERE vl_id= 2 ORDER BY description DESC;"
        Session("Contact_Types") = gf_GetDataTable(HttpContext.Current.Session("cnGlobal"), ls_SQL, 0, 4, Session("MaximumRecords"), True)

        ls_SQL = "SELECT [description] as ID From [value_lists_values] WHERE vl_id= 10 ORDER BY description DESC;"
        Session("State") = gf_GetDataTable(HttpContext.Current.Session("cnGlobal"), ls_SQL, 0, 4, Session("MaximumRecords"), True)

        ls_SQL = "SELECT [description] as ID From [value_lists_values] WHERE vl_id= 11 ORDER BY description DESC;"
        Session("Country") = gf_GetDataTable(HttpContext.Current.Session("cnGlobal"), ls_SQL, 0, 4, Session("MaximumRecords"), True)

    End Sub

    Private Sub fp_AddAttributes()

    End Sub

    ''' <summary>
    ''' Dispatches on the event argument's prefix. "#tN" switches to tab N, "#cN" deletes tab N, and
    ''' any other non-empty text adds a new tab with that text as its name. Only the single
    ''' character after the two-character prefix is read, so tab numbers are one digit.
    ''' </summary>
    Private Sub fp_DoTabOperations(ByVal sEventArguments As String)
        Dim sAddressID As String

        If sEventArguments <> "" Then
            If sEventArguments.StartsWith("#t") = True Then
                ' Because Nothing & "" is "", this test passes exactly when ViewState ContactId is
                ' not Nothing.
                If Me.ViewState("ContactId") IsNot Nothing OrElse Me.ViewState("ContactId") & "" <> "" Then
                    ' When the client confirmed leaving a changed tab, the previous tab's address
                    ' is saved before the new tab loads. The text boxes still hold the posted
                    ' values of the previous tab at this point, and fp_GetAddressDetails clears
                    ' them, so the order matters.
                    If hdnConfirmTabChange.Value = "true" AndAlso hdnPreviousTab.Value <> "" Then
                        sAddressID = mdlData.gf_ExecuteQueryScalar("Select address_id FROM address WHERE contact_id = '" & Me.ViewState("ContactId").ToString & "' AND tab_number=" & CInt(hdnPreviousTab.Value.Substring(2, 1)) & "", HttpContext.Current.Session("cnGlobal"))
                        If sAddressID <> "" Then
                            fp_UpdateAddressDetails(sAddressID)
                            ' btnSave_Click saves the communication grid rows of the tab being
                            ' left.
                            btnSave_Click(Nothing, Nothing)
                        End If

                        hdnConfirmTabChange.Value = "false"
                        fp_GetAddressDetails(sEventArguments)
                    Else
                        ' A plain switch reloads the tab and rebuilds the tab names and counts
                        ' from the database.
                        fp_GetAddressDetails(sEventArguments)
                        hdnTabName.Value = ""
                        hdnTabCount.Value = ""
                        fp_GetTabs()
                    End If
                Else
                    If hdnConfirmTabChange.Value = "true" Then
                        ' With no contact yet, a confirmed tab change saves the whole new contact
                        ' first.
                        lnk_save_Click(Nothing, Nothing)
                    End If
                End If

                fp_FillContactCommunication()

                ' The selected tab comes from the raw posted argument, for example "#t3".
                hdnSelectedTab.Value = Request.Params(postEventArgumentID).ToString
                ' Showing or hiding the invoice and transaction tabs follows fp_IsClient, which is
                ' true when any address of the contact carries the billing flag.
                If (fp_IsClient()) Then

                    ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "ShowHidePanels", "ShowInvoiceAndTransactionTabs(true)", True)
                Else

                    ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "ShowHidePanels", "ShowInvoiceAndTransactionTabs(false)", True)
                End If
            ElseIf sEventArguments.StartsWith("#c") = True Then
                hdnTabName.Value = ""
                hdnTabCount.Value = ""
                Dim objAdd As New ContactAddressdetails
                Dim objCom As New ContactCommunicationDetails
                ' With IsDelete set, this loads tab 1 into the form regardless of the argument.
                fp_GetAddressDetails(Request.Params(postEventArgumentID), True)
                ' The address id is read before the delete so that the tab's communications can
                ' still be found after its address row is gone.
                Dim tabid As String = mdlData.gf_ExecuteQueryScalar("SELECT address_id FROM address WHERE contact_id = '" & Me.ViewState("ContactId").ToString & "' AND tab_number=" & CInt(sEventArguments.Substring(2, 1)), HttpContext.Current.Session("cnGlobal"))
                objAdd.DeleteAddressDetails(Guid.Parse(Me.ViewState("ContactId")), CInt(Right(sEventArguments, 1)))
                objCom.DeleteCommmunicationDetailsOfAddressTab(Guid.Parse(tabid))
                ' The remaining tabs are renumbered so that tab numbers stay contiguous from 1
                ' before fp_GetTabs rebuilds the tab strip.
                fp_AfterRecordDelete()
                hdnSelectedTab.Value = "#t1"

                fp_GetTabs()
                fp_FillContactCommunication()

                ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "alertme", "InitialSetup();", True)
            Else
                ' Any other argument is taken as a new tab's name, and an empty address row is
                ' inserted under it.
                fp_SaveAddressDetails(sEventArguments, False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renumbers the contact's addresses 1, 2, 3 … in their current tab order with one UPDATE per
    ''' row. For example, tab numbers 1, 3, 4 become 1, 2, 3. Any exception goes to
    ''' gp_ExceptionHandler.
    ''' </summary>
    Private Sub fp_AfterRecordDelete()
        Try
            Dim i As Integer

            ls_SQL = "SELECT contact_id,tab_number,address_id FROM address where contact_id= '" & Me.ViewState("ContactId").ToString & "'  ORDER BY tab_number"
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL)

            For i = 0 To dt.Rows.Count - 1

                Dim ls_sql1 As String = "Update address Set tab_number = " & i + 1 & " where address_id = '" & dt.Rows(i)(2).ToString & "'"
                Dim cmd As New SqlClient.SqlCommand
                cmd = New SqlClient.SqlCommand(ls_sql1, HttpContext.Current.Session("cnGlobal"))
                cmd.ExecuteNonQuery()

            Next

        Catch ex As Exception
            gp_ExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a merged envelope or label document for the selected tab. hdndocPath holds the
    ''' "copy"-prefixed path chosen on the client, and the source template is that path with "copy"
    ''' removed. Both types take the same path. Any earlier working copy is deleted, the template is
    ''' copied over it, and merge fields are filled for the current contact and tab.
    ''' </summary>
    Private Sub fp_PrintEnvelopesAndLabels(ByVal pType As String)
        Dim docUploadFileInfo As IO.FileInfo = Nothing

        If Not Me.ViewState("ContactId") Is Nothing Then
            Dim docPathInfo As IO.FileInfo
            Dim strWorkingFileName As String
            Dim docPath As String = Document.get_DocumentPath("", 1)
            strWorkingFileName = ""
            Try
                Select Case pType.ToUpper().ToString()
                    Case "LABEL"
                        ' For example, "...\copya.doc" becomes the source "...\a.doc", and the
                        ' working file stays "...\copya.doc".
                        docUploadFileInfo = New IO.FileInfo(hdndocPath.Value.Replace("copy", ""))
                        strWorkingFileName = hdndocPath.Value
                    Case "ENVELOPE"
                        docUploadFileInfo = New IO.FileInfo(hdndocPath.Value.Replace("copy", ""))
                        strWorkingFileName = hdndocPath.Value
                End Select

                Try
                    If docUploadFileInfo.Exists Then

                        '  make the directory and set premissions for FMP user & local logged user.
                        gp_ApplyFolderFilePermission(strWorkingFileName)

                        ' The FileInfo is created before the copy, and the attributes set on it
                        ' below apply to the working file at that path.
                        docPathInfo = New IO.FileInfo(strWorkingFileName)
                        If docPathInfo.Exists Then
                            docPathInfo.Delete()

                        End If

                        docUploadFileInfo.CopyTo(strWorkingFileName)
                        docPathInfo.Attributes = IO.FileAttributes.Directory Or IO.FileAttributes.Hidden

                        'Started merging using doc_mergefield
                        Dim doc_mf As New project_doc_mergefield
                        doc_mf.pContactID = Me.ViewState("ContactId").ToString
                        ' The tab index is the third character of hdnSelectedTab, so "#t2" merges
                        ' tab 2's address.
                        doc_mf.pTabIndex = CInt(hdnSelectedTab.Value.Substring(2, 1))
                        doc_mf.gf_ReplaceMergeFields(strWorkingFileName)
                    End If
                Catch ex As Exception
                End Try
                fp_FillContactCommunication()

            Catch ioExcp As IO.IOException
                ' Only I/O errors reach the user. Other failures inside the inner Try are dropped,
                ' and the grid is still refreshed.
                Alert.Show(ioExcp.Message)
            Finally
                docUploadFileInfo = Nothing
                docPathInfo = Nothing
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the tab strip state. For a saved contact it reads up to six named addresses in tab
    ''' order. For a new contact it reads up to six default tab names. It then publishes names and
    ''' ids to hidden fields and chooses between a free-text box and a dropdown of unused tab names.
    ''' </summary>
    Private Sub fp_GetTabs()
        If Me.ViewState("ContactId") IsNot Nothing AndAlso Me.ViewState("ContactId") & "" <> "" Then
            ls_SQL = "SELECT top(6) address_id,convert(nvarchar(100),tab_name) AS name,tab_number  " _
                  & "from address where contact_id = '" & Me.ViewState("ContactId").ToString & "' and tab_name IS NOT NULL AND tab_name <>'' AND ol_client_id = " & CInt(Session("gs_ol_client")) & "  ORDER BY tab_number;"
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL)
        Else
            ' For a new contact, default names come from value list 19 with addflag=1. They are
            ' numbered by rank over description but returned in sort_order, so a name's tab_number
            ' can differ from its position.
            ls_SQL = "SELECT top(6) rank() OVER (ORDER BY description) AS tab_number, " _
                      & "convert(nvarchar(100),[value_lists_values].description) AS name " _
                      & "FROM  [value_lists_values] " _
                      & "WHERE vl_id=19 AND addflag=1 AND description IS NOT NULL AND description <>'' " _
                      & "ORDER BY sort_order;"

            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL)

        End If

        hdnTabAddressIds.Value = String.Empty
        hdnTabName.Value = String.Empty

        ' The loop builds hdnTabName as "Home#Work" and hdnTabAddressIds as "Home#id1#Work#id2".
        ' Each name is trimmed and cut to 15 characters, and blank names are skipped.
        For Each dr In dt.Rows
            If dr("name").ToString().Trim() <> "" Then
                dr("name") = Left(dr("name").ToString().Trim(), 15)
                If hdnTabName.Value = "" Then
                    hdnTabName.Value = dr("name")
                Else
                    hdnTabName.Value = hdnTabName.Value & "#" & dr("name")
                End If
                If dr.Table.Columns.Contains("address_id") Then
                    If hdnTabAddressIds.Value = "" Then
                        hdnTabAddressIds.Value = dr("name") & "#" & dr("address_id").ToString()
                    Else
                        hdnTabAddressIds.Value = hdnTabAddressIds.Value & "#" & dr("name") & "#" & dr("address_id").ToString()
                    End If
                End If

            End If
            ' The count is the total number of rows, including blank-named ones. With zero rows
            ' the loop never runs, so hdnTabCount keeps its earlier value.
            hdnTabCount.Value = dt.Rows.Count
        Next
        Session("tabcount") = hdnTabCount.Value

        ' The second query lists tab names not yet used. For a saved contact these are value-list
        ' names absent from its addresses. Otherwise they are preference names absent from every
        ' address.
        If Me.ViewState("ContactId") IsNot Nothing AndAlso Me.ViewState("ContactId") & "" <> "" Then
            'Start Changes 4/7/2015
            ls_SQL = "SELECT DISTINCT  convert(varchar(100),[value_lists_values].description) AS tab_name"
            ls_SQL += " from  [value_lists_values] where vl_id=19 AND "
            ls_SQL += "convert(varchar(100),[value_lists_values].description ) NOT IN "
            ls_SQL += "(SELECT convert(varchar(100),tab_name) from address"
            ls_SQL += " where contact_id = '" & Me.ViewState("ContactId").ToString & "') and ol_client_id = " & CInt(Session("gs_ol_client")) & " AND description <> ''"
        Else
            ls_SQL = "SELECT DISTINCT  convert(varchar(100),[pref_address_tab].description) AS tab_name"
            ls_SQL += " from  [pref_address_tab] WHERE convert(varchar(100),[pref_address_tab].description ) NOT IN (SELECT convert(varchar(100),tab_name) from address) "
        End If
        ViewState("Tabnames") = gf_GetDataTable(HttpContext.Current.Session("cnGlobal"), ls_SQL, 0, 4, Session("MaximumRecords"), True)

        ' When no unused name is left, the free-text box is shown and the dropdown is hidden.
        If TryCast(ViewState("Tabnames"), DataTable).Rows.Count <= 0 Then
            txtTabname.Style.Add("display", "block")
            ddtabs.Style.Add("display", "none")

        Else
            ddtabs.DataSource = CType(ViewState("Tabnames"), DataTable)
            ddtabs.DataTextField = "tab_name"
            ddtabs.DataValueField = "tab_name"
            ddtabs.DataBind()
            txtTabname.Style.Add("display", "none")
            ddtabs.Style.Add("display", "block")
        End If

        If (fp_IsClient()) Then

            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "ShowHidePanels", "ShowInvoiceAndTransactionTabs(true)", True)
        Else

            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "ShowHidePanels", "ShowInvoiceAndTransactionTabs(false)", True)
        End If

    End Sub

    ''' <summary>
    ''' Counts the contact's addresses with billing_flag=1 and returns true when there is at least
    ''' one. No contact, or any error such as a non-numeric result, gives false.
    ''' </summary>
    Function fp_IsClient() As Boolean
        Try

            Dim address_count As String
            If Not Me.ViewState("ContactId") Is Nothing AndAlso Me.ViewState("ContactId").ToString <> "" Then
                address_count = gf_ExecuteQueryScalar("select COUNT(isnull(billing_flag,0)) from address where contact_id='" & Me.ViewState("ContactId").ToString & "' and billing_flag=1", HttpContext.Current.Session("cnGlobal"))
                If CInt(address_count) > 0 Then
                    Return True '"yes"
                Else
                    Return False '"No"
                End If

            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads one address tab of the current contact into the form. The fields are cleared first, so
    ''' a tab with no row leaves them blank. When a row exists, its address_id becomes the current
    ''' address in ViewState and in hdnCurrentAddressID.
    ''' </summary>
    Private Sub fp_GetAddressDetails(ByVal pTabnumber As String, Optional ByVal IsDelete As Boolean = False)

        objSqlNative = New SQLNative
        fp_ClearAddressFields()

        Dim param_tab_no As Integer
        If IsDelete = True Then
            param_tab_no = 1
        Else
            ' The tab number is the third character, so "#t4" gives 4. IsDelete forces tab 1, and
            ' "#t0" is treated as 1.
            param_tab_no = CInt(pTabnumber.Substring(2, 1))
        End If

        If param_tab_no = 0 Then
            param_tab_no = 1
        End If
        ' Storing Guid.Empty lets the SQL be built. From then on, checks for Nothing on ViewState
        ' ContactId see a value.
        If Me.ViewState("ContactId") Is Nothing Then
            Me.ViewState("ContactId") = Guid.Empty
        End If

        Dim ls_SQL As String = String.Empty
        ls_SQL = "SELECT * FROM address WHERE contact_id = '" & Me.ViewState("ContactId").ToString & "' AND tab_number=" & param_tab_no
        data_set = objSqlNative.ExecuteSqlDataSet(ls_SQL)

        If data_set.Tables(0).Rows.Count > 0 Then
            Me.ViewState("address_id") = Convert.ToString(data_set.Tables(0).Rows(0)("address_id"))
            hdnCurrentAddressID.Value = Me.ViewState("address_id")
            txt_companies.Text = Convert.ToString(data_set.Tables(0).Rows(0)("company_name"))
            txt_salutation.Text = Convert.ToString(data_set.Tables(0).Rows(0)("salutation"))

            txt_firstname.Text = Convert.ToString(data_set.Tables(0).Rows(0)("first_name"))
            txt_middleintial.Text = Convert.ToString(data_set.Tables(0).Rows(0)("middle_initial"))
            txt_lastname.Text = Convert.ToString(data_set.Tables(0).Rows(0)("last_name"))
            txt_address1.Text = Convert.ToString(data_set.Tables(0).Rows(0)("address1"))
            txt_address2.Text = Convert.ToString(data_set.Tables(0).Rows(0)("address2"))
            txt_address1.Text = txt_address1.Text.Trim()
            txt_address2.Text = txt_address2.Text.Trim()
            txt_city.Text = Convert.ToString(data_set.Tables(0).Rows(0)("city"))
            txt_state.Text = Convert.ToString(data_set.Tables(0).Rows(0)("state"))
            txt_country.Text = Convert.ToString(data_set.Tables(0).Rows(0)("country"))
            txt_zip.Text = Convert.ToString(data_set.Tables(0).Rows(0)("zip"))

            'Billing Flag

            If Convert.ToString(data_set.Tables(0).Rows(0)("billing_flag")) = "1" Then
                chkBilling.Checked = True
                Hidden_flag_billing.Value = True
            Else
                chkBilling.Checked = False
                Hidden_flag_billing.Value = False
            End If
            'Directory Flag

            If Convert.ToString(data_set.Tables(0).Rows(0)("directory_flag")) = "1" Then
                chkDirectory.Checked = True
                Hidden_flag_directory.Value = True
            Else
                chkDirectory.Checked = False
                Hidden_flag_directory.Value = False
            End If

            'Mailing Flag


            If Convert.ToString(data_set.Tables(0).Rows(0)("mailing_flag")) = "1" Then
                chkMailing.Checked = True
                Hidden_flag_mailing.Value = True
            Else
                chkMailing.Checked = False
                Hidden_flag_mailing.Value = False
            End If

            ''sync flag

            If Convert.ToString(data_set.Tables(0).Rows(0)("sync_flag")) = "1" Then
                chkSync.Checked = True
                Hidden_flag_sync.Value = True
            Else
                chkSync.Checked = False
                Hidden_flag_sync.Value = False
            End If
            If (fp_IsClient()) Then
                hdnIsClient.Value = True
            Else
                hdnIsClient.Value = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Refills the communication type list, the communication grid and the contact check-box grid.
    ''' The type table goes to ViewState and Session as the dropdown source for RowDataBound,
    ''' fp_SaveComm and fp_InsertComm. The grid's source table is kept in ViewState
    ''' CommunicationDetails for fp_SaveAddressDetails and the unsaved-row delete.
    ''' </summary>
    Private Sub fp_FillContactCommunication()

        ls_SQL = "Select  description,communication_type_id,item_image, system_type_id " _
             & "FROM pref_communication_types ORDER BY sort_order"
        Me.ViewState("CommunicationDD") = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL)

        Session("CommunicationDD") = Me.ViewState("CommunicationDD")

        ' Both ids must be set to show the stored communications of the current address. Otherwise
        ' the default types with addflag=1 are listed with communication_id 0. Cell text "0" is
        ' how fp_SaveComm and RowCommand recognise a row not yet stored.
        If Not Me.ViewState("ContactId") Is Nothing And Not Me.ViewState("address_id") Is Nothing Then

            ls_SQL = "Select *,'' as descriptionformat " _
                 & "from communications LEFT JOIN pref_communication_types ON communications.communication_type_id=pref_communication_types.communication_type_id " _
                 & "WHERE communications.contact_id= '" & Me.ViewState("ContactId").ToString & "' AND communications.address_id='" & Me.ViewState("address_id").ToString() & "'  Order By Communications.sort_order;"
        Else
            ls_SQL = "Select communication_type_id,0 as communication_id,description,'' AS extension,item_image, system_type_id,'' as descriptionformat ,sort_order " _
                 & "from pref_communication_types WHERE addflag=1 ORDER BY sort_order"
        End If

        gridContactCommunication.DataSource = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL)
        Me.ViewState("CommunicationDetails") = gridContactCommunication.DataSource

        gridContactCommunication.DataBind()

        ' An empty grid is handed to ShowNoResultFound with the text shown.
        If gridContactCommunication.Rows.Count <= 0 Then

            Dim objContact As New Contact

            objContact.ShowNoResultFound(Me.ViewState("CommunicationDetails"), gridContactCommunication, "No Contact details!")
        End If


        ' A saved contact lists its own check-box rows. Otherwise value list 20 is listed with an
        ' empty check-box id and nothing selected.
        If Not Me.ViewState("ContactId") Is Nothing Then
            ls_SQL = "Select contact_check_box_id,contact_checkbox.vl_values_id,description,isnull(is_selected,0)as is_selected " _
             & "FROM contact_checkbox INNER JOIN value_lists_values ON contact_checkbox.vl_values_id=value_lists_values.vl_values_id " _
             & "WHERE contact_checkbox.contact_id='" & Me.ViewState("ContactId").ToString & "' and description is not null and description <>'' ORDER BY description ASC"
            gridContactCheckBoxes.DataSource = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL)
            gridContactCheckBoxes.DataBind()
        Else
            ls_SQL = "SELECT '' as contact_check_box_id,vl_values_id,sort_order,description,0 AS is_selected FROM value_lists_values " _
           & " WHERE vl_id= 20 and description is not null and description <>'' ORDER BY description ASC "
            gridContactCheckBoxes.DataSource = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_SQL)
            gridContactCheckBoxes.DataBind()
        End If

    End Sub

    Private Sub fp_saveaddressfields()
        Try
            fs_companies = txt_companies.Text
            fs_salutation = txt_salutation.Text
            fs_firstname = txt_firstname.Text
            fs_middlename = txt_middleintial.Text
            fs_lastname = txt_lastname.Text
            fs_address1 = txt_address1.Text
            fs_address2 = txt_address2.Text
            fs_city = txt_city.Text
            fs_state = txt_state.Text
            fs_country = txt_country.Text
            fs_zip = txt_zip.Text
        Catch ex As Exception
        End Try

    End Sub

    Private Sub fp_GetSavedAddressField()
        Try
            txt_companies.Text = fs_companies
            txt_salutation.Text = fs_salutation
            txt_firstname.Text = fs_firstname
            txt_middleintial.Text = fs_middlename
            txt_lastname.Text = fs_lastname
            txt_address1.Text = fs_address1
            txt_address2.Text = fs_address2
            txt_city.Text = fs_city
            txt_state.Text = fs_state
            txt_country.Text = fs_country
            txt_zip.Text = fs_zip
        Catch ex As Exception
        End Try
    End Sub

    Private Sub fp_ClearAddressFields()
        txt_companies.Text = ""
        txt_salutation.Text = ""
        txt_firstname.Text = ""
        txt_middleintial.Text = ""
        txt_lastname.Text = ""
        txt_address1.Text = ""
        txt_address2.Text = ""
        txt_city.Text = ""
        txt_state.Text = ""
        txt_country.Text = ""
        txt_zip.Text = ""
    End Sub

#End Region

#Region " contact "

    ''' <summary>
    ''' Inserts address tabs and their communication rows. With pIsNewTab False it is the first save
    ''' of a new contact: one address is inserted for each of Session tabcount tabs, and only the
    ''' tab named by pTab_name gets the typed values. With pIsNewTab True, one empty address named
    ''' pTab_name is added after the existing tabs. Either way the tab strip is then rebuilt and the
    ''' selected tab reloaded.
    ''' </summary>
    Protected Sub fp_SaveAddressDetails(ByVal pTab_name As String, Optional ByVal pSaveSelectedTabDetails As Boolean = False, Optional ByVal pIsNewTab As Boolean = False)

        Dim objContact As New Contact
        Dim obadd As New ContactAddressdetails
        Dim objcom As New ContactCommunicationDetails
        Dim ddCommunicationtype As DropDownList
        Dim Mailing_flag, Directory_flag, billing_flag As Boolean
        Dim tab_counter As Boolean
        Dim IsFirstTab As Boolean

        'Added for time being
        Directory_flag = True
        billing_flag = True
        Mailing_flag = True
        tab_counter = True

        If pIsNewTab = False Then

            Dim arr As String() = hdnTabName.Value.Split("#")
            fp_saveaddressfields()
            ' Worked case: with three tabs, pTab_name "#t2" and billing checked, tab 1 gets
            ' billing 1 but blank fields, tab 2 gets the typed fields and billing 0, and tab 3 is
            ' blank. The check boxes are not cleared between tabs, so the flags follow loop order,
            ' not the typed tab.
            For i As Integer = 0 To CInt(Session("tabcount")) - 1

                ' Clear All fields When user click on the new tab

                If ("#t" & CStr(i + 1) = pTab_name) = False Then ' For new tab click

                    fp_ClearAddressFields()
                Else

                    ' For existing tab click & data show in address tab then it save.
                    fp_GetSavedAddressField()

                    arr(i) = arr(i)

                End If


                If chkMailing.Checked = True AndAlso Mailing_flag <> False Then
                    obadd.mailing_flag = 1
                    Mailing_flag = False
                Else
                    obadd.mailing_flag = 0
                End If



                obadd.contact_id = Guid.Parse(Me.ViewState("ContactId"))

                obadd.ol_client_id = Session("gs_ol_client")
                ' When hdnTabCount is empty, every address in the loop is numbered 1; otherwise
                ' the numbers are 1…n.
                If hdnTabCount.Value = "" Then
                    obadd.tab_number = 1
                Else
                    obadd.tab_number = i + 1
                End If
                obadd.address_id = Guid.NewGuid()
                obadd.address1 = txt_address1.Text.Trim()
                obadd.modify_date = Now
                If chkBilling.Checked = True AndAlso billing_flag <> False Then
                    obadd.billing_flag = 1
                    billing_flag = False
                Else
                    obadd.billing_flag = 0
                End If
                obadd.zip = txt_zip.Text.Trim()
                obadd.city = txt_city.Text.Trim()
                ' A tab with no matching name in hdnTabName is stored as "undefined". The others
                ' are cut to 15 characters.
                If arr.Length <= i Then
                    obadd.tab_name = "undefined"
                Else
                    obadd.tab_name = Left(arr(i).ToString(), 15)
                End If
                obadd.create_date = Now
                obadd.address2 = txt_address2.Text.Trim()


                If chkDirectory.Checked = True AndAlso Directory_flag <> False Then
                    obadd.directory_flag = 1
                    Directory_flag = False
                Else
                    obadd.directory_flag = 0
                End If


                If chkSync.Checked = True AndAlso tab_counter <> False Then
                    obadd.sync_flag = 1
                    tab_counter = False
                Else
                    obadd.sync_flag = 0
                End If


                obadd.first_name = txt_firstname.Text.Trim()
                obadd.last_name = txt_lastname.Text.Trim()
                obadd.middle_initial = txt_middleintial.Text.Trim()
                obadd.company_name = txt_companies.Text.Trim()
                obadd.created_by_id = Guid.Parse(Session("gs_user_id"))
                obadd.modified_by_id = Guid.Parse(Session("gs_user_id"))
                obadd.salutation = txt_salutation.Text.Trim()
                obadd.country = txt_country.Text.Trim()
                obadd.state = txt_state.Text.Trim()
                obadd.qblinkid = ""
                obadd.InsertAddressDetails()

                ' Save Communication Details
                For j As Integer = 0 To CType(Me.ViewState("CommunicationDetails"), DataTable).Rows.Count - 1

                    Dim objCom1 As GridViewRow = gridContactCommunication.Rows(j)
                    ddCommunicationtype = CType(objCom1.FindControl("ddCommunication"), DropDownList)
                    objcom.communication_id = Guid.NewGuid()
                    ' For the typed tab, an unsaved grid row gets the new communication id written
                    ' into its id cell. The btnSave_Click that follows in lnk_save_Click then
                    ' finds that id in fp_SaveComm and saves the typed description onto the
                    ' inserted row.
                    If (objCom1.Cells(1)).Text.Trim() = "0" AndAlso ("#t" & CStr(i + 1) = pTab_name) = True Then
                        objCom1.Cells(1).Text = objcom.communication_id.ToString()

                    End If




                    If CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)(0).ToString <> String.Empty Then
                        objcom.communication_type_id = CType(CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)(0), Guid)
                    End If

                    objcom.contact_id = Guid.Parse(Me.ViewState("ContactId"))

                    objcom.description = ""
                    objcom.extension = ""

                    objcom.ol_client_id = Session("gs_ol_client")
                    objcom.address_id = obadd.address_id

                    objcom.sort_order = j
                    objcom.shuffle = 0
                    'Start Changes 10/25/2012 System type ID
                    If CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)("system_type_id").ToString() <> String.Empty Then
                        objcom.system_type_id = CType(CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)("system_type_id"), Integer)
                    End If
                    objcom.qblinkid = ""
                    objcom.InsertCommunicatDetails()
                Next

            Next

            'Save Check Box Options

            For iCount_check As Integer = 0 To gridContactCheckBoxes.Rows.Count - 1
                objContact.contact_check_box_id = Guid.NewGuid()
                objContact.contact_id = Guid.Parse(Me.ViewState("ContactId"))
                objContact.is_selected = CInt(IIf(CType(gridContactCheckBoxes.Rows(iCount_check).FindControl("chkIs_selected"), CheckBox).Checked, 1, 0))
                objContact.is_visible = 1
                objContact.ol_client_id = Session("gs_ol_client")
                objContact.sort_order = 1
                objContact.vl_values_id = Guid.Parse(gridContactCheckBoxes.Rows(iCount_check).Cells(1).Text)

                objContact.InsertCheckBoxDtails()
            Next
        Else
            hdnBufferState.Value = "0" ' Reset Value
            IsFirstTab = True
            fp_ClearAddressFields() ' Set All properties as blank
            'Added for time being


            obadd.mailing_flag = 0


            obadd.contact_id = Guid.Parse(Me.ViewState("ContactId"))

            obadd.ol_client_id = Session("gs_ol_client")
            ' The new tab is numbered one past Session tabcount, or 1 when hdnTabCount is empty.
            ' For example, 3 existing tabs give tab_number 4.
            If hdnTabCount.Value = "" Then
                obadd.tab_number = 1
            Else
                obadd.tab_number = CInt(Session("tabcount")) + 1
            End If
            obadd.address_id = Guid.NewGuid()
            obadd.address1 = txt_address1.Text.Trim()
            obadd.modify_date = Now

            obadd.billing_flag = 0

            obadd.zip = txt_zip.Text.Trim()
            obadd.city = txt_city.Text.Trim()

            obadd.tab_name = pTab_name.ToString() ' New tab with name
            obadd.create_date = Now
            obadd.address2 = txt_address2.Text.Trim()


            obadd.directory_flag = 0

            obadd.sync_flag = 0

            obadd.first_name = txt_firstname.Text.Trim()
            obadd.last_name = txt_lastname.Text.Trim()
            obadd.middle_initial = txt_middleintial.Text.Trim()
            obadd.company_name = txt_companies.Text.Trim()
            obadd.created_by_id = Guid.Parse(Session("gs_user_id"))
            obadd.modified_by_id = Guid.Parse(Session("gs_user_id"))
            obadd.salutation = txt_salutation.Text.Trim()
            obadd.country = txt_country.Text.Trim()
            obadd.state = txt_state.Text.Trim()
            obadd.qblinkid = ""
            obadd.InsertAddressDetails()
            ' Communication rows are copied only when the first row of the grid's source table has
            ' a non-empty first column.
            If CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(0)(0).ToString <> "" Then 'If default communication exists insert
                For j As Integer = 0 To CType(Me.ViewState("CommunicationDetails"), DataTable).Rows.Count - 1

                    Dim objCom1 As GridViewRow = gridContactCommunication.Rows(j)
                    ddCommunicationtype = CType(objCom1.FindControl("ddCommunication"), DropDownList)

                    objcom.communication_id = Guid.NewGuid()

                    ' With a current address, the source table holds stored communications and the
                    ' type id is read from column 4. Otherwise it holds the default type list and
                    ' the type id is column 0.
                    If Not Me.ViewState("ContactId") Is Nothing And Not Me.ViewState("address_id") Is Nothing Then
                        objcom.communication_type_id = CType(CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)(4), Guid)
                    Else
                        objcom.communication_type_id = CType(CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)(0), Guid)
                    End If

                    objcom.contact_id = Guid.Parse(Me.ViewState("ContactId"))

                    objcom.description = ""
                    objcom.extension = ""
                    objcom.ol_client_id = Session("gs_ol_client")
                    objcom.address_id = obadd.address_id
                    objcom.sort_order = j
                    objcom.shuffle = 0
                    'Start Changes 10/25/2012 System type ID
                    If CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)("system_type_id").ToString() <> String.Empty Then
                        objcom.system_type_id = CType(CType(Me.ViewState("CommunicationDetails"), DataTable).Rows(j)("system_type_id"), Integer)
                    End If
                    objcom.qblinkid = ""
                    objcom.InsertCommunicatDetails()

                Next
                ' The new address becomes the current one, so the grid refresh shows its
                ' communications.
                Me.ViewState("address_id") = obadd.address_id
                fp_FillContactCommunication()
            End If

        End If

        hdnTabName.Value = ""
        hdnTabCount.Value = ""
        fp_GetTabs()

        ' IsFirstTab is only set in the new-tab branch. It moves the selection to the last tab, so
        ' with 4 tabs after the insert the selection is "#t4". The first-save branch keeps the
        ' posted selection.
        If IsFirstTab = True Then
            hdnSelectedTab.Value = "#t" & hdnTabCount.Value
        Else
            hdnSelectedTab.Value = hdnSelectedTab.Value
        End If

        fp_GetAddressDetails(hdnSelectedTab.Value)
        If pIsNewTab Then
            ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "alertme", "InitialSetup();", True)
        End If


    End Sub

    ''' <summary>
    ''' Writes the form's address fields onto an existing address row, then stamps the contact's
    ''' modify date. The row id saved comes from ViewState address_id. The tab number comes from the
    ''' last character of hdnSelectedTab, with 0 read as tab 1.
    ''' </summary>
    Private Sub fp_UpdateAddressDetails(ByVal pAddressid As String)

        Dim obadd As New ContactAddressdetails(Guid.Parse(pAddressid))
        Dim arr As String() = hdnTabName.Value.Split("#")

        obadd.mailing_flag = IIf(chkMailing.Checked, 1, 0)
        obadd.contact_id = Guid.Parse(Me.ViewState("ContactId"))
        obadd.ol_client_id = Session("gs_ol_client")
        If CInt(Right(hdnSelectedTab.Value, 1)) = 0 Then
            obadd.tab_number = 1
        Else
            obadd.tab_number = CInt(Right(hdnSelectedTab.Value, 1))
        End If
        obadd.address_id = Guid.Parse(Me.ViewState("address_id"))
        obadd.address1 = txt_address1.Text.Trim()
        obadd.modify_date = Now
        obadd.billing_flag = IIf(chkBilling.Checked, 1, 0)
        If obadd.billing_flag = 1 Then
            Hidden_flag_billing.Value = True
        Else
            Hidden_flag_billing.Value = False
        End If
        If obadd.directory_flag = 1 Then
            Hidden_flag_directory.Value = True
        Else
            Hidden_flag_directory.Value = False
        End If
        If obadd.mailing_flag = 1 Then
            Hidden_flag_mailing.Value = True
        Else
            Hidden_flag_mailing.Value = False
        End If

        If obadd.sync_flag = 1 Then
            Hidden_flag_sync.Value = True
        Else
            Hidden_flag_sync.Value = False
        End If
        obadd.zip = txt_zip.Text.Trim()
        obadd.city = txt_city.Text.Trim()
        ' The tab name is the entry at tab_number − 1 of the "#"-joined hdnTabName. For example,
        ' tab 2 of "Home#Work" keeps "Work".
        obadd.tab_name = arr(obadd.tab_number - 1).ToString()
        obadd.create_date = Now
        obadd.address2 = txt_address2.Text.Trim()
        obadd.directory_flag = IIf(chkDirectory.Checked, 1, 0)
        obadd.sync_flag = IIf(chkSync.Checked, 1, 0)
        obadd.first_name = txt_firstname.Text.Trim()
        obadd.last_name = txt_lastname.Text.Trim()
        obadd.middle_initial = txt_middleintial.Text.Trim()
        obadd.company_name = txt_companies.Text.Trim()
        obadd.created_by_id = Guid.Parse(Session("gs_user_id"))
        obadd.modified_by_id = Guid.Parse(Session("gs_user_id"))
        obadd.salutation = txt_salutation.Text.Trim()
        obadd.country = txt_country.Text.Trim()
        obadd.state = txt_state.Text.Trim()

        obadd.UpdateAddressDetails()

        ' Update the contact Modify Date
        Contact.fg_UpdateModifyDate(obadd.contact_id, Now)

    End Sub

    ''' <summary>
    ''' Resets every contact and address field to blank, with only Active checked. Setting both
    ''' ContactId copies to Nothing makes the next lnk_save_Click insert a new contact.
    ''' </summary>
    Private Sub fp_NewContact()


        txt_name.Text = ""
        txt_company.Text = ""
        txt_title.Text = ""
        txt_companies.Text = ""
        txt_salutation.Text = ""
        txt_firstname.Text = ""
        txt_middleintial.Text = ""
        txt_lastname.Text = ""
        txt_address1.Text = ""
        txt_address2.Text = ""
        txt_city.Text = ""
        txt_state.Text = ""
        txt_country.Text = ""
        txt_zip.Text = ""
        txt_type.Text = ""

        hdnTabName.Value = ""
        hdnTabCount.Value = ""

        chkLock.Checked = False
        chkMailing.Checked = False
        chkOutlook.Checked = False
        chkDirectory.Checked = False
        chkBilling.Checked = False
        chkSync.Checked = False
        chkActive.Checked = True


        Me.ViewState("ContactId") = Nothing
        Session("ContactId") = Nothing
        hdncurrentID.Value = ""
    End Sub

    ''' <summary>
    ''' Inserts a new contact from the form. The new id is appended to ContactListIDs as
    ''' "prev|.new"; for example, "a" becomes "a|.b". Name parts come from fp_SetContactDetails. The
    ''' display name is hdnFormatedName, or first plus last name when that is blank. Afterwards both
    ''' ContactId copies hold the new id, which fp_SaveAddressDetails needs next.
    ''' </summary>
    Private Sub fp_SaveContact()
        Dim objContact As New Contact
        objContact.contact_id = Guid.NewGuid()
        If Not Session("ContactListIDs") Is Nothing Then
            Session("ContactListIDs") = Session("ContactListIDs") & "|." & objContact.contact_id.ToString
        Else
            Session("ContactListIDs") = objContact.contact_id.ToString()
        End If
        hdnIDcollection.Value = Session("ContactListIDs")
        objContact.contact_name = txt_name.Text.Trim
        objContact.ol_client_id = Session("gs_ol_client")
        objContact.company_name = txt_company.Text.Trim
        objContact.category = ""
        objContact.account_number = ""
        objContact.job_title = txt_title.Text.Trim
        objContact.clc_primary_communication = ""
        fp_SetContactDetails(objContact)
        objContact.salutation = txt_salutation.Text.Trim
        objContact.name_suffix = ""

        objContact.clc_flag_active = CDbl(IIf(chkActive.Checked, 1, 0))
        objContact.clc_flag_sync = CDbl(IIf(chkSync.Checked, 1, 0))
        objContact.flag_lock = CDbl(IIf(chkLock.Checked, 1, 0))

        objContact.clc_sync_method = "Outlook"

        objContact.misc_comments = ""
        objContact.misc_keywords = ""
        objContact.misc_referred = ""
        objContact.misc_assignedto = Guid.Empty
        objContact.create_date = Date.UtcNow
        objContact.modify_date = Date.UtcNow
        objContact.created_by_id = Guid.Parse(Session("gs_user_id"))
        objContact.modified_by_id = Guid.Parse(Session("gs_user_id"))
        ' The billing colour is "yellow" when Billing is checked and "white" otherwise.
        If chkBilling.Checked = True Then
            objContact.clc_flag_billing = "yellow"
        Else
            objContact.clc_flag_billing = "white"
        End If

        objContact.clc_account_balance = 0.0
        objContact.contact_type = txt_type.Text.Trim
        objContact.old_fmp_id = Guid.NewGuid()
        objContact.qblinkid = ""
        objContact.clc_primary_communication = ""
        objContact.clc_retainer_balance = 0.0

        If hdnFormatedName.Value.ToString().Trim = "" Then
            objContact.clc_contact_name_display = txt_firstname.Text.Trim + " " + txt_lastname.Text.Trim
        Else
            objContact.clc_contact_name_display = hdnFormatedName.Value
        End If

        objContact.Create()

        Me.ViewState("ContactId") = objContact.contact_id.ToString
        Session("ContactId") = objContact.contact_id.ToString

        Dim str_sqlins As String = ""
        ' Active adds a user_contact row linking the contact to the current user; inactive deletes
        ' that link.
        If chkActive.Checked Then
            str_sqlins = "INSERT INTO user_contact (user_contact_id,contact_id, user_id,ol_client_id) VALUES (NEWID(), '" & Me.ViewState("ContactId").ToString & "', '" & HttpContext.Current.Session("gs_user_id") & "', '" & HttpContext.Current.Session("gs_ol_client") & "')"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), str_sqlins)
        Else
            str_sqlins = "DELETE FROM user_contact WHERE contact_id = '" & Me.ViewState("ContactId").ToString & "' AND user_id = '" & HttpContext.Current.Session("gs_user_id") & "'" & "AND ol_client_id = '" & HttpContext.Current.Session("gs_ol_client") & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), str_sqlins)
        End If

        hdncurrentID.Value = objContact.contact_id.ToString
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Contact saved successfully.','BOTTOM'); </script>")
        txtContactNameFull.Text = objContact.clc_contact_name_display

    End Sub


    ''' <summary>
    ''' Splits hdnClc_Name_Display on "|". One part sets the first name. Two parts set first and
    ''' last, as "Ann|Lee". Three parts set first, middle and last, as "Ann|B|Lee". More than three
    ''' keep only the first part as first name.
    ''' </summary>
    Private Sub fp_SetContactDetails(ByRef obj As Contact)

        Dim arrClcName As String() = hdnClc_Name_Display.Value.Split("|")

        Select Case arrClcName.Count

            Case 1
                obj.first_name = arrClcName(0).Trim

            Case 2
                obj.first_name = arrClcName(0).Trim

                obj.last_name = arrClcName(1).Trim
            Case 3
                obj.first_name = arrClcName(0).Trim
                obj.middle_initial = arrClcName(1).Trim
                obj.last_name = arrClcName(2).Trim
            Case Else
                obj.first_name = arrClcName(0).Trim

        End Select

    End Sub
    ''' <summary>
    ''' Loads the stored contact and overwrites its fields from the form. Active inserts a
    ''' user_contact link and unchecked deletes it, so each save with Active checked issues an
    ''' INSERT. Of the two clc_flag_sync assignments, the later one from chkOutlook is the value
    ''' saved.
    ''' </summary>
    Private Sub fp_UpdateContact()

        Dim objContact As New Contact(Guid.Parse(Me.ViewState("ContactId")))
        objContact.contact_id = Guid.Parse(Me.ViewState("ContactId"))
        objContact.contact_name = txt_name.Text.Trim
        objContact.ol_client_id = Session("gs_ol_client")
        objContact.company_name = txt_company.Text.Trim
        objContact.category = ""

        objContact.job_title = txt_title.Text.Trim
        objContact.clc_primary_communication = ""
        fp_SetContactDetails(objContact)
        objContact.salutation = txt_salutation.Text.Trim
        objContact.name_suffix = ""
        If chkActive.Checked = True Then
            objContact.clc_flag_active = 1
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "INSERT INTO user_contact (user_contact_id,contact_id, user_id,ol_client_id) VALUES (NEWID(), '" & Me.ViewState("ContactId").ToString & "', '" & Session("gs_user_id") & "', '" & Session("gs_ol_client") & "')")
        Else
            objContact.clc_flag_active = 0
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM user_contact WHERE contact_id = '" & Me.ViewState("ContactId").ToString & "' AND user_id = '" & Session("gs_user_id") & "'" & "AND ol_client_id = '" & Session("gs_ol_client") & "'")

        End If


        objContact.clc_flag_sync = CDbl(IIf(chkSync.Checked, 1, 0))
        objContact.flag_lock = CDbl(IIf(chkLock.Checked, 1, 0))
        objContact.clc_contact_name_display = hdnFormatedName.Value

        objContact.clc_sync_method = "Outlook"

        objContact.create_date = Date.UtcNow
        objContact.modify_date = Date.UtcNow
        objContact.created_by_id = Guid.Parse(Session("gs_user_id"))
        objContact.modified_by_id = Guid.Parse(Session("gs_user_id"))
        objContact.clc_flag_sync = If(chkOutlook.Checked = True, 1, 0)
        Dim array_string As String = ""
        Dim sSQL As String = ""

        ' The billing colour is recalculated only when the invoice/transaction join count is 0. It
        ' is then "yellow" with any billing address and "white" without. For example, 2 billing
        ' addresses and 0 invoices give yellow. With invoices, the loaded colour is kept.
        sSQL = "SELECT COUNT(contact_id) FROM address WHERE billing_flag=1 AND contact_id= '" & Me.ViewState("ContactId") & "'"
        sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
        If CInt(sSQL) = 0 Then
            array_string = "No"
        Else
            array_string = "yes"
        End If
        sSQL = ""
        sSQL = "SELECT COUNT(I.contact_id) FROM invoice I LEFT JOIN transaction_table T ON I.contact_id=T.contact_id WHERE I.contact_id='" & Me.ViewState("ContactId") & "'"
        sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
        If CInt(sSQL) = 0 Then
            If array_string = "yes" Then

                objContact.clc_flag_billing = "yellow"
            Else
                objContact.clc_flag_billing = "white"
            End If
        End If
        objContact.clc_account_balance = 0.0
        objContact.contact_type = txt_type.Text.Trim
        objContact.old_fmp_id = Guid.NewGuid()
        objContact.clc_primary_communication = ""
        objContact.clc_retainer_balance = 0.0
        objContact.Update()

        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Contact updated successfully.','BOTTOM'); </script>")

    End Sub

    ''' <summary>
    ''' Fills the contact and tab-1 address fields with one query. flag_active is 1 when the current
    ''' user has a user_contact link. flag_sync counts this user's user_sync_contact rows with
    ''' flag_for_search=1, and only a count of exactly 1 checks Outlook. With no tab-1 address the
    ''' form is left as it was.
    ''' </summary>
    Private Sub fp_viewcontactdetails(ByVal contact_id)
        Try
            objSqlNative = New SQLNative
            Dim ls_SQL As String = String.Empty

            ls_SQL = "SELECT c.created_by_id, c.contact_name,c.company_name as primaryCompany,c.job_title,c.salutation,c.first_name,c.middle_initial,c.last_name,address.address1," _
                     & "address.address2, " _
                     & " address.city,address.state,address.country,address.zip,address.company_name as secCompany,c.contact_type,c.clc_flag_active,c.clc_flag_sync,c.flag_lock,address.directory_flag,address.billing_flag,address.sync_flag,address.mailing_flag, " _
                     & " (select COUNT(*) from user_sync_contact usc where  usc.contact_id=c.contact_id and usc.user_id='" & Session("gs_user_id").ToString & "' and usc.flag_for_search=1) as flag_sync," _
                     + "(CASE WHEN UC.user_id ='" + HttpContext.Current.Session("gs_user_id") + "' THEN 1  ELSE 0 END) as flag_active " _
                     & " FROM address " _
                     & " INNER JOIN contact c ON c.contact_id=address.contact_id LEFT JOIN user_contact UC  ON c.contact_id = UC.contact_id AND uc.user_id='" & Session("gs_user_id").ToString & "'  WHERE  address.contact_id ='" & contact_id & "' AND address.tab_number=1"

            data_set = objSqlNative.ExecuteSqlDataSet(ls_SQL)

            If data_set.Tables(0).Rows.Count > 0 Then

                txt_name.Text = Convert.ToString(data_set.Tables(0).Rows(0)("contact_name"))
                txtContactNameFull.Text = txt_name.Text
                txt_company.Text = Convert.ToString(data_set.Tables(0).Rows(0)("primaryCompany"))
                txt_title.Text = Convert.ToString(data_set.Tables(0).Rows(0)("job_title"))
                txt_companies.Text = Convert.ToString(data_set.Tables(0).Rows(0)("secCompany"))
                txt_salutation.Text = Convert.ToString(data_set.Tables(0).Rows(0)("salutation"))
                txt_firstname.Text = Convert.ToString(data_set.Tables(0).Rows(0)("first_name"))
                txt_middleintial.Text = Convert.ToString(data_set.Tables(0).Rows(0)("middle_initial"))
                txt_lastname.Text = Convert.ToString(data_set.Tables(0).Rows(0)("last_name"))
                txt_address1.Text = Convert.ToString(data_set.Tables(0).Rows(0)("address1"))
                txt_address2.Text = Convert.ToString(data_set.Tables(0).Rows(0)("address2"))
                txt_city.Text = Convert.ToString(data_set.Tables(0).Rows(0)("city"))

                txt_state.Text = Convert.ToString(data_set.Tables(0).Rows(0)("state"))

                txt_country.Text = Convert.ToString(data_set.Tables(0).Rows(0)("country"))
                txt_zip.Text = Convert.ToString(data_set.Tables(0).Rows(0)("zip"))

                txt_type.Text = Convert.ToString(data_set.Tables(0).Rows(0)("contact_type"))
                ViewState("created_by_id") = Convert.ToString(data_set.Tables(0).Rows(0)("created_by_id"))

                If Convert.ToString(data_set.Tables(0).Rows(0)("flag_active")) = "1" Then
                    chkActive.Checked = True
                Else
                    chkActive.Checked = False
                End If
                If Convert.ToString(data_set.Tables(0).Rows(0)("flag_sync")) = "1" Then
                    chkOutlook.Checked = True
                Else
                    chkOutlook.Checked = False
                End If

                If Convert.ToString(data_set.Tables(0).Rows(0)("flag_lock")) = "1" Then
                    chkLock.Checked = True
                Else
                    chkLock.Checked = False
                End If




                If Convert.ToString(data_set.Tables(0).Rows(0)("directory_flag")) = "1" Then
                    chkDirectory.Checked = True
                    Hidden_flag_directory.Value = False
                Else
                    chkDirectory.Checked = False
                    Hidden_flag_directory.Value = False
                End If
                If Convert.ToString(data_set.Tables(0).Rows(0)("billing_flag")) = "1" Then
                    chkBilling.Checked = True
                    Hidden_flag_billing.Value = True
                Else
                    chkBilling.Checked = False
                    Hidden_flag_billing.Value = False
                End If
                If Convert.ToString(data_set.Tables(0).Rows(0)("sync_flag")) = "1" Then
                    chkSync.Checked = True
                    Hidden_flag_sync.Value = False
                Else
                    chkSync.Checked = False
                    Hidden_flag_sync.Value = False
                End If
                If Convert.ToString(data_set.Tables(0).Rows(0)("mailing_flag")) = "1" Then
                    chkMailing.Checked = True
                    Hidden_flag_mailing.Value = False
                Else
                    chkMailing.Checked = False
                    Hidden_flag_mailing.Value = False
                End If


            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs before each render. It wires the flag check boxes to save through client script with
    ''' the current contact id, then applies the security array. That array is loaded into Session
    ''' once and read by position, each entry compared with "1" or "0" to hide tabs, block clicks,
    ''' show save controls or set the delete permissions.
    ''' </summary>
    Private Sub ContactEdit_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            fp_AddAttributes()
            chkBilling.Attributes.Add("onclick", "javascript: SaveContactBillingCheckbox('chkBilling','" & Me.ViewState("ContactId") & "');")
            chkDirectory.Attributes.Add("onclick", "javascript: SaveContactBillingCheckbox('chkDirectory','" & Me.ViewState("ContactId") & "');")
            chkMailing.Attributes.Add("onclick", "javascript: SaveContactBillingCheckbox('chkMailing','" & Me.ViewState("ContactId") & "');")
            chkSync.Attributes.Add("onclick", "javascript: SaveContactBillingCheckbox('chkSync','" & Me.ViewState("ContactId") & "');")

            If Session("SecContact") Is Nothing = True Then
                Session("SecContact") = Security.gf_getSecurity(Security.SecModules.Contacts)

            End If
            ' Entry 38 not being "1" hides both tabs. Entries 0 and 1 not being "1" turn the tab
            ' clicks into a security message.
            If Session("SecContact")(38).ToString() <> "1" Then
                invoicesTab.Style.Add("display", "none")
                transactiontab.Style.Add("display", "none")
            End If
            If Session("SecContact")(0).ToString() <> "1" Then
                Me.invoicesTab.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Access invoice', 'Contacts'); return false;")
            End If
            If Session("SecContact")(1).ToString() <> "1" Then
                Me.transactiontab.Attributes.Add("onclick", "javascript: ShowSecurityMessage('Access transaction', 'Contacts'); return false;")
            End If

            If Session("SecContact")(4).ToString() = "1" Then
                hdnCanLock.Value = True
                Me.btnSave.Visible = True
                Me.lnk_save.Visible = True
            Else
                hdnCanLock.Value = False
            End If

            ' code start for delete permission
            If Session("SecContact")(2) = "0" And Session("gs_user_id") = ViewState("created_by_id") Then
                hdnDelContact.Value = "false"
            Else
                hdnDelContact.Value = "true"
            End If
            If Session("SecContact")(3) = "0" And Not Session("gs_user_id") = ViewState("created_by_id") Then
                hdnDelConatctall.Value = "false"
            Else
                hdnDelConatctall.Value = "true"
            End If
            ' code ends
            If (fp_IsClient()) Then

                ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "ShowHidePanels", "ShowInvoiceAndTransactionTabs(true)", True)
            End If

        Catch ex As Exception
        Finally


        End Try

    End Sub

    ''' <summary>
    ''' Handles grid row commands. "deleterow" deletes a stored communication, or for an unsaved row
    ''' drops it from the in-memory table. "Moveupdown" swaps the sort orders of two rows chosen by
    ''' two clicks. Cell 1 holds the communication id, cell 0 the type id and cell 8 the sort order.
    ''' </summary>
    Private Sub gridContactCommunication_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridContactCommunication.RowCommand
        Dim gvrobj As GridViewRow
        Dim objcomm As ContactCommunicationDetails
        Dim coladdress, tabname As String
        Try
            If e.CommandName = "Insert" Then

            ElseIf e.CommandName = "UpdateRow" Then

            End If

            gvrobj = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            Dim dr As DataRow()
            Dim data_table As DataTable

            If e.CommandName = "deleterow" Then
                objcomm = New ContactCommunicationDetails
                coladdress = CType(gvrobj.Cells(1), DataControlFieldCell).Text
                ' For a stored row, the other rows are saved through btnSave_Click, whose set flag
                ' shows the deletion message, and the grid is reloaded from the database.
                If coladdress <> "0" Then

                    objcomm.DeleteCommunicationDetail(Guid.Parse(coladdress))

                    If (Not Session("ContactId") Is Nothing) Then
                        Contact.fg_UpdateModifyDate(New Guid(Session("ContactId").ToString()), Now)
                    End If

                    Me.ViewState("flag_DeleteMessage") = True
                    btnSave_Click(Nothing, Nothing)
                    gridContactCommunication.EditIndex = -1
                    fp_FillContactCommunication()

                    'Javascript
                    ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "alertme", "InitialSetup();", True)
                Else
                    ' An unsaved row ("0") is removed only from the ViewState table, together with
                    ' every other row of the same type id, and the grid is rebound without
                    ' touching the database.
                    tabname = CType(gvrobj.Cells(0), DataControlFieldCell).Text

                    data_table = CType(Me.ViewState("CommunicationDetails"), DataTable)

                    dr = data_table.Select("communication_type_id = '" & tabname & "'")

                    For Each row As DataRow In dr
                        data_table.Rows.Remove(row)
                    Next
                    gridContactCommunication.DataSource = data_table
                    gridContactCommunication.DataBind()
                    Exit Sub

                End If

            End If

            If e.CommandName = "Moveupdown" Then

                ' Each hidden value is "sortorder^communicationid", and hdnSortOrderFirst arrives
                ' already filled from the posted form. A second row with the same sort order as
                ' the first cancels the pending move.
                If hdnSortOrderSecond.Value = "" Then
                    If hdnSortOrderFirst.Value.Split("^")(0) <> gvrobj.Cells(8).Text Then
                        hdnSortOrderSecond.Value = gvrobj.Cells(8).Text & "^" & gvrobj.Cells(1).Text
                    Else
                        hdnSortOrderFirst.Value = ""
                        hdnSortOrderSecond.Value = ""
                        Exit Sub
                    End If
                End If

                If hdnSortOrderSecond.Value = "" Then
                    Exit Sub
                End If
                If hdnSortOrderFirst.Value = hdnSortOrderSecond.Value Then
                    Exit Sub
                Else
                    Dim sSQL As String
                    ' Worked case: first "2^idA" and second "5^idB" store sort_order 5 on idA and
                    ' 2 on idB. Both hidden values are then cleared for the next move.
                    sSQL = "UPDATE communications SET sort_order='" & hdnSortOrderSecond.Value.Split("^")(0).Replace("'", "''") & "' WHERE communication_id='" & hdnSortOrderFirst.Value.Split("^")(1).Replace("'", "''") & "' "
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

                    sSQL = "UPDATE communications SET sort_order='" & hdnSortOrderFirst.Value.Split("^")(0).Replace("'", "''") & "' WHERE communication_id='" & hdnSortOrderSecond.Value.Split("^")(1).Replace("'", "''") & "' "
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)


                    hdnSortOrderFirst.Value = ""
                    hdnSortOrderSecond.Value = ""
                    fp_FillContactCommunication()
                End If

            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Binds each data row's type dropdown to the type list, selects the row's own type from cell
    ''' 0, and sets the icon. The footer dropdown is bound to the same list for adding rows.
    ''' </summary>
    Private Sub gridContactCommunication_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridContactCommunication.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataTextField = "description"
            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataValueField = "communication_type_id"

            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataSource = Me.ViewState("CommunicationDD")
            CType(e.Row.FindControl("ddCommunication"), DropDownList).DataBind()

            CType(e.Row.FindControl("txtDescription"), TextBox).Attributes.Add("onfocus", "javascript: clear_default_text(this);")
            CType(e.Row.FindControl("txtDescription"), TextBox).Attributes.Add("onblur", "javascript: showformat(this);")
            If Not CType(e.Row.FindControl("ddCommunication"), DropDownList).Text.ToString() = "" Then
                CType(e.Row.FindControl("ddCommunication"), DropDownList).Attributes.Add("onchange", "ChangeImage(this);")
                CType(e.Row.FindControl("ddCommunication"), DropDownList).SelectedValue = e.Row.Cells(0).Text

            End If
            Try

                Dim a As String = CType(e.Row.FindControl("hdnitemimage"), HiddenField).Value()


                ' The hidden item image value, with "&nbsp;" removed and blank read as 0, names a
                ' member of Image_Type_Vale. "__" in that name becomes "." to form the file name
                ' under ../images/, so a member "x__gif" gives "../images/x.gif". Any failure
                ' leaves the icon unchanged.
                CType(e.Row.FindControl("cmd_CommType"), ImageButton).ImageUrl = "../images/" & System.Enum.GetName(GetType(pref_communication_types.Image_Type_Vale), CInt(If(String.Concat(a.Replace("&nbsp;", ""), "") = "", 0, a))).Replace("__", ".")

            Catch ex As Exception
            End Try

        End If
        If e.Row.RowType = DataControlRowType.Footer Then
            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataTextField = "description"
            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataValueField = "communication_type_id"

            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataSource = Me.ViewState("CommunicationDD")
            CType(e.Row.FindControl("ddCommunicationFooter"), DropDownList).DataBind()

        End If


    End Sub

    ''' <summary>
    ''' Saves one check-box option as soon as it changes, but only for a saved contact. The check
    ''' box sits in a cell inside the row, hence Parent.Parent. Cell 0 holds the check-box row id
    ''' and cell 1 the value id.
    ''' </summary>
    Protected Sub chkIs_selected_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not Me.ViewState("ContactId") Is Nothing Then
            Dim objContact As New Contact
            Dim ocheckbox As CheckBox = CType(sender, CheckBox)
            Dim row As GridViewRow = TryCast(ocheckbox.Parent.Parent, GridViewRow)
            If row.RowType = DataControlRowType.DataRow Then

                objContact.contact_check_box_id = Guid.Parse(row.Cells(0).Text)
                objContact.contact_id = Guid.Parse(Me.ViewState("ContactId"))
                objContact.is_selected = CInt(IIf(CType(row.FindControl("chkIs_selected"), CheckBox).Checked, 1, 0))
                objContact.is_visible = 1
                objContact.ol_client_id = Session("gs_ol_client")
                objContact.sort_order = 1
                objContact.vl_values_id = Guid.Parse(row.Cells(1).Text)
                objContact.UpdateCheckBoxDtails()
            End If
        End If

        ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "alertme", "InitialSetup(true);", True)

    End Sub

    ''' <summary>
    ''' Writes every grid row with a chosen type. A row with a stored id is loaded and updated. A
    ''' "0" row is created with a new id under the current address. The sort order is the row's
    ''' position plus one, so the saved order follows the grid order. The contact's modify date is
    ''' stamped once if any row was handled.
    ''' </summary>
    Private Sub fp_SaveComm()
        Dim objgridcom As ContactCommunicationDetails = Nothing
        For Each gvr As GridViewRow In gridContactCommunication.Rows

            Try
                If String.Concat(CType(gvr.FindControl("ddCommunication"), DropDownList).SelectedValue, "") = "" Then
                    Continue For
                End If

                If String.Concat(gvr.Cells(1).Text, "") <> "0" Then
                    objgridcom = New ContactCommunicationDetails(Guid.Parse(gvr.Cells(1).Text.ToString()))
                Else
                    objgridcom = New ContactCommunicationDetails()
                    objgridcom.communication_id = Guid.NewGuid()
                    objgridcom.address_id = Guid.Parse(Me.ViewState("address_id"))
                End If
            Catch ex As ApplicationException
                Continue For
            End Try
            objgridcom.communication_type_id = Guid.Parse(CType(gvr.FindControl("ddCommunication"), DropDownList).SelectedValue)
            objgridcom.contact_id = Guid.Parse(Me.ViewState("ContactId"))


            ' When the description text equals the type name shown in the dropdown, it is treated
            ' as the placeholder and saved as blank.
            If CType(gvr.FindControl("ddCommunication"), DropDownList).SelectedItem.Text = CType(gvr.FindControl("txtDescription"), TextBox).Text Then
                objgridcom.description = ""
            Else
                objgridcom.description = CType(gvr.FindControl("txtDescription"), TextBox).Text
            End If


            objgridcom.extension = CType(gvr.FindControl("txtExtension"), TextBox).Text
            objgridcom.ol_client_id = Session("gs_ol_client")
            objgridcom.sort_order = gvr.RowIndex + 1

            objgridcom.shuffle = 0

            ' The system type is looked up in the type list by the chosen type id. The lookup's
            ' first match is written to the row's hidden field before being saved.
            CType(gvr.FindControl("hdnSystemId"), HiddenField).Value = CType(Me.ViewState("CommunicationDD"), DataTable).Select("communication_type_id ='" & CType(gvr.FindControl("ddCommunication"), DropDownList).SelectedValue & "'")(0).Item("system_type_id").ToString

            If CType(gvr.FindControl("hdnSystemId"), HiddenField).Value.Trim <> "" Then
                objgridcom.system_type_id = CInt(CType(gvr.FindControl("hdnSystemId"), HiddenField).Value)
            End If


            objgridcom.UpdateCommunicationDetails()


        Next
        If Not (objgridcom Is Nothing) Then
            Contact.fg_UpdateModifyDate(objgridcom.contact_id, Now)
        End If
    End Sub

    ''' <summary>
    ''' Adds one communication of the footer's chosen type to the current address and places it
    ''' last. Its sort order is the stored maximum plus one, with Val turning an empty result into
    ''' 0, so the first row gets 1. A missing system type likewise becomes 0.
    ''' </summary>
    Private Sub fp_InsertComm()
        Dim objgridcom As New ContactCommunicationDetails
        If String.Concat(CType(gridContactCommunication.FooterRow.FindControl("ddCommunicationFooter"), DropDownList).SelectedValue, "") <> "" Then

            objgridcom.communication_id = Guid.NewGuid()
            objgridcom.contact_id = Guid.Parse(Me.ViewState("ContactId"))
            objgridcom.ol_client_id = Session("gs_ol_client")
            objgridcom.address_id = Guid.Parse(Me.ViewState("address_id"))

            objgridcom.sort_order = Val(String.Concat(gf_ExecuteQueryScalar("SELECT MAX(Sort_Order)  FROM Communications WHERE address_id='" & Guid.Parse(Me.ViewState("address_id")).ToString() & "'", HttpContext.Current.Session("cnGlobal")), "")) + 1
            objgridcom.communication_type_id = Guid.Parse(CType(gridContactCommunication.FooterRow.FindControl("ddCommunicationFooter"), DropDownList).SelectedValue)
            ' Added for saving system_id
            objgridcom.system_type_id = Val(CType(Me.ViewState("CommunicationDD"), DataTable).Select("communication_type_id ='" & CType(gridContactCommunication.FooterRow.FindControl("ddCommunicationFooter"), DropDownList).SelectedValue & "'")(0).Item("system_type_id") & "")


            objgridcom.shuffle = 0
            objgridcom.InsertCommunicatDetails()
            fp_FillContactCommunication()
            CType(gridContactCommunication.FooterRow.FindControl("ddCommunicationFooter"), DropDownList).Focus()
        End If

    End Sub

    ''' <summary>
    ''' Copies the current contact and all its rows under a new contact id, then opens the copy.
    ''' Each table is filled through a SqlDataAdapter whose SqlCommandBuilder generates the INSERTs.
    ''' New rows take a fresh id and the new contact id, and link fields are blanked where shown.
    ''' </summary>
    Private Sub fp_DuplicateContact()

        If Not Session("ContactId") Is Nothing Then
            If Session("ContactId") <> "" Then

                Dim newContactID = Guid.NewGuid()

                Dim dt As DataTable
                Dim dataadapter As SqlClient.SqlDataAdapter
                Dim ls_SQL As String
                Dim commandBuilder As SqlClient.SqlCommandBuilder
                Dim dr As DataRow
                Dim edr As DataRow
                Dim edt As DataTable
                Dim dtComm As DataTable
                Dim dataadapterComm As SqlClient.SqlDataAdapter
                Dim ls_SQLComm As String
                Dim commandBuilderComm As SqlClient.SqlCommandBuilder
                Dim drComm As DataRow
                Dim edrComm As DataRow
                Dim edtComm As DataTable

                ls_SQL = "SELECT * FROM Contact WHERE contact_id = '" & Me.ViewState("ContactId") & "';"
                dataadapter = New SqlClient.SqlDataAdapter(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                edt = New DataTable
                dataadapter.Fill(edt)
                commandBuilder = New SqlClient.SqlCommandBuilder(dataadapter)

                ' The contact copy keeps every column except the new id, the current user as
                ' creator, the current time as creation date, blank link fields and a null
                ' user_id.
                dr = edt.NewRow()
                dr.ItemArray = edt.Rows(0).ItemArray
                dr("contact_id") = newContactID
                dr("created_by_id") = Session("gs_user_id")
                dr("create_date") = Date.Now
                dr("qblinkid") = ""
                dr("qb_id") = ""
                dr("user_id") = DBNull.Value
                edt.Rows.Add(dr)
                dataadapter.Update(edt)

                'To add Default contact to user_contact table
                If dr("clc_flag_active") = 1 Then

                    ls_SQL = "INSERT INTO user_contact (user_contact_id,contact_id, user_id,ol_client_id) VALUES (NEWID(), '" & newContactID.ToString & "', '" & HttpContext.Current.Session("gs_user_id") & "', '" & CInt(Session("gs_ol_client")) & "')"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                End If
                dataadapter = Nothing
                commandBuilder = Nothing
                edt = Nothing
                dr = Nothing
                edr = Nothing
                dt = Nothing

                ' Duplicate address details

                ls_SQL = "SELECT * FROM address WHERE contact_id = '" & Me.ViewState("ContactId") & "';"
                dataadapter = New SqlClient.SqlDataAdapter(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                edt = New DataTable
                dataadapter.Fill(edt)
                commandBuilder = New SqlClient.SqlCommandBuilder(dataadapter)

                ' The loop walks a copy of the table because rows are added to edt while
                ' iterating, and enumerating a DataRowCollection while adding to it throws.
                dt = edt.Copy
                For Each dr In dt.Rows
                    edr = edt.NewRow()
                    edr.ItemArray = dr.ItemArray
                    edr("address_id") = Guid.NewGuid
                    edr("contact_id") = newContactID
                    edr("qblinkid") = ""
                    edt.Rows.Add(edr)

                    dataadapterComm = Nothing
                    commandBuilderComm = Nothing
                    edtComm = Nothing
                    drComm = Nothing
                    edrComm = Nothing
                    dtComm = Nothing

                    ' Each original address's communications are read and copied with new ids
                    ' pointing at that address's new id. The communications are written before the
                    ' addresses themselves, which are written after the loop.
                    ls_SQLComm = "SELECT * FROM communications WHERE contact_id = '" & Me.ViewState("ContactId").ToString & "' AND address_id = '" & dr("address_id").ToString & "';"
                    dataadapterComm = New SqlClient.SqlDataAdapter(ls_SQLComm, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                    edtComm = New DataTable
                    dataadapterComm.Fill(edtComm)
                    commandBuilderComm = New SqlClient.SqlCommandBuilder(dataadapterComm)

                    dtComm = edtComm.Copy
                    For Each drComm In dtComm.Rows
                        edrComm = edtComm.NewRow()
                        edrComm.ItemArray = drComm.ItemArray
                        edrComm("communication_id") = Guid.NewGuid
                        edrComm("address_id") = edr("address_id")
                        edrComm("contact_id") = newContactID
                        edrComm("qblinkid") = ""
                        edtComm.Rows.Add(edrComm)
                    Next
                    dataadapterComm.Update(edtComm)
                Next
                dataadapter.Update(edt)
                dataadapter = Nothing
                commandBuilder = Nothing
                edt = Nothing
                dr = Nothing
                edr = Nothing
                dt = Nothing

                ls_SQL = "SELECT * FROM contact_checkbox WHERE contact_id = '" & Me.ViewState("ContactId") & "';"
                dataadapter = New SqlClient.SqlDataAdapter(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                edt = New DataTable
                dataadapter.Fill(edt)
                commandBuilder = New SqlClient.SqlCommandBuilder(dataadapter)

                dt = edt.Copy
                For Each dr In dt.Rows
                    edr = edt.NewRow()
                    edr.ItemArray = dr.ItemArray
                    edr("contact_check_box_id") = Guid.NewGuid
                    edr("contact_id") = newContactID
                    edt.Rows.Add(edr)
                Next
                dataadapter.Update(edt)
                dataadapter = Nothing
                commandBuilder = Nothing
                edt = Nothing
                dr = Nothing
                edr = Nothing
                dt = Nothing

                ls_SQL = "SELECT * FROM contact_misc WHERE contact_id = '" & Me.ViewState("ContactId") & "';"
                dataadapter = New SqlClient.SqlDataAdapter(ls_SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                edt = New DataTable
                dataadapter.Fill(edt)
                commandBuilder = New SqlClient.SqlCommandBuilder(dataadapter)

                dt = edt.Copy
                For Each dr In dt.Rows
                    edr = edt.NewRow()
                    edr.ItemArray = dr.ItemArray
                    edr("contacts_misc_id") = Guid.NewGuid
                    edr("contact_id") = newContactID
                    edt.Rows.Add(edr)
                Next
                dataadapter.Update(edt)

                ' The new id is appended to the navigation list, which is first seeded with the
                ' current id when empty. The redirect then opens the copy.
                If Session("ContactListIDs") Is Nothing Then
                    Session("ContactListIDs") = Me.ViewState("ContactId")
                End If

                Session("ContactListIDs") = Session("ContactListIDs").ToString() + "|." + newContactID.ToString()
                Response.Redirect("~/Contact/ContactEdit.aspx?Page=Contact&ContactId=" + newContactID.ToString().Replace("{", "").Replace("}", ""))

            End If

        End If
    End Sub
#End Region

#Region " content button event "

    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnNew.Click
        ' The flag is cleared so the save below does not show the deletion message.
        Me.ViewState("flag_DeleteMessage") = False
        ' Saving rebinds the grid, which resets the footer's type list: the chosen type is kept across it.
        Dim ls_NewType As String = CType(gridContactCommunication.FooterRow.FindControl("ddCommunicationFooter"), DropDownList).SelectedValue
        lnk_save_Click(Nothing, Nothing)
        CType(gridContactCommunication.FooterRow.FindControl("ddCommunicationFooter"), DropDownList).SelectedValue = ls_NewType
        fp_InsertComm()
    End Sub

#End Region

#Region "footer button event"

    ''' <summary>
    ''' Switches the page to a blank new contact on tab 1 and logs the page view with no contact id.
    ''' </summary>
    Private Sub lnknew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnknew.Click
        hdnSelectedTab.Value = "#t1"
        fp_NewContact()
        fp_GetTabs()
        fp_FillContactCommunication()
        AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "EditContact", Me.ViewState("ContactId"))

        txtContactNameFull.Text = String.Empty
    End Sub

    Private Sub lnkDuplicate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDuplicate.Click
        fp_DuplicateContact()
    End Sub

    Private Sub lnkcmd_mylist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkcmd_mylist.Click
        Response.Redirect("ContactList.aspx")
    End Sub

    ''' <summary>
    ''' Saves the contact and then its addresses and communications. An existing contact updates the
    ''' contact row and the current address. A new contact inserts the contact and every tab. Then
    ''' the communication grid is saved, the tab strip rebuilt and a tab reloaded. A blank name or
    ''' first name stops with an alert.
    ''' </summary>
    Private Sub lnk_save_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnk_save.Click


        If Trim(txt_name.Text) = "" Or txt_firstname.Text = "" Then

            Alert.Show("First Name is a required field and cannot be left blank.")

        Else
            Dim isnewtabct As Boolean
            Me.ViewState("flag_DeleteMessage") = False
            If Me.ViewState("ContactId") IsNot Nothing Then        ' For updating existing contact
                fp_UpdateContact()
                ' With no current address, tab 1 is loaded to find one.
                If IsNothing(Me.ViewState("address_id")) OrElse Me.ViewState("address_id") & "" = "" Then

                    fp_GetAddressDetails("#t1")
                End If

                ' VB treats Nothing as equal to "", so this exits both when the address is still
                ' unknown and when it is blank.
                If Me.ViewState("address_id") = "" Then

                    Exit Sub
                End If

                fp_UpdateAddressDetails(Me.ViewState("address_id"))
                isnewtabct = False
            Else           ' For inserting new contact

                fp_SaveContact()
                ' pIsNewTab is left False, so every tab of the new contact is inserted, with the
                ' typed values on the selected tab.
                fp_SaveAddressDetails(hdnSelectedTab.Value, True)
                isnewtabct = True
            End If

            ' When the contact row has a user_id, that user's name display format is set again.
            Dim user_id As String = String.Concat(gf_ExecuteQueryScalar("SELECT user_id FROM contact WHERE contact_id = '" & Me.ViewState("ContactId") & "'", HttpContext.Current.Session("cnGlobal")), "")
            If user_id <> "" Then
                pref_User_functions.gpSet_user_name_display_format(user_id)
            End If
            ' The communication grid is saved after the addresses so that unsaved rows already
            ' hold the ids given to them in fp_SaveAddressDetails.
            btnSave_Click(Nothing, Nothing)


            fp_GetTabs()

            ' For a new contact, the tab named in the posted "#t" argument is loaded when present;
            ' otherwise the selected tab is loaded.
            If isnewtabct = True AndAlso Request.Form(postEventArgumentID) IsNot Nothing AndAlso Request.Form(postEventArgumentID) <> "" AndAlso
            Request.Form(postEventArgumentID).ToString.Contains("#t") Then
                fp_GetAddressDetails(Request.Form(postEventArgumentID))
            Else
                fp_GetAddressDetails(hdnSelectedTab.Value)
            End If

            fp_FillContactCommunication()

            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "EditContact", Me.ViewState("ContactId"))
        End If
    End Sub

    Protected Sub btnUpdateTabDetail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateTabDetail.Click

    End Sub

    ''' <summary>
    ''' Saves the whole communication grid. The deletion message appears only when RowCommand set
    ''' the flag; a missing flag reads as False.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As ImageClickEventArgs) Handles btnSave.Click
        fp_SaveComm()
        hdnBufferState.Value = "0"
        If Me.ViewState("flag_DeleteMessage") Then

            ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Communication deleted successfully.','BOTTOM');", True)
        End If
    End Sub


    ''' <summary>
    ''' Deletes the current contact through Contact.Delete, which returns "" on success or a message
    ''' to show. On success, the contact's address and communication rows are deleted and the form
    ''' switches to a new contact. With more than one id in the navigation list, client script then
    ''' moves to the next contact.
    ''' </summary>
    Private Sub lnkdelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkdelete.Click
        Try
            Dim ls_id As String
            Dim ls_retval As String
            Dim ls_SQL As String

            If String.IsNullOrEmpty(Me.ViewState("ContactId")) Then
                Alert.Show("Record cannot be deleted without saving")
                Exit Sub
            End If
            ls_id = Me.ViewState("ContactId")
            ls_retval = Contact.Delete(Guid.Parse(ls_id))
            If ls_retval = "" Then
                ' delete address detail
                ls_SQL = "DELETE FROM address WHERE contact_id = '" & ls_id & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)

                ' Delete Communication And Address Table
                ls_SQL = "DELETE FROM communications WHERE contact_id = '" & ls_id & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                Me.ViewState("ContactId") = Nothing
                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "List", "")

                If Not hdnIDcollection.Value = "" Then
                    ' The list is split on "|" alone, so "a|.b" gives two parts and a lone "a"
                    ' gives one.
                    Dim arr As String() = hdnIDcollection.Value.Split(New Char() {"|"})
                    If arr.Length = 1 Then
                        lnknew_Click(Nothing, Nothing)
                        fp_NewContact()
                        fp_GetTabs()
                        Exit Sub
                    End If
                End If
                lnknew_Click(Nothing, Nothing)
                Me.Page.ClientScript.RegisterStartupScript(GetType(ContactEdit), "Function Call", "<script language=Javascript>  initilize();navigate('N'); </script>")

            Else
                Alert.Show(ls_retval)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the user's locale preferences into hidden fields for client formatting. In the name
    ''' display format, "&lt;" and "&gt;" become "{" and "}", so "&lt;first&gt; &lt;last&gt;"
    ''' becomes "{first} {last}".
    ''' </summary>
    Private Sub fp_getFormat()
        Dim ls_contact_format As String = pref_User_functions.gf_GetPreferenceLocaleValue("contact_name_display_format")
        ls_contact_format = ls_contact_format.Replace("<", "{").Replace(">", "}")
        hdnContactFormat.Value = ls_contact_format
        phone_format.Value = pref_User_functions.gf_GetPreferenceLocaleValue("phone_number_format")
        phone_ext.Value = pref_User_functions.gf_GetPreferenceLocaleValue("phone_number_split_extension")
        phone_format_flag.Value = pref_User_functions.gf_GetPreferenceLocaleValue("flag_use_no_phone_format")
    End Sub

    ''' <summary>
    ''' Saves the user's Outlook sync choice for the current contact and adjusts the address sync
    ''' flags. Unchecking clears sync on every address. Checking clears them when more than one
    ''' address counts, and sets tab 1 when no address was synced before. The Sync box then shows
    ''' the selected tab's flag. Errors are dropped.
    ''' </summary>
    Protected Sub chkOutlook_CheckedChanged(sender As Object, e As EventArgs) Handles chkOutlook.CheckedChanged
        Try

            pref_User_functions.gf_AddUpdateUserSyncOptions(Guid.Parse(Session("gs_user_id").ToString), hdncurrentID.Value, UserSync.contact, If(chkOutlook.Checked, 1, 0))
            Dim sSQL As String
            Dim result As String
            Dim flag_sync_added As Boolean
            Dim sContactID As String = hdncurrentID.Value.Replace("'", "''")
            ' A maximum of "0" means no address is synced yet; flag_sync_added records that so tab
            ' 1 can be set below.
            If gf_ExecuteQueryScalar("SELECT MAX(sync_flag) FROM address WHERE Contact_Id='" & sContactID & "';", HttpContext.Current.Session("cnGlobal")) = "0" Then
                sSQL = "update address set sync_flag=1 where contact_id='" & sContactID & "' and tab_number=1"
                flag_sync_added = True
            End If
            If chkOutlook.Checked = False Then
                sSQL = "update address set sync_flag=0 where contact_id='" & sContactID & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
            Else
                sSQL = "select count(*) from address  where contact_id='" & sContactID & "' and set sync_flag=1"
                result = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                ' A count of exactly one leaves the flags as they are and exits before the Sync
                ' box is refreshed.
                If Not result Is Nothing AndAlso IsNumeric(result) Then
                    If Integer.Parse(result) > 1 Then
                        sSQL = "update address set sync_flag=0 where contact_id='" & sContactID & "'"
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
                    ElseIf Integer.Parse(result) = 1 Then
                        Exit Sub
                    End If
                End If
                If flag_sync_added Then
                    sSQL = "update address set sync_flag=1 where contact_id='" & sContactID & "' and tab_number=1"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
                End If
            End If
            ' The selected tab's third character picks the address whose sync_flag is shown in
            ' chkSync.
            sSQL = "select sync_flag from address  where contact_id='" & sContactID & "' AND tab_number=" & CInt(hdnSelectedTab.Value.Substring(2, 1)) & ";"
            chkSync.Checked = CType(gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal")), Boolean)
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
