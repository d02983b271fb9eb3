''' <summary>
''' Creates a new company database (frmNewdatabase, mode NEW): connects to the server's master
''' database, creates the database gs_DatabaseName and runs the schema script gs_ScriptPath in it,
''' batch by batch (batches are separated by lines that hold only GO). The script holds the rows a
''' new company file starts with, the system default rows included, so the Jet file
''' gs_MasterDBPath (MasterDB.cdb) is not read.
''' </summary>
Public Class AONewDB

    Public gs_ServerName As String = ""
    Public gs_UserName As String = ""
    Public gs_Password As String = ""
    Public gs_DatabaseName As String = ""
    Public gs_ScriptPath As String = ""
    Public gs_MasterDBPath As String = ""
    Public gb_IsAppModeAO As Boolean = True
    Public gb_WindowsAuthentication As Boolean = False

    ''' <summary>
    ''' True when the database has been created and its script has run; otherwise False, with the
    ''' server's or the file's message in pErrMsg.
    ''' </summary>
    Public Function gf_CreateDatabase(ByRef pErrMsg As String) As Boolean
        pErrMsg = ""
        Try
            If Not IO.File.Exists(gs_ScriptPath) Then
                pErrMsg = "The database script " & gs_ScriptPath & " could not be found."
                Return False
            End If
            Using lo_Cn As New SqlClient.SqlConnection(lf_ConnectString("master"))
                lo_Cn.Open()
                lf_Execute(lo_Cn, "CREATE DATABASE [" & gs_DatabaseName.Replace("]", "]]") & "]")
            End Using
            Using lo_Cn As New SqlClient.SqlConnection(lf_ConnectString(gs_DatabaseName))
                lo_Cn.Open()
                Dim lo_Batch As New System.Text.StringBuilder
                For Each ls_Line As String In IO.File.ReadAllLines(gs_ScriptPath)
                    If ls_Line.Trim.ToUpper = "GO" Then
                        If lo_Batch.ToString.Trim <> "" Then lf_Execute(lo_Cn, lo_Batch.ToString)
                        lo_Batch.Length = 0
                    Else
                        lo_Batch.AppendLine(ls_Line)
                    End If
                Next
                If lo_Batch.ToString.Trim <> "" Then lf_Execute(lo_Cn, lo_Batch.ToString)

                Using lo_Cmd As New SqlClient.SqlCommand("UPDATE ol_client SET eo_version = @eo_version;", lo_Cn)
                    lo_Cmd.Parameters.AddWithValue("@eo_version", If(gb_IsAppModeAO, 0, 1))
                    lo_Cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            pErrMsg = ex.Message
            Return False
        End Try
    End Function

    Private Function lf_ConnectString(ByVal pDatabase As String) As String
        Dim lo_Builder As New SqlClient.SqlConnectionStringBuilder
        lo_Builder.DataSource = gs_ServerName
        lo_Builder.InitialCatalog = pDatabase
        If gb_WindowsAuthentication Then
            lo_Builder.IntegratedSecurity = True
        Else
            lo_Builder.UserID = gs_UserName
            lo_Builder.Password = gs_Password
        End If
        Return lo_Builder.ConnectionString
    End Function

    Private Sub lf_Execute(ByVal pCn As SqlClient.SqlConnection, ByVal pSQL As String)
        Using lo_Cmd As New SqlClient.SqlCommand(pSQL, pCn)
            lo_Cmd.CommandTimeout = 600
            lo_Cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
