' Inserts one invoice line item row from an InvoiceLineItem object, inside a transaction supplied
' by the caller. The class has only shared members and cannot be instantiated.
' gf_CreateNewInvoiceLineItem maps each property to a named SQL parameter and turns unset nullable
' values into database NULLs. It runs the INSERT on the connection stored in session key cnGlobal,
' and committing or rolling back stays with whoever owns the transaction.
Imports System.Web


Public Class InvoiceLineItemDAL

    Private Shared _cmd As SqlClient.SqlCommand


    ''' <summary>
    ''' Private, so callers use the shared function directly and never need an instance.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the rows-affected count that ExecuteNonQuery reports for the single INSERT. Database
    ''' errors such as a duplicate key surface as a SqlException, not as a return value. _trn must
    ''' be a transaction begun on the session connection, or Nothing when that connection has no
    ''' open transaction, because SqlCommand will not execute with a transaction from another
    ''' connection.
    ''' </summary>
    Public Shared Function gf_CreateNewInvoiceLineItem(ByVal newinvoicelineitem As InvoiceLineItem, ByVal _con As SqlClient.SqlConnection, ByVal _trn As SqlClient.SqlTransaction) As Integer


        Dim _cmd As New SqlClient.SqlCommand
        ' The command runs on the per-session connection stored under cnGlobal, which must already
        ' be open when ExecuteNonQuery is reached.
        _cmd.Connection = HttpContext.Current.Session("cnGlobal")
        With _cmd
            ' SqlClient binds parameters by name, so the Add calls below need not follow this
            ' column order. Every @name here still needs a matching Add, or the server rejects the
            ' statement.
            .CommandText = "INSERT INTO invoice_lineitems (invoice_lineitem_id, project_id, invoice_id, ol_client_id, project_phase_id, project_jobcode_id, flag_cap, amount, qblinkid, modify_date, clc_budget_percent,clc_budget_fees_fixed,clc_actual_percent,clc_invoiced_percent,clc_invoiced_fees_fixed,invoice_bill_percent,invoice_bill_fees, clc_invoiced_fees_remaining,node_expanded_for_billing,flag_show_on_invoice)  VALUES (@invoice_lineitem_id, @project_id, @invoice_id, @ol_client_id, @project_phase_id, @project_jobcode_id, @flag_cap, @amount, @qblinkid, @modify_date, @clc_budget_percent, @clc_budget_fees_fixed, @clc_actual_percent, @clc_invoiced_percent, @clc_invoiced_fees_fixed, @invoice_bill_percent, @invoice_bill_fees, @clc_invoiced_fees_remaining,@node_expanded_for_billing,@flag_show_on_invoice)"
            .CommandType = CommandType.Text
            .Transaction = _trn


            ' The command is new, so this only guarantees an empty collection before the twenty
            ' parameters are added.
            .Parameters.Clear()
            ' The key is passed as is, with no HasValue check, so the caller must fill it before
            ' calling.
            .Parameters.Add(New SqlClient.SqlParameter("@invoice_lineitem_id", SqlDbType.UniqueIdentifier)).Value = newinvoicelineitem.invoice_lineitem_id
            ' Each nullable property follows this pattern: a value is sent unchanged, and an unset
            ' one becomes DBNull.Value so the column is stored as NULL. For example, an invoice_id
            ' with no value inserts NULL rather than a default Guid.
            .Parameters.Add(New SqlClient.SqlParameter("@invoice_id", SqlDbType.UniqueIdentifier)).Value = If(newinvoicelineitem.invoice_id.HasValue, newinvoicelineitem.invoice_id, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = If(newinvoicelineitem.project_id.HasValue, newinvoicelineitem.project_id, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@ol_client_id", SqlDbType.Int)).Value = If(newinvoicelineitem.ol_client_id.HasValue, newinvoicelineitem.ol_client_id, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@project_phase_id", SqlDbType.UniqueIdentifier)).Value = If(newinvoicelineitem.project_phase_id.HasValue, newinvoicelineitem.project_phase_id, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@project_jobcode_id", SqlDbType.UniqueIdentifier)).Value = If(newinvoicelineitem.project_jobcode_id.HasValue, newinvoicelineitem.project_jobcode_id, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@flag_cap", SqlDbType.Int)).Value = If(newinvoicelineitem.flag_cap.HasValue, newinvoicelineitem.flag_cap, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@amount", SqlDbType.Decimal)).Value = If(newinvoicelineitem.amount.HasValue, newinvoicelineitem.amount, DBNull.Value)
            ' qblinkid is a string, so both Nothing and an empty string become NULL; "" is never
            ' stored.
            .Parameters.Add(New SqlClient.SqlParameter("@qblinkid", SqlDbType.VarChar)).Value = If(String.IsNullOrEmpty(newinvoicelineitem.qblinkid), DBNull.Value, newinvoicelineitem.qblinkid)
            ' No timestamp is generated here, so modify_date is NULL unless the caller set it.
            .Parameters.Add(New SqlClient.SqlParameter("@modify_date", SqlDbType.DateTime)).Value = If(newinvoicelineitem.modify_date.HasValue, newinvoicelineitem.modify_date, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@clc_budget_percent", SqlDbType.Decimal)).Value = If(newinvoicelineitem.clc_budget_percent.HasValue, newinvoicelineitem.clc_budget_percent, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@clc_budget_fees_fixed", SqlDbType.Decimal)).Value = If(newinvoicelineitem.clc_budget_fees_fixed.HasValue, newinvoicelineitem.clc_budget_fees_fixed, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@clc_actual_percent", SqlDbType.Decimal)).Value = If(newinvoicelineitem.clc_actual_percent.HasValue, newinvoicelineitem.clc_actual_percent, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@clc_invoiced_percent", SqlDbType.Decimal)).Value = If(newinvoicelineitem.clc_invoiced_percent.HasValue, newinvoicelineitem.clc_invoiced_percent, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@clc_invoiced_fees_fixed", SqlDbType.Decimal)).Value = If(newinvoicelineitem.clc_invoiced_fees_fixed.HasValue, newinvoicelineitem.clc_invoiced_fees_fixed, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@invoice_bill_percent", SqlDbType.Decimal)).Value = If(newinvoicelineitem.invoice_bill_percent.HasValue, newinvoicelineitem.invoice_bill_percent, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@invoice_bill_fees", SqlDbType.Decimal)).Value = If(newinvoicelineitem.invoice_bill_fees.HasValue, newinvoicelineitem.invoice_bill_fees, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@clc_invoiced_fees_remaining", SqlDbType.Decimal)).Value = If(newinvoicelineitem.clc_invoiced_fees_remaining.HasValue, newinvoicelineitem.clc_invoiced_fees_remaining, DBNull.Value)
            ' Flag columns go as Int parameters, and whatever integer the caller holds is stored
            ' with no range check.
            .Parameters.Add(New SqlClient.SqlParameter("@node_expanded_for_billing", SqlDbType.Int)).Value = If(newinvoicelineitem.node_expanded_for_billing.HasValue, newinvoicelineitem.node_expanded_for_billing, DBNull.Value)
            .Parameters.Add(New SqlClient.SqlParameter("@flag_show_on_invoice", SqlDbType.Int)).Value = If(newinvoicelineitem.flag_show_on_invoice.HasValue, newinvoicelineitem.flag_show_on_invoice, DBNull.Value)
        End With
        ' The statement runs inside _trn, so the row becomes permanent only when the caller
        ' commits, and a rollback removes it.
        Return _cmd.ExecuteNonQuery
    End Function

End Class
