' Keeps one search result, a DataTable plus its table name, in the ASP.NET session under a key
' equal to the session's own ID. FillSearchedResultSet replaces whatever is stored there.
' GetSearchedResultSet first stores an empty table with an empty name if the slot is empty, so
' callers never receive Nothing.
Imports System.Web
Imports System.Web.UI

Public Class SearchedResultSet
    Private _DataTable As DataTable
    Public Property DataTable() As DataTable
        Get
            Return Me._DataTable
        End Get
        Set(ByVal value As DataTable)
            Me._DataTable = value
        End Set
    End Property

    Private _TableName As String
    Public Property TableName() As String
        Get
            Return Me._TableName
        End Get
        Set(ByVal value As String)
            Me._TableName = value
        End Set
    End Property

    Public Shared Sub FillSearchedResultSet(ByRef _page As Page, _
                                       ByVal _tableName As String, _
                                        ByVal _dataTable As DataTable)


        Dim srs As New SearchedResultSet

        srs.DataTable = _dataTable
        srs.TableName = _tableName

        ' Each call overwrites the earlier result, so a session holds at most one set at a time.
        _page.Session(_page.Session.SessionID) = srs

    End Sub
    Public Shared Function GetSearchedResultSet(ByRef _page As Page) As SearchedResultSet

        If _page.Session(_page.Session.SessionID) Is Nothing Then
            Dim srs As New SearchedResultSet
            srs.DataTable = New DataTable
            srs.TableName = String.Empty

            _page.Session(_page.Session.SessionID) = srs

        End If


        ' The cast needs the slot to hold a SearchedResultSet, since no other type is stored under
        ' this key.
        Return CType(_page.Session(_page.Session.SessionID), SearchedResultSet)

    End Function
End Class
