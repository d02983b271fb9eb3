''' <summary>
''' Report helpers shared by the report pages.
''' </summary>
Public Module mdlReports

    ''' <summary>
    ''' Points a loaded report, and each of its subreports, at the session's company file: every
    ''' table gets the server, database and log-on of the session (gs_ServerName,
    ''' gs_InitialCatalog, gs_saUID, gs_saPWD), except the tables named in pExcludedTables
    ''' (comma separated), which keep their own.
    ''' </summary>
    Public Sub Use_in_proc_RAS(ByVal pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal pExcludedTables As String)
        Dim lo_LogOn As New CrystalDecisions.Shared.TableLogOnInfo
        lo_LogOn.ConnectionInfo.ServerName = HttpContext.Current.Session("gs_ServerName") & ""
        lo_LogOn.ConnectionInfo.DatabaseName = HttpContext.Current.Session("gs_InitialCatalog") & ""
        lo_LogOn.ConnectionInfo.UserID = HttpContext.Current.Session("gs_saUID") & ""
        lo_LogOn.ConnectionInfo.Password = HttpContext.Current.Session("gs_saPWD") & ""

        Dim lo_Excluded As New List(Of String)
        For Each ls_Name As String In (pExcludedTables & "").Split(","c)
            If ls_Name.Trim <> "" Then lo_Excluded.Add(ls_Name.Trim.ToUpper)
        Next

        Dim lo_Reports As New List(Of CrystalDecisions.CrystalReports.Engine.ReportDocument) From {pReport}
        For Each lo_Section As CrystalDecisions.CrystalReports.Engine.Section In pReport.ReportDefinition.Sections
            For Each lo_Object As CrystalDecisions.CrystalReports.Engine.ReportObject In lo_Section.ReportObjects
                If lo_Object.Kind = CrystalDecisions.Shared.ReportObjectKind.SubreportObject Then
                    Dim lo_Sub As CrystalDecisions.CrystalReports.Engine.SubreportObject = CType(lo_Object, CrystalDecisions.CrystalReports.Engine.SubreportObject)
                    lo_Reports.Add(lo_Sub.OpenSubreport(lo_Sub.SubreportName))
                End If
            Next
        Next
        For Each lo_Report As CrystalDecisions.CrystalReports.Engine.ReportDocument In lo_Reports
            For Each lo_Table As CrystalDecisions.CrystalReports.Engine.Table In lo_Report.Database.Tables
                If Not lo_Excluded.Contains((lo_Table.Name & "").ToUpper) Then lo_Table.ApplyLogOnInfo(lo_LogOn)
            Next
        Next
    End Sub

End Module
