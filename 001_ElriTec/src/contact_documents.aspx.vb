Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports System.IO
Partial Public Class contact_documents
    Inherits System.Web.UI.Page
    Dim dt As DataTable = Nothing
    Dim dr As DataRow = Nothing
    ''' <summary>
    ''' Holds the SQL text for the grid and filter queries. fp_GetContactDocuments and
    ''' fp_populatefilterdropdowns each build it again from its first clause before running it, so
    ''' no text carries over from an earlier query.
    ''' </summary>
    Dim ls_SQL As String = ""
    Dim data_set As New DataSet
    ''' <summary>
    ''' Each query method creates a new SQLNative here just before it runs its SQL.
    ''' </summary>
    Dim sqlnative As SQLNative
    Dim l_dtrow As DataRow
    Dim sql_data As String = String.Empty
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The page runs only when the ID saved in session matches the current session ID.
        ' Otherwise it writes the timeout message, and Response.End stops all further processing
        ' of the request, including the binding below.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'Masterpage.js is using few hidden fields and those are configured in Masterpage.aspx
        'Hidden fields are created for thoese two files because Aspx files are not passing Server side tags 
        'So Created hiddenfields and filling value from Aspx.vb page level.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        ' These hidden fields are registered again on every request, postbacks included, so the
        ' master page script always finds them.
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        'Set default sort field and order
        If Not Page.IsPostBack Then ViewState("orderby") = "description ASC"

        ' Order matters on first load. fp_getGridSortOrder may replace the default
        ' ViewState("orderby") set just above, and it must run before fp_GetContactDocuments,
        ' whose ORDER BY reads that value. The filter dropdowns are filled only after the first
        ' bind, so their SelectedIndex is still -1 then and no filter is applied.
        If Not Page.IsPostBack Then
            ' Stored in ViewState so gridDocument_ItemDataBound can read it for each row on later
            ' postbacks without another lookup.
            ViewState("ShowDocColorScheme") = Document.Show_document_colorScheme(Session("gs_user_id").ToString())
            'Check the previous grid sort order
            fp_getGridSortOrder()

            getAssignedProject()

            'Start - used to bind Document Grid
            fp_GetContactDocuments()
            fp_populatefilterdropdowns()

            ' Records that the user viewed this contact's document page, keyed by the contact in
            ' session.
            gf_SaveUserPageView(Me, SecModules.Contacts, "Contact_Documents", Session("Contactid"))

        End If
        ' Runs on every request. The Title attributes on project options are added again each
        ' time, so each option's full text shows as a tooltip even when the list is restored from
        ' view state.
        Dim li As ListItem
        If IsNothing(DDproj) = False Then
            For Each li In DDproj.Items
                li.Attributes.Add("Title", li.Text)
            Next
        End If

        If Page.IsPostBack Then
            ' Client script posts back with the event target set to a keyword instead of a control
            ' ID. "Link" and "Both" start a delete, "ReBindGrid" reloads the grid, and any other
            ' target is left to the normal control event handlers.
            If Not IsNothing(Request.Form.Item(postEventSourceID)) Then
                If Request.Form(postEventSourceID).Trim() = "Link" Or Request.Form(postEventSourceID).Trim() = "Both" Then
                    'Called from DeleteDocument.aspx when delete type is Link or Both and Cancel is not pressed
                    fp_DeleteDocumentFromGrid(Request.Form(postEventSourceID).Trim())
                End If
                If Request.Form(postEventSourceID).Trim() = "ReBindGrid" Then
                    fp_GetContactDocuments()
                End If
            End If
        End If
    End Sub

    '' Procedure used to download a document. The procedure accepts no input parameters.

    Private Sub downLoadFile()
        Try
            ' The path comes from a hidden field that client script fills in. Any exception from
            ' the download is caught and dropped, so a failure shows nothing on the page.
            Dim lsFilePath As String = hdnStoreDocPath.Value
            Document.gf_DownloadFile(Me, lsFilePath, "")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' deletes document in case of Delete Both or an Updated Image for deleting SQL Link 
    ''' </summary>
    ''' <param name="DocType">For delete both it will be BOTH for updated image link it will be LINK</param>
    ''' <remarks></remarks>
    Private Sub fp_DeleteDocumentFromGrid(ByVal DocType As String)
        ' When the delete permission check fails, Exit Sub still runs the Finally block, so the
        ' grid is rebound in every case: success, refusal or error.
        Try
            Dim Doc As Document
            Dim docProj As document_project
            Dim DocContact As document_contact
            Dim lsDocId As String
            Dim DocPath As String
            Dim MainDocPath As String
            Doc = New Document
            docProj = New document_project
            DocContact = New document_contact
            ' ReadOnly User cannot delete documents, as the Delete icon tells them
            If Session("SecContact")(5).ToString <> "1" Then
                ClientScript.RegisterStartupScript(Me.GetType(), "Security", "ShowSecurityMessage('Delete','Documents');", True)
                Exit Sub
            End If
            ' hdnDocumentId has the form "id^path", set in gridDocument_ItemDataBound. For
            ' example, "3f2a...^C%3a%5cdocs%5ca.pdf" gives the ID "3f2a...". Guid.Parse throws if
            ' the part is not a GUID, and that exception is swallowed below.
            lsDocId = hdnDocumentId.Value.Split("^")(0)
            ' The file path is looked up before any rows are deleted, while the document record
            ' still exists.
            MainDocPath = Document.getdocFileUNCPath(lsDocId, False, "")
            ' The comparison upper-cases DocType, so "Link" from Page_Load matches. Every other
            ' value falls through to the full delete branch.
            If DocType.ToUpper = "LINK" Then 'Updated Image
                Document.Delete_document_Link(Guid.Parse(lsDocId), Guid.Parse(Session("ContactId").ToString), "CONTACT")
            Else
                'it will reach this code incase of LINK Both
                'Delete Both
                Doc.Delete_document(Guid.Parse(lsDocId))
                ' The document ID is passed both as a Guid and as a string. The project links and
                ' the contact links are removed after the document row itself.
                docProj.Delete_document_project(Guid.Parse(lsDocId), lsDocId)
                DocContact.Delete_document_contact(Guid.Parse(lsDocId), lsDocId)
                ' This check is case-sensitive. Only the exact "Both" sent from Page_Load also
                ' removes the file from disk, and only when the file is found at the path that
                ' TimeLockRegLic.ff_LocalPath returns.
                If DocType = "Both" Then
                    'delete Document from user disk also
                    If File.Exists(TimeLockRegLic.ff_LocalPath(MainDocPath)) Then
                        File.Delete(TimeLockRegLic.ff_LocalPath(MainDocPath))
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            fp_GetContactDocuments()
        End Try
    End Sub
    ''' <summary>
    ''' Fills hdnProjectId only when the contact is linked to exactly one active project, as
    ''' "id^number^name", for example "7c1e...^P-100^Tower". With zero or several projects the field
    ''' keeps whatever value it already had.
    ''' </summary>
    Private Sub getAssignedProject()
        Dim SQL As String
        Dim dt As DataTable

        SQL = "SELECT p.project_name,p.project_id,p.project_number FROM project p INNER JOIN Project_contact pc on p.project_id=pc.project_id where p.status='Active' AND pc.contact_id='" & Session("ContactId") & "'"
        dt = New DataTable
        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), SQL)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            If dt.Rows.Count = 1 Then
                'variable for doc type folder and doc Project Id

                hdnProjectId.Value = dt.Rows(0)("project_id").ToString & "^" & dt.Rows(0)("project_number") & "^" & dt.Rows(0)("project_name")
            End If

        End If


    End Sub
    ''' <summary>
    ''' Builds and binds the contact's document list. It does nothing when no ContactId is in
    ''' session. The dropdown filters, the read-only restriction and the current sort order are all
    ''' applied to one SQL string.
    ''' </summary>
    Private Sub fp_GetContactDocuments()

        sqlnative = New SQLNative
        If Not Session("ContactId") Is Nothing AndAlso Session("ContactId") & "" <> "" Then
            ' A document with no matching type row gets the Close.gif icon. Style 101 formats the
            ' document date as mm/dd/yyyy.
            ls_SQL = "SELECT d.document_id, isNull(pdt.clc_image_scaled,'../AO_Images/Close.gif')as clc_file_type_icon,c.clc_user_name, DC.document_contact_id, d.title,isnull(d.description,'')as description,d.clc_file_type,d.clc_file_type_id,d.clc_project_id,d.file_unc_path, CONVERT(VARCHAR(10), d.document_date,101)  as c_date,d.clc_project_number,d.clc_project_name,c.created_by_id "
            ls_SQL += "from document d inner join document_contact DC on d.document_id=DC.document_id left join [user_table] c   on d.created_by_id = c.user_id  "
            ls_SQL += " and dc.ol_client_id = 1 "
            ls_SQL += "Left join pref_document_type pdt on d.clc_file_type_id =pdt.pref_document_type_id "
            ' Folders and attachments are excluded. A NULL flag counts the same as 0.
            ls_SQL += "where (d.is_folder IS NULL or d.is_folder = 0) and (d.is_attachment IS NULL or d.is_attachment = 0) AND DC.contact_id='" & Session("ContactId").ToString & "' and d.ol_client_id = " & Session("gs_ol_client").ToString & ""

            ' Index 0 is the blank item that fp_populatefilterdropdowns inserts, so an index above
            ' 0 means the user chose a value. Type and creator filter on the item text, and
            ' project filters on the item value (the project ID). Single quotes are doubled to
            ' keep the literal intact.
            If DDType.SelectedIndex > 0 Then
                ls_SQL = ls_SQL & " AND clc_file_type='" & DDType.SelectedItem.Text.Replace("'", "''") & "'"
            End If
            If DDproj.SelectedIndex > 0 Then
                ls_SQL = ls_SQL & " AND clc_project_id='" & DDproj.SelectedItem.Value.ToString.Replace("'", "''") & "'"
            End If
            If ddcreatedby.SelectedIndex > 0 Then
                ls_SQL = ls_SQL & " AND c.clc_user_name='" & ddcreatedby.SelectedItem.Text.Replace("'", "''") & "'"
            End If

            'ReadOnly user, The respective logged in user cannot see other user's document
            If Session("SecContact")(6).ToString <> "1" Then
                ls_SQL = ls_SQL & " AND d.created_by_id ='" & Session("gs_user_id").ToString & "'"
            End If

            ' The value comes from the Page_Load default, from fp_getGridSortOrder or from
            ' fp_Sort, for example "title DESC".
            ls_SQL += " ORDER BY " & ViewState("orderby") & ""

            Dim dtDocFiles As DataTable = sqlnative.ExecuteSqlDatatable(ls_SQL)

            If dtDocFiles IsNot Nothing AndAlso dtDocFiles.Rows.Count > 0 Then

                gridDocument.DataSource = dtDocFiles

                ' After a filter shrinks the result, the current page index can point past the
                ' last page, and DataBind then throws. For example, if the user is on page 3 and
                ' only 5 rows remain, the bind is retried at page 0.
                Try
                    gridDocument.DataBind()
                Catch excErr As Exception   'if binding fails on the current page then go back to the first page
                    gridDocument.CurrentPageIndex = 0
                    gridDocument.DataBind()
                End Try
                ' If the bound grid ends up with no items, Contact.ShowNoResultFoundDatagrid
                ' replaces it with the "No documents for this contact!" message.
                If Not Session("ContactId") Is Nothing OrElse Session("ContactId") & "" <> "" Then
                    If gridDocument.Items.Count <= 0 Then
                        Dim Contact As New Contact
                        Contact.ShowNoResultFoundDatagrid(gridDocument.DataSource, gridDocument, "No documents for this contact!")
                    End If
                End If



                dtDocFiles = Nothing
            Else
                ' A null or empty result is still bound, so rows from an earlier query do not stay
                ' on screen.
                gridDocument.DataSource = dtDocFiles
                gridDocument.DataBind()
            End If
        End If
    End Sub

     

    Private Sub gridDocument_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridDocument.DataBinding
        Try
            ' Before each bind, the document_id values of the data source are saved in session
            ' under "DocumentIDs", separated by commas, for use by other pages. Errors here are
            ' ignored so that they cannot stop the bind.
            gf_SetSessionListID(gridDocument.DataSource, "document_id", "DocumentIDs", ",")

        Catch exc As Exception

        End Try
    End Sub

    Private Sub gridDocument_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridDocument.ItemCommand

    End Sub
    Private Sub DDType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDType.SelectedIndexChanged

        ' Each filter change re-runs the full query with the current selections of all three
        ' dropdowns, not only the one that changed.
        fp_GetContactDocuments()

    End Sub

    Private Sub DDproj_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDproj.SelectedIndexChanged
        fp_GetContactDocuments()

    End Sub

    Private Sub ddcreatedby_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddcreatedby.SelectedIndexChanged

        fp_GetContactDocuments()

    End Sub

    ''' <summary>
    ''' Fills the type, project and creator filters. Each query unions the documents reached through
    ''' projects whose contact_id is this contact with the documents linked to the contact directly.
    ''' UNION removes duplicate rows, and folders are excluded. Called only on first load, so the
    ''' choices come from view state after that.
    ''' </summary>
    Private Sub fp_populatefilterdropdowns()
        Dim dtFlat As DataTable

        sqlnative = New SQLNative
        If Not Session("ContactId") Is Nothing AndAlso Session("ContactId") & "" <> "" Then
            ls_SQL = "  select a.clc_file_type ,a.clc_file_type_id from document a inner join document_project b on a.document_id = b.document_id "
            ls_SQL = ls_SQL & " inner join project c on b.project_id = c.project_id and c.contact_id ='" & Session("ContactId").ToString & "' "
            ls_SQL = ls_SQL & " where a.clc_file_type != 'Folder'"
            ls_SQL = ls_SQL & " AND a.ol_client_id =" & Session("gs_ol_client").ToString & " "
            ls_SQL = ls_SQL & " union "
            ls_SQL = ls_SQL & " select a.clc_file_type,a.clc_file_type_id  from document a inner join document_contact b  on a.document_id = b.document_id "
            ls_SQL = ls_SQL & " and b.contact_id ='" & Session("ContactId").ToString & "'  where a.clc_file_type != 'Folder' and a.ol_client_id =" & Session("gs_ol_client").ToString & " order by clc_file_type asc  "


            dtFlat = sqlnative.ExecuteSqlDatatable(ls_SQL)

            ' When a query returns no rows, that dropdown is left unbound and gets no blank item.
            ' Its SelectedIndex then stays at or below 0, which fp_GetContactDocuments treats as
            ' no filter.
            If dtFlat.Rows.Count > 0 Then
                DDType.DataSource = dtFlat
                DDType.DataTextField = dtFlat.Columns("clc_file_type").ToString
                DDType.DataValueField = dtFlat.Columns("clc_file_type_id").ToString
                DDType.DataBind()
                ' The string "0" is converted to index 0. The blank entry goes first and means
                ' "all".
                DDType.Items.Insert("0", "")
                ls_SQL = String.Empty
                dtFlat = Nothing
            End If
            ' The display text joins number and name, for example "P-100: Tower". The value is
            ' clc_project_id, which fp_GetContactDocuments compares against the document's
            ' clc_project_id.
            ls_SQL = "  select a.clc_project_number + ': ' + a.clc_project_name as display_column,a.clc_project_id from document a "
            ls_SQL = ls_SQL & " inner join document_project b on a.document_id = b.document_id "
            ls_SQL = ls_SQL & " inner join project c on b.project_id = c.project_id and c.contact_id ='" & Session("ContactId").ToString & "' where a.clc_file_type != 'Folder' and a.ol_client_id = " & Session("gs_ol_client").ToString & " "
            ls_SQL = ls_SQL & " union "
            ls_SQL = ls_SQL & " select  a.clc_project_number + ': ' + a.clc_project_name as display_column,a.clc_project_id from document a "
            ls_SQL = ls_SQL & " inner join document_project b on a.document_id = b.document_id "
            ls_SQL = ls_SQL & " inner join project c on b.project_id = c.project_id "
            ls_SQL = ls_SQL & " inner join document_contact d on d.document_id = a.document_id and d.contact_id ='" & Session("ContactId").ToString & "' where a.clc_file_type != 'Folder' and a.ol_client_id = " & Session("gs_ol_client").ToString & " order by display_column "

            dtFlat = sqlnative.ExecuteSqlDatatable(ls_SQL)

            If dtFlat.Rows.Count > 0 Then
                DDproj.DataSource = dtFlat
                DDproj.DataTextField = dtFlat.Columns("display_column").ToString
                DDproj.DataValueField = dtFlat.Columns("clc_project_id").ToString
                DDproj.DataBind()
                DDproj.Items.Insert("0", "")
                ls_SQL = String.Empty
                dtFlat = Nothing
            End If
            ' The creator text is the user name that fp_GetContactDocuments filters on. The value
            ' holds the creator's ID but is not used for filtering.
            ls_SQL = "  select  c.clc_user_name, a.created_by_id from document a "
            ls_SQL = ls_SQL & " inner join document_project b  on a.document_id = b.document_id "
            ls_SQL = ls_SQL & " inner join [user_table] c  on a.created_by_id = c.user_id inner join project d  on b.project_id = d.project_id and d.contact_id = '" & Session("ContactId").ToString & "' "
            ls_SQL = ls_SQL & "  where a.clc_file_type != 'Folder' and a.ol_client_id = " & Session("gs_ol_client").ToString & " "
            ls_SQL = ls_SQL & " union "
            ls_SQL = ls_SQL & " select  c.clc_user_name, a.created_by_id from document a "
            ls_SQL = ls_SQL & " inner join document_contact b on a.document_id = b.document_id  and b.contact_id = '" & Session("ContactId").ToString & "' "
            ls_SQL = ls_SQL & " inner join [user_table] c  on a.created_by_id = c.user_id  "
            ls_SQL = ls_SQL & " where a.clc_file_type != 'Folder' and a.ol_client_id = " & Session("gs_ol_client").ToString & " order by clc_user_name asc "

            dtFlat = sqlnative.ExecuteSqlDatatable(ls_SQL)

            If dtFlat.Rows.Count > 0 Then
                ddcreatedby.DataSource = dtFlat
                ddcreatedby.DataTextField = dtFlat.Columns("clc_user_name").ToString
                ddcreatedby.DataValueField = dtFlat.Columns("created_by_id").ToString
                ddcreatedby.DataBind()
                ddcreatedby.Items.Insert("0", "")
                ls_SQL = String.Empty
                dtFlat = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the document whose GUID is in ViewState("doc_id") through
    ''' Contact.DeletedocumentDetail. It then closes the alert panel, enables the action strip again
    ''' and rebinds. Guid.Parse throws if that ViewState value is missing or not a GUID.
    ''' </summary>
    Private Sub cmdDeletedocumentboth_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeletedocumentboth.Click
        Dim Contact As New Contact
        pnlactionstrip.Enabled = True
        Contact.DeletedocumentDetail(Guid.Parse(ViewState("doc_id")))
        PanelDeletedocumentAlert.Visible = False
        fp_GetContactDocuments()
    End Sub

    ''' <summary>
    ''' Closes the alert and enables the action strip again, without changing any data or rebinding.
    ''' </summary>
    Private Sub cmdPnlDeletedocumentcancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPnlDeletedocumentcancel.Click
        PanelDeletedocumentAlert.Visible = False
        pnlactionstrip.Enabled = True
    End Sub

    Private Sub cmdPnlDeletedocumentlink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPnlDeletedocumentlink.Click
        Dim Contact As New Contact
        pnlactionstrip.Enabled = True
        ' Makes the same Contact.DeletedocumentDetail call as the "both" button above.
        Contact.DeletedocumentDetail(Guid.Parse(ViewState("doc_id")))
        PanelDeletedocumentAlert.Visible = False
        fp_GetContactDocuments()
    End Sub

    Protected Sub gridDocument_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridDocument.ItemDataBound
        Dim l_date As String
        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
            Dim docId As String
            ' For data rows, cell 0 holds the document ID and cell 1 the file path. A DataGrid
            ' renders an empty cell as "&nbsp;", so that value is treated like an empty path.
            docId = e.Item.Cells(0).Text
            Dim lsDocPath As String = e.Item.Cells(1).Text
            ' When the user's color scheme flag is on, a row whose file is not found on disk is
            ' shown in red.
            If ViewState("ShowDocColorScheme") = True Then
                If Not (lsDocPath = "") And Not (lsDocPath = "&nbsp;") Then
                    If Not System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(lsDocPath)) Then
                        e.Item.Style.Add("color", "red")
                    End If
                End If
            End If



            ' The path is URL-encoded before it goes into the query strings and into
            ' hdnDocumentId.
            lsDocPath = HttpUtility.UrlEncode(lsDocPath)
            ' E-mail documents open EmailInfo.aspx, and all other documents open
            ' ProjectDocumentInfoView.aspx. The edit control is cast to ImageButton in one branch
            ' and to Image in the other, and both casts work because ImageButton derives from
            ' Image.
            If Not e.Item.FindControl("doctype") Is Nothing AndAlso CType(e.Item.FindControl("doctype"), HiddenField).Value.ToUpper = "EMAIL" Then
                CType(e.Item.FindControl("lnkEditDoc"), ImageButton).Attributes.Add("onclick", "window.open('../DocumentManagement/EmailInfo.aspx?Id=" + docId + "&Page=Contact&cancel=contact_documents.aspx&requestFrom=../Contact/ContactEdit.aspx?ContactId=" & Session("ContactId") & "','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=640,width=920,left=80,top=109.5');")
            Else

                CType(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "window.open('../Project/ProjectDocumentInfoView.aspx?docId=" + docId + "&Page=Contact&cancel=contact_documents.aspx&requestFrom=../Contact/ContactEdit.aspx?ContactId=" & Session("ContactId") & "&docPath=" + lsDocPath.Replace("\", "/") + "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50');")
            End If

            ' A row with this ID cell gets its delete button changed to a save button: Update
            ' command, disk icon, no client script.
            If e.Item.Cells(0).Text = "00000000-0000-0000-0000-000000000000" Then
                CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).CommandName = "Update"
                CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).ImageUrl = "~/imagescss/icons_Small/bullet_disk.png"
                CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).OnClientClick = ""
                CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).ToolTip = "Save this file"
            Else
                ' The hidden field is overwritten for each row, so after binding it holds the last
                ' row's value. Each row's delete click passes its own "id^path" to BtnCallType.
                hdnDocumentId.Value = docId + "^" + lsDocPath
                CType(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript:BtnCallType('" + hdnDocumentId.Value + "');return false;")
            End If
            ' This checks only the first row of the data source. When its first column is DBNull,
            ' the edit, delete and link buttons are hidden on every data row.
            If IsDBNull(CType(gridDocument.DataSource, DataTable).Rows(0).Item(0)) Then
                CType(e.Item.FindControl("lnkEditDoc"), ImageButton).Visible = False
                CType(e.Item.FindControl("cmd_deleteDoc"), Image).Visible = False
                CType(e.Item.FindControl("lnkimg"), ImageButton).Visible = False
            End If
        End If

        ' Every cell except column 3 gets a "Sort by <header>" tooltip, for example "Sort by
        ' Title". This runs for header and footer rows as well as data rows.
        Dim i As Int32 = 0
        Dim sTitle As String
        Dim td As TableCell

        For i = 0 To gridDocument.Columns.Count - 1
            If i = 3 Then
            Else
                sTitle = "Sort by " & gridDocument.Columns(i).HeaderText
                td = e.Item.Cells(i)
                td.ToolTip = sTitle
            End If
        Next

        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
            ' Security check for Delete
            ' disable DEL button if modify security <> 1
            ' ReadOnly User, Delete icon should be disabled
            If Session("SecContact")(5).ToString <> "1" Then
                CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete','Documents'); return false;")
            End If
        End If



    End Sub

    Private Sub gridDocument_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridDocument.PageIndexChanged
        ' Set the new page index.
        gridDocument.CurrentPageIndex = e.NewPageIndex
        ' Rebinds so the grid shows the newly selected page.
        fp_GetContactDocuments()
    End Sub



    Private Sub gridDocument_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridDocument.SortCommand
        fp_Sort(e)
    End Sub

    ''' <summary>
    ''' Sets ViewState("orderby"), updates the header styles, saves the choice per user and rebinds.
    ''' Clicking "title" once gives "title ASC", and clicking it again gives "title DESC". Clicking
    ''' another column starts that column at ASC.
    ''' </summary>
    Private Sub fp_Sort(ByVal e As DataGridSortCommandEventArgs)

        If ViewState("fs_LastSortField") = e.SortExpression.ToString() Then
            'Client clicked the same column so toggle the sort order.
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("orderby") = e.SortExpression.ToString() & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("orderby") = e.SortExpression.ToString() & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            'Client clicked on a new column, default to ascending.
            ViewState("orderby") = e.SortExpression.ToString() & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString()
            ViewState("fs_LastSortOrder") = "ASC"
        End If

        'reset column header css class
        Dim sColIdxAndSort As String
        Dim sLastSortColumIndex As String
        Dim sortIcon As String
        Dim i As Integer
        ' Column 0 is skipped. The clicked column's header cycles NoSort→DESC, ASC→DESC and
        ' DESC→ASC, and every other sortable column is reset to NoSort. This cycle is tracked
        ' separately from the ASC/DESC toggle above.
        For i = 1 To gridDocument.Columns.Count - 1
            If gridDocument.Columns(i).SortExpression <> "" Then
                If e.SortExpression = gridDocument.Columns(i).SortExpression Then
                    If gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        sLastSortColumIndex = CStr(i) & "|gridHeaderSortDESC"
                        ViewState("sSortDir") = "Desc"
                    ElseIf gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        sLastSortColumIndex = CStr(i) & "|gridHeaderSortDESC"
                        ViewState("sSortDir") = "Desc"
                    ElseIf gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                        sLastSortColumIndex = CStr(i) & "|gridHeaderSortASC"
                        ViewState("sSortDir") = "Asc"
                    Else
                        gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    gridDocument.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If

        Next
        ' The setting is stored per user as "index|cssClass|orderby", for example
        ' "2|gridHeaderSortDESC|title ASC". fp_getGridSortOrder reads this format back. If no
        ' column matched, the index part is empty and the value starts with "|".
        sColIdxAndSort = "ContactDocumentSortOrder|" & Session("gs_user_Id").ToString
        sortIcon = sLastSortColumIndex & "|" & ViewState("orderby")
        gf_WriteSettings("", sColIdxAndSort, sortIcon)
        fp_GetContactDocuments()
    End Sub

    ''' <summary>
    ''' Restores the sort saved by fp_Sort. Part 2 becomes ViewState("orderby"), and part 1 is
    ''' applied as the header class of the column given in part 0. With the example
    ''' "2|gridHeaderSortDESC|title ASC", column 2 gets gridHeaderSortDESC and the grid is sorted by
    ''' "title ASC".
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim sSortIcon As String
        Dim iColIdx As Integer

        Try
            Dim sMessage As String = ""
            Dim sColSortKey As String = "ContactDocumentSortOrder|" + Session("gs_user_Id")
            sSortIcon = gf_GetSettings(sMessage, sColSortKey, "", "String")
            ' With no saved setting, the order is "description" without a direction, which SQL
            ' sorts ascending. If the saved value is malformed, the exception is caught and the
            ' Page_Load default "description ASC" stays in place.
            If sSortIcon = "" Then
                ViewState("orderby") = "description"
                Exit Sub
            End If
            ViewState("orderby") = sSortIcon.Split("|")(2)
            iColIdx = sSortIcon.Split("|")(0)
            gridDocument.Columns(iColIdx).HeaderStyle.CssClass = sSortIcon.Split("|")(1)
        Catch ex As Exception

        End Try
    End Sub


End Class
