' Writes one email attachment record into the email_attachment table, using a connection and
' transaction the caller supplies. gf_save copies each property of the passed EmailAttactmentBLL
' into a named parameter of a single INSERT and returns the affected-row count. Opening the
' connection and committing or rolling back stay with the caller.
Imports System.Data

Imports System.Data.SqlClient

Imports Microsoft.VisualBasic
Public Class EmailAttachmentDAL
    ''' <summary>
    ''' This field is Shared; gf_save builds its own local command on each call and does not use it.
    ''' </summary>
    Private Shared _cmd As SqlCommand


    ''' <summary>
    ''' email_attachment_id, email_id and ol_client_id are sent exactly as given, while every other
    ''' column can end up NULL.
    ''' </summary>
    Public Shared Function gf_save(ByVal _emailAtchmnt As EmailAttactmentBLL, _
                             ByVal _con As SqlConnection, _
                              ByVal _trn As SqlTransaction) As Integer
        Dim _cmd As SqlCommand = _con.CreateCommand
        With _cmd
            .CommandText = "insert into email_attachment(  email_attachment_id, email_id, filepath, create_date, created_by_id, modified_by_id, modify_date, ol_client_id, document_id, filename_original, filename_encoded, filename_used ) Values(@email_attachment_id, @email_id, @filepath, @create_date, @created_by_id, @modified_by_id, @modify_date, @ol_client_id, @document_id, @filename_original, @filename_encoded, @filename_used)"
            .CommandType = CommandType.Text
            ' SqlClient will not run a command on a connection with a pending local transaction
            ' unless the command is enlisted in it, and enlisting ties this insert to the caller's
            ' commit or rollback.
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@email_attachment_id", SqlDbType.UniqueIdentifier)).Value = _emailAtchmnt.email_attachment_id
            .Parameters.Add(New SqlParameter("@email_id", SqlDbType.UniqueIdentifier)).Value = _emailAtchmnt.email_id
            ' Both Nothing and "" become DBNull, so an empty path is stored as NULL. CObj gives
            ' the If operator the common type Object, since String and DBNull share no other type.
            .Parameters.Add(New SqlParameter("@filepath", SqlDbType.VarChar)).Value = If(String.IsNullOrEmpty(_emailAtchmnt.filepath), DBNull.Value, CObj(_emailAtchmnt.filepath))
            ' An unset nullable sends NULL; for example, create_date = Nothing writes NULL, and a
            ' value writes that DateTime.
            .Parameters.Add(New SqlParameter("@create_date", SqlDbType.DateTime)).Value = If(_emailAtchmnt.create_date.HasValue, CObj(_emailAtchmnt.create_date), DBNull.Value)
            .Parameters.Add(New SqlParameter("@created_by_id", SqlDbType.UniqueIdentifier)).Value = If(_emailAtchmnt.created_by_id.HasValue, CObj(_emailAtchmnt.created_by_id), DBNull.Value)
            .Parameters.Add(New SqlParameter("@modified_by_id", SqlDbType.UniqueIdentifier)).Value = If(_emailAtchmnt.modified_by_id.HasValue, CObj(_emailAtchmnt.modified_by_id), DBNull.Value)
            .Parameters.Add(New SqlParameter("@modify_date", SqlDbType.DateTime)).Value = If(_emailAtchmnt.modify_date.HasValue, CObj(_emailAtchmnt.modify_date), DBNull.Value)
            .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = _emailAtchmnt.ol_client_id
            .Parameters.Add(New SqlParameter("@document_id", SqlDbType.UniqueIdentifier)).Value = If(_emailAtchmnt.document_id.HasValue, CObj(_emailAtchmnt.document_id), DBNull.Value)
            .Parameters.Add(New SqlParameter("@filename_original", SqlDbType.VarChar)).Value = If(String.IsNullOrEmpty(_emailAtchmnt.filename_original), DBNull.Value, CObj(_emailAtchmnt.filename_original))
            .Parameters.Add(New SqlParameter("@filename_encoded", SqlDbType.VarChar)).Value = If(String.IsNullOrEmpty(_emailAtchmnt.filename_encoded), DBNull.Value, CObj(_emailAtchmnt.filename_encoded))
            .Parameters.Add(New SqlParameter("@filename_used", SqlDbType.VarChar)).Value = If(String.IsNullOrEmpty(_emailAtchmnt.filename_used), DBNull.Value, CObj(_emailAtchmnt.filename_used))

        End With

        ' Returns the row count the server reports for this single-row insert, normally 1; server
        ' errors propagate as exceptions.
        Return _cmd.ExecuteNonQuery()
    End Function

End Class
