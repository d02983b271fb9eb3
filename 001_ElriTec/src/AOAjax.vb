Imports System.IO
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Collections
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports Jayrock.Json
Imports Jayrock.JsonRpc
Imports System.Data.OleDb
Imports System.Web.Script.Serialization
Imports System.Globalization

Imports System.Runtime.InteropServices
Imports System.Drawing.Color
Partial Public Class AOAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Applies one batch of records sent by a desktop sync client to the database, writing through
    ''' the client's session. pType selects how the records are read: CONTACTS, EVENTS or EMAILS, in
    ''' any letter case. pSyncApp decides which sync-id column new and updated mapping rows use.
    ''' pMoreEmailInfo adds sender and sent-date details for emails. The result is the string
    ''' "False" when the batch holds no data records. Otherwise it is the attachment list built by
    ''' the email branch, which stays Nothing for contacts, events or emails without attachments. No
    ''' transaction is opened here, so rows written before an exception stay written.
    ''' </summary>
    Private Function fp_FinalizeSync(ByRef pType As String, ByRef pFinalMERFile As String, ByRef pSyncApp As String, Optional ByRef pMoreEmailInfo As String = "") As String
        ' Declared outside the Try so the Return after the Catch can still hand back whatever was
        ' accumulated before a failure. It starts as Nothing. VB's & operator treats Nothing as an
        ' empty string, so the first append in the email branch needs no initialisation.
        Dim strAttachmentList As String
        Try
            Dim strMERFile As String
            Dim strMERFileArray As String()
            Dim strMerArray As String()
            Dim arrMerFile As ArrayList

            Dim strSearchItemID As String
            Dim strFileRecCount As Integer
            Dim strSpiltChar As String()
            Dim I, J As Integer
            Dim bolEntourage As Boolean = False 'Is the sync application used to sync Entourage or Apple Mail
            Dim objNewContact As Contact
            Dim objNewAddress As ContactAddressdetails
            Dim objGUID As Guid
            Dim objCommunicationGUID As Guid
            Dim ContactID As Guid
            Dim AddressID As Guid
            Dim retFlag As Integer = 0
            Dim strCommunicationSelectSQL As String = "", strTabName As String = ""

            Dim intReccount As Integer
            Dim strIDs As String()
            Dim dtCommunicaiontype As Data.DataTable
            Dim dtCommunicaitonvalue As Data.DataTable
            Dim strCheckBoxID As String
            Dim i1 As Integer
            Dim strUserSyncID As String

            Dim strProjectNumber As String = ""
            Dim strProjectID As String
            Dim strLpfilePath_win As String

            Dim intOLEvent_ID As Integer
            Dim objNewEvents As clsEvents
            Dim objNewEventAttendee As clsEvent_Attendees
            Dim decHours As Double
            Dim EmailContactID As String = ""
            Dim strParticipantsArray As String()
            Dim dtCheck As Data.DataTable
            Dim dtComm As Data.DataTable

            Dim strOLEventsPath As String = ""
            Dim strOLEventsPath_norm As String = ""
            Dim strFileStorageStructure As String = ""

            Dim strEventsTitle As String = ""
            Dim strEventsDescription As String = ""
            Dim strPath As String = ""
            Dim strAttachmentsDir As String = ""
            Dim arrFileName As String()
            Dim arrPaths As String()
            Dim z As Integer
            Dim strEventFileName As String

            Dim strProjectPath As String = ""

            Dim strExpPath As String = ""
            Dim strSQLStmnt As String = ""

            Dim objNewDocument As Document
            Dim strAssignmentPath As String = ""
            Dim strEventAttTitle As String = ""
            Dim strEventAttDesc As String = ""
            Dim objDoc_project As document_project
            Dim objProjectConatct As document_contact
            Dim objEventDoc As event_document
            Dim DocumentID As String = ""
            Dim sqlComm As String = ""

            Dim ProjContact As String = ""

            Dim strWUPSearchItemID As String
            Dim objNewEmail As EmailBLL
            Dim blnNewEmail As Boolean
            Dim objContact As Contact
            Dim strEmailName As String = ""
            Dim strEmailDesc As String = ""
            Dim arrSynID As String()
            Dim strEmailFilePath As String
            Dim strEmailPathText As String

            Dim projAssocGUID As Guid
            Dim objNewEmailAttachment As EmailAttactmentBLL
            Dim strWupEmailFolderPath As String
            Dim intReturned As Integer
            Dim strCriterion As String

            Dim moreInfoArray() As String

            Dim UserSyncID As String

            ' Records arrive joined by the "|^|" separator. After the replacements below, each
            ' record becomes one element of strMERFileArray. Double quotes are stripped from the
            ' whole payload, and any bare '^' inside a field also acts as a record break. Field
            ' values therefore cannot carry either character through this method.
            strMERFile = pFinalMERFile
            ' Doubled separators are collapsed first so an empty record does not appear between
            ' them. For example, "H|^||^|R1" becomes "H|^|R1", then "H^R1", then the array {"H",
            ' "R1"}. A tripled separator is only partly collapsed and still yields one empty
            ' element.
            strMERFile = strMERFile.Replace("|^||^|", "|^|")
            strMERFile = strMERFile.Replace("|^|", "^")
            strMERFile = strMERFile.Replace("""", "")
            ' Element 0 is treated as a header and is never processed. Every loop below starts at
            ' index 1.
            strMERFileArray = strMERFile.Split("^")
            strFileRecCount = strMERFileArray.Length
            ' Exits early when only the header is present, or when the single record after it is
            ' empty. For example, "H" splits to a count of 1, and "H^" splits to {"H", ""}. Both
            ' return CStr(False), which is the string "False", before any query runs.
            If strFileRecCount = 1 OrElse (strFileRecCount = 2 AndAlso strMERFileArray(1) = "") Then
                Return CStr(False)
            End If

            ' The records are copied into an ArrayList, and each branch reads them back by index.
            arrMerFile = New ArrayList
            For I = 0 To strMERFileArray.Length - 1
                arrMerFile.Add(strMERFileArray(I))
            Next
            ' Each record splits on "|<|". StringSplitOptions.None keeps empty fields in place, so
            ' the fixed field indexes used below stay aligned. For example, "0|<|S1|<||<|X" gives
            ' {"0", "S1", "", "X"}, where index 2 is the empty third field.
            strSpiltChar = New String() {"|<|"}
            strFileRecCount = arrMerFile.Count
            If strFileRecCount = 0 Then
                Return CStr(False)
            End If

            ' Only the exact word ENTOURAGE, in any case, sets the flag. Every other value,
            ' including an empty one, takes the Apple path and writes to sync_id_apple. Lookups by
            ' sync id below search both columns, so this choice affects only which column is
            ' written.
            If pSyncApp.ToUpper() = "ENTOURAGE" Then
                bolEntourage = True
            End If

            ' Any other type string matches no Case. In that case nothing is written and the
            ' method returns Nothing.
            Select Case pType.ToUpper()

                Case "CONTACTS"
                    ' Reads the first value-list description for this client with addflag=1 and
                    ' uses it as the tab name of every address created in this batch. The & ""
                    ' turns a missing result into an empty string, not Nothing.
                    strTabName = gf_ExecuteQueryScalar("Select TOP 1 Description " & _
                                                   " from value_lists_values " & _
                                                   " WHERE vl_id=19 " & _
                                                   " AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND addflag=1;",
                                                       HttpContext.Current.Session("cnGlobal")
                                                       ) & ""

                    ' This table maps each system_type_id to the client's own
                    ' communication_type_id. It is loaded once per batch and queried in memory
                    ' with DataTable.Select for each record. Each system type that a record
                    ' reaches must have a row. Otherwise Select returns an empty array, indexing
                    ' (0) throws, and the outer Catch ends the rest of the batch.
                    dtCommunicaiontype = gf_GetDataTable2(
                                                    CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                                    "SELECT communication_type_id,system_type_id FROM pref_communication_types WHERE ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client"))
                                                    )
                    ' These value-list ids and sort orders are copied as checkbox rows onto every
                    ' contact created below. They are loaded once, not per record.
                    dtCommunicaitonvalue = gf_GetDataTable2(
                                                    CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                                    "SELECT vl_values_id,sort_order FROM value_lists_values " & _
                                                    " WHERE vl_id=20 " & _
                                                    " AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND addflag=1;"
                                                    )

                    ' The contact record layout is as follows. Index 0 is the server contact id,
                    ' or "0"/blank for new. Index 1 is the device sync id, 9 the company, 10 the
                    ' contact name, 11-14 salutation, first, last and middle initial, and 15 the
                    ' job title. Indexes 16-20 hold the address, 21 comments and 22 the contact
                    ' type. Indexes 23-31 hold communication values, and 32-34 extra values paired
                    ' with 25-27. Both branches read index 34, so a record with fewer than 35
                    ' fields throws and ends the batch.
                    For I = 1 To arrMerFile.Count - 1
                        strIDs = arrMerFile.Item(I).ToString.Split(strSpiltChar, StringSplitOptions.None)
                        ' When the device sends no server id, the contact is resolved by its
                        ' device sync id in either the Apple or the Entourage column. A contact
                        ' synced before is therefore updated, not duplicated. Quotes are doubled
                        ' so that "O'Neil" is sent as 'O''Neil'.
                        If strIDs(0).ToString = "0" OrElse strIDs(0).Trim = "" Then
                            strIDs(0) = gf_ExecuteQueryScalar("SELECT Contact_ID " & _
                                                        " FROM user_sync_contact " & _
                                                        " WHERE sync_id_apple='" & strIDs(1).Replace("'", "''") & "'" & _
                                                        " OR sync_id_entourage='" & strIDs(1).Replace("'", "''") & "'", _
                                             HttpContext.Current.Session("cnGlobal"))
                        End If
                        ' The id is tested again after the lookup. Only a record still without a
                        ' server id creates a new contact.
                        If strIDs(0).ToString = "0" OrElse (strIDs(0).ToString.Trim = "") Then
                            'Insert New Contact
                            objNewContact = New Contact
                            objNewAddress = New ContactAddressdetails

                            ' ContactID keeps the contact GUID because objGUID is reused a few
                            ' lines down for the address id. Both ids are needed afterwards for
                            ' the communication rows and the link rows.
                            objGUID = Guid.NewGuid()
                            ContactID = objGUID
                            objNewContact.contact_id = objGUID
                            objNewContact.clc_flag_billing = "white"
                            objNewContact.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                            objNewContact.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                            objNewContact.create_date = Date.Now
                            objNewContact.modify_date = Date.Now
                            objNewContact.ol_client_id = HttpContext.Current.Session("gs_ol_client")

                            ' Each field is cut to its column width with Left, which returns the
                            ' whole string when it is shorter. For example, a 120-character name
                            ' keeps its first 100 characters, and a 40-character name is stored
                            ' unchanged.
                            objNewContact.contact_name = Microsoft.VisualBasic.Left(strIDs(10), 100)
                            objNewContact.salutation = Microsoft.VisualBasic.Left(strIDs(11), 50)
                            objNewContact.first_name = Microsoft.VisualBasic.Left(strIDs(12), 50)
                            objNewContact.last_name = Microsoft.VisualBasic.Left(strIDs(13), 50)
                            objNewContact.middle_initial = Microsoft.VisualBasic.Left(strIDs(14), 6)
                            objNewContact.company_name = Microsoft.VisualBasic.Left(strIDs(9), 50)
                            ' The display name is built from the same truncated first, last and
                            ' middle values that are stored. This keeps the display name
                            ' consistent with the stored parts. The two empty arguments pass no
                            ' further name parts.
                            objNewContact.clc_contact_name_display = ff_FormatContactName(Microsoft.VisualBasic.Left(strIDs(12), 50), Microsoft.VisualBasic.Left(strIDs(13), 50), "", "", Microsoft.VisualBasic.Left(strIDs(14), 6))
                            objNewContact.job_title = Microsoft.VisualBasic.Left(strIDs(15), 50)
                            objNewContact.contact_type = Microsoft.VisualBasic.Left(strIDs(22), 50)
                            objNewContact.misc_comments = Microsoft.VisualBasic.Left(strIDs(21), 3000)

                            ' The contact row is written before the address because the address
                            ' row carries ContactID.
                            objNewContact.Create()

                            objGUID = Guid.NewGuid()
                            objNewAddress.address_id = objGUID
                            objNewAddress.contact_id = ContactID
                            AddressID = objGUID
                            objNewAddress.salutation = strIDs(11)
                            objNewAddress.first_name = Microsoft.VisualBasic.Left(strIDs(12), 50)
                            objNewAddress.last_name = Microsoft.VisualBasic.Left(strIDs(13), 50)
                            objNewAddress.middle_initial = Microsoft.VisualBasic.Left(strIDs(14), 6)
                            objNewAddress.company_name = Microsoft.VisualBasic.Left(strIDs(9), 50)
                            objNewAddress.address1 = Microsoft.VisualBasic.Left(strIDs(16), 55)
                            objNewAddress.city = Microsoft.VisualBasic.Left(strIDs(17), 30)
                            objNewAddress.state = Microsoft.VisualBasic.Left(strIDs(18), 50)
                            objNewAddress.zip = Microsoft.VisualBasic.Left(strIDs(19), 15)
                            objNewAddress.country = Microsoft.VisualBasic.Left(strIDs(20), 50)
                            ' Marking the address with sync_flag=1 matters beyond this insert. The
                            ' update branch finds a contact's address by querying sync_flag=1.
                            ' This flag is what later edits from the device attach to. tab_number
                            ' 1 makes it the first tab.
                            objNewAddress.tab_name = strTabName
                            objNewAddress.tab_number = 1
                            objNewAddress.sync_flag = 1
                            objNewAddress.directory_flag = 1
                            objNewAddress.mailing_flag = 1
                            objNewAddress.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                            objNewAddress.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                            objNewAddress.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                            objNewAddress.create_date = Date.Now
                            objNewAddress.modify_date = Date.Now
                            objNewAddress.InsertAddressDetails()

                            ' retFlag starts at 1 and acts as a running counter. Each
                            ' ff_Save_Commuication call receives the current value, and whatever
                            ' it returns is passed to the next call. The value is threaded through
                            ' every communication saved for this contact, in the order the calls
                            ' appear.
                            retFlag = 1
                            ' Type-1 values come from fields 25, 26 and 27, each with its extra
                            ' value from 32, 33 or 34. Blank values are skipped, so a contact with
                            ' only field 26 filled gets a single row.
                            Dim cTypIDE1 As Object = dtCommunicaiontype.Select("system_type_id=1")(0)("communication_type_id")
                            objCommunicationGUID = If(cTypIDE1 Is Nothing, Nothing, DirectCast(cTypIDE1, Guid))
                            If strIDs(25).Trim <> "" Then
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(25), 1, AddressID, ContactID, retFlag, strIDs(32))
                            End If
                            If strIDs(26).Trim <> "" Then
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(26), 1, AddressID, ContactID, retFlag, strIDs(33))
                            End If
                            If strIDs(27).Trim <> "" Then
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(27), 1, AddressID, ContactID, retFlag, strIDs(34))
                            End If

                            'Send email
                            Dim cTypIDE2 As Object = dtCommunicaiontype.Select("system_type_id=4")(0)("communication_type_id")
                            ' Type-4 values come from fields 28-30 and are saved without an extra
                            ' value. This is the same system type that the email branch reads as a
                            ' user's Email1 address.
                            objCommunicationGUID = If(cTypIDE2 Is Nothing, Nothing, DirectCast(cTypIDE2, Guid))
                            If strIDs(28).Trim <> "" Then
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(28), 4, AddressID, ContactID, retFlag, "")
                            End If
                            If strIDs(29).Trim <> "" Then
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(29), 4, AddressID, ContactID, retFlag, "")
                            End If
                            If strIDs(30).Trim <> "" Then
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(30), 4, AddressID, ContactID, retFlag, "")
                            End If

                            ' The single-value types 6, 2 and 3 resolve their communication type
                            ' only when their field is non-blank. In the create branch, a client
                            ' lacking one of these types fails only when a value for it is
                            ' present.
                            If strIDs(31).Trim <> "" Then
                                Dim cTypIDE3 As Object = dtCommunicaiontype.Select("system_type_id=6")(0)("communication_type_id")
                                objCommunicationGUID = If(cTypIDE3 Is Nothing, Nothing, DirectCast(cTypIDE3, Guid))
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(31), 6, AddressID, ContactID, retFlag, "")
                            End If
                            If strIDs(23).Trim <> "" Then
                                Dim cTypIDE4 As Object = dtCommunicaiontype.Select("system_type_id=2")(0)("communication_type_id")
                                objCommunicationGUID = If(cTypIDE4 Is Nothing, Nothing, DirectCast(cTypIDE4, Guid))
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(23), 2, AddressID, ContactID, retFlag, "")
                            End If
                            If strIDs(24).Trim <> "" Then
                                Dim cTypIDE5 As Object = dtCommunicaiontype.Select("system_type_id=3")(0)("communication_type_id")
                                objCommunicationGUID = If(cTypIDE5 Is Nothing, Nothing, DirectCast(cTypIDE5, Guid))
                                retFlag = ff_Save_Commuication(objCommunicationGUID, strIDs(24), 3, AddressID, ContactID, retFlag, "")
                            End If

                            ' The mapping row ties the new contact to the device sync id in the
                            ' column for the current app. flag_for_search is written as 1. The
                            ' update branch skips a record whose mapping reads "0", so a freshly
                            ' created contact is not skipped on its next sync.
                            If bolEntourage Then
                                strCommunicationSelectSQL = "Insert INTO user_sync_Contact " & _
                                        "([user_sync_contact_id] " & _
                                        ",[user_id]  " & _
                                        ",[contact_id] " & _
                                        ",[ol_client_id] " & _
                                        ",[sync_id_entourage]" & _
                                        ",[flag_for_search]  " & _
                                        ") "
                            Else
                                strCommunicationSelectSQL = "Insert INTO user_sync_Contact " & _
                                        "([user_sync_contact_id] " & _
                                        ",[user_id]  " & _
                                        ",[contact_id] " & _
                                        ",[ol_client_id] " & _
                                        ",[sync_id_apple]" & _
                                        ",[flag_for_search]  " & _
                                        ") "
                            End If

                            ' The VALUES hold a new mapping id, the session user, the new contact
                            ' id, the client number and the escaped device sync id, in the column
                            ' order listed above. Only the sync id comes from the device, which is
                            ' why only it is quote-escaped.
                            strCommunicationSelectSQL = strCommunicationSelectSQL & "Values('" & Guid.NewGuid().ToString & "','" _
                                & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString & "','" & ContactID.ToString & "'," _
                                & CInt(HttpContext.Current.Session("gs_ol_client")) & "," & "'" & strIDs(1).Replace("'", "''") & "',1 );"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strCommunicationSelectSQL)

                            ' This links the new contact to the session user in user_Contact,
                            ' separately from the sync mapping row above.
                            strCommunicationSelectSQL = "Insert INTO user_Contact " & _
                                    "([user_contact_id]" & _
                                    ",[user_id] " & _
                                    ",[contact_id] " & _
                                    ",[ol_client_id]" & _
                                    ") "
                            strCommunicationSelectSQL = strCommunicationSelectSQL & "Values('" & Guid.NewGuid().ToString & "' ,'" _
                                & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString & "','" & ContactID.ToString & "', " & CInt(HttpContext.Current.Session("gs_ol_client")) & ");"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strCommunicationSelectSQL)

                            ' One checkbox row is inserted per value-list row. The same Contact
                            ' object is reused, but each pass gets a new contact_check_box_id so
                            ' the rows stay distinct. For example, three value-list rows give
                            ' three InsertCheckBoxDtails calls for this contact. An empty or
                            ' missing table writes none.
                            If Not dtCommunicaitonvalue Is Nothing AndAlso dtCommunicaitonvalue.Rows.Count <> 0 Then
                                For i1 = 0 To dtCommunicaitonvalue.Rows.Count() - 1
                                    objNewContact.contact_check_box_id = Guid.NewGuid()
                                    ' The cell is cast straight to Guid. The Is Nothing test
                                    ' compares a DataRow cell, which holds DBNull rather than
                                    ' Nothing when empty.
                                    objNewContact.vl_values_id = If(dtCommunicaitonvalue.Rows(i1)("vl_values_id") Is Nothing, Nothing, DirectCast(dtCommunicaitonvalue.Rows(i1)("vl_values_id"), Guid))
                                    objNewContact.is_visible = 1
                                    objNewContact.sort_order = dtCommunicaitonvalue.Rows(i1)("sort_order")
                                    objNewContact.InsertCheckBoxDtails()
                                Next
                            End If

                        Else
                            'Update contact
                            strCheckBoxID = ""
                            ' In the update branch, the mapping's flag is read by device sync id,
                            ' across both app columns.
                            strCheckBoxID = gf_ExecuteQueryScalar("SELECT flag_for_search " & _
                                                        " FROM user_sync_contact " & _
                                                        " WHERE sync_id_apple='" & strIDs(1).Replace("'", "''") & "'" & _
                                                        " OR sync_id_entourage='" & strIDs(1).Replace("'", "''") & "'",
                                             HttpContext.Current.Session("cnGlobal"))

                            ' A mapping flagged "0" makes the whole record be skipped: contact,
                            ' address, communications and mapping stay as they are. A missing
                            ' mapping returns something other than "0", so processing goes on.
                            If strCheckBoxID = "0" Then
                                Continue For
                            End If

                            ' The contact is loaded by the resolved id. Only the modifier and
                            ' modify date are set before Update. The name, company and title
                            ' fields from the record are applied to the sync address below, not to
                            ' the contact row.
                            objNewContact = New Contact(Guid.Parse(strIDs(0)))
                            objNewContact.contact_id = Guid.Parse(strIDs(0))

                            objNewContact.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                            objNewContact.modify_date = Date.Now
                            objNewContact.Update()

                            ' Looks up the contact's address marked sync_flag=1, which is the one
                            ' the create branch writes. Guid.Parse throws if no such address
                            ' exists, and the outer Catch then ends the batch.
                            Dim vaddressID = gf_ExecuteQueryScalar("SELECT address_id " & _
                                                            "From Address " & _
                                                            "WHERE ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND Contact_ID='" & strIDs(0).ToString & "' " & _
                                                            " AND sync_flag=1;", _
                                                            HttpContext.Current.Session("cnGlobal"))
                            Dim AddressDT As Guid = Guid.Parse(vaddressID)

                            objNewAddress = New ContactAddressdetails(AddressDT)
                            objNewAddress.address_id = AddressDT
                            ' Each address field is overwritten only when the device sends a
                            ' non-blank value. Blank fields keep what the server holds. For
                            ' example, a record with an empty city leaves the stored city
                            ' untouched while still updating a changed zip.
                            If strIDs(11).Trim <> "" Then
                                objNewAddress.salutation = Microsoft.VisualBasic.Left(strIDs(11), 50)
                            End If
                            If strIDs(12).Trim <> "" Then
                                objNewAddress.first_name = Microsoft.VisualBasic.Left(strIDs(12), 50)
                            End If
                            If strIDs(13).Trim <> "" Then
                                objNewAddress.last_name = Microsoft.VisualBasic.Left(strIDs(13), 50)
                            End If
                            If strIDs(14).Trim <> "" Then
                                objNewAddress.middle_initial = Microsoft.VisualBasic.Left(strIDs(14), 6)
                            End If
                            If strIDs(9).Trim <> "" Then
                                objNewAddress.company_name = Microsoft.VisualBasic.Left(strIDs(9), 50)
                            End If
                            If strIDs(16).Trim <> "" Then
                                objNewAddress.address1 = Microsoft.VisualBasic.Left(strIDs(16), 55)
                            End If
                            If strIDs(17).Trim <> "" Then
                                objNewAddress.city = Microsoft.VisualBasic.Left(strIDs(17), 30)
                            End If
                            If strIDs(18).Trim <> "" Then
                                objNewAddress.state = Microsoft.VisualBasic.Left(strIDs(18), 50)
                            End If
                            If strIDs(19).Trim <> "" Then
                                objNewAddress.zip = Microsoft.VisualBasic.Left(strIDs(19), 15)
                            End If
                            If strIDs(20).Trim <> "" Then
                                objNewAddress.country = Microsoft.VisualBasic.Left(strIDs(20), 50)
                            End If
                            objNewAddress.modify_date = Date.Now
                            objNewAddress.UpdateAddressDetails()

                            ' Loads the address's existing type-1 rows. They are paired with
                            ' fields 25-27 by position in the order the query returns them, since
                            ' no ORDER BY is given.
                            dtComm = gf_GetDataTable2(
                                CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                "SELECT *  FROM communications" & _
                                " WHERE  ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND address_id='" & AddressDT.ToString & "' AND system_type_id=1;")

                            ' Sets the next sort order as one above the highest over all of this
                            ' address's communications. Val turns an empty result into 0. No rows
                            ' gives 1, and a highest value of 4 gives 5. The counter is then
                            ' threaded through every update or save below for this contact.
                            intReccount = Val(gf_ExecuteQueryScalar(
                                    "SELECT MAX(Sort_Order) " & _
                                    " FROM communications" & _
                                    " WHERE  ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND address_id='" & AddressDT.ToString & "'",
                                    HttpContext.Current.Session("cnGlobal")) & "") + 1
                            Dim ddTypIDE1 As Object = dtCommunicaiontype.Select("system_type_id=1")(0)("communication_type_id")
                            objCommunicationGUID = If(ddTypIDE1 Is Nothing, Nothing, DirectCast(ddTypIDE1, Guid))
                            ' There are three slots. Slot k updates the k-th existing row when
                            ' there is one, and otherwise inserts. For example, with one existing
                            ' row, slot 0 updates it and slots 1 and 2 insert. Unlike the create
                            ' branch, blank values are passed on as well.
                            For i1 = 0 To 2
                                If i1 = 0 Then
                                    If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 1 Then
                                        intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(25), 1, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(0)("communication_id"), strIDs(32))
                                    Else
                                        intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(25), 1, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                                    End If
                                ElseIf i1 = 1 Then
                                    If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 2 Then
                                        intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(26), 1, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(1)("communication_id"), strIDs(33))
                                    Else
                                        intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(26), 1, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                                    End If
                                ElseIf i1 = 2 Then
                                    If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 3 Then
                                        intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(27), 1, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(2)("communication_id"), strIDs(34))
                                    Else
                                        intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(27), 1, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                                    End If
                                End If
                            Next
                            ' The table is cleared before the variable is pointed at the next
                            ' query's result.
                            If Not dtComm Is Nothing Then
                                dtComm.Clear()
                            End If

                            ' Type-4 rows are paired the same way with fields 28-30, without extra
                            ' values.
                            dtComm = gf_GetDataTable2(
                                CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                "SELECT *  FROM communications" & _
                                " WHERE  ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND address_id='" & AddressDT.ToString & "' AND system_type_id=4;")
                            Dim ddTypIDE2 As Object = dtCommunicaiontype.Select("system_type_id=4")(0)("communication_type_id")
                            objCommunicationGUID = If(ddTypIDE2 Is Nothing, Nothing, DirectCast(ddTypIDE2, Guid))
                            For i1 = 0 To 2
                                If i1 = 0 Then
                                    If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 1 Then
                                        intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(28), 4, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(0)("communication_id"), "")
                                    Else
                                        intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(28), 4, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                                    End If
                                ElseIf i1 = 1 Then
                                    If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 2 Then
                                        intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(29), 4, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(1)("communication_id"), "")
                                    Else
                                        intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(29), 4, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                                    End If
                                ElseIf i1 = 2 Then
                                    If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 3 Then
                                        intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(30), 4, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(2)("communication_id"), "")
                                    Else
                                        intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(30), 4, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                                    End If
                                End If
                            Next
                            If Not dtComm Is Nothing Then
                                dtComm.Clear()
                            End If

                            dtComm = gf_GetDataTable2(
                                CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                "SELECT *  FROM communications" & _
                                " WHERE  ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND address_id='" & AddressDT.ToString & "' AND system_type_id=6;")
                            ' Types 6, 2 and 3 each have a single slot. The first existing row is
                            ' updated, or a new one is saved. These types are resolved whether or
                            ' not a value was sent, so an update needs the client to have rows for
                            ' types 1, 4, 6, 2 and 3.
                            Dim ddTypIDE3 As Object = dtCommunicaiontype.Select("system_type_id=6")(0)("communication_type_id")
                            objCommunicationGUID = If(ddTypIDE3 Is Nothing, Nothing, DirectCast(ddTypIDE3, Guid))
                            If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 1 Then
                                intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(31), 6, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(0)("communication_id"), "")
                            Else
                                intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(31), 6, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                            End If
                            If Not dtComm Is Nothing Then
                                dtComm.Clear()
                            End If

                            dtComm = gf_GetDataTable2(
                                CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                "SELECT *  FROM communications" & _
                                " WHERE  ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND address_id='" & AddressDT.ToString & "' AND system_type_id=2;")
                            Dim ddTypIDE4 As Object = dtCommunicaiontype.Select("system_type_id=2")(0)("communication_type_id")
                            objCommunicationGUID = If(ddTypIDE4 Is Nothing, Nothing, DirectCast(ddTypIDE4, Guid))
                            If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 1 Then
                                intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(23), 2, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(0)("communication_id"), "")
                            Else
                                intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(23), 2, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                            End If

                            If Not dtComm Is Nothing Then
                                dtComm.Clear()
                            End If

                            dtComm = gf_GetDataTable2(
                                CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                "SELECT *  FROM communications" & _
                                " WHERE  ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND address_id='" & AddressDT.ToString & "' AND system_type_id=3;")
                            Dim ddTypIDE5 As Object = dtCommunicaiontype.Select("system_type_id=3")(0)("communication_type_id")
                            objCommunicationGUID = If(ddTypIDE5 Is Nothing, Nothing, DirectCast(ddTypIDE5, Guid))
                            If Not dtComm Is Nothing AndAlso dtComm.Rows.Count >= 1 Then
                                intReccount = ff_Update_Commuication(objCommunicationGUID, strIDs(24), 3, AddressDT, Guid.Parse(strIDs(0)), intReccount, dtComm.Rows(0)("communication_id"), "")
                            Else
                                intReccount = ff_Save_Commuication(objCommunicationGUID, strIDs(24), 3, AddressDT, Guid.Parse(strIDs(0)), intReccount, "")
                            End If

                            'Update user Sync contact table
                            EmailContactID = "SELECT TOP 1 user_sync_contact_id " & _
                                            " FROM user_sync_Contact" & _
                                            " WHERE Contact_ID='" & strIDs(0) & "'"
                            ' Finds any mapping row for this contact by contact id, whichever user
                            ' it belongs to. It takes the first match. The & "" turns a missing
                            ' result into an empty string for the test below.
                            strUserSyncID = gf_ExecuteQueryScalar(EmailContactID, _
                                                 HttpContext.Current.Session("cnGlobal")) & ""

                            ' A missing mapping is inserted with flag 1. An existing one has only
                            ' the current app's sync-id column rewritten. The other app's id and
                            ' flag_for_search are left as they are.
                            If (strUserSyncID.Trim = "") Then
                                If bolEntourage Then
                                    EmailContactID = "Insert INTO user_sync_Contact " & _
                                               "([user_sync_contact_id] " & _
                                               ",[user_id]  " & _
                                               ",[contact_id] " & _
                                               ",[ol_client_id] " & _
                                               ",[sync_id_entourage]" & _
                                               ",[flag_for_search]  " & _
                                               ") "
                                Else
                                    EmailContactID = "Insert INTO user_sync_Contact " & _
                                               "([user_sync_contact_id] " & _
                                               ",[user_id]  " & _
                                               ",[contact_id] " & _
                                               ",[ol_client_id] " & _
                                               ",[sync_id_apple]" & _
                                               ",[flag_for_search]  " & _
                                               ") "
                                End If

                                EmailContactID = EmailContactID & _
                                                    "Values('" & Guid.NewGuid.ToString & "','" _
                                                    & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString & "','" & strIDs(0) & "'," _
                                                    & CInt(HttpContext.Current.Session("gs_ol_client")) & "," & "'" & strIDs(1).Replace("'", "''") & "',1);"
                            Else
                                If bolEntourage Then
                                    EmailContactID = "Update user_sync_Contact " & _
                                        "SET [sync_id_entourage]='" & strIDs(1).Replace("'", "''") & "' "
                                Else
                                    EmailContactID = "Update user_sync_Contact " & _
                                        "SET [sync_id_apple]='" & strIDs(1).Replace("'", "''") & "' "
                                End If

                                ' The update targets the single mapping row found above by its own
                                ' id.
                                EmailContactID = EmailContactID & " WHERE [user_sync_contact_id] ='" & strUserSyncID & "'"
                            End If
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), EmailContactID)

                        End If
                    Next

                ' The event record layout is as follows. Index 0 is the server event id or
                ' "0"/blank. Index 1 is the device sync id, 5 an attachments directory, 6 a comma
                ' list of paths and 7 a comma list of file names. Index 9 is the title, 10 the
                ' start, 11 the end, 13 the description, 14 "1" for all-day, and 15 the
                ' participant addresses.
                Case "EVENTS"
                    For I = 1 To arrMerFile.Count - 1
                        ' Project and contact are reset for each record so values from the
                        ' previous event cannot leak into this event's document links.
                        strProjectID = ""
                        ProjContact = ""
                        ' Fresh business objects are created for each record, so property values
                        ' set for one event do not carry over to the next.
                        objNewEvents = New clsEvents
                        objNewEventAttendee = New clsEvent_Attendees

                        objNewDocument = New Document
                        objDoc_project = New document_project
                        objProjectConatct = New document_contact
                        objEventDoc = New event_document

                        strMerArray = arrMerFile.Item(I).ToString.Split(strSpiltChar, StringSplitOptions.None)
                        ' An event with no server id is resolved through user_sync_event by its
                        ' device sync id in either app column, as for contacts.
                        If strMerArray(0).ToString = "0" OrElse strMerArray(0).Trim = "" Then
                            strMerArray(0) = gf_ExecuteQueryScalar("SELECT Event_ID " & _
                                                        " FROM user_sync_event " & _
                                                        " WHERE sync_id_apple='" & strMerArray(1).Replace("'", "''") & "'" & _
                                                        " OR sync_id_entourage='" & strMerArray(1).Replace("'", "''") & "'", _
                                             HttpContext.Current.Session("cnGlobal"))
                        End If
                        ' Only a record still without a server id after the lookup creates a new
                        ' event.
                        If strMerArray(0).ToString() = "0" OrElse strMerArray(0).ToString.Trim = "" Then
                            'Save new event record
                            objNewEvents.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                            objNewEvents.create_date = Date.Now
                            objNewEvents.modify_date = Date.Now
                            objNewEvents.ol_client_id = HttpContext.Current.Session("gs_ol_client")

                            strEventsTitle = strMerArray(9)
                            ' A colon in the title triggers the project-number parse. For example,
                            ' "[P100]:Site visit" splits on "]" to "[P100", which loses its "[" to
                            ' give "P100". That number is looked up within the client, and a match
                            ' sets ProjectID.
                            If strEventsTitle.Contains(":") Then  'Verify if the event have the project number
                                strProjectNumber = strEventsTitle.Split("]")(0).Replace("[", "")
                                strProjectID = gf_ExecuteQueryScalar("SELECT Project_ID From Project WHERE Project_Number='" & strProjectNumber.Trim.Replace("'", "''") & "'" & _
                                                               " AND " & _
                                                               " ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")), _
                                                     HttpContext.Current.Session("cnGlobal")) & ""
                                If strProjectID.Trim <> "" Then
                                    objNewEvents.ProjectID = Guid.Parse(strProjectID)
                                End If
                                ' Keeps the text after the first colon up to the next colon.
                                ' "[P100]:Site visit" becomes "Site visit", and "a:b:c" keeps "b".
                                strEventsTitle = strEventsTitle.Split(":")(1)

                            End If
                            objNewEvents.Event_Title = Microsoft.VisualBasic.Left(strEventsTitle, 100)
                            ' The raw string is first checked with IsDate after conversion to US
                            ' format. It is then parsed exactly, using a format chosen for that
                            ' string, in the en-US culture. A value that fails the check leaves
                            ' the date and its time Nothing, not throwing.
                            If IsDate(ConvertToUSDateFormat(strMerArray(10))) Then
                                objNewEvents.EventDate = Date.ParseExact(strMerArray(10), GetDateFormatter(strMerArray(10)), New CultureInfo("en-US"))
                                objNewEvents.StartDate = objNewEvents.EventDate
                                ' Stores the start's time of day as a string, such as "14:30:00"
                                ' for a 2:30 pm start.
                                objNewEvents.EventStartTime = Date.Parse(objNewEvents.StartDate).TimeOfDay.ToString
                            Else
                                objNewEvents.EventDate = Nothing
                                objNewEvents.StartDate = Nothing
                                objNewEvents.EventStartTime = Nothing
                            End If
                            If IsDate(ConvertToUSDateFormat(strMerArray(11))) Then
                                objNewEvents.EndDate = Date.ParseExact(strMerArray(11), GetDateFormatter(strMerArray(11)), New CultureInfo("en-US"))
                                objNewEvents.EventEndTime = Date.Parse(objNewEvents.EndDate).TimeOfDay.ToString
                            Else
                                objNewEvents.EndDate = Nothing
                                objNewEvents.EventEndTime = Nothing
                            End If

                            ' A duration is computed only when both ends parse. VB's DateDiff by
                            ' hour returns whole hours, so 09:00 to 11:45 gives 2. Otherwise the
                            ' duration and hours are 0.
                            If IsDate(ConvertToUSDateFormat(strMerArray(10))) AndAlso IsDate(ConvertToUSDateFormat(strMerArray(11))) Then
                                decHours = DateDiff(DateInterval.Hour, Date.Parse(objNewEvents.StartDate), Date.Parse(objNewEvents.EndDate))
                            Else
                                decHours = 0
                            End If
                            objNewEvents.duration = decHours
                            objNewEvents.EventHrs = decHours
                            objNewEvents.EventDescription = Microsoft.VisualBasic.Left(strMerArray(13), 1000)

                            'Set as all day event
                            If strMerArray(14) = "1" Then
                                objNewEvents.EventAllDay = True
                            Else
                                objNewEvents.EventAllDay = False
                            End If

                            ' Every new event gets this fixed type id and the type name
                            ' "Appointment". A new GUIDevent_id is generated so the row can be
                            ' found again after saving.
                            objNewEvents.Event_Type_ID = Guid.Parse("{00000003-0000-0000-0000-000000000000}")
                            objNewEvents.EventType = "Appointment"
                            objNewEvents.GUIDevent_id = Guid.NewGuid()

                            ' SaveRecord with empty arguments creates the event.
                            objNewEvents.SaveRecord("", "")
                            ' The integer event id is fetched back by the GUID set above. It is
                            ' needed for attendees, document links, the attachment folder name and
                            ' the sync mapping. Val turns a missing row into 0.
                            intOLEvent_ID = Val(gf_ExecuteQueryScalar("select event_id from event where GUIDevent_id = '" & objNewEvents.GUIDevent_id.ToString() & "';", _
                                                                  HttpContext.Current.Session("cnGlobal")) & "")
                            'Process all participants and allocate them to the event if found
                            If strMerArray(15).Trim <> "" Then
                                strMerArray(15) = strMerArray(15).Replace(" ", "").Replace(">", "").Replace("<", "")
                                If strMerArray(15).Contains(",") Then
                                    strParticipantsArray = strMerArray(15).Split(",")
                                Else
                                    strParticipantsArray = strMerArray(15).Split(";")
                                End If
                                For j = 0 To strParticipantsArray.Length - 1
                                    ' Each participant is matched to the first contact in this
                                    ' client that has a communication whose description equals the
                                    ' address exactly.
                                    strCommunicationSelectSQL = "SELECT Top 1 C.Contact_ID,C.User_ID,C.Contact_Name " & _
                                            " FROM Contact C INNER JOIN Address A ON C.Contact_ID=A.Contact_ID INNER JOIN Communications CO ON A.address_id=CO.address_ID "

                                    strCommunicationSelectSQL = strCommunicationSelectSQL & "WHERE co.ol_client_ID=" _
                                        & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND co.description='" _
                                        & strParticipantsArray(j).Replace("'", "''") & "';"

                                    dtCheck = gf_GetDataTable2(
                                               CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                               strCommunicationSelectSQL
                                               )

                                    If Not dtCheck Is Nothing AndAlso dtCheck.Rows.Count <> 0 Then
                                        ' ProjContact is overwritten on each match, so the last
                                        ' matched participant is the contact the attachments below
                                        ' are linked to.
                                        ProjContact = dtCheck.Rows(0)("Contact_id").ToString
                                        ' A matched contact with a user_id is added as a team
                                        ' attendee keyed by user. Any other contact is added by
                                        ' contact id. In both cases a COUNT check on this event
                                        ' keeps the same person from being added twice.
                                        If dtCheck.Rows(0)("user_id") IsNot DBNull.Value Then
                                            'Means that contact is a tgeam member
                                            strCommunicationSelectSQL = "SELECT COUNT(Event_Attendee_ID) " & _
                                                          " FROM Event_Attendee WHERE user_id='" & dtCheck.Rows(0)("user_id").ToString & "' " & _
                                                          " AND Event_id=" & intOLEvent_ID & ";"
                                            If Val(gf_ExecuteQueryScalar(strCommunicationSelectSQL,
                                                   HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                                objNewEventAttendee.Event_id_Attendee = intOLEvent_ID
                                                objNewEventAttendee.user_id_Attendee = dtCheck.Rows(0)("user_id").ToString
                                                objNewEventAttendee.clc_user_name_Attendee = dtCheck.Rows(0)("Contact_Name")
                                                objNewEventAttendee.ol_client_id_Attendee = CInt(HttpContext.Current.Session("gs_ol_client"))
                                                objNewEventAttendee.Insert_AssignProjectContactstoAsAttendee("Team")
                                            End If
                                        Else
                                            strCommunicationSelectSQL = "SELECT COUNT(Event_Attendee_ID) " & _
                                                          " FROM Event_Attendee WHERE Contact_ID='" & dtCheck.Rows(0)("Contact_id").ToString & "' " & _
                                                          " AND Event_id=" & intOLEvent_ID & ";"
                                            If Val(gf_ExecuteQueryScalar(strCommunicationSelectSQL,
                                                   HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                                objNewEventAttendee.Event_id_Attendee = intOLEvent_ID
                                                objNewEventAttendee.contact_id_Attendee = dtCheck.Rows(0)("Contact_id")
                                                objNewEventAttendee.clc_user_name_Attendee = dtCheck.Rows(0)("Contact_Name")
                                                objNewEventAttendee.ol_client_id_Attendee = CInt(HttpContext.Current.Session("gs_ol_client"))
                                                objNewEventAttendee.Insert_AssignProjectContactstoAsAttendee("")
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            ' The file-name, path and directory fields are each cut to 500
                            ' characters. For example, names "a.pdf,b.doc" with paths
                            ' "X/a.pdf,X/b.doc" give two attachments paired by position.
                            strEventsDescription = Microsoft.VisualBasic.Left(strMerArray(7), 500)
                            strPath = Microsoft.VisualBasic.Left(strMerArray(6), 500)
                            strAttachmentsDir = Microsoft.VisualBasic.Left(strMerArray(5), 500)

                            ' When the device sends no directory, a default is built from the
                            ' user's sync folder followed by "/Applescript/Attachments_Event/".
                            If strAttachmentsDir.Trim = "" Then
                                strAttachmentsDir = (gf_ExecuteQueryScalar("SELECT sync_folder " & _
                                           " FROM user_sync_options " & _
                                           " WHERE user_ID='" & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString() & _
                                           "' AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";", _
                                         HttpContext.Current.Session("cnGlobal"))) & "/Applescript/Attachments_Event/"
                            End If

                            'Save attachments to directory
                            If strEventsDescription.Trim <> "" Then
                                ' Names and paths are matched by index. The paths list needs at
                                ' least as many entries as the names list, or indexing throws and
                                ' ends the batch.
                                arrFileName = strEventsDescription.Split(",")
                                arrPaths = strPath.Split(",")

                                ' Every document created for this event stores this folder as its
                                ' doc_path, for example "Event Attachments/EventID_55/" for event
                                ' 55.
                                strOLEventsPath = "Event Attachments/EventID_" & intOLEvent_ID.ToString() & "/"
                                strEventAttDesc = ""


                                ' Reads the client's Windows document-link root. An empty result
                                ' becomes an empty string.
                                strEventAttDesc = (gf_ExecuteQueryScalar("SELECT doc_link_path_win " & _
                                          " FROM preferences " & _
                                         " WHERE  ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                         HttpContext.Current.Session("cnGlobal"))) & ""

                                If strProjectID.Trim <> "" Then
                                    strAssignmentPath = ""
                                    strAssignmentPath = ""

                                    If strAssignmentPath.Trim <> "" Then
                                        strFileStorageStructure = strAssignmentPath & "/" & strOLEventsPath
                                    Else
                                        'Build the folder pth and default to using the storage structure
                                        strProjectPath = gf_ExecuteQueryScalar("SELECT Project_folder_path " & _
                                              " FROM Project " & _
                                             " WHERE project_id='" & strProjectID & _
                                             "' AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                             HttpContext.Current.Session("cnGlobal")) & ""
                                        strProjectPath = gf_ExecuteQueryScalar("SELECT folder " & _
                                              " FROM Project " & _
                                             " WHERE project_id='" & strProjectID & _
                                             "' AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                             HttpContext.Current.Session("cnGlobal")) & ""

                                        strOLEventsPath_norm = strProjectPath & "/" & strLpfilePath_win & strOLEventsPath

                                        strExpPath = gf_ExecuteQueryScalar("SELECT project_folder_prefix " & _
                                          " FROM preferences " & _
                                         " WHERE  ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                         HttpContext.Current.Session("cnGlobal")) & ""
                                        strFileStorageStructure = "Project Docs/" & strExpPath & strProjectNumber & "/" & strOLEventsPath
                                    End If
                                ElseIf ProjContact <> "" Then
                                    strOLEventsPath_norm = strEventAttDesc & "/Storage/Contact Docs/C" & ProjContact & "/" & strOLEventsPath
                                    strFileStorageStructure = "Contact Docs/C" & ProjContact & strOLEventsPath
                                Else
                                    strOLEventsPath_norm = strEventAttDesc & "/" & strOLEventsPath
                                    strFileStorageStructure = strOLEventsPath
                                End If

                                strFileStorageStructure = ""
                                strOLEventsPath_norm = ""

                                strEventAttTitle = strFileStorageStructure

                                ' Each attachment is handled on its own: the document row is found
                                ' or created, then the project, contact and event links are added
                                ' if missing.
                                For z = 0 To arrFileName.Length - 1
                                    strPath = arrPaths(z)
                                    strEventFileName = arrFileName(z)

                                    ' Looks for a document with this file name that is already
                                    ' linked to this event. The WHERE clause on ED.Event_ID means
                                    ' only linked documents match. The same file name attached to
                                    ' another event therefore gets a new document, and a repeat
                                    ' sync of this event reuses the existing one.
                                    strSQLStmnt = "SELECT TOP 1 D.document_id FROM document D " & vbTab & _
                                     "LEFT JOIN event_document ED ON D.document_id = ED.document_id "
                                    strSQLStmnt = strSQLStmnt & _
                                     "LEFT JOIN email_attachment EA ON D.document_id = EA.document_id " & vbTab & _
                                     "WHERE D.file_name ='" & strEventFileName & "' " & _
                                     "AND ED.Event_ID=" & intOLEvent_ID & ";"

                                    DocumentID = gf_ExecuteQueryScalar(strSQLStmnt,
                                                                       HttpContext.Current.Session("cnGlobal"))

                                    ' An empty result means a new document row is created under a
                                    ' new id. Otherwise the existing id is reused, and objGUID
                                    ' holds the id for the link rows either way.
                                    If DocumentID.Trim = "" Then
                                        'Insert the record to the document table
                                        objGUID = Guid.NewGuid()
                                        objNewDocument.document_id = objGUID
                                        objNewDocument.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                                        objNewDocument.create_date = Date.Now
                                        objNewDocument.modify_date = Date.Now
                                        objNewDocument.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                        objNewDocument.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                        objNewDocument.description = strPath
                                        objNewDocument.doc_path = strOLEventsPath
                                        objNewDocument.document_status = "active"
                                        objNewDocument.file_name = strEventFileName
                                        objNewDocument.file_storage_structure = strEventAttTitle
                                        objNewDocument.record_type = "Document"
                                        objNewDocument.document_date = Date.Now
                                        objNewDocument.use_v9filepath = 1
                                        objNewDocument.title = strEventFileName

                                        ' The extension is the second dot-separated piece, so
                                        ' "plan.pdf" gives "pdf". It is mapped to a document type
                                        ' id. A name without a dot is given the "Folder" document
                                        ' type.
                                        If strEventFileName.Split(".").Length > 1 Then
                                            objNewDocument.clc_file_ext = strEventFileName.Split(".")(1)
                                            objNewDocument.clc_file_type_id = Guid.Parse(pref_document_type.gf_GetDocType(strEventFileName.Split(".")(1), False))
                                        Else
                                            objNewDocument.clc_file_type_id = Guid.Parse(pref_document_type.gf_GetDocType("Folder", True))
                                        End If

                                        objNewDocument.Insert_document()
                                    Else
                                        objGUID = Guid.Parse(DocumentID)
                                    End If

                                    ' Each link table is first counted, and a row is inserted only
                                    ' when the count is 0. Re-syncing the same event therefore
                                    ' does not add duplicate project links.
                                    If strProjectID.Trim <> "" Then
                                        'Insert the record to the document_project table
                                        strSQLStmnt = "SELECT COUNT(DP.document_project_id) " & _
                                                        "FROM document_project DP " & _
                                                        "WHERE " & vbTab & "DP.document_id = '" & DocumentID & "' "
                                        strSQLStmnt = strSQLStmnt & " AND " & vbTab & "DP.project_id = '" & strProjectID & "' AND DP.ol_client_id = " & CInt(HttpContext.Current.Session("gs_ol_client"))

                                        If Val(gf_ExecuteQueryScalar(strSQLStmnt,
                                                                     HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                            objDoc_project.document_project_id = Guid.NewGuid()
                                            objDoc_project.document_id = objGUID
                                            objDoc_project.project_id = Guid.Parse(strProjectID)
                                            objDoc_project.ol_client_id = CInt(HttpContext.Current.Session("gs_ol_client"))

                                            objDoc_project.Insert_document_project()
                                        End If
                                    End If

                                    ' The last matched participant's contact is linked to the
                                    ' document as its default contact, guarded by the same COUNT
                                    ' check.
                                    If ProjContact <> "" Then
                                        strSQLStmnt = "SELECT COUNT (DC.document_contact_id) " & _
                                        "FROM document_contact DC "

                                        strSQLStmnt = strSQLStmnt & " WHERE " & vbTab & "DC.document_id = '" & DocumentID & "' AND " & vbTab & "DC.contact_id ='" & ProjContact & "' AND " & vbTab & "DC.ol_client_id =" & CInt(HttpContext.Current.Session("gs_ol_client"))

                                        If Val(gf_ExecuteQueryScalar(strSQLStmnt,
                                                        HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                            objProjectConatct.document_contact_id = Guid.NewGuid()
                                            objProjectConatct.contact_id = Guid.Parse(ProjContact)
                                            objProjectConatct.ol_client_id = CInt(HttpContext.Current.Session("gs_ol_client"))
                                            objProjectConatct.document_id = objGUID
                                            objProjectConatct.is_default_contact = 1
                                            objProjectConatct.Insert_document_contact()
                                        End If
                                    End If

                                    ' The event-to-document link is added only when missing. This
                                    ' link is also what the document lookup above matches on
                                    ' during later syncs.
                                    strSQLStmnt = "SELECT COUNT(ED.event_document_id) " & _
                                    "FROM event_document ED "

                                    strSQLStmnt = strSQLStmnt & _
                                    "WHERE ED.event_id = '" & intOLEvent_ID & _
                                    "' AND ED.document_id = '" & DocumentID & "'"

                                    If Val(gf_ExecuteQueryScalar(strSQLStmnt,
                                                    HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                        objEventDoc.event_document_id = Guid.NewGuid()
                                        objEventDoc.document_id = objGUID
                                        objEventDoc.event_id = intOLEvent_ID
                                        objEventDoc.ol_client_id = CInt(HttpContext.Current.Session("gs_ol_client"))

                                        objEventDoc.Insert_event_document()
                                    End If
                                Next
                            End If
                            ' The new event's mapping row stores the device sync id in the current
                            ' app's column, with flag_for_search 1.
                            If bolEntourage Then
                                sqlComm = "INSERT INTO user_sync_event " & _
                                    "([user_sync_event_id]" & _
                                    ",[user_id]" & _
                                    ",[event_id]" & _
                                    ",[ol_client_id]" & _
                                    ",[sync_id_entourage]" & _
                                    ",[flag_for_search] " & _
                                    ") "
                            Else
                                sqlComm = "INSERT INTO user_sync_event " & _
                                    "([user_sync_event_id]" & _
                                    ",[user_id]" & _
                                    ",[event_id]" & _
                                    ",[ol_client_id]" & _
                                    ",[sync_id_apple]" & _
                                    ",[flag_for_search] " & _
                                    ") "
                            End If


                            ' The integer event id found after saving is written unquoted. Only
                            ' the device sync id is quote-escaped.
                            sqlComm = sqlComm & "Values('" & Guid.NewGuid.ToString() & "','" _
                                & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString & "'," & intOLEvent_ID & "," _
                                & CInt(HttpContext.Current.Session("gs_ol_client"))

                            sqlComm = sqlComm & "," & "'" & strMerArray(1).Replace("'", "''") & "',1);"

                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlComm)

                        Else
                            'ID exists event update information
                            strSearchItemID = ""
                            ' In the update branch the event's mapping flag is checked first. A
                            ' flag of "0" skips the whole record, as for contacts.
                            strSearchItemID = gf_ExecuteQueryScalar("SELECT flag_for_search " & _
                                                        " FROM user_sync_event " & _
                                                        " WHERE sync_id_apple='" & strMerArray(1).Replace("'", "''") & "'" & _
                                                        " OR sync_id_entourage='" & strMerArray(1).Replace("'", "''") & "'",
                                             HttpContext.Current.Session("cnGlobal"))

                            If strSearchItemID = "0" Then
                                Continue For
                            End If
                            ' The project number is reset because the update branch sets it only
                            ' when the title carries a prefix.
                            strProjectNumber = ""

                            ' The update path works on the server event id sent by the device. The
                            ' modify date and client are restamped, but the creator is not.
                            objNewEvents.Event_id = strMerArray(0)
                            objNewEvents.modify_date = Date.Now
                            objNewEvents.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                            strEventsTitle = strMerArray(9)
                            ' A title with a project prefix re-resolves the project. A prefix
                            ' whose project is not found clears the project name and number. A
                            ' title without a colon keeps the project already stored on the Event
                            ' row, so plain-title edits do not detach the event from its project.
                            If strEventsTitle.Contains(":") Then
                                strProjectNumber = strEventsTitle.Split("]")(0).Replace("[", "")
                                strProjectID = gf_ExecuteQueryScalar(
                                    "SELECT Project_ID From Project WHERE Project_Number='" & strProjectNumber.Trim.Replace("'", "''") & "'" & _
                                    " AND " & _
                                    " ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")), _
                                    HttpContext.Current.Session("cnGlobal")) & ""
                                If strProjectID.Trim <> "" Then
                                    objNewEvents.ProjectID = Guid.Parse(strProjectID)
                                Else
                                    objNewEvents.ProjectName = ""
                                    objNewEvents.ProjectNumber = ""

                                End If
                                strEventsTitle = strEventsTitle.Split(":")(1)
                            Else
                                strProjectID = gf_ExecuteQueryScalar(
                                    "SELECT Project_ID From Event WHERE Event_ID='" & strMerArray(0) & "'" & _
                                    " AND " & _
                                    " ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")), _
                                    HttpContext.Current.Session("cnGlobal")) & ""
                                If strProjectID.Trim <> "" Then
                                    objNewEvents.ProjectID = Guid.Parse(strProjectID)
                                End If

                            End If

                            objNewEvents.Event_Title = Microsoft.VisualBasic.Left(strEventsTitle, 100)
                            If IsDate(ConvertToUSDateFormat(strMerArray(10))) Then
                                objNewEvents.EventDate = Date.ParseExact(strMerArray(10), GetDateFormatter(strMerArray(10)), New CultureInfo("en-US"))
                                objNewEvents.StartDate = objNewEvents.EventDate
                                objNewEvents.EventStartTime = Date.Parse(objNewEvents.StartDate).TimeOfDay.ToString
                            Else
                                objNewEvents.EventDate = Nothing
                                objNewEvents.StartDate = Nothing
                                objNewEvents.EventStartTime = Nothing
                            End If
                            If IsDate(ConvertToUSDateFormat(strMerArray(11))) Then
                                objNewEvents.EndDate = Date.ParseExact(strMerArray(11), GetDateFormatter(strMerArray(11)), New CultureInfo("en-US"))
                                objNewEvents.EventEndTime = Date.Parse(objNewEvents.EndDate).TimeOfDay.ToString
                            Else
                                objNewEvents.EndDate = Nothing
                                objNewEvents.EventEndTime = Nothing
                            End If

                            If IsDate(ConvertToUSDateFormat(strMerArray(10))) AndAlso IsDate(ConvertToUSDateFormat(strMerArray(11))) Then
                                decHours = DateDiff(DateInterval.Hour, Date.Parse(objNewEvents.StartDate), Date.Parse(objNewEvents.EndDate))
                            Else
                                decHours = 0
                            End If
                            objNewEvents.duration = decHours
                            objNewEvents.EventHrs = decHours

                            objNewEvents.EventDescription = Microsoft.VisualBasic.Left(strMerArray(13), 1000)

                            'Set as all day event
                            If strMerArray(14) = "1" Then
                                objNewEvents.EventAllDay = True
                            Else
                                objNewEvents.EventAllDay = False
                            End If

                            ' The type already stored on the event is kept, rather than the fixed
                            ' type given to new events. Guid.Parse throws if the event row is
                            ' missing.
                            objNewEvents.Event_Type_ID = Guid.Parse(gf_ExecuteQueryScalar("SELECT Event_Type_ID FROM Event WHERE Event_ID=" & objNewEvents.Event_id & ";", _
                                                                       HttpContext.Current.Session("cnGlobal")))

                            ' Passing the integer id makes SaveRecord update the existing event
                            ' instead of creating one.
                            objNewEvents.SaveRecord(CInt(strMerArray(0)), "")

                            'Process all participants and allocate them to the event if found
                            intOLEvent_ID = CInt(strMerArray(0))
                            ' For updates, the event id comes from the record itself because no
                            ' new row was created. The attendee, attachment and mapping steps that
                            ' follow match the create branch.
                            If strMerArray(15).Trim <> "" Then
                                strMerArray(15) = strMerArray(15).Replace(" ", "").Replace(">", "").Replace("<", "")
                                If strMerArray(15).Contains(",") Then
                                    strParticipantsArray = strMerArray(15).Split(",")
                                Else
                                    strParticipantsArray = strMerArray(15).Split(";")
                                End If
                                For j = 0 To strParticipantsArray.Length - 1
                                    strCommunicationSelectSQL = "SELECT Top 1 C.Contact_ID,C.User_ID,C.Contact_Name " & _
                                            " FROM Contact C INNER JOIN Address A ON C.Contact_ID=A.Contact_ID INNER JOIN Communications CO ON A.address_id=CO.address_ID "

                                    strCommunicationSelectSQL = strCommunicationSelectSQL & "WHERE co.ol_client_ID=" _
                                        & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND co.description='" _
                                        & strParticipantsArray(j).Replace("'", "''") & "';"

                                    dtCheck = gf_GetDataTable2(
                                               CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                               strCommunicationSelectSQL
                                               )

                                    If Not dtCheck Is Nothing AndAlso dtCheck.Rows.Count <> 0 Then
                                        ProjContact = dtCheck.Rows(0)("Contact_id").ToString
                                        If dtCheck.Rows(0)("user_id") IsNot DBNull.Value Then
                                            'Means that contact is a tgeam member
                                            strCommunicationSelectSQL = "SELECT COUNT(Event_Attendee_ID) " & _
                                                          " FROM Event_Attendee WHERE user_id='" & dtCheck.Rows(0)("user_id").ToString & "' " & _
                                                          " AND Event_id=" & intOLEvent_ID & ";"
                                            If Val(gf_ExecuteQueryScalar(strCommunicationSelectSQL,
                                                   HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                                objNewEventAttendee.Event_id_Attendee = intOLEvent_ID
                                                objNewEventAttendee.user_id_Attendee = dtCheck.Rows(0)("user_id").ToString
                                                objNewEventAttendee.clc_user_name_Attendee = dtCheck.Rows(0)("Contact_Name")
                                                objNewEventAttendee.ol_client_id_Attendee = CInt(HttpContext.Current.Session("gs_ol_client"))
                                                objNewEventAttendee.Insert_AssignProjectContactstoAsAttendee("Team")
                                            End If
                                        Else
                                            strCommunicationSelectSQL = "SELECT COUNT(Event_Attendee_ID) " & _
                                                          " FROM Event_Attendee WHERE Contact_ID='" & dtCheck.Rows(0)("Contact_id").ToString & "' " & _
                                                          " AND Event_id=" & intOLEvent_ID & ";"
                                            If Val(gf_ExecuteQueryScalar(strCommunicationSelectSQL,
                                                   HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                                objNewEventAttendee.Event_id_Attendee = intOLEvent_ID
                                                objNewEventAttendee.contact_id_Attendee = dtCheck.Rows(0)("Contact_id").ToString
                                                objNewEventAttendee.clc_user_name_Attendee = dtCheck.Rows(0)("Contact_Name")
                                                objNewEventAttendee.ol_client_id_Attendee = CInt(HttpContext.Current.Session("gs_ol_client"))
                                                objNewEventAttendee.Insert_AssignProjectContactstoAsAttendee("")
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            strEventsDescription = Microsoft.VisualBasic.Left(strMerArray(7), 500)
                            strPath = Microsoft.VisualBasic.Left(strMerArray(6), 500)
                            strAttachmentsDir = Microsoft.VisualBasic.Left(strMerArray(5), 500)

                            If strAttachmentsDir.Trim = "" Then
                                strAttachmentsDir = (gf_ExecuteQueryScalar("SELECT sync_folder " & _
                                           " FROM user_sync_options " & _
                                           " WHERE user_ID='" & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString() & _
                                           "' AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";", _
                                         HttpContext.Current.Session("cnGlobal"))) & "/Applescript/Attachments_Event/"
                            End If

                            'Save attachments to directory
                            If strEventsDescription.Trim <> "" Then
                                arrFileName = strEventsDescription.Split(",")
                                arrPaths = strPath.Split(",")

                                strOLEventsPath = "Event Attachments/EventID_" & intOLEvent_ID.ToString() & "/"
                                strEventAttDesc = ""


                                strEventAttDesc = (gf_ExecuteQueryScalar("SELECT doc_link_path_win " & _
                                          " FROM preferences " & _
                                         " WHERE  ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                         HttpContext.Current.Session("cnGlobal"))) & ""

                                If strProjectID.Trim <> "" Then
                                    strAssignmentPath = ""
                                    strAssignmentPath = ""

                                    If strAssignmentPath.Trim <> "" Then
                                        strFileStorageStructure = strAssignmentPath & "/" & strOLEventsPath
                                    Else
                                        'Build the folder pth and default to using the storage structure
                                        strProjectPath = gf_ExecuteQueryScalar("SELECT Project_folder_path " & _
                                              " FROM Project " & _
                                             " WHERE project_id='" & strProjectID & _
                                             "' AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                             HttpContext.Current.Session("cnGlobal")) & ""
                                        strProjectPath = gf_ExecuteQueryScalar("SELECT folder " & _
                                              " FROM Project " & _
                                             " WHERE project_id='" & strProjectID & _
                                             "' AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                             HttpContext.Current.Session("cnGlobal")) & ""

                                        strOLEventsPath_norm = strProjectPath & "/" & strLpfilePath_win & strOLEventsPath

                                        strExpPath = gf_ExecuteQueryScalar("SELECT project_folder_prefix " & _
                                          " FROM preferences " & _
                                         " WHERE  ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")) & ";",
                                         HttpContext.Current.Session("cnGlobal")) & ""
                                        strFileStorageStructure = "Project Docs/" & strExpPath & strProjectNumber & "/" & strOLEventsPath
                                    End If
                                ElseIf ProjContact <> "" Then
                                    strOLEventsPath_norm = strEventAttDesc & "/Storage/Contact Docs/C" & ProjContact & "/" & strOLEventsPath
                                    strFileStorageStructure = "Contact Docs/C" & ProjContact & strOLEventsPath
                                Else
                                    strOLEventsPath_norm = strEventAttDesc & "/" & strOLEventsPath
                                    strFileStorageStructure = strOLEventsPath
                                End If

                                strFileStorageStructure = ""
                                strOLEventsPath_norm = ""

                                strEventAttTitle = strFileStorageStructure

                                For z = 0 To arrFileName.Length - 1
                                    strPath = arrPaths(z)
                                    strEventFileName = arrFileName(z)

                                    strSQLStmnt = "SELECT TOP 1 D.document_id FROM document D " & vbTab & _
                                     "LEFT JOIN event_document ED ON D.document_id = ED.document_id "
                                    strSQLStmnt = strSQLStmnt & _
                                     "LEFT JOIN email_attachment EA ON D.document_id = EA.document_id " & vbTab & _
                                     "WHERE D.file_name ='" & strEventFileName & "' " & _
                                     "AND ED.Event_ID=" & intOLEvent_ID & ";"

                                    DocumentID = gf_ExecuteQueryScalar(strSQLStmnt,
                                                                       HttpContext.Current.Session("cnGlobal"))

                                    If DocumentID.Trim = "" Then
                                        'Insert the record to the document table
                                        objGUID = Guid.NewGuid()
                                        objNewDocument.document_id = objGUID
                                        objNewDocument.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                                        objNewDocument.create_date = Date.Now
                                        objNewDocument.modify_date = Date.Now
                                        objNewDocument.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                        objNewDocument.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                        objNewDocument.description = strPath
                                        objNewDocument.doc_path = strOLEventsPath
                                        objNewDocument.document_status = "active"
                                        objNewDocument.file_name = strEventFileName
                                        objNewDocument.file_storage_structure = strEventAttTitle
                                        objNewDocument.record_type = "Document"
                                        objNewDocument.document_date = Date.Now
                                        objNewDocument.use_v9filepath = 1
                                        objNewDocument.title = strEventFileName

                                        ' The update branch records the extension, for example
                                        ' "pdf" for "plan.pdf", but assigns no document type id.
                                        If strEventFileName.Split(".").Length > 1 Then
                                            objNewDocument.clc_file_ext = strEventFileName.Split(".")(1)
                                        End If
                                        objNewDocument.Insert_document()
                                    Else
                                        objGUID = Guid.Parse(DocumentID)
                                    End If

                                    If strProjectID.Trim <> "" Then
                                        'Insert the record to the document_project table
                                        strSQLStmnt = "SELECT COUNT(DP.document_project_id) " & _
                                                        "FROM document_project DP " & _
                                                        "WHERE " & vbTab & "DP.document_id = '" & DocumentID & "' "
                                        strSQLStmnt = strSQLStmnt & " AND " & vbTab & "DP.project_id = '" & strProjectID & "' AND DP.ol_client_id = " & CInt(HttpContext.Current.Session("gs_ol_client"))

                                        If Val(gf_ExecuteQueryScalar(strSQLStmnt,
                                                                     HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                            objDoc_project.document_project_id = Guid.NewGuid()
                                            objDoc_project.document_id = objGUID
                                            objDoc_project.project_id = Guid.Parse(strProjectID)
                                            objDoc_project.ol_client_id = CInt(HttpContext.Current.Session("gs_ol_client"))

                                            objDoc_project.Insert_document_project()
                                        End If
                                    End If

                                    If ProjContact <> "" Then
                                        strSQLStmnt = "SELECT COUNT (DC.document_contact_id) " & _
                                        "FROM document_contact DC "

                                        strSQLStmnt = strSQLStmnt & " WHERE " & vbTab & "DC.document_id = '" & DocumentID & "' AND " & vbTab & "DC.contact_id ='" & ProjContact & "' AND " & vbTab & "DC.ol_client_id =" & CInt(HttpContext.Current.Session("gs_ol_client"))

                                        If Val(gf_ExecuteQueryScalar(strSQLStmnt,
                                                        HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                            objProjectConatct.document_contact_id = Guid.NewGuid()
                                            objProjectConatct.contact_id = Guid.Parse(ProjContact)
                                            objProjectConatct.ol_client_id = CInt(HttpContext.Current.Session("gs_ol_client"))
                                            objProjectConatct.document_id = objGUID
                                            objProjectConatct.is_default_contact = 1
                                            objProjectConatct.Insert_document_contact()
                                        End If
                                    End If

                                    strSQLStmnt = "SELECT COUNT(ED.event_document_id) " & _
                                    "FROM event_document ED "

                                    strSQLStmnt = strSQLStmnt & _
                                    "WHERE ED.event_id = '" & intOLEvent_ID & _
                                    "' AND ED.document_id = '" & DocumentID & "'"

                                    If Val(gf_ExecuteQueryScalar(strSQLStmnt,
                                                    HttpContext.Current.Session("cnGlobal")) & "") = 0 Then
                                        objEventDoc.event_document_id = Guid.NewGuid()
                                        objEventDoc.document_id = objGUID
                                        objEventDoc.event_id = intOLEvent_ID
                                        objEventDoc.ol_client_id = CInt(HttpContext.Current.Session("gs_ol_client"))

                                        objEventDoc.Insert_event_document()
                                    End If
                                Next
                            End If

                            'Insert the sync data in the user syncs event table to update the current event
                            strCommunicationSelectSQL = "SELECT TOP 1 user_sync_event_id " & _
                                                " FROM user_sync_event WHERE event_ID=" & strMerArray(0)

                            ' Finds any mapping row for this event. If none exists, one is
                            ' inserted. Otherwise only the current app's sync-id column is
                            ' rewritten, leaving the flag and the other app's id as they are.
                            EmailContactID = gf_ExecuteQueryScalar(strCommunicationSelectSQL,
                                                 HttpContext.Current.Session("cnGlobal")) & ""
                            If EmailContactID.Trim = "" Then
                                If bolEntourage Then
                                    strCommunicationSelectSQL = "INSERT INTO user_sync_event " & _
                                        "([user_sync_event_id]" & _
                                        ",[user_id]" & _
                                        ",[event_id]" & _
                                        ",[ol_client_id]" & _
                                        ",[sync_id_entourage]" & _
                                        ",[flag_for_search] " & _
                                        ") "
                                Else
                                    strCommunicationSelectSQL = "INSERT INTO user_sync_event " & _
                                        "([user_sync_event_id]" & _
                                        ",[user_id]" & _
                                        ",[event_id]" & _
                                        ",[ol_client_id]" & _
                                        ",[sync_id_apple]" & _
                                        ",[flag_for_search] " & _
                                        ") "
                                End If

                                strCommunicationSelectSQL = strCommunicationSelectSQL & "Values('" & Guid.NewGuid.ToString() & "','" _
                                    & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString & "'," & intOLEvent_ID & "," _
                                    & CInt(HttpContext.Current.Session("gs_ol_client"))

                                strCommunicationSelectSQL = strCommunicationSelectSQL & ",'" & strMerArray(1).Replace("'", "''") & "',1);"
                            Else
                                If bolEntourage Then
                                    strCommunicationSelectSQL = "Update user_sync_event SET [sync_id_entourage]='" & strMerArray(1).Replace("'", "''") & "' "
                                Else
                                    strCommunicationSelectSQL = "Update user_sync_event SET [sync_id_apple]='" & strMerArray(1).Replace("'", "''") & "' "
                                End If
                                strCommunicationSelectSQL = strCommunicationSelectSQL & " WHERE [user_sync_event_id] ='" & EmailContactID & "'"
                            End If
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strCommunicationSelectSQL)
                        End If
                    Next

                ' The email record layout is as follows. Index 0 is the server email id, 1 the
                ' device sync id, 2 the date and 4 the mail folder path. Indexes 5-7 hold
                ' attachment fields, 10 bcc, 11 the text body, 12 the category and 13 the HTML
                ' body. Index 14 is the sender, 16 the subject, 17 to and 18 cc.
                Case "EMAILS"
                    Dim EmailGUID As Guid
                    For I = 1 To arrMerFile.Count - 1
                        objNewEmail = New EmailBLL

                        strMerArray = arrMerFile.Item(I).ToString.Split(strSpiltChar, StringSplitOptions.None)

                        ' A record with fewer than 19 fields is passed over with no writes at all.
                        If strMerArray.Length >= 19 Then
                            blnNewEmail = False

                            'Check if ID is numeri an t a delete record.
                            If IsNumeric(strMerArray(1)) AndAlso strMerArray(0) <> "" Then
                                ' A numeric device sync id together with a non-empty server id
                                ' marks a deletion. The email is removed on the server and nothing
                                ' else in the record is used.
                                strWUPSearchItemID = strMerArray(0)
                                strWupEmailFolderPath = gf_ExecuteQueryScalar("SELECT Document_ID " & _
                                                           "From Email " & _
                                                           " WHERE email_id='" & strWUPSearchItemID.Replace("'", "''") & "'" & _
                                                           " AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")), _
                                                     HttpContext.Current.Session("cnGlobal")) & ""
                                ' An email the server does not know is skipped.
                                If strWupEmailFolderPath = "" Then
                                    Continue For
                                End If

                                'Delete all email related information
                                objContact = New Contact
                                ' The email's document details are removed first, by document id.
                                ' Then its sync mapping, the email row and its attachment rows are
                                ' deleted. Continue For means no mapping is written back for a
                                ' deleted item.
                                objContact.DeletedocumentDetail(Guid.Parse(strWupEmailFolderPath))

                                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM user_sync_email WHERE email_id='" & strMerArray(0).Replace("'", "''") & "'")
                                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM email WHERE document_id='" & strWupEmailFolderPath & "'")

                                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM email_attachment WHERE email_id='" & strMerArray(0).Replace("'", "''") & "'")
                                Continue For
                            End If

                            'This is not a deleted item
                            If strMerArray(0) = "0" OrElse strMerArray(0).Trim = "" Then
                                ' As with contacts and events, a missing server id is resolved
                                ' through the sync table by the device sync id in either column.
                                strMerArray(0) = gf_ExecuteQueryScalar("SELECT email_id " & _
                                                            " FROM user_sync_email " & _
                                                            " WHERE sync_id_apple='" & strMerArray(1).Replace("'", "''") & "'" & _
                                                            " OR sync_id_entourage='" & strMerArray(1).Replace("'", "''") & "'", _
                                                 HttpContext.Current.Session("cnGlobal"))

                            End If

                            'Check the sync_deleted_items table, if it exists then do not sync
                            If bolEntourage = False Then
                                ' For Apple syncs only, an item whose sync id is listed in
                                ' sync_deleted_items is skipped. Entourage records are not checked
                                ' against this table.
                                Dim countSyncItems As Integer
                                countSyncItems = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM sync_deleted_items WHERE sync_id_apple='" & strMerArray(1).Replace("'", "''") & "';", _
                                             HttpContext.Current.Session("cnGlobal"))
                                If countSyncItems > 0 Then
                                    Continue For
                                End If

                            End If

                            ' An email the server already has is not rewritten. Only its document
                            ' id is looked up, and processing moves on to the sync mapping below.
                            If strMerArray(0) <> "0" AndAlso strMerArray(0).Trim <> "" Then
                                strWUPSearchItemID = strMerArray(0)

                                strWupEmailFolderPath = gf_ExecuteQueryScalar("SELECT Document_ID " & _
                                                             "From Email " & _
                                                             " WHERE email_id='" & strWUPSearchItemID.Replace("'", "''") & "'" & _
                                                             " AND ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")), _
                                                       HttpContext.Current.Session("cnGlobal")) & ""

                                blnNewEmail = True
                            Else
                                'Create new email blank email records
                                EmailGUID = Guid.NewGuid()
                                ' The new email's id is created here and also names its attachment
                                ' folder, for example "EmailID_" followed by this GUID.
                                strWUPSearchItemID = EmailGUID.ToString()

                                objNewEmail.email_id = Guid.Parse(strWUPSearchItemID)


                                ' Field 2 supplies the create, modify and sent dates, parsed
                                ' exactly in en-US. Unlike the event dates, it is not checked
                                ' first, so a value that does not parse throws and ends the batch.
                                ' The sent date may be replaced below from pMoreEmailInfo.
                                objNewEmail.create_date = Date.ParseExact(strMerArray(2), GetDateFormatter(strMerArray(2)), New CultureInfo("en-US"))
                                objNewEmail.modify_date = Date.ParseExact(strMerArray(2), GetDateFormatter(strMerArray(2)), New CultureInfo("en-US"))
                                objNewEmail.email_sent_on = objNewEmail.modify_date
                                objNewEmail.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                objNewEmail.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                objNewEmail.ol_client_id = HttpContext.Current.Session("gs_ol_client")

                                'Ensure that the database limits are adhered to prevent the procedure from crashing and blocking the sync
                                If strMerArray(10).Length > 1000 Then
                                    ' A 1,500-character list is cut to its first 999 characters.
                                    ' Anything from 1,001 characters up ends at 999, while exactly
                                    ' 1,000 is kept whole.
                                    strMerArray(10) = strMerArray(10).Substring(0, 999)
                                End If

                                If strMerArray(17).Length > 1000 Then
                                    strMerArray(17) = strMerArray(17).Substring(0, 999)
                                End If

                                If strMerArray(18).Length > 1000 Then
                                    strMerArray(18) = strMerArray(18).Substring(0, 999)
                                End If


                                objNewEmail.email_to = strMerArray(17)
                                objNewEmail.email_cc = strMerArray(18)
                                objNewEmail.email_bcc = strMerArray(10)

                                ' With no sender in the record, the sender becomes the session
                                ' user's own address. This is the lowest sort_order type-4
                                ' communication on their directory address. Column 1 of the result
                                ' is Email1, since column 0 is user_id. No row gives an empty
                                ' sender. A query error is swallowed and leaves the sender unset.
                                If strMerArray(14) = "" Then
                                    'get Entourage email from here
                                    sqlComm = "SELECT "
                                    sqlComm = sqlComm & " DISTINCT(U.user_id), "
                                    sqlComm = sqlComm & "(SELECT CO.description FROM communications CO WHERE CO.address_id = A.address_id AND CO.system_type_id = 4 AND CO.sort_order = (SELECT MIN(CO2.sort_order) from communications CO2 WHERE CO2.address_id = A.address_id and CO2.system_type_id = 4)) as Email1 "
                                    sqlComm = sqlComm & "FROM "
                                    sqlComm = sqlComm & "[user_table] U "
                                    sqlComm = sqlComm & "INNER JOIN [contact] C "
                                    sqlComm = sqlComm & "ON U.contact_id = C.contact_id "
                                    sqlComm = sqlComm & "INNER JOIN [address] A "
                                    sqlComm = sqlComm & "ON C.contact_id = A.contact_id AND "
                                    sqlComm = sqlComm & "A.directory_flag = 1 "
                                    sqlComm = sqlComm & "INNER JOIN [communications] CO "
                                    sqlComm = sqlComm & "ON A.address_id = CO.address_id "
                                    sqlComm = sqlComm & "WHERE "
                                    sqlComm += "U.user_id =" & "'" & HttpContext.Current.Session("gs_user_id") & "'"

                                    Dim dtcomms As New Data.DataTable

                                    Try
                                        dtcomms = gf_GetDataTable2(
                                                  CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                                  sqlComm
                                                  )
                                        If Not dtcomms Is Nothing AndAlso dtcomms.Rows.Count > 0 Then
                                            objNewEmail.email_from = dtcomms.Rows(0)(1) & ""
                                        Else
                                            objNewEmail.email_from = ""
                                        End If
                                    Catch ex As Exception
                                    Finally
                                        ' Disposal sits in its own Try so a failure there cannot
                                        ' escape the Finally.
                                        Try
                                            dtcomms.Dispose()
                                        Catch exDisp As Exception
                                        End Try
                                    End Try
                                Else
                                    objNewEmail.email_from = strMerArray(14)

                                End If


                                ' The subject comes from field 16 and is stored cut to 200
                                ' characters.
                                Dim strFullName As String = strMerArray(16)

                                Dim blnProjectEmail As Boolean = False


                                'Get project ID if one is specified
                                If strMerArray(4).ToUpper.Contains("PROJECT EMAILS") Then
                                    ' For a folder path containing "PROJECT EMAILS" in any case,
                                    ' the project number is the last path segment up to its last
                                    ' colon. For example, "Mail\Project Emails\P-100:Client" gives
                                    ' the segment "P-100:Client" and the number "P-100".
                                    Dim strEmailProjectPath As String = strMerArray(4).Substring(strMerArray(4).LastIndexOf("\") + 1)
                                    Dim strEmailProjectID As String = ""
                                    ' A project folder segment without a colon skips the record.
                                    ' No email and no sync mapping are written for it.
                                    If strEmailProjectPath.LastIndexOf(":") < 0 Then
                                        Continue For
                                    End If
                                    Dim strEmailProjectNumber As String = strEmailProjectPath.Substring(0, strEmailProjectPath.LastIndexOf(":"))

                                    strEmailProjectID = gf_ExecuteQueryScalar("SELECT Project_id " & _
                                                            "FROM Project " & _
                                                            "WHERE Project_Number='" & strEmailProjectNumber.Replace("'", "''") & "'" & _
                                                            " AND ol_Client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")), _
                                                      HttpContext.Current.Session("cnGlobal"))

                                    ' An unknown project number also skips the record before
                                    ' anything is saved.
                                    If strEmailProjectID = "" Then
                                        Continue For
                                    End If

                                    objNewEmail.project_id = Guid.Parse(strEmailProjectID)

                                    blnProjectEmail = True
                                End If

                                ' The bodies are stored whole, while the subject and category are
                                ' cut to 200 and 100 characters.
                                objNewEmail.email_subject = Microsoft.VisualBasic.Left(strFullName, 200)
                                objNewEmail.email_text_body = strMerArray(11)
                                objNewEmail.email_html_body = strMerArray(13)
                                objNewEmail.category = Microsoft.VisualBasic.Left(strMerArray(12), 100)

                                Dim strEmailArray As String = ""
                                'Extract all email address from sting
                                If strMerArray(17).Trim <> "" Then
                                    strEmailArray = "'" & strMerArray(17).Replace("'", "''").Replace(",", "','") & "'"
                                End If
                                If strMerArray(18).Trim <> "" Then
                                    If strEmailArray <> "" Then
                                        strEmailArray = strEmailArray & ",'" & strMerArray(18).Replace("'", "''").Replace(",", "','") & "'"
                                    Else
                                        strEmailArray = "'" & strMerArray(18).Replace("'", "''").Replace(",", "','") & "'"
                                    End If
                                End If
                                If strMerArray(10).Trim <> "" Then
                                    If strEmailArray <> "" Then
                                        strEmailArray = strEmailArray & ",'" & strMerArray(10).Replace("'", "''").Replace(",", "','") & "'"
                                    Else
                                        strEmailArray = "'" & strMerArray(10).Replace("'", "''").Replace(",", "','") & "'"
                                    End If
                                End If
                                If strMerArray(14).Trim <> "" Then
                                    If strEmailArray <> "" Then
                                        strEmailArray = strEmailArray & ",'" & strMerArray(14).Replace("'", "''").Replace(",", "','") & "'"
                                    Else
                                        strEmailArray = "'" & strMerArray(14).Replace("'", "''").Replace(",", "','") & "'"
                                    End If
                                End If

                                'Assign email sent date if it has more info
                                Try
                                    ' pMoreEmailInfo holds entries separated by "<", each shaped
                                    ' as syncId^sender^sentDate. The first entry whose sync id
                                    ' equals this record's field 1 sets the sender when one is
                                    ' given. It sets the sent date only when that part is a valid
                                    ' date. Any error while parsing is swallowed.
                                    If pMoreEmailInfo <> "" Then
                                        moreInfoArray = pMoreEmailInfo.Split("<")
                                        For j = 0 To moreInfoArray.Length - 1
                                            ' Entries with fewer than three '^' parts are ignored,
                                            ' so a malformed entry cannot match.
                                            If moreInfoArray(j).Split("^").Length >= 3 Then
                                                If moreInfoArray(j).Split("^")(0).ToString = strMerArray(1) Then
                                                    If moreInfoArray(j).Split("^")(1) <> "" Then
                                                        objNewEmail.email_from = moreInfoArray(j).Split("^")(1)
                                                    End If
                                                    If moreInfoArray(j).Split("^")(2) = "" Then
                                                        Exit For
                                                    End If
                                                    If IsDate(moreInfoArray(j).Split("^")(2)) = False Then
                                                        Exit For
                                                    End If
                                                    objNewEmail.email_sent_on = CDate(moreInfoArray(j).Split("^")(2))
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        ' The final sender is appended to the address list
                                        ' whenever pMoreEmailInfo is non-empty. An address already
                                        ' present simply appears twice in the IN list.
                                        If objNewEmail.email_from <> "" Then
                                            strEmailArray = strEmailArray & ",'" & objNewEmail.email_from.Replace("'", "''") & "'"
                                        End If

                                    End If
                                Catch ex As Exception

                                End Try

                                ' Collects every distinct contact in the client with a
                                ' communication matching any address in the list. These contacts
                                ' are attached to the email and, for non-project emails, choose
                                ' the attachment folder.
                                strSQLStmnt = "SELECT Distinct C.Contact_ID " & _
                                        " FROM Contact C INNER JOIN Address A ON C.Contact_ID=A.Contact_ID INNER JOIN Communications CO ON A.address_id=CO.address_ID "

                                strSQLStmnt = strSQLStmnt & "WHERE co.ol_client_ID=" _
                                    & CInt(HttpContext.Current.Session("gs_ol_client")) & " AND co.description IN (" & strEmailArray.Replace(" ", "") & ");"


                                ' The matched contacts are stored on the email object before
                                ' gf_save is called further down.
                                objNewEmail.EmailContacts = gf_GetDataTable2(
                                                        CType(HttpContext.Current.Session("cnGlobal"), SqlConnection),
                                                        strSQLStmnt
                                                        )

                                ' Field 7 holds the encoded attachment names and field 6 the
                                ' original names, each a comma list cut to 500 characters and
                                ' paired by position.
                                strEmailName = Microsoft.VisualBasic.Left(strMerArray(7), 500)
                                strEmailDesc = Microsoft.VisualBasic.Left(strMerArray(6), 500)

                                strOLEventsPath = Microsoft.VisualBasic.Left(strMerArray(5), 500)

                                If strEmailName.Trim <> "" Then
                                    arrSynID = strEmailName.Split(",")
                                    arrPaths = strEmailDesc.Split(",")

                                    ' A project email's attachments go under the project's
                                    ' document path. Any other email needs at least one matched
                                    ' contact and uses the first one's contact folder. When none
                                    ' matched, an email with attachments is skipped entirely. An
                                    ' email without attachments is still saved.
                                    If blnProjectEmail Then
                                        projAssocGUID = objNewEmail.project_id

                                        strEmailFilePath = Document.gf_GetProjectDocPath(projAssocGUID.ToString) & "\EmailAttachments\EmailID_" & strWUPSearchItemID
                                        strEmailPathText = "\EmailAttachments\EmailID_" & strWUPSearchItemID

                                    Else
                                        If objNewEmail.EmailContacts Is Nothing OrElse objNewEmail.EmailContacts.Rows.Count = 0 Then

                                            Continue For
                                        End If
                                        ' The folder is built as the client's Windows
                                        ' document-link root, then "\Storage\Contact Docs\C" with
                                        ' the first contact id, then the email's attachment
                                        ' folder.
                                        strEmailFilePath = gf_ExecuteQueryScalar("SELECT doc_link_path_win FROM Preferences WHERE ol_client_ID=" & CInt(HttpContext.Current.Session("gs_ol_client")), _
                                                       HttpContext.Current.Session("cnGlobal")) & "\Storage\Contact Docs\C" & objNewEmail.EmailContacts.Rows(0).Item(0).ToString & "\EmailAttachments\EmailID_" & strWUPSearchItemID
                                        strEmailPathText = "\EmailAttachments\EmailID_" & strWUPSearchItemID
                                    End If

                                    ' The full path handed back to the caller uses forward
                                    ' slashes, while the relative path stored on each attachment
                                    ' uses backslashes. For example, "R\Storage\...\EmailID_x" is
                                    ' returned as "R/Storage/.../EmailID_x".
                                    strEmailFilePath = strEmailFilePath.Replace("\", "/")

                                    strEmailPathText = strEmailPathText.Replace("/", "\")

                                    ' The arrays are matched by index. The original-names list
                                    ' needs at least as many entries as the encoded list, or
                                    ' indexing throws and ends the batch.
                                    For j = 0 To arrSynID.Length - 1
                                        objNewEmailAttachment = New EmailAttactmentBLL()

                                        ' The attachment is added to the email's list before its
                                        ' fields are filled. It is an object reference, so the
                                        ' assignments below still reach the entry that gf_save
                                        ' will see.
                                        objNewEmail.Attachments.Add(objNewEmailAttachment)

                                        objNewEmailAttachment.email_attachment_id = Guid.NewGuid()
                                        objNewEmailAttachment.filename_encoded = arrSynID(j).Trim
                                        objNewEmailAttachment.filename_original = arrPaths(j).Trim
                                        objNewEmailAttachment.filename_used = arrPaths(j).Trim
                                        objNewEmailAttachment.create_date = Date.Now
                                        objNewEmailAttachment.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                        objNewEmailAttachment.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                                        objNewEmailAttachment.modify_date = Date.Now
                                        objNewEmailAttachment.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                                        objNewEmailAttachment.filepath = strEmailPathText

                                        ' Each attachment appends "encoded;folderPath;original^".
                                        ' For example, two files give "e1;P;o1^e2;P;o2^" before
                                        ' the trailing caret is removed below.
                                        strAttachmentList = strAttachmentList & arrSynID(j).Trim & ";" & strEmailFilePath.Trim & ";" & arrPaths(j).Trim & "^"
                                    Next

                                    ' Removes only the last caret, leaving "e1;P;o1^e2;P;o2" for
                                    ' the caller to split.
                                    If strAttachmentList IsNot Nothing Then
                                        'Delete last "^"
                                        If strAttachmentList.Contains("^") Then
                                            strAttachmentList = strAttachmentList.Remove(strAttachmentList.LastIndexOf("^"))
                                        End If
                                    End If
                                End If
                                ' The folder path from the device is kept on the email row when
                                ' one is given.
                                If strMerArray(4) <> "" Then
                                    objNewEmail.email_path = strMerArray(4).Trim
                                End If

                                ' Saves the new email. Its contacts and attachment list are
                                ' already set on the object by this point.
                                objNewEmail.gf_save()
                                blnNewEmail = True
                            End If

                            ' For a new email, field 0 still holds the original "0" or blank. The
                            ' lookup therefore finds nothing and a mapping is inserted carrying
                            ' the new email's id. For an existing email, the mapping found by its
                            ' id has only the current app's column rewritten.
                            UserSyncID = "SELECT TOP 1 user_sync_email_id " & _
                                            " FROM user_sync_email WHERE email_id='" & strMerArray(0).Replace("'", "''") & "'"
                            Dim userSyncEmailID As String = gf_ExecuteQueryScalar(UserSyncID,
                                                 HttpContext.Current.Session("cnGlobal")) & ""
                            ' Unlike contacts and events, email mappings are written without
                            ' flag_for_search.
                            If userSyncEmailID.Trim = "" Then
                                If bolEntourage Then
                                    UserSyncID = "Insert INTO user_sync_email " & _
                                            "([user_sync_email_id] " & _
                                            ",[user_id]  " & _
                                            ",[email_id] " & _
                                            ",[ol_client_id] " & _
                                            ",[sync_id_entourage] " & _
                                            ") "
                                Else
                                    UserSyncID = "Insert INTO user_sync_email " & _
                                            "([user_sync_email_id] " & _
                                            ",[user_id]  " & _
                                            ",[email_id] " & _
                                            ",[ol_client_id] " & _
                                            ",[sync_id_apple]  " & _
                                            ") "
                                End If

                                ' Only the device sync id comes from the record, so it is the only
                                ' value quote-escaped here.
                                UserSyncID = UserSyncID & "Values('" & Guid.NewGuid.ToString & "','" _
                                    & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString & "','" _
                                    & objNewEmail.email_id.ToString & "'," & CInt(HttpContext.Current.Session("gs_ol_client")) & "," & _
                                     "'" & strMerArray(1).Replace("'", "''") & "');"

                            Else
                                If bolEntourage Then
                                    UserSyncID = "Update user_sync_email SET [sync_id_entourage]='" & strMerArray(1).Replace("'", "''") & "' "
                                Else
                                    UserSyncID = "Update user_sync_email SET [sync_id_apple]='" & strMerArray(1).Replace("'", "''") & "' "
                                End If

                                UserSyncID = UserSyncID & " WHERE [user_sync_email_id] ='" & userSyncEmailID & "'"

                            End If

                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), UserSyncID)
                        End If
                    Next

                    'Remove the user's deleted items from list
                    strSQLStmnt = "DELETE doc FROM document doc "
                    ' After the loop, documents are deleted for this user's emails whose sync
                    ' mapping has no Apple, Entourage or outlook id left. The WHERE clause on
                    ' user_sync_email means only emails with a mapping row for this user are
                    ' affected.
                    strSQLStmnt = strSQLStmnt & "INNER JOIN email ON doc.document_Id=email.document_id LEFT JOIN user_sync_email ON email.email_id=user_sync_email.email_id  "
                    ' One criterion is shared by all four deletes. It reads the sync mapping rows,
                    ' so those rows must still exist until the last statement.
                    strCriterion = "WHERE user_sync_email.user_id='" & Guid.Parse(HttpContext.Current.Session("gs_user_id")).ToString() & "' AND (user_sync_email.sync_id_apple IS NULL AND user_sync_email.sync_id_entourage IS NULL AND sync_id_outlook IS NULL) ;"

                    ' The remaining deletes run only if the returned value from the document
                    ' delete is above zero.
                    intReturned = gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLStmnt & strCriterion)
                    If intReturned > 0 Then
                        ' Email rows are removed after their documents, because the document
                        ' delete reaches documents by joining through email.
                        strSQLStmnt = "DELETE e FROM email e "
                        strSQLStmnt = strSQLStmnt & "LEFT JOIN user_sync_email ON e.email_id=user_sync_email.email_id  "
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLStmnt & strCriterion)

                        ' Attachment rows are found through the same mapping rows by email id, so
                        ' they can still be matched after the email rows are gone.
                        strSQLStmnt = "DELETE ea FROM email_attachment ea "
                        strSQLStmnt = strSQLStmnt & "LEFT JOIN user_sync_email ON ea.email_id=user_sync_email.email_id "
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLStmnt & strCriterion)

                        ' The mapping rows go last, since every earlier delete selects its targets
                        ' through them.
                        strSQLStmnt = "DELETE FROM user_sync_email "
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLStmnt & strCriterion)
                    End If

            End Select

        Catch ex As Exception
            ' Any exception in any branch is logged under this method's name. Execution then falls
            ' through to the Return, so the caller gets the attachment list built so far, or
            ' Nothing.
            fp_LogSyncError(ex, "fp_FinalizeSync", "", "", "")
        End Try
        ' The caller receives "encoded;path;original" entries joined by "^" from the email branch.
        ' For contacts, events or emails without attachments, it receives Nothing.
        Return strAttachmentList
    End Function


End Class
