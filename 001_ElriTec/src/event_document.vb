' Holds one event_document link record and inserts, updates or deletes it through the
' SqlConnection stored in web session state under cnGlobal. Insert and update fill a DataSet
' through a SqlDataAdapter, let a SqlCommandBuilder generate the write command, edit a DataRow
' from the properties and push it back. Delete runs a DELETE through SQLNative. Each method
' reports success as a Boolean and turns any exception into False.
Imports System.Web

Public Class event_document

#Region "Reading and Writing Properties"
    '********************************************************************|+|********************************************************************
    '***** <Reading and Writing Properties> *****
    '********************************************************************|-|********************************************************************
    Private _event_document_id As Guid
    Private _event_id As Nullable(Of Short)
    Private _document_id As Guid
    Private _ol_client_id As Nullable(Of Short)
    '********************************************************************|+|********************************************************************
    '***** </Reading and Writing Properties> *****
    '********************************************************************|-|********************************************************************
#End Region

    ''' <summary>
    ''' These are replaced on every insert or update call, so they keep only the objects from the
    ''' latest call.
    ''' </summary>
    Dim _da_event_document As SqlClient.SqlDataAdapter
    Dim _ds_event_document As DataSet
    Dim _cmdBuilder As SqlClient.SqlCommandBuilder


    Public Property event_document_id() As Guid

        Get
            Return _event_document_id

        End Get
        Set(ByVal value As Guid)
            _event_document_id = value

        End Set
    End Property

    Public Property event_id() As Nullable(Of Short)

        Get
            Return _event_id

        End Get
        Set(ByVal value As Nullable(Of Short))
            _event_id = value

        End Set
    End Property

    Public Property document_id() As Guid

        Get
            Return _document_id

        End Get
        Set(ByVal value As Guid)
            _document_id = value

        End Set
    End Property

    Public Property ol_client_id() As Nullable(Of Short)

        Get
            Return _ol_client_id

        End Get
        Set(ByVal value As Nullable(Of Short))
            _ol_client_id = value

        End Set
    End Property


    Function Insert_event_document() As Boolean

        Dim _oRow As DataRow

        Try

            ' WHERE 1=2 returns no rows but still brings back the column schema, which yields an
            ' empty table ready for a new row. The connection is read from session state, so
            ' outside a request whose session holds cnGlobal this call fails and the Catch returns
            ' False.
            _da_event_document = New SqlClient.SqlDataAdapter("SELECT * FROM event_document WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            _ds_event_document = New DataSet()
            _da_event_document.Fill(_ds_event_document)

            ' Building the builder on the adapter lets Update generate the INSERT from the
            ' SELECT's schema.
            _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_event_document)

            _oRow = _ds_event_document.Tables(0).NewRow()

            _oRow.BeginEdit()

            ' VB compares a Guid with Nothing as the Guid default value, so an unassigned id is
            ' left out of the row; unset nullable shorts are skipped the same way, and their
            ' columns stay DBNull.
            If event_document_id <> Nothing Then _oRow("event_document_id") = event_document_id
            If event_id.HasValue Then _oRow("event_id") = event_id
            If document_id <> Nothing Then _oRow("document_id") = document_id
            If ol_client_id.HasValue Then _oRow("ol_client_id") = ol_client_id

            _oRow.EndEdit()

            _ds_event_document.Tables(0).Rows.Add(_oRow)

            _da_event_document.Update(_ds_event_document)

            Return True
        Catch ex As System.Exception
            Return False
        End Try

    End Function

    Function Update_event_document(ByVal p_id As Guid) As Boolean

        Dim _oRow As DataRow

        Try

            _da_event_document = New SqlClient.SqlDataAdapter("SELECT * FROM event_document WHERE event_document_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            _ds_event_document = New DataSet()
            _da_event_document.Fill(_ds_event_document)

            ' The builder can generate an UPDATE only when the SELECT returns a primary key or
            ' unique column; otherwise Update throws and the method returns False.
            _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_event_document)

            If _ds_event_document.Tables(0).Rows.Count = 0 Then Return False

            _oRow = _ds_event_document.Tables(0).Rows(0)

            _oRow.BeginEdit()

            ' When event_document_id is set, the key column is overwritten too, so a property
            ' value that differs from p_id changes the stored row's key.
            If event_document_id <> Nothing Then _oRow("event_document_id") = event_document_id
            If event_id.HasValue Then _oRow("event_id") = event_id
            If document_id <> Nothing Then _oRow("document_id") = document_id
            If ol_client_id.HasValue Then _oRow("ol_client_id") = ol_client_id

            _oRow.EndEdit()

            ' By default the builder's UPDATE matches on the values Fill read, so a row changed
            ' elsewhere since then raises a concurrency exception, which ends up as False.
            _da_event_document.Update(_ds_event_document)

            Return True
        Catch ex As System.Exception
            Return False
        End Try

    End Function

    Function Delete_event_document(ByVal p_id As Guid) As Boolean

        Try

            Dim sql As String = "DELETE FROM event_document WHERE event_document_id = '" & p_id.ToString() & "';"
            Dim x As New SQLNative()
            ' A result of 0 from ExecuteSql gives False and any other result gives True; for
            ' example, 1 yields True. IIf returns Object, which the Return converts to Boolean.
            Return IIf(x.ExecuteSql(sql, False) = 0, False, True)

        Catch ex As Exception
            Return False
        End Try

    End Function


End Class
