' Lists the custom invoice report templates by merging two sources: the client's template records
' with is_invoice 2 in pref_document_template, and the .rpc files found on disk. Files live in a
' per-database upload folder in HOST mode, otherwise in the application's Reports/Custom folder.
' fp_FillDataset builds the merged table and caches it in Session("dtCustomInvoices"). fp_Refresh
' binds the grid from that cache and restores the row index kept in view state, which drives the
' title and description editor through the selection handler. The save, delete and upload handlers
' change records or files, patch or rebuild the cached table, and then call fp_Refresh, so the
' table must be filled before any of them run.
Imports System.Data.SqlClient
Imports System.IO
Imports htContext = System.Web.HttpContext

Partial Class ReportsCustomInvoices
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the session does not hold the ID recorded for it, the timeout message is written
        ' and Response.End stops the request, so nothing below and no event handler runs.
        If Session("ID") <> Session.SessionID Then   'If page is Postback then Page must still be valid
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If


        ' Exposes the product name and mode to client script as hidden form fields on every
        ' request, postbacks included.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' The merged table is built only on the first request; postbacks reuse the session copy,
        ' which each handler patches or rebuilds before it rebinds.
        If Not IsPostBack Then
            lblCustomReports2.Text = lblCustomReports2.Text.Replace("AO servers", gs_ProductMode & " servers")
            fp_FillDataset()

            fp_Refresh()
        End If
        If Not IsPostBack Then
            'Record View in SYSTEM_LOG
            gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Invoices:ReportsCustomInvoices", "")
        End If
    End Sub

    ''' <summary>
    ''' When the stored index is past the end of the rebound rows, for example after a delete
    ''' removed the last row while it was selected, the first row is selected instead. With no rows
    ''' at all, the editor is hidden and cleared.
    ''' </summary>
    Public Sub fp_Refresh()
        gridInvoices.DataSource = Session("dtCustomInvoices")
        gridInvoices.DataBind()

        If gridInvoices.Items.Count > 0 Then
            If gridInvoices.Items.Count > Me.ViewState("SelectedIndex") Then
                gridInvoices.SelectedIndex = ViewState("SelectedIndex")
            Else
                gridInvoices.SelectedIndex = 0
            End If

            ' The handler reads neither argument, so passing Nothing only makes the editor match
            ' the restored selection.
            gridInvoices_SelectedIndexChanged(Nothing, Nothing)
        Else
            pnlControls.Visible = False
            txtTitle.Enabled = False
            txtDescription.Enabled = False
            txtTitle.Text = ""
            txtDescription.Text = ""

        End If
    End Sub
    ''' <summary>
    ''' Each row ends up in one of three states: database-only (IsAdded 1, IsInFolder 0), present in
    ''' both places (1, 1), or folder-only (IsAdded 0 and no template id).
    ''' </summary>
    Public Sub fp_FillDataset()
        Dim sSQL As String
        Dim dt As DataTable
        Dim sReportsFilesList() As String
        Dim i As Integer
        Dim drs() As DataRow
        Dim dr As DataRow

        ' is_invoice 2 is the value lnkSave_Click writes when it inserts a template, so inserted
        ' records come back in this query.
        sSQL = "SELECT [pref_document_template_id],[is_invoice],[file_description],[file_name],[file_title],[ol_client_id],[created_by_id],[modified_by_id], 1 AS IsAdded, 0 AS IsInFolder" _
                        & " FROM [pref_document_template]" _
                        & " WHERE ([is_invoice] = " & 2 & ")" _
                            & " AND ISNULL([is_system_folder],0) <> 1" _
                            & " AND [ol_client_id] = " & CInt(Session("gs_ol_client")) _
                        & " ORDER BY file_name; "

        dt = gf_GetDataTable2(CType(htContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        ' The folder is created when it is missing, so GetFiles always has a folder to read.
        ' cmdAddFile_Click and the delete handler use these same two locations.
        If htContext.Current.Session("Mode") = "HOST" Then
            If Directory.Exists(htContext.Current.Session("UPLOADPATH") + (Session("DBID")) + "\" + "Custom Reports") = False Then
                Directory.CreateDirectory(htContext.Current.Session("UPLOADPATH") + (Session("DBID")) + "\" + "Custom Reports")
            End If
            sReportsFilesList = Directory.GetFiles(htContext.Current.Session("UPLOADPATH") + (Session("DBID")) + "\" + "Custom Reports", "*.rpc")
        Else
            If Directory.Exists(htContext.Current.Server.MapPath("../Reports/Custom")) = False Then
                Directory.CreateDirectory(htContext.Current.Server.MapPath("../Reports/Custom"))
            End If
            sReportsFilesList = Directory.GetFiles(Server.MapPath("../Reports/Custom"), "*.rpc")
        End If

        If sReportsFilesList.Length > 0 Then
            For i = 0 To sReportsFilesList.Length - 1
                ' Keeps the name without its directory and without the last four characters. For
                ' C:\R\Inv.rpc, the length is 12 and the last separator is at index 4, so the
                ' substring starts at 5 and takes 12 - 4 - 5 = 3 characters, giving Inv.
                sReportsFilesList(i) = sReportsFilesList(i).Substring(sReportsFilesList(i).LastIndexOf(Path.DirectorySeparatorChar) + 1, sReportsFilesList(i).Length - sReportsFilesList(i).LastIndexOf(Path.DirectorySeparatorChar) - 5)
                ' Single quotes are doubled so the name still forms a valid DataTable filter. A
                ' file that matches no record becomes a new folder-only row.
                drs = dt.Select("file_name = '" & sReportsFilesList(i).Replace("'", "''") & "'")
                If Not (drs Is Nothing OrElse drs.Length = 0) Then
                    drs(0)("IsAdded") = 1
                    drs(0)("IsInFolder") = 1
                Else
                    dr = dt.NewRow()
                    dr("file_name") = sReportsFilesList(i)
                    dr("file_title") = sReportsFilesList(i)
                    dr("IsAdded") = 0
                    dr("IsInFolder") = 1
                    dt.Rows.Add(dr)
                End If
            Next
            ' Committing the merge leaves every row Unchanged; the handlers then pair each row
            ' edit or Delete with AcceptChanges on the cached table.
            dt.AcceptChanges()
        End If

        Session("dtCustomInvoices") = dt

    End Sub

    ''' <summary>
    ''' Returns the argument converted to Boolean. DBNull gives False, and so does any value the
    ''' conversion rejects, such as a non-numeric string. It does not report whether the value is
    ''' null.
    ''' </summary>
    Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                Return False
            Else
                Return objParam
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the template's record when it has one, then its row in the cached table and its .rpc
    ''' file, and rebinds.
    ''' </summary>
    Private Sub gridInvoices_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridInvoices.DeleteCommand
        If Not (e.Item.Cells(0).Text = "") And Not (e.Item.Cells(0).Text = "&nbsp;") Then 'a row that was never added to the DB has no pref_document_template_id, so there is nothing to delete there
            Dim pTmp As New pref_document_template
            pTmp.Delete_pref_document_template(Guid.Parse(e.Item.Cells(0).Text))
        End If

        ' Only the first row whose file name equals the row's name text is removed from the cached
        ' table.
        Dim ds() As DataRow = CType(Session("dtCustomInvoices"), DataTable).Select("file_name = '" & CType(e.Item.FindControl("txtname"), TextBox).Text.Replace("'", "''") & "'")
        If Not (ds Is Nothing OrElse ds.Length = 0) Then
            ds(0).Delete()
        End If

        Session("dtCustomInvoices").AcceptChanges()

        ' The path is the row's name text with .rpc appended, in the same folder fp_FillDataset
        ' reads, so a folder row maps back to its file.
        Dim strFP As String = ""
        Dim strFolder As String = ""
        If Session("Mode") = "HOST" Then
            strFolder = htContext.Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports\"
            strFP = strFolder & CType(e.Item.FindControl("txtname"), TextBox).Text & ".rpc"
        Else
            strFolder = Server.MapPath("../Reports/Custom/")
            strFP = strFolder + CType(e.Item.FindControl("txtname"), TextBox).Text + ".rpc"
        End If
        ' The file is deleted only when its resolved path lies inside the folder, so a name
        ' containing relative segments such as .. cannot reach a file elsewhere.
        If ff_IsInFolder(strFP, strFolder) Then
            gp_DeleteFile(strFP)
        End If

        fp_Refresh()
    End Sub

    ''' <summary>
    ''' Both paths are normalized and compared case-insensitively. The added trailing separator
    ''' stops a sibling folder with the same prefix from matching: C:\R\Custom becomes C:\R\Custom\,
    ''' so C:\R\CustomOld\a.rpc is rejected. A path that GetFullPath cannot resolve gives False.
    ''' </summary>
    Private Function ff_IsInFolder(ByVal sPath As String, ByVal sFolder As String) As Boolean
        Try
            Dim sFullFolder As String = Path.GetFullPath(sFolder)
            If Not sFullFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                sFullFolder &= Path.DirectorySeparatorChar
            End If
            Return Path.GetFullPath(sPath).StartsWith(sFullFolder, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub gridInvoices_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridInvoices.ItemDataBound
        ' Header, footer and other non-data rows are skipped.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            Dim _chkAdded As CheckBox = CType(e.Item.Cells(6).FindControl("chkIsAdded"), CheckBox)
            ' Ticking the checkbox calls a client function with it; lnkSave_Click later acts only
            ' on rows whose hdnRowChanged field holds RowChanged.
            _chkAdded.Attributes.Add("onclick", "fpSetRowChangedState(this)")

            'IsInFolder
            If e.Item.Cells(9).Text = "0" Then
                ' Cell 9 carries IsInFolder, so a 0 marks a template record whose .rpc file was
                ' not found on disk.
                CType(e.Item.FindControl("txtname"), TextBox).BackColor = Drawing.Color.LightPink
                CType(e.Item.FindControl("txtname"), TextBox).ToolTip = "File missing from Reports/Custom folder"
            End If


        End If

    End Sub


    Private Sub gridInvoices_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridInvoices.SelectedIndexChanged

        ' Kept in view state so fp_Refresh can reselect this row after each rebind.
        Me.ViewState("SelectedIndex") = gridInvoices.SelectedIndex

        'set up a try catch to display error when trying to invoke the selected index when you are doing a delete

        Try

            ' A row with no template id is a folder-only file with no record yet, so it has no
            ' title or description to edit.
            If gridInvoices.SelectedItem.Cells(0).Text = "" Or gridInvoices.SelectedItem.Cells(0).Text = "&nbsp;" Then
                pnlControls.Visible = False
                txtTitle.Enabled = False
                txtDescription.Enabled = False
                txtTitle.Text = ""
                txtDescription.Text = ""
            Else
                pnlControls.Visible = True
                txtTitle.Enabled = True
                txtDescription.Enabled = True
                ' Empty bound cells render as "&nbsp;", which must not be copied into the
                ' textboxes.
                If gridInvoices.SelectedItem.Cells(1).Text = "&nbsp;" Then
                    txtTitle.Text = ""
                Else
                    txtTitle.Text = gridInvoices.SelectedItem.Cells(1).Text
                End If
                If gridInvoices.SelectedItem.Cells(2).Text = "&nbsp;" Then
                    txtDescription.Text = ""
                Else
                    txtDescription.Text = gridInvoices.SelectedItem.Cells(2).Text
                End If
            End If

        Catch ex As Exception
            'error trying to invoke the selected index when the selected index changed because you have just deleted the selected item
            'so do nothing
        End Try

    End Sub
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' Nothing is saved when the grid is empty or no row is selected, even if checkboxes were
        ' changed.
        If gridInvoices.Items.Count = 0 Then Exit Sub
        If gridInvoices.SelectedIndex = -1 Then Exit Sub

        For i As Integer = 0 To gridInvoices.Items.Count - 1

            ' Appending an empty string turns a missing value into an empty string before the
            ' comparison. Clearing the flag keeps the row from being handled again.
            If CType(gridInvoices.Items(i).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then

                CType(gridInvoices.Items(i).FindControl("hdnRowChanged"), HiddenField).Value = ""

                If CType(gridInvoices.Items(i).FindControl("chkIsAdded"), CheckBox).Checked Then
                    ' A ticked row with no template id is a folder-only file. It gets a new record
                    ' named after the file, carrying is_invoice 2 and the current client, so
                    ' fp_FillDataset's query will return it.
                    If gridInvoices.Items(i).Cells(0).Text = "" Or gridInvoices.Items(i).Cells(0).Text = "&nbsp;" Then
                        Dim pTmp As New pref_document_template
                        pTmp.pref_document_template_id = Guid.NewGuid
                        pTmp.file_name = CType(gridInvoices.Items(i).FindControl("txtname"), TextBox).Text
                        pTmp.file_title = CType(gridInvoices.Items(i).FindControl("txtname"), TextBox).Text
                        pTmp.is_invoice = 2
                        pTmp.sort_order = 0
                        pTmp.ol_client_id = Session("gs_ol_client")
                        pTmp.created_by_id = Guid.Parse(Session("gs_user_id").ToString)
                        pTmp.Insert_pref_document_template()
                        ' The cached row is patched with the new id, so the rebound grid shows the
                        ' record without rereading the database.
                        Dim ds() As DataRow = CType(Session("dtCustomInvoices"), DataTable).Select("file_name = '" & pTmp.file_name.Replace("'", "''") & "'")
                        If Not (ds Is Nothing OrElse ds.Length = 0) Then
                            ds(0)("file_title") = pTmp.file_title
                            ds(0)("pref_document_template_id") = pTmp.pref_document_template_id
                            ds(0)("IsAdded") = 1
                        End If
                        Session("dtCustomInvoices").AcceptChanges()
                    End If

                ElseIf Not CType(gridInvoices.Items(i).FindControl("chkIsAdded"), CheckBox).Checked Then
                    ' An unticked row that has a record loses it. The cached row stays as a
                    ' folder-only row, or is dropped when cell 9 shows its file is missing too,
                    ' since it would then stand for nothing.
                    If Not (gridInvoices.Items(i).Cells(0).Text = "") And Not (gridInvoices.Items(i).Cells(0).Text = "&nbsp;") Then
                        Dim pTmp As New pref_document_template
                        pTmp.Delete_pref_document_template(Guid.Parse(gridInvoices.Items(i).Cells(0).Text))

                        Dim ds() As DataRow = CType(Session("dtCustomInvoices"), DataTable).Select("pref_document_template_id = '" & gridInvoices.Items(i).Cells(0).Text & "'")
                        If Not (ds Is Nothing OrElse ds.Length = 0) Then
                            ds(0)("IsAdded") = 0
                            ds(0)("pref_document_template_id") = DBNull.Value
                            If gridInvoices.Items(i).Cells(9).Text = "0" Then
                                ds(0).Delete()
                            End If
                        End If
                        Session("dtCustomInvoices").AcceptChanges()
                    End If

                End If
            End If
        Next


        ' Errors here are reported to the user, and the grid is still rebound.
        Try
            ' Title and description are written only for the selected row, and only when its
            ' posted id cell is filled. A row inserted earlier in this click still shows an empty
            ' id cell here, so its text is not saved by this click.
            If Not (gridInvoices.SelectedItem.Cells(0).Text = "") And Not (gridInvoices.SelectedItem.Cells(0).Text = "&nbsp;") Then

                Dim pTmp As New pref_document_template
                pTmp.file_title = txtTitle.Text
                pTmp.file_description = txtDescription.Text
                pTmp.Update_pref_document_template(Guid.Parse(gridInvoices.SelectedItem.Cells(0).Text))

                Dim dr() As DataRow = CType(Session("dtCustomInvoices"), DataTable).Select("pref_document_template_id = '" & gridInvoices.SelectedItem.Cells(0).Text & "'")
                If Not (dr Is Nothing OrElse dr.Length = 0) Then
                    dr(0)("file_title") = txtTitle.Text
                    dr(0)("file_description") = txtDescription.Text
                End If

                Session("dtCustomInvoices").AcceptChanges()

            End If


            'refresh the data grid
            fp_Refresh()

        Catch ex As Exception
            Alert.Show("The template title or description could not be saved.")
            fp_Refresh()
        End Try



    End Sub

    ''' <summary>
    ''' Uploads an .rpc file into the folder fp_FillDataset reads. On success it rebuilds the cached
    ''' table from the database and the folder, so the new file appears as a folder-only row. Any
    ''' message left in sResult is shown whether or not the upload succeeded.
    ''' </summary>
    Private Sub cmdAddFile_Click(sender As Object, e As EventArgs) Handles cmdAddFile.Click
        Dim sUploadFilesPath As String = ""
        Dim sResult As String
        If Session("Mode") = "HOST" Then
            sUploadFilesPath = htContext.Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports"
            If gp_AddFile(fuFile, ".rpc", sUploadFilesPath, sResult) Then
                fp_FillDataset()
                fp_Refresh()
            End If
        Else
            If gp_AddFile(fuFile, ".rpc", "~\Reports\Custom", sResult) Then
                fp_FillDataset()
                fp_Refresh()
            End If
        End If

        If sResult <> "" Then
            Alert.Show(sResult)
        End If
    End Sub
End Class
