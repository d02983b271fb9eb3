Imports System.Data.SqlClient            ' add the Sql namespace
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports BQTimeLock2014Net.TimeLockRegLic
Imports System.Drawing

''' <summary>
''' Page that lists custom .rpt report files together with the client's report rows from the
''' database. From it the user registers or unregisters each file, edits the details of the selected
''' report, uploads new files and deletes files. The grid's data lives in
''' Session("dtCustomReports"): fp_FillDataset rebuilds it, fp_Refresh binds it, and the handlers
''' edit it in place after each database change. The selected row index is kept in ViewState so it
''' survives rebinding.
''' </summary>
Public Class ReportsCustomReports
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' When the session check fails, Response.End stops the request before any grid or session
    ''' table work. On the first request the table is built and bound. Later postbacks work on the
    ''' table already held in session.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Session("ID") <> Session.SessionID Then 'added 9/17/15 for Session ID
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode) 'for qc 13016

        If Not IsPostBack Then

            ' This runs only on the first load, so the replacement is applied once.
            lblCustomReports2.Text = lblCustomReports2.Text.Replace("AO servers", gs_ProductMode & " servers") 'for qc 13016 and qc 14622

            ' fp_FillDataset must come before fp_Refresh, because fp_Refresh binds whatever table
            ' is stored in session.
            fp_FillDataset()
            fp_Refresh()
        End If
        If Not IsPostBack Then gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Reports:ReportsCustomReports", "")
    End Sub

    ''' <summary>
    ''' Binds the session table and restores the stored selection. It then calls the selection
    ''' handler directly so that the editor fields match the selected row. With no rows, the editor
    ''' is hidden, disabled and cleared instead.
    ''' </summary>
    Sub fp_Refresh()
        gridReports.DataSource = Session("dtCustomReports")
        gridReports.DataBind()

        If gridReports.Items.Count > 0 Then
            ' If the stored index is no longer valid, the first row is selected. For example, 5
            ' rows and a stored index of 7 selects row 0. Before any index has been stored, the
            ' empty ViewState value compares as zero, so row 0 is selected.
            If gridReports.Items.Count > ViewState("SelectedIndex") Then
                gridReports.SelectedIndex = CInt(ViewState("SelectedIndex"))
            Else
                gridReports.SelectedIndex = 0
            End If
            ' The handler reads neither argument, so passing Nothing for both is enough to reload
            ' the editor.
            gridReports_SelectedIndexChanged(Nothing, Nothing)
        Else
            pnlControls.Visible = False
            txtTitle.Enabled = False
            txtDescription.Enabled = False
            txtMainSQL.Enabled = False
            ddbase_table_name.Enabled = False
            ddCategory.Enabled = False

            txtTitle.Text = ""
            txtDescription.Text = ""
            txtMainSQL.Text = ""
            ' Resetting to index 0 requires both dropdowns to hold at least one item.
            ddbase_table_name.SelectedIndex = 0
            ddCategory.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Builds the grid table in two steps. First it loads the client's non-system reports whose
    ''' IsCustom is not 3, each marked IsAdded 1 and IsInFolder 0. Then it scans the report folder
    ''' and matches each .rpt file to a row by name: a matched row gets IsInFolder 1, and an
    ''' unmatched file is appended as a new row with IsAdded 0, IsInFolder 1 and no report_id.
    ''' Database rows that keep IsInFolder 0 have no file on disk.
    ''' </summary>
    Sub fp_FillDataset()
        Dim s_Sql As String
        s_Sql = "SELECT [report_id],[name],[title],[description],[sql_query],base_table_name,parent_id, 1 AS IsAdded, 0 AS IsInFolder FROM [report] WHERE [flag_system] = 0 " & _
                "AND ([IsCustom] <> 3 OR IsCustom IS NULL) AND [ol_client_id] = " & CInt(Session("gs_ol_client")) & " ORDER BY name; "
        Dim dt As DataTable = gf_GetDataTable2(CType(Current.Session("cnGlobal"), SqlConnection), s_Sql)

        Dim s_Files As String()
        ' HOST mode keeps one folder per database under the upload path, and other modes use a
        ' folder relative to the application. The folder is created when missing because
        ' Directory.GetFiles throws on a missing directory.
        If Current.Session("Mode") = "HOST" Then
            If Not Directory.Exists(Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports") Then
                Directory.CreateDirectory(Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports")
            End If
            s_Files = Directory.GetFiles(Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports", "*.rpt")
        Else
            If Not Directory.Exists(Current.Server.MapPath("../Reports/Custom")) Then
                Directory.CreateDirectory(Current.Server.MapPath("../Reports/Custom"))
            End If
            s_Files = Directory.GetFiles(Server.MapPath("../Reports/Custom"), "*.rpt")
        End If

        If s_Files.Length > 0 Then
            Dim dr_Rows() As DataRow
            Dim newRow As DataRow
            Dim i As Integer

            For i = 0 To s_Files.Length - 1
                ' Strips the directory and the four-character ".rpt" extension. For example,
                ' "C:\x\Custom\Sales.rpt" has its last separator at 11 and a length of 21, so the
                ' start is 12 and the length is 21 - 11 - 5 = 5, which gives "Sales".
                s_Files(i) = s_Files(i).Substring(s_Files(i).LastIndexOf(Path.DirectorySeparatorChar) + 1, s_Files(i).Length - s_Files(i).LastIndexOf(Path.DirectorySeparatorChar) - 5)
                ' Single quotes are doubled so the name forms a valid DataTable.Select string
                ' literal. Only the first matching row is updated.
                dr_Rows = dt.Select("name = '" + s_Files(i).Replace("'", "''") + "'")
                If Not dr_Rows Is Nothing AndAlso dr_Rows.Length > 0 Then
                    dr_Rows(0)("IsAdded") = 1
                    dr_Rows(0)("IsInFolder") = 1
                Else
                    'can put when files deleted or added
                    newRow = dt.NewRow
                    newRow.Item("name") = s_Files(i)
                    newRow.Item("title") = s_Files(i)
                    newRow.Item("IsAdded") = 0
                    newRow.Item("IsInFolder") = 1
                    dt.Rows.Add(newRow)
                End If
            Next
            ' Accepting changes marks every row Unchanged. The table serves only as a display
            ' cache and is never written back through an adapter.
            dt.AcceptChanges()
        End If

        Session("dtCustomReports") = dt

    End Sub

    ''' <summary>
    ''' Returns False for DBNull and for any value that cannot be converted to Boolean, because the
    ''' failed conversion is caught. Otherwise it returns the converted value, so 1 gives True and 0
    ''' gives False.
    ''' </summary>
    Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                Return False
            Else
                Return CType(objParam, Boolean)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cell 0 holds the report_id. An empty cell, which the grid renders as "&amp;nbsp;", means the
    ''' file was never registered, so only the memory row and the file are removed. A registered
    ''' report also has its database rows removed first.
    ''' </summary>
    Private Sub gridReports_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridReports.DeleteCommand

        If Not e.Item.Cells(0).Text = "" And Not e.Item.Cells(0).Text = "&nbsp;" Then
            fp_DeleteReport(e.Item.Cells(0).Text)

        End If

        Dim drFound As DataRow()
        ' The row is located by the name in the row's text box, and its quotes are doubled for the
        ' filter expression.
        drFound = Session("dtCustomReports").Select("name = '" + CType(e.Item.FindControl("txtname"), TextBox).Text.Replace("'", "''") + "'")

        If Not drFound Is Nothing AndAlso drFound.Length > 0 Then
            drFound(0).Delete()
        End If
        Session("dtCustomReports").AcceptChanges()

        'Physically delete file from reports folder 
        Dim strFileName As String = CType(e.Item.FindControl("txtname"), TextBox).Text
        ' The file is deleted only when the name is non-empty, contains no invalid file-name
        ' characters, and equals its own Path.GetFileName result. This keeps the built path inside
        ' the report folder for the current mode.
        If strFileName <> "" AndAlso strFileName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso strFileName = Path.GetFileName(strFileName) Then
            Dim strFilePath As String = ""
            If Session("Mode") = "HOST" Then
                strFilePath = Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports\" & strFileName & ".rpt"
            Else
                strFilePath = Server.MapPath("../Reports/Custom/") + strFileName + ".rpt"
            End If
            gp_DeleteFile(strFilePath)
        End If

        ' Rebinding after the removal moves the selection back onto a row that still exists.
        fp_Refresh()

    End Sub

    ''' <summary>
    ''' Applies only to data rows, not the header or footer. The IsAdded checkbox in cell 6 gets an
    ''' inline onclick whose return value from the client function cfirm decides whether the click
    ''' goes through.
    ''' </summary>
    Private Sub gridReports_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridReports.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.SelectedItem Then
            CType(e.Item.Cells(6).FindControl("chkIsAdded"), CheckBox).Attributes.Add("onclick", "return cfirm(this);")

            'If physical File Deleted from the disk to make the background of the name textbox becomes red
            If e.Item.Cells(11).Text = "0" Then
                ' Cell 11 carries IsInFolder. "0" marks a database report whose .rpt file is no
                ' longer on disk, so its name box is tinted and given a tooltip.
                CType(e.Item.FindControl("txtname"), TextBox).BackColor = Color.LightPink
                CType(e.Item.FindControl("txtname"), TextBox).ToolTip = "File missing from Reports/Custom folder"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the index for fp_Refresh, then fills the editor from the selected row. A row with no
    ''' report_id in cell 0 disables and clears the editor, since only registered reports have
    ''' details to edit. Any exception, such as having no selected item, is caught and the editor is
    ''' left as it was.
    ''' </summary>
    Private Sub gridReports_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridReports.SelectedIndexChanged
        ViewState("SelectedIndex") = gridReports.SelectedIndex

        Try
            If gridReports.SelectedItem.Cells(0).Text = "" Or gridReports.SelectedItem.Cells(0).Text = "&nbsp;" Then
                pnlControls.Visible = False
                txtTitle.Enabled = False
                txtDescription.Enabled = False
                txtMainSQL.Enabled = False
                ddbase_table_name.Enabled = False
                ddCategory.Enabled = False

                txtTitle.Text = ""
                txtDescription.Text = ""
                txtMainSQL.Text = ""
                ddbase_table_name.SelectedIndex = 0
                ddCategory.SelectedIndex = 0

            Else

                pnlControls.Visible = True
                txtTitle.Enabled = True
                txtDescription.Enabled = True
                txtMainSQL.Enabled = True
                ddbase_table_name.Enabled = True
                ddCategory.Enabled = True

                ' Cells 1 to 5 supply the title, description, SQL, base table and category. A cell
                ' showing "&nbsp;" stands for an empty value.
                If gridReports.SelectedItem.Cells(1).Text = "&nbsp;" Then
                    txtTitle.Text = ""
                Else
                    txtTitle.Text = gridReports.SelectedItem.Cells(1).Text
                End If
                If gridReports.SelectedItem.Cells(2).Text = "&nbsp;" Then
                    txtDescription.Text = ""
                Else
                    txtDescription.Text = gridReports.SelectedItem.Cells(2).Text
                End If
                If gridReports.SelectedItem.Cells(3).Text = "&nbsp;" Then
                    txtMainSQL.Text = ""
                Else
                    txtMainSQL.Text = gridReports.SelectedItem.Cells(3).Text
                End If
                ' A value missing from the dropdown falls back to the first item rather than
                ' throwing on the SelectedValue assignment.
                If gridReports.SelectedItem.Cells(4).Text = "&nbsp;" OrElse ddbase_table_name.Items.FindByValue(gridReports.SelectedItem.Cells(4).Text) Is Nothing Then
                    ddbase_table_name.SelectedIndex = 0
                Else
                    ddbase_table_name.SelectedValue = gridReports.SelectedItem.Cells(4).Text
                End If
                ' The category value is upper-cased before lookup, so the dropdown values must use
                ' upper-case text to match.
                If gridReports.SelectedItem.Cells(5).Text = "&nbsp;" OrElse ddCategory.Items.FindByValue(gridReports.SelectedItem.Cells(5).Text.ToUpper) Is Nothing Then
                    ddCategory.SelectedIndex = 0
                Else
                    ddCategory.SelectedValue = gridReports.SelectedItem.Cells(5).Text.ToUpper
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles two kinds of grid rows whose hidden field reads "RowChanged". A checked,
    ''' unregistered file is inserted as a report and granted to every security group and user of
    ''' the client. An unchecked, registered report is deleted. After that, the editor's details are
    ''' saved to the selected registered report.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click

        If gridReports.Items.Count = 0 Then Exit Sub
        If gridReports.SelectedIndex = -1 Then Exit Sub

        Dim s_Sql As String
        ' get list of security group
        s_Sql = "SELECT [security_group_id] FROM [security_group] WHERE [ol_client_id] = " & CInt(Session("gs_ol_client")) & ";"

        Dim dtSecurityGroups As DataTable = gf_GetDataTable2(CType(Current.Session("cnGlobal"), SqlConnection), s_Sql)

        ' insert new security_group_report records
        Dim daSecurityGroupReports As SqlDataAdapter = Nothing
        Dim dtSecurityGroupReports As New DataTable()
        Dim cbd_SecurityGroupReports As SqlCommandBuilder = Nothing

        ' "WHERE 1=2" returns no rows but loads the table's columns. This gives the new rows the
        ' right schema and lets SqlCommandBuilder generate the INSERT command.
        daSecurityGroupReports = New SqlDataAdapter("SELECT * FROM [security_group_report] WHERE 1=2", CType(Current.Session("cnGlobal"), SqlConnection))
        daSecurityGroupReports.Fill(dtSecurityGroupReports)

        cbd_SecurityGroupReports = New SqlCommandBuilder(daSecurityGroupReports)
        daSecurityGroupReports.InsertCommand = cbd_SecurityGroupReports.GetInsertCommand()

        s_Sql = "SELECT [user_id] FROM [user_table] WHERE [ol_client_id] = " & CInt(Session("gs_ol_client")) & ";"
        Dim dtUsers As DataTable = gf_GetDataTable2(CType(Current.Session("cnGlobal"), SqlConnection), s_Sql)

        ' insert new users_report records
        Dim daUserReports As SqlDataAdapter = Nothing
        Dim dtUserReports As New DataTable()
        Dim cbd_UserReports As SqlCommandBuilder = Nothing

        daUserReports = New SqlDataAdapter("SELECT * FROM [user_security_report] WHERE 1=2", CType(Current.Session("cnGlobal"), SqlConnection))
        daUserReports.Fill(dtUserReports)

        cbd_UserReports = New SqlCommandBuilder(daUserReports)
        daUserReports.InsertCommand = cbd_UserReports.GetInsertCommand()


        ' save everything that is visible in the gridReports control
        Dim i As Integer
        For i = 0 To gridReports.Items.Count - 1

            If CType(gridReports.Items(i).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then

                ' The flag is cleared on the control before the row is processed.
                CType(gridReports.Items(i).FindControl("hdnRowChanged"), HiddenField).Value = ""

                If CType(gridReports.Items(i).FindControl("chkIsAdded"), CheckBox).Checked AndAlso (gridReports.Items(i).Cells(0).Text = "" Or gridReports.Items(i).Cells(0).Text = "&nbsp;") Then

                    ' The new report takes its title from the file name. Its base table and
                    ' category come from the editor dropdowns, which show the selected row's
                    ' values, for every file added in this pass.
                    Dim clsReporttoAdd As New report
                    clsReporttoAdd.report_id = Guid.NewGuid 'report ID
                    clsReporttoAdd.name = CType(gridReports.Items(i).FindControl("txtname"), TextBox).Text
                    clsReporttoAdd.title = CType(gridReports.Items(i).FindControl("txtname"), TextBox).Text ' Not kept in sync to Archi client versions of the same databse
                    clsReporttoAdd.sort_order = 0 ' Not kept in sync to Archi client versions of the same databse
                    clsReporttoAdd.ol_client_id = Session("gs_ol_client")
                    clsReporttoAdd.flag_system = 0
                    clsReporttoAdd.IsCustom = 1
                    clsReporttoAdd.base_table_name = ddbase_table_name.SelectedItem.Value
                    ' Guid.Parse requires the category dropdown value to be GUID text. This call
                    ' sits outside the Try block further down.
                    clsReporttoAdd.parent_id = Guid.Parse(ddCategory.SelectedItem.Value)
                    clsReporttoAdd.Insert_report() 'save new Report row for custom file

                    Dim drSecGroup As DataRow
                    ' One allowed row is queued per security group and per user. For example, 3
                    ' groups and 10 users queue 3 + 10 permission rows for this report, written
                    ' after the loop.
                    For Each drSecGroup In dtSecurityGroups.Rows
                        Dim newRow As DataRow = dtSecurityGroupReports.NewRow
                        newRow.Item("security_group_report_id") = Guid.NewGuid.ToString 'report ID
                        newRow.Item("report_id") = clsReporttoAdd.report_id
                        newRow.Item("security_group_id") = drSecGroup.Item("security_group_id")
                        newRow.Item("is_allowed") = 1 ' Not kept in sync to Archi client versions of the same databse
                        newRow.Item("ol_client_id") = Session("gs_ol_client")
                        dtSecurityGroupReports.Rows.Add(newRow)
                    Next

                    Dim drUser As DataRow
                    For Each drUser In dtUsers.Rows
                        Dim newRow As DataRow = dtUserReports.NewRow
                        newRow.Item("users_security_report_id") = Guid.NewGuid.ToString 'report ID
                        newRow.Item("report_id") = clsReporttoAdd.report_id
                        newRow.Item("user_id") = drUser.Item("user_id")
                        newRow.Item("is_allowed") = 1 ' Not kept in sync to Archi client versions of the same databse
                        newRow.Item("ol_client_id") = Session("gs_ol_client")
                        dtUserReports.Rows.Add(newRow)
                    Next

                    'update memory table
                    Dim drFound As DataRow()
                    ' The memory row is found by name and given the new id, so the grid shows the
                    ' file as registered without reloading from the database.
                    drFound = Session("dtCustomReports").Select("name = '" + clsReporttoAdd.name.Replace("'", "''") + "'")

                    If Not drFound Is Nothing AndAlso drFound.Length > 0 Then
                        drFound(0).Item("title") = clsReporttoAdd.title
                        drFound(0).Item("report_id") = clsReporttoAdd.report_id
                        drFound(0).Item("IsAdded") = 1
                        drFound(0).Item("base_table_name") = clsReporttoAdd.base_table_name
                        drFound(0).Item("parent_id") = clsReporttoAdd.parent_id.ToString
                    End If
                    Session("dtCustomReports").AcceptChanges()

                ElseIf Not CType(gridReports.Items(i).FindControl("chkIsAdded"), CheckBox).Checked AndAlso (Not gridReports.Items(i).Cells(0).Text = "" And Not gridReports.Items(i).Cells(0).Text = "&nbsp;") Then
                    'If Reports already added and names removed from the Archi Online server
                    'npw remove report row, secuirty row, usersecurity row for the name removed

                    fp_DeleteReport(gridReports.Items(i).Cells(0).Text)

                    'update memory table
                    Dim drFound As DataRow()
                    ' The memory row is found by report_id text and reset to unregistered. When
                    ' cell 11 shows the file is also missing from disk, nothing is left to show,
                    ' so the row is dropped.
                    drFound = Session("dtCustomReports").Select("report_id = '" + gridReports.Items(i).Cells(0).Text + "'")
                    If Not drFound Is Nothing AndAlso drFound.Length > 0 Then
                        drFound(0).Item("IsAdded") = 0
                        drFound(0).Item("report_id") = DBNull.Value
                        'If file deleted from the belongto folder also remove the row in the gridview
                        If gridReports.Items(i).Cells(11).Text = "0" Then
                            drFound(0).Delete()
                        End If
                    End If
                    Session("dtCustomReports").AcceptChanges()
                End If

            End If
        Next

        ' Each adapter sends all queued Added rows in one Update, after every report row has
        ' already been inserted one at a time inside the loop.
        daSecurityGroupReports.Update(dtSecurityGroupReports)
        daUserReports.Update(dtUserReports)

        Try
            ' Details are saved only for a registered selected row. The report is identified by
            ' the GUID text in cell 0.
            If Not gridReports.SelectedItem.Cells(0).Text = "" And Not gridReports.SelectedItem.Cells(0).Text = "&nbsp;" Then
                Dim clsReporttoUpdate As New report
                clsReporttoUpdate.title = txtTitle.Text
                clsReporttoUpdate.description = txtDescription.Text
                clsReporttoUpdate.sql_query = txtMainSQL.Text
                clsReporttoUpdate.base_table_name = ddbase_table_name.SelectedItem.Value
                clsReporttoUpdate.parent_id = Guid.Parse(ddCategory.SelectedItem.Value)
                clsReporttoUpdate.Update_report(Guid.Parse(gridReports.SelectedItem.Cells(0).Text))

                'update memory table
                Dim drFound As DataRow()
                ' The memory row is updated to match, so the following fp_Refresh reloads the
                ' editor with the saved values.
                drFound = Session("dtCustomReports").Select("report_id = '" + gridReports.SelectedItem.Cells(0).Text + "'")
                If Not drFound Is Nothing AndAlso drFound.Length > 0 Then
                    drFound(0).Item("title") = txtTitle.Text
                    drFound(0).Item("description") = txtDescription.Text
                    drFound(0).Item("sql_query") = txtMainSQL.Text
                    drFound(0).Item("base_table_name") = ddbase_table_name.SelectedItem.Value
                    drFound(0).Item("parent_id") = ddCategory.SelectedItem.Value
                End If
                Session("dtCustomReports").AcceptChanges()
            End If
            fp_Refresh()

        Catch ex As Exception
            ' On any failure the grid is still rebound before the message appears, so it shows
            ' whatever the memory table now holds.
            fp_Refresh()
            Alert.Show("Report details could not be saved.")
        End Try

    End Sub

    ''' <summary>
    ''' pID must be GUID text, because Guid.Parse throws before any delete runs. The report's
    ''' permission rows for groups and users are removed. Then every report row whose id or
    ''' parent_id equals pID is removed, which takes child reports along with it.
    ''' </summary>
    Sub fp_DeleteReport(ByVal pID As String)
        Dim clsReporttoDel As New report
        clsReporttoDel.Delete_report(Guid.Parse(pID))
        gf_ExecuteQuery(Current.Session("cnGlobal"), "DELETE FROM security_group_report WHERE report_id = '" + pID + "';")
        gf_ExecuteQuery(Current.Session("cnGlobal"), "DELETE FROM user_security_report WHERE report_id = '" + pID + "';")
        gf_ExecuteQuery(Current.Session("cnGlobal"), "DELETE FROM report WHERE [report_id] = '" + pID + "' OR [parent_id] = '" + pID + "';")
    End Sub

    ''' <summary>
    ''' The target folder matches the one fp_FillDataset scans for the current mode. When gp_AddFile
    ''' returns True, the table is rebuilt from the database and the folder, so an uploaded file
    ''' with no matching report appears as an unregistered row.
    ''' </summary>
    Private Sub cmdAddFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddFile.Click
        Dim strAlert As String
        Dim strFilePath As String = ""
        If Session("Mode") = "HOST" Then
            strFilePath = Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports"
            If gp_AddFile(fuFile, ".rpt", strFilePath, strAlert) Then
                fp_FillDataset()
                fp_Refresh()
            End If
        Else
            If gp_AddFile(fuFile, ".rpt", "~\Reports\Custom", strAlert) Then
                fp_FillDataset()
                fp_Refresh()
            End If
        End If
        ' If strAlert is still Nothing, VB string comparison treats it as empty, so no alert is
        ' shown.
        If strAlert <> "" Then
            Alert.Show(strAlert)
        End If
    End Sub

End Class
