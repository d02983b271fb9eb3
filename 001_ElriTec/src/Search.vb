Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Fields shared across requests (the Shared ones) hold the latest search result, its table name,
''' the report-center flag and the caption map. Instance fields (the control list, joined tables,
''' join text and recorded values) collect state during a single search on one instance.
''' </summary>
Public Class Search

    ''' <summary>
    ''' Being Shared, this one value is seen by every request in the application and is replaced by
    ''' whichever search set it last.
    ''' </summary>
    Private Shared ls_SearchedDataTable As New DataTable
    ''' <summary>
    ''' The rows the list shows after a search. The forms set it last (a widened or narrowed result), so the
    ''' session's result set that the list binds follows it.
    ''' </summary>
    Public Shared Property SearchedDataTable As DataTable
        Get
            Return ls_SearchedDataTable
        End Get
        Set(ByVal value As DataTable)
            ls_SearchedDataTable = value
            ' When there is no current HttpContext, the null-conditional yields Nothing, so only
            ' the shared field is updated.
            Dim lo_Page As Page = TryCast(HttpContext.Current?.Handler, Page)
            ' The session's result set is updated only when a Page is handling the request, a
            ' session exists and the value is not Nothing. Assigning Nothing clears the shared
            ' field but leaves the session copy as it was.
            If lo_Page IsNot Nothing AndAlso value IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
                SearchedResultSet.GetSearchedResultSet(lo_Page).DataTable = value
            End If
        End Set
    End Property
    Private Shared ls_currentTable As String = String.Empty
    ''' <summary>
    ''' The table of the rows in SearchedDataTable. It names the session's result set too, which the list binds only
    ''' under its own table's name.
    ''' </summary>
    Public Shared Property currentTable As String
        Get
            Return ls_currentTable
        End Get
        Set(ByVal value As String)
            ls_currentTable = value
            ' Same guard as the SearchedDataTable setter: the session result set is renamed only
            ' for a Page request with a session and a non-Nothing name.
            Dim lo_Page As Page = TryCast(HttpContext.Current?.Handler, Page)
            If lo_Page IsNot Nothing AndAlso value IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
                SearchedResultSet.GetSearchedResultSet(lo_Page).TableName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Receives the session ID in the report-center branch of both SearchResultSet overloads, and
    ''' is then stored as the first item of Session("CurrentReportCenterSession").
    ''' </summary>
    Public Shared CurrentSession_Search As String = String.Empty
    ''' <summary>
    ''' When True, both SearchResultSet overloads also store an ArrayList of session ID, result
    ''' table and table name in the session. gf_InitilizeControlsValues sets it back to False
    ''' whenever a requesting page is known.
    ''' </summary>
    Public Shared gb_RequestFromReportCenter As Boolean = False
    Public Shared ReportCenterURL As String = "../reportCenter/reports.aspx"

    ''' <summary>
    ''' Filled lazily by lf_InitilizeControlCaptions the first time a caption lookup misses. Reads
    ''' and fills happen under the SyncLock in gf_GetControlCaption.
    ''' </summary>
    Public Shared PageControlsCaptions As New Dictionary(Of String, String)
    ''' <summary>
    ''' Grows across calls to lf_GetControls on the same instance. The Contains filter there keeps a
    ''' control from being added twice.
    ''' </summary>
    Private searchcontrols As New List(Of Object)
    ''' <summary>
    ''' Foreign tables already joined during the current search, so each one adds its INNER JOIN to
    ''' JoinString only once.
    ''' </summary>
    Public ListOfRelation As New List(Of String)
    ''' <summary>
    ''' Join text that replaces [RELATION]. It starts from the caller's join (first overload) or
    ''' empty (second overload), and lf_GenerateRelation appends to it while clauses are built.
    ''' </summary>
    Public JoinString As String
    ''' <summary>
    ''' Control ID to entered value; only the first value for an ID is kept. Its shape (ID to
    ''' string) is what gf_InitilizeControlsValues reads back from Session(sessionName) to refill a
    ''' form, and what gf_GetSearchControlCaption turns into a summary.
    ''' </summary>
    Public PageControlsWithValues As New Dictionary(Of String, String)
    ''' <summary>
    ''' For text boxes backed by a hidden field, maps the text box ID to its visible text, while
    ''' PageControlsWithValues gets the hidden value. gf_InitilizeControlsValues uses this pair to
    ''' restore both.
    ''' </summary>
    Public PageControlsWithHiddenFields As New Dictionary(Of String, String)

    ''' <summary>
    ''' Builds a query from the caller's select text, table, join and where clause plus one
    ''' condition per filled search control, runs it, and publishes the rows. Example with query
    ''' "select * from ", tablename "Project", no join or where, and one text box txtproject_name =
    ''' "abc": the where text becomes " WHERE  Project.project_name like N'%abc%' And ", and the
    ''' trailing "And " is trimmed at the end.
    ''' </summary>
    Public Function SearchResultSet(ByRef searchform As Page, ByVal query As String, ByVal tablename As String, ByVal joinstmt As String, ByVal whereclaus As String, Optional ByRef pFinalQueryString As String = "", Optional ByVal pSearchType As String = "", Optional ByVal pGroupby As String = "") As DataTable
        Try

            ' [RELATION] and [WHERE] are placeholders. They are replaced only after the control
            ' loop, because building clauses can still append joins to JoinString.
            Dim strbQuery As New Text.StringBuilder(String.Concat(query, tablename, " [RELATION] [WHERE]"))
            ' For EVENT the table name is not appended. Instead an Event subquery is joined on
            ' event.event_id=e.event_id, so the caller's query must already introduce the alias e.
            If tablename.ToUpper = "EVENT" Then
                strbQuery = New Text.StringBuilder(String.Concat(query, " INNER  JOIN (select * from event) Event on event.event_id=e.event_id  [RELATION] [WHERE]"))
            End If
            Dim controls As New List(Of Object)
            ' Without a pnlmain panel no control clauses are added, and only the caller's where
            ' clause applies.
            Dim pnl As Panel = searchform.FindControl("pnlmain")
            If Not pnl Is Nothing Then
                controls = lf_GetControls(pnl)
            End If
            ' A caller-supplied clause must already contain its own WHERE keyword. It is given a
            ' trailing " And" so control clauses can follow, and that dangling " And" is trimmed
            ' later if none do.
            If Not String.IsNullOrEmpty(whereclaus) Then
                If Not whereclaus.EndsWith(" And") Then
                    whereclaus &= " And"
                End If

            End If
            ' Invoice searches join user_table on any of three project user columns, so the
            ' caller's join text must already bring in project.
            If tablename = "Invoice" Then
                joinstmt &= " Left Outer join user_table on user_table.user_id=project.originator_id " & _
                " OR user_table.user_id=project.principle_id " & _
                " OR user_table.user_id=project.project_leader_id "
            End If
            ' Copying the join here resets JoinString for this search. This overload does not
            ' reset ListOfRelation, so tables recorded by an earlier call on the same instance are
            ' not joined again.
            JoinString = joinstmt
            Dim strval As String = String.Empty
            Dim bControlfound As Boolean = False
            For Each ct In controls
                ' Hidden fields are skipped here; their values reach the query through the text
                ' box that names them in its HiddenField attribute (see GetHiddenFieldValue).
                If TypeOf (ct) Is HiddenField Then
                    Continue For
                Else
                    strval = lf_GetControlValue(ct, tablename, controls)
                    If Not String.IsNullOrEmpty(strval) Then
                        bControlfound = True
                        If String.IsNullOrEmpty(whereclaus) Then
                            ' WHERE is added only when the caller passed no clause and this is the
                            ' first control that yields a condition.
                            whereclaus &= " WHERE "
                        End If
                        whereclaus &= " " & strval
                        ' Invoice user-name conditions are joined to the next condition with OR
                        ' rather than And.
                        If tablename = "Invoice" AndAlso strval.Contains("user_table.clc_user_name") Then
                            whereclaus &= " OR "
                        Else
                            whereclaus &= " And "
                        End If
                    End If
                End If
            Next

            If pGroupby <> "" Then
                ' With a group-by, everything from the last "And" onwards is cut off before the
                ' group-by text is added. Example: " WHERE x=1 And " becomes " WHERE x=1 "
                ' followed by the group-by.
                If whereclaus.EndsWith(" And ") Or whereclaus.EndsWith(" And") Then

                    whereclaus = whereclaus.Remove(whereclaus.LastIndexOf("And"))
                    whereclaus &= " " & pGroupby

                Else

                    whereclaus &= " " & pGroupby

                End If
            End If
            Dim strQueryText As String = strbQuery.ToString()
            strQueryText = strQueryText.Replace("[RELATION]", JoinString)
            strQueryText = strQueryText.Replace("[WHERE]", whereclaus)
            ' Drops an empty trailing where. The test is for lowercase "where ", and when it
            ' matches, every "where " in the text is replaced.
            strQueryText = If(strQueryText.EndsWith("where "), strQueryText.Replace("where ", " "), strQueryText)
            ' Removes the connector left after the last control condition. The OR line below does
            ' the same for the Invoice user-name case.
            strQueryText = If(strQueryText.EndsWith("And "), strQueryText.Substring(0, strQueryText.Length - 4), strQueryText)
            strQueryText = If(strQueryText.EndsWith("OR "), strQueryText.Substring(0, strQueryText.Length - 3), strQueryText)
            ' Removes the " And" left from the caller's clause when no control added a condition
            ' after it.
            strQueryText = If(strQueryText.Trim.EndsWith(" And"), strQueryText.Trim.Substring(0, strQueryText.Length - 4), strQueryText)
            ' Time/expense screens use pseudo-columns. Text already generated for _Invoice_Status
            ' "current" or "billed" is rewritten into completion_image patterns, and an invoice
            ' number match becomes an IN subquery on invoice, with its closing parenthesis
            ' appended at the end of the whole text.
            If tablename = "time_expense" Then
                strQueryText = strQueryText.Replace("time_expense._Invoice_Status like N'%current%'", "(time_expense.completion_image like N'%slip_complete%' OR time_expense.completion_image like N'%slip_approved%')")
                strQueryText = strQueryText.Replace("time_expense._Invoice_Status like N'%billed%'", "time_expense.completion_image like N'%slip_billed%'")
                If strQueryText.Contains("time_expense.clc_invoice_number like") Then
                    strQueryText = strQueryText.Replace("time_expense.clc_invoice_number like", "time_expense.invoice_id IN( SELECT invoice_id FROM invoice WHERE invoice_number like") & ")"
                End If
                ' Users without the view_hours_all right see only slips whose user_id is the
                ' session's gs_user_id. This is appended after all rewrites.
                If Not gf_GetOneSecurity(SecModules.TimeExpense, "view_hours_all") Then
                    strQueryText += " And time_expense.user_id='" & HttpContext.Current.Session("gs_user_id") & "'"
                End If
            End If

            ' The final text is handed back through the ByRef parameter before the query runs, so
            ' the caller receives it even if execution then fails.
            pFinalQueryString = strQueryText
            If gb_RequestFromReportCenter = False Then
                Dim dtSearched As DataTable = gf_GetDataTable(strQueryText)
                ' The SearchedDataTable and currentTable setters also copy rows and name into the
                ' session result set. FillSearchedResultSet then receives the same table again.
                SearchedDataTable = dtSearched
                currentTable = tablename
                SearchedResultSet.FillSearchedResultSet(searchform, tablename, dtSearched)
                Return dtSearched
            Else
                ' The report-center branch runs the same query but also stores [session ID, rows,
                ' table name] in Session("CurrentReportCenterSession") for the report pages to
                ' pick up.
                CurrentSession_Search = HttpContext.Current.Session.SessionID
                Dim dtSearched As DataTable = gf_GetDataTable(strQueryText)
                SearchedDataTable = dtSearched
                currentTable = tablename
                Dim ar As New ArrayList()
                ar.Add(CurrentSession_Search)
                ar.Add(dtSearched)
                ar.Add(tablename)
                HttpContext.Current.Session("CurrentReportCenterSession") = ar
                SearchedResultSet.FillSearchedResultSet(searchform, tablename, dtSearched)
                Return dtSearched
            End If

        Catch ex As Exception
            ' Errors go to gp_ExceptionHandler and the caller gets Nothing instead of a table.
            gp_ExceptionHandler(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the value of the hidden field that a text box names in its HiddenField attribute,
    ''' matched against searchControls by upper-cased ID. A text box without that attribute returns
    ''' String.Empty. Any control that is not a TextBox reaches the end without a Return, so the
    ''' result is Nothing; callers treat both as "use the visible text".
    ''' </summary>
    Public Shared Function GetHiddenFieldValue(ByVal control As Control, ByVal searchControls As List(Of Object), ByRef PageControlsWithHiddenFields As Dictionary(Of String, String)) As String
        ' The test is on the exact runtime type name, so a control derived from TextBox does not
        ' match.
        If control.GetType().Name = "TextBox" Then
            Dim hd As String = CType(control, TextBox).Attributes("HiddenField")
            If String.IsNullOrEmpty(hd) Then
                Return String.Empty
            End If
            If (Not PageControlsWithHiddenFields Is Nothing) Then
                ' The visible text is stored under the text box ID before the hidden field lookup,
                ' so it is kept even when no hidden field is found.
                PageControlsWithHiddenFields.Add(control.ID, CType(control, TextBox).Text)
            End If
            hd = hd.ToUpper()
            Dim hiddencontrol As Object = (From list In searchControls Where list.ID.ToUpper() = hd Select list).FirstOrDefault
            If Not hiddencontrol Is Nothing Then
                ' The control matched by ID must be a HiddenField, or this cast throws.
                Return CType(hiddencontrol, HiddenField).Value
            End If
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Simpler search: it selects every column of tablename, ANDs one condition per filled control,
    ''' and skips group-by and the time/expense rewrites. Joins and relations start empty here, so
    ''' only this search's controls add joins. Unlike the other overload, it does not call
    ''' FillSearchedResultSet; the session result set is updated only through the property setters.
    ''' </summary>
    Public Function SearchResultSet(ByRef searchform As Page, ByVal tablename As String, Optional ByRef pFinalQueryString As String = "", Optional ByVal pSearchType As String = "") As DataTable
        Try
            ' The where keyword is always present. It is removed below when no control adds a
            ' condition.
            Dim strbQuery As New Text.StringBuilder("select " & tablename & ".* from " & tablename & " [RELATION]  where ")
            Dim controls As New List(Of Object)
            JoinString = String.Empty
            ListOfRelation = New List(Of String)

            Dim pnl As Panel = searchform.FindControl("pnlmain")
            controls.Clear()
            controls = lf_GetControls(pnl)

            ' Hidden fields are not skipped in this overload, so each filled one adds its own
            ' clause through lf_GetControlValue as well.
            For Each ct In controls

                Dim strval As String = lf_GetControlValue(ct, tablename, controls)
                If Not String.IsNullOrEmpty(strval) Then
                    strbQuery.Append(" " & strval & " And ")
                End If

            Next
            Dim strQueryText As String = strbQuery.ToString()
            ' The "where " check runs before [RELATION] is replaced. Example with no filled
            ' controls on "note": "select note.* from note [RELATION]  where " loses its where,
            ' and with an empty JoinString the text becomes "select note.* from note" plus spaces.
            strQueryText = If(strQueryText.EndsWith("where "), strQueryText.Replace("where ", " "), strQueryText)
            strQueryText = If(strQueryText.EndsWith("And "), strQueryText.Substring(0, strQueryText.Length - 4), strQueryText)
            strQueryText = strQueryText.Replace("[RELATION]", JoinString)
            pFinalQueryString = strQueryText
            ' An EXTEND search that would produce the same text as Session("PreviousSearchQuery")
            ' returns Nothing without running the query, so callers must handle Nothing as
            ' "nothing new".
            If HttpContext.Current.Session("PreviousSearchQuery") = pFinalQueryString And pSearchType = "EXTEND" Then
                Return Nothing
            End If
            If gb_RequestFromReportCenter = False Then
                Dim dtSearched As DataTable = gf_GetDataTable(strQueryText)
                SearchedDataTable = dtSearched
                currentTable = tablename
                Return dtSearched
            Else
                CurrentSession_Search = HttpContext.Current.Session.SessionID
                Dim dtSearched As DataTable = gf_GetDataTable(strQueryText)
                SearchedDataTable = dtSearched
                currentTable = tablename
                Dim ar As New ArrayList()
                ar.Add(CurrentSession_Search)
                ar.Add(dtSearched)
                ar.Add(tablename)
                HttpContext.Current.Session("CurrentReportCenterSession") = ar
                Return dtSearched
            End If

        Catch ex As Exception
            ' Any failure is swallowed and reported to the caller only as Nothing.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Turns one search control into a SQL condition, or into an empty string when the control is
    ''' blank or of an unhandled type. Each branch drops the first three characters of the control
    ''' ID as a type prefix; for example "txtproject_name_ft" gives "project_name_ft". Joins and
    ''' recorded values are side effects, done here or in lf_GetWhareClausValue.
    ''' </summary>
    Public Function lf_GetControlValue(ByRef scontrol As Control, ByVal tablename As String, ByVal searchControls As List(Of Object)) As String
        Dim fieldid As String = String.Empty
        Select Case scontrol.GetType.Name
            Case "TextBox"


                Dim txtbox As TextBox = scontrol
                fieldid = txtbox.ID
                ' These IDs are searched as description_ft, that is, on the description column of
                ' the table named in the control's tablename attribute. The original ID is still
                ' passed as controlid, so the value is recorded under the control's real ID.
                If txtbox.ID = "txtstatus_id_ft" Or txtbox.ID = "txtsubmittal_type_ft" Or txtbox.ID = "txtsubmittal_type_id_ft" Then
                    fieldid = "txtdescription_ft"
                End If
                ' A value held in the text box's hidden field takes precedence over the text shown
                ' in the box.
                Dim fieldValue As String = GetHiddenFieldValue(txtbox, searchControls, PageControlsWithHiddenFields)
                If String.IsNullOrEmpty(fieldValue) Then
                    fieldValue = txtbox.Text
                End If
                Return lf_GetWhareClausValue(fieldid.Substring(3), fieldValue, tablename, txtbox.Attributes("tablename"), txtbox.Attributes("MatchType"), txtbox.ID)
            Case "HiddenField"
                Dim fld As HiddenField = scontrol
                ' Hidden fields carry no tablename or MatchType, so unless their ID ends in ft or
                ' fm they match tablename.column with a contains LIKE.
                Return lf_GetWhareClausValue(fld.ID.Substring(3), fld.Value, tablename, String.Empty, String.Empty, fld.ID)
            ' An unchecked box adds nothing. A checked box whose ID ends in _ft goes through the
            ' foreign-table path with value 1. Any other checked box becomes "table.column = 1 "
            ' directly; that path records nothing in PageControlsWithValues, so it is not restored
            ' or captioned later.
            Case "CheckBox"
                Dim chbox As CheckBox = scontrol
                If chbox.Checked = True Then
                    fieldid = chbox.ID.Substring(3)
                    If fieldid.EndsWith("_ft") Then
                        Return lf_GetWhareClausValue(fieldid, 1, tablename, chbox.Attributes("tablename"), chbox.Attributes("MatchType"), chbox.ID)
                    Else
                        fieldid = tablename & "." & fieldid & " = 1 "
                        Return fieldid
                    End If
                Else
                    Return ""
                End If
            ' With no item selected, SelectedValue is empty and no clause is produced.
            Case "RadioButtonList"
                Dim rdolist As RadioButtonList = scontrol
                Return lf_GetWhareClausValue(rdolist.ID.Substring(3), rdolist.SelectedValue, tablename, rdolist.Attributes("tablename"), rdolist.Attributes("MatchType"), rdolist.ID)

            ' This is the runtime type name of the DateTimeRangeSelector user control.
            Case "datetimerangeselector_ascx"
                Dim dtpicker As DateTimeRangeSelector = scontrol
                Dim strval As String = String.Empty
                fieldid = dtpicker.ID.Substring(3)
                Dim b_hasrelation As Boolean = False
                Dim ismatch As Boolean = False
                ' "ft" IDs lose their last three characters and are qualified with the control's
                ' tablename attribute, for example "drscreate_date_ft" on attribute "contact"
                ' giving "contact.create_date". Other IDs are qualified with the searched table.
                If fieldid.EndsWith("ft") Then
                    fieldid = fieldid.Substring(0, fieldid.Length - 3)

                    If Not String.IsNullOrEmpty(dtpicker.Attributes("tablename")) Then
                        fieldid = dtpicker.Attributes("tablename") & "." & fieldid
                    End If
                    b_hasrelation = True

                Else
                    fieldid = tablename & "." & fieldid
                End If
                If dtpicker.FromDate.HasValue Then
                    If dtpicker.ToDate.HasValue Then
                        Dim lastfld As String = fieldid

                        ' The session entry "Both^range text^from^to" is what
                        ' gf_InitilizeControlsValues splits on ^ to restore the selector. The
                        ' ddlrange drop-down must have a selected item here.
                        HttpContext.Current.Session(dtpicker.ID) = "Both^" & CType(dtpicker.FindControl("ddlrange"), DropDownList).SelectedItem.Text & "^" & dtpicker.FromDate.Value.ToShortDateString & "^" & dtpicker.ToDate.Value.ToShortDateString

                        ' strval is the display form "FromDate:x;ToDate:y" that
                        ' gf_GetSearchControlCaption later splits at the semicolon.
                        strval &= "FromDate:" & dtpicker.FromDate.Value.ToShortDateString
                        strval &= ";ToDate:" & dtpicker.ToDate.Value.ToShortDateString
                        ' Both bounds on the same column give "col >= 'from' And col <= 'to' ".
                        ' Each date is reduced to its Date part and formatted by gf_GetMeDate.
                        fieldid &= " >= '" & gf_GetMeDate(dtpicker.FromDate.Value.Date) & "' And "
                        lastfld &= " <= '" & gf_GetMeDate(dtpicker.ToDate.Value.Date) & "' "
                        fieldid &= lastfld
                        ismatch = True
                    Else
                        HttpContext.Current.Session(dtpicker.ID) = "From^" & CType(dtpicker.FindControl("ddlrange"), DropDownList).SelectedItem.Text & "^" & dtpicker.FromDate.Value.ToShortDateString

                        strval &= "FromDate:" & dtpicker.FromDate.Value.ToShortDateString
                        fieldid &= " >= '" & gf_GetMeDate(dtpicker.FromDate.Value.Date) & "'  "
                        ismatch = True

                    End If
                Else
                    If dtpicker.ToDate.HasValue Then
                        HttpContext.Current.Session(dtpicker.ID) = "To^" & CType(dtpicker.FindControl("ddlrange"), DropDownList).SelectedItem.Text & "^" & dtpicker.ToDate.Value.ToShortDateString
                        strval &= "ToDate:" & dtpicker.ToDate.Value.ToShortDateString
                        fieldid &= " <= '" & gf_GetMeDate(dtpicker.ToDate.Value.Date) & "' "
                        ismatch = True
                    Else
                        ' With neither date set, the selector adds no clause, no join and no
                        ' recorded value.
                        b_hasrelation = False
                        Return String.Empty
                    End If
                End If

                ' A foreign-table date is joined on tablename_id on both sides, for example "
                ' INNER JOIN project_task ON project.project_id = project_task.project_id", and
                ' only the first time that table is seen.
                If b_hasrelation Then
                    If ismatch Then
                        '' GENERATE RELATION
                        Dim firstTable As String = tablename & "_id"
                        Dim SecoundTable As String = tablename & "_id"

                        If Not ListOfRelation.Contains(dtpicker.Attributes("tablename")) Then
                            ListOfRelation.Add(dtpicker.Attributes("tablename"))
                            lf_GenerateRelation(tablename & "," & firstTable, dtpicker.Attributes("tablename") & "," & SecoundTable)
                        End If
                    End If
                End If

                If ismatch = True AndAlso Not PageControlsWithValues.Keys.Contains(dtpicker.ID) Then
                    PageControlsWithValues.Add(dtpicker.ID, strval)
                End If
                Return fieldid
        End Select
        ' Control types with no Case arm (panels, drop-downs and others) return the still-empty
        ' fieldid, so they add no clause.
        Return fieldid

    End Function

    ''' <summary>
    ''' Builds one SQL condition from a field name (ID without its prefix) and a value. Names ending
    ''' in "ft" match a column of the foreign table joined on tablename_id. Names ending in "fm" go
    ''' through hand-written join chains. Any other name is a column of the searched table. Specific
    ''' columns then get their own SQL, and everything else becomes a lowercased equality or
    ''' contains match.
    ''' </summary>
    Public Function lf_GetWhareClausValue(ByVal fildid As String, ByVal fldvalue As String, ByVal tablename As String, ByVal forigntable As String, ByVal matchtype As String, ByVal controlid As String) As Object
        ' An empty value yields no clause and is not recorded, so blank controls never show up in
        ' captions or restored forms.
        If String.IsNullOrEmpty(fldvalue) Then
            Return String.Empty
        End If

        ' The raw value, before quotes are doubled, is recorded under the control ID; a later
        ' value for the same ID is ignored.
        If Not PageControlsWithValues.Keys.Contains(controlid) Then
            PageControlsWithValues.Add(controlid, fldvalue)
        End If
        Dim firstfld As String
        Dim secoundfld As String
        If fildid.EndsWith("ft") Then
            fildid = fildid.Substring(0, fildid.Length - 3)
            If Not String.IsNullOrEmpty(forigntable) Then
                fildid = forigntable & "." & fildid
            End If
            ' Both join columns default to tablename_id. For the task-member tables the foreign
            ' side is task_id instead; for example, on "project" this gives "project.project_id =
            ' project_task_user.task_id".
            firstfld = tablename & "_id"
            secoundfld = tablename & "_id"

            If forigntable = "project_task_user" Or _
                forigntable = "project_task_contact" Then
                secoundfld = "task_id"
            End If
            If Not ListOfRelation.Contains(forigntable) Then
                ListOfRelation.Add(forigntable)
                lf_GenerateRelation(tablename & "," & firstfld, forigntable & "," & secoundfld)
            End If
        ElseIf fildid.EndsWith("fm") Then
            firstfld = fildid
            fildid = fildid.Substring(0, fildid.Length - 3)
            If Not String.IsNullOrEmpty(forigntable) Then
                fildid = forigntable & "." & fildid
            End If
            Dim b_iscontinue As Boolean = False
            ' Joins are generated only for the first fm field that names this foreign table; later
            ' fields on the same table rely on the joins already in JoinString.
            If Not ListOfRelation.Contains(forigntable.ToLower) Then
                ListOfRelation.Add(forigntable)
                Select Case firstfld
                    ' Function codes chain project to project_function_codes on project_id, and
                    ' then (at the final generic join) function_code_id to
                    ' value_lists_values.vl_values_id, matching on code or description.
                    Case "projectfunctioncode_fm", "projectfunctiondesc_fm"
                        If firstfld = "projectfunctioncode_fm" Then
                            fildid = " value_lists_values.code"
                        ElseIf firstfld = "projectfunctiondesc_fm" Then
                            fildid = " value_lists_values.description"
                        End If
                        lf_GenerateRelation("project,project_id", "project_function_codes,project_id")
                        tablename = "project_function_codes"
                        firstfld = "function_code_id"
                        forigntable = "value_lists_values"
                        secoundfld = "vl_values_id"
                    Case "projectprofilecode_fm", "projectprofiledesc_fm"
                        If firstfld.Contains("projectprofilecode_fm") Then
                            fildid = " value_lists_values.code"
                        End If
                        If firstfld.Contains("projectprofiledesc_fm") Then
                            fildid = " value_lists_values.description"
                        End If
                        lf_GenerateRelation("project,project_id", "project_profile_code,project_id")
                        tablename = "project_profile_code"
                        firstfld = "profile_code_id"
                        forigntable = "value_lists_values"
                        secoundfld = "vl_values_id"
                    ' Contact checkbox values chain contact, contact_checkbox and
                    ' value_lists_values, and the predicate also requires is_selected=1.
                    Case "contactdescription_fm"

                        lf_GenerateRelation("contact,contact_id", "contact_checkbox,contact_id")
                        tablename = "contact_checkbox"
                        firstfld = "vl_values_id"
                        forigntable = "value_lists_values"
                        secoundfld = "vl_values_id"
                        fildid = "contact_checkbox.is_selected=1 and value_lists_values.description"

                    Case "description_fm"
                        firstfld = "status_id"
                        secoundfld = "vl_values_id"

                    ' The searched table is joined to project on project_id, and then
                    ' Project.project_type_id to the control's foreign table on vl_values_id,
                    ' while the predicate names value_lists_values.description. The two line up
                    ' only when the tablename attribute is value_lists_values.
                    Case "tedescription_fm"

                        firstfld = "project_id"
                        secoundfld = "vl_values_id"
                        fildid = "value_lists_values.description"
                        lf_GenerateRelation(tablename & "," & firstfld, "project,project_id")
                        tablename = "Project"
                        firstfld = "project_type_id"
                        secoundfld = "vl_values_id"

                    Case "txttxprinciple_id_fm"

                        firstfld = "project_id"
                        secoundfld = "vl_values_id"
                        fildid = "value_lists_values.description"
                        lf_GenerateRelation(tablename & "," & firstfld, "project,project_id")
                        tablename = "Project"
                        firstfld = "project_type_id"
                        secoundfld = "vl_values_id"

                    ' Only on the contact table: contact is joined to project_contact on
                    ' contact_id and then to the foreign table on project_id, with project type
                    ' reaching value_lists_values. b_iscontinue suppresses the generic join below.
                    Case "Project_number_fm", "Project_name_fm", "project_type_id_fm"
                        If tablename = "contact" Then
                            b_iscontinue = True
                            lf_GenerateRelation(tablename & ",contact_id", "project_contact,contact_id")
                            lf_GenerateRelation("project_contact,project_id", forigntable & ",project_id")
                            If firstfld = "project_type_id_fm" Then
                                fildid = "value_lists_values.description"
                                ListOfRelation.Add("value_lists_values")
                                lf_GenerateRelation("project,project_id", "value_lists_values,vl_values_id")
                            Else
                                fildid = "project." & firstfld.Substring(0, firstfld.Length - 3)
                            End If
                            ListOfRelation.Add("project_contact")
                            Exit Select
                        End If
                    Case "name_fm"
                        firstfld = "event_type_id"
                        secoundfld = "event_type_id"
                    ' Both user-name cases join user_table through the contact's creator or
                    ' modifier column. The predicate stays on the foreign table's clc_user_name.
                    Case "clc_user_name_fm"
                        lf_GenerateRelation("contact,created_by_id", "user_table,user_id")
                        b_iscontinue = True

                    Case "contact_clc_user_name_fm"
                        lf_GenerateRelation("contact,modified_by_id", "user_table,user_id")
                        b_iscontinue = True
                        fildid = forigntable & ".clc_user_name"

                    Case Else
                        firstfld = forigntable & "_id"
                        secoundfld = forigntable & "_id"

                End Select

                ' The generic join uses the table and column pair left by the case above, which
                ' may have been reassigned from the original search table.
                If Not b_iscontinue Then
                    lf_GenerateRelation(tablename & "," & firstfld, forigntable & "," & secoundfld)
                End If
            End If

        Else
            ' Plain fields become table.column; for example "txtinvoice_number" on "Invoice" gives
            ' "Invoice.invoice_number".
            fildid = tablename & "." & fildid
        End If
        ' Single quotes are doubled for the subquery cases below; for example O'Neil becomes
        ' O''Neil.
        Dim sqlvalue As String = fldvalue.Replace("'", "''")
        Select Case fildid
            ' Document dates are compared as text in SQL Server style 101 (mm/dd/yyyy) through the
            ' contains match at the end, so a partial date such as a month and day also matches.
            Case "Document.create_date"
                fildid = "convert(varchar(10),Document.create_date,101)"
            Case "Document.modify_date"
                fildid = "convert(varchar(10),Document.modify_date,101)"
            Case "user_table.txprinciple_id"
                fildid = "user_table.clc_user_name"
            ' "0" matches 0 or null, "1" matches only 1, and "01" matches any. The following flag_
            ' cases also restrict to slip_type_id=2 and use "-1" for any.
            Case "time_expense.flag_approved"
                If fldvalue = "0" Then
                    fildid = "(" & fildid & "=0 or flag_approved is null)"
                ElseIf fldvalue = "1" Then
                    fildid = "(" & fildid & "=1 )"
                ElseIf fldvalue = "01" Then
                    fildid = "(" & fildid & "=0 or flag_approved=1 or flag_approved is null)"
                End If

                Return fildid
            Case "time_expense.flag_reimbursable"
                If fldvalue = "0" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_reimbursable is null)"
                ElseIf fldvalue = "1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=1 )"
                ElseIf fldvalue = "-1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_reimbursable=1 or flag_reimbursable is null)"
                End If

                Return fildid
            Case "time_expense.flag_employee_paid_out"

                If fldvalue = "0" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_employee_paid_out is null)"
                ElseIf fldvalue = "1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=1 )"
                ElseIf fldvalue = "-1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_employee_paid_out=1 or flag_employee_paid_out is null)"
                End If

                Return fildid
            Case "time_expense.flag_markup"

                If fldvalue = "0" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_markup is null)"
                ElseIf fldvalue = "1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=1 )"
                ElseIf fldvalue = "-1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_markup=1 or flag_markup is null)"
                End If

                Return fildid

            Case "time_expense.flag_employee_reimbursable"
                If fldvalue = "0" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_employee_reimbursable is null)"
                ElseIf fldvalue = "1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=1 )"
                ElseIf fldvalue = "-1" Then
                    fildid = "slip_type_id=2 and (" & fildid & "=0 or flag_employee_reimbursable=1 or flag_employee_reimbursable is null)"
                End If

                Return fildid


            ' For contact this exits the Select; either way the project number then reaches the
            ' generic match at the end.
            Case "project.Project_number"
                If tablename = "contact" Then
                    Exit Select
                End If
            ' The user-name cases look up user IDs from user_table.clc_user_name with the
            ' lowercased, quote-doubled value, most of them with a contains match.
            Case "time_expense.approved_by_id"
                Return fildid & "=(SELECT [user_id] from user_table where clc_user_name like '%" & sqlvalue.ToLower & "%') "
            Case "time_expense.project_id"
                Return fildid & " IN (select [project_id] from project where project.project_leader_id=(select user_id from user_table where [clc_user_name] = '" & sqlvalue.ToLower & "'))"

            Case "Project.project_leader_id"
                Return fildid & " in (Select user_id from user_table where clc_user_name like '%" & sqlvalue.ToLower & "%')"
            Case "Project.originator_id"
                Return fildid & " in (Select user_id from user_table where clc_user_name like '%" & sqlvalue.ToLower & "%')"

            Case "Project.contact_id"
                Return fildid & "=(select top(1) contact_id from contact where contact_name like '%" & sqlvalue.ToLower & "%')"
            Case "project_member.project_team_id"
                ' The field name is not used here; the condition is always on
                ' project_member.user_id.
                Return " project_member.user_id=(Select user_id from user_table where clc_user_name like '%" & sqlvalue.ToLower & "%')"
            Case "project_contact.contact_id"
                Return fildid & "=(Select contact_id from contact where contact_name like '%" & sqlvalue.ToLower & "%')"
            Case "Project.principle_id"
                Return fildid & " in (Select user_id from user_table where clc_user_name like '%" & sqlvalue.ToLower & "%')"
            ' Terms are matched against descriptions in the value list whose vl_id is 6, exactly
            ' for the two project_bill cases and with contains for contact.terms.
            Case "project_bill.payment_terms"
                Return fildid & " IN (Select [vl_values_id] FROM [value_lists_values] WHERE vl_id=6 AND description='" & sqlvalue.ToLower & "')"
            Case "project_bill.interest_terms"
                Return fildid & " IN (Select [vl_values_id] FROM [value_lists_values] WHERE vl_id=6 AND description='" & sqlvalue.ToLower & "')"
            Case "contact.terms"
                Return fildid & " IN (Select [vl_values_id] FROM [value_lists_values] where description like '%" & sqlvalue.ToLower & "%' AND vl_id=6)"
            ' "charge" gives 1, "no charge" gives 0, and any other text gives -1.
            Case "time_expense.charge_status_id"
                If fldvalue.ToLower = "charge" Then
                    Return fildid & "=1"
                ElseIf fldvalue.ToLower = "no charge" Then
                    Return fildid & "=0"
                Else
                    Return fildid & "=-1"
                End If
            ' Only "employee" (1) and "fixed rate" (2) are mapped; other text falls through to the
            ' generic match.
            Case "time_expense.rate_type_id"
                If fldvalue.ToLower = "employee" Then
                    Return fildid & "=1"
                ElseIf fldvalue.ToLower = "fixed rate" Then
                    Return fildid & "=2"
                End If
            Case "email.email_sent_on"

                ' The entered text is converted by AOCulture.gf_ConvertToSystemDate and compared
                ' with email_sent_on truncated to its date.
                Return " Convert(datetime ,CONVERT(varchar(50), email_sent_on,107))='" & AOCulture.gf_ConvertToSystemDate(fldvalue) & "'"


            Case "note.modified_by_id"
                ' These three cases put sqlvalue in as typed, without lowercasing.
                Return fildid & "=(select user_id  from user_table where clc_user_name like '%" & sqlvalue & "%')"
            Case "rfi.created_by_id"
                Return fildid & "=(select user_id  from user_table where clc_user_name like '%" & sqlvalue & "%')"
            Case "rfi.modified_by_id"
                Return fildid & "=(select user_id  from user_table where clc_user_name like '%" & sqlvalue & "%')"
            Case "Invoice.clc_days_past_due"
                ' Val reads the leading number from the text, so "30 days" gives DATEDIFF(...) >=
                ' 30 and non-numeric text gives 0.
                Return " DATEDIFF(DAY, remit_date, GETDATE())>= " & Val(fldvalue)

        End Select

        If Not String.IsNullOrEmpty(fldvalue) Then
            If fldvalue.Contains("'") Then
                fldvalue = fldvalue.Replace("'", "''")
            End If

        End If


        ' MatchType "exect" (in any case) gives an equality test. Anything else, including no
        ' attribute, gives a contains match. Example: "ABC" becomes "Project.project_name like
        ' N'%abc%'".
        If Not matchtype Is Nothing AndAlso matchtype.ToUpper = "exect".ToUpper Then
            Return fildid & " = N'" & fldvalue.ToLower & "'"
        Else
            Return fildid & " like N'%" & fldvalue.ToLower & "%'"
        End If
    End Function
    ''' <summary>
    ''' Collects search controls into the instance list searchcontrols, but only from Panels nested
    ''' under pnl, so controls placed directly in pnl are not gathered. Nested Panels themselves are
    ''' included, and lf_GetControlValue returns an empty clause for them. When pnl has no child
    ''' Panel, the function returns Nothing.
    ''' </summary>
    Public Function lf_GetControls(ByVal pnl As Panel) As List(Of Object)

        Dim ctls As List(Of Object) = (From ct In pnl.Controls.Cast(Of Object)() Where TypeOf (ct) Is Panel Select ct).ToList
        If ctls.Count = 0 Then
            ctls.Add(pnl)
            Return Nothing
        Else
            Dim subctrls As New List(Of Object)
            Dim subctl As Object
            For Each subctl In ctls
                ' The recursive call runs first, so controls of deeper panels are added before the
                ' controls of the panel that contains them. Its return value is then overwritten
                ' on the next line.
                subctrls = lf_GetControls(subctl)
                ' Labels and literal text are left out, and controls already collected are not
                ' added again.
                subctrls = (From ct In CType(subctl, Panel).Controls.Cast(Of Object)() Where Not TypeOf (ct) Is LiteralControl And Not TypeOf (ct) Is Label And Not (searchcontrols.Contains(ct)) Select ct).ToList
                If Not subctrls Is Nothing AndAlso subctrls.Count > 0 Then
                    searchcontrols.AddRange(subctrls)
                End If
            Next

        End If

        ' Returns the instance list itself, so repeated calls on one instance return the same
        ' growing list.
        Return searchcontrols
    End Function

    ''' <summary>
    ''' Binds a DataGrid from the session result set. It reuses the stored rows when the requested
    ''' table (compared ignoring case) matches and loadtable is False; otherwise it runs sqlquery.
    ''' It then keeps the page index only when it is within range.
    ''' </summary>
    Public Shared Sub gf_BindGrid(ByRef searchform As Page, ByRef grid As DataGrid, ByVal requestedTable As String, ByVal loadtable As Boolean, ByVal sqlquery As String, Optional ByVal pPageSize As Integer = 15)
        Try
            Dim cTable As SearchedResultSet
            cTable = SearchedResultSet.GetSearchedResultSet(searchform)
            Dim b_sametable As Boolean = False

            ' A different table name clears the stored rows, which forces the query to run below.
            If cTable.TableName.ToUpper = requestedTable.ToUpper() Then
                b_sametable = True
            End If
            If Not b_sametable Then
                cTable.TableName = requestedTable
                cTable.DataTable = Nothing

            End If
            If cTable.DataTable Is Nothing OrElse loadtable Then
                cTable.DataTable = gf_GetDataTable(sqlquery)
            End If
            grid.DataSource = cTable.DataTable
            If (cTable.DataTable.Rows.Count < pPageSize) Then
                grid.CurrentPageIndex = 0
            ElseIf grid.CurrentPageIndex <= CInt(cTable.DataTable.Rows.Count / pPageSize) Then
                grid.CurrentPageIndex = grid.CurrentPageIndex
            Else
                grid.CurrentPageIndex = 0
            End If
            grid.DataBind()
        Catch ex As Exception
            ' The handler rebinds only for the invalid page index message, using the last page;
            ' any other error is silently dropped.
            If ex.Message.StartsWith("Invalid CurrentPageIndex value") Then
                If grid.PageCount > 0 Then
                    grid.CurrentPageIndex = grid.PageCount - 1
                End If
                grid.DataBind()
            End If

        End Try

    End Sub
    ''' <summary>
    ''' GridView version of the bind. It differs from the DataGrid version in three ways: loadtable
    ''' always reruns the query; otherwise stored rows are used only while the shared
    ''' SearchedDataTable is set; and a row count equal to pPageSize also resets to page 0. Errors
    ''' are swallowed.
    ''' </summary>
    Public Shared Sub gf_BindGrid(ByRef searchform As Page, ByRef grid As GridView, ByVal requestedTable As String, ByVal loadtable As Boolean, ByVal sqlquery As String, Optional ByVal pPageSize As Integer = 15)
        Try
            Dim result As New DataTable
            Dim cTable As SearchedResultSet
            cTable = SearchedResultSet.GetSearchedResultSet(searchform)
            Dim b_sametable As Boolean = False

            If cTable.TableName.ToLower = requestedTable.ToLower() Then
                b_sametable = True
            End If
            If Not b_sametable Then
                cTable.TableName = requestedTable
                cTable.DataTable = Nothing

            End If
            If loadtable Then
                result = gf_GetDataTable(sqlquery)
                cTable.DataTable = result
            Else
                ' If SearchedDataTable is Nothing, result stays the empty table created above, so
                ' the grid binds with no rows. After a table switch, cTable.DataTable is Nothing,
                ' so result becomes Nothing.
                If Not SearchedDataTable Is Nothing Then
                    result = cTable.DataTable
                End If
            End If
            If Not result Is Nothing Then
                If (result.Rows.Count <= pPageSize) Then
                    grid.PageIndex = 0
                ElseIf grid.PageIndex <= CInt(result.Rows.Count / pPageSize) Then
                    grid.PageIndex = grid.PageIndex
                Else
                    grid.PageIndex = 0
                End If
            End If
            grid.DataSource = result
            grid.DataBind()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Each argument is "table,column", so both must contain a comma. Example:
    ''' ("project,project_id", "note,project_id") appends " INNER JOIN note ON project.project_id =
    ''' note.project_id".
    ''' </summary>
    Private Sub lf_GenerateRelation(ByVal paramtable1 As String, ByVal paramtable2 As String)
        Dim firsttables() As String = paramtable1.Split(",")
        Dim secoundtables() As String = paramtable2.Split(",")


        JoinString &= " INNER JOIN "
        JoinString &= secoundtables(0)
        JoinString &= " ON "
        JoinString &= firsttables(0) & "." & firsttables(1)
        JoinString &= " = "
        JoinString &= secoundtables(0) & "." & secoundtables(1)
    End Sub
    ''' <summary>
    ''' Prepares a search form on each request. It adds hidden fields for the requesting page, the
    ''' cancel target and the header page to pnlmain, then refills controls from the session when
    ''' the query string has Refined. It returns True only when saved values were restored, and
    ''' False when there is no pnlmain, no Refined flag or no saved values.
    ''' </summary>
    Public Shared Function gf_InitilizeControlsValues(ByRef searchForm As Page, ByVal sessionName As String) As Boolean
        Dim pnl As Panel = searchForm.FindControl("pnlmain")
        If pnl Is Nothing Then
            Return False
        End If

        ' A requestFrom in the query string wins and is saved in the session, so later requests
        ' without it still get the same RequestingFrom field.
        If Not searchForm.Request.QueryString("requestFrom") Is Nothing Then
            Dim rdo As New HiddenField
            rdo.ID = "RequestingFrom"
            rdo.Value = searchForm.Request.QueryString("requestFrom")
            pnl.Controls.Add(rdo)
            gb_RequestFromReportCenter = False
            searchForm.Session(sessionName & "RequestingFrom") = rdo.Value

        ElseIf Not searchForm.Session(sessionName & "RequestingFrom") Is Nothing Then
            Dim rdo As New HiddenField
            rdo.ID = "RequestingFrom"
            rdo.Value = searchForm.Session(sessionName & "RequestingFrom")
            pnl.Controls.Add(rdo)
            gb_RequestFromReportCenter = False
        End If

        If Not searchForm.Request.QueryString("cancel") Is Nothing Then
            Dim rdo As New HiddenField
            rdo.ID = "CancelTo"
            rdo.Value = searchForm.Request.QueryString("cancel")
            pnl.Controls.Add(rdo)
        End If

        If Not searchForm.Request.QueryString("headerPage") Is Nothing Then
            Dim hdnPage As New HiddenField
            hdnPage.ID = "HeaderPage"
            hdnPage.Value = searchForm.Request.QueryString("headerPage")
            pnl.Controls.Add(hdnPage)
        ElseIf Not searchForm.Request.QueryString("Page") Is Nothing Then
            Dim hdnPage As New HiddenField
            hdnPage.ID = "HeaderPage"
            hdnPage.Value = searchForm.Request.QueryString("page")
            pnl.Controls.Add(hdnPage)
        End If

        ' The hidden fields above are added even when this returns False.
        If searchForm.Request.QueryString("Refined") Is Nothing OrElse searchForm.Session(sessionName) Is Nothing Then
            Return False
        End If
        ' Session(sessionName) holds control ID to value, and Session(sessionName & "Hidden")
        ' holds text box ID to visible text. The second one may be Nothing.
        Dim searchPageControlsWithValues As Dictionary(Of String, String) = searchForm.Session(sessionName)
        Dim searchPageControlsWithHiddenFields As Dictionary(Of String, String) = searchForm.Session(sessionName & "Hidden")

        ' Date selectors are restored first from the ^-separated strings saved under each
        ' selector's ID by lf_GetControlValue.
        For Each s_key As String In searchPageControlsWithValues.Keys
            If TypeOf (pnl.FindControl(s_key)) Is DateTimeRangeSelector Then
                Dim ctrl As DateTimeRangeSelector = pnl.FindControl(s_key)


                If Not HttpContext.Current.Session(ctrl.ID) Is Nothing Then
                    Dim strvalue As String = HttpContext.Current.Session(ctrl.ID).ToString
                    Dim strarr As String() = strvalue.Split("^")
                    Dim ddlRange As DropDownList = CType(ctrl.FindControl("ddlrange"), DropDownList)
                    ' If the saved range text is no longer an item, FindByText gives Nothing and
                    ' IndexOf gives -1, which leaves nothing selected.
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByText(strarr(1)))
                    ' These are substring tests on the whole stored string, tried in the order
                    ' Both, From, To. strarr(2) is the from date for Both and From, but the to
                    ' date for To, matching how the string was written.
                    If HttpContext.Current.Session(ctrl.ID).ToString.Contains("Both") Then
                        CType(ctrl.FindControl("txtfromdate"), TextBox).Text = strarr(2)
                        CType(ctrl.FindControl("txttodate"), TextBox).Text = strarr(3)
                    ElseIf HttpContext.Current.Session(ctrl.ID).ToString.Contains("From") Then
                        CType(ctrl.FindControl("txtfromdate"), TextBox).Text = strarr(2)

                    ElseIf HttpContext.Current.Session(ctrl.ID).ToString.Contains("To") Then
                        CType(ctrl.FindControl("txttodate"), TextBox).Text = strarr(2)
                    End If
                End If
            End If


        Next

        For Each key As String In searchPageControlsWithValues.Keys
            If Not pnl.FindControl(key) Is Nothing Then
                Select Case pnl.FindControl(key).GetType.Name.ToString().ToUpper()
                    Case "TEXTBOX"
                        ' For hidden-backed text boxes, the visible text comes from the Hidden
                        ' dictionary and the saved value goes back into the named hidden field,
                        ' which must exist in the panel.
                        If Not searchPageControlsWithHiddenFields Is Nothing AndAlso searchPageControlsWithHiddenFields.ContainsKey(key) Then
                            CType(pnl.FindControl(key), TextBox).Text = searchPageControlsWithHiddenFields(key)
                            Dim hdName As String = CType(pnl.FindControl(key), TextBox).Attributes("HiddenField")
                            If Not String.IsNullOrEmpty(hdName) Then
                                hdName = hdName.ToUpper()
                                Dim hd As HiddenField = pnl.FindControl(hdName)
                                hd.Value = searchPageControlsWithValues(key)
                            End If
                        Else
                            CType(pnl.FindControl(key), TextBox).Text = searchPageControlsWithValues(key)
                        End If

                    Case "HIDDENFIELD"
                        CType(pnl.FindControl(key), HiddenField).Value = searchPageControlsWithValues(key)
                    Case "CHECKBOX"
                        ' Only ft checkboxes were recorded, with value "1", which CBool turns into
                        ' True.
                        CType(pnl.FindControl(key), CheckBox).Checked = CBool(searchPageControlsWithValues(key))
                    Case "RADIOBUTTONLIST"
                        CType(pnl.FindControl(key), RadioButtonList).SelectedValue = searchPageControlsWithValues(key)
                    Case "DATETIMERANGESELECTOR"
                        Dim ctrl As DateTimeRangeSelector = pnl.FindControl(key)
                        If ctrl.FromDate.HasValue Then

                        End If
                End Select
            End If
        Next

        Return True
    End Function


#Region "Page controls Captions"
    ''' <summary>
    ''' Any miss reruns the full initialization, which is harmless because lf_AddCaption skips keys
    ''' already present. An unknown name therefore triggers that rerun on every call and returns
    ''' String.Empty.
    ''' </summary>
    Public Shared Function gf_GetControlCaption(ByVal controlName As String) As String
        SyncLock PageControlsCaptions
            If Not PageControlsCaptions.Keys.Contains(controlName) Then
                lf_InitilizeControlCaptions()
            End If
            If PageControlsCaptions.Keys.Contains(controlName) Then
                Return PageControlsCaptions(controlName)
            End If
        End SyncLock
        Return String.Empty
    End Function
    ''' <summary>
    ''' Keys are a two-letter upper-case page prefix, an underscore and the control ID, the same
    ''' form gf_GetSearchControlCaption builds. A key listed twice keeps its first caption.
    ''' </summary>
    Private Shared Sub lf_InitilizeControlCaptions()
        '********************************************** Contact Captions 
        lf_AddCaption("CO_txtcontact_name", "Contact Name")
        lf_AddCaption("CO_txtcompany_name", "Company Name")
        lf_AddCaption("CO_txtjob_title", "Job Title")
        lf_AddCaption("CO_txtcontact_type", "Contact Type")
        lf_AddCaption("CO_drscreate_date_ft", "Created Date")
        lf_AddCaption("CO_drsmodify_date_ft", "Modified Date")
        '********************************************** Notes Captions 
        lf_AddCaption("NO_txtproject_number_ft", "Project No.")
        lf_AddCaption("NO_txtproject_name_ft", "Project Name")
        lf_AddCaption("NO_txtdescription_ft", "Type")
        lf_AddCaption("NO_drscreate_date", "Created Date")
        lf_AddCaption("NO_drsmodify_date", "Modified Date")
        '********************************************** time Expense Captions 
        lf_AddCaption("TI_txtclc_user_name_ft", "Employee")
        lf_AddCaption("TI_txtproject_number_fm", "Project No.")
        lf_AddCaption("TI_txtproject_name_fm", "Project Name")
        lf_AddCaption("TI_txtclc_display_phasename", "Phase")
        lf_AddCaption("TI_txtclc_display_jobcodename", "Job Code")
        lf_AddCaption("TI_txtclc_display_taskname", "Task")
        lf_AddCaption("TI_drsslip_date", "Slip Date")
        lf_AddCaption("TI_rdoslip_type_id", "Slip Type")
        lf_AddCaption("TI_rdoflag_cap_ft", "Service Type")
        '********************************************** Submittal 
        lf_AddCaption("SU_txtproject_number_ft", "Project No.")
        lf_AddCaption("SU_txtproject_name_ft", "Project Name")
        lf_AddCaption("SU_txtcontact_id_ft", "Contact Name")
        lf_AddCaption("SU_txtsubmittal_nr", "Submittal No.")
        lf_AddCaption("SU_txtsubmittal_type_id_ft", "Type")
        lf_AddCaption("SU_txtstatus_id_ft", "Status")
        '********************************************** Invoice Captions
        lf_AddCaption("IN_drsinvoice_date", "Invoice Date")
        lf_AddCaption("IN_txtinvoice_number", "Invoice No.")
        lf_AddCaption("IN_txtinvoice_method", "Invoice Method")
        lf_AddCaption("IN_txtproject_number_ft", "Project No.")
        lf_AddCaption("IN_txtproject_name_ft", "Project Name")
        lf_AddCaption("IN_txtcontact_name_fm", "Contact Name")
        '********************************************** Transaction Captions
        lf_AddCaption("TR_drstransaction_date", "Transaction Date")
        lf_AddCaption("TR_txtamount", "Amount")
        lf_AddCaption("TR_txtproject_number_ft", "Project No.")
        lf_AddCaption("TR_txtproject_name_ft", "Project Name")
        lf_AddCaption("TR_txtcontact_name_fm", "Contact Name")
        '********************************************** Documents captions
        lf_AddCaption("DO_txtproject_number_ft", "Project No.")
        lf_AddCaption("DO_txtproject_name_ft", "Project Name")
        lf_AddCaption("DO_txtcontact_name_ft", "Contact Name")
        lf_AddCaption("DO_txtclc_user_name_ft", "Last Viewed By")
        lf_AddCaption("DO_txttitle", "Title")
        lf_AddCaption("DO_txtfile_name", "File Name")
        '*************************************************** Events
        lf_AddCaption("EV_txtproject_number_fm", "Project No.")
        lf_AddCaption("EV_drsstart_datetime", "Event Date")
        lf_AddCaption("EV_txtproject_name_fm", "Project Name")
        lf_AddCaption("EV_txtname", "Event")
        lf_AddCaption("EV_txtname_fm", "Type")
        lf_AddCaption("EV_txtclc_eventstatus", "Event Status")
        '*************************************************** Projects
        lf_AddCaption("PR_txtproject_number", "Project No.")
        lf_AddCaption("PR_txtproject_name", "Project Name")
        lf_AddCaption("PR_txtdescription_fm", "Description")
        lf_AddCaption("PR_txtstatus", "Status")
        lf_AddCaption("PR_txtproject_number_ft", "Project No.")
        lf_AddCaption("PR_txtproject_Name_ft", "Project Name")
        lf_AddCaption("PR_txtproject_type_id_ft", "Type")
        lf_AddCaption("PR_txtphase_name_ft", "Phase")
        lf_AddCaption("PR_txtstatus", "Status")
        lf_AddCaption("PR_txttask", "Task")
        lf_AddCaption("PR_txtdescription_ft", "Description")
        '*************************************************** Request for information
        lf_AddCaption("RF_txtproject_number_ft", "Project No.")
        lf_AddCaption("RF_txtproject_name_ft", "Project Name")
        lf_AddCaption("RF_txtcontact_id_ft", "Contact Name")
        lf_AddCaption("RF_drsdate_received", "Received Date")
        lf_AddCaption("RF_drsclc_due_date", "Due Date")
        lf_AddCaption("RF_drsdate_returned", "Returned Date")
        '*************************************************** Drwing Captions
        lf_AddCaption("DR_txtproject_number_fm", "Project No.")
        lf_AddCaption("DR_txtproject_name_fm", "Project Name")
        lf_AddCaption("DR_txtdescription_fm", "Status")

    End Sub
    Private Shared Sub lf_AddCaption(ByVal keyName As String, ByVal value As String)
        If Not PageControlsCaptions.Keys.Contains(keyName) Then
            PageControlsCaptions.Add(keyName, value)
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Turns the recorded control values into a summary string. Each control with a known caption
    ''' adds "     -Caption|.value|~". Example: pageName "Project" with txtproject_name = "abc"
    ''' looks up "PR_txtproject_name" and adds "     -Project Name|.abc|~". Controls without a
    ''' caption are left out, and pageName must have at least two characters.
    ''' </summary>
    Public Shared Function gf_GetSearchControlCaption(ByVal pageName As String, ByVal PageControls As Dictionary(Of String, String)) As String
        Dim caption As String = String.Empty
        Dim val As String = String.Empty
        Dim strVal As String = String.Empty
        Dim fromDate As String = String.Empty
        Dim toDate As String = String.Empty
        For Each dicItem In PageControls
            val = Search.gf_GetControlCaption(pageName.ToUpper.Substring(0, 2) & "_" & dicItem.Key)
            If Not String.IsNullOrEmpty(val) Then
                ' Only two-date values are reformatted. A value with just FromDate: or ToDate: is
                ' copied unchanged.
                If dicItem.Value.StartsWith("FromDate:") AndAlso dicItem.Value.Contains(";ToDate:") Then
                    ' Removing both labels leaves "A;B" from "FromDate:A;ToDate:B", which is then
                    ' split at the semicolon and each part passed to AOCulture.gf_ApplyDateFormat.
                    strVal = dicItem.Value.Replace("FromDate:", "")
                    strVal = strVal.Replace("ToDate:", "")
                    fromDate = AOCulture.gf_ApplyDateFormat(strVal.Substring(0, strVal.IndexOf(";")))
                    toDate = AOCulture.gf_ApplyDateFormat(strVal.Substring(strVal.IndexOf(";") + 1))
                    caption &= ("     -" & val & "|." & "FromDate:" & fromDate & ";ToDate:" & toDate & "|~")
                Else
                    caption &= ("     -" & val & "|." & dicItem.Value & "|~")
                End If

            End If
            val = String.Empty
        Next
        ' TrimEnd removes trailing whitespace only, so the final "|~" separator remains.
        Return caption.TrimEnd()
    End Function

    ''' <summary>
    ''' Runs a scalar count query on the connection held in Session("cnGlobal"). An empty result
    ''' gives 0, and so does any error, including text that CSng cannot convert.
    ''' </summary>
    Public Shared Function gf_GetTotalRecords(ByVal strQURY As Object) As Single
        Try
            Dim ls_RecordCount As String = gf_ExecuteQueryScalar(strQURY, HttpContext.Current.Session("cnGlobal"))
            If ls_RecordCount = "" Then
                ls_RecordCount = "0"
            End If

            Return CSng(ls_RecordCount)
        Catch ex As Exception

            Return 0
        End Try

    End Function
End Class
