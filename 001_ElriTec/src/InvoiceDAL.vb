' Reads and writes rows of the invoice table on SQL Server for an ASP.NET application, along with
' related project, contact, transaction and time-slip tables. Most methods take an open connection
' and transaction from the caller, build one SqlCommand in the per-thread shared field, bind typed
' parameters, and then either fill a new DataTable or run a non-query. Opening, committing and
' disposing stay with the caller. Report queries start from a fixed WHERE clause, append an AND
' filter for each supplied argument, and append ORDER BY last, so that order must be kept. Inserts
' bind every column explicitly, updates build their SET list and parameters by reflection over one
' column list, and the delete and phase routines use the session connection through the mdlData
' helpers.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports System.Web

Public Class InvoiceDAL
    ''' <summary>
    ''' Holds the command being built by whichever method runs. ThreadStatic gives each thread its
    ''' own slot, so requests on different threads cannot overwrite each other's command between
    ''' assignment and execution. Every method reassigns it from CreateCommand before use, so no
    ''' text or parameters carry over from an earlier call.
    ''' </summary>
    <ThreadStatic()> Private Shared _cmd As SqlCommand

    ''' <summary>
    ''' The constructor is private so the class cannot be instantiated; every member is Shared and
    ''' is called through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the non-draft invoices of one project and client dated within a range. Nullable
    ''' money columns are turned into zeros so grid totals need no null checks. EXP adds the expense
    ''' amount and the markup, so expense 100 with a NULL markup gives 100. FLAG is flag_fully_paid
    ''' cast to bit, with NULL read as false. 'Lock Icon' is '1' for accounting-exported invoices
    ''' and NULL otherwise.
    ''' </summary>
    Public Shared Function gf_GetInvoicesByProjectID(projectId As Guid, olclientID As Integer, invoiceFromDate As Date, invoiceToDate As Date, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        ' CreateCommand ties the new command to the caller's connection; the transaction is
        ' attached separately below.
        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT I.invoice_id, CAST(COALESCE (flag_fully_paid, 0) AS bit) AS FLAG, I.invoice_date, I.invoice_number, I.invoice_method, " & _
            " COALESCE(I.cap_amount,0) AS CAP, COALESCE(I.no_cap_amount,0) AS NOCAP, COALESCE(I.expense_amount,0) + COALESCE(I.expense_markup_amount,0) AS EXP, COALESCE(I.clc_total_adjustment,0) AS ADJUST, COALESCE(I.interest,0) AS INTEREST, " & _
            "COALESCE(I.clc_total_tax,0) AS TAX, COALESCE(I.invoice_amount,0) AS TOTAL, " & _
            "CASE " & vbTab & "        WHEN I.flag_accounting_export = 1 THEN '1' END AS 'Lock Icon' " & _
            " FROM " & vbTab & vbTab & "invoice I" & _
            " WHERE " & _
            " I.project_id = @project_id AND " & _
            " I.ol_client_id = @ol_client_id AND " & _
            " (I.flag_draft IS NULL OR I.flag_draft = 0) " & _
            " AND" & vbTab & "I.invoice_date BETWEEN @fromdate AND @todate"

            .CommandType = CommandType.Text
            ' The caller's transaction must be set whenever the connection has one pending,
            ' because SqlClient refuses to run a command on such a connection without it.
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectId
            .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
            ' BETWEEN includes both ends. @fromdate is typed Date, so its time of day is dropped.
            ' @todate is DateTime and keeps its time, so the upper bound is compared to the exact
            ' moment passed in.
            .Parameters.Add(New SqlParameter("@fromdate", SqlDbType.Date)).Value = invoiceFromDate
            .Parameters.Add(New SqlParameter("@todate", SqlDbType.DateTime)).Value = invoiceToDate
        End With

        Dim dt As New DataTable("project invoices")
        Dim da As New SqlDataAdapter(_cmd)
        ' Fill uses the caller's already open connection and leaves it open. A query with no
        ' matches still yields a table with the selected columns and zero rows.
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Returns invoice detail table by invoice id
    ''' </summary>
    ''' <param name="_invoiceid">Invoice id</param>
    ''' <param name="_con">Connection object</param>
    ''' <param name="_trn">Transaction object</param>
    ''' <returns>Returns invoice detail table</returns>
    Public Shared Function gf_GetInvoiceDetail(_invoiceid As Guid, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        ' Two tables are joined, so SELECT * returns the columns of both plus TermDays, which is
        ' the value-list description matched through payment_terms. The LEFT JOIN keeps the
        ' invoice when no value-list row matches; TermDays is then NULL. An unknown id gives an
        ' empty table.
        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT *, description As TermDays " & _
                " FROM invoice I LEFT JOIN value_lists_values VLV ON I.payment_terms = VLV.vl_values_id " & _
                " WHERE " & _
                " I.invoice_id=@invoice_id "
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@invoice_id", SqlDbType.UniqueIdentifier)).Value = _invoiceid
        End With

        Dim dt As New DataTable("Invoices_Detail")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Checks for unpaid invoices for the given contact
    ''' </summary>
    ''' <param name="contact_id">Contact ID</param>
    ''' <param name="_con">Connection object</param>
    ''' <param name="_trn">Transaction object</param>
    ''' <returns>Returns the number of unpaid invoices of the contact, 0 if it has none.</returns>
    Public Shared Function gf_CheckForUnpaidInvoicesForContact(contact_id As Guid, _con As SqlConnection, _trn As SqlTransaction) As Int16
        ' Starts at zero, so a failed parse below leaves the result at 0.
        Dim invoice_count As Int16

        _cmd = _con.CreateCommand
        With _cmd
            ' Counts every invoice of the contact whose fully-paid flag is NULL or 0, across all
            ' projects. There is no draft filter, so drafts are counted too.
            .CommandText = "SELECT count( i.invoice_id ) " & vbTab & _
                "FROM  invoice i" & vbTab & _
                "WHERE " & _
                " i.contact_id = @contact_id AND " & _
                " (i.flag_fully_paid IS NULL OR i.flag_fully_paid = 0) "
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = contact_id

        End With

        ' ExecuteScalar returns the count as an Object. TryParse converts its text to Int16 and
        ' leaves 0 when it cannot, for example when the count is above 32767.
        Int16.TryParse(_cmd.ExecuteScalar, invoice_count)

        Return invoice_count
    End Function

    ''' <summary>
    ''' Returns the full invoice rows for a comma-separated id list. Entries may be wrapped in
    ''' single quotes and padded with spaces. Each id is sent as its own parameter instead of being
    ''' spliced into the SQL text.
    ''' </summary>
    Public Shared Function gf_GetInvoicesDetailbyIDs(ids As String, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        Dim idParams As New List(Of SqlParameter)
        If ids IsNot Nothing Then
            ' Each part is trimmed of spaces first and then of single quotes. Parts that do not
            ' parse as a Guid are dropped without error.
            For Each idPart As String In ids.Split(","c)
                Dim idValue As Guid
                If Guid.TryParse(idPart.Trim().Trim("'"c), idValue) Then
                    ' Names come from the running count, so kept ids are numbered @id0, @id1 and
                    ' so on without gaps. For three parts where only the middle one fails to
                    ' parse, the names are @id0 and @id1.
                    idParams.Add(New SqlParameter("@id" & idParams.Count, SqlDbType.UniqueIdentifier) With {.Value = idValue})
                End If
            Next
        End If
        ' When no id survives, including when ids is Nothing, the list becomes NULL. IN (NULL)
        ' matches no row, so the result is an empty table with the invoice columns rather than a
        ' syntax error from an empty IN list.
        Dim idList As String = If(idParams.Count > 0, String.Join(", ", idParams.Select(Function(p) p.ParameterName)), "NULL")

        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT * " & _
                " FROM " & vbTab & vbTab & "invoice I" & _
                " WHERE " & _
                " I.invoice_id in( " & idList & " )"

            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            ' AddRange attaches exactly the parameters whose names were joined into the IN list,
            ' so the SQL text and the parameter set stay in step.
            .Parameters.AddRange(idParams.ToArray())

        End With

        Dim dt As New DataTable("Invoices_Detail")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' This overload lists the invoices of one project and client that still have money owing,
    ''' joined to project for its number and name, ordered with the oldest creation date first.
    ''' </summary>
    Public Shared Function gf_GetInvoicesByProjectID(projectId As Guid, olclientID As Integer, _con As SqlConnection, _trn As SqlTransaction, _
                                                     Optional pIncludeDrafts As Boolean = False) As DataTable

        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT invoice_number, invoice_date, invoice_amount, p.project_number as clc_project_number,p.project_name as clc_project_name," & _
                            "invoice_method, invoice_paid, invoice_remaining,payment_received, invoice_id, invoice.project_id FROM invoice" & _
                            " inner join project p on p.project_id=invoice.project_id WHERE " & _
                            " invoice.project_id = @project_id AND " & _
                            " invoice.ol_client_id = @ol_client_id AND " & _
                            " ROUND(invoice_remaining,2)  > 0 AND (flag_fully_paid IS NULL OR flag_fully_paid = 0)"

            ' By default only finalized invoices are listed. With pIncludeDrafts true, the
            ' finalized test is left out, so drafts and other unfinalized rows also appear. Both
            ' branches finish the statement with ORDER BY, so any new condition must be appended
            ' before this block.
            If Not pIncludeDrafts Then
                .CommandText &= " AND flag_finalized = 1 order by invoice.create_date  "
            Else
                .CommandText &= "  order by invoice.create_date  "
            End If

            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectId
            .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
        End With

        Dim dt As New DataTable("project invoices")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Lists draft invoices dated within a range, newest first, with project number, project name
    ''' and contact name. FLAG is flag_selected_invoice with NULL read as 0. The LEFT JOINs keep
    ''' drafts that lack a project or contact; their names come back NULL.
    ''' </summary>
    Public Shared Function gf_GetDraftInvoices(_projectID As Guid?, _fromdate As Date, _todate As Date, clientid As Guid?, _principlaid As Guid?, _invmethod As String, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT P.project_id as PID, " & _
            " I.invoice_id, I.invoice_date, I.invoice_number, I.invoice_method, " & _
            "     P.project_number, P.project_name, C.contact_name, I.invoice_amount, " & vbTab & "COALESCE(I.flag_selected_invoice,0) AS FLAG, C.contact_id, " & _
            " I.alt_invoice_number    FROM  invoice I " & _
            " LEFT JOIN project P  " & _
            " ON I.project_id = P.project_id " & _
            " LEFT JOIN contact C  " & _
            " ON I.contact_id = C.contact_id    " & _
            " WHERE " & _
            " I.ol_client_id = 1 AND  " & _
            " I.flag_draft = 1 AND" & _
            vbTab & "I.invoice_date BETWEEN @frmDate AND @toDate"
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@frmDate", SqlDbType.DateTime)).Value = _fromdate
            .Parameters.Add(New SqlParameter("@toDate", SqlDbType.DateTime)).Value = _todate
            ' Each optional filter appends AND plus its own parameter only when its argument is
            ' supplied. A Guid? without a value, or an empty method string, leaves that column
            ' unfiltered.
            If clientid.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "I.contact_id = @contact_id"
                .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = clientid.Value
            End If
            If Not String.IsNullOrEmpty(_invmethod) Then
                .CommandText = .CommandText + " AND" & vbTab & "I.invoice_method = @invoice_method"
                .Parameters.Add(New SqlParameter("@invoice_method", SqlDbType.VarChar)).Value = _invmethod
            End If
            ' _principlaid is matched against the invoice's principle_id column.
            If _principlaid.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "I.principle_id = @principle_id"
                .Parameters.Add(New SqlParameter("@principle_id", SqlDbType.UniqueIdentifier)).Value = _principlaid.Value
            End If

            If _projectID.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "I.project_id = @project_id"
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = _projectID.Value
            End If

        End With
        ' ORDER BY is appended after every filter because WHERE conditions must come before it in
        ' SQL; new filters belong inside the With block above.
        _cmd.CommandText = _cmd.CommandText + " ORDER BY I.invoice_date DESC  "
        Dim dt As New DataTable("Drafts invoices")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Lists finalized invoices with a positive amount that are not fully paid, dated within a
    ''' range and newest first. It adds age in days plus paid and remaining amounts, for receivables
    ''' views. The LEFT JOINs keep invoices without a project or contact row.
    ''' </summary>
    Public Shared Function gf_GetBillingOutstandings(_projectID As Guid?, _fromdate As Date, _todate As Date, clientid As Guid?, _principlaid As Guid?, _invmethod As String, _aging As Int16, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT I.project_id as PID, " & _
            " I.invoice_id, I.invoice_date,I.contact_id, I.invoice_number, I.invoice_method, " & _
            " P.project_number, P.project_name, C.contact_name, " & _
            "DATEDIFF(DAY,i.invoice_date, GETDATE()) AS DAYSDUE, " & _
            " I.invoice_amount AS 'AMT', " & _
            " CASE WHEN I.invoice_paid > 0 THEN I.invoice_paid WHEN I.invoice_paid = -0 THEN 0 ELSE 0 END AS 'PAID', " & _
            " (I.invoice_amount - (case WHEN I.invoice_paid > 0 THEN I.invoice_paid WHEN I.invoice_paid = -0 THEN 0 ELSE 0 END)) AS 'REMAINING', " & _
            " I.flag_fully_paid," & _
            " I.clc_leader_name, I.created_by_id" & _
            " FROM  invoice I " & _
            " LEFT OUTER JOIN project P " & _
            " ON I.project_id = P.project_id " & _
            " LEFT OUTER JOIN contact C " & _
            " ON I.contact_id = C.contact_id " & _
            " WHERE " & _
            " I.ol_client_id = 1 AND " & _
            " I.flag_finalized = 1 AND" & _
            " (I.flag_fully_paid IS NULL OR I.flag_fully_paid = 0) " & _
            " AND I.invoice_amount > 0 AND I.invoice_date BETWEEN @frmDate AND @toDate"
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@frmDate", SqlDbType.DateTime)).Value = _fromdate
            .Parameters.Add(New SqlParameter("@toDate", SqlDbType.DateTime)).Value = _todate
            If clientid.HasValue Then
                ' This compares the joined contact's id, not I.contact_id. When the filter is set,
                ' invoices with no matching contact row drop out because the NULL never equals the
                ' parameter. The project filter below works the same way through P.
                .CommandText = .CommandText + " AND" & vbTab & "c.contact_id = @contact_id"
                .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = clientid.Value
            End If
            If Not String.IsNullOrEmpty(_invmethod) Then
                .CommandText = .CommandText + " AND" & vbTab & "I.invoice_method = @invoice_method"
                .Parameters.Add(New SqlParameter("@invoice_method", SqlDbType.VarChar)).Value = _invmethod
            End If
            If _principlaid.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "I.principle_id = @principle_id"
                .Parameters.Add(New SqlParameter("@principle_id", SqlDbType.UniqueIdentifier)).Value = _principlaid.Value
            End If

            If _projectID.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "P.project_id = @project_id"
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = _projectID.Value
            End If
            ' _aging picks a bucket by invoice age in days: 1 is up to 30, 2 is 31 to 60, 3 is 61
            ' to 90 and 4 is over 90. A value of 0, or any other value, adds no condition. An
            ' invoice 45 days old appears only for 0 or 2. Each branch starts with a space or tab
            ' so its AND does not run into the previous text.
            Select Case _aging
                Case 1
                    .CommandText = .CommandText + vbTab & "AND" & vbTab & "(DATEDIFF(DAY,i.invoice_date, GETDATE()) <= 30) "
                Case 2
                    .CommandText = .CommandText + vbTab & "AND" & vbTab & "(DATEDIFF(DAY,i.invoice_date, GETDATE()) > 30 AND DATEDIFF(DAY,i.invoice_date, GETDATE()) <= 60) "
                Case 3
                    .CommandText = .CommandText + " AND (DATEDIFF(DAY,i.invoice_date, GETDATE()) > 60 AND DATEDIFF(DAY,i.invoice_date, GETDATE()) <= 90) "
                Case 4
                    .CommandText = .CommandText + vbTab & "AND (DATEDIFF(DAY,i.invoice_date, GETDATE()) > 90) "
                Case 0

            End Select

        End With
        ' ORDER BY goes on only after the aging condition, because that condition is the last
        ' WHERE text.
        _cmd.CommandText = _cmd.CommandText + " ORDER BY I.invoice_date DESC  "
        Dim dt As New DataTable("Project Outstanding")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Builds one summary row per project whose project_type_display is 'Billable'. Each row
    ''' carries identity columns, the client name, time-slip counts, the earliest and latest slip
    ''' dates, the invoiced total, payments to date, the balance and the last invoice's date and
    ''' amount. The query takes no parameters. Rows are grouped by project_id, so every output
    ''' column is an aggregate or a constant.
    ''' </summary>
    Public Shared Function gf_GetBillingProjects(_status As String, _sliptype As Int16, _fromdate As Date?, _todate As Date?, clientid As Guid?, _principlaid As Guid?, _invmethod As String, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        _cmd = _con.CreateCommand
        With _cmd
            ' final1 finds each project's latest non-draft invoice date and the largest amount
            ' among the invoices on that date. final3 totals all non-draft invoice amounts. tt
            ' lists payment, credit and refund items tied to an invoice or flagged as refunds,
            ' with refunds negated, and final4 sums them into ptd. OPTbl sums payments and credits
            ' tied to no invoice. BAL is ROUND(TINV minus ptd plus OP, 2): TINV 1000, ptd 600 and
            ' OP 50 give BAL 350 and TPAID 650. Uniqueidentifier columns are converted to
            ' varchar(37) before MAX because SQL Server's MAX rejects uniqueidentifier.
            _cmd.CommandText = "select 0 As flag_show_retainer, MAX(ISNULL(flag_draft,0)) As flag_draft, MAX(p.status) As status, p.project_id as p_id, " & _
                         " max(convert(varchar(37),p.contact_id))as contact_id, max(convert(varchar(37),p.principle_id))as principle_id," & _
                         " max(convert(varchar(37),p.project_leader_id)) as project_leader_id, MAX(ISNULL(c.contact_name, ''))as Client_name," & _
                         "max(p.project_number)as project_number, " & _
                         "max(te_date.max_slip_date)as max_slip_date,max(te_date.min_slip_date)as min_slip_date," & _
                         "max(th.holdcount)as hold, MAX(tub.unbilledcount)as Unbilled,MAX(teu.unapprovedcount)as UnApproved, MAX(tinc.incompletecount) as incomplete," & _
                         "MAX(c.contact_name)as Contact_Name, max(p.project_name)as project_name, " & _
                         "ROUND(MAX(ISNULL(final4.inv_amt, 0)) - (MAX(ISNULL(final4.ptd,0))+ MAX(ISNULL(OP, 0))), 2) BAL, " & _
                         "MAX(ISNULL(OP, 0)) + MAX(ISNULL(final4.ptd,0)) as TPAID," & _
                         "MAX(final4.lstinv_amt)as LASTINVAMNT, " & _
                         "MAX(final4.inv_amt)as TINV,MAX(PB.invoice_method)as invoice_method," & _
                         "MAX(final4.inv_date)as LASTINVDATE, CONVERT(VARCHAR(40), p.project_id) As PROJID " & _
                         " from project p left join (select( max(final3.inv_amt)-SUM(tt.amount)) as bd, final3.project_id," & _
                         "SUM(tt.amount)as ptd,MAX(final3.inv_amt)as inv_amt, MAX(final3.inv_date)as inv_date," & _
                         "MAX(final3.inv_mthd)as inv_mtd,MAX(final3.lstinv_amt)as lstinv_amt " & _
                         "from (select SUM(i3.invoice_amount)as inv_amt,max(final1.LastInvoice_Amount)as lstinv_amt, " & _
                         "max(final1.invoice_method)as inv_mthd,max(final1.last_invoice_date)as inv_date, " & _
                         "i3.project_id as project_id from invoice i3 " & _
                         "inner join (Select MAX(I1.Invoice_Amount)  as LastInvoice_Amount, " & _
                         " I1.Project_ID,mAX(i2.Invoice_Date)AS last_invoice_date ,min(i1.invoice_method) as invoice_method, " & _
                         "isnull(MAX(I1.flag_draft),0) as flag_Draft From (Select * from invoice where isnull(flag_draft,0)<>1) I1  INNER JOIN " & _
                         "(Select MAX(I.Invoice_Date)  as Invoice_Date ,Project_ID, isnull(MAX(flag_draft),0) as flag_Draft from  (Select * from invoice where isnull(flag_draft,0)<>1) I " & _
                         "Group By Project_ID)I2 ON I1.Invoice_Date=I2.Invoice_Date AND I1.Project_ID=I2.Project_ID " & _
                         " group by i1.project_id)as final1 " & _
                         "on final1.project_id=i3.project_id where isnull(i3.flag_draft,0)<>1 " & _
                         " group by i3.project_id)final3 left join (select " & _
                         "TI.amount * CASE WHEN TI.flag_refund = 1 THEN -1 ELSE 1 END As amount, TI.project_id " & _
                         "from transaction_items TI INNER JOIN transaction_table TT ON TT.trans_id = TI.trans_id WHERE  (ISNULL(TI.flag_retainer_refund,0) = 0 ) " & _
                         "AND (TT.flag_payment = 1 OR TT.flag_payment_from_retainer=1 OR TT.flag_credit=1 OR TT.flag_refund = 1) " & _
                         "AND (TI.invoice_id IS NOT NULL OR TI.flag_refund = 1)) tt on final3.project_id=tt.project_id " & _
                         " group by final3.project_id  )final4 on final4.project_id=p.project_id " & _
                         "LEFT join contact c on c.contact_id=p.contact_id   left join (select COUNT(*)as unapprovedcount,p.project_id " & _
                         "from project p inner join time_expense t on p.project_id=t.project_id where (t.completion_image <> '../AO_Images/slip_approved.png' AND t.completion_image <> '../AO_Images/slip_billed.png') and p.flag_slip_approval=1 " & _
                         "group by p.project_id)teu on teu.project_id= p.project_id left join (select COUNT(*)as incompletecount,t.project_id " & _
                         "from time_expense t where t.completion_image like'%/slip_incomplete.png' group by t.project_id)tinc on tinc.project_id=p.project_id " & _
                         "left join (select COUNT(*)as unbilledcount,t.project_id from time_expense t where t.completion_image <>'../AO_Images/slip_billed.png' " & _
                         "group by t.project_id)tub on tub.project_id=p.project_id left join (select COUNT(*)as holdcount," & _
                         "t.project_id from time_expense t where t.charge_status_id = -1 " & _
                         "group by t.project_id)th on th.project_id=p.project_id " & _
                         "left join (select max(slip_date)as max_slip_date,min(slip_date)as min_slip_date,t.project_id from time_expense t " & _
                         " group by t.project_id)te_date on te_date.project_id=p.project_id " & _
                         "LEFT JOIN (select SUM(ISNULL(TI.amount,0)) As OP, TI.project_id from transaction_items TI WHERE " & _
                         "ISNULL(ti.flag_retainer_refund, 0) = 0  and (TI.flag_payment = 1 OR flag_credit =1 OR trans_type = 'Overpayment') AND TI.invoice_id is NULL GROUP BY ti.project_id) OPTbl ON optbl.project_id = P.project_id " & _
                         "LEFT JOIN (SELECT invoice_method, project_id FROM project_bill PB) PB ON PB.project_id = P.project_id " & _
                         "LEFT JOIN (SELECT ISNULL(flag_draft,0) AS flag_draft, project_id FROM invoice) I ON p.project_id = I.project_id " & _
                         "WHERE p.project_type_display = 'Billable' group by p.project_id order by MAX(c.contact_name) ASC "

            ' The final LEFT JOIN to invoice repeats each project once per invoice. Every output
            ' is a MAX, so the repeats change no value. That join supplies flag_draft, which is
            ' the largest flag_draft among the project's invoices, or 0 when it has none.
            ' flag_show_retainer is the constant 0.
            .CommandType = CommandType.Text
            .Transaction = _trn

        End With

        ' UnApproved counts slips whose image is neither the approved nor the billed image, and
        ' only for projects with flag_slip_approval = 1. incomplete counts images ending in
        ' slip_incomplete.png, Unbilled counts slips without the billed image, and hold counts
        ' charge_status_id = -1. A project with no such slips gets NULL, not 0. Rows are sorted by
        ' client name ascending, so projects without a contact, whose name is NULL, come first.
        Dim dt As New DataTable("billing projects")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the full invoice row for one id, or an empty table with the invoice columns when the
    ''' id does not exist.
    ''' </summary>
    Public Shared Function gf_GetInvoicesByID(_invoiceID As Guid, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT " & vbTab & _
            "* from invoice" & _
            " where invoice_id=@invoice_id"
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@invoice_id", SqlDbType.UniqueIdentifier)).Value = _invoiceID
        End With

        Dim dt As New DataTable("invoice Detail")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Sums the money columns of a project's non-draft invoices in a date range into a single row.
    ''' Balance subtracts each invoice's summed transaction_items amounts: an invoice of 500 with
    ''' items of 200 and 100 adds 200, and one with no items adds its full amount through COALESCE.
    ''' Tax here adds tax_amount1 and tax_amount2 rather than reading clc_total_tax. With no
    ''' matching invoices, the aggregate still returns one row, whose sums are NULL.
    ''' </summary>
    Public Shared Function gf_GetProjectInvoicesTotalDetail(projectId As Guid, olclientID As Integer, ByVal fromDate As Date, _
                                                            ByVal toDate As Date, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT  SUM(COALESCE(I.cap_amount,0)) as Cap, SUM(COALESCE(I.no_cap_amount,0)) as noCap, SUM(COALESCE(I.expense_amount,0)) " & _
 " + SUM(COALESCE(I.expense_markup_amount,0)) as expenseAmount, SUM(COALESCE(I.clc_total_adjustment,0)) as Adjustment, " & _
 " SUM(COALESCE(I.interest,0)) as Intrest, SUM(COALESCE(I.tax_amount1,0) + COALESCE(I.tax_amount2,0)) as Tax, " & _
 " SUM(COALESCE(I.invoice_amount,0)) as total, " & _
 " SUM(COALESCE(I.invoice_amount,0) - COALESCE(Payments,0)) As Balance" & _
 " FROM  invoice I" & _
 " LEFT JOIN" & _
 " (SELECT invoice_id, SUM(ISNULL(amount, 0)) AS Payments" & _
 " FROM transaction_items" & _
 " GROUP BY invoice_id) T ON I.invoice_id = T.invoice_id " & _
  " WHERE " & _
 " I.project_id = @project_id AND " & _
 " I.ol_client_id = @ol_client_id AND " & _
 " I.invoice_date >= @fromDate AND " & _
 " I.invoice_date <= @toDate AND " & _
 " (I.flag_draft IS NULL OR I.flag_draft = 0)"
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectId
            .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
            ' A Date left at Nothing is Date.MinValue (year 1), which SQL DateTime cannot hold
            ' because its range starts in 1753. It is swapped for a date 100 years back, and
            ' Date.MaxValue is swapped for one 100 years ahead, so either end can be left open.
            ' The parameters are ByVal, so the caller's variables are not changed.
            If fromDate = Nothing Then
                fromDate = Date.Now.AddYears(-100)
            End If
            If toDate = Date.MaxValue Then
                toDate = Date.Now.AddYears(100)
            End If
            .Parameters.Add(New SqlParameter("@fromDate", SqlDbType.DateTime)).Value = fromDate
            .Parameters.Add(New SqlParameter("@toDate", SqlDbType.DateTime)).Value = toDate
        End With

        Dim dt As New DataTable("project invoices_total")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Creates a new invoice in the database.
    ''' </summary>
    ''' <param name="newInvoice">Invoice object with new invoice values</param>
    ''' <param name="_con">Connection object</param>
    ''' <param name="_trn">Transaction object</param>
    ''' <returns>Returns the number of rows effected.</returns>
    Public Shared Function gf_CreateNewInvoice(newInvoice As Invoice, _con As SqlConnection, _trn As SqlTransaction) As Int32
        _cmd = _con.CreateCommand

        With _cmd
            ' The column list and the VALUES list are matched by position and must stay in the
            ' same order. Parameters are matched by name, so the order of the Add calls below does
            ' not matter, but every @name in VALUES needs exactly one Add. A new column therefore
            ' needs an entry in both lists and its own parameter.
            .CommandText = "INSERT INTO invoice(invoice_id, project_id, contact_id, ol_client_id, create_date, modify_date, account_balance," & _
                " flag_accounting_export, adjust_credit_payments, adjust_payments_received, adjust_refund_amount, adjust_total_charges, cap_amount," & _
                " credit_payment, expense_amount, expense_markup_amount, expense_tax_percent, flag_finalized, flag_fully_paid, interest," & _
                " invoice_amount, invoice_date, invoice_filename, invoice_number, invoice_system_message, no_cap_amount, " & _
                " retainer_payment_from, payment_received, payment_terms, retainer_payment_to, previous_balance, refund_amount, remit_date," & _
                " retainer_balance, retainer_refund, tax_amount1, tax_amount2, terms, user_id, adjust_previous_balance, invoice_paid, " & _
                " invoice_remaining, principle_id, project_number, time_amount, service_tax_percent, created_by_id, modified_by_id, clc_contact_name," & _
                " clc_leader_name, clc_principle_name, clc_project_number, clc_project_name, invoice_method, " & _
                " clc_project_name_full, clc_total_adjustment, clc_total_tax, flag_draft, clc_balance_due, cutoff_date, clc_last_invoice_date," & _
                " clc_last_invoice_amount, clc_due_date, clc_days_past_due, flag_selected_invoice, clc_total_adjustments, qb_id, billoptexpmarkuptype," & _
                " billoptexpmarkupvalue, qblinkid, clc_outstanding, invoice_title, alt_invoice_number) " & _
                " VALUES ( @invoice_id, @project_id, @contact_id, @ol_client_id, @create_date, @modify_date, @account_balance," & _
                " @flag_accounting_export, @adjust_credit_payments, @adjust_payments_received, @adjust_refund_amount, @adjust_total_charges, @cap_amount," & _
                " @credit_payment, @expense_amount, @expense_markup_amount, @expense_tax_percent, @flag_finalized, @flag_fully_paid, @interest," & _
                " @invoice_amount, @invoice_date, @invoice_filename, @invoice_number, @invoice_system_message, @no_cap_amount, " & _
                " @retainer_payment_from, @payment_received, @payment_terms, @retainer_payment_to, @previous_balance, @refund_amount, @remit_date," & _
                " @retainer_balance, @retainer_refund, @tax_amount1, @tax_amount2, @terms, @user_id, @adjust_previous_balance, @invoice_paid, " & _
                " @invoice_remaining, @principle_id, @project_number, @time_amount, @service_tax_percent, @created_by_id, @modified_by_id, @clc_contact_name," & _
                " @clc_leader_name, @clc_principle_name, @clc_project_number, @clc_project_name, @invoice_method, " & _
                " @clc_project_name_full, @clc_total_adjustment, @clc_total_tax, @flag_draft, @clc_balance_due, @cutoff_date, @clc_last_invoice_date," & _
                " @clc_last_invoice_amount, @clc_due_date, @clc_days_past_due, @flag_selected_invoice, @clc_total_adjustments, @qb_id, @billoptexpmarkuptype," & _
                " @billoptexpmarkupvalue, @qblinkid, @clc_outstanding, @invoice_title, @alt_invoice_number)"
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            ' invoice_id is bound as given, without the HasValue test applied to the other Guid
            ' columns.
            .Parameters.Add(New SqlParameter("@invoice_id", SqlDbType.UniqueIdentifier)).Value = newInvoice.invoice_id
            ' If with a nullable and DBNull.Value yields an Object: the nullable's value when
            ' present, otherwise DBNull. Sending NULL to the column requires DBNull rather than
            ' Nothing. Every non-string column below follows this pattern.
            .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.project_id.HasValue, newInvoice.project_id, DBNull.Value)
            .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.contact_id.HasValue, newInvoice.contact_id, DBNull.Value)
            .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = If(newInvoice.ol_client_id.HasValue, newInvoice.ol_client_id, DBNull.Value)
            .Parameters.Add(New SqlParameter("@create_date", SqlDbType.DateTime)).Value = If(newInvoice.create_date.HasValue, newInvoice.create_date, DBNull.Value)
            .Parameters.Add(New SqlParameter("@modify_date", SqlDbType.DateTime)).Value = If(newInvoice.modify_date.HasValue, newInvoice.modify_date, DBNull.Value)
            .Parameters.Add(New SqlParameter("@account_balance", SqlDbType.Decimal)).Value = If(newInvoice.account_balance.HasValue, newInvoice.account_balance, DBNull.Value)
            .Parameters.Add(New SqlParameter("@flag_accounting_export", SqlDbType.Int)).Value = If(newInvoice.flag_accounting_export.HasValue, newInvoice.flag_accounting_export, DBNull.Value)
            .Parameters.Add(New SqlParameter("@adjust_credit_payments", SqlDbType.Decimal)).Value = If(newInvoice.adjust_credit_payments.HasValue, newInvoice.adjust_credit_payments, DBNull.Value)
            .Parameters.Add(New SqlParameter("@adjust_payments_received", SqlDbType.Decimal)).Value = If(newInvoice.adjust_credit_payments.HasValue, newInvoice.adjust_credit_payments, DBNull.Value)
            .Parameters.Add(New SqlParameter("@adjust_refund_amount", SqlDbType.Decimal)).Value = If(newInvoice.adjust_refund_amount.HasValue, newInvoice.adjust_refund_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@adjust_total_charges", SqlDbType.Decimal)).Value = If(newInvoice.adjust_total_charges.HasValue, newInvoice.adjust_total_charges, DBNull.Value)
            .Parameters.Add(New SqlParameter("@cap_amount", SqlDbType.Decimal)).Value = If(newInvoice.cap_amount.HasValue, newInvoice.cap_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@credit_payment", SqlDbType.Decimal)).Value = If(newInvoice.credit_payment.HasValue, newInvoice.credit_payment, DBNull.Value)
            .Parameters.Add(New SqlParameter("@expense_amount", SqlDbType.Decimal)).Value = If(newInvoice.expense_amount.HasValue, newInvoice.expense_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@expense_markup_amount", SqlDbType.Decimal)).Value = If(newInvoice.expense_markup_amount.HasValue, newInvoice.expense_markup_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@expense_tax_percent", SqlDbType.Decimal)).Value = If(newInvoice.expense_tax_percent.HasValue, newInvoice.expense_tax_percent, DBNull.Value)
            .Parameters.Add(New SqlParameter("@flag_finalized", SqlDbType.Int)).Value = If(newInvoice.flag_finalized.HasValue, newInvoice.flag_finalized, DBNull.Value)
            .Parameters.Add(New SqlParameter("@flag_fully_paid", SqlDbType.Int)).Value = If(newInvoice.flag_fully_paid.HasValue, newInvoice.flag_fully_paid, DBNull.Value)
            .Parameters.Add(New SqlParameter("@interest", SqlDbType.Decimal)).Value = If(newInvoice.interest.HasValue, newInvoice.interest, DBNull.Value)
            .Parameters.Add(New SqlParameter("@invoice_amount", SqlDbType.Decimal)).Value = If(newInvoice.invoice_amount.HasValue, newInvoice.invoice_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@invoice_date", SqlDbType.DateTime)).Value = If(newInvoice.invoice_date.HasValue, newInvoice.invoice_date, DBNull.Value)
            ' String columns use IsNullOrEmpty, so both Nothing and "" are written as NULL.
            .Parameters.Add(New SqlParameter("@invoice_filename", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.invoice_filename), DBNull.Value, newInvoice.invoice_filename)
            .Parameters.Add(New SqlParameter("@invoice_number", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.invoice_number), DBNull.Value, newInvoice.invoice_number)
            .Parameters.Add(New SqlParameter("@invoice_system_message", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.invoice_system_message), DBNull.Value, newInvoice.invoice_system_message)
            .Parameters.Add(New SqlParameter("@no_cap_amount", SqlDbType.Decimal)).Value = If(newInvoice.no_cap_amount.HasValue, newInvoice.no_cap_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@retainer_payment_from", SqlDbType.Decimal)).Value = If(newInvoice.retainer_payment_from.HasValue, newInvoice.retainer_payment_from, DBNull.Value)
            .Parameters.Add(New SqlParameter("@payment_received", SqlDbType.Decimal)).Value = If(newInvoice.payment_received.HasValue, newInvoice.payment_received, DBNull.Value)
            .Parameters.Add(New SqlParameter("@payment_terms", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.payment_terms.HasValue, newInvoice.payment_terms, DBNull.Value)
            .Parameters.Add(New SqlParameter("@retainer_payment_to", SqlDbType.Decimal)).Value = If(newInvoice.retainer_payment_to.HasValue, newInvoice.retainer_payment_to, DBNull.Value)
            .Parameters.Add(New SqlParameter("@previous_balance", SqlDbType.Decimal)).Value = If(newInvoice.previous_balance.HasValue, newInvoice.previous_balance, DBNull.Value)
            .Parameters.Add(New SqlParameter("@refund_amount", SqlDbType.Decimal)).Value = If(newInvoice.refund_amount.HasValue, newInvoice.refund_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@remit_date", SqlDbType.DateTime)).Value = If(newInvoice.remit_date.HasValue, newInvoice.remit_date, DBNull.Value)
            .Parameters.Add(New SqlParameter("@retainer_balance", SqlDbType.Decimal)).Value = If(newInvoice.retainer_balance.HasValue, newInvoice.retainer_balance, DBNull.Value)
            .Parameters.Add(New SqlParameter("@retainer_refund", SqlDbType.Decimal)).Value = If(newInvoice.retainer_refund.HasValue, newInvoice.retainer_refund, DBNull.Value)
            .Parameters.Add(New SqlParameter("@tax_amount1", SqlDbType.Decimal)).Value = If(newInvoice.tax_amount1.HasValue, newInvoice.tax_amount1, DBNull.Value)
            .Parameters.Add(New SqlParameter("@tax_amount2", SqlDbType.Decimal)).Value = If(newInvoice.tax_amount2.HasValue, newInvoice.tax_amount2, DBNull.Value)
            .Parameters.Add(New SqlParameter("@terms", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.terms.HasValue, newInvoice.terms, DBNull.Value)
            .Parameters.Add(New SqlParameter("@user_id", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.user_id.HasValue, newInvoice.user_id, DBNull.Value)
            .Parameters.Add(New SqlParameter("@adjust_previous_balance", SqlDbType.Decimal)).Value = If(newInvoice.adjust_previous_balance.HasValue, newInvoice.adjust_previous_balance, DBNull.Value)
            .Parameters.Add(New SqlParameter("@invoice_paid", SqlDbType.Decimal)).Value = If(newInvoice.invoice_paid.HasValue, newInvoice.invoice_paid, DBNull.Value)

            .Parameters.Add(New SqlParameter("@invoice_remaining", SqlDbType.Decimal)).Value = If(newInvoice.invoice_remaining.HasValue, newInvoice.invoice_remaining, DBNull.Value)
            .Parameters.Add(New SqlParameter("@project_number", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.project_number), DBNull.Value, newInvoice.project_number)
            .Parameters.Add(New SqlParameter("@principle_id", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.principle_id.HasValue, newInvoice.principle_id, DBNull.Value)
            .Parameters.Add(New SqlParameter("@time_amount", SqlDbType.Decimal)).Value = If(newInvoice.time_amount.HasValue, newInvoice.time_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@service_tax_percent", SqlDbType.Decimal)).Value = If(newInvoice.service_tax_percent.HasValue, newInvoice.service_tax_percent, DBNull.Value)
            .Parameters.Add(New SqlParameter("@created_by_id", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.created_by_id.HasValue, newInvoice.created_by_id, DBNull.Value)
            .Parameters.Add(New SqlParameter("@modified_by_id", SqlDbType.UniqueIdentifier)).Value = If(newInvoice.modified_by_id.HasValue, newInvoice.modified_by_id, DBNull.Value)
            .Parameters.Add(New SqlParameter("@clc_contact_name", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.clc_contact_name), DBNull.Value, newInvoice.clc_contact_name)
            .Parameters.Add(New SqlParameter("@clc_leader_name", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.clc_leader_name), DBNull.Value, newInvoice.clc_leader_name)
            .Parameters.Add(New SqlParameter("@clc_principle_name", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.clc_principle_name), DBNull.Value, newInvoice.clc_principle_name)
            .Parameters.Add(New SqlParameter("@clc_project_number", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.clc_project_number), DBNull.Value, newInvoice.clc_project_number)
            .Parameters.Add(New SqlParameter("@clc_project_name", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.clc_project_name), DBNull.Value, newInvoice.clc_project_name)
            .Parameters.Add(New SqlParameter("@invoice_method", SqlDbType.VarChar)).Value = If(String.IsNullOrEmpty(newInvoice.invoice_method), DBNull.Value, newInvoice.invoice_method)


            .Parameters.Add(New SqlParameter("@clc_project_name_full", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.clc_project_name_full), DBNull.Value, newInvoice.clc_project_name_full)
            .Parameters.Add(New SqlParameter("@clc_total_adjustment", SqlDbType.Decimal)).Value = If(newInvoice.clc_total_adjustment.HasValue, newInvoice.clc_total_adjustment, DBNull.Value)
            .Parameters.Add(New SqlParameter("@clc_total_tax", SqlDbType.Decimal)).Value = If(newInvoice.clc_total_tax.HasValue, newInvoice.clc_total_tax, DBNull.Value)
            .Parameters.Add(New SqlParameter("@flag_draft", SqlDbType.Int)).Value = If(newInvoice.flag_draft.HasValue, newInvoice.flag_draft, DBNull.Value)
            .Parameters.Add(New SqlParameter("@clc_balance_due", SqlDbType.Decimal)).Value = If(newInvoice.clc_balance_due.HasValue, newInvoice.clc_balance_due, DBNull.Value)
            .Parameters.Add(New SqlParameter("@cutoff_date", SqlDbType.DateTime)).Value = If(newInvoice.cutoff_date.HasValue, newInvoice.cutoff_date, DBNull.Value)
            .Parameters.Add(New SqlParameter("@clc_last_invoice_date", SqlDbType.DateTime)).Value = If(newInvoice.clc_last_invoice_date.HasValue, newInvoice.clc_last_invoice_date, DBNull.Value)
            .Parameters.Add(New SqlParameter("@clc_last_invoice_amount", SqlDbType.Decimal)).Value = If(newInvoice.clc_last_invoice_amount.HasValue, newInvoice.clc_last_invoice_amount, DBNull.Value)
            .Parameters.Add(New SqlParameter("@clc_due_date", SqlDbType.DateTime)).Value = If(newInvoice.clc_due_date.HasValue, newInvoice.clc_due_date, DBNull.Value)
            .Parameters.Add(New SqlParameter("@clc_days_past_due", SqlDbType.Int)).Value = If(newInvoice.clc_days_past_due.HasValue, newInvoice.clc_days_past_due, DBNull.Value)
            .Parameters.Add(New SqlParameter("@flag_selected_invoice", SqlDbType.Int)).Value = If(newInvoice.flag_selected_invoice.HasValue, newInvoice.flag_selected_invoice, DBNull.Value)

            .Parameters.Add(New SqlParameter("@clc_total_adjustments", SqlDbType.Decimal)).Value = If(newInvoice.clc_total_adjustments.HasValue, newInvoice.clc_total_adjustments, DBNull.Value)
            .Parameters.Add(New SqlParameter("@qb_id", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.qb_id), DBNull.Value, newInvoice.qb_id)
            .Parameters.Add(New SqlParameter("@billoptexpmarkuptype", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.billoptexpmarkuptype), DBNull.Value, newInvoice.billoptexpmarkuptype)
            .Parameters.Add(New SqlParameter("@billoptexpmarkupvalue", SqlDbType.NVarChar)).Value = If(newInvoice.billoptexpmarkupvalue.HasValue, newInvoice.billoptexpmarkupvalue, DBNull.Value)
            .Parameters.Add(New SqlParameter("@qblinkid", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.qblinkid), DBNull.Value, newInvoice.qblinkid)
            .Parameters.Add(New SqlParameter("@clc_outstanding", SqlDbType.Decimal)).Value = If(newInvoice.clc_outstanding.HasValue, newInvoice.clc_outstanding, DBNull.Value)

            .Parameters.Add(New SqlParameter("@invoice_title", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.invoice_title), DBNull.Value, newInvoice.invoice_title)
            .Parameters.Add(New SqlParameter("@alt_invoice_number", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(newInvoice.alt_invoice_number), DBNull.Value, newInvoice.alt_invoice_number)


        End With
        ' The command runs inside the caller's transaction, so the new row becomes permanent only
        ' when the caller commits.
        Return _cmd.ExecuteNonQuery
    End Function

    ''' <summary>
    ''' Updates one invoice row, matched by invoice_id. With updatefields empty, reflection writes
    ''' every listed column whose property is neither Nothing nor empty text. Otherwise
    ''' TypeHelper.gf_InitilizeUpdateCommand builds the command for the named fields. Returns the
    ''' affected-row count, which is 0 when no row has that id.
    ''' </summary>
    Public Shared Function gf_UpdateInvoice(_inv As Invoice, _con As SqlConnection, _trn As SqlTransaction, Optional updatefields As String = "") As Integer
        _cmd = _con.CreateCommand
        _cmd.Parameters.Clear()

        With _cmd
            .CommandType = CommandType.Text
            .Transaction = _trn
            Dim strfields As String
            If updatefields = "" Then
                ' lf_BuildUpdateQuery must run first. It sets CommandText and returns the names of
                ' the columns it included, and lf_AddInvoiceParameters uses that list so
                ' parameters exist for exactly those placeholders.
                strfields = lf_BuildUpdateQuery(_cmd, _inv)
                lf_AddInvoiceParameters(_cmd, _inv, strfields)
            Else
                TypeHelper.gf_InitilizeUpdateCommand(_cmd, "invoice", updatefields, "invoice_id", _inv)
            End If
        End With

        Return _cmd.ExecuteNonQuery
    End Function

    Public Shared Function lf_BuildUpdateQuery(ByRef _cmd As SqlCommand, _inv As Invoice) As String
        Dim objType As Type = _inv.GetType()
        Dim properties() As PropertyInfo

        Dim strarray() As String
        Dim strfields As String =
            "invoice_id, project_id, contact_id, ol_client_id, create_date, modify_date, account_balance," &
            " flag_accounting_export, adjust_credit_payments, adjust_payments_received, adjust_refund_amount, adjust_total_charges, cap_amount," &
            " credit_payment, expense_amount, expense_markup_amount, expense_tax_percent, flag_finalized, flag_fully_paid, interest," &
            " invoice_amount, invoice_date, invoice_filename, invoice_number, invoice_system_message, no_cap_amount, " &
            " retainer_payment_from, payment_received, payment_terms, retainer_payment_to, previous_balance, refund_amount, remit_date," &
            " retainer_balance, retainer_refund, tax_amount1, tax_amount2, terms, user_id, adjust_previous_balance, invoice_paid, " &
            " invoice_remaining, principle_id, project_number, time_amount, service_tax_percent, created_by_id, modified_by_id, clc_contact_name," &
            " clc_leader_name, clc_principle_name, clc_project_number, clc_project_name, invoice_method, " &
            " clc_project_name_full, clc_total_adjustment, clc_total_tax, flag_draft, clc_balance_due, cutoff_date, clc_last_invoice_date," &
            " clc_last_invoice_amount, clc_due_date, clc_days_past_due, flag_selected_invoice, clc_total_adjustments, qb_id, billoptexpmarkuptype," &
            " billoptexpmarkupvalue, qblinkid, clc_outstanding,invoice_title"
        ' Split keeps the space that follows each comma, which is why every use of a name below
        ' trims it first.
        strarray = strfields.Split(",")
        Dim updstr As New StringBuilder("Update invoice set ")
        Dim str As New StringBuilder("")
        Dim delim = ", "
        Dim prm As SqlParameter
        Dim pr As PropertyInfo
        Dim idx As Integer = 0
        Dim val As Object
        For Each itm As String In strarray
            idx += 1
            pr = objType.GetProperty(itm.Trim())
            If Not pr Is Nothing Then
                val = pr.GetValue(_inv, Nothing)
                If Not val Is Nothing Then
                    If Not String.IsNullOrEmpty(val.ToString()) Then
                        ' With only invoice_id and invoice_amount set, updstr becomes "Update
                        ' invoice set invoice_id=@invoice_id ,invoice_amount=@invoice_amount ,"
                        ' and str becomes "invoice_id,invoice_amount,".
                        updstr.Append(itm.Trim() & "=@" & itm.Trim() & " ,")
                        str.Append(itm.Trim() & ",")
                    End If
                End If
            End If
        Next
        ' Each Replace only acts on the last character, turning the trailing comma into a space
        ' and leaving the commas between items. In the example, str becomes
        ' "invoice_id,invoice_amount ". The WHERE clause needs @invoice_id, which gets added when
        ' invoice_id is among the included columns.
        updstr.Replace(",", " ", updstr.Length - 1, 1)
        str.Replace(",", " ", str.Length - 1, 1)
        updstr.Append(" where invoice_id=@invoice_id")
        _cmd.CommandText = updstr.ToString()
        Return str.ToString()
    End Function

    ''' <summary>
    ''' Clears the command's parameters, then adds one typed parameter for each name in _fields that
    ''' matches a property, or for each name in the full list when _fields is empty. Types and
    ''' values come from lf_SetPrmSQlTypeAndValue. Names without a matching property are skipped,
    ''' and the function always returns 1.
    ''' </summary>
    Public Shared Function lf_AddInvoiceParameters(ByRef _cmd As SqlCommand, _inv As Invoice, _fields As String) As Integer
        Dim objType As Type = _inv.GetType()
        Dim properties() As PropertyInfo

        Dim strarray() As String
        Dim strfields As String =
            "invoice_id, project_id, contact_id, ol_client_id, create_date, modify_date, account_balance," &
            " flag_accounting_export, adjust_credit_payments, adjust_payments_received, adjust_refund_amount, adjust_total_charges, cap_amount," &
            " credit_payment, expense_amount, expense_markup_amount, expense_tax_percent, flag_finalized, flag_fully_paid, interest," &
            " invoice_amount, invoice_date, invoice_filename, invoice_number, invoice_system_message, no_cap_amount, " &
            " retainer_payment_from, payment_received, payment_terms, retainer_payment_to, previous_balance, refund_amount, remit_date," &
            " retainer_balance, retainer_refund, tax_amount1, tax_amount2, terms, user_id, adjust_previous_balance, invoice_paid, " &
            " invoice_remaining, principle_id, project_number, time_amount, service_tax_percent, created_by_id, modified_by_id, clc_contact_name," &
            " clc_leader_name, clc_principle_name, clc_project_number, clc_project_name, invoice_method, " &
            " clc_project_name_full, clc_total_adjustment, clc_total_tax, flag_draft, clc_balance_due, cutoff_date, clc_last_invoice_date," &
            " clc_last_invoice_amount, clc_due_date, clc_days_past_due, flag_selected_invoice, clc_total_adjustments, qb_id, billoptexpmarkuptype," &
            " billoptexpmarkupvalue, qblinkid, clc_outstanding,invoice_title"
        ' The list from lf_BuildUpdateQuery has no spaces after its commas but may end with one;
        ' the Trim calls below handle both forms.
        If Not String.IsNullOrEmpty(_fields) Then strfields = _fields
        strarray = strfields.Split(",")
        Dim sqltype As System.Data.SqlDbType = SqlDbType.Variant
        _cmd.Parameters.Clear()
        Dim prm As New SqlParameter
        Dim prValue As Object
        Dim pr As PropertyInfo
        For Each itm As String In strarray
            pr = objType.GetProperty(itm.Trim())
            If Not pr Is Nothing Then

                ' sqltype and prValue are passed ByRef, so the helper fills both for this property
                ' before the parameter is built from them.
                lf_SetPrmSQlTypeAndValue(_inv, pr, sqltype, prValue)
                prm = New SqlParameter()
                prm.SqlDbType = sqltype
                ' The name is rebuilt as "@" plus the trimmed column name, so it matches the
                ' "=@name" placeholders written by lf_BuildUpdateQuery.
                prm.ParameterName = "@" & itm.Trim()
                prm.Value = prValue
                _cmd.Parameters.Add(prm)
            End If
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Chooses an SqlDbType from the property's type name and sets the value to send. Contains on
    ''' FullName matches both T and Nullable(Of T), because a nullable's full name embeds the inner
    ''' type's name, so Integer? maps to Int just as Integer does. Double maps to Decimal. A type
    ''' that matches no branch leaves _prmsqltype as it was passed in.
    ''' </summary>
    Private Shared Sub lf_SetPrmSQlTypeAndValue(_inv As Invoice, _pr As PropertyInfo, ByRef _prmsqltype As SqlDbType, ByRef _prmvalue As Object)
        Dim pValue As Object
        If _pr.PropertyType.FullName.Contains("System.Int32") Then
            _prmsqltype = SqlDbType.Int
            pValue = _pr.GetValue(_inv, Nothing)

        ElseIf _pr.PropertyType.FullName.Contains("System.Guid") Then
            _prmsqltype = SqlDbType.UniqueIdentifier
        ElseIf _pr.PropertyType.FullName.Contains("System.DateTime") Then
            _prmsqltype = SqlDbType.DateTime
        ElseIf _pr.PropertyType.FullName.Contains("System.Double") Then
            _prmsqltype = SqlDbType.Decimal
        ElseIf _pr.PropertyType.FullName.Contains("System.String") Then
            _prmsqltype = SqlDbType.NVarChar
        End If
        ' The value is read once here for every property, whatever branch matched above.
        pValue = _pr.GetValue(_inv, Nothing)
        ' For NVarChar, Nothing and empty text both become DBNull. For every other type except
        ' Variant, only Nothing does. When the type is Variant, _prmvalue is not assigned.
        If _prmsqltype = SqlDbType.NVarChar Then
            If pValue Is Nothing OrElse String.IsNullOrEmpty(pValue.ToString()) Then
                _prmvalue = DBNull.Value
            Else
                _prmvalue = pValue
            End If
        ElseIf Not _prmsqltype = SqlDbType.Variant Then
            If pValue Is Nothing Then
                _prmvalue = DBNull.Value
            Else
                _prmvalue = pValue
            End If
        End If
    End Sub
    ''' <summary>
    ''' Lists finalized invoices dated within a range, newest first, with project, contact,
    ''' remaining-amount, paid and export columns. Optional filters work as in the other reports,
    ''' plus an amount range, a payment status and an export status.
    ''' </summary>
    Public Shared Function gf_GetBillingHistory(projectID As Guid?, fromdate As Date, todate As Date, clientid As Guid?, principleid As Guid?, invmethod As String,
                                                exported As Int16, paymentType As Int16,
                                                valueFrom As Int64, valueTo As Int64, _con As SqlConnection, _trn As SqlTransaction) As DataTable
        _cmd = _con.CreateCommand
        With _cmd
            .CommandText = "SELECT " & _
            " I.invoice_id, I.invoice_date, I.invoice_number, I.invoice_method, " & _
            " P.project_number, P.project_name, P.project_id, C.contact_id, C.contact_name, I.invoice_amount AS 'AMT', " & _
            " CASE WHEN I.invoice_remaining > 0 THEN I.invoice_remaining WHEN I.invoice_remaining = -0 THEN 0 ELSE 0 END AS 'INVREM', " & _
            " COALESCE(I.flag_fully_paid,0) AS FLAG, " & _
            " CASE WHEN I.flag_accounting_export = 1 THEN 'Locked' ELSE '' END AS 'Lock Icon', " & _
            " I.flag_fully_paid, I.clc_leader_name " & _
            " FROM  invoice I " & _
            " LEFT  JOIN project P " & _
            " ON I.project_id = P.project_id " & _
            " LEFT  JOIN contact C " & _
            " ON I.contact_id = C.contact_id " & _
            " WHERE " & _
            " I.ol_client_id = 1 AND " & _
            " I.flag_finalized = 1 AND " & _
            " I.invoice_date BETWEEN @frmDate AND @toDate"
            .CommandType = CommandType.Text

            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@frmDate", SqlDbType.DateTime)).Value = fromdate
            .Parameters.Add(New SqlParameter("@toDate", SqlDbType.DateTime)).Value = todate
            If clientid.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "c.contact_id = @contact_id"
                .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = clientid.Value
            End If
            If Not String.IsNullOrEmpty(invmethod) Then
                .CommandText = .CommandText + " AND" & vbTab & "I.invoice_method = @invoice_method"
                .Parameters.Add(New SqlParameter("@invoice_method", SqlDbType.VarChar)).Value = invmethod
            End If

            If principleid.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "I.principle_id = @principle_id"
                .Parameters.Add(New SqlParameter("@principle_id", SqlDbType.UniqueIdentifier)).Value = principleid.Value
            End If

            If projectID.HasValue Then
                .CommandText = .CommandText + " AND" & vbTab & "P.project_id = @project_id"
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectID.Value
            End If

            ' The amount range applies only when valueTo is at least 1 and valueFrom is at least
            ' 0, so passing 0 and 0 means no range. valueFrom 100 with valueTo 500 keeps invoices
            ' from 100 to 500 inclusive.
            If valueTo >= 1 And valueFrom >= 0 And Not valueFrom.ToString() Is Nothing Then
                .CommandText = .CommandText + " AND" & vbTab & "I.invoice_amount >= @valueFrom AND I.invoice_amount <= @valueTo"
                .Parameters.Add(New SqlParameter("@valueFrom", SqlDbType.Int)).Value = valueFrom
                .Parameters.Add(New SqlParameter("@valueTo", SqlDbType.Int)).Value = valueTo
            End If

            ' paymentType 1 keeps invoices not fully paid (flag NULL or 0) and 2 keeps fully paid
            ' ones; 0 and any other value add nothing.
            Select Case paymentType
                Case 0
                Case 1
                    .CommandText = .CommandText + " AND" & vbTab & "(I.flag_fully_paid IS NULL OR I.flag_fully_paid = 0) "
                Case 2
                    .CommandText = .CommandText + " AND" & vbTab & "I.flag_fully_paid = 1 "
            End Select

            ' exported 1 keeps exported invoices and 2 keeps those never exported (flag NULL or
            ' 0); 0 and any other value add nothing. Each appended fragment begins with a tab or
            ' space so it does not fuse with the previous condition.
            Select Case exported
                Case 0
                Case 1
                    .CommandText = .CommandText + vbTab & "AND" & vbTab & "I.flag_accounting_export = 1 "
                Case 2
                    .CommandText = .CommandText + vbTab & "AND" & vbTab & "(I.flag_accounting_export IS NULL OR I.flag_accounting_export = 0) "
            End Select
        End With
        ' ORDER BY is appended after the payment and export conditions, which are the last WHERE
        ' text.
        _cmd.CommandText = _cmd.CommandText + " ORDER BY I.invoice_date DESC  "
        Dim dt As New DataTable("Project History")
        Dim da As New SqlDataAdapter(_cmd)
        da.Fill(dt)

        Return dt
    End Function

    ''' <summary>
    ''' Deletes an invoice unless payments are applied to it, working through the session connection
    ''' "cnGlobal" instead of a caller's transaction. The function has no As clause, so it returns
    ''' True or False boxed in an Object. Three checks run in order, and each runs only when the
    ''' previous one found nothing.
    ''' </summary>
    Public Shared Function gf_DeleteInvoice(ByVal pInvID As String, ByVal pProjID As String)
        Dim fi_AssociatedTransactions As Double
        Dim fs_SQLQuery As String
        Dim fs_PaymentCnt As String
        Dim fs_Message As String
        ' Single quotes are doubled so the id can sit inside a quoted SQL literal. The unaltered
        ' pInvID is what gets passed to deleteAnyInvoice.
        Dim fs_InvID As String = Replace(pInvID, "'", "''")

        fs_SQLQuery = "SELECT COUNT(TI.trans_id) FROM transaction_items ti " & _
                "WHERE ti.invoice_id = '" & fs_InvID & "'"
        ' The scalar result is held as a string, and the comparisons with 0 below convert it
        ' through late binding.
        fs_PaymentCnt = mdlData.gf_ExecuteQueryScalar(fs_SQLQuery, HttpContext.Current.Session("cnGlobal"))
        If fs_PaymentCnt = 0 Then
            ' This second check counts items linked only through invoice_id_on, with no invoice_id
            ' and a positive amount. Rows whose flag_retainer_payment_to is NULL are excluded as
            ' well, because NULL <> 1 is not true in SQL.
            fs_SQLQuery = "SELECT COUNT(TI.trans_id) FROM transaction_items ti " & _
                    "WHERE ti.invoice_id_on = '" & fs_InvID & "' AND ti.invoice_id IS NULL "
            fs_SQLQuery = fs_SQLQuery & "AND flag_retainer_payment_to <> 1 AND amount > 0;"
            fs_PaymentCnt = mdlData.gf_ExecuteQueryScalar(fs_SQLQuery, HttpContext.Current.Session("cnGlobal"))
        End If

        If fs_PaymentCnt = 0 Then
            ' This third check negates credit_payment, so a stored credit of -25 gives 25 and
            ' blocks the delete. A zero, positive or NULL credit gives 0 or less and lets it
            ' continue.
            fs_SQLQuery = "SELECT ISNULL(credit_payment, 0) * -1 AS CP FROM invoice WHERE invoice_id = '" & fs_InvID & "'"
            fs_PaymentCnt = mdlData.gf_ExecuteQueryScalar(fs_SQLQuery, HttpContext.Current.Session("cnGlobal"))
        End If

        If fs_PaymentCnt > 0 Then
            fi_AssociatedTransactions = 1
        Else
            'Remove invoice id from transaction items
            fs_SQLQuery = "UPDATE transaction_items SET invoice_id_on = NULL WHERE invoice_id_on = '" & fs_InvID & "'"

            ' Loose links are cleared in their own statement before the delete, so no transaction
            ' item keeps pointing at the removed invoice.
            mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), fs_SQLQuery)

            fi_AssociatedTransactions = 0
        End If

        ' When payments exist, the message is shown with Alert.Show and nothing is changed or
        ' deleted.
        If fi_AssociatedTransactions > 0 Then
            fs_Message = "Payments have been applied against this invoice." & Chr(13) & _
                "You must first delete the payments before this invoice can be deleted."
            Alert.Show(fs_Message)
            Return False
        End If

        ' The session's gs_ol_client value is passed as text, together with False, to the Invoice
        ' delete routine.
        Invoice.deleteAnyInvoice(pInvID, pProjID, HttpContext.Current.Session("gs_ol_client").ToString, False)

        Return True
    End Function
    ''' <summary>
    ''' For each phase of a project, recomputes the invoiced fees, the invoiced ratio and the actual
    ''' total, writes them through project_phase, and resets the per-phase invoice_bill fields to 0.
    ''' Reads use the session connection, and every path returns True.
    ''' </summary>
    Public Shared Function fp_UpdatePhaseCals(ByVal pProjID As String) As Boolean
        Dim lp_dt As New DataTable
        Dim lp_sqlQuery As String
        Dim lix As Integer
        Dim lp_oData As New project_phase
        Dim lp_oSQLNative As New SQLNative

        ' Each phase is joined to the summed total of its time_expense slips whose
        ' completion_image contains slip_billed. Phases without billed slips get a total of 0
        ' through ISNULL.
        lp_sqlQuery = "SELECT ISNULL(t.total, 0) as total, pp.* " & _
                      "From project_phase pp LEFT JOIN (SELECT SUM(ISNULL(total,0)) as total, phase_id from time_expense where completion_image LIKE '%slip_billed%' group by phase_id) t ON pp.project_phase_id = t.phase_id " & _
                      "where pp.project_id = '" & Replace(pProjID, "'", "''") & "'"

        Dim lc_Cn2 As SqlConnection = HttpContext.Current.Session("cnGlobal")
        lp_dt = mdlData.gf_GetDataTable2(lc_Cn2, lp_sqlQuery)
        ' A Nothing result from the helper is treated as no phases to process.
        If lp_dt Is Nothing Then
            Return True
        End If

        ' One project_phase object is reused for every row, which is why its calculated fields are
        ' reset to 0 at the end of each pass.
        For lix = 0 To lp_dt.Rows.Count - 1
            Dim dr As DataRow = lp_dt.Rows(lix)
            'Invoice amount
            If IsNumeric(dr.Item("clc_invoiced_fees_fixed")) Then
                lp_oData.clc_invoiced_fees_fixed = dr.Item("clc_invoiced_fees_fixed")
            End If
            ' invoice_bill_fees is added to the stored invoiced amount. Stored 1000 plus 500 gives
            ' 1500, and with budget_fees_fixed 3000 the invoiced percent below becomes 0.5, a
            ' ratio rather than a value times 100.
            If IsNumeric(dr.Item("invoice_bill_fees")) Then
                If Not IsNumeric(lp_oData.clc_invoiced_fees_fixed) Then
                    lp_oData.clc_invoiced_fees_fixed = 0
                End If
                lp_oData.clc_invoiced_fees_fixed += dr.Item("invoice_bill_fees")
            End If
            'Invoice percent
            If IsNumeric(dr.Item("budget_fees_fixed") & "") Then
                lp_oData.clc_invoiced_percent = lp_oData.clc_invoiced_fees_fixed / dr.Item("budget_fees_fixed")
            End If
            'Actual % capped
            If IsNumeric(dr.Item("total") & "") Then
                ' The stored actual value, or 0 when it is not numeric, plus the billed slip
                ' total: 20 plus 350 gives 370.
                lp_oData.clc_actual_percent_cap = IIf(IsNumeric(dr.Item("clc_actual_percent_cap") & ""), dr.Item("clc_actual_percent_cap"), 0) + dr.Item("total")
            End If
            'Update project phase
            lp_oData.invoice_bill_fees = 0
            lp_oData.invoice_bill_percent = 0
            ' Writes the object's fields to the phase whose id comes from this row.
            lp_oData.Update_project_phase(dr.Item("project_phase_id"))

            ' Resetting here makes a phase whose stored values are not numeric start from 0
            ' instead of inheriting the previous phase's figures.
            lp_oData.clc_invoiced_fees_fixed = 0
            lp_oData.clc_invoiced_percent = 0
            lp_oData.clc_actual_percent_cap = 0
        Next

        Return True
    End Function
End Class
