' Formats contact display names, saves and updates a contact's communication entries, writes
' edited contact rows back to the database, and builds the key=value control text for a sync
' client. The two communication helpers pass a sort counter through repeated calls: an insert
' returns the next value, and a blank value or an update returns it unchanged. They read the
' client id and the global connection from the session, and the handler asks for session state so
' that both are available. Every method catches its own exceptions and hands them to
' fp_LogSyncError, so a caller gets the function's default value rather than an exception.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.SessionState
Imports Jayrock.Json.Conversion
Imports Jayrock.Json
Imports System
Imports System.Data
Imports System.Math
Imports System.Web.UI
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Globalization
Imports Bytescout
Imports System.Security.Cryptography


Partial Public Class AOAjax : Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Data adapter that fp_UpdateContactTable uses to write matching Contact rows back. It must
    ''' have a working update command for that table before that method runs. If it is Nothing, the
    ''' failure is caught and logged like any other.
    ''' </summary>
    Dim fAdap_Contact As SqlDataAdapter


#Region "Sync"


    ''' <summary>
    ''' Builds a display name by filling the placeholders of the user's contact_name_display_format
    ''' preference with the given name parts. Any placeholder not in the template is ignored, and
    ''' any part the template doesn't mention is dropped. On an exception the error is logged and
    ''' the function returns Nothing.
    ''' </summary>
    Private Function ff_FormatContactName(ByVal pFirstName As String, ByVal pLastName As String, ByVal pFirstInitial As String, ByVal pLastInitial As String, ByVal pMiddleInitial As String) As String
        Try

            Dim sContactNameFormat As String = pref_User_functions.gf_GetPreferenceLocaleValue("contact_name_display_format")

            Dim sContactNameOutput As String = sContactNameFormat

            ' Replace is case-sensitive, so the template must use these exact lowercase tokens.
            ' Any other spelling is left in the output as literal text.
            sContactNameOutput = sContactNameOutput.Replace("{firstname}", pFirstName)
            sContactNameOutput = sContactNameOutput.Replace("{lastname}", pLastName)
            sContactNameOutput = sContactNameOutput.Replace("{first-initial}", pFirstInitial)
            sContactNameOutput = sContactNameOutput.Replace("{last-initial}", pLastInitial)
            sContactNameOutput = sContactNameOutput.Replace("{middle-initial}", pMiddleInitial)
            ' Trimming first lets the comma checks below see a separator left by an empty part at
            ' either end.
            sContactNameOutput = sContactNameOutput.Trim

            ' Remove trailing or leading commas
            If sContactNameOutput.StartsWith(",") Then
                ' Example: with the template "{lastname}, {firstname}" and an empty last name, the
                ' text becomes ", Ann", which this step reduces to "Ann". Only one comma is
                ' removed at each end, and commas in the middle stay.
                sContactNameOutput = sContactNameOutput.Substring(1).Trim
            End If
            ' Same case at the end: "{lastname}, {firstname}" with an empty first name gives
            ' "Lee," and then "Lee".
            If sContactNameOutput.EndsWith(",") Then
                sContactNameOutput = sContactNameOutput.Substring(0, sContactNameOutput.Length - 1).Trim
            End If

            ' Assigning to the function name sets the return value. If an exception happens before
            ' this line, the caller gets Nothing.
            ff_FormatContactName = sContactNameOutput

        Catch ex As Exception
            ' The logged method name differs from the function's real name, so search for this
            ' string when tracing log entries.
            fp_LogSyncError(ex, "fp_FormatContactName", "", "", "")
        End Try
    End Function

    ''' <summary>
    ''' Inserts one new communication row with a fresh id and returns the sort position for the next
    ''' row. Callers chain calls by passing the returned value back in. For example, iSort 3 stores
    ''' sort_order 3 and returns 4. If an exception occurs, the error is logged and 0 is returned.
    ''' </summary>
    Private Function ff_Save_Commuication(ByVal pCommuicationType As Guid, ByVal pValue As String, ByVal pSystemTypeID As Integer, ByVal pAddressID As Guid, ByVal pContactID As Guid, ByVal iSort As Integer, Optional ByVal pPhoneLabel As String = "") As Integer
        'This method will add a communication record for the account, contact and AddressID passed in.
        Try

            ' Whitespace-only input is treated as empty. Returning iSort unchanged keeps the
            ' caller's sort sequence free of gaps when a field is blank.
            If pValue.Trim = "" Then
                Return iSort ' abort if nothing is passed in
            End If

            Dim this As New ContactCommunicationDetails
            this.communication_id = Guid.NewGuid()
            this.address_id = pAddressID
            this.contact_id = pContactID

            ' With a phone label, the type is looked up by description among system type 1
            ' entries. The UPPER comparison makes the match case-insensitive. If no row matches,
            ' the caller's type is used instead.
            If pPhoneLabel = "" Then
                this.communication_type_id = pCommuicationType
            Else
                ' Doubling each apostrophe keeps a label such as "Ann's Cell" inside the SQL
                ' string literal.
                Dim sPhoneType As String = gf_ExecuteQueryScalar("SELECT communication_type_id FROM [pref_communication_types] WHERE UPPER(Description)='" + pPhoneLabel.ToUpper.Replace("'", "''") + "' AND system_type_id=1", HttpContext.Current.Session("cnGlobal"))
                ' A non-empty result that is not a valid GUID makes Guid.Parse throw. The catch
                ' block then logs it, and the function returns 0.
                If sPhoneType <> "" Then
                    this.communication_type_id = Guid.Parse(sPhoneType)
                Else
                    this.communication_type_id = pCommuicationType
                End If
            End If

            ' Left returns the whole string when it is shorter than 50 characters, so short values
            ' pass through unchanged.
            pValue = Left(pValue, 50) ' Sync is designed to hold 50 characters in the comm table

            If pSystemTypeID = 1 OrElse pSystemTypeID = 2 OrElse pSystemTypeID = 6 Then ' Phone or Internet Text

                this.description = pValue

            Else  ' Addresses, not currently synced on the mobile platform
                this.description = pValue
            End If

            ' The owning client id comes from the current session, so this helper can only run
            ' inside a request that has session state.
            this.ol_client_id = HttpContext.Current.Session("gs_ol_client")
            this.system_type_id = pSystemTypeID
            this.sort_order = iSort

            ' The sort counter advances only after the insert call returns. A failing insert skips
            ' the increment and the function returns 0.
            this.InsertCommunicatDetails()

            iSort = iSort + 1
            ff_Save_Commuication = iSort

        Catch ex As Exception
            fp_LogSyncError(ex, "ff_SaveCommunication", "", "", "")
        End Try
    End Function


    ''' <summary>
    ''' Rewrites an existing communication row identified by pCommunication_ID. Its type lookup and
    ''' 50-character truncation work the same as the insert helper. Unlike the insert, it has no
    ''' blank-value guard, so an empty pValue is written as an empty description.
    ''' </summary>
    Private Function ff_Update_Commuication(ByVal pCommuicationType As Guid, ByVal pValue As String, ByVal pSystemTypeID As Integer, ByVal pAddressID As Guid, ByVal pContactID As Guid, ByVal iSort As Integer, ByVal pCommunication_ID As Guid, Optional ByVal pPhoneLabel As String = "") As Integer
        'This method will update the communication record for the account, contact and AddressID passed in.
        Try

            ' The id is passed to the constructor and also assigned, so the object targets that
            ' row when UpdateCommunicationDetails runs.
            Dim this As New ContactCommunicationDetails(pCommunication_ID)
            this.communication_id = pCommunication_ID
            this.address_id = pAddressID
            this.contact_id = pContactID

            If pPhoneLabel = "" Then
                this.communication_type_id = pCommuicationType
            Else
                ' This is the same case-insensitive label lookup as in the insert helper.
                ' Apostrophes are doubled, and a missing match falls back to pCommuicationType.
                Dim sPhoneType As String = gf_ExecuteQueryScalar("SELECT communication_type_id FROM [pref_communication_types] WHERE UPPER(Description)='" + pPhoneLabel.ToUpper.Replace("'", "''") + "' AND system_type_id=1", HttpContext.Current.Session("cnGlobal"))
                If sPhoneType <> "" Then
                    this.communication_type_id = Guid.Parse(sPhoneType)
                Else
                    this.communication_type_id = pCommuicationType
                End If
            End If

            ' Truncation matches the insert helper, so an update never stores a longer description
            ' than an insert would.
            pValue = Left(pValue, 50) ' Sync is designed to hold 50 characters in the comm table

            If pSystemTypeID = 1 OrElse pSystemTypeID = 2 OrElse pSystemTypeID = 6 Then ' Phone or Internet Text

                this.description = pValue

            Else  ' Addresses, not currently synced on the mobile platform
                this.description = pValue
            End If

            this.ol_client_id = HttpContext.Current.Session("gs_ol_client")
            this.system_type_id = pSystemTypeID

            ' sort_order is not assigned on this path. This method changes the fields set above
            ' and nothing else.
            this.UpdateCommunicationDetails()

            ' iSort comes back unchanged, so an update never advances the caller's sort counter.
            ' On an exception the result is 0.
            ff_Update_Commuication = iSort

        Catch ex As Exception
            fp_LogSyncError(ex, "ff_UpdateCommunication", "", "", "")
        End Try
    End Function

    ''' <summary>
    ''' Takes one comma-separated line whose fields are in the same order as the columns of the
    ''' Contact table. It finds that contact's row by its ContactID field, overwrites every column
    ''' of the first matching row, and then sends the rows through fAdap_Contact.
    ''' </summary>
    Private Function fp_UpdateContactTable(ByRef pData As String) As Object
        Try
            ' Splitting on every comma means a field value that contains a comma shifts all later
            ' fields one column to the right.
            Dim cols() As String = pData.Split(",")
            ' The ContactID value is taken from the field whose position equals the ContactID
            ' column's index. For example, with columns (ContactID, First, Last) and the line
            ' "42,Ann,Lee", the filter is ContactID='42'.
            Dim dr() As DataRow = dsSync.Tables("Contact").Select("ContactID='" & cols(dsSync.Tables("Contact").Columns.IndexOf("ContactID")) & "'")
            If dr.Length > 0 Then
                ' Values are assigned by position. A line with fewer fields than the table has
                ' columns raises an index error, which the catch block logs.
                For i As Integer = 0 To dsSync.Tables("Contact").Columns.Count - 1
                    dr(0).Item(i) = cols(i)
                Next
            End If
            ' This runs whether or not a row matched. With no match, the array passed to the
            ' adapter is empty.
            fAdap_Contact.Update(dr)

        Catch ex As Exception
            ' Errors are logged rather than rethrown. The result is Nothing whether the update
            ' succeeds or fails.
            fp_LogSyncError(ex, "fp_UpdateContactTable", "", "", "")
        End Try
    End Function

    '9/18/11
    Private Function PrepAppleScriptControlFile(ByRef pType As String, ByRef pLastSyncDate As String, ByRef pExportFolder As String, ByRef pEmailAttachmentFolder As String, ByRef pContactApp As String, ByRef pEventApp As String, ByRef pEmailApp As String, Optional ByRef pTimeDiffInSeconds As Double = 0) As String
        ' Builds the full text of an INI-style control file. pType switches on exactly one of nine
        ' command flags and all others stay OFF. Because pLastSyncDate is ByRef, any clearing or
        ' time shift applied to it also changes the caller's variable. If an error occurs, the
        ' function logs it and returns Nothing.
        Try

            ' Every flag starts OFF, so the Select below can only switch one flag ON per file.
            Dim sCreateContacts As String = "OFF"
            Dim sCreateEmails As String = "OFF"
            Dim sCreateEvents As String = "OFF"

            Dim sDisplayContacts As String = "OFF"
            Dim sDisplayEmails As String = "OFF"
            Dim sDisplayEvents As String = "OFF"

            Dim sSyncContacts As String = "OFF"
            Dim sSyncEmails As String = "OFF"
            Dim sSyncEvents As String = "OFF"
            Dim sDateFormat As String = "US"

            ' pType must match one of these uppercase strings exactly. Any other value falls to
            ' Case Else and produces a file with every command OFF.
            Select Case pType

                Case "SYNC_CONTACTS"
                    sSyncContacts = "ON"

                Case "SYNC_EMAILS"
                    sSyncEmails = "ON"
                    ' Clearing the date writes an empty LAST_SYNC_DATE line for this email
                    ' application. It also skips the time shift below, because that step needs a
                    ' non-empty date.
                    If pEmailApp = "AppleMail" Then ' pref not implemented for AppleMail, already coded to match date in Outlook
                        pLastSyncDate = "" ' only want to sync one day enerytime we do this for AppleMail
                    End If

                Case "SYNC_EVENTS"
                    sSyncEvents = "ON"

                Case "DISPLAY_CONTACTS"
                    sDisplayContacts = "ON"

                Case "DISPLAY_EMAILS"
                    sDisplayEmails = "ON"

                Case "DISPLAY_EVENTS"
                    sDisplayEvents = "ON"

                Case "CREATE_CONTACTS"
                    sCreateContacts = "ON"

                Case "CREATE_EMAILS"
                    sCreateEmails = "ON"

                Case "CREATE_EVENTS"
                    sCreateEvents = "ON"

                ' No flag is changed here, but the rest of the file is still generated.
                Case Else
                    ' Nothing

            End Select

            ' The date is shifted only when an offset was given, a date is present, and the date
            ' parses after conversion to US format. If any check fails, the date is written
            ' exactly as received.
            If pTimeDiffInSeconds <> 0 AndAlso pLastSyncDate <> "" AndAlso IsDate(ConvertToUSDateFormat(pLastSyncDate)) Then
                'put all dates in US format to avoid confusion
                Dim sd As DateTime = New DateTime()
                ' ParseExact uses the format that GetDateFormatter picks for this string, then
                ' adds the offset in seconds. For example, an offset of 3600 moves 10:00 AM to
                ' 11:00 AM on the same day. A negative offset moves the time earlier.
                sd = DateAdd(DateInterval.Second, pTimeDiffInSeconds, DateTime.ParseExact(pLastSyncDate, GetDateFormatter(pLastSyncDate), New System.Globalization.CultureInfo("en-US")))
                ' Rewriting the shifted date in en-US with the meridian format keeps
                ' LAST_SYNC_DATE in one layout whatever layout came in.
                pLastSyncDate = sd.ToString(formatterWithTimeMeridian, New System.Globalization.CultureInfo("en-US", True))
            End If


            ' The file is built by appending one "KEY=value" line at a time. Lines that begin with
            ' an apostrophe are comment lines within the generated file.
            Dim sAppScriptFile As String = ""

            sAppScriptFile = sAppScriptFile & "' SynManager INI File" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' Updated June 6, 2011" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' Copyright 2011, BRINOMEX Software" & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'MISC" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            ' gs_ProductMode is written as read, so the client sees whichever product mode is
            ' active for this request.
            sAppScriptFile = sAppScriptFile & "PARENT_PRODUCT_NAME=" & gs_ProductMode & vbNewLine
            sAppScriptFile = sAppScriptFile & "PURGE_LOG_DAYS=30" & vbNewLine
            sAppScriptFile = sAppScriptFile & "DATEFORMAT=" & sDateFormat & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'COMMANDS - One ore more of these commands may be toggled On or Off" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CREATE_CONTACTS=" & sCreateContacts & vbNewLine
            sAppScriptFile = sAppScriptFile & "CREATE_EMAILS=" & sCreateEmails & vbNewLine
            sAppScriptFile = sAppScriptFile & "CREATE_EVENTS=" & sCreateEvents & vbNewLine
            sAppScriptFile = sAppScriptFile & "DISPLAY_CONTACTS=" & sDisplayContacts & vbNewLine
            sAppScriptFile = sAppScriptFile & "DISPLAY_EMAILS=" & sDisplayEmails & vbNewLine
            sAppScriptFile = sAppScriptFile & "DISPLAY_EVENTS=" & sDisplayEvents & vbNewLine
            sAppScriptFile = sAppScriptFile & "SYNC_CONTACTS=" & sSyncContacts & vbNewLine
            sAppScriptFile = sAppScriptFile & "SYNC_EMAILS=" & sSyncEmails & vbNewLine
            sAppScriptFile = sAppScriptFile & "SYNC_EVENTS=" & sSyncEvents & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "' TARGET APPLICATIONS" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            sAppScriptFile = sAppScriptFile & "APP_CONTACT=" & pContactApp & vbNewLine
            sAppScriptFile = sAppScriptFile & "APP_EMAIL=" & pEmailApp & vbNewLine
            sAppScriptFile = sAppScriptFile & "APP_EVENT=" & pEventApp & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "' LAST SYNC DATE - The date of the last sync" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            ' This holds the value left after the clearing and shifting steps above. It may be
            ' empty.
            sAppScriptFile = sAppScriptFile & "LAST_SYNC_DATE=" & pLastSyncDate & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'PATHS" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            ' Each slash in the folder path becomes a colon, so /Users/x/Export is written as
            ' :Users:x:Export. The export folder also serves as the log path two lines below.
            sAppScriptFile = sAppScriptFile & "MER_PATH=" & pExportFolder.Replace("/", ":") & vbNewLine
            sAppScriptFile = sAppScriptFile & "DEFAULT_STORE_ATTACHMENTS_PATH_MAIL=" & pEmailAttachmentFolder.Replace("/", ":") & vbNewLine
            sAppScriptFile = sAppScriptFile & "DEFAULT_STORE_APPLESCRIPT_LOG_PATH=" & pExportFolder.Replace("/", ":") & vbNewLine

            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'MER FILES" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            ' These data file names are fixed, so the sync client and the code that produces the
            ' data files must use the same names.
            sAppScriptFile = sAppScriptFile & "EVENT_MER_FILE=AO_Event.mer" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_MER_FILE=AO_Contact.mer" & vbNewLine
            sAppScriptFile = sAppScriptFile & "EMAIL_MER_FILE=AO_EMail.mer" & vbNewLine
            sAppScriptFile = sAppScriptFile & "DELETED_MER_FILE=AO_Deleted_Items.mer" & vbNewLine

            ' Phone labels
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'CONTACT DEFAULT LABELS" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            ' These fixed label texts are written into every file no matter which command is ON.
            sAppScriptFile = sAppScriptFile & "CONTACT_PHONE1_LABEL=AO Phone 1" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_PHONE2_LABEL=AO Phone 2" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_PHONE3_LABEL=AO Phone 3" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_EMAIL1_LABEL=AO Email 1" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_EMAIL2_LABEL=AO Email 2" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_EMAIL3_LABEL=AO Email 3" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_FAX_LABEL=AO Fax" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_URL_LABEL=AO URL" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_MOBILE_LABEL=AO Mobile" & vbNewLine
            sAppScriptFile = sAppScriptFile & "CONTACT_ADDRESS_LABEL=AO Address" & vbNewLine

            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'CONTACT FIELD MAPPING - AppleScript_Field=Mer Field" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            ' Each mapping line pairs a key the client reads with a field name in the data file.
            ' Renaming a field on either side requires changing the matching line here.
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_ID=ID" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_SYNCID=SyncID" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_MODIFY_DATE=Modify_Date" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_MODIFY_TIME=Modify_Time" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_COMPANY=Company" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_FILE_AS=File_As" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_FILE_SAL=Sal" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_FIRST_NAME=First_Name" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_LAST_NAME=Last_Name" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_MIDDLE_NAME=Middle_Name" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_JOB_TITLE=Job_Title" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_ADDRESS=Business_Address" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_CITY=Business_City" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_STATE=Business_State" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_ZIP=Business_Zip" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_COUNTRY=Business_Country" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_NOTES=Notes" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_CATEGORIES=Categories" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_FAX=Business_Fax" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_URL=BusinessHomePage" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_PHONE1=Business_Phone1" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_PHONE2=Business_Phone2" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_BUSINESS_PHONE3=Business_Phone3" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_EMAIL1=Email1" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_EMAIL2=Email2" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_EMAIL3=Email3" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_MOBILE_PHONE=Mobile_Phone" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_PATH=PATH" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_PHONE1_LABEL=Phone1_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_PHONE2_LABEL=Phone2_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_PHONE3_LABEL=Phone3_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_EMAIL1_LABEL=Email1_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_EMAIL2_LABEL=Email2_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_EMAIL3_LABEL=Email3_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_FAX_LABEL=Fax_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_URL_LABEL=URL_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_MOBILE_LABEL=Mobile_Label" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_CONTACT_ADDRESS_LABEL=Address_Label" & vbNewLine
            ' These mappings are written as comment lines, so the client receives them but does
            ' not act on them.
            sAppScriptFile = sAppScriptFile & "' FIELD_CONTACT_ATTACHMENTS_PATH=Attachments_Path" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_CONTACT_ATTACHMENTS_ORIGINAL=Attachments_Original" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_CONTACT_ATTACHMENTS_ENCODED=Attachments_Encoded" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_CONTACT_MESSAGE_CLASS=Message_Class" & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'EMAIL FIELD MAPPING - AppleScript_Field=Mer Field" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_ID=ID" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_SYNCID=SyncID" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_MODIFY_DATE=Modify_Date" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_MODIFY_TIME=Modify_Time" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_ATTACHMENTS_ORIGINAL=Attachments_Original" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_ATTACHMENTS_ENCODED=Attachments_Encoded" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_EMAIL_TO=Email_To" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_EMAIL_CC=Email_CC" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_EMAIL_BCC=Email_BCC" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_EMAIL_BODY=Email_TextBody" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_EMAIL_FROM=Email_From" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_EMAIL_SENT_ON=SentOn" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_EMAIL_SUBJECT=Email_Subject" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_PATH=PATH" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EMAIL_CATEGORY=Category" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EMAIL_EMAIL_TYPE=Email_Type" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EMAIL_MESSAGE_CLASS=Message_Class" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EMAIL_EMAIL_HTMLBODY=Email_HTMLBody" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EMAIL_ATTACHMENTS=Attachments" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EMAIL_ATTACHMENTS_PATH=Attachments_Path" & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'EVENT FIELD MAPPING - AppleScript_Field=Mer Field" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_ID=ID" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_SYNCID=SyncID" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_MODIFY_DATE=Modify_Date" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_MODIFY_TIME=Modify_Time" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_SUBJECT=Subject" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_STARTDATE=StartDate" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_ENDDATE=EndDate" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_DURATION=Duration" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_BODY=Body" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_FULLDAY=FullDay" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_ATTENDEES=Attendees" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_EVENT_PATH=PATH" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EVENT_ATTACHMENTS_PATH=Attachments_Path" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EVENT_ATTACHMENTS_ORIGINAL=Attachments_Original" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EVENT_ATTACHMENTS_ENCODED=Attachments_Encoded" & vbNewLine
            sAppScriptFile = sAppScriptFile & "' FIELD_EVENT_MESSAGE_CLASS=Message_Class" & vbNewLine

            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & vbNewLine
            sAppScriptFile = sAppScriptFile & "'DELETED ITEMS FIELD MAPPING - AppleScript_Field=Mer Field" & vbNewLine
            sAppScriptFile = sAppScriptFile & "'--------------------------------------------------------------" & vbNewLine
            ' Deleted items are matched by SyncID and item type. Their date and time are kept in
            ' separate fields, as the other record types do.
            sAppScriptFile = sAppScriptFile & "FIELD_DELETEDITEMS_SYNCID=SyncID" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_DELETEDITEMS_ITEMTYPE=ItemType" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_DELETEDITEMS_DELETEDATE=DeleteDate" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_DELETEDITEMS_DELETETIME=DeleteTime" & vbNewLine
            sAppScriptFile = sAppScriptFile & "FIELD_DELETEDITEMS_ITEMPATH=ItemPath" & vbNewLine
            '9/19/11 - swap + and - signs so that we get correct date when we subtract it
            sAppScriptFile = sAppScriptFile & "SERVER_CLIENT_TIME_DIFF_SECONDS=" & (pTimeDiffInSeconds * -1)
            ' The offset line has no trailing newline, so it must remain the last entry. For
            ' example, an offset of 3600 is written as -3600, which is the reverse of the shift
            ' already applied to LAST_SYNC_DATE.
            Return sAppScriptFile

        Catch ex As Exception
            ' The error is logged under the method's own name, and the function returns Nothing,
            ' so a caller must check for that before writing the file.
            fp_LogSyncError(ex, "PrepAppleScriptControlFile", "", "", "")
        End Try
    End Function

#End Region

End Class
