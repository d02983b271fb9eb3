''' <summary>
''' Holds one row of the project_bill table as a set of properties and writes it to SQL Server or
''' removes it. Callers fill the properties, then call Insert_project_bill to add a row or
''' Update_project_bill with a key to change an existing one. Both load the table through a
''' SqlDataAdapter on the connection kept in the web session, copy only the properties that carry a
''' value, and let a SqlCommandBuilder generate the write. Nullable types, together with tests
''' against Nothing for Guids and strings, are how the class tells an unset value from one to be
''' saved. Delete_project_bill removes a row by key, and the shared gf_GetProjectTaxDetail reads the
''' rows for a project over its own connection without touching instance state.
''' </summary>
Public Class project_bill
#Region "private variable from project_bill table"
    ''' <summary>
    ''' The key is a plain Guid rather than a nullable one, so an unset key is the type's default
    ''' value, and Insert and Update skip it by comparing with Nothing.
    ''' </summary>
    Private _project_bill_id As Guid
    Private _project_id As Guid
    ''' <summary>
    ''' Most columns use Nullable types, so a property that is never assigned has no value and its
    ''' column is left out of the insert or update rather than written as zero.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Int16)
    Private _charge_status As String
    ''' <summary>
    ''' Flags are nullable Int16 values passed to the row as they are; the class gives their numbers
    ''' no meaning.
    ''' </summary>
    Private _flag_compound_interest As Nullable(Of Int16)
    Private _interest_rate As Nullable(Of Double)
    ''' <summary>
    ''' interest_terms and payment_terms are nullable Guids; when they hold no value, Update writes
    ''' Guid.Empty into these two columns, while Insert leaves them unset.
    ''' </summary>
    Private _interest_terms As Nullable(Of Guid)
    Private _last_invoice_amount As Nullable(Of Double)
    ''' <summary>
    ''' Written only when set, so neither Insert nor Update ever stores a default date for a missing
    ''' value.
    ''' </summary>
    Private _last_invoice_date As Nullable(Of DateTime)
    ''' <summary>
    ''' String fields use Nothing for unset; Insert also treats an empty string as unset, while
    ''' Update does so for only some of its string columns.
    ''' </summary>
    Private _last_invoice_no As String
    Private _payment_terms As Nullable(Of Guid)
    Private _previous_balance As Nullable(Of Double)
    Private _project_balance_adjustment As Nullable(Of Double)
    Private _invoice_method As String
    Private _flag_cap As Nullable(Of Int16)
    Private _hourly_cap_amount As Nullable(Of Double)
    Private _adjustment_type As Nullable(Of Int16)
    Private _adjustment_by As Nullable(Of Int16)
    Private _adjustment_amount As Nullable(Of Double)
    Private _adjustment_apply_to As Nullable(Of Int16)
    Private _adjustment_description As String
    Private _expense_markup_by As Nullable(Of Int16)
    Private _expense_markup_amount As Nullable(Of Double)
    Private _show_optional_report As Nullable(Of Int16)
    Private _flag_include_statement As Nullable(Of Int16)
    Private _flag_show_retainer As Nullable(Of Int16)
    ''' <summary>
    ''' Unlike interest_terms and payment_terms, this Guid is not nullable, so the only way to tell
    ''' it is unset is to compare it with the default Guid, and an update can never clear it.
    ''' </summary>
    Private _invoice_report As Guid
    Private _invoice_message As String
    Private _invoice_title As String
    Private _flag_invoice_msg_top As Nullable(Of Int16)
    Private _tax_rate1 As Nullable(Of Double)
    Private _tax_rate2 As Nullable(Of Double)
    Private _unit_cost_size As Nullable(Of Double)
    Private _unit_cost_rate As Nullable(Of Double)
    Private _unit_cost_units As String
    Private _tax_method As String
    Private _tax_rate_time As Nullable(Of Double)
    Private _tax_rate_exp As Nullable(Of Double)
    Private _flag_invoice_time As Nullable(Of Int16)
    Private _flag_invoice_time_showrate As Nullable(Of Int16)
    Private _flag_invoice_exp As Nullable(Of Int16)
    Private _flag_invoice_time_showhrs As Nullable(Of Int16)
    Private _invoice_time_method As Nullable(Of Int16)
    Private _invoice_exp_method As Nullable(Of Int16)
    Private _invoice_summarize_by As Nullable(Of Int16)
    Private _flag_invoice_exp_qtyrate As Nullable(Of Int16)
    Private _flag_show_fee_calc As Nullable(Of Int16)
    Private _invoice_balance_due As Nullable(Of Int16)
    Private _dsedpe_rate As Nullable(Of Double)
    Private _dsedpe_type As String
    Private _poc_value As Nullable(Of Double)
    Private _poc_percent As Nullable(Of Double)
    Private _poc_fees_clc As Nullable(Of Double)
    Private _invoice_output As Nullable(Of Int16)
    Private _Flag_Show_Task As Nullable(Of Int16)
#End Region
    ''' <summary>
    ''' Insert_project_bill and Update_project_bill share the dataset, adapter and command builder;
    ''' each call replaces all three, so they hold only the state of the latest call.
    ''' </summary>
    Private _ds_project_bill As DataSet
    ''' <summary>
    ''' The adapter is built around the SELECT of the latest call. Its connection is taken from the
    ''' session and is neither opened explicitly nor disposed in this class.
    ''' </summary>
    Private _da_project_bill As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' The builder derives the adapter's INSERT or UPDATE command from that SELECT; to generate an
    ''' UPDATE, the loaded table must carry a key or unique column.
    ''' </summary>
    Private _cmdBuilder As System.Data.SqlClient.SqlCommandBuilder
#Region "public variable from project_bill table"
    ''' <summary>
    ''' Every property is a plain pass-through to its field with no checks; ranges and meanings are
    ''' left to callers and the database.
    ''' </summary>
    Public Property project_bill_id() As Guid
        Get
            Return _project_bill_id
        End Get
        Set(ByVal value As Guid)
            _project_bill_id = value
        End Set
    End Property
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As Guid)
            _project_id = value
        End Set
    End Property
    Public Property ol_client_id() As Nullable(Of Int16)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _ol_client_id = value
        End Set
    End Property
    Public Property charge_status() As String
        Get
            Return _charge_status
        End Get
        Set(ByVal value As String)
            _charge_status = value
        End Set
    End Property
    Public Property flag_compound_interest() As Nullable(Of Int16)
        Get
            Return _flag_compound_interest
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_compound_interest = value
        End Set
    End Property
    Public Property interest_rate() As Nullable(Of Double)
        Get
            Return _interest_rate
        End Get
        Set(ByVal value As Nullable(Of Double))
            _interest_rate = value
        End Set
    End Property
    Public Property interest_terms() As Nullable(Of Guid)
        Get
            Return _interest_terms
        End Get
        Set(ByVal value As Nullable(Of Guid))
            _interest_terms = value
        End Set
    End Property
    Public Property last_invoice_amount() As Nullable(Of Double)
        Get
            Return _last_invoice_amount
        End Get
        Set(ByVal value As Nullable(Of Double))
            _last_invoice_amount = value
        End Set
    End Property
    Public Property last_invoice_date() As Nullable(Of DateTime)
        Get
            Return _last_invoice_date
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _last_invoice_date = value
        End Set
    End Property
    Public Property last_invoice_no() As String
        Get
            Return _last_invoice_no
        End Get
        Set(ByVal value As String)
            _last_invoice_no = value
        End Set
    End Property
    Public Property payment_terms() As Nullable(Of Guid)
        Get
            Return _payment_terms
        End Get
        Set(ByVal value As Nullable(Of Guid))
            _payment_terms = value
        End Set
    End Property
    Public Property previous_balance() As Nullable(Of Double)
        Get
            Return _previous_balance
        End Get
        Set(ByVal value As Nullable(Of Double))
            _previous_balance = value
        End Set
    End Property
    Public Property project_balance_adjustment() As Nullable(Of Double)
        Get
            Return _project_balance_adjustment
        End Get
        Set(ByVal value As Nullable(Of Double))
            _project_balance_adjustment = value
        End Set
    End Property
    Public Property invoice_method() As String
        Get
            Return _invoice_method
        End Get
        Set(ByVal value As String)
            _invoice_method = value
        End Set
    End Property
    Public Property flag_cap() As Nullable(Of Int16)
        Get
            Return _flag_cap
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_cap = value
        End Set
    End Property
    Public Property hourly_cap_amount() As Nullable(Of Double)
        Get
            Return _hourly_cap_amount
        End Get
        Set(ByVal value As Nullable(Of Double))
            _hourly_cap_amount = value
        End Set
    End Property
    Public Property adjustment_type() As Nullable(Of Int16)
        Get
            Return _adjustment_type
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _adjustment_type = value
        End Set
    End Property
    Public Property adjustment_by() As Nullable(Of Int16)
        Get
            Return _adjustment_by
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _adjustment_by = value
        End Set
    End Property
    Public Property adjustment_amount() As Nullable(Of Double)
        Get
            Return _adjustment_amount
        End Get
        Set(ByVal value As Nullable(Of Double))
            _adjustment_amount = value
        End Set
    End Property
    Public Property adjustment_apply_to() As Nullable(Of Int16)
        Get
            Return _adjustment_apply_to
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _adjustment_apply_to = value
        End Set
    End Property
    Public Property adjustment_description() As String
        Get
            Return _adjustment_description
        End Get
        Set(ByVal value As String)
            _adjustment_description = value
        End Set
    End Property
    Public Property expense_markup_by() As Nullable(Of Int16)
        Get
            Return _expense_markup_by
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _expense_markup_by = value
        End Set
    End Property
    Public Property expense_markup_amount() As Nullable(Of Double)
        Get
            Return _expense_markup_amount
        End Get
        Set(ByVal value As Nullable(Of Double))
            _expense_markup_amount = value
        End Set
    End Property
    Public Property show_optional_report() As Nullable(Of Int16)
        Get
            Return _show_optional_report
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _show_optional_report = value
        End Set
    End Property
    Public Property flag_include_statement() As Nullable(Of Int16)
        Get
            Return _flag_include_statement
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_include_statement = value
        End Set
    End Property
    Public Property flag_show_retainer() As Nullable(Of Int16)
        Get
            Return _flag_show_retainer
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_show_retainer = value
        End Set
    End Property
    Public Property invoice_report() As Guid
        Get
            Return _invoice_report
        End Get
        Set(ByVal value As Guid)
            _invoice_report = value
        End Set
    End Property
    Public Property invoice_message() As String
        Get
            Return _invoice_message
        End Get
        Set(ByVal value As String)
            _invoice_message = value
        End Set
    End Property
    Public Property invoice_title() As String
        Get
            Return _invoice_title
        End Get
        Set(ByVal value As String)
            _invoice_title = value
        End Set
    End Property
    Public Property flag_invoice_msg_top() As Nullable(Of Int16)
        Get
            Return _flag_invoice_msg_top
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_invoice_msg_top = value
        End Set
    End Property
    Public Property tax_rate1() As Nullable(Of Double)
        Get
            Return _tax_rate1
        End Get
        Set(ByVal value As Nullable(Of Double))
            _tax_rate1 = value
        End Set
    End Property
    Public Property tax_rate2() As Nullable(Of Double)
        Get
            Return _tax_rate2
        End Get
        Set(ByVal value As Nullable(Of Double))
            _tax_rate2 = value
        End Set
    End Property
    Public Property unit_cost_size() As Nullable(Of Double)
        Get
            Return _unit_cost_size
        End Get
        Set(ByVal value As Nullable(Of Double))
            _unit_cost_size = value
        End Set
    End Property
    Public Property unit_cost_rate() As Nullable(Of Double)
        Get
            Return _unit_cost_rate
        End Get
        Set(ByVal value As Nullable(Of Double))
            _unit_cost_rate = value
        End Set
    End Property
    Public Property unit_cost_units() As String
        Get
            Return _unit_cost_units
        End Get
        Set(ByVal value As String)
            _unit_cost_units = value
        End Set
    End Property
    Public Property tax_method() As String
        Get
            Return _tax_method
        End Get
        Set(ByVal value As String)
            _tax_method = value
        End Set
    End Property
    Public Property tax_rate_time() As Nullable(Of Double)
        Get
            Return _tax_rate_time
        End Get
        Set(ByVal value As Nullable(Of Double))
            _tax_rate_time = value
        End Set
    End Property
    Public Property tax_rate_exp() As Nullable(Of Double)
        Get
            Return _tax_rate_exp
        End Get
        Set(ByVal value As Nullable(Of Double))
            _tax_rate_exp = value
        End Set
    End Property
    Public Property flag_invoice_time() As Nullable(Of Int16)
        Get
            Return _flag_invoice_time
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_invoice_time = value
        End Set
    End Property
    Public Property flag_invoice_time_showrate() As Nullable(Of Int16)
        Get
            Return _flag_invoice_time_showrate
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_invoice_time_showrate = value
        End Set
    End Property
    Public Property flag_invoice_exp() As Nullable(Of Int16)
        Get
            Return _flag_invoice_exp
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_invoice_exp = value
        End Set
    End Property
    Public Property flag_invoice_time_showhrs() As Nullable(Of Int16)
        Get
            Return _flag_invoice_time_showhrs
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_invoice_time_showhrs = value
        End Set
    End Property
    Public Property invoice_time_method() As Nullable(Of Int16)
        Get
            Return _invoice_time_method
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _invoice_time_method = value
        End Set
    End Property
    Public Property invoice_exp_method() As Nullable(Of Int16)
        Get
            Return _invoice_exp_method
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _invoice_exp_method = value
        End Set
    End Property
    Public Property invoice_summarize_by() As Nullable(Of Int16)
        Get
            Return _invoice_summarize_by
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _invoice_summarize_by = value
        End Set
    End Property
    Public Property flag_invoice_exp_qtyrate() As Nullable(Of Int16)
        Get
            Return _flag_invoice_exp_qtyrate
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_invoice_exp_qtyrate = value
        End Set
    End Property
    Public Property flag_show_fee_calc() As Nullable(Of Int16)
        Get
            Return _flag_show_fee_calc
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _flag_show_fee_calc = value
        End Set
    End Property
    Public Property invoice_balance_due() As Nullable(Of Int16)
        Get
            Return _invoice_balance_due
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _invoice_balance_due = value
        End Set
    End Property
    Public Property dsedpe_rate() As Nullable(Of Double)
        Get
            Return _dsedpe_rate
        End Get
        Set(ByVal value As Nullable(Of Double))
            _dsedpe_rate = value
        End Set
    End Property
    Public Property dsedpe_type() As String
        Get
            Return _dsedpe_type
        End Get
        Set(ByVal value As String)
            _dsedpe_type = value
        End Set
    End Property
    Public Property poc_value() As Nullable(Of Double)
        Get
            Return _poc_value
        End Get
        Set(ByVal value As Nullable(Of Double))
            _poc_value = value
        End Set
    End Property
    Public Property poc_percent() As Nullable(Of Double)
        Get
            Return _poc_percent
        End Get
        Set(ByVal value As Nullable(Of Double))
            _poc_percent = value
        End Set
    End Property
    Public Property poc_fees_clc() As Nullable(Of Double)
        Get
            Return _poc_fees_clc
        End Get
        Set(ByVal value As Nullable(Of Double))
            _poc_fees_clc = value
        End Set
    End Property
    Public Property invoice_output() As Nullable(Of Int16)
        Get
            Return _invoice_output
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _invoice_output = value
        End Set
    End Property
    Public Property Flag_Show_Task() As Nullable(Of Int16)
        Get
            Return _Flag_Show_Task
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _Flag_Show_Task = value
        End Set
    End Property
#End Region
#Region "Function or prodedure for 'project_bill' table"
    'Insert function for project_bill
    'this function will insert a record to project_bill table
    Public Function Insert_project_bill() As Boolean
        ' Everything from building the adapter to the write sits in one Try, so any failure,
        ' including a missing session connection or a rejected row, is reported only as False.
        Try
            ' WHERE 1=2 matches no row, so Fill returns the table's columns with no data. That
            ' empty table gives NewRow its schema, and the builder derives the INSERT from the
            ' same SELECT. The session must already hold a SqlConnection under cnGlobal.
            _da_project_bill = New SqlClient.SqlDataAdapter("SELECT * FROM project_bill WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            _ds_project_bill = New DataSet
            ' Fill opens a closed connection and closes it again afterwards; it leaves an already
            ' open connection open.
            _da_project_bill.Fill(_ds_project_bill)
            ' Creating the builder attaches it to the adapter, which is why it must exist before
            ' the adapter's Update runs.
            _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_bill)

            ' NewRow takes the column layout without adding the row to the table; columns not
            ' assigned below stay DBNull in the row.
            Dim newrow As DataRow = _ds_project_bill.Tables(0).NewRow
            newrow.BeginEdit()
            ' Comparing a Guid with Nothing compares it with its default value, so an unset key or
            ' project id gives its column no value from this class.
            If project_bill_id <> Nothing Then
                newrow("project_bill_id") = project_bill_id
            End If
            If project_id <> Nothing Then
                newrow("project_id") = project_id
            End If
            ' For a Nullable property, Is Nothing is true only when no value is set, so an
            ' explicit 0 is still written; for example, flag_cap = 0 stores 0, while never
            ' assigning flag_cap leaves the column out.
            If Not ol_client_id Is Nothing Then
                newrow("ol_client_id") = ol_client_id
            End If
            ' For Strings, <> Nothing treats Nothing and an empty string as equal, so both are
            ' skipped; Insert never writes an empty string to any of its string columns.
            If charge_status <> Nothing Then
                newrow("charge_status") = charge_status
            End If
            If Not flag_compound_interest Is Nothing Then
                newrow("flag_compound_interest") = flag_compound_interest
            End If
            If Not interest_rate Is Nothing Then
                newrow("interest_rate") = interest_rate
            End If
            ' Written only when set; Update, by contrast, stores Guid.Empty in this column when it
            ' is unset.
            If Not interest_terms Is Nothing Then
                newrow("interest_terms") = interest_terms
            End If
            If Not last_invoice_amount Is Nothing Then
                newrow("last_invoice_amount") = last_invoice_amount
            End If
            If Not last_invoice_date Is Nothing Then
                newrow("last_invoice_date") = last_invoice_date
            End If
            If last_invoice_no <> Nothing Then
                newrow("last_invoice_no") = last_invoice_no
            End If
            If (Not payment_terms Is Nothing) Then
                newrow("payment_terms") = payment_terms
            End If
            If Not previous_balance Is Nothing Then
                newrow("previous_balance") = previous_balance
            End If
            If Not project_balance_adjustment Is Nothing Then
                newrow("project_balance_adjustment") = project_balance_adjustment
            End If
            If invoice_method <> Nothing Then
                newrow("invoice_method") = invoice_method
            End If
            If Not flag_cap Is Nothing Then
                newrow("flag_cap") = flag_cap
            End If
            If Not hourly_cap_amount Is Nothing Then
                newrow("hourly_cap_amount") = hourly_cap_amount
            End If
            If Not adjustment_type Is Nothing Then
                newrow("adjustment_type") = adjustment_type
            End If
            If Not adjustment_by Is Nothing Then
                newrow("adjustment_by") = adjustment_by
            End If
            If Not adjustment_amount Is Nothing Then
                newrow("adjustment_amount") = adjustment_amount
            End If
            If Not adjustment_apply_to Is Nothing Then
                newrow("adjustment_apply_to") = adjustment_apply_to
            End If
            ' An empty description is skipped here, while Update writes it and so can blank an
            ' existing description.
            If adjustment_description <> Nothing Then
                newrow("adjustment_description") = adjustment_description
            End If
            If Not expense_markup_by Is Nothing Then
                newrow("expense_markup_by") = expense_markup_by
            End If
            If Not expense_markup_amount Is Nothing Then
                newrow("expense_markup_amount") = expense_markup_amount
            End If
            If Not show_optional_report Is Nothing Then
                newrow("show_optional_report") = show_optional_report
            End If
            If Not flag_include_statement Is Nothing Then
                newrow("flag_include_statement") = flag_include_statement
            End If
            If Not flag_show_retainer Is Nothing Then
                newrow("flag_show_retainer") = flag_show_retainer
            End If
            If invoice_report <> Nothing Then
                newrow("invoice_report") = invoice_report
            End If
            If invoice_message <> Nothing Then
                newrow("invoice_message") = invoice_message
            End If
            If invoice_title <> Nothing Then
                newrow("invoice_title") = invoice_title
            End If
            If Not flag_invoice_msg_top Is Nothing Then
                newrow("flag_invoice_msg_top") = flag_invoice_msg_top
            End If
            If Not tax_rate1 Is Nothing Then
                newrow("tax_rate1") = tax_rate1
            End If
            If Not tax_rate2 Is Nothing Then
                newrow("tax_rate2") = tax_rate2
            End If
            If Not unit_cost_size Is Nothing Then
                newrow("unit_cost_size") = unit_cost_size
            End If
            If Not unit_cost_rate Is Nothing Then
                newrow("unit_cost_rate") = unit_cost_rate
            End If
            If unit_cost_units <> Nothing Then
                newrow("unit_cost_units") = unit_cost_units
            End If
            If tax_method <> Nothing Then
                newrow("tax_method") = tax_method
            End If
            If Not tax_rate_time Is Nothing Then
                newrow("tax_rate_time") = tax_rate_time
            End If
            If Not tax_rate_exp Is Nothing Then
                newrow("tax_rate_exp") = tax_rate_exp
            End If
            If Not flag_invoice_time Is Nothing Then
                newrow("flag_invoice_time") = flag_invoice_time
            End If
            If Not flag_invoice_time_showrate Is Nothing Then
                newrow("flag_invoice_time_showrate") = flag_invoice_time_showrate
            End If
            If Not flag_invoice_exp Is Nothing Then
                newrow("flag_invoice_exp") = flag_invoice_exp
            End If
            If Not flag_invoice_time_showhrs Is Nothing Then
                newrow("flag_invoice_time_showhrs") = flag_invoice_time_showhrs
            End If
            If Not invoice_time_method Is Nothing Then
                newrow("invoice_time_method") = invoice_time_method
            End If
            If Not invoice_exp_method Is Nothing Then
                newrow("invoice_exp_method") = invoice_exp_method
            End If
            If Not invoice_summarize_by Is Nothing Then
                newrow("invoice_summarize_by") = invoice_summarize_by
            End If
            If Not flag_invoice_exp_qtyrate Is Nothing Then
                newrow("flag_invoice_exp_qtyrate") = flag_invoice_exp_qtyrate
            End If
            If Not flag_show_fee_calc Is Nothing Then
                newrow("flag_show_fee_calc") = flag_show_fee_calc
            End If
            If Not invoice_balance_due Is Nothing Then
                newrow("invoice_balance_due") = invoice_balance_due
            End If
            If Not dsedpe_rate Is Nothing Then
                newrow("dsedpe_rate") = dsedpe_rate
            End If
            If dsedpe_type <> Nothing Then
                newrow("dsedpe_type") = dsedpe_type
            End If
            If Not poc_value Is Nothing Then
                newrow("poc_value") = poc_value
            End If
            If Not poc_percent Is Nothing Then
                newrow("poc_percent") = poc_percent
            End If
            If Not poc_fees_clc Is Nothing Then
                newrow("poc_fees_clc") = poc_fees_clc
            End If
            If Not invoice_output Is Nothing Then
                newrow("invoice_output") = invoice_output
            End If
            If Not Flag_Show_Task Is Nothing Then
                newrow("Flag_Show_Task") = Flag_Show_Task
            End If
            ' EndEdit commits the assigned values. Rows.Add then gives the row the Added state,
            ' which is what makes the adapter issue an INSERT for it.
            newrow.EndEdit()
            _ds_project_bill.Tables(0).Rows.Add(newrow)
            ' The adapter sends the one Added row through the builder's INSERT on the session
            ' connection; a rejection is caught below and becomes False.
            _da_project_bill.Update(_ds_project_bill)
            Return True
        Catch ex As Exception
            ' No write happens before the adapter's Update, and that call writes only the one row.
            ' False therefore means the insert did not complete, and the exception is dropped.
            Return False
        End Try
    End Function
    'Update function for project_bill
    'this function will update a record of project_bill based on parameter that passed to this function 
    Public Function Update_project_bill(ByVal p_id As Guid) As Boolean

        ' Unlike Insert, this method has no Try, so connection, SQL and concurrency errors reach
        ' the caller; False is returned only when no row has the key. The key goes into the SELECT
        ' text in its string form, and the builder derives its UPDATE from this query.
        _da_project_bill = New SqlClient.SqlDataAdapter("SELECT * FROM project_bill WHERE project_bill_id = '" & p_id.ToString & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        ' A fresh DataSet on each call means no row left from an earlier Insert or Update can be
        ' written again.
        _ds_project_bill = New DataSet
        _da_project_bill.Fill(_ds_project_bill)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_bill)
        ' With no matching row there is nothing to edit, so no write is attempted.
        If _ds_project_bill.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        ' Only the first returned row is edited; if several rows shared the key, the others would
        ' stay unchanged.
        Dim editRow As DataRow = _ds_project_bill.Tables(0).Rows(0)
        ' Each test below leaves the value just loaded from the database in place when its
        ' property is unset, so an update changes only the columns the caller set, apart from the
        ' two Guid columns that fall back to Guid.Empty.
        editRow.BeginEdit()
        ' Setting project_bill_id to a value other than p_id gives the loaded row a new key. The
        ' generated UPDATE finds the row by its original values, so that row receives the new key.
        If project_bill_id <> Nothing Then
            editRow("project_bill_id") = project_bill_id
        End If
        If project_id <> Nothing Then
            editRow("project_id") = project_id
        End If
        If Not ol_client_id Is Nothing Then
            editRow("ol_client_id") = ol_client_id
        End If
        If charge_status <> Nothing Then
            editRow("charge_status") = charge_status
        End If
        If Not flag_compound_interest Is Nothing Then
            editRow("flag_compound_interest") = flag_compound_interest
        End If
        If Not interest_rate Is Nothing Then
            editRow("interest_rate") = interest_rate
        End If
        ' Here an unset interest_terms is not skipped. The column is overwritten with Guid.Empty,
        ' so an update that leaves this property unset replaces the stored value instead of
        ' keeping it.
        If Not interest_terms Is Nothing Then
            editRow("interest_terms") = interest_terms
        Else
            editRow("interest_terms") = Guid.Empty
        End If
        If Not last_invoice_amount Is Nothing Then
            editRow("last_invoice_amount") = last_invoice_amount
        End If
        If Not last_invoice_date Is Nothing Then
            editRow("last_invoice_date") = last_invoice_date
        End If
        If last_invoice_no <> Nothing Then
            editRow("last_invoice_no") = last_invoice_no
        End If
        ' payment_terms follows the same rule: the value is written when present, Guid.Empty
        ' otherwise.
        If Not payment_terms Is Nothing Then
            editRow("payment_terms") = payment_terms
        Else
            editRow("payment_terms") = Guid.Empty
        End If
        If Not previous_balance Is Nothing Then
            editRow("previous_balance") = previous_balance
        End If
        If Not project_balance_adjustment Is Nothing Then
            editRow("project_balance_adjustment") = project_balance_adjustment
        End If
        If invoice_method <> Nothing Then
            editRow("invoice_method") = invoice_method
        End If
        If Not flag_cap Is Nothing Then
            editRow("flag_cap") = flag_cap
        End If
        If Not hourly_cap_amount Is Nothing Then
            editRow("hourly_cap_amount") = hourly_cap_amount
        End If
        If Not adjustment_type Is Nothing Then
            editRow("adjustment_type") = adjustment_type
        End If
        If Not adjustment_by Is Nothing Then
            editRow("adjustment_by") = adjustment_by
        End If
        If Not adjustment_amount Is Nothing Then
            editRow("adjustment_amount") = adjustment_amount
        End If
        If Not adjustment_apply_to Is Nothing Then
            editRow("adjustment_apply_to") = adjustment_apply_to
        End If
        ' This test uses Is Nothing rather than <> Nothing, so an empty string is written and only
        ' Nothing keeps the loaded value. invoice_message and invoice_title below follow the same
        ' rule.
        If Not adjustment_description Is Nothing Then
            editRow("adjustment_description") = adjustment_description
        End If
        If Not expense_markup_by Is Nothing Then
            editRow("expense_markup_by") = expense_markup_by
        End If
        If Not expense_markup_amount Is Nothing Then
            editRow("expense_markup_amount") = expense_markup_amount
        End If
        If Not show_optional_report Is Nothing Then
            editRow("show_optional_report") = show_optional_report
        End If
        If Not flag_include_statement Is Nothing Then
            editRow("flag_include_statement") = flag_include_statement
        End If
        If Not flag_show_retainer Is Nothing Then
            editRow("flag_show_retainer") = flag_show_retainer
        End If
        ' invoice_report is not nullable, so left at the default Guid it never changes the stored
        ' value.
        If invoice_report <> Nothing Then
            editRow("invoice_report") = invoice_report
        End If
        If Not invoice_message Is Nothing Then
            ' Appending an empty string leaves the already non-Nothing message unchanged.
            editRow("invoice_message") = invoice_message & ""
        End If
        ' Any non-Nothing title is written, an empty one included.
        If Not invoice_title Is Nothing Then
            editRow("invoice_title") = invoice_title
        End If
        If Not flag_invoice_msg_top Is Nothing Then
            editRow("flag_invoice_msg_top") = flag_invoice_msg_top
        End If
        If Not tax_rate1 Is Nothing Then
            editRow("tax_rate1") = tax_rate1
        End If
        If Not tax_rate2 Is Nothing Then
            editRow("tax_rate2") = tax_rate2
        End If
        If Not unit_cost_size Is Nothing Then
            editRow("unit_cost_size") = unit_cost_size
        End If
        If Not unit_cost_rate Is Nothing Then
            editRow("unit_cost_rate") = unit_cost_rate
        End If
        ' unit_cost_units, tax_method and dsedpe_type keep the <> Nothing test, so an empty string
        ' here leaves the stored value unchanged.
        If unit_cost_units <> Nothing Then
            editRow("unit_cost_units") = unit_cost_units
        End If
        If tax_method <> Nothing Then
            editRow("tax_method") = tax_method
        End If
        If Not tax_rate_time Is Nothing Then
            editRow("tax_rate_time") = tax_rate_time
        End If
        If Not tax_rate_exp Is Nothing Then
            editRow("tax_rate_exp") = tax_rate_exp
        End If
        If Not flag_invoice_time Is Nothing Then
            editRow("flag_invoice_time") = flag_invoice_time
        End If
        If Not flag_invoice_time_showrate Is Nothing Then
            editRow("flag_invoice_time_showrate") = flag_invoice_time_showrate
        End If
        If Not flag_invoice_exp Is Nothing Then
            editRow("flag_invoice_exp") = flag_invoice_exp
        End If
        If Not flag_invoice_time_showhrs Is Nothing Then
            editRow("flag_invoice_time_showhrs") = flag_invoice_time_showhrs
        End If
        If Not invoice_time_method Is Nothing Then
            editRow("invoice_time_method") = invoice_time_method
        End If
        If Not invoice_exp_method Is Nothing Then
            editRow("invoice_exp_method") = invoice_exp_method
        End If
        If Not invoice_summarize_by Is Nothing Then
            editRow("invoice_summarize_by") = invoice_summarize_by
        End If
        If Not flag_invoice_exp_qtyrate Is Nothing Then
            editRow("flag_invoice_exp_qtyrate") = flag_invoice_exp_qtyrate
        End If
        If Not flag_show_fee_calc Is Nothing Then
            editRow("flag_show_fee_calc") = flag_show_fee_calc
        End If
        If Not invoice_balance_due Is Nothing Then
            editRow("invoice_balance_due") = invoice_balance_due
        End If
        If Not dsedpe_rate Is Nothing Then
            editRow("dsedpe_rate") = dsedpe_rate
        End If
        If dsedpe_type <> Nothing Then
            editRow("dsedpe_type") = dsedpe_type
        End If
        If Not poc_value Is Nothing Then
            editRow("poc_value") = poc_value
        End If
        If Not poc_percent Is Nothing Then
            editRow("poc_percent") = poc_percent
        End If
        If Not poc_fees_clc Is Nothing Then
            editRow("poc_fees_clc") = poc_fees_clc
        End If
        If Not invoice_output Is Nothing Then
            editRow("invoice_output") = invoice_output
        End If
        If Not Flag_Show_Task Is Nothing Then
            editRow("Flag_Show_Task") = Flag_Show_Task
        End If
        ' EndEdit commits the assigned values to the row's current version; the adapter compares
        ' that version with the original version it loaded.
        editRow.EndEdit()

        ' The builder's UPDATE finds the row by the values it was loaded with. If the row changed
        ' or disappeared after the Fill, the adapter raises a concurrency exception, which reaches
        ' the caller.
        _da_project_bill.Update(_ds_project_bill)
        ' True means the UPDATE ran without error; it does not say which columns actually changed.
        Return True
    End Function
    'Delete function for project_bill
    'this function will delete a record of project_bill based on parameter that passed to this function 
    Public Function Delete_project_bill(ByVal p_id As Guid) As Boolean
        ' The key goes into the DELETE text in its string form. Unlike Insert and Update, this
        ' runs through SQLNative rather than the session connection.
        Dim SQLString As String = "DELETE FROM project_bill WHERE project_bill_id = '" & p_id.ToString & "';"
        Dim SQLExec As New SQLNative
        ' The result is True whenever ExecuteSql returns anything other than zero, so its meaning
        ' follows from that call's return value.
        Return SQLExec.ExecuteSql(SQLString, False) <> 0
    End Function
    ''' <summary>
    ''' Shared, so it needs no instance and leaves the dataset and adapter fields alone. It returns
    ''' every project_bill row for the project, or an empty table when none match.
    ''' </summary>
    Public Shared Function gf_GetProjectTaxDetail(ByVal project_id As Guid) As DataTable
        Try
            ' SQLNative is used here only for its connection string; the connection itself is
            ' created and owned by this method.
            Dim objSQLNative As New SQLNative
            Using cn As New SqlClient.SqlConnection(objSQLNative.ConnectionString)
                ' A newly created connection starts closed, so this check always opens it; the
                ' Using block closes and disposes it on return or on an exception.
                If cn.State <> ConnectionState.Open Then cn.Open()
                Dim Cmd As SqlClient.SqlCommand = cn.CreateCommand
                With Cmd
                    ' select * returns every column, so the result carries the full project_bill
                    ' layout, not only the tax columns.
                    .CommandText = "select * from project_bill where project_id=@project_id"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    ' The project id is passed as a uniqueidentifier parameter rather than joined
                    ' into the SQL text as Update and Delete do.
                    .Parameters.Add(New SqlClient.SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = project_id
                End With
                ' The name is only a label on the returned DataTable and does not affect the
                ' query.
                Dim dt As New DataTable("project billing_TaxDetail")
                Dim sda As New SqlClient.SqlDataAdapter(Cmd)
                ' Fill uses Cmd's already open connection and leaves it open for the Using block
                ' to close.
                sda.Fill(dt)
                ' Returning inside Using still closes the connection; the filled DataTable stays
                ' usable because it holds its rows without the connection.
                Return dt
            End Using

        Catch ex As SqlClient.SqlException
            ' Both handlers rethrow, so a SQL error or any other failure reaches the caller, and
            ' the method either returns the filled table or throws.
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

End Class
