' Persists email records through connections and transactions owned by the caller. gf_save maps
' every field of an EmailBLL to a named parameter of one INSERT, turning empty strings and unset
' nullable values into NULL. gf_Update passes a column list and the key column to
' TypeHelper.gf_InitilizeUpdateCommand, which prepares the command before it runs. Each call
' creates a fresh command from the passed connection, so calls share no per-call state.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Public Class EmailDAL
    ''' <summary>
    ''' This field is Shared; gf_save and gf_Update do not use it and build their own local command
    ''' on every call.
    ''' </summary>
    Private Shared _cmd As SqlCommand

#Region "General Functions"
    ''' <summary>
    ''' Inserts one email row; only email_id and ol_client_id are sent without a NULL mapping.
    ''' </summary>
    Public Shared Function gf_save(ByVal _email As EmailBLL, _
                              ByVal _con As SqlConnection, _
                               ByVal _trn As SqlTransaction) As Integer
        Dim _cmd As SqlCommand = _con.CreateCommand
        With _cmd
            .CommandText = "insert into email( email_id, category, created_by_id, create_date, document_id, email_bcc, email_cc, email_date, email_format_type, email_from, email_html_body,  email_sent_on, email_status, email_subject, email_text_body, email_to, modify_date, modified_by_id,  receive_date, ol_client_id, email_path, clc_project_name)  Values(@email_id, @category, @created_by_id, @create_date, @document_id, @email_bcc, @email_cc, @email_date, @email_format_type, @email_from, @email_html_body,  @email_sent_on, @email_status, @email_subject, @email_text_body, @email_to, @modify_date, @modified_by_id,  @receive_date, @ol_client_id, @email_path, @clc_project_name)"
            .CommandType = CommandType.Text
            ' A command on a connection with an open local transaction must carry that transaction
            ' or SqlClient refuses to execute it; it also makes the insert part of the caller's
            ' commit or rollback.
            .Transaction = _trn
            .Parameters.Clear()
            ' Parameters are added in a different order from the INSERT column list, which does no
            ' harm because SqlClient binds by name. A new column therefore needs a matching @name
            ' here and in both lists of the SQL text, not a matching position.
            .Parameters.Add(New SqlParameter("@email_id", SqlDbType.UniqueIdentifier)).Value = _email.email_id
            ' String.IsNullOrEmpty sends both Nothing and "" as NULL, and CObj gives the If
            ' operator Object as a common type with DBNull.Value.
            .Parameters.Add(New SqlParameter("@category", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.category), DBNull.Value, CObj(_email.category))
            .Parameters.Add(New SqlParameter("@created_by_id", SqlDbType.UniqueIdentifier)).Value = If(_email.created_by_id.HasValue, CObj(_email.created_by_id), DBNull.Value)
            .Parameters.Add(New SqlParameter("@modified_by_id", SqlDbType.UniqueIdentifier)).Value = If(_email.modified_by_id.HasValue, CObj(_email.modified_by_id), DBNull.Value)
            .Parameters.Add(New SqlParameter("@document_id", SqlDbType.UniqueIdentifier)).Value = If(_email.document_id.HasValue, CObj(_email.document_id), DBNull.Value)
            .Parameters.Add(New SqlParameter("@email_bcc", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_bcc), DBNull.Value, CObj(_email.email_bcc))
            .Parameters.Add(New SqlParameter("@email_cc", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_cc), DBNull.Value, CObj(_email.email_cc))
            .Parameters.Add(New SqlParameter("@email_format_type", SqlDbType.VarChar)).Value = If(String.IsNullOrEmpty(_email.email_format_type), DBNull.Value, CObj(_email.email_format_type))
            .Parameters.Add(New SqlParameter("@email_from", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_from), DBNull.Value, CObj(_email.email_from))
            .Parameters.Add(New SqlParameter("@email_html_body", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_html_body), DBNull.Value, CObj(_email.email_html_body))
            .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = _email.ol_client_id
            .Parameters.Add(New SqlParameter("@create_date", SqlDbType.DateTime)).Value = If(_email.create_date.HasValue, CObj(_email.create_date), DBNull.Value)
            .Parameters.Add(New SqlParameter("@modify_date", SqlDbType.DateTime)).Value = If(_email.modify_date.HasValue, CObj(_email.modify_date), DBNull.Value)
            .Parameters.Add(New SqlParameter("@email_sent_on", SqlDbType.DateTime)).Value = If(_email.email_sent_on.HasValue, CObj(_email.email_sent_on), DBNull.Value)
            .Parameters.Add(New SqlParameter("@email_status", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_status), DBNull.Value, CObj(_email.email_status))
            .Parameters.Add(New SqlParameter("@email_subject", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_subject), DBNull.Value, CObj(_email.email_subject))
            ' Only the text body is declared NText; the other strings are NVarChar, except the
            ' format type, which is VarChar.
            .Parameters.Add(New SqlParameter("@email_text_body", SqlDbType.NText)).Value = If(String.IsNullOrEmpty(_email.email_text_body), DBNull.Value, CObj(_email.email_text_body))
            .Parameters.Add(New SqlParameter("@email_to", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_to), DBNull.Value, CObj(_email.email_to))
            .Parameters.Add(New SqlParameter("@email_path", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.email_path), DBNull.Value, CObj(_email.email_path))
            .Parameters.Add(New SqlParameter("@clc_project_name", SqlDbType.NVarChar)).Value = If(String.IsNullOrEmpty(_email.clc_project_name), DBNull.Value, CObj(_email.clc_project_name))
            .Parameters.Add(New SqlParameter("@email_date", SqlDbType.DateTime)).Value = If(_email.email_date.HasValue, CObj(_email.email_date), DBNull.Value)
            .Parameters.Add(New SqlParameter("@receive_date", SqlDbType.DateTime)).Value = If(_email.receive_date.HasValue, CObj(_email.receive_date), DBNull.Value)

        End With
        ' Returns the affected-row count the server reports, normally 1 for this single-row
        ' insert.
        Return _cmd.ExecuteNonQuery()


    End Function

    ''' <summary>
    ''' Updates an existing email row keyed on email_id and returns the count that ExecuteNonQuery
    ''' reports for the command the helper built.
    ''' </summary>
    Public Shared Function gf_Update(ByVal _email As EmailBLL, _
                              ByVal _con As SqlConnection, _
                              ByVal _trn As SqlTransaction) As Integer
        Dim _cmd As SqlCommand = _con.CreateCommand

        ' This list also names not_in_email, which gf_save never writes, and the key email_id
        ' itself.
        Dim _nonKeyCols As String = "email_id, category, created_by_id, create_date, document_id, email_bcc, email_cc, email_date, email_format_type, email_from, email_html_body,  email_sent_on, email_status, email_subject, email_text_body, email_to, modify_date, modified_by_id, not_in_email, receive_date, ol_client_id, email_path, clc_project_name "
        ' The helper receives the new command, the table name, the column list, the key column and
        ' the EmailBLL, and it must leave the command ready to execute, because the next line runs
        ' it directly.
        Call TypeHelper.gf_InitilizeUpdateCommand(_cmd, " EMAIL", _nonKeyCols, "email_id", _email)
        Return _cmd.ExecuteNonQuery()

    End Function

#End Region
End Class
