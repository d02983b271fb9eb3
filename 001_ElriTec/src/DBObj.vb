' Maps single rows of the invoice_defaults and account_code tables to objects whose fields also
' act as "set" markers: a field left in its empty state (no value, Guid.Empty or Nothing) is
' skipped when the row is written. Insert and Update each build a new SqlDataAdapter on the
' SqlConnection kept in the web session under "cnGlobal". A SqlCommandBuilder derives the write
' command, only the set fields are copied into a DataRow, and the row is pushed back. Delete
' passes a finished DELETE statement to SQLNative. The shared bill-rate lookup opens its own
' connection from SQLNative's connection string and returns a disconnected DataTable.
Imports system
Imports system.data
Imports system.web
Imports system.data.sqlclient
''' <summary>
''' Holds one invoice_defaults row; callers assign only the properties they want written, then call
''' Insert, or call Update with the row's id, and every field never assigned leaves its column
''' untouched.
''' </summary>
Public Class invoice_defaults
	''' <summary>
	''' The dataset, adapter and command builder are replaced on every Insert or Update call, so
	''' they only describe the most recent write.
	''' </summary>
	Private _ds_invoice_defaults As DataSet
	Private _da_invoice_defaults As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder
	''' <summary>
	''' Nullable value fields start with no value, and HasValue is what Insert and Update test to
	''' decide whether a column is written.
	''' </summary>
	Private _expense_markup As Nullable(Of Double)
	Private _billing_eff_target_prcnt As Nullable(Of Double)
	''' <summary>
	''' A Guid has no null state, so Guid.Empty is treated as "unset" and an empty Guid can never be
	''' written through this class.
	''' </summary>
	Private _invoice_defaults_id As Guid
	Private _ol_client_id As Nullable(Of Int32)
	Private _payment_terms_days As Guid
	Private _slips_require_approval As Nullable(Of Int32)
	Private _timer_round_to_minutes As Nullable(Of Int32)
	Private _expense_markup_use_percent As Nullable(Of Int32)
	Private _start_of_week_day_number As Nullable(Of Int32)
	Private _flag_show_header_footer As Nullable(Of Int32)
	Private _invoice_balance_due As Nullable(Of Int32)
	Private _flag_inv_incmplt_slips_time As Nullable(Of Int32)
	Private _flag_inv_incmplt_slips_expense As Nullable(Of Int32)
	Private _interest_terms_days As Nullable(Of Int32)
	Private _invoice_report As Guid
	Private _pref_invoice_output As Nullable(Of Int32)
	''' <summary>
	''' String fields use Nothing as "unset"; any string that has been assigned is written.
	''' </summary>
	Private _invoice_number As String
	Private _billing_period_timespan As String
	Private _invoice_output_method As String
	Private _invoices_path_pc As String
	Private _invoices_path_mac As String

	Public Property expense_markup As Double
		Get
			' The getter converts the Nullable to a plain Double, so reading it before it is
			' assigned throws InvalidOperationException instead of returning 0; the same applies
			' to every Nullable-backed property in both classes.
			Return _expense_markup
		End Get
		Set (value As Double)
			_expense_markup = value
		End Set
	End Property

	Public Property billing_eff_target_prcnt As Double
		Get
			Return _billing_eff_target_prcnt
		End Get
		Set (value As Double)
			_billing_eff_target_prcnt = value
		End Set
	End Property

	Public Property invoice_defaults_id As Guid
		Get
			Return _invoice_defaults_id
		End Get
		Set (value As Guid)
			_invoice_defaults_id = value
		End Set
	End Property

	Public Property ol_client_id As Int32
		Get
			Return _ol_client_id
		End Get
		Set (value As Int32)
			_ol_client_id = value
		End Set
	End Property

	Public Property payment_terms_days As Guid
		Get
			Return _payment_terms_days
		End Get
		Set (value As Guid)
			_payment_terms_days = value
		End Set
	End Property

	Public Property slips_require_approval As Int32
		Get
			Return _slips_require_approval
		End Get
		Set (value As Int32)
			_slips_require_approval = value
		End Set
	End Property

	Public Property timer_round_to_minutes As Int32
		Get
			Return _timer_round_to_minutes
		End Get
		Set (value As Int32)
			_timer_round_to_minutes = value
		End Set
	End Property

	Public Property expense_markup_use_percent As Int32
		Get
			Return _expense_markup_use_percent
		End Get
		Set (value As Int32)
			_expense_markup_use_percent = value
		End Set
	End Property

	Public Property start_of_week_day_number As Int32
		Get
			Return _start_of_week_day_number
		End Get
		Set (value As Int32)
			_start_of_week_day_number = value
		End Set
	End Property

	Public Property flag_show_header_footer As Int32
		Get
			Return _flag_show_header_footer
		End Get
		Set (value As Int32)
			_flag_show_header_footer = value
		End Set
	End Property

	Public Property invoice_balance_due As Int32
		Get
			Return _invoice_balance_due
		End Get
		Set (value As Int32)
			_invoice_balance_due = value
		End Set
	End Property

	Public Property flag_inv_incmplt_slips_time As Int32
		Get
			Return _flag_inv_incmplt_slips_time
		End Get
		Set (value As Int32)
			_flag_inv_incmplt_slips_time = value
		End Set
	End Property

	Public Property flag_inv_incmplt_slips_expense As Int32
		Get
			Return _flag_inv_incmplt_slips_expense
		End Get
		Set (value As Int32)
			_flag_inv_incmplt_slips_expense = value
		End Set
	End Property

	Public Property interest_terms_days As Int32
		Get
			Return _interest_terms_days
		End Get
		Set (value As Int32)
			_interest_terms_days = value
		End Set
	End Property

	Public Property invoice_report As Guid
		Get
			Return _invoice_report
		End Get
		Set (value As Guid)
			_invoice_report = value
		End Set
	End Property

	Public Property pref_invoice_output As Int32
		Get
			Return _pref_invoice_output
		End Get
		Set (value As Int32)
			_pref_invoice_output = value
		End Set
	End Property

	Public Property invoice_number As String
		Get
			Return _invoice_number
		End Get
		Set (value As String)
			_invoice_number = value
		End Set
	End Property

	Public Property billing_period_timespan() As String
		Get
			Return _billing_period_timespan
		End Get
		Set (ByVal Value As String)
			_billing_period_timespan = Value
		End Set
	End Property

	Public Property invoice_output_method() As String
		Get
			Return _invoice_output_method
		End Get
		Set (ByVal Value As String)
			_invoice_output_method = Value
		End Set
	End Property
	
	Public Property invoices_path_pc() As String
		Get
			Return _invoices_path_pc
		End Get
		Set (ByVal Value As String)
			_invoices_path_pc = Value
		End Set
	End Property

	Public Property invoices_path_mac() As String
		Get
			Return _invoices_path_mac
		End Get
		Set (ByVal Value As String)
			_invoices_path_mac = Value
		End Set
	End Property

	''' <summary>
	''' After this reset a new instance writes nothing until properties are assigned.
	''' </summary>
	Public Sub New()
		fpSetVariableToNothing()
	End Sub

	''' <summary>
	''' Puts every field into the unset state the write methods test for: Nullable fields lose their
	''' value, Guid fields become Guid.Empty and strings become Nothing.
	''' </summary>
	Private Sub fpSetVariableToNothing() 'Sets variables to nothing
		_expense_markup = Nothing
		_billing_eff_target_prcnt = Nothing
		_invoice_defaults_id = Nothing
		_ol_client_id = Nothing
		_payment_terms_days = Nothing
		_slips_require_approval = Nothing
		_timer_round_to_minutes = Nothing
		_expense_markup_use_percent = Nothing
		_start_of_week_day_number = Nothing
		_flag_show_header_footer = Nothing
		_invoice_balance_due = Nothing
		_flag_inv_incmplt_slips_time = Nothing
		_flag_inv_incmplt_slips_expense = Nothing
		_interest_terms_days = Nothing
		_invoice_report = Nothing
		_pref_invoice_output = Nothing
		_invoice_number = Nothing
		_billing_period_timespan = Nothing
		_invoice_output_method = Nothing
		_invoices_path_pc = Nothing
		_invoices_path_mac = Nothing
End Sub
'Inserts a new row in the database
	Public Function Insert() as boolean
		' The 1=2 filter never matches, so Fill returns the table's columns with zero rows. That
		' schema is what NewRow copies and what the command builder reads to produce an INSERT.
		' The session entry must hold a SqlConnection, or the CType fails.
		_da_invoice_defaults = New SqlDataAdapter( _
			"SELECT * FROM invoice_defaults WHERE 1=2;", _
			CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_invoice_defaults = New DataSet()
		' Fill opens the connection if it is closed and restores that state afterwards, so the
		' session connection may be stored closed.
		_da_invoice_defaults.Fill(_ds_invoice_defaults)
		' Creating the builder attaches it to the adapter, which is how the adapter's Update gets
		' an INSERT command without one being written here; it has to exist before Update runs.
		_cmdBuilder = New SqlCommandBuilder(_da_invoice_defaults)
		Dim newRow As DataRow
		' The new row holds DBNull in every column until a value is assigned, so each skipped
		' field stays DBNull in the inserted row.
		newRow = _ds_invoice_defaults.Tables(0).NewRow()
		newRow.BeginEdit()
		If _expense_markup.HasValue Then newRow("expense_markup") = _expense_markup
		If _billing_eff_target_prcnt.HasValue Then newRow("billing_eff_target_prcnt") = _billing_eff_target_prcnt
		' Comparing a Guid with Nothing compares it with Guid.Empty, so the id column is left out
		' when no id was assigned.
		If _invoice_defaults_id <> Nothing Then newRow("invoice_defaults_id") = _invoice_defaults_id
		If _ol_client_id.HasValue Then newRow("ol_client_id") = _ol_client_id
		If _payment_terms_days <> Nothing Then newRow("payment_terms_days") = _payment_terms_days
		If _slips_require_approval.HasValue Then newRow("slips_require_approval") = _slips_require_approval
		If _timer_round_to_minutes.HasValue Then newRow("timer_round_to_minutes") = _timer_round_to_minutes
		If _expense_markup_use_percent.HasValue Then newRow("expense_markup_use_percent") = _expense_markup_use_percent
		If _start_of_week_day_number.HasValue Then newRow("start_of_week_day_number") = _start_of_week_day_number
		If _flag_show_header_footer.HasValue Then newRow("flag_show_header_footer") = _flag_show_header_footer
		If _invoice_balance_due.HasValue Then newRow("invoice_balance_due") = _invoice_balance_due
		If _flag_inv_incmplt_slips_time.HasValue Then newRow("flag_inv_incmplt_slips_time") = _flag_inv_incmplt_slips_time
		If _flag_inv_incmplt_slips_expense.HasValue Then newRow("flag_inv_incmplt_slips_expense") = _flag_inv_incmplt_slips_expense
		If _interest_terms_days.HasValue Then newRow("interest_terms_days") = _interest_terms_days
		If _invoice_report <> Nothing Then newRow("invoice_report") = _invoice_report
		If _pref_invoice_output.HasValue Then newRow("pref_invoice_output") = _pref_invoice_output
        ' Strings are tested with IsNot instead of HasValue because String is a reference type,
        ' not a Nullable.
        If _invoice_number IsNot Nothing Then newRow("invoice_number") = _invoice_number
        If _billing_period_timespan IsNot Nothing Then newRow("billing_period_timespan") = _billing_period_timespan
		If _invoice_output_method IsNot Nothing Then newRow("invoice_output_method") = _invoice_output_method
		If _invoices_path_pc IsNot Nothing Then newRow("invoices_path_pc") = _invoices_path_pc
		If _invoices_path_mac IsNot Nothing Then newRow("invoices_path_mac") = _invoices_path_mac

		newRow.EndEdit()
		' The row has to be added to the table first, because the adapter only writes rows whose
		' state is Added, Modified or Deleted.
		_ds_invoice_defaults.Tables(0).Rows.Add(newRow)
		' Runs the generated INSERT for the one added row. Database errors surface as exceptions,
		' so the True below only means no exception was raised.
		_da_invoice_defaults.Update(_ds_invoice_defaults)
		Return True
	End Function

	''' <summary>
	''' Loads the row whose key equals p_id, overwrites only the columns whose fields are set, and
	''' writes the row back. It returns False when no row has that id and True otherwise.
	''' </summary>
	Public Function Update(byVal p_id as Guid) as boolean
		_da_invoice_defaults = New SqlDataAdapter( _
			"SELECT * FROM invoice_defaults WHERE invoice_defaults_id = '" & p_id.ToString & "';", _
			CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_invoice_defaults = New DataSet()
		_da_invoice_defaults.Fill(_ds_invoice_defaults)
		' The builder can only generate an UPDATE if the SELECT returns a primary key or unique
		' column; without one, the Update call below throws.
		_cmdBuilder = New SqlCommandBuilder(_da_invoice_defaults)
		' This check runs before any row is touched, so a missing id returns False without writing
		' anything.
		If _ds_invoice_defaults.Tables(0).Rows.Count = 0 Then
			Return False
		End If
		Dim editRow As DataRow
		' Only the first returned row is edited.
		editRow = _ds_invoice_defaults.Tables(0).Rows(0)
		editRow.BeginEdit()
		If _expense_markup.HasValue Then editRow("expense_markup") = _expense_markup
		If _billing_eff_target_prcnt.HasValue Then editRow("billing_eff_target_prcnt") = _billing_eff_target_prcnt
		' Because a set id is also written, assigning an invoice_defaults_id that differs from
		' p_id changes the stored key of the row that p_id found.
		If _invoice_defaults_id <> Nothing Then editRow("invoice_defaults_id") = _invoice_defaults_id
		If _ol_client_id.HasValue Then editRow("ol_client_id") = _ol_client_id
		If _payment_terms_days <> Nothing Then editRow("payment_terms_days") = _payment_terms_days
		If _slips_require_approval.HasValue Then editRow("slips_require_approval") = _slips_require_approval
		If _timer_round_to_minutes.HasValue Then editRow("timer_round_to_minutes") = _timer_round_to_minutes
		If _expense_markup_use_percent.HasValue Then editRow("expense_markup_use_percent") = _expense_markup_use_percent
		If _start_of_week_day_number.HasValue Then editRow("start_of_week_day_number") = _start_of_week_day_number
		If _flag_show_header_footer.HasValue Then editRow("flag_show_header_footer") = _flag_show_header_footer
		If _invoice_balance_due.HasValue Then editRow("invoice_balance_due") = _invoice_balance_due
		If _flag_inv_incmplt_slips_time.HasValue Then editRow("flag_inv_incmplt_slips_time") = _flag_inv_incmplt_slips_time
		If _flag_inv_incmplt_slips_expense.HasValue Then editRow("flag_inv_incmplt_slips_expense") = _flag_inv_incmplt_slips_expense
		If _interest_terms_days.HasValue Then editRow("interest_terms_days") = _interest_terms_days
		If _invoice_report <> Nothing Then editRow("invoice_report") = _invoice_report
		If _pref_invoice_output.HasValue Then editRow("pref_invoice_output") = _pref_invoice_output
        ' Example: with only invoice_number assigned, that column changes and every other stored
        ' value stays as loaded.
        If _invoice_number IsNot Nothing Then editRow("invoice_number") = _invoice_number
        If _billing_period_timespan IsNot Nothing Then editRow("billing_period_timespan") = _billing_period_timespan
		If _invoice_output_method IsNot Nothing Then editRow("invoice_output_method") = _invoice_output_method
		If _invoices_path_pc IsNot Nothing Then editRow("invoices_path_pc") = _invoices_path_pc
		If _invoices_path_mac IsNot Nothing  Then editRow("invoices_path_mac") = _invoices_path_mac
		editRow.EndEdit()

		' The generated UPDATE matches the row on its values as loaded by Fill, so if another
		' writer changed the row in between, this throws DBConcurrencyException.
		_da_invoice_defaults.Update(_ds_invoice_defaults)
		Return True
	End Function

	''' <summary>
	''' Removes the row with key p_id through SQLNative and returns whatever ExecuteSql reports,
	''' unlike Insert and Update, which return True on any completed write.
	''' </summary>
	Public Function Delete(ByVal p_id As Guid) As Boolean
		Dim strSql As String
		strSql = "DELETE FROM invoice_defaults WHERE invoice_defaults_id = '" &p_id.ToString & "';"

		Dim oSql As SQLNative
		oSql = New SQLNative
		Return oSql.ExecuteSql(strSql, False) 
		
	End Function
End Class

''' <summary>
''' Follows the same set-field pattern for account_code rows, and adds a shared lookup that reads
''' one code's pricing columns without an instance or the session connection.
''' </summary>
Public Class account_code
	Private _ds_account_code As DataSet
	Private _da_account_code As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder
	''' <summary>
	''' Even the DateTime field is Nullable, so modify_date is written only after it is assigned.
	''' </summary>
	Private _modify_date As Nullable(Of DateTime)
	Private _default_amount As Nullable(Of Double)
	Private _cost_rate As Nullable(Of Double)
	Private _account_code_id As Guid
	Private _ol_client_id As Nullable(Of Int32)
	Private _default_quantity As Nullable(Of Int32)
	Private _mark_up As Nullable(Of Int32)
	Private _emp_reimbursable As Nullable(Of Int32)
	Private _account_type As String
	Private _name As String
	Private _code As String
	Private _qblinkid As String

	Public Property modify_date As DateTime
		Get
			Return _modify_date
		End Get
		Set (value As DateTime)
			_modify_date = value
		End Set
	End Property

	Public Property default_amount As Double
		Get
			Return _default_amount
		End Get
		Set (value As Double)
			_default_amount = value
		End Set
	End Property

	Public Property cost_rate As Double
		Get
			Return _cost_rate
		End Get
		Set (value As Double)
			_cost_rate = value
		End Set
	End Property

	Public Property account_code_id As Guid
		Get
			Return _account_code_id
		End Get
		Set (value As Guid)
			_account_code_id = value
		End Set
	End Property

	Public Property ol_client_id As Int32
		Get
			Return _ol_client_id
		End Get
		Set (value As Int32)
			_ol_client_id = value
		End Set
	End Property

	Public Property default_quantity As Int32
		Get
			Return _default_quantity
		End Get
		Set (value As Int32)
			_default_quantity = value
		End Set
	End Property

	Public Property mark_up As Int32
		Get
			Return _mark_up
		End Get
		Set (value As Int32)
			_mark_up = value
		End Set
	End Property

	Public Property emp_reimbursable As Int32
		Get
			Return _emp_reimbursable
		End Get
		Set (value As Int32)
			_emp_reimbursable = value
		End Set
	End Property

	Public Property account_type As String
		Get
			Return _account_type
		End Get
		Set (value As String)
			_account_type = value
		End Set
	End Property

	Public Property name As String
		Get
			Return _name
		End Get
		Set (value As String)
			_name = value
		End Set
	End Property

	Public Property code As String
		Get
			Return _code
		End Get
		Set (value As String)
			_code = value
		End Set
	End Property

	Public Property qblinkid As String
		Get
			Return _qblinkid
		End Get
		Set (value As String)
			_qblinkid = value
		End Set
	End Property

	Public Sub New()
		fpSetVariableToNothing()
	End Sub

	''' <summary>
	''' Same unset states as in invoice_defaults; account_code_id becomes Guid.Empty.
	''' </summary>
	Private Sub fpSetVariableToNothing() 'Sets variables to nothing
		_modify_date = Nothing
		_default_amount = Nothing
		_cost_rate = Nothing
		_account_code_id = Nothing
		_ol_client_id = Nothing
		_default_quantity = Nothing
		_mark_up = Nothing
		_emp_reimbursable = Nothing
		_account_type = Nothing
		_name = Nothing
		_code = Nothing
		_qblinkid = Nothing
End Sub
'Inserts a new row in the database
	Public Function Insert() as boolean
		' A schema-only select, as in invoice_defaults.Insert, so the new row gets the
		' account_code columns and no data.
		_da_account_code = New SqlDataAdapter( _
			"SELECT * FROM account_code WHERE 1=2;", _
			CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_account_code = New DataSet()
		_da_account_code.Fill(_ds_account_code)
		_cmdBuilder = New SqlCommandBuilder(_da_account_code)
		Dim newRow As DataRow
		newRow = _ds_account_code.Tables(0).NewRow()
		newRow.BeginEdit()
		If _modify_date.HasValue Then newRow("modify_date") = _modify_date
		If _default_amount.HasValue Then newRow("default_amount") = _default_amount
		If _cost_rate.HasValue Then newRow("cost_rate") = _cost_rate
		' Without an assigned id, account_code_id stays DBNull in the new row.
		If _account_code_id <> Nothing Then newRow("account_code_id") = _account_code_id
		If _ol_client_id.HasValue Then newRow("ol_client_id") = _ol_client_id
		If _default_quantity.HasValue Then newRow("default_quantity") = _default_quantity
		If _mark_up.HasValue Then newRow("mark_up") = _mark_up
		If _emp_reimbursable.HasValue Then newRow("emp_reimbursable") = _emp_reimbursable
		If _account_type IsNot Nothing Then newRow("account_type") = _account_type
		If _name IsNot Nothing Then newRow("name") = _name
		If _code IsNot Nothing Then newRow("code") = _code
		If _qblinkid IsNot Nothing Then newRow("qblinkid") = _qblinkid

		newRow.EndEdit()
		_ds_account_code.Tables(0).Rows.Add(newRow)
		' Failures come out as exceptions from this call, so the following True reports only that
		' it completed.
		_da_account_code.Update(_ds_account_code)
		Return True
	End Function

	''' <summary>
	''' Returns False when no account_code row has the id p_id. Otherwise it overwrites only the
	''' assigned columns of that row and returns True.
	''' </summary>
	Public Function Update(byVal p_id as Guid) as boolean
		_da_account_code = New SqlDataAdapter( _
			"SELECT * FROM account_code WHERE account_code_id = '" & p_id.ToString & "';", _
			CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_account_code = New DataSet()
		_da_account_code.Fill(_ds_account_code)
		_cmdBuilder = New SqlCommandBuilder(_da_account_code)
		If _ds_account_code.Tables(0).Rows.Count = 0 Then
			Return False
		End If
		Dim editRow As DataRow
		editRow = _ds_account_code.Tables(0).Rows(0)
		editRow.BeginEdit()
		If _modify_date.HasValue Then editRow("modify_date") = _modify_date
		If _default_amount.HasValue Then editRow("default_amount") = _default_amount
		If _cost_rate.HasValue Then editRow("cost_rate") = _cost_rate
		' As in invoice_defaults, a set account_code_id that differs from p_id rewrites the key of
		' the matched row.
		If _account_code_id <> Nothing Then editRow("account_code_id") = _account_code_id
		If _ol_client_id.HasValue Then editRow("ol_client_id") = _ol_client_id
		If _default_quantity.HasValue Then editRow("default_quantity") = _default_quantity
		If _mark_up.HasValue Then editRow("mark_up") = _mark_up
		If _emp_reimbursable.HasValue Then editRow("emp_reimbursable") = _emp_reimbursable
		If _account_type IsNot Nothing Then editRow("account_type") = _account_type
		If _name IsNot Nothing Then editRow("name") = _name
		If _code IsNot Nothing Then editRow("code") = _code
		If _qblinkid IsNot Nothing  Then editRow("qblinkid") = _qblinkid
		editRow.EndEdit()

		' Uses the same optimistic match on loaded values, so a concurrent change to the row makes
		' this throw.
		_da_account_code.Update(_ds_account_code)
		Return True
	End Function

	''' <summary>
	''' Deletes by key through SQLNative; the return value comes from ExecuteSql.
	''' </summary>
	Public Function Delete(ByVal p_id As Guid) As Boolean
		Dim strSql As String
		strSql = "DELETE FROM account_code WHERE account_code_id = '" &p_id.ToString & "';"

		Dim oSql As SQLNative
		oSql = New SQLNative
		Return oSql.ExecuteSql(strSql, False) 
		
	End Function

    ''' <summary>
    ''' Returns a table holding the pricing columns of one account code. It has zero rows when the
    ''' id is not found. Otherwise, NULL amounts, quantity and cost rate come back as 0, while
    ''' mark_up and emp_reimbursable are returned as stored and may be DBNull.
    ''' </summary>
    Public Shared Function gf_GetAccountCodeBillRate(ByVal account_code_id As Guid) As DataTable

        Dim oSql As New SQLNative
        Dim dt As DataTable
        'DbObj table functions load table within a "using" connection, and return it
        Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(oSql.ConnectionString)
            ' A newly constructed connection is closed, so this opens it, and the Using block
            ' disposes it when the function returns.
            If Not (conn.State = ConnectionState.Open) Then
                Call conn.Open()
            End If
            Dim cmd As SqlClient.SqlCommand = conn.CreateCommand
            With cmd
                ' Example: a row with default_amount NULL, default_quantity 3 and cost_rate NULL
                ' comes back as 0, 3 and 0, so callers can read those three columns without DBNull
                ' checks.
                .CommandText = "SELECT isnull(default_amount,0) as default_amount, isnull(default_quantity,0) as default_quantity, mark_up, emp_reimbursable, isnull(cost_rate,0) as cost_rate FROM account_code WHERE account_code_id = @account_code_id"
                .CommandType = Data.CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                ' The id is passed as a typed uniqueidentifier parameter rather than concatenated
                ' into the command text.
                .Parameters.Add(New SqlClient.SqlParameter("@account_code_id", SqlDbType.UniqueIdentifier)).Value = account_code_id

            End With
            dt = New DataTable("account_code")
            Dim da As New SqlClient.SqlDataAdapter(cmd)
            ' Fill finds the connection already open and leaves it open. The DataTable keeps its
            ' rows after the connection is disposed.
            da.Fill(dt)
            ' Returning inside Using still disposes the connection before the caller gets the
            ' table.
            Return dt
        End Using

    End Function
End Class
