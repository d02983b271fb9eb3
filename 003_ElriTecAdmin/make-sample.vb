' Build tool (run by make-sample.sh, not part of the site): makes the sample company file through a SQL Server.
' Usage: make-sample.exe <server> <database> <data file> <script>...
' Attaches <data file> as <database>, runs each script in it batch by batch (lines holding only GO separate the
' batches) and detaches it again, which leaves the finished file in place.
Module MakeSample
    Function Main(ByVal args() As String) As Integer
        Dim ls_Master As String = "Data Source=" & args(0) & ";Initial Catalog=master;User ID=sa;Password=sa;Pooling=False"
        Dim ls_Name As String = "[" & args(1).Replace("]", "]]") & "]"
        Try
            Run(ls_Master, "CREATE DATABASE " & ls_Name & " ON (FILENAME = N'" & args(2).Replace("'", "''") & "') FOR ATTACH")
            Using lo_Cn As New SqlClient.SqlConnection(ls_Master.Replace("Initial Catalog=master", "Initial Catalog=" & args(1)))
                lo_Cn.Open()
                For li_Script As Integer = 3 To args.Length - 1
                    Dim lo_Batch As New Text.StringBuilder
                    For Each ls_Line As String In IO.File.ReadAllLines(args(li_Script)).Concat({"GO"})
                        If ls_Line.Trim.ToUpper <> "GO" Then
                            lo_Batch.AppendLine(ls_Line)
                        ElseIf lo_Batch.ToString.Trim <> "" Then
                            Using lo_Cmd As New SqlClient.SqlCommand(lo_Batch.ToString, lo_Cn)
                                lo_Cmd.CommandTimeout = 600
                                lo_Cmd.ExecuteNonQuery()
                            End Using
                            lo_Batch.Length = 0
                        End If
                    Next
                Next
            End Using
            Run(ls_Master, "DROP DATABASE " & ls_Name)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("make-sample: " & ex.Message)
            Return 1
        End Try
    End Function

    Sub Run(ByVal pConnect As String, ByVal pSQL As String)
        Using lo_Cn As New SqlClient.SqlConnection(pConnect)
            lo_Cn.Open()
            Using lo_Cmd As New SqlClient.SqlCommand(pSQL, lo_Cn)
                lo_Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
