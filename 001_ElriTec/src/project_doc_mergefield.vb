' Fills the <<...>> merge fields of an RTF template file in place with values read from SQL
' Server. gf_ReplaceMergeFields drives the work. parseMyTextUsingRegEx collects each <<...>> token
' and appends CRTF2Text's plain-text form after "|.". sqlQueries turns those plain names into
' SELECT statements, runs them on the session connection and returns tables named Table0 to
' Table18 after the slot that built them, and the results are substituted into the text, which
' then overwrites the file. Set the properties before calling gf_ReplaceMergeFields, because
' sqlQueries binds them as query parameters and fills defaults into some unset ones.
Imports System.IO 
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO.Path

''' <summary>
''' sqlQueries takes its connection from HttpContext.Current.Session("cnGlobal"), so the replacement
''' path only works inside a web request whose session holds an SqlConnection under that key.
''' </summary>
Public Class project_doc_mergefield

    Private _pContactID As String
    Private _pTabIndex As String
    Private _pDocID As String
    Private _pUserID As String
    Private _pProjID As String
    Private _pDateFormat As String
    ''' <summary>
    ''' When False, the publication placeholders (title, author, url and the rest) build no query.
    ''' Those tokens then stay in the output unless another result table has a column of the same
    ''' name.
    ''' </summary>
    Private _pPublish As Boolean
  
    Public Property pContactID() As String
        Get
            Return _pContactID
        End Get
        Set(value As String)
            _pContactID = value
        End Set
    End Property
    
    Public Property pTabIndex() As String
        Get
            Return _pTabIndex
        End Get
        Set(value As String)
            _pTabIndex = value
        End Set
    End Property

    Public Property pDocID() As String
        Get
            Return _pDocID
        End Get
        Set(value As String)
            _pDocID = value
        End Set
    End Property

    Public Property pUserID() As String
        Get
            Return _pUserID
        End Get
        Set(value As String)
            _pUserID = value
        End Set
    End Property

    Public Property pProjID() As String
        Get
            Return _pProjID
        End Get
        Set(value As String)
            _pProjID = value
        End Set
    End Property

    Public Property pDateFormat() As String
        Get
            Return _pDateFormat
        End Get
        Set(value As String)
            _pDateFormat = value
        End Set
    End Property

    Public Property pPublish() As Boolean
        Get
            Return _pPublish
        End Get
        Set(value As Boolean)
            _pPublish = value
        End Set
    End Property

    ''' <summary>
    ''' Rewrites the file at strFilePath with its merge fields filled in and returns 0, or returns 1
    ''' if any step throws. A template with no &lt;&lt;...&gt;&gt; token returns 0 without being
    ''' rewritten. Every file access, here and in parseMyTextUsingRegEx, goes through
    ''' TimeLockRegLic.ff_LocalPath, so both see the same physical file. A token whose plain name
    ''' matches no result column is left in the text as it was.
    ''' </summary>
    Public Function gf_ReplaceMergeFields(ByVal strFilePath As String) As Short

        Dim myStream As FileStream
        Dim myvalue As String
        Dim strText As String
        Dim strOutput As String
        Dim stream As StreamReader
        Dim outfile As StreamWriter
        Dim fltrControl As Boolean
        ' Starts as Nothing so the check after parsing can tell a template with no tokens from a
        ' filled array.
        Dim arrPlaceholders() As String = Nothing
        Dim WriteStream As FileStream
        ' This empty DataSet is replaced by the one sqlQueries returns.
        Dim dsCurrentAddress As New DataSet
        Dim strSQLFields As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim strArrValue As String
        Dim strArrValue2 As String
        Dim strfield_name As String
        Dim strColName As String
        Dim x As Exception

        Try
            ' Fills the array ByRef. Each entry is "raw|.plain", and one extra trailing slot is
            ' left Nothing.
            parseMyTextUsingRegEx(arrPlaceholders, strFilePath)
            ' parseMyTextUsingRegEx leaves the array Nothing when the file has no token, so this
            ' returns before any query runs or the file is touched.
            If arrPlaceholders Is Nothing OrElse arrPlaceholders.Length < 1 Then Return 0

            ' sqlQueries also overwrites the trailing empty slot with "_customField", so the loops
            ' below see that entry too. It splits into one part, so its name stays "_customField",
            ' and no result table has that column.
            dsCurrentAddress = sqlQueries(arrPlaceholders)

            ' The file is read again as one string. All substitutions work on this string, and it
            ' is written back only after every table has been processed.
            myStream = New FileStream(TimeLockRegLic.ff_LocalPath(strFilePath), FileMode.Open, FileAccess.Read)
            stream = New StreamReader(myStream)
            stream.BaseStream.Seek(0, SeekOrigin.Begin)
            strOutput = stream.ReadToEnd()
            stream.Close()

            ' Holds the replacement text for the current column. It is reset to "" for each
            ' matching token, so an empty table or an unparsable date replaces the token with
            ' empty text.
            Dim pCount As String
            ' Tables come in fill order, which is ascending slot number. Replace removes the token
            ' once it fills it, so when two tables share a column name the lower slot's value
            ' wins.
            For i = 0 To dsCurrentAddress.Tables.Count - 1
                ' Table18 is the phase list from slot 18. Its rows become multi-line blocks
                ' instead of single values.
                If dsCurrentAddress.Tables(i).TableName = "Table18" Then

                    Dim tbl = dsCurrentAddress.Tables(i)
                    ' Each list holds one entry per row joined with the RTF "\line " break, so one
                    ' token expands to a column of lines. All lists follow the query's invoice
                    ' sort order, so budgets, names and fees line up row for row. Budgets come
                    ' from the PhaseBudget text, passed through the currency formatter with 2
                    ' decimals.
                    Dim strbudget As String = String.Join("\line ", tbl.AsEnumerable().Select(Function(myRow) AOCulture.gf_ApplyCurrencyFormat(myRow.Field(Of String)("PhaseBudget"), 2)).ToArray)
                    ' Each phase name is indented by node_level tab characters: node_level 2 gives
                    ' two tabs before phase_name. The query turns a NULL node_level into 0, so
                    ' top-level phases get no indent.
                    Dim strphases As String = String.Join("\line ", tbl.AsEnumerable().Select(Function(myRow) New String(vbTab, myRow.Item("node_level")) + myRow.Field(Of String)("phase_name")).ToArray)
                    ' Fees are the summed invoice line amounts per phase, formatted like the
                    ' budgets.
                    Dim strfees As String = String.Join("\line ", tbl.AsEnumerable().Select(Function(myRow) AOCulture.gf_ApplyCurrencyFormat(myRow.Field(Of String)("fees"), 2)).ToArray)

                    ' The non-hourly lists keep only rows whose flag_hourly_fee is 0 or NULL, with the
                    ' same filter on all three so they stay aligned.
                    Dim strNonHourlyPhases As String = String.Join("\line ", tbl.AsEnumerable().Where(Function(myRow) If(myRow.Field(Of Short?)("flag_hourly_fee"), 0S) = "0").Select(Function(myRow) New String(vbTab, myRow.Item("node_level")) + myRow.Field(Of String)("phase_name")).ToArray)
                    Dim strNonHourlyBudget As String = String.Join("\line ", tbl.AsEnumerable().Where(Function(myRow) If(myRow.Field(Of Short?)("flag_hourly_fee"), 0S) = "0").Select(Function(myRow) AOCulture.gf_ApplyCurrencyFormat(myRow.Field(Of String)("PhaseBudget"), 2)).ToArray)
                    Dim strNonHourlyFees As String = String.Join("\line ", tbl.AsEnumerable().Where(Function(myRow) If(myRow.Field(Of Short?)("flag_hourly_fee"), 0S) = "0").Select(Function(myRow) AOCulture.gf_ApplyCurrencyFormat(myRow.Field(Of String)("fees"), 2)).ToArray)

                    ' For each token, its plain name picks one of the six block lists. The raw
                    ' text, part 0, is what gets replaced, so any RTF codes inside the token go
                    ' with it.
                    For Each Criteria As String In arrPlaceholders
                        ' "raw|.plain" split on the characters '|' and '.' gives [raw, "", plain],
                        ' so more than two parts means index 2 holds the plain name. This relies
                        ' on neither part containing '|' or '.'. An entry without the suffix, such
                        ' as "_customField", is used whole.
                        strfield_name = If(Criteria.Split("|.".ToArray).Length > 2, Criteria.Split("|.".ToArray)(2), Criteria)
                        If strfield_name = "ProjectPhases" Then
                            ' Replace swaps every occurrence, so a token used twice is filled in
                            ' both places, and a later duplicate entry finds nothing left to
                            ' replace.
                            strOutput = Replace(strOutput.ToString(), "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(strphases))
                        End If
                        If strfield_name = "ProjectPhasesBudget" Then
                            strOutput = Replace(strOutput.ToString(), "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(strbudget))
                        End If
                        If strfield_name = "ProjectPhasesFees" Then
                            strOutput = Replace(strOutput.ToString(), "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(strfees))
                        End If
                        If strfield_name = "ProjectPhasesNonHourly" Then
                            strOutput = Replace(strOutput.ToString(), "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(strNonHourlyPhases))
                        End If
                        If strfield_name = "ProjectPhasesNonHourlyFees" Then
                            strOutput = Replace(strOutput.ToString(), "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(strNonHourlyFees))
                        End If
                        If strfield_name = "ProjectPhasesNonHourlyBudget" Then
                            strOutput = Replace(strOutput.ToString(), "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(strNonHourlyBudget))
                        End If

                    Next
                Else

                    ' In every other table, each column name is compared with each token's plain
                    ' name. An exact match fills that token from the column.
                    For j = 0 To dsCurrentAddress.Tables(i).Columns.Count - 1
                        strColName = dsCurrentAddress.Tables(i).Columns(j).ColumnName

                        For Each Criteria As String In arrPlaceholders
                            strfield_name = If(Criteria.Split("|.".ToArray).Length > 2, Criteria.Split("|.".ToArray)(2), Criteria)
                            If strfield_name = strColName Then
                                pCount = ""
                                ' Only the first row is used, except for ContactList. An empty
                                ' result set leaves pCount as "".
                                If dsCurrentAddress.Tables(i).Rows.Count > 0 Then
                                    If strColName = "DocDate" Then
                                        Dim givenDate As String = dsCurrentAddress.Tables(i).Rows(0).Item(strColName).ToString
                                        Dim myDate As Date = Nothing
                                        ' TryParse guards the conversion, so a NULL or non-date
                                        ' DocDate gives empty text. A valid value goes through the
                                        ' short date string, AOCulture's system-date conversion
                                        ' and then its date format.
                                        If Date.TryParse(givenDate, myDate) Then
                                            pCount = AOCulture.gf_ApplyDateFormat(AOCulture.gf_ConvertToSystemDate(Date.Parse(dsCurrentAddress.Tables(i).Rows(0).Item(strColName)).ToShortDateString()))
                                        End If
                                    ElseIf strColName = "ContactList" Then
                                        ' Every row's first column is appended after its own
                                        ' "\line ". For example, rows A and B give "\line A\line
                                        ' B", so each name starts a new RTF line. Trim does not
                                        ' remove the leading break, because the text starts with a
                                        ' backslash.
                                        For k = 0 To dsCurrentAddress.Tables(i).Rows.Count - 1
                                            pCount = pCount + "\line " + dsCurrentAddress.Tables(i).Rows(k).Item(0).ToString()
                                        Next

                                    Else
                                        ' The value is taken as text, so a DBNull field gives "".
                                        pCount = dsCurrentAddress.Tables(i).Rows(0).Item(strColName).ToString()
                                    End If
                                End If

                                strOutput = Replace(strOutput.ToString, "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(pCount))
                            End If

                            ' Handles result tables that pair names and values. The custom-field
                            ' query, Table17, returns field_name in column 0 and field_value in
                            ' column 1. For the current token, rows are scanned in order and the
                            ' first row whose name equals the plain name supplies the value.
                            If Not fltrControl AndAlso strColName = "field_name" Then
                                For k = 0 To dsCurrentAddress.Tables(i).Rows.Count - 1
                                    strArrValue = dsCurrentAddress.Tables(i).Rows(k).Item(0).ToString
                                    strArrValue2 = dsCurrentAddress.Tables(i).Rows(k).Item(1).ToString

                                    If strfield_name = strArrValue Then
                                        strOutput = Replace(strOutput.ToString, "<<" + Criteria.Split("|.".ToArray)(0) + ">>", Trim(strArrValue2))
                                        ' Stops at the first matching row, so when a custom field
                                        ' name repeats, the first row returned is used.
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If
            Next i

            ' FileMode.Create truncates the existing file, so the merged text replaces the whole
            ' template. If an exception happens before this line, the template stays unchanged.
            WriteStream = New FileStream(TimeLockRegLic.ff_LocalPath(strFilePath), FileMode.Create, FileAccess.ReadWrite)
            outfile = New StreamWriter(WriteStream)
            ' WriteLine adds a line break after the merged text.
            outfile.WriteLine(strOutput)
            outfile.Flush()
            Return 0
        Catch x
            ' Any exception from parsing, querying, formatting or writing ends here and gives 1.
            ' The caller gets no other detail about the failure.
            Return 1
        Finally
            ' The writer and both streams are closed here only when the writer was created, which
            ' happens only once the output file is open.
            If Not outfile Is Nothing Then
                outfile.Close()
                WriteStream.Close()
                myStream.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the file whole, finds each &lt;&lt;...&gt;&gt; token and stores its inner text
    ''' followed by "|." and CRTF2Text of that inner text. The array grows with ReDim Preserve to x
    ''' + 1 on each match, so n matches leave n + 1 slots with the last one Nothing. For example,
    ''' "&lt;&lt;A&gt;&gt; and &lt;&lt;B&gt;&gt;" gives ["A|.A", "B|.B", Nothing]. With no match the
    ''' array is left as passed in, which is Nothing when called from gf_ReplaceMergeFields.
    ''' </summary>
    Public Sub parseMyTextUsingRegEx(ByRef mergeFieldsArr As String(), ByVal fileToParse As String)
        Dim fname As String = fileToParse
        Dim strTxt As String
        Dim x As Integer = 0
        ' The reader is closed right after ReadToEnd, before gf_ReplaceMergeFields opens the same
        ' file again.
        Dim Input As StreamReader = New StreamReader(TimeLockRegLic.ff_LocalPath(fname))
        strTxt = Input.ReadToEnd
        Input.Close()

        Dim str As String, rgxIt As Regex, mc As Match, cc As CaptureCollection, c As Capture
        ' The lazy .*? ends each match at the first ">>" after its "<<". The inline (?s) lets "."
        ' cross line breaks, so a token that RTF wrapped over several lines is still one match.
        str = "<<(?s)(.*?)>>"
        rgxIt = New Regex(str, RegexOptions.IgnoreCase)

        mc = rgxIt.Match(strTxt)
        Do While mc.Success
            ' A Match's Captures holds the single whole-match capture, so each match adds exactly
            ' one entry. Its text still includes the angle brackets.
            cc = mc.Captures
            For Each c In cc

                ' Growing to x + 1 instead of x keeps one spare slot at the end. sqlQueries later
                ' overwrites that slot with "_customField".
                ReDim Preserve mergeFieldsArr(x + 1)
                mergeFieldsArr(x) = c.ToString()
                ' String.Replace removes every "<<" and ">>", including any inside the matched
                ' text, not only the outer pair.
                mergeFieldsArr(x) = mergeFieldsArr(x).Replace("<<", "")
                mergeFieldsArr(x) = mergeFieldsArr(x).Replace(">>", "")
                'add the rtf stripped version of the merge field
                mergeFieldsArr(x) += "|." & CRTF2Text(mergeFieldsArr(x))
                x += 1

            Next
            ' Matches are visited left to right, so array order follows the order of the tokens in
            ' the file.
            mc = mc.NextMatch
        Loop

    End Sub

    ''' <summary>
    ''' Returns the visible text of an RTF fragment. It skips everything inside {...} groups and
    ''' drops control words and raw CR/LF. It turns \par into a CR and \'hh into the character with
    ''' hex code hh, and keeps \\, \{ and \} as literal characters. When nothing visible remains,
    ''' the input comes back unchanged; otherwise the result is trimmed. Tracing "\b
    ''' ProjectName\b0": "\b" and its space are dropped, the 11 letters are kept, "\b0" runs to the
    ''' end and is dropped, giving "ProjectName".
    ''' </summary>
    Public Function CRTF2Text(ByVal sRTF As String) As String
        ' An empty input returns empty text directly instead of falling through to the rule that
        ' returns the input unchanged.
        If sRTF = "" Then Return ""
        Dim strCharacter As String = String.Empty
        Dim StrFreeText As String = String.Empty
        Dim strFormatedRtf As String = String.Empty
        ' Counts open braces. Characters are kept only at depth 0. An unmatched "}" makes it
        ' negative, and then nothing is kept until the braces balance again.
        Dim intLevel As Short
        Dim i As Integer
        Dim intLen As Integer
        Dim intNumber As Integer
        Dim fltrControl As Boolean

        intLen = sRTF.Length
        ' The index is 1-based to suit Mid. The branches below move i forward themselves to skip
        ' multi-character sequences.
        For i = 1 To intLen
            strCharacter = Mid(sRTF, i, 1)
            If strCharacter = "}" Then
                intLevel = intLevel - 1
            ElseIf strCharacter = "{" Then
                intLevel = intLevel + 1
            Else
                If intLevel = 0 Then
                    ' Decides whether strCharacter is appended further down. Raw CR and LF in the
                    ' RTF source are False and so dropped; any other character is True unless a
                    ' control-word branch resets it.
                    fltrControl = Not strCharacter Like "[" & vbCr & vbLf & "]"
                    If strCharacter = "\" Then
                        ' Matches \par followed by a backslash, space or CR. "\pard" does not
                        ' match, because "d" is not in the set, and is read as an ordinary control
                        ' word.
                        If Mid(sRTF, i, 5) Like "\par[\ " & vbCr & "]" Then
                            'new paragraph
                            strCharacter = vbCr
                            i = i + 3 '--move i point over '\par' --the increment below will move i past the 'space' or vbCr
                            'advance to start of next paragraph
                            If Mid(sRTF, i, 1) <> "\" Then i = i + 1
                        ElseIf Mid(sRTF, i, 2) Like "\'" Then
                            ' An \'hh escape takes the two hex digits after the quote. For
                            ' example, "\'e9" gives 0xE9 = 233 and Convert.ToChar(233), "é".
                            ' Non-hex digits make Convert.ToInt32 throw, and on the parse path
                            ' that reaches gf_ReplaceMergeFields' Catch, which returns 1.
                            strCharacter = Mid(sRTF, i + 2, 2)
                            intNumber = Convert.ToInt32(strCharacter, 16)
                            strCharacter = Convert.ToChar(intNumber)
                            ' Leaves i on the second hex digit, and the loop's Next moves past it.
                            i = i + 3
                        Else
                            'read control word until 1st delimeter
                            i = i + 1
                            ' Looks at the character after the backslash. If it is \, { or }, the
                            ' pair is an escaped literal: fltrControl becomes True and the
                            ' character is appended, so "\{" gives "{".
                            strCharacter = Mid(sRTF, i, 1)
                            fltrControl = strCharacter Like "[\{}]"
                            If Not fltrControl Then
                                ' Scans the control word up to a delimiter: backslash, brace,
                                ' space, CR or the end of the string. For "\b0 X" it stops on the
                                ' space, so the word and its single space are dropped and X is
                                ' kept.
                                Do Until i = intLen Or strCharacter Like "[\{} " & vbCr & "]"
                                    i = i + 1
                                    strCharacter = Mid(sRTF, i, 1)
                                Loop
                            End If
                        End If 'Mid(sRTF, i, 5) Like "\par[\ " & vbcr & "]"
                    End If 'strCharacter = "\"
                    ' A control word leaves fltrControl False, so nothing from it is appended.
                    If fltrControl Then
                        StrFreeText = StrFreeText + strCharacter
                    ElseIf strCharacter Like "[\{}]" Then
                        ' A scan that stopped on \, { or } has reached the start of the next
                        ' token, so i steps back and the Next revisits it. A space or CR delimiter
                        ' is consumed instead.
                        i = i - 1
                    End If
                End If 'intLevel = 0
            End If
        Next 'next character

        ' With no visible text, for example a token whose whole content sits inside a {...} group,
        ' the raw fragment is returned. The plain name then equals the raw text.
        If StrFreeText = "" Then
            strFormatedRtf = sRTF
        Else
            ' Trim removes surrounding white space, such as a CR produced by a trailing \par.
            strFormatedRtf = StrFreeText.Trim
        End If

        Return strFormatedRtf
    End Function

    ''' <summary>
    ''' Builds up to 19 SELECT statements in sqlalphList, one slot per group of related merge
    ''' fields. A slot is filled only when some token's plain name belongs to its group. Each
    ''' non-empty slot is then run into a table named "Table" plus the slot number. It also sets
    ''' defaults on unset properties and changes the caller's array, since arrPlaceholders is ByRef.
    ''' </summary>
    Private Function sqlQueries(ByRef arrPlaceholders() As String) As DataSet
        Dim strColumns() As String
        Dim dsProjBrochure As DataSet
        Dim da As SqlDataAdapter
        Dim dateformat As String
        Dim strLongDate As String
        Dim strShortDate As String
        Dim str_customField As String
        Dim strfield_name As String
        Dim i As Integer
        ' Slots 0 to 18. An empty slot means its group is not needed and is skipped when the
        ' queries run.
        Dim sqlalphList() As String = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}


        dsProjBrochure = New DataSet

        ' Assigning the integer 1 stores the string "1". The comparison is True for Nothing as
        ' well as "".
        If Me.pTabIndex = String.Empty Then Me.pTabIndex = 1
        ' For a String, "= Nothing" is also True for "", so both give the all-zero GUID text.
        If Me.pDocID = Nothing Then Me.pDocID = "00000000-0000-0000-0000-000000000000"
        If Me.pUserID = Nothing Then Me.pUserID = "00000000-0000-0000-0000-000000000000"
        If Me.pProjID = Nothing Then Me.pProjID = "00000000-0000-0000-0000-000000000000"

        ' Collects the plain names for the custom-field IN list. The trailing Nothing slot left by
        ' the parser is skipped. For example, entries "A|.A", "B|.B", Nothing give strColumns
        ' ["A", "B"].
        For Each aCriteria In arrPlaceholders
            If aCriteria = Nothing Then
                Continue For
            End If
            ReDim Preserve strColumns(i)
            strColumns(i) = If(aCriteria.Split("|.".ToArray).Length > 2, aCriteria.Split("|.".ToArray)(2), aCriteria)
            i = i + 1
        Next

        'query for custome fields
        Dim strField As String = String.Empty
        ' Builds one placeholder per name. Three names give "@field0,@field1,@field2", and each is
        ' bound to its name when parameters are added below.
        For f As Integer = 0 To strColumns.Length - 1
            If f > 0 Then strField = strField & ","
            strField = strField & "@field" & f
        Next
        ' Fetches the project's custom field values whose field names appear among the tokens. The
        ' columns come back as field_name and field_value, which the field_name branch in
        ' gf_ReplaceMergeFields reads by position.
        Dim sqlCustomFieldList As String = "SELECT PPC.field_name,PC.field_value from pref_project_custom_field PPC inner join project_custom_field PC on PPC.pref_project_custom_field_id=PC.pref_project_custom_field_id where PPC.field_name in(" & strField & ") and  project_id=@ProjID"
        ' The last slot is the spare one the parser leaves empty. Putting "_customField" there
        ' makes the loop below add the custom-field query. strColumns was built first, so this
        ' entry is not among the @field parameters.
        arrPlaceholders(arrPlaceholders.Length - 1) = "_customField"

        For Each columnName In arrPlaceholders
            strfield_name = If(columnName.Split("|.".ToArray).Length > 2, columnName.Split("|.".ToArray)(2), columnName)
            ' Select Case takes the first Case that lists a name, so a name listed in two groups
            ' only triggers the earlier one. CompanyName goes to slot 0, not 14; Fax goes to slot
            ' 2, not 14; description goes to slot 7, when pPublish is set, not slot 9. A later
            ' slot can still supply such a column when another of its names triggers it.
            Select Case strfield_name
                Case "CompanyAddress1", "CompanyAddress2", "CompanyCity",
                    "CompanyFax", "CompanyName", "CompanyPhone",
                    "CompanyZipcode", "CompanyState",
                    "CompanyCountry", "CurrentDateLong",
                    "CurrentDate"
                    ' Each group's empty check builds its statement once, however many of its
                    ' tokens appear.
                    If sqlalphList(0) = "" Then
                        ' The current date is formatted when the statement is built and embedded
                        ' as two literal columns. The company row is the ol_client row with id 1.
                        sqlalphList(0) = "SELECT ol_client.address1 'CompanyAddress1', " _
                            & "ol_client.address2 'CompanyAddress2', " _
                            & "ol_client.city 'CompanyCity', " _
                            & "ol_client.fax 'CompanyFax', " _
                            & "ol_client.company_name 'CompanyName', " _
                            & "ol_client.phone 'CompanyPhone', " _
                            & "ol_client.zip 'CompanyZipcode', " _
                            & "ol_client.state 'CompanyState', " _
                            & "ol_client.country 'CompanyCountry', " _
                            & "'" & AOCulture.ApplyFormat(Date.Now.ToString(), AOCulture.Format.AODate) & "' as 'CurrentDateLong', " _
                            & "'" & AOCulture.ApplyFormat(Date.Now.ToShortDateString(), AOCulture.Format.AODate) & "' As CurrentDate " _
                            & "FROM ol_client " _
                            & "WHERE ol_client.ol_client_id = 1"
                    End If

                Case "Acct#", "ContactAddress1",
                                 "ContactAddress2", "ContactCity",
                                 "ContactCompany", "CC_ContactCompany",
                                 "ContactFirstName", "ContactLastName",
                                 "ContactState", "ContactZipcode",
                                 "ContactCountry", "ContactSal",
                                 "ContactFax", "CC_ContactCompanyFax",
                                 "ContactPhone", "ContactCellular",
                                 "ContactEmail", "ContactFullName",
                                 "ContactTitle"
                    If sqlalphList(1) = "" Then
                        ' Each communications subquery returns the description with the lowest
                        ' sort_order for one system_type_id on the address. ContactFax and
                        ' CC_ContactCompanyFax use the same type, so they always return the same
                        ' value.
                        sqlalphList(1) = "SELECT TOP 1 contact.job_title as 'ContactTitle', " _
                                & "contact.account_number 'Acct#', " _
                                & "address.address1 'ContactAddress1', " _
                                & "address.address2 'ContactAddress2', " _
                                & "address.city 'ContactCity',  " _
                                & "address.company_name 'ContactCompany'," _
                                & "address.company_name 'CC_ContactCompany', " _
                                & "address.first_name 'ContactFirstName', " _
                                & "address.last_name 'ContactLastName',  " _
                                & "address.state 'ContactState', " _
                                & "address.zip 'ContactZipcode', " _
                                & "address.country 'ContactCountry', " _
                                & "address.salutation 'ContactSal', " _
                                & "(SELECT TOP 1 communications.description " _
                                    & "FROM communications " _
                                    & "WHERE communications.address_id = address.address_id " _
                                        & "AND communications.system_type_id = 2 " _
                                        & "ORDER BY communications.sort_order ASC " _
                                        & ") as 'ContactFax', " _
                                & "(SELECT TOP 1 communications.description " _
                                    & "FROM communications " _
                                    & "WHERE communications.address_id = address.address_id " _
                                        & "AND communications.system_type_id = 2 " _
                                        & "ORDER BY communications.sort_order ASC " _
                                        & ") as 'CC_ContactCompanyFax', " _
                                & "( SELECT TOP 1 communications.description " _
                                    & "FROM communications " _
                                    & "WHERE communications.address_id = address.address_id " _
                                        & "AND communications.system_type_id = 1 " _
                                        & "ORDER BY communications.sort_order ASC " _
                                        & ") as 'ContactPhone', " _
                                & "(SELECT TOP 1 communications.description " _
                                    & "FROM communications " _
                                    & "WHERE communications.address_id = address.address_id " _
                                        & "AND communications.system_type_id = 6 " _
                                        & "ORDER BY communications.sort_order ASC " _
                                        & ") as 'ContactCellular',  " _
                                & "( SELECT TOP 1 communications.description " _
                                    & "FROM communications " _
                                    & "WHERE communications.address_id = address.address_id " _
                                        & "AND communications.system_type_id = 4 " _
                                        & "ORDER BY communications.sort_order ASC " _
                                        & ") as 'ContactEmail', " _
                                & "RTRIM(ISNULL(address.salutation,'') + ' ' " _
                                    & "+ ISNULL(address.first_name,'') + ' ' " _
                                    & "+ ISNULL(address.middle_initial,'') + ' ' " _
                                    & "+ ISNULL(address.last_name,'')) as 'ContactFullName' " _
                                & "FROM address " _
                                & "LEFT OUTER JOIN contact ON address.contact_id = contact.contact_id " _
                                & "WHERE address.contact_id =  "

                        ' With a contact id, TOP 1 picks one address of that contact on the
                        ' @TabIndex tab. Otherwise it takes the document's default contact and one
                        ' of its addresses that is either a mailing address or on the @TabIndex
                        ' tab.
                        If Me.pContactID <> "" Then
                            sqlalphList(1) = sqlalphList(1) & "@ContactID AND (address.tab_number = @TabIndex)"
                        Else
                            sqlalphList(1) = sqlalphList(1) & "(SELECT document_contact.contact_id FROM document_contact WHERE document_contact.document_id =  @DocID " _
                                & "AND document_contact.is_default_contact = 1 AND document_contact.ol_client_id = 1 ) " _
                                & "AND (address.mailing_flag = 1 OR address.tab_number = @TabIndex)"
                        End If
                    End If

                Case "Address1", "Address", "Address2",
                                 "City", "Company", "FirstName",
                                 "LastName", "Zip", "State",
                                 "Country", "Fax", "Phone"
                    If sqlalphList(2) = "" Then
                        ' Same address columns under shorter names, read with the same
                        ' communications subqueries.
                        sqlalphList(2) = "SELECT TOP 1 address.address1 'Address1',address.address1 'Address', " _
                             & "address.address2 'Address2', " _
                             & "address.city 'City', " _
                             & "address.company_name 'Company', " _
                             & "address.first_name 'FirstName', " _
                             & "address.last_name 'LastName', " _
                             & "address.zip 'Zip', " _
                             & "address.state 'State', " _
                             & "address.country 'Country', " _
                             & "(SELECT TOP 1 communications.description FROM communications WHERE communications.address_id = address.address_id AND communications.system_type_id = 2 ORDER BY communications.sort_order ASC ) " _
                             & " as 'Fax', " _
                             & "( SELECT TOP 1 communications.description FROM communications WHERE communications.address_id = address.address_id AND communications.system_type_id = 1 ORDER BY communications.sort_order ASC ) as 'Phone' " _
                             & "FROM address " _
                             & "WHERE address.contact_id = "

                        ' Selects the contact the same way as the Contact* group, so both groups
                        ' read the same contact.
                        If Me.pContactID <> "" Then
                            sqlalphList(2) = sqlalphList(2) & "@ContactID AND (address.tab_number = @TabIndex)"
                        Else
                            sqlalphList(2) = sqlalphList(2) & "(SELECT document_contact.contact_id FROM document_contact WHERE document_contact.document_id =  @DocID " _
                                 & "AND document_contact.is_default_contact = 1 AND document_contact.ol_client_id = 1 ) " _
                                 & "AND (address.mailing_flag = 1 OR address.tab_number = @TabIndex)"
                        End If
                    End If


                Case "DocTitle", "DocDescription", "DocDate", "DocCreationDate",
                             "DocCreationTime", "Filename", "FileName"
                    If sqlalphList(3) = "" Then
                        ' DocCreationDate and DocCreationTime both return create_date unformatted.
                        ' Only DocDate gets the date formatting in gf_ReplaceMergeFields.
                        sqlalphList(3) = "SELECT document.title 'DocTitle', " _
                        & "document.description 'DocDescription', " _
                        & "document.document_date 'DocDate', " _
                        & "document.create_date 'DocCreationDate', " _
                        & "document.create_date 'DocCreationTime', " _
                        & "document.title 'FileName' " _
                        & "FROM document " _
                        & "WHERE document.document_id = @DocID"
                    End If

                Case "UserName", "UserFirstName",
                            "UserLastName", "UserTitle",
                            "UserPhone", "UserPhoneExt",
                            "UserEmail"
                    If sqlalphList(4) = "" Then
                        ' Joins the user to its contact and that contact's address on the
                        ' @TabIndex tab, so no row comes back when the user has no address on that
                        ' tab.
                        sqlalphList(4) = "SELECT u.clc_user_name 'UserName', " _
                                 & "address.first_name 'UserFirstName', " _
                                 & "address.last_name 'UserLastName', " _
                                 & "contact.job_title 'UserTitle', " _
                                 & "( SELECT TOP 1 communications.description " _
                                     & "FROM communications " _
                                     & "WHERE communications.address_id = address.address_id " _
                                         & "AND communications.system_type_id = 1 " _
                                         & "ORDER BY communications.sort_order ASC " _
                                         & ") as 'UserPhone', " _
                                 & "( SELECT TOP 1 communications.extension " _
                                     & "FROM communications " _
                                     & "WHERE communications.address_id = address.address_id " _
                                         & "AND communications.system_type_id = 12 " _
                                          & "ORDER BY communications.sort_order ASC " _
                                         & ") as 'UserPhoneExt', " _
                                  & "( SELECT TOP 1 communications.description " _
                                      & "FROM communications " _
                                      & "WHERE communications.address_id = address.address_id " _
                                          & "AND communications.system_type_id = 4 " _
                                          & "ORDER BY communications.sort_order ASC " _
                                          & ") as 'UserEmail' " _
                                  & "FROM [user_table] u, contact, address " _
                                  & "WHERE u.user_id = @UserID " _
                                  & "AND contact.contact_id = u.contact_id " _
                                  & "AND address.contact_id = u.contact_id " _
                                  & "AND address.tab_number = @TabIndex"
                    End If

                Case "ProjectName", "ProjectNumber", "ProjectPrincipal",
                           "ProjectLeader", "ProjectOriginator",
                           "ProjectType", "AccountNo",
                           "ProjectAddress1", "ProjectAddress2",
                           "ProjectCity", "ProjectState",
                           "ProjectZip", "ProjectCountry", "ProjectManager",
                           "LeadAE", "OtherAE", "Environmental", "MEP",
                           "VerbalReportDue", "PerCostSectionsDue",
                           "DraftReportDue", "ReportDue"
                    If sqlalphList(5) = "" Then
                        ' One row for the project, its contact's mailing address or tab-1 address,
                        ' and its project address, through left joins. The due-date columns use
                        ' CONVERT style 1, an 8-character mm/dd/yy text. Each role and event
                        ' subquery accepts the spellings listed in it.
                        sqlalphList(5) = "SELECT TOP 1 project.project_name 'ProjectName', " _
                        & "project.project_number 'ProjectNumber', " _
                        & "project.sequence_nr, " _
                        & "project.clc_project_principle_name 'ProjectPrincipal', " _
                        & "project.clc_project_leader_name 'ProjectLeader', " _
                        & "project.clc_contact_name 'ProjectOriginator',  " _
                        & "project.clc_project_type_name 'ProjectType', " _
                        & "contact.account_number 'AccountNo', " _
                        & "project_address.project_address1 'ProjectAddress1', " _
                        & "project_address.project_address2 'ProjectAddress2', " _
                        & "project_address.project_city 'ProjectCity', " _
                        & "project_address.project_state 'ProjectState', " _
                        & "project_address.project_zip 'ProjectZip', " _
                        & "project_address.project_country 'ProjectCountry', " _
                        & "(SELECT TOP 1 u.clc_user_name " _
                            & "FROM project_member pm, [user_table] u " _
                            & "WHERE pm.user_id = u.user_id AND project.project_id = pm.project_id " _
                            & "AND (pm.member_role = 'ProjectManager' OR pm.member_role = 'Project Manager') " _
                            & ") AS ProjectManager, " _
                         & "(SELECT TOP 1 c.contact_name " _
                            & "FROM project_contact pc, contact c " _
                            & "WHERE pc.contact_id = c.contact_id AND project.project_id = pc.project_id " _
                            & "AND pc.contact_role =  'LeadAE' " _
                            & ") AS LeadAE," _
                        & "(SELECT TOP 1 c.contact_name " _
                            & "FROM project_contact pc, contact c " _
                            & "WHERE pc.contact_id = c.contact_id AND project.project_id = pc.project_id " _
                            & "AND pc.contact_role = 'OtherAE' " _
                            & ") AS  OtherAE, " _
                        & "(SELECT TOP 1 c.contact_name " _
                            & "FROM project_contact pc, contact c " _
                            & "WHERE pc.contact_id = c.contact_id AND project.project_id = pc.project_id " _
                            & "AND pc.contact_role = 'Environmental' " _
                            & ") AS  Environmental, " _
                        & "(SELECT TOP 1 c.contact_name " _
                            & "FROM project_contact pc, contact c " _
                            & "WHERE pc.contact_id = c.contact_id AND project.project_id = pc.project_id " _
                            & "AND pc.contact_role = 'MEP' " _
                            & ") AS MEP, " _
                        & "(SELECT TOP 1 CONVERT(VARCHAR(8), e.event_date, 1) " _
                            & "FROM [event] e " _
                            & "WHERE e.project_id = project.project_id " _
                            & "AND e.event_type_id = '00000001-0000-0000-0000-000000000000' " _
                            & "AND e.name = 'VerbalReportDue' " _
                            & ") AS VerbalReportDue, " _
                       & "(SELECT TOP 1 CONVERT(VARCHAR(8), e.event_date, 1) " _
                            & "FROM [event] e " _
                            & "WHERE e.project_id = project.project_id " _
                            & "AND e.event_type_id = '00000001-0000-0000-0000-000000000000' " _
                            & "AND (e.name = 'PerCostSectionsDue' OR e.name = 'Per Cost Sections Due') " _
                            & ") AS PerCostSectionsDue, " _
                        & "(SELECT TOP 1 CONVERT(VARCHAR(8), e.event_date, 1) " _
                            & "FROM [event] e " _
                            & "WHERE e.project_id = project.project_id " _
                            & "AND e.event_type_id = '00000001-0000-0000-0000-000000000000' " _
                            & "AND (e.name = 'DraftReportDue' OR e.name = 'Draft Report Due') " _
                            & ") AS DraftReportDue, " _
                        & "(SELECT TOP 1 CONVERT(VARCHAR(8), e.event_date, 1) " _
                            & "FROM [event] e " _
                            & "WHERE e.project_id = project.project_id " _
                            & "AND e.event_type_id = '00000001-0000-0000-0000-000000000000' " _
                            & "AND (e.name = 'ReportDue' OR e.name = 'Report Due') " _
                            & ") AS ReportDue " _
                        & "FROM address, contact, " _
                            & "project " _
                            & "LEFT OUTER JOIN " _
                        & "project_address " _
                            & "ON project_address.project_id = project.project_id " _
                        & "LEFT OUTER JOIN project_misc ON project.project_id = project_misc.project_id " _
                        & "WHERE project.project_id = @ProjID " _
                        & "AND address.contact_id = project.contact_id " _
                        & "AND (address.mailing_flag = 1 OR address.tab_number = 1) " _
                        & "AND contact.contact_id = address.contact_id "

                    End If

                Case "CustomerAddress1", "CustomerAddress2", "CustomerCity",
                                         "CustomerState", "CustomerZipcode",
                                         "CustomerFirst", "CustomerLast",
                                         "CustomerTitle", "CustomerSal",
                                         "CustomerCountry", "CustomerName",
                                         "CustomerFax", "CustomerPhone",
                                         "CustomerEmail"
                    If sqlalphList(6) = "" Then
                        sqlalphList(6) = "SELECT TOP 1 address.address1 'CustomerAddress1', " _
                             & "address.address2 'CustomerAddress2', " _
                             & "address.city 'CustomerCity', " _
                             & "address.state 'CustomerState', " _
                             & "address.zip 'CustomerZipcode', " _
                             & "address.first_name 'CustomerFirst', " _
                             & "address.last_name 'CustomerLast', " _
                             & "contact.job_title 'CustomerTitle', " _
                             & "address.salutation 'CustomerSal', " _
                             & "address.country 'CustomerCountry', " _
                             & "RTRIM(address.salutation + ' ' + address.first_name + ' ' + address.last_name) as 'CustomerName', " _
                             & "( SELECT TOP 1 communications.description FROM communications WHERE communications.address_id = address.address_id AND communications.system_type_id = 2 ORDER BY communications.sort_order ASC) " _
                             & "as 'CustomerFax', " _
                             & "(SELECT TOP 1 communications.description FROM communications WHERE communications.address_id = address.address_id AND communications.system_type_id = 1 ORDER BY communications.sort_order ASC ) " _
                             & "as 'CustomerPhone', " _
                             & "(SELECT TOP 1 communications.description FROM communications WHERE communications.address_id = address.address_id AND communications.system_type_id = 4 ORDER BY communications.sort_order ASC ) " _
                             & "as 'CustomerEmail' " _
                             & "FROM project, address, contact " _
                             & "WHERE project.project_id = @ProjID " _
                             & "AND project.contact_id = contact.contact_id  " _
                             & "AND address.contact_id = project.contact_id " _
                             & "AND (address.mailing_flag = 1 OR address.tab_number = 1)"
                    End If

                Case "title", "author", "page_number", "url",
                            "publication_year", "publication_name",
                            "description"
                    ' The publication query is built only when pPublish is True.
                    If Me.pPublish Then
                        If sqlalphList(7) = "" Then
                            ' Up to 10 publications in sort order, but gf_ReplaceMergeFields fills
                            ' each token from the first row only.
                            sqlalphList(7) = "SELECT TOP 10 project_publication.title, project_publication.author, project_publication.page_number, project_publication.url, project_publication.publication_year, project_publication.publication_name, project_publication.description FROM project_publication  WHERE project_publication.project_id = @ProjID AND project_publication.flag_use = 1 ORDER BY project_publication.sort_order ASC, project_publication.project_publication_id ASC"
                        End If
                    End If

                Case "Role", "user_bio", "clc_user_name"
                    If sqlalphList(8) = "" Then
                        ' Up to 10 members marked for proposals. As with the other multi-row
                        ' groups, only the first row's values reach the document.
                        sqlalphList(8) = "SELECT TOP 10 pm.member_role as 'Role',  pm.user_bio, u.clc_user_name FROM project_member pm LEFT OUTER JOIN [user_table] u ON pm.user_id = u.user_id WHERE pm.project_id = @ProjID AND pm.flag_use_for_proposal = 1 ORDER BY pm.sort_order ASC, pm.project_member_id ASC "
                    End If
                Case "name", "award_year", "description"
                    If sqlalphList(9) = "" Then
                        ' Up to 10 awards in sort order, but only the first row's values are used
                        ' when the tokens are filled.
                        sqlalphList(9) = "SELECT TOP 10 project_award.name, project_award.award_year, project_award.description FROM project_award WHERE project_award.project_id = @ProjID AND project_award.flag_use = 1 ORDER BY project_award.sort_order ASC, project_award.project_award_id ASC"

                    End If

                Case ("field_name")

                    If sqlalphList(10) = "" Then
                        ' Returns each custom field's name, through a subquery on the preference
                        ' table, with its value for the project, in sort order.
                        sqlalphList(10) = "SELECT (SELECT pref_project_custom_field.field_name FROM pref_project_custom_field WHERE pref_project_custom_field.pref_project_custom_field_id = project_custom_field.pref_project_custom_field_id ), project_custom_field.field_value FROM project_custom_field WHERE project_custom_field.project_id = @ProjID ORDER BY project_custom_field.sort_order ASC, project_custom_field.pref_project_custom_field_id ASC"
                    End If
                Case "ProjectComletedYear", "DateCompleted",
                                     "ProjectCompletedDate",
                                     "ConstructionCost",
                                     "ProjectConstructionCost",
                                     "ConstructionGross",
                                     "ProjectBuildingArea",
                                     "ConstructionGrossUnits",
                                     "DescriptionLong",
                                     "DescriptionShort", "ProjectSiteArea",
                                     "SiteworkGross", "ProjectSizeArea",
                                     "ProjectStartDate", "ProjectMisc",
                                     "SiteWorkUnits", "DescriptionLong",
                                     "DescriptionShort"

                    If sqlalphList(11) = "" Then
                        ' Reads the project_misc row. ProjectSiteArea joins the measurement and
                        ' its unit with a space, and several names return the same column under
                        ' different aliases.
                        sqlalphList(11) = "SELECT project_misc.completed_year 'ProjectComletedYear', project_misc.completion_date 'DateCompleted', project_misc.completion_date 'ProjectCompletedDate', project_misc.construction_cost 'ConstructionCost', project_misc.construction_cost 'ProjectConstructionCost', project_misc.construction_measure 'ConstructionGross', project_misc.construction_measure 'ProjectBuildingArea', " _
                                & " project_misc.construction_unit 'ConstructionGrossUnits', project_misc.description_long 'DescriptionLong', project_misc.description_short 'DescriptionShort', project_misc.sitework_measurement 'SiteworkGross', project_misc.sitework_measurement 'ProjectSizeArea', CONVERT(VARCHAR(20), project_misc.sitework_measurement) + ' ' + project_misc.sitework_unit  'ProjectSiteArea', project_misc.start_date 'ProjectStartDate', project_misc.misc 'ProjectMisc', project_misc.sitework_unit 'SiteWorkUnits' FROM project_misc WHERE project_misc.project_id =  @ProjID"
                    End If

                Case "PhaseName", "PhaseFees", "PhaseBudget"
                    If sqlalphList(12) = "" Then
                        ' COALESCE counts NULL parts as 0. For example, a fixed fee of 100 with a
                        ' NULL hourly fee gives PhaseFees 100. Only the first phase row fills the
                        ' tokens.
                        sqlalphList(12) = "SELECT pp.phase_name AS PhaseName, " _
                                    & "COALESCE(pp.clc_invoiced_fees_fixed,0) + COALESCE(pp.clc_invoiced_fees_hourly,0) AS PhaseFees, " _
                                    & "COALESCE(pp.clc_budget_fees_fixed,0) + COALESCE(pp.clc_budget_fees_hourly,0) AS PhaseBudget " _
                                    & "FROM project_phase pp " _
                                    & "WHERE pp.project_id =  @ProjID " _
                                    & "ORDER BY pp.sort_order Asc"
                    End If

              
                Case "PhasesNonHourly", "PhaseNonHourlyFees", "PhaseNonHourlyBudget"
                    If sqlalphList(13) = "" Then
                        ' Restricted to phases whose flag_hourly_fee is NULL or 0, with only the
                        ' fixed-fee amounts.
                        sqlalphList(13) = "SELECT pp.phase_name AS PhasesNonHourly, " _
                           & "COALESCE(pp.clc_invoiced_fees_fixed,0) AS PhaseNonHourlyFees, " _
                           & "COALESCE(pp.clc_budget_fees_fixed,0) AS PhaseNonHourlyBudget " _
                           & "FROM project_phase pp " _
                           & "WHERE pp.project_id =  @ProjID " _
                           & "AND (pp.flag_hourly_fee IS NULL OR pp.flag_hourly_fee = 0) " _
                           & "ORDER BY pp.sort_order ASC "
                    End If
                Case "contact_id", "CompanyName",
                           "Name", "Fax",
                           "last_name", "first_name"
                    If sqlalphList(14) = "" Then
                        ' Lists the document's non-default contacts (is_default_contact IS NULL),
                        ' each once, in name order. Only the first row fills tokens.
                        sqlalphList(14) = "SELECT DISTINCT c.contact_id, " _
                                    & "c.company_name 'CompanyName', " _
                                    & "RTRIM(a.salutation + ' ' + a.first_name + ' ' + a.last_name) as 'Name', " _
                                    & "(SELECT TOP 1 communications.description FROM communications WHERE communications.address_id = a.address_id AND communications.system_type_id = 2 ORDER BY communications.sort_order ASC ) as 'Fax', " _
                                    & "a.last_name, a.first_name " _
                                    & "FROM document_contact dc " _
                                    & "INNER JOIN contact c ON dc.contact_id = c.contact_id " _
                                    & "LEFT OUTER JOIN address a ON dc.contact_id = a.contact_id AND (a.mailing_flag = 1 OR a.tab_number = 1) " _
                                    & "WHERE dc.document_id = @DocID " _
                                    & "AND dc.ol_client_id = 1 " _
                                    & "AND dc.is_default_contact IS NULL " _
                                    & "ORDER BY a.last_name ASC, a.first_name ASC, c.company_name ASC"
                    End If

                Case "ContactList"
                    If sqlalphList(15) = "" Then
                        ' Returns every contact attached to the document. gf_ReplaceMergeFields
                        ' joins all of these rows into one multi-line value.
                        sqlalphList(15) = "SELECT contact.contact_name as ContactList FROM contact   INNER JOIN document_contact  ON contact.contact_id=document_contact.contact_id WHERE document_contact.document_id=@DocID"
                    End If

                Case "SequenceNo"
                    ' Assigned without the empty check, which only rewrites the same statement
                    ' when the name repeats.
                    sqlalphList(16) = "SELECT sequence_nr as SequenceNo FROM document WHERE document_id = @DocID"
                Case "_customField"

                    ' The "_customField" entry placed in the last array slot above is what adds
                    ' this query.
                    sqlalphList(17) = sqlCustomFieldList

                Case "ProjectPhases", "ProjectPhasesBudget", "ProjectPhasesNonHourly"
                    If sqlalphList(18) = "" Then
                        ' One row per phase that has invoice line items: the inner join drops
                        ' phases without any. Fees are the summed line amounts. The budget comes
                        ' from the hourly or the fixed figure, depending on the phase's hourly
                        ' flag. Rows are ordered by invoice sort order. Only the three names in
                        ' this Case add the query, so the Fees, NonHourlyFees and NonHourlyBudget
                        ' blocks depend on one of them being present.
                        sqlalphList(18) = "SELECT MAX(phase_name) AS phase_name, " _
                            & "case when MAX(ISNULL(flag_hourly_fee, 0)) =1 THEN CONVERT(VARCHAR(20), MAX(budget_fees_hourly)) ELSE CONVERT(VARCHAR(20), MAX(budget_fees_fixed)) END AS PhaseBudget, " _
                            & "MAX(ISNULL(node_level, 0)) AS node_level, " _
                            & "MAX(flag_hourly_fee) AS flag_hourly_fee, " _
                            & "MAX(flag_hourly_fee) AS flag_hourly_fee, " _
                            & "CONVERT(VARCHAR(20), SUM(amount)) AS fees " _
                            & "from project_phase INNER JOIN invoice_lineitems IL ON project_phase.project_phase_id=IL.project_phase_id " _
                            & "WHERE project_phase.project_id = @ProjID" _
                            & " GROUP BY IL.project_phase_id ORDER BY MAX(invoice_sort_order) "
                    End If

            End Select
        Next

        ' One adapter serves every statement. Its command text is swapped per slot, and the
        ' parameters added once stay attached, so any statement can use any of them. Fill opens a
        ' closed connection and closes it again afterwards.
        da = New SqlDataAdapter("", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        da.SelectCommand.Parameters.AddWithValue("@ProjID", Me.pProjID)
        da.SelectCommand.Parameters.AddWithValue("@DocID", Me.pDocID)
        da.SelectCommand.Parameters.AddWithValue("@UserID", Me.pUserID)
        ' A Nothing contact id is sent as "" so that the parameter always has a value.
        da.SelectCommand.Parameters.AddWithValue("@ContactID", If(Me.pContactID, ""))
        da.SelectCommand.Parameters.AddWithValue("@TabIndex", Me.pTabIndex)
        ' Binds one parameter per plain name, in the same order as the IN list built above.
        For f As Integer = 0 To strColumns.Length - 1
            da.SelectCommand.Parameters.AddWithValue("@field" & f, strColumns(f))
        Next

        ' Runs the non-empty slots in ascending order. Skipped slots leave no table, so a table's
        ' index can differ from its slot: with only slots 3 and 18 filled, Tables(0) is "Table3"
        ' and Tables(1) is "Table18".
        For i = 0 To sqlalphList.Length - 1
            If sqlalphList(i) = "" Then Continue For
            da.SelectCommand.CommandText = sqlalphList(i)
            ' The table name keeps the slot number, which is how gf_ReplaceMergeFields finds the
            ' phase list as "Table18".
            da.Fill(dsProjBrochure, "Table" & i)
        Next
        Return dsProjBrochure
    End Function

End Class
