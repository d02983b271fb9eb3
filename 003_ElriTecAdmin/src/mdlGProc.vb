''' <summary>
''' Procedures of the admin pages: the check that a database is a company file, the default SQL
''' Server login of the program, and the check that a copied data file is free.
''' </summary>
Public Module mdlGProc

    ''' <summary>The tables the program and the admin pages need to open a company file.</summary>
    Private ReadOnly fs_RequiredTables() As String = {"ol_client", "user_table", "preferences", "invoice_defaults", "pref_document_template", "document"}

    ''' <summary>
    ''' "" when the open database pCN is a company file (it holds the required tables and its
    ''' ol_client row), otherwise the message to show.
    ''' </summary>
    Public Function fp_checkValidDB(ByVal pCN As SqlClient.SqlConnection) As String
        Dim lo_Tables As New List(Of String)
        Using lo_Cmd As New SqlClient.SqlCommand("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES;", pCN)
            Using lo_Reader As SqlClient.SqlDataReader = lo_Cmd.ExecuteReader()
                While lo_Reader.Read()
                    lo_Tables.Add(lo_Reader.GetString(0).ToLower)
                End While
            End Using
        End Using
        Dim lo_Missing As New List(Of String)
        For Each ls_Table As String In fs_RequiredTables
            If Not lo_Tables.Contains(ls_Table) Then lo_Missing.Add(ls_Table)
        Next
        If lo_Missing.Count > 0 Then
            Return "The database " & pCN.Database & " is not a valid company data file: the table(s) " & String.Join(", ", lo_Missing.ToArray) & " could not be found."
        End If
        Using lo_Cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM ol_client;", pCN)
            If CInt(lo_Cmd.ExecuteScalar()) = 0 Then
                Return "The database " & pCN.Database & " is not a valid company data file: it has no company record (ol_client)."
            End If
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Creates the program's default SQL Server login (AOEOSQL, password admin, as the Open page
    ''' tells the user) with the server role it needs to create and attach databases, unless the
    ''' login exists. Needs a connection of a server administrator.
    ''' </summary>
    Public Function gf_CreateSQLAccounts(ByVal pCN As SqlClient.SqlConnection) As Boolean
        Dim ls_SQL As String = "IF NOT EXISTS (SELECT name FROM master.sys.server_principals WHERE name = 'AOEOSQL')" & vbCrLf
        ls_SQL += "BEGIN" & vbCrLf
        ls_SQL += "CREATE LOGIN [AOEOSQL] WITH PASSWORD = 'admin', CHECK_POLICY = OFF;" & vbCrLf
        ls_SQL += "EXEC master..sp_addsrvrolemember 'AOEOSQL', 'sysadmin';" & vbCrLf
        ls_SQL += "END"
        Using lo_Cmd As New SqlClient.SqlCommand(ls_SQL, pCN)
            lo_Cmd.ExecuteNonQuery()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' True when the file pPath is in use by another process (it cannot be opened alone), with the
    ''' message to show in pMsg; False when it is free or does not exist.
    ''' </summary>
    Public Function FileIsBusy(ByVal pPath As String, ByRef pMsg As String) As Boolean
        pMsg = ""
        If Not IO.File.Exists(pPath) Then Return False
        Try
            Using lo_File As New IO.FileStream(pPath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using
            Return False
        Catch ex As IO.IOException
            pMsg = "The file " & pPath & " is in use by another process: " & ex.Message
            Return True
        End Try
    End Function

End Module
