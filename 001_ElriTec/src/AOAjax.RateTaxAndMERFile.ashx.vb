Imports System.Web
Imports System.Web.Services
Imports System.IO
Imports System.Web.SessionState
Imports System.ComponentModel
Imports System.Text
Imports System.Security.Cryptography

Imports System.Data.SqlClient
Imports System.Web.Script.Serialization


Partial Public Class AOAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Private Sub lf_getRateTax(ByVal context As System.Web.HttpContext)
        Dim RateType As String = context.Request.QueryString("RateType")

        Dim objbillrate As New billrate
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer
        If String.IsNullOrEmpty(context.Request.QueryString("userID")) Then
            Exit Sub
        Else

            Dim userID As New Guid(context.Request.QueryString("userID").ToString())
            context.Response.ContentType = "application/json"
            Select Case If(RateType, String.Empty).ToUpper()
                Case "MEMBERROLE"
                    Dim dt_member_role_detail As DataTable
                    dt_member_role_detail = TypeHelper.gf_GetDataTable("SELECT top(1) vl_values_id as member_role From project_member pm inner join value_lists_values vlv on pm.member_role=vlv.description   WHERE vl_id=4 and user_id='" & userID.ToString() & "'")
                    If Not dt_member_role_detail Is Nothing Then
                        dt_member_role_detail.TableName = "memberRole"
                    End If
                    Dim tableDictionary As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(dt_member_role_detail)
                    For Each tableEntry In tableDictionary
                        context.Response.Write(js.Serialize(tableEntry))
                    Next
                    Exit Sub

                Case "PROJECTTAXDETAIL"
                    If context.Request.QueryString("ProjetID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(context.Request.QueryString("ProjetID")) Then
                        Dim Projid As New Guid(context.Request.QueryString("ProjetID"))
                        Dim dt_proj_bill As DataTable
                        dt_proj_bill = TypeHelper.gf_GetDataTable("select * from project_bill where project_id='" & Projid.ToString() & "'")
                        If Not dt_proj_bill Is Nothing Then
                            dt_proj_bill.TableName = "ProjectTaxDetail"
                        End If
                        Dim tableDictionary As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(dt_proj_bill)
                        For Each tableEntry In tableDictionary
                            context.Response.Write(js.Serialize(tableEntry))
                        Next
                    End If
                    Exit Sub


                Case "SLIPTAXDETAIL"
                    Dim ts As New Time_Expense
                    Try
                        If context.Request.QueryString("ProjetID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(context.Request.QueryString("ProjetID")) Then
                            Dim Projid As New Guid(context.Request.QueryString("ProjetID"))
                            ts.project_id = Projid
                        ElseIf context.Request.QueryString("job_code_id") IsNot Nothing AndAlso Not String.IsNullOrEmpty(context.Request.QueryString("job_code_id")) Then
                            Dim jobcodeid As New Guid(context.Request.QueryString("job_code_id"))
                            Dim dt_jobcode_proj As DataTable
                            dt_jobcode_proj = TypeHelper.gf_GetDataTable("select top(1) project_id from project_job_code where project_job_code_id='" & jobcodeid.ToString() & "'")
                            If Not dt_jobcode_proj Is Nothing AndAlso dt_jobcode_proj.Rows.Count > 0 Then
                                Dim projid As String = dt_jobcode_proj(0)("project_id").ToString()
                                Guid.TryParse(projid, ts.project_id)
                            End If
                            ts.job_code_id = jobcodeid
                        End If
                        If context.Request.QueryString("isTime") = "true" Then
                            ts.slip_type_id = 1
                        Else
                            ts.slip_type_id = 2
                        End If
                        TEDetail.ApplyTax(ts)
                    Catch ex As Exception
                        ts = New Time_Expense()
                    End Try

                    context.Response.Write(js.Serialize(ts))
                    Exit Sub
                Case "USERCOST"
                    objbillrate.costrate = pref_User_functions.gf_GetCostRate(userID)
                    objbillrate.ratetype = "usercostrate"

                Case "PROJECT"
                    Dim projID As String = context.Request.QueryString("ProjetID")
                    Dim projectGuid As New Guid(projID)
                    Dim dt As DataTable = project_member.gf_GetMemberDetail(userID, projectGuid)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        objbillrate.billRate = dt(0)(0)
                        objbillrate.role = If(dt(0)(1) Is DBNull.Value = True, "", dt(0)(1))
                        objbillrate.roleid = If(dt(0)(2) Is DBNull.Value = True, "", dt(0)(2).ToString())
                        objbillrate.ratetype = "member"
                    End If


                Case "JOBCODE"
                    Dim jobcodeid As New Guid(context.Request.QueryString("job_code_id"))
                    objbillrate.billRate = project_job_code.gf_GetBillRate(jobcodeid)
                    objbillrate.ratetype = "jobcode"


                Case "PROJECTPHASE"
                    Dim phaseid As New Guid(context.Request.QueryString("phaseid"))
                    Dim sliptypeid As Short = Short.Parse(context.Request.QueryString("sliptypeid"))
                    Dim dtRemaining As DataTable
                    dtRemaining = Time_Expense.gf_GetHoursRemaining(phaseid, sliptypeid)
                    If Not dtRemaining Is Nothing AndAlso dtRemaining.Rows.Count > 0 Then

                        Dim tableDictionary As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(dtRemaining)
                        For Each tableEntry In tableDictionary
                            context.Response.Write(js.Serialize(tableEntry))
                        Next
                    Else
                        Dim Dic As New Dictionary(Of String, String)
                        Dic.Add("Remaining", 0)

                        For Each oj In Dic
                            context.Response.Write(js.Serialize(oj))
                        Next
                    End If


                    Exit Sub

                Case "ACCOUNTCODE"
                    Dim accountid As Guid
                    If Not Guid.TryParse(context.Request.QueryString("account_id"), accountid) Then
                        Exit Sub
                    End If

                    Dim dt As DataTable = account_code.gf_GetAccountCodeBillRate(accountid)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                        objbillrate.billRate = dt(0)("default_amount")
                        objbillrate.costrate = dt(0)("cost_rate")
                        objbillrate.quantity = dt(0)("default_quantity")

                        If dt(0)("emp_reimbursable") IsNot DBNull.Value AndAlso dt(0)("emp_reimbursable") <> 0 Then
                            objbillrate.emp_reinb = True
                        Else
                            objbillrate.emp_reinb = False
                        End If
                        If dt(0)("mark_up") IsNot DBNull.Value AndAlso dt(0)("mark_up") <> 0 Then
                            objbillrate.mark_up = True
                        Else
                            objbillrate.mark_up = False
                        End If
                        objbillrate.ratetype = "accountcode"
                    End If


                Case "PHASECOMPLETE"
                    Dim PhaseID As Guid

                    If Not Guid.TryParse(context.Request.QueryString("Project_ID"), PhaseID) Then
                        Exit Sub
                    End If

                    If Not Guid.TryParse(context.Request.QueryString("phase_ID"), PhaseID) Then
                        Exit Sub
                    End If
                    objbillrate.billRate = Time_Expense.gf_GetPhasePercentComplete(context.Request.QueryString("Project_ID"), PhaseID.ToString)
                    objbillrate.ratetype = "PhaseComplete"


            End Select
            Dim jsonString = js.Serialize(objbillrate)
            context.Response.Write(jsonString)
        End If
    End Sub
    Private Sub ff_GetTaxPref(ByVal context As System.Web.HttpContext, ByVal pFrom As Short)
        Dim dt_tax As New DataTable
        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oTaxStruct As New stPrefTax

        Try
            dt_tax = tax.Get_Tax(pFrom, "")
            If dt_tax IsNot Nothing AndAlso dt_tax.Rows.Count <> 0 Then
                oTaxStruct.taxLabel1 = dt_tax.Rows(0)("tax_label1")
                oTaxStruct.taxLabel2 = dt_tax.Rows(0)("tax_label2")
                If context.Request.QueryString("TaxType") = "flat_rate" Then
                    oTaxStruct.taxRate1 = dt_tax.Rows(0)("flat_rate_percent")
                ElseIf context.Request.QueryString("TaxType") = "two_rates" Then
                    oTaxStruct.taxRate1 = dt_tax.Rows(0)("rate1_percent")
                    oTaxStruct.taxRate2 = dt_tax.Rows(0)("rate2_percent")
                ElseIf context.Request.QueryString("TaxType") = "slip_specific" Then
                    oTaxStruct.isSlipSpecific = True
                    If context.Request.QueryString("isTime") = "true" Then
                        oTaxStruct.taxRate1 = dt_tax.Rows(0)("time_slip_rate_percent")
                    Else
                        oTaxStruct.taxRate1 = dt_tax.Rows(0)("expense_slip_rate_percent")
                    End If
                End If
            End If
            Dim jsonPref = jss.Serialize(oTaxStruct)
            context.Response.Write(jsonPref)
        Catch ex As Exception
            context.Response.Write(Nothing)
        End Try

    End Sub
    Private Sub ff_GetTaxPBill(ByVal context As System.Web.HttpContext, ByVal pFrom As Short)
        Dim dt_bill_tax As New DataTable
        Dim dt_tax As New DataTable
        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oTaxStruct As New stPrefTax
        Try
            dt_bill_tax = project_bill.gf_GetProjectTaxDetail(Guid.Parse(context.Session("pid")))
            If dt_bill_tax IsNot Nothing AndAlso dt_bill_tax.Rows.Count <> 0 Then
                dt_tax = tax.Get_Tax(tax.TaxFrom.TaxTable, "")
                If dt_tax IsNot Nothing AndAlso dt_tax.Rows.Count > 0 Then
                    oTaxStruct.taxLabel1 = dt_tax.Rows(0)("tax_label1")
                    oTaxStruct.taxLabel2 = dt_tax.Rows(0)("tax_label2")
                Else
                    oTaxStruct.taxLabel1 = "PST"
                    oTaxStruct.taxLabel2 = "GST"

                End If
                If context.Request.QueryString("TaxType") = "flat_rate" Then
                    oTaxStruct.taxRate1 = dt_bill_tax.Rows(0)("tax_rate1") & ""
                ElseIf context.Request.QueryString("TaxType") = "two_rates" Then
                    oTaxStruct.taxRate1 = dt_bill_tax.Rows(0)("tax_rate1")
                    oTaxStruct.taxRate2 = dt_bill_tax.Rows(0)("tax_rate2")
                ElseIf context.Request.QueryString("TaxType") = "slip_specific" Then
                    oTaxStruct.taxRate1 = dt_bill_tax.Rows(0)("tax_rate_time")
                    oTaxStruct.taxRate2 = dt_bill_tax.Rows(0)("tax_rate_exp")
                End If
            End If
            Dim jsonPref = jss.Serialize(oTaxStruct)
            context.Response.Write(jsonPref)
        Catch ex As Exception
            context.Response.Write(Nothing)
        End Try

    End Sub

    Private Function fp_UpdateLastSyncDate(ByRef pType As String) As Object
        Try
            Dim cmdText As String
            Dim SQLNative As New SQLNative
            Dim sb As New System.Text.StringBuilder
            If pType = "Contacts" Then
                SQLNative.AddParameter("@last_sync_contacts", SqlDbType.DateTime, Date.Now)
                sb.Append("last_sync_contacts = @last_sync_contacts")
            ElseIf pType = "Events" Then
                SQLNative.AddParameter("@last_sync_events", SqlDbType.DateTime, Date.Now)
                sb.Append("last_sync_events = @last_sync_events")
            ElseIf pType = "Emails" Then
                SQLNative.AddParameter("@last_sync_emails", SqlDbType.DateTime, Date.Now)
                sb.Append("last_sync_emails = @last_sync_emails")
            End If

            SQLNative.AddParameter("@user_id", SqlDbType.UniqueIdentifier, Guid.Parse(HttpContext.Current.Session("gs_user_id")))
            sb.Append(", user_id = @user_id")

            cmdText = String.Format("Update user_sync_options Set {0} Where user_id = @user_id", sb.ToString())
            SQLNative.ExecuteSql(cmdText, True)

            Return True
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_UpdateLastSyncDate", "", "", "")
        End Try
    End Function

    Private Function fp_PrepDeletedItemsMERFileString(ByRef pType As String, ByRef pContactSyncID As String, ByRef pEventSyncID As String, ByRef pEmailSyncID As String, ByRef pContextSyncApp As String) As String
        Try
            Dim MERFileString As String
            Dim CmdText As String = ""
            Dim IsContextSyncAppEntourage As Boolean
            MERFileString = ""
            If pContextSyncApp.ToUpper() = "ENTOURAGE" Then
                IsContextSyncAppEntourage = True
            End If
            CmdText = " SELECT SDI.%syncid% AS SyncID, SDI.item_type AS ItemType,"
            CmdText = CmdText & "SDI.delete_date AS DeleteDate, SDI.delete_time AS DeleteTime, "
            CmdText = CmdText & "SDI.PATH AS ItemPath "
            CmdText = CmdText & "FROM [sync_deleted_items] SDI WHERE user_id = '" & New Guid(HttpContext.Current.Session("gs_user_id").ToString().Trim()).ToString() & "' "
            If IsContextSyncAppEntourage = True Then
                CmdText = CmdText & "AND [sync_id_entourage] IS NOT NULL "
            Else
                CmdText = CmdText & "AND [sync_id_apple] IS NOT NULL "
            End If
            If pType = "Events" Then
                CmdText = CmdText & " AND SDI.item_type = 'Event' "
            ElseIf pType = "Contacts" Then
                CmdText = CmdText & " AND SDI.item_type = 'Contact' "
            ElseIf pType = "Emails" Then
                CmdText = CmdText & " AND SDI.item_type = 'Email' "
                CmdText = CmdText & "AND NOT SDI.PATH IS NULL "
            End If
            CmdText = CmdText & ";" 'Complete CmdText
            If pType = "Events" Then
                CmdText = CmdText.Replace("%syncid%", pEventSyncID)
            ElseIf pType = "Contacts" Then
                CmdText = CmdText.Replace("%syncid%", pContactSyncID)
            ElseIf pType = "Emails" Then
                CmdText = CmdText.Replace("%syncid%", pEmailSyncID)
            End If


            Dim dt As DataTable = TypeHelper.gf_GetDataTable(CmdText)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    If (dt(i)(1) & "" = "Email") Then
                        Continue For
                    End If
                    dt(i)(4) = gs_ProductMode
                Next
            End If
            MERFileString = fp_MakeMERFileString(dt)
            Return MERFileString
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_PrepDeletedItemsMERFileString", "", "", "")
        End Try
    End Function

    Private Function fp_Delete_DeletedItems(ByRef pType As String, ByRef pContextSyncApp As String) As Object
        Try
            Dim CmdText As String = ""
            Dim IsContextSyncAppEntourage As Boolean
            Dim SQLDT As DataTable
            If pContextSyncApp.ToUpper() = "ENTOURAGE" Then
                IsContextSyncAppEntourage = True
            End If

            CmdText = CmdText & "DELETE FROM sync_deleted_items "
            CmdText = CmdText & " WHERE user_id = '" & New Guid(HttpContext.Current.Session("gs_user_id").ToString().Trim()).ToString() & "' "

            If pType = "Events" Then
                CmdText = CmdText & " AND item_type = 'Event' "
            ElseIf pType = "Contacts" Then
                CmdText = CmdText & " AND item_type = 'Contact' "
            ElseIf pType = "Emails" Then
                CmdText = CmdText & " AND item_type = 'Email' "
            End If

            If IsContextSyncAppEntourage = True Then
                CmdText = CmdText & "AND ([sync_id_entourage] IS NOT NULL OR "
                CmdText = CmdText & "([sync_id_entourage] IS NULL AND [sync_id_apple] IS NULL AND [sync_id_outlook] IS NULL)) "
            Else
                CmdText = CmdText & "AND ([sync_id_apple] IS NOT NULL OR "
                CmdText = CmdText & "([sync_id_entourage] IS NULL AND [sync_id_apple] IS NULL AND [sync_id_outlook] IS NULL)) "
            End If

            CmdText = CmdText & ";" 'Complete CmdText

            SQLDT = TypeHelper.gf_GetDataTable(CmdText)
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), CmdText)

            Return True
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_Delete_DeletedItems", "", "", "")
        End Try
    End Function

    Private Function fp_MakeMERFileString(ByRef pdt As DataTable) As Object
        Try
            Dim MERFileString As String
            MERFileString = ""
            If pdt IsNot Nothing Then
                Dim column As DataColumn
                For Each column In pdt.Columns
                    MERFileString = MERFileString & column.ColumnName & ","
                Next
                MERFileString = MERFileString.Remove(MERFileString.LastIndexOf(","))
                If pdt.Rows.Count > 0 Then
                    MERFileString = MERFileString & "|^|"
                    Dim i As Integer
                    Dim col As DataColumn
                    For i = 0 To pdt.Rows.Count - 1
                        For Each col In pdt.Columns
                            MERFileString = MERFileString & """" & If(pdt.Rows(i)(col.ColumnName) Is DBNull.Value, "", pdt.Rows(i)(col.ColumnName).ToString()) & ""","
                        Next
                        MERFileString = MERFileString.Remove(MERFileString.LastIndexOf(","))
                        MERFileString = MERFileString & "|^|"
                    Next
                    MERFileString = MERFileString.Remove(MERFileString.LastIndexOf("|^|"))
                End If
            End If
            Return MERFileString
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_MakeMERFileString", "", "", "")
        End Try
    End Function
    Private Function fp_ReadMERFile(ByRef pFile As String) As System.Collections.ArrayList
        Try
            Dim MERFileArray() As String
            Dim MERFileArrayList As System.Collections.ArrayList
            Dim i As Integer

            pFile = pFile.Replace("|^||^|", "|^|")
            MERFileArray = pFile.Split(New String() {"|^|"}, StringSplitOptions.RemoveEmptyEntries)
            If MERFileArray.Length < 2 Then
                Exit Function
            End If
            MERFileArrayList = New System.Collections.ArrayList
            MERFileArrayList.Add(MERFileArray(0))
            For i = 1 To MERFileArray.Length - 1
                MERFileArrayList.Add(MERFileArray(i))
            Next i
            Return MERFileArrayList
        Catch ex As Exception
            fp_LogSyncError(ex, "fp_ReadMERFile", "", "", "")
        End Try
    End Function
End Class
