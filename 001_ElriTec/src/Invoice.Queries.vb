' Represents an invoice as a business object and gives it its saving and loading logic. The many
' properties carry invoice amounts, taxes, adjustments, retainers and balances, and they hold only
' what callers or the loader put into them. gf_Save writes a new invoice header and its line items
' inside one SQL transaction. Each shared method opens its own SqlConnection from the SQLNative
' connection string and delegates to InvoiceDAL. Those methods either return the resulting
' DataTable directly or turn its rows into Invoice objects through convertToInvoice. That loader
' copies each column into the property with the same name by reflection, so the property names
' here serve as the contract with the query column names.
Imports System.Data.SqlClient
Imports System.Reflection

Partial Public Class Invoice

#Region "Variables and Declare data"

    ''' <summary>
    ''' Each property only reads or writes its private backing field, with no validation and nothing
    ''' derived. convertToInvoice finds these properties by exact column name, so renaming one means
    ''' the matching column is silently skipped. Changing a property's type requires the column to
    ''' arrive with exactly that .NET type, because the reflection setter does not convert values.
    ''' </summary>
    Public Property expenseTotal() As Double
        Get
            Return _expenseTotal
        End Get
        Set(ByVal value As Double)
            _expenseTotal = value
        End Set
    End Property
    Public Property retainerFromForInvoice() As Double
        Get
            Return _retainerFromForInvoice
        End Get
        Set(ByVal value As Double)
            _retainerFromForInvoice = value
        End Set
    End Property
    Public Property showRetainer() As String
        Get
            Return _showRetainer
        End Get
        Set(ByVal value As String)
            _showRetainer = value
        End Set
    End Property
    Public Property retainerFrom() As Double
        Get
            Return _retainerFrom
        End Get
        Set(ByVal value As Double)
            _retainerFrom = value
        End Set
    End Property
    Public Property creditsForInvoice() As Double
        Get
            Return _creditsForInvoice
        End Get
        Set(ByVal value As Double)
            _creditsForInvoice = value
        End Set
    End Property
    Public Property credits() As Double
        Get
            Return _credits
        End Get
        Set(ByVal value As Double)
            _credits = value
        End Set
    End Property
    Public Property expenseTax1() As Double
        Get
            Return _expenseTax1
        End Get
        Set(ByVal value As Double)
            _expenseTax1 = value
        End Set
    End Property
    Public Property expenseTax2() As Double
        Get
            Return _expenseTax2
        End Get
        Set(ByVal value As Double)
            _expenseTax2 = value
        End Set
    End Property
    Public Property hourlyBasicSvcTax1() As Double
        Get
            Return _hourlyBasicSvcTax1
        End Get
        Set(ByVal value As Double)
            _hourlyBasicSvcTax1 = value
        End Set
    End Property
    Public Property hourlyBasicSvcTax2() As Double
        Get
            Return _hourlyBasicSvcTax2
        End Get
        Set(ByVal value As Double)
            _hourlyBasicSvcTax2 = value
        End Set
    End Property
    Public Property hourlyBasicSvcTotal_withTax() As Double
        Get
            Return _hourlyBasicSvcTotal_withTax
        End Get
        Set(ByVal value As Double)
            _hourlyBasicSvcTotal_withTax = value
        End Set
    End Property
    Public Property hourlyBasicSvcTaxTotal() As Double
        Get
            Return _hourlyBasicSvcTaxTotal
        End Get
        Set(ByVal value As Double)
            _hourlyBasicSvcTaxTotal = value
        End Set
    End Property
    Public Property tax1() As Double
        Get
            Return _tax1
        End Get
        Set(ByVal value As Double)
            _tax1 = value
        End Set
    End Property
    Public Property tax2() As Double
        Get
            Return _tax2
        End Get
        Set(ByVal value As Double)
            _tax2 = value
        End Set
    End Property
    Public Property additionalTotal() As Double
        Get
            Return _additionalTotal
        End Get
        Set(ByVal value As Double)
            _additionalTotal = value
        End Set
    End Property
    Public Property timeTotal_withTax() As Double
        Get
            Return _timeTotal_withTax
        End Get
        Set(ByVal value As Double)
            _timeTotal_withTax = value
        End Set
    End Property
    Public Property timeAdjustment() As Double
        Get
            Return _timeAdjustment
        End Get
        Set(ByVal value As Double)
            _timeAdjustment = value
        End Set
    End Property
    ''' <summary>
    ''' Integer-typed, so a column with this name must come back as Int32 for convertToInvoice to
    ''' set it. A different numeric type makes the setter throw, and the whole row then loads as
    ''' Nothing.
    ''' </summary>
    Public Property adjustmentApplyTo() As Integer
        Get
            Return _adjustmentApplyTo
        End Get
        Set(ByVal value As Integer)
            _adjustmentApplyTo = value
        End Set
    End Property
    Public Property adjustmentMethod() As Integer
        Get
            Return _adjustmentMethod
        End Get
        Set(ByVal value As Integer)
            _adjustmentMethod = value
        End Set
    End Property
    Public Property adjustmentValue() As Double
        Get
            Return _adjustmentValue
        End Get
        Set(ByVal value As Double)
            _adjustmentValue = value
        End Set
    End Property
    Public Property adjustmentBy() As String
        Get
            Return _adjustmentBy
        End Get
        Set(ByVal value As String)
            _adjustmentBy = value
        End Set
    End Property
    Public Property expenseShow() As Boolean
        Get
            Return _expenseShow
        End Get
        Set(ByVal value As Boolean)
            _expenseShow = value
        End Set
    End Property
    Public Property expenseSQLQuery() As String
        Get
            Return _expenseSQLQuery
        End Get
        Set(ByVal value As String)
            _expenseSQLQuery = value
        End Set
    End Property
    Public Property expenseAdjustment() As Double
        Get
            Return _expenseAdjustment
        End Get
        Set(ByVal value As Double)
            _expenseAdjustment = value
        End Set
    End Property
    Public Property expenseMarkup() As Double
        Get
            Return _expenseMarkup
        End Get
        Set(ByVal value As Double)
            _expenseMarkup = value
        End Set
    End Property
    Public Property expenseTaxTotal() As Double
        Get
            Return _expenseTaxTotal
        End Get
        Set(ByVal value As Double)
            _expenseTaxTotal = value
        End Set
    End Property
    Public Property expenseTotal_withTax() As Double
        Get
            Return _expenseTotal_withTax
        End Get
        Set(ByVal value As Double)
            _expenseTotal_withTax = value
        End Set
    End Property
    ''' <summary>
    ''' Typed Short, so a column named expense_markup_by must arrive as Int16. SetValue will not
    ''' narrow an Int32, and that mismatch would make convertToInvoice return Nothing for the row.
    ''' </summary>
    Public Property expense_markup_by() As Short
        Get
            Return _expense_markup_by
        End Get
        Set(ByVal value As Short)
            _expense_markup_by = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a whole DataTable rather than a scalar, so it is set by callers and not by
    ''' convertToInvoice from an ordinary row value.
    ''' </summary>
    Public Property dtUnpaidInvs() As DataTable
        Get
            Return _dtUnpaidInvs
        End Get
        Set(ByVal value As DataTable)
            _dtUnpaidInvs = value
        End Set
    End Property
    Public Property payments() As Double
        Get
            Return _payments
        End Get
        Set(ByVal value As Double)
            _payments = value
        End Set
    End Property
    Public Property retainerTo() As Double
        Get
            Return _retainerTo
        End Get
        Set(ByVal value As Double)
            _retainerTo = value
        End Set
    End Property
    Public Property retainerRefund() As Double
        Get
            Return _retainerRefund
        End Get
        Set(ByVal value As Double)
            _retainerRefund = value
        End Set
    End Property
    Public Property retainerBalance() As Double
        Get
            Return _retainerBalance
        End Get
        Set(ByVal value As Double)
            _retainerBalance = value
        End Set
    End Property
    Public Property refunds() As Double
        Get
            Return _refunds
        End Get
        Set(ByVal value As Double)
            _refunds = value
        End Set
    End Property
    Public Property tax1Total() As Double
        Get
            Return _tax1Total
        End Get
        Set(ByVal value As Double)
            _tax1Total = value
        End Set
    End Property
    Public Property tax2Total() As Double
        Get
            Return _tax2Total
        End Get
        Set(ByVal value As Double)
            _tax2Total = value
        End Set
    End Property
    Public Property taxLabel1() As String
        Get
            Return _taxLabel1
        End Get
        Set(ByVal value As String)
            _taxLabel1 = value
        End Set
    End Property
    Public Property taxLabel2() As String
        Get
            Return _taxLabel2
        End Get
        Set(ByVal value As String)
            _taxLabel2 = value
        End Set
    End Property
    Public Property dueDate() As Date
        Get
            Return _dueDate
        End Get
        Set(ByVal value As Date)
            _dueDate = value
        End Set
    End Property
    Public Property totalAdjustment() As Double
        Get
            Return _totalAdjustment
        End Get
        Set(ByVal value As Double)
            _totalAdjustment = value
        End Set
    End Property
    Public Property previousBalance() As Double
        Get
            Return _previousBalance
        End Get
        Set(ByVal value As Double)
            _previousBalance = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as String, unlike the Double amounts around it, so a same-named column must be text
    ''' for reflection loading to succeed.
    ''' </summary>
    Public Property invoiceBalanceDue() As String
        Get
            Return _invoiceBalanceDue
        End Get
        Set(ByVal value As String)
            _invoiceBalanceDue = value
        End Set
    End Property
    Public Property total() As Double
        Get
            Return _total
        End Get
        Set(ByVal value As Double)
            _total = value
        End Set
    End Property
    Public Property balance() As Double
        Get
            Return _balance
        End Get
        Set(ByVal value As Double)
            _balance = value
        End Set
    End Property
    Public Property projectBalance() As Double
        Get
            Return _projectBalance
        End Get
        Set(ByVal value As Double)
            _projectBalance = value
        End Set
    End Property
    Public Property slipAdjustment() As Double
        Get
            Return _slipAdjustment
        End Get
        Set(ByVal value As Double)
            _slipAdjustment = value
        End Set
    End Property
    Public Property slipAdjustmentBasic() As Double
        Get
            Return _slipAdjustmentBasic
        End Get
        Set(ByVal value As Double)
            _slipAdjustmentBasic = value
        End Set
    End Property
    Public Property slipAdjustmentAdditional() As Double
        Get
            Return _slipAdjustmentAdditional
        End Get
        Set(ByVal value As Double)
            _slipAdjustmentAdditional = value
        End Set
    End Property
    Public Property showFeeCalc() As Boolean
        Get
            Return _showFeeCalc
        End Get
        Set(ByVal value As Boolean)
            _showFeeCalc = value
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
    Public Property timeSQLQuery() As String
        Get
            Return _timeSQLQuery
        End Get
        Set(ByVal value As String)
            _timeSQLQuery = value
        End Set
    End Property
    Public Property projectTaxModel() As String
        Get
            Return _projectTaxModel
        End Get
        Set(ByVal value As String)
            _projectTaxModel = value
        End Set
    End Property
    Public Property projectTaxRate1() As Double
        Get
            Return _projectTaxRate1
        End Get
        Set(ByVal value As Double)
            _projectTaxRate1 = value
        End Set
    End Property
    Public Property projectTaxRate2() As Double
        Get
            Return _projectTaxRate2
        End Get
        Set(ByVal value As Double)
            _projectTaxRate2 = value
        End Set
    End Property
    Public Property dpesMult() As Double
        Get
            Return _dpesMult
        End Get
        Set(ByVal value As Double)
            _dpesMult = value
        End Set
    End Property
    Public Property dpesType() As String
        Get
            Return _dpesType
        End Get
        Set(ByVal value As String)
            _dpesType = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as String rather than a number, so any arithmetic on it is left to callers and a
    ''' same-named column must be text.
    ''' </summary>
    Public Property TermDays() As String
        Get
            Return _TermDays
        End Get
        Set(ByVal value As String)
            _TermDays = value
        End Set
    End Property
    Public Property alt_invoice_number() As String
        Get
            Return _alt_invoice_number
        End Get
        Set(ByVal value As String)
            _alt_invoice_number = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' A fresh Invoice starts with State set to BoState.New and an empty line-item list. gf_Save
    ''' depends on that state to insert, and with no line items added it writes only the header.
    ''' </summary>
    Public Sub New()
        Me.timeTotal = 0
        InvoiceLineItems = New List(Of InvoiceLineItem)
        State = BoState.New
    End Sub

    ''' <summary>
    ''' Saves only objects whose State is New. It returns 1 after the header and all line items
    ''' commit. It returns 0 when the object is not New or when gf_CreateNewInvoice reports a count
    ''' of zero or less. Example: an invoice built with New and given two line items produces one
    ''' header insert and two line-item inserts in one transaction, then returns 1.
    ''' </summary>
    Public Function gf_Save() As Integer

        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                ' A newly constructed SqlConnection is closed, so this always opens it here;
                ' BeginTransaction below needs an open connection.
                If (connection.State <> Data.ConnectionState.Open) Then connection.Open()
                Dim stransaction As SqlTransaction
                ' The header and every line item share this one transaction, so they are committed
                ' together or not at all.
                stransaction = connection.BeginTransaction
                If Me.State = BoState.New Then

                    ' Line items are written only after the header insert reports a positive
                    ' count. The line-item inserts' return values are not checked, so only an
                    ' exception stops the loop partway.
                    If InvoiceDAL.gf_CreateNewInvoice(Me, connection, stransaction) > 0 Then
                        For Each lineitem As InvoiceLineItem In Me.InvoiceLineItems
                            InvoiceLineItemDAL.gf_CreateNewInvoiceLineItem(lineitem, connection, stransaction)
                        Next

                        ' Commit happens only on this path. On the 0-return paths, or if an
                        ' exception escapes, the transaction is never committed, and disposing the
                        ' connection at the end of Using discards the uncommitted inserts.
                        If stransaction IsNot Nothing Then
                            stransaction.Commit()
                        End If
                        Return 1
                    Else
                        Return 0
                    End If

                Else
                    Return 0
                End If

            End Using
            Return 1
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds an Invoice from one DataRow by reflection. For every column it looks up a public
    ''' property whose name matches the column name exactly and assigns the cell value. Columns with
    ''' no matching property are ignored. Example: a row with total = 150.0, balance = DBNull and
    ''' notes = "x", where notes has no property, yields total 150, balance left at 0, and notes
    ''' dropped. The object comes from New(), so it reports State New unless a column sets that
    ''' property.
    ''' </summary>
    Public Shared Function convertToInvoice(_row As Data.DataRow) As Invoice
        Try
            Dim newInvoice As New Invoice
            Dim objectType As Type = newInvoice.GetType()
            For Each col As DataColumn In _row.Table.Columns
                ' DBNull cells are skipped rather than assigned, because setting DBNull.Value into
                ' a Double or Date property would throw. Such properties keep their type default
                ' instead.
                If _row(col) Is DBNull.Value Then
                    Continue For
                End If
                'locate the property on the object
                Dim propertyName As String = col.ColumnName
                Dim aProperty As PropertyInfo = objectType.GetProperty(propertyName)
                If (Not aProperty Is Nothing) Then
                    ' SetValue performs no type conversion, so the column's runtime type must
                    ' match the property type exactly. For example, a Decimal column feeding a
                    ' Double property throws ArgumentException here.
                    aProperty.SetValue(newInvoice, _row(col), Nothing)
                End If
            Next
            ' Reached only when every matching column was assigned without error.
            Return newInvoice
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' For Project Invoices
    ''' </summary>
    Public Shared Function gf_GetInvoicesByProjectID(projectId As Guid, olclientID As Integer, invoiceFromDate As DateTime?, Optional invoiceToDate As DateTime? = Nothing, Optional sortordre As String = "asc", Optional isdetailrequired As Boolean = False) As DataTable
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                ' The connection is opened here and handed to InvoiceDAL with a Nothing
                ' transaction, so the query runs outside any transaction.
                If (connection.State <> Data.ConnectionState.Open) Then connection.Open()

                If (Not isdetailrequired) Then
                    Return InvoiceDAL.gf_GetInvoicesByProjectID(projectId, olclientID, If(invoiceFromDate.HasValue, invoiceFromDate.Value, DateTime.Now.AddYears(-30)), If(invoiceToDate.HasValue, invoiceToDate.Value, DateTime.Now.AddYears(+10)), connection, Nothing)
                ElseIf (isdetailrequired) Then
                    Return InvoiceDAL.gf_GetInvoicesByProjectID(projectId, olclientID, connection, Nothing, False)
                End If
                Return Nothing
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the first row of the detail query as an Invoice and ignores any further rows. The
    ''' result is Nothing in three cases: when the DAL returns Nothing, when the table has no rows
    ''' (the function then ends without an explicit Return), and when convertToInvoice fails to map
    ''' the row.
    ''' </summary>
    Public Shared Function gf_GetInvoiceDetail(_invoiceid As Guid) As Invoice
        Try
            Dim olclientSQLClass As New SQLNative
            Using cn As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (cn.State <> Data.ConnectionState.Open) Then cn.Open()
                Dim dt = InvoiceDAL.gf_GetInvoiceDetail(_invoiceid, cn, Nothing)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Return convertToInvoice(dt(0))
                    End If
                Else
                    Return Nothing
                End If
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Maps every row of the project query into an Invoice, using the same DAL call as the detail
    ''' path of the DataTable overload above. Rows that convertToInvoice cannot map come back as
    ''' Nothing and are left out, so the list can be shorter than the row count. A Nothing table
    ''' yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function gf_GetInvoicesByProjectID(projectId As Guid, olclientID As Integer) As List(Of Invoice)
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                ' Unlike gf_Save, no transaction is opened here; the DAL receives Nothing for it.
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Dim dt As DataTable
                dt = InvoiceDAL.gf_GetInvoicesByProjectID(projectId, olclientID, connection, Nothing, False)
                Dim invs As Invoice
                Dim invoices As New List(Of Invoice)
                If dt IsNot Nothing Then
                    ' Each row is handed to convertToInvoice, which swallows its own mapping
                    ' errors, so one bad row does not stop the remaining rows from loading.
                    For Each drAny As Object In dt.Rows
                        invs = Invoice.convertToInvoice(drAny)
                        If invs IsNot Nothing Then
                            invoices.Add(invs)
                        End If

                    Next
                End If
                Return invoices
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' For V3.1- Analytics
    ''' </summary>
    ''' 

#Region " Analytics Methods"

    ''' <summary>
    ''' Thin wrapper that passes every filter through unchanged, including Nothing for the nullable
    ''' Guid filters, along with an open connection and a Nothing transaction. The DataTable comes
    ''' straight from InvoiceDAL.gf_GetDraftInvoices, and the connection closes when Using ends.
    ''' </summary>
    Public Shared Function gf_GetBillingDraftInvoices(_projectID As Guid?, _fromdate As Date, _todate As Date, clientid As Guid?, _principlaid As Guid?, _invmethod As String) As DataTable
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Return InvoiceDAL.gf_GetDraftInvoices(_projectID, _fromdate, _todate, clientid, _principlaid, _invmethod, connection, Nothing)
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the draft-invoice wrapper with an extra _aging value passed through untouched.
    ''' All filtering and aging logic lives in InvoiceDAL.gf_GetBillingOutstandings.
    ''' </summary>
    Public Shared Function gf_GetBillingOutstandings(_projectID As Guid?, _fromdate As Date, _todate As Date, clientid As Guid?, _principlaid As Guid?, _invmethod As String, _aging As Short) As DataTable
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Return InvoiceDAL.gf_GetBillingOutstandings(_projectID, _fromdate, _todate, clientid, _principlaid, _invmethod, _aging, connection, Nothing)
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other analytics wrappers, the dates here are nullable and arrive with a _status
    ''' text and a _sliptype. Everything is forwarded as-is to InvoiceDAL.gf_GetBillingProjects.
    ''' </summary>
    Public Shared Function gf_GetBillingProjects(_status As String, _sliptype As Short, _fromdate As Date?, _todate As Date?, clientid As Guid?, _principlaid As Guid?, _invmethod As String) As DataTable
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Return InvoiceDAL.gf_GetBillingProjects(_status, _sliptype, _fromdate, _todate, clientid, _principlaid, _invmethod, connection, Nothing)

            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forwards the widest filter set: dates, client and principal ids, method, export flag,
    ''' payment type, and an integer _valueFrom to _valueTo range. Nothing is checked or reordered
    ''' here, so a from value above the to value reaches the query unchanged.
    ''' </summary>
    Public Shared Function gf_GetBillingHistory(_projectID As Guid?, _fromdate As Date, _todate As Date, clientid As Guid?, _principleid As Guid?, _invmethod As String, _exported As Short, _paymentType As Short, _valueFrom As Integer, _valueTo As Integer) As DataTable
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Return InvoiceDAL.gf_GetBillingHistory(_projectID, _fromdate, _todate, clientid, _principleid, _invmethod, _exported, _paymentType, _valueFrom, _valueTo, connection, Nothing)
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same shape as gf_GetInvoiceDetail but backed by InvoiceDAL.gf_GetInvoicesByID. It has the
    ''' same results: first row only, and Nothing for a Nothing table, an empty table or a failed
    ''' mapping.
    ''' </summary>
    Public Shared Function gf_GetInvoicesID(_invoiceID As Guid) As Invoice
        Try
            Dim olclientSQLClass As New SQLNative
            Using cn As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (cn.State <> Data.ConnectionState.Open) Then cn.Open()
                Dim dt = InvoiceDAL.gf_GetInvoicesByID(_invoiceID, cn, Nothing)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Return convertToInvoice(dt(0))
                    End If
                Else
                    Return Nothing
                End If
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Turns the DAL count into a Boolean. Any value above zero means True, while zero or a
    ''' negative value means False. Example: a count of 3 returns True and a count of 0 returns
    ''' False.
    ''' </summary>
    Public Shared Function gf_CheckForUnpaidInvoicesForContact(contact_id As Guid) As Boolean
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Dim num = InvoiceDAL.gf_CheckForUnpaidInvoicesForContact(contact_id, connection, Nothing)
                If num > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Calls the ranged overload's DAL query with DateTime.MinValue and DateTime.MaxValue, the full
    ''' range DateTime can express, so that no date filter narrows the totals.
    ''' </summary>
    Public Shared Function gf_GetProjectInvoicesTotalDetail(projectId As Guid, olclientID As Integer) As DataTable
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Return InvoiceDAL.gf_GetProjectInvoicesTotalDetail(projectId, olclientID, DateTime.MinValue, DateTime.MaxValue, connection, Nothing)
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes the caller's fromdate and todate straight to the DAL with no defaulting or ordering
    ''' check.
    ''' </summary>
    Public Shared Function gf_GetProjectInvoicesTotalDetail(projectId As Guid, olclientID As Integer, fromdate As DateTime, todate As DateTime) As DataTable
        Try
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                Return InvoiceDAL.gf_GetProjectInvoicesTotalDetail(projectId, olclientID, fromdate, todate, connection, Nothing)
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Executes whatever SQL text the caller supplies, as-is, with no parameters. The first result
    ''' set is returned in a DataTable always named "project invoices_total", whatever the query
    ''' selects. Callers therefore build the entire statement themselves.
    ''' </summary>
    Public Shared Function gf_GetTable(sqlstr As String) As DataTable
        Try
            Dim da As SqlDataAdapter
            Dim sCommand As SqlCommand
            Dim resultdatatable As DataTable
            Dim olclientSQLClass As New SQLNative
            Using connection As New Data.SqlClient.SqlConnection(olclientSQLClass.ConnectionString)
                If (connection.State <> Data.ConnectionState.Open) Then
                    connection.Open()
                End If
                sCommand = connection.CreateCommand

                With sCommand
                    .CommandText = sqlstr
                    .CommandType = CommandType.Text
                    ' No transaction is attached, so the statement runs on its own in autocommit
                    ' mode.
                    .Transaction = Nothing
                End With

                resultdatatable = New DataTable("project invoices_total")
                da = New SqlClient.SqlDataAdapter(sCommand)
                ' Fill is given an already open connection, so it leaves the connection open.
                ' Closing it is left to the end of the Using block.
                da.Fill(resultdatatable)
                Return resultdatatable
            End Using
        Catch SQLEx As SqlException
            Throw SQLEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
