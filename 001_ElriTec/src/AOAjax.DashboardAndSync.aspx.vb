Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports System.Net.Mail

Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Dynamic
Imports System.Web.UI.WebControls
Imports System.IO
Partial Public Class AOAjax
Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Private Function fp_GetNewProjectNumber(ByRef pProjectNumber As String) As String
        Dim lSQL As String = ""
        Try
            If mdlData.gf_ExecuteQueryScalar("SELECT ISNULL(flag_internal,0) FROM Project WHERE Project_Number='" & Replace(pProjectNumber, "'", "''") & "';", HttpContext.Current.Session("cnGlobal")) = "1" Then
                fp_GetNewProjectNumber = ""
                Exit Function
            End If
            Dim lFlagRfp As Integer = mdlData.gf_ExecuteQueryScalar("SELECT ISNULL(flag_rfp,0) FROM Project WHERE Project_Number='" & Replace(pProjectNumber, "'", "''") & "';", HttpContext.Current.Session("cnGlobal"))
            If lFlagRfp = 0 Then
                lSQL = "SELECT pref_id,project_number FROM preferences WHERE ol_client_id='" & HttpContext.Current.Session("gs_ol_client") & "';"
            Else
                lSQL = "SELECT pref_id,rfp_number as project_number FROM preferences WHERE ol_client_id='" & HttpContext.Current.Session("gs_ol_client") & "';"
            End If
            Dim lProjectNumber As String = String.Empty
            Dim lTable As New DataTable
            Dim lId As Guid
            lTable = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lSQL)
            lProjectNumber = lTable.Rows(0).Item("project_number").ToString()
            lId = lTable.Rows(0).Item("pref_id")
            fp_GetNewProjectNumber = lProjectNumber
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_GetNewProjectNumber", "", "", "")
        End Try

    End Function


    Private Sub SaveDashboardState(ByVal paramValue As String)
        Dim lUserId As String = HttpContext.Current.Session("gs_user_id")
        Dim lDashboardState As String = gf_GetSettings(lUserId, "DashboardState", "")
        gf_WriteSettings(lUserId, "DashboardState", paramValue)
    End Sub
    Private Function fp_DownloadAttachmentsToClient() As String
        Try
            fp_DownloadAttachmentsToClient = ""
            'list all attachments from landings

            If Directory.Exists(HttpContext.Current.Server.MapPath("../Sync/Landings")) = True Then

                For Each lfile As String In System.IO.Directory.GetFiles(HttpContext.Current.Server.MapPath("../Sync/Landings"))
                    fp_DownloadAttachmentsToClient = fp_DownloadAttachmentsToClient + lfile.Substring(lfile.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1) + ","
                Next
                If fp_DownloadAttachmentsToClient <> "" Then
                    If fp_DownloadAttachmentsToClient.IndexOf(",") > -1 Then fp_DownloadAttachmentsToClient = fp_DownloadAttachmentsToClient.Remove(fp_DownloadAttachmentsToClient.LastIndexOf(","))
                End If
            Else
                fp_DownloadAttachmentsToClient = ""
            End If
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_DownloadAttachmentsToClient", "", "", "")
        End Try
    End Function
    Private Function fp_SaveUploadedFile(ByRef pInputStr As System.IO.Stream, pFileNamePath As String) As String
        Try
            Dim lLen As Long = pInputStr.Length
            Dim i As Integer
            If lLen > 0 Then
                Dim lBytes(lLen - 1) As Byte
                Dim lRead As Integer = 0
                Do While lRead < lLen
                    Dim lChunk As Integer = pInputStr.Read(lBytes, lRead, CInt(lLen - lRead))
                    If lChunk <= 0 Then Exit Do
                    lRead += lChunk
                Loop
                pInputStr.Close()
                Dim lFileStream As IO.FileStream
                pFileNamePath = pFileNamePath.Replace("/", "\")
                Dim lPath As String = ""

                For i = 0 To pFileNamePath.Split("\"c).Length - 2
                    If i <> 0 Then
                        lPath += "\" + pFileNamePath.Split("\"c)(i)
                        Try
                            If Directory.Exists(TimeLockRegLic.ff_LocalPath(lPath)) = True Then

                            Else
                                MkDir(TimeLockRegLic.ff_LocalPath(lPath))
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next
                lFileStream = New IO.FileStream(TimeLockRegLic.ff_LocalPath(pFileNamePath), IO.FileMode.Create)
                Try
                    lFileStream.Write(lBytes, 0, lBytes.Length)
                Finally
                    lFileStream.Close()
                End Try
            End If
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_SaveUploadedFile", "", "", "")
        End Try
    End Function
    Private Function fp_SetDifferenceVariable(ByRef pClientCurrentTime As String) As Double
        Try
            fp_SetDifferenceVariable = 0
            Dim lClientCurrentTime As Date
            lClientCurrentTime = New Date
            If IsDate(pClientCurrentTime) = True Then
                lClientCurrentTime = CDate(pClientCurrentTime)
                Dim lDifference As Double
                lDifference = DateDiff(DateInterval.Second, lClientCurrentTime, System.DateTime.Now)
                fp_SetDifferenceVariable = -lDifference
                Exit Function
            End If
        Catch ex As Exception

        End Try
    End Function
    Private Function fp_MakeClientSpecficDateTime(ByRef pDateTimeField As String, ByRef pDateDiffInSec As Double) As String
        Try


            fp_MakeClientSpecficDateTime = "DateAdd(""S""," & pDateDiffInSec & "," & pDateTimeField & ")"
        Catch ex As Exception

        End Try
    End Function
    Private Function fp_CheckSyncRequirements() As String
        Try
            Dim lSQL As String = "SELECT * "
            lSQL = lSQL & " FROM [user_sync_options] WHERE user_id = '" & HttpContext.Current.Session("gs_user_id").ToString.Trim & "';"
            Dim lTable As DataTable = TypeHelper.gf_GetDataTable(lSQL)
            If Not lTable Is Nothing Then
                If lTable.Rows.Count > 0 Then
                    If lTable(0)("use_sync_flag") & "" <> "1" Then
                        fp_CheckSyncRequirements = "You have turned off Sync for the current User in Preferences.""Sync cannot continue."
                        Exit Function

                    End If
                    If lTable(0)("sync_folder") & "" = "" Then
                    End If
                    If lTable(0)("mac_contacts_client") & "" = "" Then
                        fp_CheckSyncRequirements = "You have not specified what Mac App to use for Contact Sync in Preferences. " & vbCrLf & "Sync cannot continue."
                        Exit Function
                    End If
                    If lTable(0)("mac_events_client") & "" = "" Then
                        fp_CheckSyncRequirements = "You have not specified what Mac App to use for Event Sync in Preferences. " & vbCrLf & "Sync cannot continue."
                        Exit Function
                    End If

                    If lTable(0)("mac_email_client") & "" = "" Then
                        fp_CheckSyncRequirements = "You have not specified what Mac App to use for Mail Sync in Preferences. " & vbCrLf & "Sync cannot continue."
                        Exit Function
                    End If

                End If
            End If
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_CheckSyncRequirements", "", "", "")
        End Try
    End Function
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
    Private Sub SaveDashboardSettings(ByVal chk_id As String, ByVal flag_checked As Integer)
        Dim home_name As String = ""
        Select Case chk_id
            Case "chkTE"
                home_name = "TimeExpense"
            Case "chkAandM"
                home_name = "Appointments"
            Case "chkToDo"
                home_name = "ToDo"
            Case "chkNews"
                home_name = "News"
            Case "chkContacts"
                home_name = "Contacts"
            Case "chkProjects"
                home_name = "Projects"
            Case "chkInvoicing"
                home_name = "Invoicing"
            Case "chkProfitability"
                home_name = "Profitability"
            Case "chkAR"
                home_name = "AccountsRecievable"
            Case "chkRealization"
                home_name = "Realization"
            Case "chkTEChart"
                home_name = "TEChart"
            Case "chkHours"
                home_name = "Hours"
            Case "chkProjectsPerformance"
                home_name = "ProjecctPerformance"
        End Select
        Dim lSQL As String = "UPDATE home set flag_system=" & flag_checked & " WHERE user_id='" & HttpContext.Current.Session("gs_user_id") & "' AND ol_client_id=1 AND home_name='" & home_name & "';"
        mdlData.gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lSQL)
    End Sub
    Private Sub GetDashboardFilters(ByVal context As HttpContext, ByVal pChart_id As String, ByVal pForm_name As String)
        Dim lSQL As String = "SELECT dateFrom, dateTo, userfilter, flagExcludeCurMonth, departmentfilter," & _
                            "flagActiveProjects,filter_range, isnull(ChargeStatus,2) as ChargeStatus,isnull(reimbStatus,2) as reimbStatus " & _
                            " FROM ChartFilters WHERE chart_id = '"
        Dim lChartID As System.Guid
        lChartID = System.Guid.Parse(pChart_id)
        Dim lFilterSQL As Object = lSQL + lChartID.ToString + "' AND user_id = '" & HttpContext.Current.Session("gs_user_id") & "' AND form_name = 'Dashboard'"

        Dim lFilterTable As Object = TypeHelper.gf_GetDataTable(lFilterSQL)
        Dim result As Dictionary(Of String, Object)
        Dim json As System.Web.Script.Serialization.JavaScriptSerializer

        If lFilterTable IsNot Nothing Then
            If lFilterTable.Rows.Count > 0 Then
                If lFilterTable.Rows(0).Item("filter_range") & "" <> "" Then
                    If lFilterTable.Rows(0).Item("filter_range") & "" <> "Custom" Then
                        If lFilterTable.Rows(0).Item("filter_range") & "" <> "-None-" Then
                            Dim dtFrom, dtTo As Date
                            gp_selStaticDate(lFilterTable.Rows(0).Item("filter_range") & "", dtFrom, dtTo)
                            lFilterTable.Rows(0).Item("dateFrom") = dtFrom
                            lFilterTable.Rows(0).Item("dateTo") = dtTo
                        End If
                    End If
                End If
                lFilterTable.TableName = "DashboardChartFilters"

                json = New System.Web.Script.Serialization.JavaScriptSerializer()
                result = JSONHelper.DataTableToJson(lFilterTable)
                context.Response.Write(json.Serialize(result))
            Else
                context.Response.Write("0")
            End If
        Else
            context.Response.Write("0")
        End If
    End Sub
    Private Function lf_buildSQL(context As HttpContext) As String
        Dim lTable As String = context.Request.QueryString("tableName").ToString()
        Dim TextFld As String = context.Request.QueryString("textFld").ToString()
        Dim ValueFld As String = context.Request.QueryString("valueFld").ToString()
        Dim lmaxRowDisplayCount As String
        Dim lMaxRows As Integer
        If context.Request.QueryString("maxRowDisplayCount") IsNot Nothing AndAlso Integer.TryParse(context.Request.QueryString("maxRowDisplayCount"), lMaxRows) Then lmaxRowDisplayCount = "TOP " + lMaxRows.ToString() + " "
        ' The table and field names come from the query string: each is quoted as one name, as QUOTENAME does.
        lf_buildSQL = "SELECT distinct " + lmaxRowDisplayCount + "[" + TextFld.Replace("]", "]]") + "] as text ,[" + ValueFld.Replace("]", "]]") + "]  as value From [" + lTable.Replace("]", "]]") + "]"
    End Function

End Class
