' Drives the report-options part of the Reports page. It fills the sort drop-downs, checkboxes and
' the address-to-use grid, reacts to picks in the standard report tree and the saved custom report
' grid, and saves the current settings as a new custom report. Session("Reports_report_id") names
' the report that every query here reads. When ViewState("CustomReportSelected") is True, the fill
' routines reread that report row and restore its mreports_param values onto the controls.
' fp_SaveCustomReport does the reverse: it copies the row's columns, encodes control state into
' those params, inserts the result and rebinds gridCustomReports. The ViewState tables
' dtDropDownTable, dtDropDownTable2 and dtSortOptionsTable must already hold a DataTable before
' the fill routines run.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Configuration.ConfigurationManager

Imports Jayrock.Json
Imports Jayrock.Json.Conversion

Partial Public Class Reports
    Inherits System.Web.UI.Page


#Region "Functions"
    ''' <summary>
    ''' Loads ddEmpRole from arrddEmployee and ddProject from arrddProject through the two ViewState
    ''' tables. The first column of each table is bound by the name DropDownItem. For a selected
    ''' custom report it restores the checkboxes and drop-down choices from params 02–06. It shows
    ''' or hides service type, expense type and project options by report title. With ShowDropDown
    ''' False it empties both lists and hides the whole sort section.
    ''' </summary>
    Private Sub fp_FillMultiSelectOptions(ByVal arrddEmployee As String(), ByVal arrddProject As String(), Optional ByVal ShowDropDown As Boolean = True)

        Dim SQLReader As SqlDataReader
        Dim DROut0 As DataRow
        Dim DROut1 As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim strReportTitle As String
        Dim strJobCodeFlag As String
        Dim strPhaseFlag As String

        ' Guid.Parse round-trips the session value, so only a well-formed GUID reaches the
        ' concatenated SQL; anything else throws FormatException here, outside the Try block, and
        ' the exception goes to the caller.
        Dim strQuery As String = "SELECT * FROM report WHERE report_id = '" + Guid.Parse(Session("Reports_report_id").ToString).ToString + "'"
        Dim SN As New SQLNative

        ' The reader is opened only for a custom report, so SQLReader stays Nothing otherwise.
        ' Every later use sits under the same ViewState check. Read moves to the single row, and
        ' HasRows is tested before any column is read.
        If ViewState("CustomReportSelected") = True Then
            SQLReader = SN.ExecuteSqlReader(strQuery)
            SQLReader.Read()
        End If

        Try
            If ViewState("CustomReportSelected") = True Then
                ' A saved custom report is looked up by its parent id, so the title checks below
                ' treat it like the standard report it was copied from (fp_SaveCustomReport sets
                ' parent_id).
                strReportTitle = report.GetReportName(Session("Reports_Parent_report_id").ToString)
            Else
                strReportTitle = report.GetReportName(Session("Reports_report_id").ToString)
            End If

            'Empty the Data table (temporary repository for the dropdown values) in viewstate DropDown
            CType(ViewState("dtDropDownTable"), DataTable).Clear()
            ' Both tables are cleared before refilling so that repeated calls, such as picking a
            ' second report, do not append duplicate items.
            CType(ViewState("dtDropDownTable2"), DataTable).Clear()

            If ShowDropDown Then
                For i = 0 To arrddEmployee.Length - 1 Step 1
                    ' NewRow and rows.add are late-bound calls on the ViewState object, which
                    ' holds a DataTable.
                    DROut0 = ViewState("dtDropDownTable").NewRow()
                    DROut0.Item(0) = arrddEmployee(i)
                    ViewState("dtDropDownTable").rows.add(DROut0)
                Next

                For j = 0 To arrddProject.Length - 1 Step 1
                    DROut1 = ViewState("dtDropDownTable2").NewRow()
                    DROut1.Item(0) = arrddProject(j)
                    ViewState("dtDropDownTable2").rows.add(DROut1)
                Next

                ddEmpRole.DataSource = ViewState("dtDropDownTable")
                ddEmpRole.DataTextField = "DropDownItem"
                ddEmpRole.DataValueField = "DropDownItem"
                ddEmpRole.DataBind()

                If ViewState("CustomReportSelected") = True Then
                    If SQLReader.HasRows = True Then
                        ' A DBNull param02 means the saved report had the employee option
                        ' unchecked, because the save routine writes param02 only when chkEmployee
                        ' is checked.
                        If IsDBNull(SQLReader("mreports_param02")) = False Then
                            chkEmployee.Checked = True
                            ' The saved text is matched by display text. If it is no longer in the
                            ' list, FindByText gives Nothing and IndexOf returns -1.
                            ddEmpRole.SelectedIndex = _
                            ddEmpRole.Items.IndexOf(ddEmpRole.Items.FindByText(SQLReader("mreports_param02").ToString))
                        Else
                            chkEmployee.Checked = False
                        End If
                    End If
                End If

                ddProject.DataSource = ViewState("dtDropDownTable2")
                ddProject.DataTextField = "DropDownItem"
                ddProject.DataValueField = "DropDownItem"
                ddProject.DataBind()

                If ViewState("CustomReportSelected") = True Then
                    If SQLReader.HasRows = True Then
                        ' Same rule as param02: param04 is written only when chkProject was
                        ' checked at save time.
                        If IsDBNull(SQLReader("mreports_param04")) = False Then
                            chkProject.Checked = True
                            ddProject.SelectedIndex = _
                            ddProject.Items.IndexOf(ddProject.Items.FindByText(SQLReader("mreports_param04").ToString))
                        Else
                            chkProject.Checked = False
                        End If
                    End If
                End If

                'Second sort options for the time card report
                lblSortBy.Visible = True
                chkEmployee.Visible = True
                lblEmployee.Visible = True

                ' Expense card reports have no service type option. For other reports, param03
                ' restores chkServiceType, and only a stored value of 1 checks it.
                If strReportTitle.ToUpper = "EXPENSE CARD REPORT" Then
                    chkServiceType.Visible = False
                    lblServiceType.Visible = False
                Else

                    If ViewState("CustomReportSelected") = True Then
                        If SQLReader.HasRows = True Then
                            ' AndAlso keeps the comparison with 1 from running on a DBNull value.
                            If IsDBNull(SQLReader("mreports_param03")) = False AndAlso SQLReader("mreports_param03") = 1 Then
                                chkServiceType.Checked = True
                            Else
                                chkServiceType.Checked = False
                            End If
                        End If
                    End If
                    chkServiceType.Visible = True
                    lblServiceType.Visible = True
                End If

                chkProject.Visible = True
                lblProject.Visible = True

                ' The two time card reports have no expense type option. Other reports restore
                ' chkExpenseType from param06, again with only 1 meaning checked.
                If strReportTitle.ToUpper = "TIME CARD REPORT" OrElse strReportTitle.ToUpper = "TIME CARD PROFITABILITY REPORT" Then
                    chkExpenseType.Visible = False
                    lblExpenseType.Visible = False
                Else

                    If ViewState("CustomReportSelected") = True Then
                        If SQLReader.HasRows = True Then
                            If IsDBNull(SQLReader("mreports_param06")) = False AndAlso SQLReader("mreports_param06") = 1 Then
                                chkExpenseType.Checked = True
                            Else
                                chkExpenseType.Checked = False
                            End If
                        End If
                    End If

                    chkExpenseType.Visible = True
                    lblExpenseType.Visible = True
                End If

                If ViewState("CustomReportSelected") = True Then
                    If SQLReader.HasRows = True Then
                        If IsDBNull(SQLReader("mreports_param05")) = False Then
                            ' param05 holds two flags as "phase|jobcode", as written by
                            ' fp_SaveCustomReport. For example "1|0" gives Mid(...,1,1) = "1",
                            ' which checks chkPhase, and Mid(...,3,1) = "0", which leaves
                            ' chkJobCode unchecked.
                            strPhaseFlag = SQLReader("mreports_param05")
                            strJobCodeFlag = SQLReader("mreports_param05")

                            strPhaseFlag = Mid(Trim(strPhaseFlag), 1, 1)
                            strJobCodeFlag = Mid(Trim(strJobCodeFlag), 3, 1)
                            If strPhaseFlag = "1" Then
                                chkPhase.Checked = True
                            Else
                                chkPhase.Checked = False
                            End If

                            If strJobCodeFlag = "1" Then
                                chkJobCode.Checked = True
                            Else
                                chkJobCode.Checked = False
                            End If
                        End If
                    End If
                End If


                'Secondary Valid Sort by options list
                If strReportTitle.ToUpper = "PROJECT SLIP REPORT" Then
                    ' Project slip reports override the visibility set above. Unchecking as well
                    ' as hiding means the save routine writes no param03 (guarded by Visible) and
                    ' no param04/05 (guarded by chkProject.Checked).
                    chkServiceType.Visible = False
                    chkServiceType.Checked = False
                    lblServiceType.Visible = False

                    chkProject.Visible = False
                    lblProject.Visible = False
                    chkProject.Checked = False

                    ddProject.Visible = False
                    chkPhase.Visible = False
                    chkJobCode.Visible = False
                End If


            Else
                'Clear/Hide the Sort by Drop Downs 
                ddEmpRole.Items.Clear()
                ' Clearing Items and binding a Nothing source leaves both lists empty, so no stale
                ' choice survives a switch to a report without sort options.
                ddEmpRole.DataSource = Nothing
                ddEmpRole.DataBind()

                ddProject.Items.Clear()
                ddProject.DataSource = Nothing
                ddProject.DataBind()

                lblSortBy.Visible = False
                chkEmployee.Visible = False
                lblEmployee.Visible = False

                chkServiceType.Visible = False
                lblServiceType.Visible = False
                chkProject.Visible = False
                lblProject.Visible = False
                chkExpenseType.Visible = False
                lblExpenseType.Visible = False

            End If

        Catch ex As Exception
            ' Any failure, such as a missing ViewState table or an unknown column, is shown to the
            ' user. Finally closes the reader only when one was opened.
            Alert.Show(ex.Message)
        Finally
            If SQLReader IsNot Nothing Then SQLReader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills gridAddressToUse with one row per option. arrVals(i) is the label and arrChks(i) the
    ''' checkbox value, so arrChks must be at least as long as arrVals. The custom report's row
    ''' decides whether chkAddressToUse starts checked. With ShowGrid False the grid and its label
    ''' and checkbox are emptied and hidden.
    ''' </summary>
    Private Sub fp_FillAddressToUseGrid(ByVal arrVals As String(), ByVal arrChks As Integer(), Optional ByVal ShowGrid As Boolean = True)

        Dim drOption As DataRow
        Dim SqlReader As SqlDataReader
        Dim strQuery As String = "SELECT * FROM report WHERE report_id = '" + Guid.Parse(Session("Reports_report_id").ToString).ToString + "'"
        Dim SN As New SQLNative

        ' This clear runs before the ShowGrid test, so the table is emptied in both branches.
        CType(ViewState("dtSortOptionsTable"), DataTable).Clear()

        If ViewState("CustomReportSelected") = True Then
            ' As in fp_FillMultiSelectOptions, the reader exists only for a custom report and is
            ' closed at the end of the method.
            SqlReader = SN.ExecuteSqlReader(strQuery)
            SqlReader.Read()
        End If

        If ShowGrid Then
            For i As Integer = 0 To arrVals.Length - 1

                drOption = ViewState("dtSortOptionsTable").NewRow()
                drOption.Item(0) = arrVals(i)
                drOption.Item(1) = arrChks(i)

                ViewState("dtSortOptionsTable").Rows.Add(drOption)

            Next
            gridAddressToUse.DataSource = ViewState("dtSortOptionsTable")
            gridAddressToUse.DataBind()
            lblAddressToUse.Visible = True
            chkAddressToUse.Visible = True

            ' A non-null param09 (the comma list written on save) checks the box. For a custom
            ' report with no param09, the box keeps whatever state it already had. For a standard
            ' report it is cleared.
            If ViewState("CustomReportSelected") = True Then
                If SqlReader.HasRows = True Then
                    If IsDBNull(SqlReader("mreports_param09")) = False Then
                        chkAddressToUse.Checked = True
                    End If
                End If
            Else
                chkAddressToUse.Checked = False
            End If
            gridAddressToUse.Visible = True

        Else
            gridAddressToUse.DataSource = Nothing
            gridAddressToUse.DataBind()
            gridAddressToUse.Visible = False
            lblAddressToUse.Visible = False
            chkAddressToUse.Visible = False

        End If
        If SqlReader IsNot Nothing Then SqlReader.Close()
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Loads the options for the picked standard report, rebinds the list of custom reports and
    ''' records the page view under the node's ValuePath.
    ''' </summary>
    Private Sub tvStandardReports_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvStandardReports.SelectedNodeChanged
        Dim strSelectedNode As String
        Try
            ' The node value is the report id. Any failure here is shown to the user.
            strSelectedNode = tvStandardReports.SelectedNode.Value
            fp_fillControls(strSelectedNode)
            fp_BindCustomReports()
            gf_SaveUserPageView(Me, Security.SecModules.Reports, tvStandardReports.SelectedNode.ValuePath, "")

        Catch ex As Exception
            Alert.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a tree node's children on demand, keyed by the node's value.
    ''' </summary>
    Private Sub tvStandardReports_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles tvStandardReports.TreeNodePopulate
        fp_PopulateSubLevel(e.Node.Value, e.Node)
    End Sub

    ''' <summary>
    ''' Marks the selection as custom so the fill routines restore saved params, then loads controls
    ''' for the report id in cell 0. Cell 1 holds the output format, and cell 3 holds the
    ''' use-current-found-set flag.
    ''' </summary>
    Private Sub gridCustomReports_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridCustomReports.SelectedIndexChanged
        ViewState("CustomReportSelected") = True
        fp_fillControls(gridCustomReports.SelectedItem.Cells(0).Text)

        ' Exactly one format radio is set for a known value. Any other text leaves the radios as
        ' they were.
        Select Case gridCustomReports.SelectedItem.Cells(1).Text.ToUpper
            Case "PDF"
                rdbPDF.Checked = True
                rdbViewer.Checked = False
                rdbRTF.Checked = False
                rdbExport.Checked = False
            Case "VIEWER"
                rdbPDF.Checked = False
                rdbViewer.Checked = True
                rdbRTF.Checked = False
                rdbExport.Checked = False
            Case "RTF"
                rdbPDF.Checked = False
                rdbViewer.Checked = False
                rdbRTF.Checked = True
                rdbExport.Checked = False
            Case "EXPORT"
                rdbPDF.Checked = False
                rdbViewer.Checked = False
                rdbRTF.Checked = False
                rdbExport.Checked = True
        End Select

        ' A DataGrid renders an empty cell as "&nbsp;", and CBool would throw on that text.
        If gridCustomReports.SelectedItem.Cells(3).Text <> "&nbsp;" Then
            chkUseCurrentFoundSet.Checked = CBool(gridCustomReports.SelectedItem.Cells(3).Text)
        End If

    End Sub
#End Region

#Region "Document Save"

    ''' <summary>
    ''' Saves the current settings as a new report row. Most columns are copied from the report in
    ''' Session("Reports_report_id"), and the name, description, owner, output format, found set and
    ''' mreports_param01–11 come from the page. The row is stored with IsCustom = 3, then the custom
    ''' report grid is rebound so the new entry appears.
    ''' </summary>
    Private Sub fp_SaveCustomReport()
        Dim SQLReader As SqlDataReader
        Dim custReport As report
        Dim strQuery As String = "SELECT * FROM report WHERE report_id = '" + Guid.Parse(Session("Reports_report_id").ToString).ToString + "'"
        Dim SN As New SQLNative
        Dim i As Integer
        Dim n As Integer
        Dim strDocumentType As String
        Dim cnSavedReport As SqlClient.SqlConnection

        custReport = New report

        ' Nothing is built when the source report row is missing, and the later HasRows test then
        ' skips the insert.
        SQLReader = SN.ExecuteSqlReader(strQuery)
        If SQLReader.HasRows = True Then

            SQLReader.Read()

            ' A fresh GUID makes this an insert of a new report rather than an overwrite of the
            ' source.
            custReport.report_id = Guid.NewGuid
            custReport.name = hdnCustomReportName.Value
            custReport.description = Context.Request.Form("txtDescription")
            custReport.user_id = Guid.Parse(Session("gs_user_id").ToString())

            ' IsCustom 3 marks a saved custom report (set below). Saving from one reuses its
            ' Parent_id, so every copy points at the original standard report instead of forming a
            ' chain.
            If SQLReader("IsCustom").Equals(3) Then
                custReport.parent_id = Guid.Parse(SQLReader("Parent_id").ToString)
            Else
                custReport.parent_id = Guid.Parse(Session("Reports_report_id").ToString)
            End If

            custReport.flag_system = SQLReader("flag_system")
            custReport.ol_client_id = Session("gs_ol_client")

            custReport.flag_public = hdnFlagPublic.Value
            ' If no radio is checked, output_format keeps the default of the report object.
            If rdbPDF.Checked Then
                custReport.output_format = "PDF"
            ElseIf rdbViewer.Checked Then
                custReport.output_format = "VIEWER"
            ElseIf rdbRTF.Checked Then
                custReport.output_format = "RTF"
            ElseIf rdbExport.Checked Then
                custReport.output_format = "EXPORT"
            End If

            custReport.sort_order = SQLReader("sort_order")
            custReport.code = SQLReader("code").ToString
            custReport.report_type = SQLReader("report_type").ToString

            If IsNumeric(SQLReader("flag_default").ToString()) Then custReport.flag_default = SQLReader("flag_default")
            custReport.query_select = SQLReader("query_select").ToString
            custReport.query_from = SQLReader("query_from").ToString
            custReport.query_where = SQLReader("query_where").ToString
            custReport.query_order = SQLReader("query_order").ToString
            custReport.query_order_display = SQLReader("query_order_display").ToString

            custReport.base_table_name = SQLReader("base_table_name").ToString

            If IsDBNull(SQLReader("report_category_id")) = False Then custReport.report_category_id = SQLReader("report_category_id").ToString
            custReport.header_path = SQLReader("header_path").ToString
            custReport.footer_path = SQLReader("footer_path").ToString
            custReport.title = SQLReader("title").ToString
            custReport.sql_query = SQLReader("sql_query").ToString

            If IsDBNull(SQLReader("tab_id")) = False Then custReport.tab_id = Guid.Parse(SQLReader("tab_id").ToString)

            custReport.tab_msg = SQLReader("tab_msg").ToString

            'report Parameters

            If firstSortDD.Visible Then
                custReport.mreports_param01 = firstSortDD.SelectedValue
            End If

            ' chkEmployee's visibility stands for the whole sort section, because
            ' fp_FillMultiSelectOptions shows or hides it together with the other options when
            ' ShowDropDown changes. When it is hidden, params 02–06 stay unset.
            If chkEmployee.Visible Then
                If chkEmployee.Checked Then
                    custReport.mreports_param02 = ddEmpRole.SelectedValue
                End If

                If chkServiceType.Visible Then
                    If chkServiceType.Checked Then
                        custReport.mreports_param03 = 1
                    Else
                        custReport.mreports_param03 = 0
                    End If
                End If

                If chkProject.Checked Then
                    custReport.mreports_param04 = ddProject.SelectedValue

                    If chkPhase.Checked Then
                        ' param05 is built as the phase flag, then "|" and the job code flag. For
                        ' example, phase checked and job code unchecked gives "1|0", which the
                        ' fill routine reads back by character positions 1 and 3.
                        custReport.mreports_param05 = 1
                    Else
                        custReport.mreports_param05 = 0
                    End If

                    If chkJobCode.Checked Then
                        custReport.mreports_param05 = custReport.mreports_param05 & "|" & 1
                    Else
                        custReport.mreports_param05 = custReport.mreports_param05 & "|" & 0
                    End If

                End If

                If chkExpenseType.Visible Then
                    If chkExpenseType.Checked Then
                        custReport.mreports_param06 = 1
                    Else
                        custReport.mreports_param06 = 0
                    End If
                End If

            End If

            If ddOne.Visible Then
                custReport.mreports_param07 = ddOne.SelectedValue
            End If

            If ddTwo.Visible Then
                custReport.mreports_param08 = ddTwo.SelectedValue
            End If

            If chkAddressToUse.Checked Then
                For i = 0 To gridAddressToUse.Rows.Count - 1 Step 1
                    ' CInt(True) is -1 in Visual Basic, hence the -1 test. param09 gets one digit
                    ' per grid row followed by a comma, for example rows checked, unchecked,
                    ' checked give "1,0,1,".
                    n = CInt(CType(gridAddressToUse.Rows(i).FindControl("chked"), CheckBox).Checked)
                    If n = -1 Then
                        custReport.mreports_param09 = custReport.mreports_param09 + "1,"
                    Else
                        custReport.mreports_param09 = custReport.mreports_param09 + "0,"
                    End If
                Next
            End If

            'Not necessary to capture these indexsd settings, but, copied to new.  Autmatically gets updated during index update/resave process
            custReport.embedded_eval = txtASOFDate.Text
            If IsNumeric(SQLReader("find_array_nrelements").ToString()) Then custReport.find_array_nrelements = SQLReader("find_array_nrelements")
            If IsNumeric(SQLReader("find_array_nrrecords").ToString()) Then custReport.find_array_nrrecords = SQLReader("find_array_nrrecords")

            ' The count is taken from the label text. For example "42 Records found" becomes 42,
            ' and any other text makes Integer.Parse throw.
            custReport.foundset_size = Integer.Parse(Me.lblRecordCount.Text.Replace(" Records found", ""))
            strDocumentType = SQLReader("base_table_name").ToString.ToUpper
            ' The base table decides which session search query holds the current found set. An
            ' unlisted table leaves foundset_pks unset, and & "" turns a missing session value
            ' into an empty string.
            If strDocumentType = "project".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryProject") & ""
            ElseIf strDocumentType = "contact".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryContact") & ""
            ElseIf strDocumentType = "drawing".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryDrawing") & ""
            ElseIf strDocumentType = "event".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryCal") & ""
            ElseIf strDocumentType = "invoice".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryBill") & ""
            ElseIf strDocumentType = "note".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryNotes") & ""
            ElseIf strDocumentType = "submittal".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQuerySubmittal") & ""
            ElseIf strDocumentType = "time_expense".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryTime") & ""
            ElseIf strDocumentType = "transaction".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryTransaction") & ""
            ElseIf strDocumentType = "document".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryDoc") & ""
            ElseIf strDocumentType = "task".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryTask") & ""
            ElseIf strDocumentType = "rfi".ToUpper Then
                custReport.foundset_pks = Session("PreviousSearchQueryRFI") & ""
            End If 'strDocumentType
            ' CInt(True) is -1, so Math.Abs stores 1 for checked and 0 for unchecked.
            custReport.foundset_use = Math.Abs(CInt(chkUseCurrentFoundSet.Checked))


            If IsDBNull(SQLReader("report_file_join_id")) = False Then custReport.report_file_join_id = Guid.Parse(SQLReader("report_file_join_id").ToString)
            custReport.find_array = SQLReader("find_array").ToString
            custReport.find_array_dataproviders = SQLReader("find_array_dataproviders").ToString

            If IsNumeric(SQLReader("shuffle").ToString()) Then custReport.shuffle = SQLReader("shuffle")
            If IsNumeric(SQLReader("flag_active").ToString()) Then custReport.flag_active = SQLReader("flag_active")

            custReport.IsCustom = 3

            If ddProjectStatus.Visible Then
                ' The index is stored, not the value, so a change in the order of
                ' ddProjectStatus's items changes what a saved report means.
                custReport.mreports_param10 = ddProjectStatus.SelectedIndex
            End If

            If drsstart_date_ft.Visible And Not IsNothing(drsstart_date_ft.FromDate) Then
                ' The date range is stored as "from|to" in one parameter.
                custReport.mreports_param11 = drsstart_date_ft.FromDate & "|" & drsstart_date_ft.ToDate
            End If

        End If

        ' AndAlso calls Insert_report only when the source row existed. The success message is a
        ' client script that calls gf_DisplayUpdateAddMessage.
        If SQLReader.HasRows AndAlso custReport.Insert_report Then
            Page.ClientScript.RegisterClientScriptBlock( _
                    GetType(Reports), _
                    "Alert Message", _
                    "<script language=Javascript> gf_DisplayUpdateAddMessage('Saved successfully.'); </script>")
        End If
        SQLReader.Close()

        ' Rebinding with the session connection and the grid SQL kept in ViewState shows the newly
        ' inserted report in the custom report list.
        cnSavedReport = System.Web.HttpContext.Current.Session("cnGlobal")
        gridCustomReports.DataSource = gf_GetDataTable2(cnSavedReport, ViewState("strCustomRptGrdSQL"))
        gridCustomReports.DataBind()

    End Sub

#End Region


End Class
