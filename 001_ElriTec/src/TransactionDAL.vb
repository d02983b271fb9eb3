' Stores and reads rows of transaction_table, and lists rows of transaction_items for a project,
' through SqlClient. Every function is shared and takes a connection and transaction from the
' caller, so several calls can be committed or rolled back together. New rows go through one
' shared parameterised INSERT. One overload fills it from a Transaction object and sends unset
' values as NULL. The other takes explicit arguments and first asks gf_GetNewTransactionNumber for
' the next trans_no. Reads return a filled DataTable, writes return the server's affected-row
' count, and updates hand the command to TypeHelper.gf_InitilizeUpdateCommand.
Imports System.Data.SqlClient
Imports System.Web
Public Class TransactionDAL
    ''' <summary>
    ''' Every method overwrites this field, of which each thread holds its own copy. A command must
    ''' finish running before another method of this class is called on the same thread.
    ''' </summary>
    <ThreadStatic()> Private Shared _cmd As SqlCommand
    Public Shared gs_newtransactionSQL = "INSERT INTO transaction_table" & _
            "(trans_id,trans_no, project_id, contact_id, ol_client_id, create_date, modify_date, account_code, account_name, amount, " & _
            "flag_credit, flag_exported_to_accounting, project_number, notes, " & _
            "flag_payment, flag_payment_to_retainer, " & _
            "flag_refund, flag_refund_retainer, " & _
            "transaction_date, flag_retainer, last_bill_id, clc_refund, clc_retainer, clc_payment, clc_credit, " & _
            "modified_by_id, created_by_id, clc_contact_name, clc_project_number, clc_project_name, credit_amount, " & _
            "retainer_amount, temp_project_number, clc_transaction_type, flag_payment_from_retainer, " & _
            "clc_amount_remaining, clc_account_balance, clc_retainer_balance, qblinkid, transfer_trans_id) VALUES (@trans_id,@trans_no, @project_id, @contact_id, @ol_client_id, @create_date, @modify_date, @account_code, @account_name, @amount, @flag_credit, @flag_exported_to_accounting, @project_number, @notes, @flag_payment,@flag_payment_to_retainer, @flag_refund, " & _
            "@flag_refund_retainer, @transaction_date, @flag_retainer, @last_bill_id, @clc_refund, @clc_retainer, @clc_payment, " & _
            "@clc_credit, " & _
            "@modified_by_id, @created_by_id, @clc_contact_name, @clc_project_number, " & _
            "@clc_project_name, @credit_amount, @retainer_amount, @temp_project_number, " & _
            "@clc_transaction_type, @flag_payment_from_retainer, @clc_amount_remaining, " & _
            "@clc_account_balance, @clc_retainer_balance, @qblinkid, @transfer_trans_id)"

    ''' <summary>
    ''' Inserts one row taken from a Transaction object and returns the affected-row count. trans_id
    ''' and trans_no are copied as given, so the caller supplies the number; the other overload
    ''' generates it instead.
    ''' </summary>
    Public Shared Function gf_AddTransaction(ByVal transObj As Transaction, _
                                            ByVal _con As SqlConnection, ByVal _trn As SqlTransaction) As Integer

        Try
            ' CreateCommand does not open the connection. It must already be open, and _trn must
            ' belong to it, or ExecuteNonQuery fails.
            _cmd = _con.CreateCommand()
            With _cmd
                .CommandText = gs_newtransactionSQL
                .CommandType = CommandType.Text
                .Transaction = _trn
                .Parameters.Clear()

                ' trans_id and trans_no are the only two values sent without a NULL check, so the
                ' object's values go in unchanged.
                .Parameters.Add(New SqlParameter("@trans_id", SqlDbType.UniqueIdentifier)).Value = transObj.trans_id
                .Parameters.Add(New SqlParameter("@trans_no", SqlDbType.Int)).Value = transObj.trans_no
                ' A nullable property with no value is sent as DBNull, so the column stores NULL.
                ' The If operator yields Object here, so a present value reaches the parameter as
                ' its underlying type.
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = If(transObj.project_id.HasValue = True, transObj.project_id, DBNull.Value)
                .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = If(transObj.contact_id.HasValue = True, transObj.contact_id, DBNull.Value)
                .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = If(transObj.cl_client_id.HasValue = True, transObj.cl_client_id, DBNull.Value)
                .Parameters.Add(New SqlParameter("@create_date", SqlDbType.DateTime)).Value = If(transObj.create_date.HasValue = True, transObj.create_date, DBNull.Value)
                .Parameters.Add(New SqlParameter("@modify_date", SqlDbType.DateTime)).Value = If(transObj.Modify_date.HasValue = True, transObj.Modify_date, DBNull.Value)
                ' A string that is Nothing or empty is sent as DBNull, so an empty string is
                ' stored as NULL and never as ''.
                .Parameters.Add(New SqlParameter("@account_code", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.account_code), transObj.account_code, DBNull.Value)
                .Parameters.Add(New SqlParameter("@account_name", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.account_name), transObj.account_name, DBNull.Value)
                .Parameters.Add(New SqlParameter("@amount", SqlDbType.Decimal)).Value = If(transObj.amount.HasValue = True, transObj.amount, DBNull.Value)
                ' Flags are passed through as stored integers and become NULL when unset. The
                ' argument overload instead turns Booleans into 1 or 0 and never stores NULL.
                .Parameters.Add(New SqlParameter("@flag_credit", SqlDbType.Int)).Value = If(transObj.flag_credit.HasValue = True, transObj.flag_credit, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_exported_to_accounting", SqlDbType.Int)).Value = If(transObj.flag_exported_to_accounting.HasValue = True, transObj.flag_exported_to_accounting, DBNull.Value)
                .Parameters.Add(New SqlParameter("@project_number", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.project_number), transObj.project_number, DBNull.Value)
                .Parameters.Add(New SqlParameter("@notes", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.notes), transObj.notes, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_payment", SqlDbType.Int)).Value = If(transObj.flag_payment.HasValue = True, transObj.flag_payment, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_payment_to_retainer", SqlDbType.Int)).Value = If(transObj.flag_payment_to_retainer.HasValue = True, transObj.flag_payment_to_retainer, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_refund", SqlDbType.Int)).Value = If(transObj.flag_refund.HasValue = True, transObj.flag_refund, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_refund_retainer", SqlDbType.Int)).Value = If(transObj.flag_refund_retainer.HasValue = True, transObj.flag_refund_retainer, DBNull.Value)
                .Parameters.Add(New SqlParameter("@transaction_date", SqlDbType.DateTime)).Value = If(transObj.transaction_date.HasValue = True, transObj.transaction_date, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_retainer", SqlDbType.Int)).Value = If(transObj.flag_retainer.HasValue = True, transObj.flag_retainer, DBNull.Value)
                .Parameters.Add(New SqlParameter("@last_bill_id", SqlDbType.Int)).Value = If(transObj.last_bill_id.HasValue = True, transObj.last_bill_id, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_refund", SqlDbType.Decimal)).Value = If(transObj.clc_refund.HasValue = True, transObj.clc_refund, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_retainer", SqlDbType.Decimal)).Value = If(transObj.clc_retainer.HasValue = True, transObj.clc_retainer, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_payment", SqlDbType.Decimal)).Value = If(transObj.clc_payment.HasValue = True, transObj.clc_payment, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_credit", SqlDbType.Decimal)).Value = If(transObj.clc_credit.HasValue = True, transObj.clc_credit, DBNull.Value)
                .Parameters.Add(New SqlParameter("@modified_by_id", SqlDbType.UniqueIdentifier)).Value = If(transObj.modified_by_id.HasValue = True, transObj.modified_by_id, DBNull.Value)
                .Parameters.Add(New SqlParameter("@created_by_id", SqlDbType.UniqueIdentifier)).Value = If(transObj.created_by_id.HasValue = True, transObj.created_by_id, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_contact_name", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.clc_contact_name), transObj.clc_contact_name, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_project_number", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.project_number), transObj.project_number, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_project_name", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.clc_project_name), transObj.clc_project_name, DBNull.Value)
                .Parameters.Add(New SqlParameter("@credit_amount", SqlDbType.Decimal)).Value = If(transObj.credit_amount.HasValue = True, transObj.credit_amount, DBNull.Value)
                .Parameters.Add(New SqlParameter("@retainer_amount", SqlDbType.Decimal)).Value = If(transObj.retainer_amount.HasValue = True, transObj.retainer_amount, DBNull.Value)
                .Parameters.Add(New SqlParameter("@temp_project_number", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(transObj.temp_project_number), transObj.temp_project_number, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_transaction_type", SqlDbType.VarChar)).Value = If(Not String.IsNullOrEmpty(transObj.clc_transaction_type), transObj.clc_transaction_type, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_payment_from_retainer", SqlDbType.Int)).Value = If(transObj.flag_payment_from_retainer.HasValue = True, transObj.flag_payment_from_retainer, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_amount_remaining", SqlDbType.Decimal)).Value = If(transObj.clc_amount_remaining.HasValue = True, transObj.clc_amount_remaining, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_account_balance", SqlDbType.Decimal)).Value = If(transObj.clc_account_balance.HasValue = True, transObj.clc_account_balance, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_retainer_balance", SqlDbType.Decimal)).Value = If(transObj.clc_retainer_balance.HasValue = True, transObj.clc_retainer_balance, DBNull.Value)
                .Parameters.Add(New SqlParameter("@qblinkid", SqlDbType.VarChar)).Value = If(Not String.IsNullOrEmpty(transObj.qblinkid), transObj.qblinkid, DBNull.Value)
                .Parameters.Add(New SqlParameter("@transfer_trans_id", SqlDbType.UniqueIdentifier)).Value = If(transObj.transfer_trans_id.HasValue = True, transObj.transfer_trans_id, DBNull.Value)
            End With

            ' Returns the count the server reports for the single-row insert.
            Return _cmd.ExecuteNonQuery()
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            ' Clears this thread's _cmd reference both after a successful insert and after an
            ' exception.
            _cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a row from explicit arguments and supplies the values the object overload takes from
    ''' its caller. trans_no is generated, transfer_trans_id is always NULL, modify_date repeats
    ''' create_date, and modified_by_id repeats created_by_id. Non-nullable arguments such as
    ''' amount, last_bill_id and the Guids are always sent as values, so 0 or Guid.Empty is stored
    ''' rather than NULL.
    ''' </summary>
    Public Shared Function gf_AddTransaction(ByVal trans_id As Guid, ByVal project_id As Guid, _
           ByVal contact_id As Guid, ByVal ol_client_id As String, ByVal create_date As DateTime, ByVal account_code As String, _
           ByVal account_name As String, ByVal amount As Decimal, ByVal flag_credit As Boolean, _
           ByVal flag_exported_to_accounting As Boolean, ByVal project_number As String, ByVal notes As String, _
           ByVal flag_payment As Boolean, ByVal flag_payment_to_retainer As Boolean, _
           ByVal flag_refund As Boolean, ByVal flag_refund_retainer As Boolean, _
           ByVal transaction_date As DateTime, ByVal flag_retainer As Boolean, _
           ByVal last_bill_id As Integer, ByVal clc_refund As Nullable(Of Decimal), _
           ByVal clc_retainer As Nullable(Of Decimal), ByVal clc_payment As Nullable(Of Decimal), _
           ByVal clc_credit As Nullable(Of Decimal), _
           ByVal created_by_id As Guid, ByVal clc_contact_name As String, ByVal clc_project_number As String, _
           ByVal clc_project_name As String, ByVal credit_amount As Nullable(Of Decimal), _
           ByVal retainer_amount As Nullable(Of Decimal), ByVal temp_project_number As String, _
           ByVal clc_transaction_type As String, ByVal flag_payment_from_retainer As Boolean, _
           ByVal clc_amount_remaining As Nullable(Of Decimal), ByVal clc_account_balance As Nullable(Of Decimal), _
           ByVal clc_retainer_balance As Nullable(Of Decimal), ByVal qblinkid As String, _
           ByVal _con As SqlConnection, _
           ByVal _trn As SqlTransaction) As Integer

        Try
            ' The number must be fetched before _cmd is assigned below, because
            ' gf_GetNewTransactionNumber overwrites _cmd itself. It uses the same connection and
            ' transaction, so it sees rows already inserted in _trn. For example, a highest
            ' trans_no of 41 gives 42, and an empty table gives 1.
            Dim newTransNo As Integer = gf_GetNewTransactionNumber(_con, _trn)
            _cmd = _con.CreateCommand()
            With _cmd
                .CommandText = gs_newtransactionSQL
                .CommandType = System.Data.CommandType.Text
                .Transaction = _trn
                .Parameters.Clear()

                .Parameters.Add(New SqlParameter("@trans_id", SqlDbType.UniqueIdentifier)).Value = trans_id
                .Parameters.Add(New SqlParameter("@trans_no", SqlDbType.Int)).Value = newTransNo
                .Parameters.Add(New SqlParameter("@transfer_trans_id", SqlDbType.UniqueIdentifier)).Value = DBNull.Value
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = project_id
                .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = contact_id
                ' ol_client_id arrives as a String but the parameter is Int. SqlClient converts
                ' the value when the command executes, so text that does not parse as an integer
                ' makes the insert throw.
                .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = ol_client_id
                .Parameters.Add(New SqlParameter("@create_date", SqlDbType.DateTime)).Value = create_date
                .Parameters.Add(New SqlParameter("@modify_date", SqlDbType.DateTime)).Value = create_date
                .Parameters.Add(New SqlParameter("@account_code", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(account_code), account_code, DBNull.Value)
                .Parameters.Add(New SqlParameter("@account_name", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(account_name), account_name, DBNull.Value)
                .Parameters.Add(New SqlParameter("@amount", SqlDbType.Decimal)).Value = amount
                ' Each Boolean becomes 1 or 0, so this overload never stores NULL in the flag
                ' columns.
                .Parameters.Add(New SqlParameter("@flag_credit", SqlDbType.Int)).Value = If(flag_credit = True, 1, 0)
                .Parameters.Add(New SqlParameter("@flag_exported_to_accounting", SqlDbType.Int)).Value = If(flag_exported_to_accounting = True, 1, 0)
                .Parameters.Add(New SqlParameter("@project_number", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(project_number), project_number, DBNull.Value)
                .Parameters.Add(New SqlParameter("@notes", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(notes), notes, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_payment", SqlDbType.Int)).Value = If(flag_payment = True, 1, 0)
                .Parameters.Add(New SqlParameter("@flag_payment_to_retainer", SqlDbType.Int)).Value = If(flag_payment_to_retainer = True, 1, 0)
                .Parameters.Add(New SqlParameter("@flag_refund", SqlDbType.Int)).Value = If(flag_refund = True, 1, 0)
                .Parameters.Add(New SqlParameter("@flag_refund_retainer", SqlDbType.Int)).Value = If(flag_refund_retainer = True, 1, 0)
                .Parameters.Add(New SqlParameter("@transaction_date", SqlDbType.DateTime)).Value = transaction_date
                .Parameters.Add(New SqlParameter("@flag_retainer", SqlDbType.Int)).Value = If(flag_retainer = True, 1, 0)
                .Parameters.Add(New SqlParameter("@last_bill_id", SqlDbType.Int)).Value = last_bill_id
                .Parameters.Add(New SqlParameter("@modified_by_id", SqlDbType.UniqueIdentifier)).Value = created_by_id
                .Parameters.Add(New SqlParameter("@created_by_id", SqlDbType.UniqueIdentifier)).Value = created_by_id
                .Parameters.Add(New SqlParameter("@qblinkid", SqlDbType.VarChar)).Value = If(Not String.IsNullOrEmpty(qblinkid), qblinkid, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_contact_name", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(clc_contact_name), clc_contact_name, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_project_number", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(clc_project_number), clc_project_number, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_project_name", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(clc_project_name), clc_project_name, DBNull.Value)
                .Parameters.Add(New SqlParameter("@temp_project_number", SqlDbType.NVarChar)).Value = If(Not String.IsNullOrEmpty(temp_project_number), temp_project_number, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_transaction_type", SqlDbType.VarChar)).Value = If(Not String.IsNullOrEmpty(clc_transaction_type), clc_transaction_type, DBNull.Value)
                .Parameters.Add(New SqlParameter("@flag_payment_from_retainer", SqlDbType.Int)).Value = If(flag_payment_from_retainer = True, 1, 0)
                .Parameters.Add(New SqlParameter("@clc_amount_remaining", SqlDbType.Decimal)).Value = If(clc_amount_remaining.HasValue = True, clc_amount_remaining, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_account_balance", SqlDbType.Decimal)).Value = If(clc_account_balance.HasValue = True, clc_account_balance, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_retainer_balance", SqlDbType.Decimal)).Value = If(clc_retainer_balance.HasValue = True, clc_retainer_balance, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_refund", SqlDbType.Decimal)).Value = If(clc_refund.HasValue = True, clc_refund, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_retainer", SqlDbType.Decimal)).Value = If(clc_retainer.HasValue = True, clc_retainer, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_payment", SqlDbType.Decimal)).Value = If(clc_payment.HasValue = True, clc_payment, DBNull.Value)
                .Parameters.Add(New SqlParameter("@clc_credit", SqlDbType.Decimal)).Value = If(clc_credit.HasValue = True, clc_credit, DBNull.Value)
                .Parameters.Add(New SqlParameter("@credit_amount", SqlDbType.Decimal)).Value = If(credit_amount.HasValue = True, credit_amount, DBNull.Value)
                .Parameters.Add(New SqlParameter("@retainer_amount", SqlDbType.Decimal)).Value = If(retainer_amount.HasValue = True, retainer_amount, DBNull.Value)

                ' Returning from inside the With and Try blocks still runs the Finally block, so
                ' _cmd is cleared after the insert.
                Return .ExecuteNonQuery()
            End With
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            _cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists one client's transaction items for a project between two dates. Each item's amount is
    ''' split into Payment, Credit, Retainer and Refund columns according to the item's trans_type
    ''' and the flags on its parent transaction_table row. Lock carries the item's
    ''' flag_exported_for_accounting.
    ''' </summary>
    Public Shared Function gf_GetProjectTransactions(ByVal projectId As Guid, _
                           ByVal olclientID As Integer, ByVal invoiceFromDate As DateTime, _
                           ByVal invoiceToDate As DateTime, _
                           ByVal _con As SqlConnection, _
                           ByVal _trn As SqlTransaction) As DataTable

        _cmd = _con.CreateCommand()

        Dim _ad As SqlDataAdapter
        Dim _dt As DataTable

        With _cmd
            ' Each CASE tries its branches in order and the first true one wins. Take a RETAINER
            ' item of 100 whose parent has flag_payment_from_retainer = 1 and whose
            ' flag_retainer_refund is NULL or 0: it shows Payment 100, Retainer -100, Refund 0.
            ' With flag_retainer_refund = 1 the same item shows Payment 0, Retainer -100, Refund
            ' 100. If the parent also has flag_payment_to_retainer = 1, Retainer becomes +100,
            ' because that branch comes first. An item with no parent row gets NULL t1 flags from
            ' the left join, so its RETAINER branches all fall to 0.
            .CommandText = "SELECT T.trans_id, T.transaction_item_id, T1.transaction_date, I.invoice_number, " + _
                    "T.notes, CASE WHEN upper(T.trans_type) = 'RETAINER' AND t1.flag_payment_from_retainer = 1 " + _
                    "AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount " + _
                    "WHEN upper(T.trans_type) = 'OVERPAYMENT' OR upper(T.trans_type) = 'PAYMENT' THEN T.amount " + _
                    "ELSE 0 END AS 'Payment', CASE WHEN T.trans_type = 'CREDIT' THEN T.amount ELSE 0 END AS 'Credit', " + _
                    " CASE " + _
                    "WHEN upper(T.trans_type) = 'RETAINER' AND t1.flag_payment_to_retainer = 1 THEN T.amount " + _
                    "WHEN upper(T.trans_type) = 'RETAINER' AND t1.flag_payment_from_retainer = 1 THEN T.amount * -1 " + _
                    "WHEN upper(T.trans_type) = 'RETAINER' AND (t1.flag_payment_from_retainer = 2 OR t1.flag_payment_from_retainer = 3) " + _
                    "THEN T.amount  ELSE 0 END AS 'Retainer', " + _
                    "CASE WHEN upper(T.trans_type) = 'REFUND' THEN T.amount " + _
                    "WHEN upper(T.trans_type) = 'RETAINER' AND T.flag_retainer_refund = 1 THEN T.amount ELSE 0 END AS 'Refund', " + _
                    " T.flag_exported_for_accounting  as  'Lock' " + _
                    "FROM transaction_items AS T LEFT OUTER JOIN [transaction_table] AS t1 ON T.trans_id = t1.trans_id " + _
                    "LEFT OUTER JOIN invoice AS I ON T.invoice_id = I.invoice_id " + _
                     "     WHERE " & _
                          "          T.project_id = @project_id AND " & _
                    "          T.ol_client_id = @ol_client_id   AND " & _
                    "    T.tran_item_date  BETWEEN @fromdate AND @todate order by t.create_date desc "


            .CommandType = System.Data.CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectId
            .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
            ' BETWEEN includes both ends. DateTime carries a time, so a to-date at midnight leaves
            ' out items dated later that same day. Rows come back newest create_date first.
            .Parameters.Add(New SqlParameter("@fromdate", SqlDbType.DateTime)).Value = invoiceFromDate
            .Parameters.Add(New SqlParameter("@todate", SqlDbType.DateTime)).Value = invoiceToDate
        End With
        ' The table name is only a label. Fill adds one column per selected alias, and
        ' invoice_number is NULL for items with no invoice because of the left join.
        _dt = New DataTable("project invoices")
        _ad = New SqlClient.SqlDataAdapter(_cmd)
        ' Fill opens a closed connection and closes it again afterwards. It leaves an already open
        ' connection, as one holding a transaction is, open. Unlike the insert functions, this one
        ' does not clear _cmd.
        _ad.Fill(_dt)

        Return _dt
    End Function

    ''' <summary>
    ''' Returns every column of the transaction_table rows whose trans_id matches. An unknown id
    ''' yields a table with columns but no rows, so callers must check Rows.Count before reading the
    ''' first row.
    ''' </summary>
    Public Shared Function gf_GetTransactionByID(ByVal transactionid As Guid, _
                     ByVal _con As SqlConnection, _
                     ByVal _trn As SqlTransaction) As DataTable

        _cmd = _con.CreateCommand()

        Dim _ad As SqlDataAdapter
        Dim _dt As DataTable

        With _cmd
            .CommandText = "SELECT * from  transaction_table     " & _
                           " WHERE trans_id=@transid  "


            .CommandType = System.Data.CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@transid", SqlDbType.UniqueIdentifier)).Value = transactionid
        End With
        _dt = New DataTable("Transaction")
        _ad = New SqlClient.SqlDataAdapter(_cmd)
        _ad.Fill(_dt)

        Return _dt
    End Function

    ''' <summary>
    ''' Updates a transaction_table row keyed on trans_id by passing the command, table name, column
    ''' list, key column and object to TypeHelper.gf_InitilizeUpdateCommand, then executing whatever
    ''' that helper leaves in the command.
    ''' </summary>
    Public Shared Function gf_UpdateTransaction(trans As Transaction, _
                                        ByVal _con As SqlConnection, _
                                        ByVal _trn As SqlTransaction) As Int16

        _cmd = _con.CreateCommand()
        _cmd.Transaction = _trn
        ' Comma-separated column names handed to the helper. The list includes the key column
        ' trans_id but leaves out trans_no and transfer_trans_id, both of which the INSERT writes.
        Dim _flags As String = "trans_id, project_id, contact_id, ol_client_id, create_date, modify_date, account_code, account_name, amount, flag_credit," & _
                                    " flag_exported_to_accounting, project_number, notes, flag_payment, flag_payment_to_retainer, flag_refund, flag_refund_retainer," & _
                                    " transaction_date, flag_retainer, last_bill_id, clc_refund, clc_retainer, clc_payment, clc_credit, modified_by_id, " & _
                                    "created_by_id, clc_contact_name, clc_project_number, clc_project_name, credit_amount, retainer_amount, " & _
                                    "temp_project_number, clc_transaction_type, flag_payment_from_retainer, clc_amount_remaining, clc_account_balance, clc_retainer_balance, qblinkid"


        TypeHelper.gf_InitilizeUpdateCommand(_cmd, "transaction_table", _flags, "trans_id", trans)


        ' The Integer row count is narrowed to Int16 on return, and a count above 32767 would
        ' throw an overflow. A result of 0 means no row had the object's trans_id.
        Return _cmd.ExecuteNonQuery()

    End Function
    ''' <summary>
    ''' Deletes the transaction_table row with the given trans_id inside the caller's transaction.
    ''' Returns the number of rows removed, 0 when none matched, narrowed to Int16 like the update.
    ''' </summary>
    Public Shared Function gf_Delete(ByVal trans_id As Guid, _
                                           ByVal _con As SqlConnection, _
                                           ByVal _trn As SqlTransaction) As Int16


        _cmd = _con.CreateCommand()
        _cmd.Transaction = _trn
        _cmd.CommandType = CommandType.Text
        _cmd.CommandText = "delete from transaction_table where trans_id=@trans_id"
        _cmd.Transaction = _trn
        _cmd.Parameters.Clear()
        _cmd.Parameters.Add(New SqlParameter("@trans_id", SqlDbType.UniqueIdentifier)).Value = trans_id

        Return _cmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Computes the next trans_no as one more than the largest in transaction_table, and isnull
    ''' makes an empty table give 1. The number is only read, never reserved. Two calls made before
    ''' an insert uses it return the same value, so fetch it once per insert and insert before
    ''' asking again.
    ''' </summary>
    Public Shared Function gf_GetNewTransactionNumber(ByVal _con As SqlConnection, _
                                            ByVal _trn As SqlTransaction) As Integer

        _cmd = _con.CreateCommand()
        _cmd.Transaction = _trn
        _cmd.CommandType = CommandType.Text
        _cmd.CommandText = "select isnull(max(trans_no),0)+1 from transaction_table"
        _cmd.Transaction = _trn
        _cmd.Parameters.Clear()

        ' ExecuteScalar returns the sum as an Object, and Integer.Parse takes it through its
        ' string form. This works because isnull guarantees a non-null integer result.
        Return Integer.Parse(_cmd.ExecuteScalar())
    End Function
End Class
