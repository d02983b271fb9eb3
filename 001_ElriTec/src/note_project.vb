''' <summary>
''' Holds one note_project row linking a note to a project, plus a string column note_id_old, and
''' saves it with the same DataSet and command builder pattern as the other link classes.
''' Update_note_project finds its row either by the link's own key or by note_id.
''' Delete_note_project removes either a single note–project pair or every project link of a note.
''' Properties left at their default are never written. Insert and update take their SqlConnection
''' from the session entry "cnGlobal".
''' </summary>
Public Class note_project
    Private _note_project_id As Guid
    Private _note_id As Guid
    Private _project_id As Guid
    Private _ol_client_id As Short
    ''' <summary>
    ''' Unlike the other ids this one is a String, so both Nothing and "" cause the column to be
    ''' skipped.
    ''' </summary>
    Private _note_id_old As String
    Private _ds_note_project As DataSet
    Private _da_note_project As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    Public Property note_project_id() As Guid
        Get
            Return _note_project_id
        End Get
        Set(ByVal Value As Guid)
            _note_project_id = Value
        End Set
    End Property

    Public Property note_id() As Guid
        Get
            Return _note_id
        End Get
        Set(ByVal Value As Guid)
            _note_id = Value
        End Set
    End Property

    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal Value As Guid)
            _project_id = Value
        End Set
    End Property

    Public Property ol_client_id() As Short
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Short)
            _ol_client_id = Value
        End Set
    End Property

    Public Property note_id_old() As String
        Get
            Return _note_id_old
        End Get
        Set(ByVal Value As String)
            _note_id_old = Value
        End Set
    End Property

  Public Function Insert_note_project() As Boolean

        ' The 1=2 filter matches nothing, so Fill returns only the column layout that NewRow and
        ' the builder's INSERT rely on.
        _da_note_project = New SqlClient.SqlDataAdapter("SELECT * FROM note_project WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_note_project = New DataSet
        _da_note_project.Fill(_ds_note_project)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_note_project)
        Dim dr As DataRow = _ds_note_project.Tables(0).NewRow
        dr.BeginEdit()
        If note_project_id <> Nothing Then
          dr("note_project_id") = note_project_id
        End If
        If note_id <> Nothing Then
            dr("note_id") = note_id
        End If
        If project_id <> Nothing Then
            dr("project_id") = project_id
        End If
        If ol_client_id <> Nothing Then
            dr("ol_client_id") = ol_client_id
        End If
        If note_id_old <> Nothing Then
            dr("note_id_old") = note_id_old
        End If
        dr.EndEdit()
        _ds_note_project.Tables(0).Rows.Add(dr)
        _da_note_project.Update(_ds_note_project)
        Return True
    End Function
    ''' <summary>
    ''' With noteid empty, the row is found by note_project_id = p_id. Otherwise p_id is ignored and
    ''' the row is found by note_id. Only Rows(0) is edited, so if a note has three project links,
    ''' only the first row Fill returns is changed.
    ''' </summary>
    Public Function Update_note_project(ByVal p_id As Guid,Optional noteid As String="") As Boolean
        Dim strsql as string 
        If noteid="" Then 
          strsql="SELECT * FROM note_project WHERE note_project_id = '" & p_id.ToString() & "';"
        Else
          strsql="SELECT * FROM note_project WHERE note_id = @noteid;"
        End If
          _da_note_project = New SqlClient.SqlDataAdapter(strsql, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        If noteid<>"" Then
          ' The parameter is added before Fill so that @noteid has a value when the SELECT runs.
          _da_note_project.SelectCommand.Parameters.AddWithValue("@noteid", noteid)
        End If
        _ds_note_project = New DataSet
        _da_note_project.Fill(_ds_note_project)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_note_project)
        ' When no row matches either lookup, the method returns False and writes nothing.
        If (_ds_note_project.Tables(0).Rows.Count = 0) Then
            Return False
        End If
        Dim dr As DataRow
        dr = _ds_note_project.Tables(0).Rows(0)
        dr.BeginEdit()
        If note_project_id <> Nothing Then
          dr("note_project_id") = note_project_id
        End If
        ' In the note_id lookup, assigning a different note_id moves the found link to another
        ' note.
        If note_id <> Nothing Then
            dr("note_id") = note_id
        End If
        If project_id <> Nothing Then
            dr("project_id") = project_id
        End If
        If ol_client_id <> Nothing Then
            dr("ol_client_id") = ol_client_id
        End If
        If note_id_old <> Nothing Then
            dr("note_id_old") = note_id_old
        End If
        dr.EndEdit()
        _da_note_project.Update(_ds_note_project)
        Return True
    End Function

   ''' <summary>
   ''' A non-blank project_id limits the delete to one pair and has its single quotes doubled before
   ''' it is embedded. A blank or whitespace-only value deletes every note_project row of the note,
   ''' so "  " trims to "" and removes all of that note's links.
   ''' </summary>
   Public Function Delete_note_project(ByVal note_id As Guid, Optional project_id As String = "") As Boolean
     Dim strSQL As String 
     If project_id.Trim()<>"" Then 
        strSQL = "DELETE FROM note_project WHERE note_id = '" & note_id.ToString() & "' AND project_id='" & project_id.ToString().Replace("'", "''") & "';"
      Else
        strSQL =  "DELETE FROM note_project WHERE note_id = '" & note_id.ToString() & "';"
      End If  
        Dim nSql As New ElriTec.SQLNative
        return nSql.ExecuteSql(strSQL, False)
    End Function
End Class
