Imports System.Web.Services
Imports System.IO
Imports System.Web.UI.WebControls
Partial Public Class TEDetail
  Inherits System.Web.UI.Page

  Private Sub lf_setTaxRelatedDetail(ByVal project_id As Guid)
    Try
      Dim _strSql As String
      Dim _dtTax As DataTable
      _strSql = "select isnull(p.flag_slip_approval,0) as flag_slip_approval,pb.tax_method,ISNULL(flag_use_tasks_for_time, 0) As FUTFT, tax_rate1,tax_rate2,tax_rate_exp,tax_rate_time" &
                " from project p inner join  project_bill pb on pb.project_id=p.project_id where p.project_id='" & project_id.ToString & "'"
      _dtTax = TypeHelper.gf_GetDataTable(_strSql)
      Dim _sValidateTax As String = String.Empty
      For Each _dr As Object In _dtTax.Rows
        If _dr("flag_slip_approval") = 1 AndAlso _timeexpenseObj IsNot Nothing Then
          _timeexpenseObj.clc_project_requires_approval = 1
        End If
        _sValidateTax = "tax_method:" & _dr("tax_method").ToString() & "|."
        _sValidateTax += "tax_rate1:" & _dr("tax_rate1").ToString() & "|."
        _sValidateTax += "tax_rate2:" & _dr("tax_rate2").ToString() & "|."
        _sValidateTax += "tax_rate_exp:" & _dr("tax_rate_exp").ToString() & "|."
        _sValidateTax += "tax_rate_time:" & _dr("tax_rate_time").ToString() & "|."
        If _dr("FUTFT").ToString() = "1" Then
          Hiddenusertaskfortask.Value = "1"
        Else
          Hiddenusertaskfortask.Value = "0"
        End If
      Next
      hdnprojecttaxdetail.Value = _sValidateTax
    Catch ex As Exception

    End Try

  End Sub
  Private Function getPropertyValue(ByVal _fieldName As String) As String

    If _row(_fieldName) IsNot Nothing Then
      If _row(_fieldName) IsNot DBNull.Value Then
        Return _row(_fieldName).ToString
      Else
        Return ""
      End If
    Else
      Return ""
    End If

  End Function
  ''' <summary>
  ''' Triggers when Approved is flagged, display alert related to the approval flag 
  ''' </summary>
  Protected Sub chkrequireApproval_CheckedChanged(sender As Object, e As EventArgs) Handles chkrequireApproval.CheckedChanged
    Try

      If Request.Form(postEventSourceID) IsNot Nothing Then
        If Request.Form(postEventSourceID).Trim.Contains("saveBtn") = True Then
          Exit Sub
        ElseIf Request.Form(postEventSourceID).Trim.Contains("markasbilled") = True Then
          Exit Sub
        ElseIf Request.Form(postEventSourceID).Trim.Contains("selctrowid") Then
          Exit Sub
        End If
      End If
      Dim _changeAarray As New ArrayList
      If _timeexpenseObj IsNot Nothing AndAlso _timeexpenseObj.completion_image IsNot Nothing Then
        If _timeexpenseObj.completion_image.ToUpper().Contains("slip_billed.png".ToUpper()) OrElse _timeexpenseObj.completion_image.ToUpper().Contains("slip_draft.png".ToUpper()) Then
          fp_InitilizeControl()
          Exit Sub
        End If
      ElseIf _slipinselectdindexchanged Then
        Exit Sub
      End If
      If ddChargeStatus.SelectedValue <> "-1" Then
        If Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "mark_approved") Then Exit Sub

        If chkrequireApproval.Checked = True AndAlso _timeexpenseObj.charge_status_id <> "-1" Then

          fp_CreateUpdate_TimeExpense(True)

        Else
          _timeexpenseObj.flag_approved = 0
          If _timeexpenseObj.charge_status_id = 0 Then
            _timeexpenseObj.completion_image = "../AO_Images/slip_nocharge.png"
            _changeAarray.Add("completion_image")
          Else
            _timeexpenseObj.completion_image = "../AO_Images/slip_complete.png"
            _changeAarray.Add("completion_image")
          End If
          lblApprovedBy.Text = ""
          _timeexpenseObj.approved_by_id = New Guid(Session("gs_user_id").ToString)
          _timeexpenseObj.approved_date = Date.Now

          _changeAarray.Add("time_expense_id")
          _changeAarray.Add("approved_by_id")
          _changeAarray.Add("flag_approved")
          _changeAarray.Add("approved_date")
          _changeAarray.Add("completion_image")
          _timeexpenseObj.ParamList = _changeAarray
          _timeexpenseObj.CreateUpdateTimeExpense(True, False)
          Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), _
                                                          "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage(' Slip Updated Successfully.','MID'); </script>")
          hdnBufferState.Value = "0"
        End If
      End If
      fp_InitilizeControl()
    Catch ex As Exception

    End Try
  End Sub
  Private Sub setapproveby()
    On Error Resume Next
    Dim _dtUser As DataTable
    If Guid.TryParse(_timeexpenseObj.approved_by_id.ToString, _timeexpenseObj.approved_by_id) Then
      _dtUser = users.gf_GetUserDetail(_timeexpenseObj.approved_by_id)
      If _dtUser IsNot Nothing AndAlso _dtUser.Rows.Count > 0 Then
        _timeexpenseObj.ApprovedBy_Initials = _dtUser(0)("initials")
      End If
      If Not String.IsNullOrEmpty(_timeexpenseObj.ApprovedBy_Initials) Then

        lblApprovedBy.Text = "Approved by " & _timeexpenseObj.ApprovedBy_Initials & " On " & AOCulture.gf_ApplyDateFormat(_timeexpenseObj.approved_date.Date)
      Else
        lblApprovedBy.Text = ""
      End If
    End If
  End Sub
  Protected Sub gridDetails_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridDetails.SelectedIndexChanged
    _slipID = gridDetails.SelectedDataKey.Value.ToString
    _timeexpenseObj = New Time_Expense
    If Not String.IsNullOrEmpty(_slipID) AndAlso _slipID IsNot Nothing AndAlso _slipID <> "0" Then
      If Request.Form(postEventSourceID).Trim = "selctrowid" Then
        Session("CslipID") = "'" & _slipID & "'"
      End If

      _slipDetail = Time_Expense.gf_GetTimeExpenseDetail(Guid.Parse(_slipID))
      If _slipDetail Is Nothing Then Exit Sub
      If _slipDetail.Rows.Count = 0 Then Exit Sub
      _row = _slipDetail.Rows(0)
      TypeHelper.gf_FillObjectProperties(_timeexpenseObj, _row)
      _timeexpenseObj.clc_project_name = _row("Project_Name").ToString
      _timeexpenseObj.clc_project_number = _row("project_number").ToString
      hdnempRate.Value = _row("cost_rate").ToString
      HiddenProjectName.Value = Guid.Empty.ToString
      _timeexpenseObj.State = BoState.Old
      fp_InitilizeControl()
      _slipDetail = Nothing
      fp_FillTEGrid("ALL")
    End If
    Session("_timeExpObj") = _timeexpenseObj
    _slipinselectdindexchanged = True
  End Sub
  ' <summary>
  ' Fetch "timer_round_to_minutes" from invoice_defaults and set value to hidden field value of Time_expense_details page
  ' </summary>
  Protected Sub lf_SetTimerSettngs()
    Try
      Dim _dtTimeExp As DataTable = TypeHelper.gf_GetDataTable("SELECT top(1) invoice_defaults.timer_round_to_minutes FROM invoice_defaults")
      If _dtTimeExp IsNot Nothing Then
        If _dtTimeExp.Rows.Count > 0 Then
          HiddenTimerRoundToMinutes.Value = _dtTimeExp(0)("timer_round_to_minutes")
        End If
      End If
    Catch ex As Exception

    End Try
  End Sub
  Protected Sub txtGridDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGridDate.TextChanged
    Try
      Session("gridDate") = AOCulture.gf_ConvertToSystemDate(txtGridDate.Text)
      fp_FillTEGrid("ALL")
      Session("_timeExpObj") = New Time_Expense
      fp_InitilizeControl()
      setUserName()

    Catch ex As Exception
    End Try
  End Sub
  Public Shared Sub SetTotals(oTimeExpense As Time_Expense)


    Dim _decTaxAmt As Decimal = 0.0

    If oTimeExpense.rate_type_id = 1 Then
      oTimeExpense.total = oTimeExpense.hours * oTimeExpense.bill_rate
    ElseIf oTimeExpense.rate_type_id = 2 Then
      oTimeExpense.total = oTimeExpense.bill_rate
    End If
    If oTimeExpense.tax_method Is Nothing Then
      oTimeExpense.tax_method = "no_tax"
    End If
    If oTimeExpense.tax_method.ToUpper <> "no_tax".ToUpper Then
      _decTaxAmt = oTimeExpense.tax1 * oTimeExpense.total
    End If
    If oTimeExpense.tax_method.ToUpper = "two_rates".ToUpper Then
      _decTaxAmt += (oTimeExpense.tax2 * oTimeExpense.total)
    End If

    oTimeExpense.total_with_tax = oTimeExpense.total + _decTaxAmt

    oTimeExpense.total = Math.Round(oTimeExpense.total, 3)
    oTimeExpense.total_with_tax = Math.Round(oTimeExpense.total_with_tax, 3)

  End Sub
  Public Shared Function ApplyTax(oRec As Time_Expense) As Boolean


    Dim _dtTimeExp2 As DataTable
    Dim _strSql As String
    If oRec.project_id = Guid.Empty Then Return False

    _strSql = "select isnull(tax_method,'') as tax_method,isnull(tax_rate_time,0) as tax_rate_time , " &
                "isnull(tax_rate_exp,0) as tax_rate_exp ,isnull(tax_rate1,0) as tax_rate1,isnull(tax_rate2,0) as tax_rate2 from project_bill where project_id='" & oRec.project_id.ToString & "'"
    _dtTimeExp2 = TypeHelper.gf_GetDataTable(_strSql)
    If String.IsNullOrEmpty(oRec.tax_method) AndAlso _dtTimeExp2 IsNot Nothing AndAlso _dtTimeExp2.Rows.Count > 0 Then
      oRec.tax_method = _dtTimeExp2(0)("tax_method")
    End If

    If oRec.tax_method Is Nothing OrElse String.IsNullOrEmpty(oRec.tax_method) Then
      oRec.tax_method = "no_tax"
    End If
    Dim _decProjRate1, _decProjRate2 As Decimal
    If oRec.tax_method.ToUpper = "no_tax".ToUpper Then
      oRec.tax1 = 0.0
      oRec.tax2 = 0.0
      oRec.flag_tax1 = 0
      oRec.flag_tax2 = 0
      Return True
    End If


    If oRec.tax1 = 0.0 Then
      If _dtTimeExp2 IsNot Nothing AndAlso _dtTimeExp2.Rows.Count > 0 Then
        Double.TryParse(_dtTimeExp2(0)("tax_rate1"), _decProjRate1) 'Fetch the tax_rate from project
      End If


    Else
      _decProjRate1 = oRec.tax1
    End If
    If oRec.tax2 = 0.0 Then
      If _dtTimeExp2 IsNot Nothing AndAlso _dtTimeExp2.Rows.Count > 0 Then
        Double.TryParse(_dtTimeExp2(0)("tax_rate2").ToString(), _decProjRate2) 'Fetch the tax_rate from project
      End If


    Else
      _decProjRate2 = oRec.tax2
    End If
    Select Case oRec.tax_method.ToUpper
      Case "no_tax".ToUpper


        oRec.tax1 = 0.0
        oRec.tax2 = 0.0
        oRec.flag_tax1 = 0
        oRec.flag_tax2 = 0
      Case "flat_rate".ToUpper

        oRec.tax1 = _decProjRate1
        oRec.flag_tax1 = 1
        oRec.flag_tax2 = 0
      Case "slip_specific".ToUpper
        If oRec.tax1 = 0.0 Then
          Dim _dttask As DataTable
          _strSql = "SELECT  isnull(PJC.tax_slipspecific_rate,0) as tax_slipspecific_rate  " &
                                          "FROM " & vbTab & "project_job_code PJC " & vbTab &
                                          "WHERE  PJC.project_id = '" & oRec.project_id.ToString.Trim & "' AND  PJC.project_job_code_id ='" & oRec.job_code_id.ToString.Trim & "'"
          _dttask = TypeHelper.gf_GetDataTable(_strSql)
          If _dttask IsNot Nothing AndAlso _dttask.Rows.Count > 0 AndAlso _dttask(0)("tax_slipspecific_rate") > 0 Then


            Decimal.TryParse(_dttask(0)("tax_slipspecific_rate"), oRec.tax1)
            oRec.tax2 = 0.0
            oRec.flag_tax1 = 1
            oRec.flag_tax2 = 0
          Else
            If _dtTimeExp2 IsNot Nothing AndAlso _dtTimeExp2.Rows.Count > 0 Then
              If oRec.slip_type_id = 1 Then

                Double.TryParse(_dtTimeExp2(0)("tax_rate_time"), oRec.tax1) ' Fetch the tax_rate from project
              Else

                Double.TryParse(_dtTimeExp2(0)("tax_rate_exp"), oRec.tax1) ' Fetch the tax_rate from project
              End If

            End If


          End If


        End If
      Case "two_rates".ToUpper
        Dim _dtProjJobCode As DataTable
        _strSql = "SELECT isnull( PJC.tax_tworates_userate1,0) as tax_tworates_userate1, " &
                "isnull(PJC.tax_tworates_userate2,0) as tax_tworates_userate2  " &
                "FROM " & vbTab & "project_job_code PJC " & vbTab &
               "WHERE  PJC.ol_client_id = 1 AND  PJC.project_id = '" & oRec.project_id.ToString & "' AND  PJC.project_job_code_id =  '" & oRec.job_code_id.ToString & "'"
        _dtProjJobCode = TypeHelper.gf_GetDataTable(_strSql)
        If _dtProjJobCode IsNot Nothing AndAlso _dtProjJobCode.Rows.Count > 0 Then


          If oRec.tax1 = 0.0 Then
            If _dtProjJobCode(0)("tax_tworates_userate1") = 1 Then

              oRec.tax1 = _decProjRate1       ' Fetch the tax1 from project
              oRec.flag_tax1 = 1
            Else
              oRec.tax1 = 0.0
              oRec.flag_tax1 = 0
            End If
          End If
          If oRec.tax2 = 0.0 Then
            If _dtProjJobCode(0)("tax_tworates_userate2") = 1 Then

              oRec.tax2 = _decProjRate2       ' Fetch the tax2 from project
              oRec.flag_tax2 = 1
            Else
              oRec.tax2 = 0.0
              oRec.flag_tax2 = 0
            End If
          End If


        End If
    End Select

    Return True
  End Function
  Private Sub downLoadFile(filename As String)
    Try

      Dim _fileName As String

      Response.ContentType = "APPLICATION/OCTET-STREAM"
      _fileName = "Attachment; Filename=""" & filename & """"
      Response.AppendHeader("Content-Disposition", _fileName)
      Dim _File As System.IO.FileInfo
      _File = New System.IO.FileInfo(filename)
      Response.WriteFile(_File.FullName)
      Response.End()
    Catch ex As Exception

    End Try

  End Sub
  Protected Sub lnkrcpt_Click(sender As Object, e As EventArgs) Handles lnkrcpt.Click
    Try
      Dim _filePath As String = TEDetail.gf_GetReciptPath(lnkrcpt.Text, DirectCast(Session("_timeExpObj"), Time_Expense).project_id.ToString)
      If Not String.IsNullOrEmpty(_filePath) And System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
        Document.gf_DownloadFile(Response, _filePath)
      Else
        ClientScript.RegisterStartupScript(Page.[GetType](), "OpenDoc", _
     "<script>fp_LaunchDoc('" & HttpUtility.JavaScriptStringEncode(_filePath) & "');</script>")
      End If
    Catch ex As Exception

    End Try
  End Sub
  Public Shared Function gf_GetReciptPath(filename As String, project_id As String) As String
    Try
      If String.IsNullOrEmpty(filename) OrElse String.IsNullOrEmpty(project_id) Then Return String.Empty
      Dim _DocumentFolder As String = TimeLockRegLic.ff_LocalPath(Document.DocumentPath(project_id, 0))
      If _DocumentFolder.EndsWith("/") = True Or _DocumentFolder.EndsWith("\") = True Then
        _DocumentFolder += "Expense_Receipts"
      Else
        _DocumentFolder += "/Expense_Receipts"
      End If


      Dim _DirExists As Boolean = Directory.Exists(_DocumentFolder)
      If _DirExists = False Then
        Return String.Empty
      End If

      Dim _ReceiptFolder As String = Path.GetFullPath(_DocumentFolder).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
      _DocumentFolder += "/" & filename
      If Not Path.GetFullPath(_DocumentFolder).StartsWith(_ReceiptFolder, StringComparison.OrdinalIgnoreCase) Then
        Return String.Empty
      End If

      If File.Exists(_DocumentFolder) Then
        Return (_DocumentFolder.Replace("\", "/"))
      End If
    Catch ex As Exception
      Return String.Empty
    End Try
  End Function

  Private Sub MarkSlipasBilled()
    Try


      _timeexpenseObj = CType(Session("_timeExpObj"), Time_Expense)
      If _timeexpenseObj Is Nothing OrElse _timeexpenseObj.State = BoState.New Then Exit Sub
      Dim _changeArray As New ArrayList
      If String.IsNullOrEmpty(hdninvoicid.Value) Then
        _timeexpenseObj.invoice_id = Guid.Empty
        _changeArray.Add("invoice_id")
        _timeexpenseObj.clc_invoice_number = ""
        _changeArray.Add("clc_invoice_number")
        If _timeexpenseObj.flag_approved = 1 Then
          _timeexpenseObj.completion_image = "../AO_Images/slip_approved.png"
        Else
          _timeexpenseObj.completion_image = "../AO_Images/slip_complete.png"
        End If
        _changeArray.Add("completion_image")
        _changeArray.Add("time_expense_id")
        _timeexpenseObj.invoiced_amount = 0.0
        _changeArray.Add("invoiced_amount")
      Else
        _timeexpenseObj.invoice_id = New Guid((hdninvoicid.Value))
        _changeArray.Add("invoice_id")
        _timeexpenseObj.clc_invoice_number = hdninvoiceno.Value
        _changeArray.Add("clc_invoice_number")
        _timeexpenseObj.completion_image = "../AO_Images/slip_billed.png"
        _changeArray.Add("completion_image")
        _changeArray.Add("time_expense_id")
      End If
      _timeexpenseObj.ParamList = _changeArray
      _timeexpenseObj.CreateUpdateTimeExpense(True, False)
      Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit),
                                                 "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage(' Slip Updated Successfully.','MID'); </script>")
      fp_InitilizeControl()

      Session("_timeExpObj") = _timeexpenseObj
    Catch ex As Exception

    End Try

  End Sub
  Private Sub lf_SetTaxCustomLable()
    On Error Resume Next
    Dim _strsql As String
    Dim _dttax As DataTable

    _strsql = "SELECT * FROM tax"
    _dttax = TypeHelper.gf_GetDataTable(_strsql)
    If _dttax IsNot Nothing AndAlso _dttax.Rows.Count > 0 Then
      lblCstmTaxPST.Text = _dttax.Rows(0).Item("tax_label1")
      lblCstmTaxGST.Text = _dttax.Rows(0).Item("tax_label2")
      lblCstmGSTBtm.Text = lblCstmTaxGST.Text & ":"
      lblCstmPSTBtm.Text = lblCstmTaxPST.Text & ":"
      hdnPSTGST.Value = lblCstmTaxPST.Text & "|." & lblCstmTaxGST.Text
    End If

  End Sub
  Private Sub saveBtn_Click(sender As Object, e As EventArgs) Handles saveBtn.Click
    Save_Click(sender, e, False)
  End Sub

End Class
