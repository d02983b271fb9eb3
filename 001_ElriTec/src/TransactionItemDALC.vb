Imports System.Data.SqlClient
Public Class TransactionItemDALC
    ''' <summary>
    ''' Shared by every call, and each method assigns a new command to it first, so it only holds
    ''' the command of the most recent call.
    ''' </summary>
    <ThreadStatic()> Private Shared _cmd As SqlCommand
    ''' <summary>
    ''' The constructor is private so the class cannot be instantiated, and every member is called
    ''' through the class as Shared.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Runs inside _trn, so the connection must be open. Returns rows affected, which is 1 when the
    ''' insert succeeds.
    ''' </summary>
    Public Overloads Shared Function gf_CreateNewTransactionItem(ByVal _transItem As TransactionItem,
                                                                 ByVal _con As SqlConnection,
                                                                 ByVal _trn As SqlTransaction) As Integer
        ' The command comes from the caller's connection, and the caller opens and closes that
        ' connection.
        _cmd = _con.CreateCommand()
        With _cmd
            ' Each column here has a placeholder named "@" plus the column name, and
            ' lf_AddParameters adds parameters under those same names. A column added here must
            ' also be added to the lists in lf_AddParameters and gf_UpdateTransactionItem, in the
            ' same spelling.
            .CommandText = "INSERT INTO transaction_items " &
           "(transaction_item_id, account_code, account_text, amount, contact_id, project_id, ol_client_id, invoice_id, invoice_id_last, invoice_id_on, flag_retainer, " &
                " flag_retainer_payment_to, flag_payment, flag_refund, flag_credit, flag_exported_for_accounting, flag_export_overpaid, tran_item_date, created_by_id, " &
                " modified_by_id, create_date, modify_date, flag_retainer_refund, trans_type, trans_id, " &
                 "flag_adjustment, notes, refund_id, " &
               "amount_refund, " &
                " amount_refund_retainer, " &
                "temp_project_number, " &
                "clc_credit, " &
                "clc_payment, " &
                "clc_retainer, " &
                "clc_refund, " &
                "clc_retainerrefund, " &
                "qblinkid) " &
                " VALUES" & _
               "( @transaction_item_id, @account_code, @account_text, @amount, @contact_id, @project_id, @ol_client_id, @invoice_id, @invoice_id_last, @invoice_id_on, @flag_retainer, " & _
                " @flag_retainer_payment_to, @flag_payment, @flag_refund, @flag_credit, @flag_exported_for_accounting, @flag_export_overpaid, @tran_item_date, @created_by_id, " & _
                " @modified_by_id, @create_date, @modify_date, @flag_retainer_refund, @trans_type, @trans_id, " & _
                "@flag_adjustment, @notes, @refund_id, " & _
           "@amount_refund, " & _
           " @amount_refund_retainer, " & _
           "@temp_project_number, " & _
           "@clc_credit, " & _
           "@clc_payment, " & _
           "@clc_retainer, " & _
           "@clc_refund, " & _
           "@clc_retainerrefund, " & _
           "@qblinkid)"
            .CommandType = CommandType.Text
            ' SqlClient will not run a command on a connection with a pending local transaction
            ' unless the command carries that transaction, so this must be the transaction begun
            ' on _con.
            .Transaction = _trn
            .Parameters.Clear()

            ' The parameters are built by reflection over the item's public properties. A
            ' placeholder whose column has no property of the same name gets no parameter, and SQL
            ' Server then rejects the insert.
            lf_AddParameters(_cmd, _transItem)
        End With
        Return _cmd.ExecuteNonQuery()

    End Function
    Private Shared Function lf_getUpdteString(ByVal basestr As String) As String
        Dim str As String = basestr
        Dim strarray() As String = str.Split(","c)
        Dim strBulder As New Text.StringBuilder("")
        For Each s As String In strarray
            strBulder.Append(s + "= @" + s + ",")
        Next
        ' Split always yields at least one element, so the loop always leaves a trailing comma to
        ' strip.
        If strBulder.ToString.LastIndexOf(",") = strBulder.Length - 1 Then
            Return strBulder.ToString.Substring(0, strBulder.Length - 1)
        Else
            ' Reached only if the builder does not end in a comma.
            Return strBulder.ToString
        End If
    End Function
    ''' <summary>
    ''' Returns the rows affected by the UPDATE that TypeHelper builds on _cmd.
    ''' </summary>
    Public Shared Function gf_UpdateTransactionItem(ByVal _transItem As TransactionItem, _
                                                   ByVal _con As SqlConnection, _
                                                   ByVal _trn As SqlTransaction) As Integer

        _cmd = _con.CreateCommand()
        ' Set before the helper fills the command, for the same reason as in the insert.
        _cmd.Transaction = _trn
        ' This holds the same columns, in the same order, as the INSERT and lf_AddParameters.
        Dim strarray As String = "transaction_item_id, account_code, account_text, amount, contact_id, project_id, ol_client_id, invoice_id, invoice_id_last, invoice_id_on, flag_retainer, " &
            " flag_retainer_payment_to, flag_payment, flag_refund, flag_credit, flag_exported_for_accounting, flag_export_overpaid, tran_item_date, created_by_id, " &
            " modified_by_id, create_date, modify_date, flag_retainer_refund, trans_type, trans_id, " &
            "flag_adjustment, notes, refund_id, amount_refund,  amount_refund_retainer, temp_project_number, clc_credit, clc_payment, clc_retainer, clc_refund, clc_retainerrefund, qblinkid"
        ' transaction_item_id is passed separately as the key that identifies the row.
        TypeHelper.gf_InitilizeUpdateCommand(_cmd, _
                                         "transaction_items", strarray, _
                                         "transaction_item_id", _transItem)

        Return _cmd.ExecuteNonQuery()

    End Function
    ''' <summary>
    ''' Returns 0 when no item has this id.
    ''' </summary>
    Public Shared Function gf_DeleteTransactionItem(ByVal transactionitemid As Guid, _
                                                    ByVal _con As SqlConnection, _
                                                    ByVal _trn As SqlTransaction) As Integer
        ' Deletes at most the one row whose key equals the given id.
        _cmd = _con.CreateCommand()
        _cmd.Transaction = _trn
        With _cmd
            .CommandText = " delete from transaction_items " & _
                " where transaction_item_id=@transaction_item_id"
            .CommandType = CommandType.Text
            .Parameters.Clear()

            ' The Guid is typed as UniqueIdentifier explicitly, so it matches the key column's
            ' type.
            .Parameters.Add(New SqlParameter("@transaction_item_id", SqlDbType.UniqueIdentifier)).Value = transactionitemid

        End With
        Return _cmd.ExecuteNonQuery
    End Function

    ''' <summary>
    ''' Returns every item of one transaction, with the project number and name and the invoice
    ''' number joined in for display. Left joins keep items that have no project or invoice, and
    ''' those added columns come back as NULL.
    ''' </summary>
    Public Shared Function gf_GetTransactionItemsByTransID(ByVal transid As Guid, _
                                            ByVal _con As SqlConnection, _
                                             ByVal _trn As SqlTransaction) As DataTable
        Dim da As SqlDataAdapter
        Dim dt As DataTable
        _cmd = _con.CreateCommand()
        With _cmd
            ' tInvoice_id_on hides the linked invoice of retainer payments. For example, a row
            ' with invoice_id_on set and flag_retainer_payment_to = 1 yields NULL, and any other
            ' row yields invoice_id_on unchanged.
            .CommandText = "select transaction_items.*,p.project_number as _tProjectnumber " &
                ",p.project_name as _tProjectName, i.invoice_number as TInvoice_Number," &
                "case when (invoice_id_on IS not null and flag_retainer_payment_to=1) then null else invoice_id_on end as tInvoice_id_on " &
                "from  transaction_items " & _
                        "left outer join project p on p.project_id= transaction_items.project_id " & _
                        "left join invoice i on i.invoice_id=transaction_items.invoice_id " & _
                        "where  trans_id=@trans_id"

            .CommandType = CommandType.Text
            ' Running inside the caller's transaction lets the select see items that the same
            ' transaction has just inserted.
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@trans_id", SqlDbType.UniqueIdentifier)).Value = transid
        End With
        ' When the transaction has no items, the table is still returned, with its columns and no
        ' rows.
        dt = New DataTable("Transaction Items")
        da = New SqlDataAdapter(_cmd)
        ' Fill opens the connection itself if it is closed and closes it again afterwards. An open
        ' connection, as the transaction requires, is left open.
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Rebuilds the command's parameter set from the item. It produces one parameter per listed
    ''' column that has a public property of the same name on the item's runtime type, and it skips
    ''' columns with no such property.
    ''' </summary>
    Public Shared Function lf_AddParameters(ByRef _cmd As SqlCommand, ByVal _trnItem As TransactionItem) As Integer
        Dim prm As SqlParameter
        Dim pmt As SqlDbType
        Dim pmv As Object
        Dim _prnType As Type = _trnItem.GetType
        ' Must name the same columns as the INSERT and UPDATE lists, because parameter names are
        ' taken from here.
        Dim strarray As String = "transaction_item_id, account_code, account_text, amount, contact_id, project_id, ol_client_id, invoice_id, invoice_id_last, invoice_id_on, flag_retainer, " &
            " flag_retainer_payment_to, flag_payment, flag_refund, flag_credit, flag_exported_for_accounting, flag_export_overpaid, tran_item_date, created_by_id, " &
            " modified_by_id, create_date, modify_date, flag_retainer_refund, trans_type, trans_id, " &
            "flag_adjustment, notes, refund_id, amount_refund,  amount_refund_retainer, temp_project_number, clc_credit, clc_payment, clc_retainer, clc_refund, clc_retainerrefund, qblinkid"


        Dim arrayStr() As String = strarray.Split(","c)
        Dim s As String
        Dim _pr As Reflection.PropertyInfo
        With _cmd
            ' Set once, not per property, so each helper call starts from the previous property's
            ' type and value.
            pmt = SqlDbType.Variant
            ' DBNull.Value is the starting value the helper works from before any property has
            ' been read.
            pmv = DBNull.Value
            .Parameters.Clear()

            prm = New SqlParameter
            For Each s In arrayStr
                ' Trimmed because the list has spaces after its commas. GetProperty without
                ' binding flags matches names case-sensitively.
                _pr = _prnType.GetProperty(s.Trim())
                If _pr IsNot Nothing Then
                    ' pmt and pmv are handed over for the helper to fill with this property's SQL
                    ' type and value.
                    TypeHelper.gf_SetPrmSQlTypeAndValue(_trnItem, _pr, pmt, pmv)
                    ' A new SqlParameter is made for each property, because one parameter object
                    ' cannot belong to two entries in the collection.
                    prm = New SqlParameter
                    prm.SqlDbType = pmt
                    ' The name is trimmed here as well, so it matches the "@column" placeholders
                    ' in the SQL text.
                    prm.ParameterName = "@" & s.Trim()
                    prm.Value = pmv
                    .Parameters.Add(prm)
                End If

            Next
        End With
        ' Always returns 1, whatever was added.
        Return 1

    End Function
    ''' <summary>
    ''' Picks a SQL type by matching the property's full type name, then sets the value. A type that
    ''' matches no branch, such as Boolean, keeps the SQL type the caller passed in. For example,
    ''' after a String property the type is still NVarChar, so a True value is sent as NVarChar.
    ''' </summary>
    Private Shared Sub lf_SetPrmSQlTypeAndValue(ByVal _trnItem As TransactionItem, _
                                                ByVal _pr As Reflection.PropertyInfo, _
                                                ByRef _prmsqltype As SqlDbType, _
                                                ByRef _prmvalue As Object)
        Dim val As Object
        ' FullName.Contains also matches Nullable(Of T), whose full name embeds the inner type's
        ' name.
        If _pr.PropertyType.FullName.Contains("System.Int32") Then
            _prmsqltype = SqlDbType.Int
            ' Int properties and Nullable(Of Integer) are read here, and the value is read again
            ' below for every type.
            val = _pr.GetValue(_trnItem, Nothing)
        ElseIf _pr.PropertyType.FullName.Contains("System.Guid") Then
            _prmsqltype = SqlDbType.UniqueIdentifier
        ElseIf _pr.PropertyType.FullName.Contains("System.DateTime") Then
            _prmsqltype = SqlDbType.DateTime
        ElseIf _pr.PropertyType.FullName.Contains("System.Double") Then
            ' Double properties are sent as Decimal parameters.
            _prmsqltype = SqlDbType.Decimal
        ElseIf _pr.PropertyType.FullName.Contains("System.String") Then
            _prmsqltype = SqlDbType.NVarChar

        End If
        val = _pr.GetValue(_trnItem, Nothing)
        ' The value is converted according to the chosen SQL type, not the property type.
        If _prmsqltype = SqlDbType.NVarChar Then
            ' Blank text is stored as NULL, not as an empty string.
            If val Is Nothing OrElse String.IsNullOrEmpty(val.ToString) Then
                _prmvalue = DBNull.Value
            Else
                _prmvalue = val
            End If
        ElseIf _prmsqltype = SqlDbType.Variant Then

            'do nothing
        Else
            ' A Nullable property with no value boxes to Nothing. A parameter whose Value is
            ' Nothing counts as not supplied, so DBNull.Value is sent instead to write NULL.
            If val Is Nothing Then
                _prmvalue = DBNull.Value
            Else
                _prmvalue = val
            End If
        End If

    End Sub
End Class
