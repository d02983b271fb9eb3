Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Math
Imports Jayrock.Json.Conversion
Imports System.Web.Services
Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

    Protected Sub btnjobcodeOk_Click(sender As Object, e As EventArgs) Handles btnjobcodeOk.Click
        Try
            Dim oprojjobcode As New project_job_code
            Dim sql As String
            Dim dt As New DataTable
            Dim i As Integer
            Dim maxsortorder As String
            Dim sqlcheck As String
            If hdn_jobcode.Value = String.Empty Or hdn_jobcode.Value = "undefined" Then
                Exit Try
            End If

            If hdn_jobcode.Value = "00000000-0000-0000-0000-000000000000" Then
                sql = "SELECT PJC.description,PJC.pref_job_code_id,PJC.bill_rate,PJC.cap_flag,PJC.active_flag FROM pref_job_codes PJC WHERE PJC.ol_client_id = 1 AND (PJC.parent_id IS NULL OR PJC.parent_id = '00000000-0000-0000-0000-000000000000') AND PJC.pref_project_types_id ='" & hdnProjectTypeId.Value.Replace("'", "''") & "' AND PJC.pref_job_code_id NOT IN " & _
                    "(SELECT P.pref_job_code_id FROM project_job_code P WHERE P.ol_client_id = 1 " & _
                    "AND P.project_id = '" & Session("pid") & "'  AND  pref_job_code_id IS NOT NULL) " & _
                    "ORDER BY PJC.sort_order ASC;"
                dt = gf_GetDataTable2(DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sql)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        For i = 0 To dt.Rows.Count - 1
                            oprojjobcode = New project_job_code
                            oprojjobcode.project_job_code_id = System.Guid.NewGuid
                            oprojjobcode.pref_job_code_id = DirectCast(dt.Rows(i)("pref_job_code_id"), System.Guid)
                            oprojjobcode.ol_client_id = CShort(Session("gs_ol_client").ToString())
                            oprojjobcode.project_id = Guid.Parse(Session("pid"))

                            If IsNumeric(dt.Rows(i)("bill_rate").ToString) Then
                                oprojjobcode.bill_rate = dt.Rows(i)("bill_rate")
                            End If

                            oprojjobcode.job_code_name = dt.Rows(i)("description")

                            oprojjobcode.flag_cap = dt.Rows(i)("cap_flag").ToString()
                            oprojjobcode.flag_active = dt.Rows(i)("active_flag").ToString()

                            sqlcheck = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & oprojjobcode.project_id.ToString & "';"
                            maxsortorder = gf_ExecuteQueryScalar(sqlcheck, DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
                            If maxsortorder = "" Then
                                oprojjobcode.sort_order = 1
                            Else
                                oprojjobcode.sort_order = CInt(maxsortorder) + 1
                            End If

                            oprojjobcode.Insert_project_job_code()
                            fp_findSubJobcodes(oprojjobcode.pref_job_code_id.ToString, oprojjobcode.project_job_code_id.ToString)
                        Next
                    End If
                End If
            Else
                sql = "SELECT PJC.description,PJC.pref_job_code_id,isnull(PJC.bill_rate,0) as bill_rate,PJC.cap_flag,PJC.active_flag FROM pref_job_codes PJC WHERE PJC.ol_client_id = 1 and PJC.pref_project_types_id ='" & hdnProjectTypeId.Value.Replace("'", "''") & "'AND PJC.pref_job_code_id='" & hdn_jobcode.Value.Replace("'", "''") & "'  " & _
                           "ORDER BY PJC.sort_order ASC;"
                dt = gf_GetDataTable2(DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sql)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        oprojjobcode.project_job_code_id = System.Guid.NewGuid
                        oprojjobcode.pref_job_code_id = DirectCast(dt.Rows(0)("pref_job_code_id"), System.Guid)
                        oprojjobcode.ol_client_id = CShort(Session("gs_ol_client").ToString())
                        oprojjobcode.project_id = Guid.Parse(Session("pid"))

                        If IsNumeric(dt.Rows(0)("bill_rate").ToString) Then
                            oprojjobcode.bill_rate = dt.Rows(0)("bill_rate")
                        End If

                        oprojjobcode.job_code_name = dt.Rows(0)("description")

                        oprojjobcode.flag_cap = dt.Rows(0)("cap_flag").ToString()
                        oprojjobcode.flag_active = dt.Rows(0)("active_flag").ToString()

                        sqlcheck = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & oprojjobcode.project_id.ToString & "';"
                        maxsortorder = gf_ExecuteQueryScalar(sqlcheck, DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
                        If maxsortorder = "" Then
                            oprojjobcode.sort_order = 1
                        Else
                            oprojjobcode.sort_order = CInt(maxsortorder) + 1
                        End If


                        oprojjobcode.Insert_project_job_code()
                        fp_findSubJobcodes(oprojjobcode.pref_job_code_id.ToString, oprojjobcode.project_job_code_id.ToString)
                    End If
                End If
            End If

            treeviewJobCodes.Nodes.Clear()
            PopulateJobCodeRootLevel()
            LoadTemplateJobcodes()
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "jobcodeError", "javascript: alert('Unable to add all job codes. Please refresh the page and try again.');", True)
        End Try
    End Sub

    Private Sub fp_findSubJobcodes(ByVal prefjobcodeid As String, ByVal parentid As String)
        Try
            Dim dt As New DataTable
            Dim osubprojjobcode As New project_job_code
            Dim sqlString As String
            sqlString = "SELECT PJC.description,PJC.pref_job_code_id,PJC.bill_rate,PJC.cap_flag,PJC.active_flag FROM pref_job_codes PJC WHERE PJC.ol_client_id = 1 AND PJC.pref_project_types_id ='" & hdnProjectTypeId.Value.Replace("'", "''") & "' AND PJC.pref_job_code_id NOT IN " & _
                                   "(SELECT P.pref_job_code_id FROM project_job_code P WHERE P.ol_client_id = 1 " & _
                                   "AND P.project_id = '" & Session("pid") & "'  AND  pref_job_code_id IS NOT NULL) AND PJC.parent_id='" & prefjobcodeid & "'  " & _
                                   "ORDER BY PJC.sort_order ASC;"
            dt = gf_GetDataTable2(DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sqlString)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For i = 0 To dt.Rows.Count - 1
                        osubprojjobcode.project_job_code_id = System.Guid.NewGuid
                        osubprojjobcode.pref_job_code_id = DirectCast(dt.Rows(i)("pref_job_code_id"), System.Guid)
                        osubprojjobcode.ol_client_id = CShort(Session("gs_ol_client").ToString())
                        osubprojjobcode.project_id = Guid.Parse(Session("pid"))
                        osubprojjobcode.parent_id = Guid.Parse(parentid)

                        If IsNumeric(dt.Rows(i)("bill_rate").ToString) Then
                            osubprojjobcode.bill_rate = dt.Rows(i)("bill_rate")
                        End If

                        osubprojjobcode.job_code_name = dt.Rows(i)("description")

                        osubprojjobcode.flag_cap = dt.Rows(i)("cap_flag").ToString()
                        osubprojjobcode.flag_active = dt.Rows(i)("active_flag").ToString()

                        Dim sqlcheck As String
                        sqlcheck = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & osubprojjobcode.project_id.ToString & "';"
                        Dim maxsortorder As String = gf_ExecuteQueryScalar(sqlcheck, DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
                        If maxsortorder = "" Then
                            osubprojjobcode.sort_order = 1
                        Else
                            osubprojjobcode.sort_order = CInt(maxsortorder) + 1
                        End If

                        osubprojjobcode.Insert_project_job_code()

                        fp_findSubchildJobcodes(osubprojjobcode.pref_job_code_id.ToString, osubprojjobcode.project_job_code_id.ToString)

                        sqlString = "UPDATE project_job_code SET node_has_children=1 WHERE project_job_code_id = '" & parentid & "';"
                        gf_ExecuteQuery(DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sqlString)
                        osubprojjobcode = New project_job_code
                    Next
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub fp_findSubchildJobcodes(ByVal prefjobcodeid As String, ByVal parentid As String)
        Try
            Dim dt As New DataTable
            Dim osubprojjobcode As New project_job_code
            Dim sqlString As String
            sqlString = "SELECT PJC.description,PJC.pref_job_code_id,PJC.bill_rate,PJC.cap_flag,PJC.active_flag FROM pref_job_codes PJC WHERE PJC.ol_client_id = 1 AND PJC.pref_project_types_id ='" & hdnProjectTypeId.Value.Replace("'", "''") & "' AND PJC.pref_job_code_id NOT IN " & _
                                   "(SELECT P.pref_job_code_id FROM project_job_code P WHERE P.ol_client_id = 1 " & _
                                   "AND P.project_id = '" & Session("pid") & "'  AND  pref_job_code_id IS NOT NULL) AND PJC.parent_id='" & prefjobcodeid & "'  " & _
                                   "ORDER BY PJC.sort_order ASC;"
            dt = gf_GetDataTable2(DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sqlString)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For i = 0 To dt.Rows.Count - 1
                        osubprojjobcode.project_job_code_id = System.Guid.NewGuid
                        osubprojjobcode.pref_job_code_id = DirectCast(dt.Rows(i)("pref_job_code_id"), System.Guid)
                        osubprojjobcode.ol_client_id = CShort(Session("gs_ol_client").ToString())
                        osubprojjobcode.project_id = Guid.Parse(Session("pid"))
                        osubprojjobcode.parent_id = Guid.Parse(parentid)

                        If IsNumeric(dt.Rows(i)("bill_rate").ToString) Then
                            osubprojjobcode.bill_rate = dt.Rows(i)("bill_rate")
                        End If

                        osubprojjobcode.job_code_name = dt.Rows(i)("description")

                        osubprojjobcode.flag_cap = dt.Rows(i)("cap_flag").ToString()
                        osubprojjobcode.flag_active = dt.Rows(i)("active_flag").ToString()

                        Dim sqlcheck As String
                        sqlcheck = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & osubprojjobcode.project_id.ToString & "';"
                        Dim maxsortorder As String = gf_ExecuteQueryScalar(sqlcheck, DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
                        If maxsortorder = "" Then
                            osubprojjobcode.sort_order = 1
                        Else
                            osubprojjobcode.sort_order = CInt(maxsortorder) + 1
                        End If

                        osubprojjobcode.Insert_project_job_code()

                        fp_findSubchildJobcodes(osubprojjobcode.pref_job_code_id.ToString, osubprojjobcode.project_job_code_id.ToString)

                        sqlString = "UPDATE project_job_code SET node_has_children=1 WHERE project_job_code_id = '" & parentid & "';"
                        gf_ExecuteQuery(DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sqlString)
                        osubprojjobcode = New project_job_code
                    Next
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Protected Sub linkAddMainphase_Click(sender As Object, e As EventArgs) Handles linkAddMainphase.Click
        Try
            Dim osubphase As New project_phase
            osubphase.project_id = Guid.Parse(Session("pid"))
            osubphase.project_phase_id = System.Guid.NewGuid
            osubphase.ol_client_id = CShort(Session("gs_ol_client").ToString())

            Dim sqlcheck As String
            sqlcheck = "SELECT max(sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & osubphase.project_id.ToString & "';"
            Dim maxsortorder As String = gf_ExecuteQueryScalar(sqlcheck, DirectCast(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection))
            If maxsortorder = "" Then
                osubphase.sort_order = 1
            Else
                osubphase.sort_order = CInt(maxsortorder) + 1
            End If
            osubphase.phase_name = "Edit Description"
            osubphase.flag_active = 0
            osubphase.flag_hourly_cap = 0
            osubphase.flag_hourly_fee = 0
            osubphase.flag_show_on_invoice = 1
            osubphase.Insert_project_phase(True)
            treeviewPhases.Nodes.Clear()
            fp_PopulateRootLevel()
            Dim newPhaseId As String = osubphase.project_phase_id.ToString
            Dim subchild As TreeNode = treeviewPhases.FindNode(newPhaseId)
            subchild.Selected = True
            treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "phaseError", "javascript: alert('Unable to add the phase. Please refresh the page and try again.');", True)
        End Try
    End Sub

    Protected Sub linkAddChildPhase_Click(sender As Object, e As EventArgs) Handles linkAddChildPhase.Click
        Try
            Dim sql As String
            hdnTaskReq.Value = "False"
            sql = "SELECT ISNULL(flag_use_tasks_for_time, 0) AS FTT FROM project WHERE project_id = '" & Session("pid").ToString() & "'"
            If CDbl(gf_ExecuteQueryScalar(sql, CType(Session("cnGlobal"), SqlClient.SqlConnection))) = 1 Then
                hdnTaskReq.Value = "True"
            End If

            Dim selectedPhaseId As String = treeviewPhases.SelectedNode.Value.Replace("'", "''")

            If Not CBool(hdnTaskReq.Value) Then
                sql = "SELECT COUNT(*) FROM time_expense WHERE phase_id = '" & selectedPhaseId & "' AND task_id IS NOT NULL AND project_id = '" & Session("pid").ToString() & "'"
                sql = gf_ExecuteQueryScalar(sql, CType(Session("cnGlobal"), SqlClient.SqlConnection))
                If sql <> "" Then
                    If CDbl(sql) > 0 Then
                        hdnTaskReq.Value = "True"
                    End If
                End If
            End If

            If phase_HasInvoice(treeviewPhases.SelectedNode.Value) Then
                sql = "SELECT isnull(node_has_children,'0') FROM project_phase WHERE project_phase_id = '" & selectedPhaseId & "' AND project_id = '" & Session("pid").ToString() & "'"
                sql = gf_ExecuteQueryScalar(sql, CType(Session("cnGlobal"), SqlClient.SqlConnection))
                If sql = "0" Then
                    ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "", "javascript: checkIfNodehasInvoice('The selected phase has an invoice associated to it. \n In order to create its sub-phase, please delete its invoice first.');", True)
                    Exit Sub
                End If
            End If

            If phase_JobcodeHasSlip(treeviewPhases.SelectedNode.Value, "Phase", treeviewPhases.SelectedNode) Then
                ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "", "javascript: checkAddSub('This phase is already in use by slips for this Project. \n All the time/expense, tasks and budget associated with this phase will be moved to this sub phase. Do you want to proceed?');", True)
                Exit Sub
            End If

            sql = "SELECT ISNULL(node_has_children, 0) AS NHC FROM project_phase WHERE project_phase_id = '" & selectedPhaseId & "' AND project_id = '" & Session("pid").ToString() & "' AND parent_id IS NULL"
            sql = gf_ExecuteQueryScalar(sql, CType(Session("cnGlobal"), SqlClient.SqlConnection))
            If sql = "0" Then
                ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "", "javascript: checkAddSub('All the tasks and budget associated with this phase will be moved to this sub phase. Do you want to proceed?');", True)
            Else
                fp_addSubPhase(False, False)
            End If

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "childPhaseError", "javascript: alert('Unable to add the sub phase. Please select a phase and try again.');", True)
        End Try
    End Sub

End Class
