' Shared maintenance routines that repair the application's SQL Server data: they delete rows
' whose references no longer resolve, add missing project billing defaults and dashboard home
' rows, recompute invoice payment state and project accounting totals, flag incomplete time and
' expense slips, and reset invalid invoice templates. Orphan removal pairs a comma-separated list
' of table names with a pipe-separated list of "key:DELETE statement" entries; both are split
' lazily into cached lists and matched by key. Each routine stands alone, runs its statements
' without a transaction, and returns True when it finishes or False on the first exception,
' leaving earlier statements applied. Several read the current HTTP session for the client id or a
' shared connection, so they need a live request context.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Holds no instance state; every member is Shared, so the cached lists below are shared by all
''' callers in the application domain.
''' </summary>
Public Class DataRepaireUtility

    ''' <summary>
    ''' Cache for the split form of gs_Tables, filled on first use of Tables and never rebuilt, so
    ''' later edits to gs_Tables go unseen once it is set.
    ''' </summary>
    Private Shared _tables As List(Of String)
    ''' <summary>
    ''' Sets which tables gf_RemoveOrphanedRecords visits and in what order; each name must match a
    ''' key in gs_Query, compared without case, or that table is skipped. The embedded tab and any
    ''' spaces are removed by Trim where the names are used.
    ''' </summary>
    Public Shared gs_Tables As String = "address,communications,contact_checkbox,document,document_contact," & vbTab & _
        "document_project,drawing_contact,drawing_document,drawing_project,email_attachment,event_attendee,event_document,home,home_elements,invoice,invoice_lineitems,note_contact," & _
        "note_document,note_project,pref_document_template,pref_job_code,pref_phase,pref_phases_job_codes,pref_project_team_member,pref_task,pref_task_type," & _
        "pref_task_user,preferences_user,project_address,project_award,project_bill,project_contact,project_custom_field,project_function_codes,project_job_code," & _
        "project_member,project_misc,project_phase,project_phase_job_code,project_profile_code,project_publication,project_task,project_task_contact,project_task_type," & _
        "project_task_user,rfi_contact,rfi_project,security_group_privilege,security_group_report,submittal_contact,submittal_project,submittal_status_history," & _
        "transaction_items,transaction_table,user_chart_categories,user_contact,user_home_master_items,user_hr,user_security_privilege,user_security_report,user_stats"

    ''' <summary>
    ''' Cache for the split form of gs_Query, filled on first use of SQLQueries and kept afterward.
    ''' </summary>
    Private Shared _SQLQery As List(Of String)
    ''' <summary>
    ''' Each "|"-separated entry is "key:statement", and lf_GetQuery splits it at the colon, so a
    ''' statement must contain no colon. Foreign-key columns use "IS NULL OR NOT IN", so a null
    ''' reference counts as orphaned. Self-referencing parent_id columns use "IS NOT NULL AND NOT
    ''' IN", so root rows with a null parent are kept. When a statement lists several references
    ''' joined by AND, a row goes only if every one of them is broken. For example, a
    ''' document_contact row whose document is gone but whose contact still exists is kept.
    ''' </summary>
    Public Shared gs_Query As String = "address:DELETE FROM [address] WHERE  ( contact_id IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " communications:DELETE FROM [communications] WHERE  ( address_id IS NULL  OR address_id NOT IN( SELECT address_id FROM [address]) ) AND ( contact_id IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " contact_checkbox:DELETE FROM [contact_checkbox] WHERE  ( contact_id IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " document:DELETE FROM [document] WHERE  ( parent_id IS NOT NULL  AND parent_id NOT IN( SELECT document_id FROM [document]) AND parent_id NOT IN( SELECT email_id FROM [email]) AND parent_id NOT IN( SELECT pref_document_template_id FROM [pref_document_template]) )|" & _
        " document_contact:DELETE FROM [document_contact] WHERE  ( document_id IS NULL  OR document_id NOT IN( SELECT document_id FROM [document]) ) AND ( contact_id IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " document_project:DELETE FROM [document_project] WHERE  ( document_id IS NULL  OR document_id NOT IN( SELECT document_id FROM [document]) ) AND ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " drawing_contact:DELETE FROM [drawing_contact] WHERE  ( drawing_id IS NULL  OR drawing_id NOT IN( SELECT drawing_id FROM [drawing]) ) AND ( contact_id IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " drawing_document:DELETE FROM [drawing_document] WHERE  ( drawing_id IS NULL  OR drawing_id NOT IN( SELECT drawing_id FROM [drawing]) ) AND (document_id Is NULL  OR document_id NOT IN( SELECT document_id FROM [document]) )|" & _
        " drawing_project:DELETE FROM [drawing_project] WHERE  ( drawing_id IS NULL  OR drawing_id NOT IN( SELECT drawing_id FROM [drawing]) ) AND (project_id Is NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " email_attachment:DELETE FROM [email_attachment] WHERE  ( email_id IS NULL  OR email_id NOT IN( SELECT email_id FROM [email]) )|" & _
        " event_attendee:DELETE FROM [event_attendee] WHERE  ( event_id IS NULL  OR event_id NOT IN( SELECT event_id FROM [event]) )|" & _
        " event_document:DELETE FROM [event_document] WHERE  ( event_id IS NULL  OR event_id NOT IN( SELECT event_id FROM [event]) ) AND ( document_id IS NULL  OR document_id NOT IN( SELECT document_id FROM [document]) )|" & _
        " home:DELETE FROM [home] WHERE  ( user_id IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) ) AND ( home_master_id IS NULL  OR home_master_id NOT IN( SELECT home_master_id FROM [home_master]) )|" & _
        " home_elements:DELETE FROM [home_elements] WHERE  ( home_id IS NULL  OR home_id NOT IN( SELECT home_id FROM [home]) )|" & _
        " invoice:DELETE FROM [invoice] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " invoice_lineitems:DELETE FROM [invoice_lineitems] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) ) AND (invoice_id IS NULL  OR invoice_id NOT IN( SELECT invoice_id FROM [invoice]) )|" & _
        " note_contact:DELETE FROM [note_contact] WHERE  ( note_id IS NULL  OR note_id NOT IN( SELECT note_id FROM [note]) )|" & _
        " note_document:DELETE FROM [note_document] WHERE  ( note_id IS NULL  OR note_id NOT IN( SELECT note_id FROM [note]) ) AND (document_id IS NULL  OR document_id NOT IN( SELECT document_id FROM [document]) )|" & _
        " note_project:DELETE FROM [note_project] WHERE  ( note_id IS NULL  OR note_id NOT IN( SELECT note_id FROM [note]) ) AND (project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " pref_document_template:DELETE FROM [pref_document_template] WHERE  (parent_id IS NOT  NULL  AND parent_id NOT IN( SELECT pref_document_template_id FROM [pref_document_template]) )|" & _
        " pref_job_code:DELETE FROM [pref_job_codes] WHERE  ( parent_id IS NOT  NULL  AND parent_id NOT IN( SELECT pref_job_code_id FROM [pref_job_codes]) )|" & _
        " pref_phase:DELETE FROM [pref_phases] WHERE  ( parent_id IS NOT  NULL  AND parent_id NOT IN( SELECT pref_phase_id FROM [pref_phases]) )|" & _
        " pref_phases_job_codes:DELETE FROM [pref_phases_job_codes] WHERE  ( pref_phase_id IS NULL  OR pref_phase_id NOT IN( SELECT pref_phase_id FROM [pref_phases]) ) AND (pref_job_code_id IS NULL  OR pref_job_code_id NOT IN( SELECT pref_job_code_id FROM [pref_job_codes]) )|" & _
        " pref_project_team_member:DELETE FROM [pref_project_team_member] WHERE  ( pref_project_team_id  IS NULL  OR pref_project_team_id NOT IN( SELECT pref_project_team_id FROM [pref_project_team]) ) AND (user_id IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " pref_task:DELETE FROM [pref_task] WHERE  ( parent_id IS NOT  NULL  AND parent_id NOT IN( SELECT pref_task_id FROM [pref_task]) )|" & _
        " pref_task_type:DELETE FROM [pref_task_type] WHERE  ( pref_phase_id IS NULL  OR pref_phase_id NOT IN( SELECT pref_phase_id FROM [pref_phases]) )|" & _
        " pref_task_user:DELETE FROM [pref_task_user] WHERE  ( pref_task_id IS NULL  OR pref_task_id NOT IN( SELECT pref_task_id FROM [pref_task]) ) AND (user_id IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " preferences_user:DELETE FROM [preferences_user] WHERE  ( user_id IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " project_address:DELETE FROM [project_address] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_award:DELETE FROM [project_award] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_bill:DELETE FROM [project_bill] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_contact:DELETE FROM [project_contact] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_custom_field:DELETE FROM [project_custom_field] WHERE  ( pref_project_custom_field_id IS NULL  OR pref_project_custom_field_id NOT IN( SELECT pref_project_custom_field_id FROM [pref_project_custom_field]) )|" & _
        " project_function_codes:DELETE FROM [project_function_codes] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_job_code:DELETE FROM [project_job_code] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) ) AND (parent_id IS NULL  OR parent_id NOT IN( SELECT project_job_code_id FROM [project_job_code]) )|" & _
        " project_member:DELETE FROM [project_member] WHERE  ( user_id IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) ) AND ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_misc:DELETE FROM [project_misc] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_phase:DELETE FROM [project_phase] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) ) AND ( parent_id IS NULL  OR parent_id NOT IN( SELECT project_phase_id FROM [project_phase]) )|" & _
        " project_phase_job_code:DELETE FROM [project_phase_job_code] WHERE  ( project_phase_id IS NULL  OR project_phase_id NOT IN( SELECT project_phase_id FROM [project_phase]) ) AND ( project_job_code_id  IS NULL  OR project_job_code_id NOT IN( SELECT project_job_code_id FROM [project_job_code]) )|" & _
        " project_profile_code:DELETE FROM [project_profile_code] WHERE  ( project_id IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_publication:DELETE FROM [project_publication] WHERE  ( project_id  IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " project_task:DELETE FROM [project_task] WHERE  ( phase_id  IS NULL  OR phase_id NOT IN( SELECT project_phase_id FROM [project_phase]) ) AND (project_id  IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) ) AND ( parent_id IS NULL  OR parent_id NOT IN( SELECT project_task_id FROM [project_task]) )|" & _
        " project_task_contact:DELETE FROM [project_task_contact] WHERE  ( task_id  IS NULL  OR task_id NOT IN( SELECT project_task_id FROM [project_task]) ) AND ( contact_id  IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " project_task_type:DELETE FROM [project_task_type] WHERE  ( project_phase_id  IS NULL  OR project_phase_id NOT IN( SELECT project_phase_id FROM [project_phase]) )|" & _
        " project_task_user:DELETE FROM [project_task_user] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) ) AND (task_id  IS NULL  OR task_id NOT IN( SELECT project_task_id FROM [project_task]) )|" & _
        " rfi_contact:DELETE FROM [rfi_contact] WHERE  ( rfi_id  IS NULL  OR rfi_id NOT IN( SELECT rfi_id FROM [rfi]) ) AND (contact_id  IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " rfi_project:DELETE FROM [rfi_project] WHERE  ( rfi_id  IS NULL  OR rfi_id NOT IN( SELECT rfi_id FROM [rfi]) ) AND ( project_id  IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " security_group_privilege:DELETE FROM [security_group_privilege] WHERE  ( security_group_id  IS NULL  OR security_group_id NOT IN( SELECT security_group_id FROM [security_group]) ) AND ( security_privilege_id  IS NULL  OR security_privilege_id NOT IN( SELECT security_privilege_id FROM [security_privilege]) )|" & _
        " security_group_report:DELETE FROM [security_group_report] WHERE  ( report_id  IS NULL  OR report_id NOT IN( SELECT report_id FROM [report]) ) AND ( security_group_id  IS NULL  OR security_group_id NOT IN( SELECT security_group_id FROM [security_group]) )|" & _
        " submittal_contact:DELETE FROM [submittal_contact] WHERE  ( submittal_id  IS NULL  OR submittal_id NOT IN( SELECT submittal_id FROM [submittal]) ) AND (contact_id  IS NULL  OR contact_id NOT IN( SELECT contact_id FROM [contact]) )|" & _
        " submittal_project:DELETE FROM [submittal_project] WHERE  ( submittal_id  IS NULL  OR submittal_id NOT IN( SELECT submittal_id FROM [submittal]) ) AND ( project_id  IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " submittal_status_history:DELETE FROM [submittal_status_history] WHERE  (  submittal_id  IS NULL  OR submittal_id NOT IN( SELECT submittal_id FROM [submittal]) )|" & _
        " transaction_items:DELETE FROM [transaction_items] WHERE  ( trans_id  IS NULL  OR trans_id NOT IN( SELECT trans_id FROM [transaction_table]) )|" & _
        " transaction_table:DELETE FROM [transaction_table] WHERE  ( project_id  IS NULL  OR project_id NOT IN( SELECT project_id FROM [project]) )|" & _
        " user_chart_categories:DELETE FROM [user_chart_categories] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " user_contact:DELETE FROM [user_contact] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " user_home_master_items:DELETE FROM [user_home_master_items] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " user_hr:DELETE FROM [user_hr] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " user_security_privilege:DELETE FROM [user_security_privilege] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " user_security_report:DELETE FROM [user_security_report] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )|" & _
        " user_stats:DELETE FROM [user_stats] WHERE  ( user_id  IS NULL  OR user_id NOT IN( SELECT user_id FROM [user_table]) )"

    ''' <summary>
    ''' Splits gs_Tables on commas once and returns the same list on every later call. Entries keep
    ''' any surrounding whitespace, which is why callers trim them.
    ''' </summary>
    Public Shared ReadOnly Property Tables As List(Of String)
        Get
            If _tables Is Nothing Then
                ' The identity Select does nothing to the values; ToList fixes the split result as
                ' a mutable List.
                _tables = gs_Tables.Split(",").Select(Function(t) t).ToList
            End If
            Return _tables
        End Get
    End Property

    ''' <summary>
    ''' Splits gs_Query on "|" once and reuses the list afterward. Each entry after the first starts
    ''' with a space, which lf_GetQuery trims before comparing keys.
    ''' </summary>
    Public Shared ReadOnly Property SQLQueries As List(Of String)
        Get
            If _SQLQery Is Nothing Then
                _SQLQery = gs_Query.Split("|").Select(Function(t) t).ToList
            End If
            Return _SQLQery
        End Get
    End Property

    ''' <summary>
    ''' Runs each table's orphan DELETE in the order given by Tables, on one connection with no
    ''' transaction, so each statement takes effect on its own. Order matters because each statement
    ''' sees deletions made earlier in the run. For example, home comes before home_elements, so
    ''' elements orphaned by the home step go in the same pass. transaction_items comes before
    ''' transaction_table, so items orphaned by that later step are only removed on a following run.
    ''' The pDelDocs argument is not read.
    ''' </summary>
    Public Shared Function gf_RemoveOrphanedRecords(ByVal pDelDocs As Boolean) As Boolean
        Dim sLogMessage As String = ""
        Try
            Dim oClass As New SQLNative
            ' The connection string comes from SQLNative. The Using block closes the connection
            ' even when a DELETE throws.
            Using cn As New System.Data.SqlClient.SqlConnection(oClass.ConnectionString)
                If cn.State = ConnectionState.Closed Then cn.Open()
                Dim cmd As SqlCommand

                cmd = cn.CreateCommand
                cmd.Transaction = Nothing

                sLogMessage = DateTime.Now.ToString() & vbCr
                sLogMessage = sLogMessage & "RemoveOrphanedRecords started" & vbCr
                ' The table name is trimmed so that entries carrying the embedded tab or a leading
                ' space still match their query key.
                For Each table As String In Tables
                    cmd.CommandText = lf_GetQuery(table.Trim)
                    ' lf_GetQuery returns an empty string for a name with no entry in gs_Query, so
                    ' such tables are skipped instead of running an empty command.
                    If (String.IsNullOrEmpty(cmd.CommandText)) Then Continue For
                    ' ExecuteNonQuery runs inside the string concatenation, so the DELETE is
                    ' executed here, and its affected-row count is appended to the log text.
                    sLogMessage = sLogMessage & vbCr & "[" & table.Trim & "] (" & cmd.ExecuteNonQuery() & " row(s) affected)"
                Next
            End Using
            ' Reached only when every statement succeeded. An exception partway through leaves the
            ' earlier deletions in place, and the function returns False.
            gf_RemoveOrphanedRecords = True
            ''------To delete OrphanedRecords form all tables------''
        Catch ex As Exception
            sLogMessage = sLogMessage & vbCr & "Exception:" & ex.ToString & vbCr

            gf_RemoveOrphanedRecords = False
        End Try

    End Function
    ''' <summary>
    ''' Finds the gs_Query entry whose key, trimmed and upper-cased, equals the upper-cased table
    ''' name, and returns the text after the first colon. First throws when no entry matches; the
    ''' Catch turns that into an empty string, which the caller treats as "no query". The table
    ''' argument itself is not trimmed here, so callers must pass a trimmed name.
    ''' </summary>
    Public Shared Function lf_GetQuery(table As String) As String
        Try
            Dim strQuery As String = SQLQueries.First(Function(s) s.Split(":")(0).Trim().ToUpper() = table.ToUpper())
            If (Not String.IsNullOrEmpty(strQuery)) Then
                ' Index 1 is the text between the first and second colon, so a colon inside a
                ' statement would cut it short.
                Return strQuery.Split(":")(1)
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Finds projects with no project_bill row and creates invoice defaults for each one, passing
    ''' the client id from the current session. A project_id that Guid.Parse cannot read, or a
    ''' failure inside Add_Project_InvoiceDefaults, ends the loop and returns False, leaving the
    ''' projects already handled repaired.
    ''' </summary>
    Public Shared Function gf_CheckProjectBill() As Boolean
        Try
            Dim strQry As String = "SELECT project_id,project_type_id FROM project WHERE project_id NOT IN(SELECT project_id FROM project_bill)"
            Dim dt As DataTable = TypeHelper.gf_GetDataTable(strQry)
            For Each row As Object In dt.Rows
                ProjectAddNewProject.Add_Project_InvoiceDefaults(Guid.Parse(row("Project_id").ToString()), row("project_type_id").ToString(), HttpContext.Current.Session("gs_ol_client"))
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes sure every user has one home row for every home_master row, inserting the missing
    ''' pairs. For example, 3 users and 4 master rows give 12 existence checks. The insert marks a
    ''' row as a system entry (flag_system 1) when its form_name, upper-cased, is in DisplayList,
    ''' and 0 otherwise.
    ''' </summary>
    Public Shared Function gf_RepaireDashboardSetting() As Boolean
        Try
            Dim strQry As String = "SELECT User_id FROM User_table"
            Dim dt As DataTable = TypeHelper.gf_GetDataTable(strQry)
            strQry = "SELECT * FROM home_master"
            Dim dtMaster As DataTable = TypeHelper.gf_GetDataTable(strQry)
            Dim oClass As New SQLNative
            Dim cmd As SqlCommand
            Using cn As New System.Data.SqlClient.SqlConnection(oClass.ConnectionString)
                cn.Open()
                cmd = cn.CreateCommand
                cmd.Transaction = Nothing

                Dim Count As Integer = 0
                ' Forms whose home rows get flag_system 1; the comparison is against form_name
                ' upper-cased, so these entries must stay upper case.
                Dim DisplayList As New List(Of String)(New String() {"NEWS", "TIMEEXPENSE", "APPOINTMENTS", "TODO", "INVOICING", "PROFITABILITY"})
                For Each row As Object In dt.Rows
                    For Each home As Object In dtMaster.Rows
                        cmd.CommandText = "select isnull(count(*),0) from home where user_id=@user_id AND home_master_id=@home_master_id"
                        ' One command object is reused for every pair, so its parameters must be
                        ' cleared first or the names would be added twice and the command would
                        ' fail.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@user_id", row("User_id").ToString)
                        cmd.Parameters.AddWithValue("@home_master_id", home("home_master_id").ToString)
                        ' COUNT(*) is never null, so the isnull wrapper always yields the plain
                        ' count; the result converts implicitly to Integer.
                        Count = cmd.ExecuteScalar
                        If (Count = 0) Then
                            ' @user_id and @home_master_id, bound for the count query above, are
                            ' still on the command and are reused by this INSERT; only the two new
                            ' parameters are added. The flag is written into the SQL as a literal
                            ' 1 or 0 rather than as a parameter.
                            cmd.CommandText = "INSERT INTO home(home_id,home_name,home_master_id,user_id,flag_system,ol_client_id)VALUES(newid(),@home_name,@home_master_id,@user_id ," _
                            & If(DisplayList.Contains(home("form_name").ToString.ToUpper), 1, 0) & ",@ol_client_id)"
                            cmd.Parameters.AddWithValue("@home_name", home("form_name").ToString)
                            cmd.Parameters.AddWithValue("@ol_client_id", HttpContext.Current.Session("gs_ol_client"))
                            ' Count is overwritten here with the insert's row count, but it is
                            ' reset by the next count query before being read again.
                            Count = cmd.ExecuteNonQuery
                        End If
                    Next
                Next
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Re-derives invoice payment fields from the sums of transaction_items, in an order that
    ''' matters. First, invoices whose rounded amount differs from their rounded item total lose
    ''' flag_fully_paid and get paid and remaining recalculated. For example, amount 100 with items
    ''' totalling 60 gives paid 60 and remaining 40. Invoices with no items are reset to unpaid.
    ''' Zero-amount invoices are then flagged as fully paid, and flagged invoices get
    ''' clc_outstanding 0.
    ''' </summary>
    Public Shared Function gf_ResetInvoiceFullyPaid() As Boolean
        Dim sLogMessage As String = ""
        Try
            Dim oClass As New SQLNative
            Using cn As New System.Data.SqlClient.SqlConnection(oClass.ConnectionString)
                cn.Open()
                Dim cmd As SqlCommand

                cmd = cn.CreateCommand
                cmd.Transaction = Nothing

                ' The comparison is at two decimals, so an amount of 99.999 and an item total of
                ' 100.004 both round to 100.00 and that invoice is left alone. A null item total
                ' makes the comparison unknown, so that invoice is skipped too.
                cmd.CommandText = "UPDATE invoice SET flag_fully_paid = NULL FROM invoice INNER JOIN (SELECT invoice_id, SUM(amount) AS amount FROM transaction_items GROUP BY invoice_id) t " &
                    "ON invoice.invoice_id = t.invoice_id WHERE ROUND(invoice_amount,2) <> ROUND(t.amount,2); "
                cmd.ExecuteNonQuery()
                ' This applies to the same set of invoices as the previous statement, and it must
                ' not run first: once invoice_paid changes, the match condition still depends only
                ' on invoice_amount and the item sums, so the set stays the same either way.
                cmd.CommandText = "UPDATE invoice SET invoice_paid = t.amount, invoice_remaining = invoice_amount - t.amount " &
                    " FROM invoice INNER JOIN (SELECT invoice_id, SUM(amount) AS amount FROM transaction_items GROUP BY invoice_id) t ON invoice.invoice_id = t.invoice_id WHERE ROUND(invoice_amount,2) <> ROUND(t.amount,2);"
                cmd.ExecuteNonQuery()
                ' The LEFT JOIN with t.invoice_id IS NULL picks invoices that have no transaction
                ' items at all; those are not reached by the inner joins above.
                cmd.CommandText = "UPDATE invoice SET flag_fully_paid = NULL, invoice_paid = 0, invoice_remaining = invoice_amount WHERE invoice_id in (SELECT i.invoice_id FROM invoice i LEFT JOIN " &
                    " transaction_items t on i.invoice_id = t.invoice_id WHERE t.invoice_id IS NULL)"
                cmd.ExecuteNonQuery()
                ' This runs after the reset of item-less invoices, so a zero-amount invoice with
                ' no items still ends up flagged as fully paid.
                cmd.CommandText = "UPDATE invoice SET flag_fully_paid = 1 where invoice_amount = 0"
                cmd.ExecuteNonQuery()
                ' This depends on the flag set just above, so it must come after it.
                cmd.CommandText = "UPDATE invoice SET clc_outstanding = 0 where flag_fully_paid = 1"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "UPDATE invoice SET flag_fully_paid = NULL, invoice_paid = 0, invoice_remaining = invoice_amount WHERE invoice_id in (SELECT i.invoice_id FROM invoice i LEFT JOIN " &
                    " transaction_items t on i.invoice_id = t.invoice_id WHERE t.invoice_id IS NULL)"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE invoice SET flag_fully_paid = 1 where invoice_amount = 0"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE invoice SET clc_outstanding = 0 where flag_fully_paid = 1"
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds project accounting totals and then repairs invoice and transaction fields for
    ''' projects whose balance does not agree with their payments. Every statement runs through
    ''' mdlData on the connection held in the session as "cnGlobal", one at a time without a
    ''' transaction. The first exception returns False and keeps whatever already ran. The derived
    ''' profit and balance columns read the totals written just before them, so the statement order
    ''' must be kept.
    ''' </summary>
    Public Shared Function gf_ReCalculateAccSumms() As Boolean
        Dim dtProjects As New DataTable
        Dim rwProject As DataRow
        Try
            'Update project summary 
            'update project Set clc_project_retainer_balance = Retainer When flag_retainer = 1(transaction_table)
            Dim strSQL As String = "UPDATE project SET clc_project_retainer_balance = T.Retainer_Balance FROM " &
                "(SELECT TI.project_id, SUM(CASE WHEN flag_payment_to_retainer = 1 THEN TI.amount ELSE 0 END - CASE WHEN flag_payment_from_retainer =  1 THEN TI.amount ELSE 0 END) AS Retainer_Balance " &
                "FROM transaction_items TI INNER JOIN transaction_table TT ON TI.trans_id = TT.trans_id WHERE TT.flag_retainer = 1 GROUP BY TI.project_id)T " &
                "INNER JOIN project ON T.project_id = Project.project_id"
            ' The retainer balance is money paid into retainers minus money paid out of them,
            ' counted only for transactions with flag_retainer = 1. For example, 500 in and 200
            ' out gives 300. Projects with no such transactions keep their previous value.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'Update clc_t_cost
            strSQL = "UPDATE project SET clc_t_cost = " &
                "(SELECT SUM(CASE WHEN t.slip_type_id = 1 THEN t.cost_rate * t.hours ELSE 0 END + " &
                "CASE WHEN t.slip_type_id = 2 AND t.flag_reimbursable = 1 THEN t.cost_rate * t.hours ELSE 0 END) " &
                "FROM time_expense t WHERE t.project_id = project.project_id GROUP BY project_id)"
            ' The correlated subquery returns NULL for a project with no time_expense rows, so
            ' clc_t_cost becomes NULL for that project, and that NULL carries into the profit
            ' columns derived below.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'Update Invoice
            strSQL = "UPDATE project SET clc_t_invoiced =inv.RAmount,clc_t_net=inv.NAmount " &
                "FROM (select i.project_id,SUM(I.invoice_amount)as RAmount, SUM(I.invoice_amount) as NAmount FROM invoice I where I.ol_client_id = 1 AND I.flag_finalized = 1  " &
                "GROUP BY project_id)  Inv" & vbTab &
                "INNER JOIN project P ON inv.project_id = P.project_id"
            ' clc_t_invoiced and clc_t_net both get the same sum of finalized invoice amounts for
            ' ol_client_id 1. Projects with no such invoice are not in the join and keep their old
            ' values.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'Update Payments
            strSQL = "UPDATE project SET clc_t_paid = TT.payment FROM " &
                "(SELECT T.project_id, SUM(ROUND(CASE WHEN T.trans_type = 'Payment' THEN T.amount " &
                "WHEN T.trans_type = 'Overpayment' THEN T.amount WHEN T.trans_type = 'Credit' THEN T.amount " &
                "WHEN T.trans_type = 'Refund' THEN T.amount * -1 WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1  AND " &
                "(t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount ELSE NULL End,2)) " &
                "AS Payment FROM [transaction_items] T LEFT JOIN [transaction_table] t1 ON t.trans_id = t1.trans_id WHERE T.ol_client_id = 1 GROUP BY T.project_id) TT " &
                "INNER JOIN project ON project.project_id = TT.project_id"
            ' Payment, Overpayment and Credit items add, Refund items subtract, and Retainer items
            ' count only when their transaction is a payment from a retainer and the item is not a
            ' retainer refund. Other types become NULL, which SUM ignores. Each item is rounded
            ' before summing. For example, a payment of 500 and a refund of 50 give 450.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'Update clc_t_profit_accrued
            strSQL = "UPDATE project SET clc_t_profit_accrued = clc_t_net - clc_t_cost - clc_t_credit"
            ' For example, net 1000, cost 600 and credit 100 give 300. clc_t_credit is used as
            ' stored and is not recomputed in this method.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'Update clc_t_profit_cash
            strSQL = "UPDATE project SET  clc_t_profit_cash = clc_t_paid - clc_t_cost"
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'Update clc_t_project_balance
            strSQL = "UPDATE project SET clc_t_project_balance = clc_t_invoiced - clc_t_paid"
            ' For example, invoiced 1000 and paid 400 give a balance of 600.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'End Update project summary 

            'Update invoice summary
            'Update invoice_paid = Payments + Credits - Refunds
            'with Payment Transactions (not Retainer refunds)
            strSQL = "UPDATE transaction_items SET amount = COALESCE(amount, 0), amount_refund  = COALESCE(amount_refund, 0), amount_refund_retainer = COALESCE(amount_refund_retainer, 0) "
            ' Replacing null amounts with 0 here means the per-project invoice arithmetic below
            ' does not produce NULL.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            strSQL = "UPDATE transaction_table SET amount = COALESCE(amount,0), clc_amount_remaining = COALESCE(clc_amount_remaining,0), clc_account_balance = COALESCE(clc_account_balance,0), clc_retainer_balance = COALESCE(clc_retainer_balance,0)"
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

            'select projects mismatch (Project_balance - Invoice_balance > 0)
            strSQL = "SELECT p.project_id,p.project_name, p.clc_t_project_balance, tp.Payment, " &
                "inv.RAmount FROM project p INNER JOIN " &
                "(SELECT T.project_id, SUM(CASE WHEN T.trans_type = 'Payment' THEN T.amount WHEN T.trans_type = 'Overpayment' THEN T.amount " &
                "WHEN T.trans_type = 'Credit' THEN T.amount WHEN T.trans_type = 'Refund' THEN T.amount * -1 " &
                "WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1  AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount ELSE NULL END) " &
                "AS Payment " &
                "FROM [transaction_items] T" & vbTab & "LEFT JOIN [transaction_table] t1 ON t.trans_id = t1.trans_id " &
                "WHERE  T.ol_client_id = 1" &
                " GROUP BY T.project_id) as TP ON p.project_id = TP.project_id " &
                "INNER Join (SELECT i.project_id,SUM(I.invoice_amount)as RAmount " &
                "FROM invoice I where I.ol_client_id = 1 AND I.flag_finalized = 1 group by project_id) Inv " &
                " ON inv.project_id = P.project_id" &
                " WHERE(p.clc_t_project_balance - (inv.RAmount - tp.Payment) > 0)"

            ' The query selects projects that have both transactions and finalized invoices, and
            ' whose stored balance is greater than the invoiced total minus the unrounded payment
            ' total. Because the balance was just set from the same invoiced sum and the per-item
            ' rounded payment total, a project qualifies when unrounded payments exceed rounded
            ' ones. For example, items of 10.004 and 10.004 round to 20.00 against an unrounded
            ' 20.008, a difference of 0.008, which is greater than 0.
            dtProjects = mdlData.gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            If Not dtProjects Is Nothing AndAlso dtProjects.Rows.Count > 0 Then
                ' The four invoice updates must run in this order: invoice_remaining reads
                ' invoice_paid, and both flag_fully_paid and clc_balance_due read
                ' invoice_remaining. For example, amount 250 with items of 100 and 150 gives paid
                ' 250, remaining 0, flag 1 and balance due 0.
                For Each rwProject In dtProjects.Rows

                    'Update invoice_paid
                    strSQL = "UPDATE invoice i " &
                        "SET i.invoice_paid = (SELECT ROUND(COALESCE(SUM(ti.amount),0),2) FROM transaction_items ti WHERE ti.invoice_id = i.invoice_id) " &
                        "WHERE i.project_id = '" & rwProject("project_id").ToString().Replace("'", "''") & "'"
                    ' Single quotes in the project id are doubled because the id is placed inside
                    ' a SQL string literal. COALESCE gives 0 for an invoice that has no items.
                    mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
                    'Update invoice_remaining
                    strSQL = "UPDATE invoice i " &
                        "SET i.invoice_remaining = ROUND(i.invoice_amount - i.invoice_paid,2) " &
                        "WHERE i.project_id = '" & rwProject("project_id").ToString().Replace("'", "''") & "'"
                    mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
                    'Update flag_fully_paid
                    strSQL = "UPDATE invoice i " &
                        "SET i.flag_fully_paid = CASE WHEN ROUND(i.invoice_remaining,2) = 0 THEN 1 WHEN i.flag_fully_paid = 1 THEN 1 ELSE 0 END " &
                        "WHERE i.project_id = '" & rwProject("project_id").ToString().Replace("'", "''") & "'"
                    ' Once an invoice is fully paid it stays flagged even if its remaining amount
                    ' is no longer 0. Any other invoice gets 0 rather than NULL.
                    mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
                    'Update clc_balance_due
                    strSQL = "UPDATE invoice i SET i.clc_balance_due = ROUND(i.invoice_remaining, 2) " &
                        "WHERE i.project_id = '" & rwProject("project_id").ToString().Replace("'", "''") & "'"
                    mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
                    'Set clc_amound_remaining = 0 in transaction_table 
                    ' to delete transaction after invoice deleted
                    strSQL = "UPDATE transaction_table " &
                        "SET clc_amount_remaining = 0, amount = COALESCE(SUM(ti.amount),0) " &
                        "from transaction_items ti INNER JOIN transaction_table t ON ti.trans_id = t.trans_id " &
                        "WHERE t.clc_amount_remaining <> 0 AND ti.project_id = '" & rwProject("project_id").ToString().Replace("'", "''") & "'"
                    mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
                Next
            End If
            'End Update invoice summary

            'Delete common transaction (for all invoices)
            'when no transaction_items for this transaction_table
            strSQL = "DELETE FROM transaction_table WHERE trans_id IN " &
                "(SELECT t.trans_id FROM [transaction_table] t WHERE (SELECT COUNT(*) FROM transaction_items ti WHERE ti.trans_id = t.trans_id) = 0)"
            ' This runs once for all projects after the loop and removes every transaction_table
            ' row that has no transaction_items, including rows emptied by the orphan cleanup.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Fills missing display names for job codes and phases from their base names, then marks time
    ''' slips (slip_type_id 1) and expense slips (slip_type_id 2) as incomplete by setting both
    ''' image paths. A slip counts as incomplete when a required id is null or equals its ISNULL
    ''' fallback, when slip_date is null, or when bill_rate or hours is null or zero. Expense slips
    ''' also need account_code_id. Slips that qualify are never switched back here, and dtComputers
    ''' is never used.
    ''' </summary>
    Public Shared Function gf_RepairTimeEntries() As Boolean
        Dim dtComputers As New DataTable
        Try
            Dim strSQL As String = "UPDATE project_job_code SET clc_display_jobcodename = job_code_name " &
                "WHERE clc_display_jobcodename IS NULL"
            ' Only null display names are filled; names already set, even to an empty string, are
            ' left unchanged.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            strSQL = "UPDATE project_phase SET clc_display_phasename = phase_name " &
                    "WHERE clc_display_phasename IS NULL"
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'PAYROLL EXPORT
            'UPDATE completion_image
            strSQL = "UPDATE time_expense SET completion_image = '../AO_Images/slip_incomplete.png', " &
                "clc_completion_image = '../AO_Images/slip_incomplete_sm.png' " &
                "WHERE slip_type_id = 1 AND " &
                "(ISNULL(user_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000' OR " &
                "ISNULL(project_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000'  OR " &
                "ISNULL(phase_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000' OR " &
                "ISNULL(job_code_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000' OR " &
                "slip_date IS NULL OR ISNULL(bill_rate,0) = 0 OR ISNULL(hours,0) = 0)"
            ' The image paths are relative to the page and written as literals, so moving the
            ' images folder means editing both statements.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            'EXPENSE EXPORT
            'UPDATE completion_image
            strSQL = "UPDATE time_expense SET completion_image = '../AO_Images/slip_incomplete.png', " &
                "clc_completion_image = '../AO_Images/slip_incomplete_sm.png' " &
                "WHERE slip_type_id = 2 AND " &
                "(ISNULL(user_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000' OR " &
                "ISNULL(project_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000'  OR " &
                "ISNULL(phase_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000' OR " &
                "ISNULL(job_code_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000' OR " &
                "slip_date IS NULL OR ISNULL(bill_rate,0) = 0 OR ISNULL(hours,0) = 0 OR ISNULL(account_code_id,'00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000')"
            ' This matches the time-slip criteria above, with account_code_id added as a further
            ' required field.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Points every invoice_options row whose invoice_report does not match any
    ''' pref_document_template id at the template whose file_name is 'Invoice Type B'. If no
    ''' template has that name, the subquery gives NULL. If more than one does, SQL Server raises an
    ''' error and the method returns False.
    ''' </summary>
    Public Shared Function gf_SetDefaultInvoiceTemplates() As Boolean

        Try
            Dim dtProjects As New DataTable
            ' A row whose invoice_report is NULL is not updated, because NULL NOT IN (...)
            ' evaluates to unknown rather than true.
            Dim strSQL As String = "UPDATE invoice_options SET invoice_report = (SELECT pref_document_template_id FROM pref_document_template WHERE file_name = 'Invoice Type B') " &
                "WHERE invoice_report NOT IN (SELECT pref_document_template_id FROM pref_document_template)"
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
