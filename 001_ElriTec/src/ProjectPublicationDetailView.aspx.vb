Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class ProjectPublicationDetailView
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request: it stops rendering if the session no longer matches, registers the
    ''' client hidden fields, and on the first request either loads the publication named by pass_id
    ''' or inserts a blank one.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The value stored under "ID" must equal the current session id; when it does not, the
        ' timeout message is written and Response.End stops the rest of this method and the page.
        If Session("ID") <> Session.SessionID Then
            '-- The session flag variable we set upon startup
            '   is no longer available.
            Me.MaintainScrollPositionOnPostBack = False

            '-- Call a common routine in the GlobalProcs module to
            '   display a form field on the page that will display
            '   the session timeout message.
            gp_DisplaySessionTimeOutMessage()

            '-- Write to the browser the estatic message that we created
            '   to notify user that his/her session has expired.
            Response.Write(gs_SessionExpireMessageRoot)

            '-- Terminate page rendering.
            Response.End()

        End If

        ' These two hidden fields give client script the product flavor and mode values, and they
        ' are registered again on every postback.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try

            Session("_currwindowGeneral") = "pnlData"
            If Not IsPostBack Then
                ' The comparison ignores case, so a pass_id of "undefined" or "UNDEFINED" sent by
                ' client script counts as absent. For example, ?pass_id=undefined leads to
                ' fp_CreateNewPublication instead of a lookup.
                If Request.QueryString("pass_id") IsNot Nothing AndAlso "undefined".ToUpper <> Request.QueryString("pass_id").ToUpper() Then
                    ' The current id is kept in two places: fp_FillProjectPublicationData reads
                    ' ViewState, while save and delete read the hidden field. Every path that
                    ' changes the current record sets both.
                    Me.ViewState("ProjectPublicationID") = Request.QueryString("pass_id")
                    Me.hdn_ProjectPublicationID.Value = Request.QueryString("pass_id")
                    fp_FillProjectPublicationData()
                    fp_FillGridProjectPublication()
                Else
                    fp_CreateNewPublication()
                End If
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Loads the one row that matches both the project in Session("pid") and the id in ViewState,
    ''' then copies its columns into the edit controls. Any failure shows an alert and leaves the
    ''' controls unchanged from that point on.
    ''' </summary>
    Private Sub fp_FillProjectPublicationData()
        Try
            Dim pid As String
            Dim strSQL As String
            Dim dt As DataTable
            ' Parsing and reformatting through Guid.Parse gives the canonical hyphenated text, and
            ' it throws for text that is not a GUID, which ends in the load-error alert.
            pid = System.Guid.Parse(Session("pid").ToString()).ToString()
            strSQL = "SELECT project_publication_id,Title ,author,page_number,project_id,url,publication_year,sort_order, shuffle,flag_use, publication_name,description FROM project_publication WHERE project_id='" + pid + "' AND project_publication_id='" + System.Guid.Parse(Me.ViewState("ProjectPublicationID").ToString()).ToString() + "' ORDER BY publication_name;"
            dt = New DataTable
            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            ' Only the first row is read. If no row matches, Rows(0) throws and the alert appears.
            ' A flag_use of 1 checks the box, and any other value clears it.
            If dt.Rows(0).Item("flag_use") = 1 Then
                Me.chkUse.Checked = True
            Else
                Me.chkUse.Checked = False
            End If
            Me.txt_PubName.Text = dt.Rows(0).Item("publication_name").ToString()
            Me.txt_Title.Text = dt.Rows(0).Item("Title").ToString()
            Me.txt_Author.Text = dt.Rows(0).Item("author").ToString()
            Me.txt_Des.Text = dt.Rows(0).Item("description").ToString()
            Me.txt_Url.Text = dt.Rows(0).Item("url").ToString()
            Me.txt_Year.Text = dt.Rows(0).Item("publication_year").ToString()
            Me.txt_Page.Text = dt.Rows(0).Item("page_number").ToString()
        Catch ex As Exception
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "loaderror", "alert('Unable to load the publication data.');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Binds every publication of the current project to the grid, sorted by publication_name. If
    ''' anything fails, the grid keeps whatever it showed before.
    ''' </summary>
    Private Sub fp_FillGridProjectPublication()
        Try
            Dim pid, strSQL As String
            Dim ds As DataSet
            Dim dt As DataTable
            pid = System.Guid.Parse(Session("pid").ToString()).ToString()
            ds = New DataSet
            strSQL = "SELECT project_publication_id,Title ,author,page_number,project_id,url,publication_year,sort_order, shuffle,flag_use, publication_name,description FROM project_publication WHERE project_id='" + pid + "' ORDER BY publication_name;"
            dt = New DataTable
            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

            ' DataSource stays set to this DataTable for the rest of the request, and the delete
            ' handler reads it back right after calling this method.
            gridPublications.DataSource = dt

            gridPublications.DataBind()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the edit form into a new project_publication and updates the record named by the
    ''' hidden field, with sort_order fixed at 1.
    ''' </summary>
    Private Sub fp_SaveData()
        Dim objpublication As project_publication
        Dim pid As String
        Try
            objpublication = New project_publication
            pid = Session("pid").ToString
            With objpublication
                If Me.chkUse.Checked Then
                    .flag_use = 1
                Else
                    .flag_use = 0
                End If

                .publication_name = Me.txt_PubName.Text
                .title = Me.txt_Title.Text
                .author = Me.txt_Author.Text
                .description = Me.txt_Des.Text
                .url = Me.txt_Url.Text
                .publication_year = Me.txt_Year.Text
                .page_number = Me.txt_Page.Text
                .sort_order = 1
                ' Only an update is done here. If the hidden field is empty, nothing is written
                ' and the window stays open.
                If hdn_ProjectPublicationID.Value <> "" Then
                    .Update_project_publication(System.Guid.Parse(hdn_ProjectPublicationID.Value))
                    Session("_currwindowGeneral") = "pnlData"
                    ' On success the popup closes itself and calls refreshPage('Publication') on
                    ' its opener, so the opener window must define that function.
                    System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();window.opener.window.refreshPage('Publication');", True)
                End If
            End With
        Catch ex As Exception
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "saveerror", "alert('Unable to save the publication data.');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the row whose id is in the grid item's first cell. The first remaining row by
    ''' publication_name then becomes the current record, or a blank one is inserted when none
    ''' remain.
    ''' </summary>
    Private Sub gridPublications_DeleteCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridPublications.DeleteCommand
        Dim id As Guid
        Dim objpublication As project_publication
        Dim dt As DataTable
        Try
            id = System.Guid.Parse(e.Item.Cells.Item(0).Text)

            objpublication = New project_publication
            objpublication.Delete_project_publication(id)
            Call fp_FillGridProjectPublication()
            dt = New DataTable
            ' This works only because fp_FillGridProjectPublication has just set DataSource in
            ' this same request, since DataSource is not kept across postbacks.
            dt = gridPublications.DataSource
            If dt.Rows.Count > 0 Then
                Me.ViewState("ProjectPublicationID") = dt.Rows(0).Item("project_publication_id").ToString()
                Me.hdn_ProjectPublicationID.Value = Me.ViewState("ProjectPublicationID").ToString()

                fp_FillProjectPublicationData()
            Else
                Call fp_CreateNewPublication()
            End If

        Catch ex As Exception
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "deleteerror", "alert('Unable to delete the publication.');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles only the "Update" command. The inline editor saves name, year and the use flag, and
    ''' sets sort_order to 0, whereas the main form's save sets it to 1.
    ''' </summary>
    Private Sub gridPublications_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridPublications.ItemCommand
        Dim objpublication As project_publication
        Try


            If e.CommandName = "Update" Then
                objpublication = New project_publication
                objpublication.publication_name = CType(e.Item.FindControl("txtPublicationName"), TextBox).Text
                objpublication.publication_year = CType(e.Item.FindControl("txtPublicationYear"), TextBox).Text
                objpublication.sort_order = 0
                If CType(e.Item.FindControl("chkFlagUse"), CheckBox).Checked Then
                    objpublication.flag_use = 1
                Else
                    objpublication.flag_use = 0
                End If
                objpublication.Update_project_publication(System.Guid.Parse(e.Item.Cells.Item(0).Text))
                ' A Guid object is stored here, while Page_Load stores a string. Later readers
                ' call ToString or Guid.Parse on its text, so both forms work.
                Me.ViewState("ProjectPublicationID") = System.Guid.Parse(e.Item.Cells.Item(0).Text)
                Me.hdn_ProjectPublicationID.Value = Me.ViewState("ProjectPublicationID").ToString()
                ' The grid is refreshed before the detail form so that both show the values just
                ' saved.
                fp_FillGridProjectPublication()
                fp_FillProjectPublicationData()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resets only the visible edit fields; the hidden field and ViewState still point at the
    ''' previous record.
    ''' </summary>
    Private Sub clear_ctrls()
        Me.chkUse.Checked = False
        Me.txt_PubName.Text = ""
        Me.txt_Title.Text = ""
        Me.txt_Author.Text = ""
        Me.txt_Des.Text = ""
        Me.txt_Url.Text = ""
        Me.txt_Year.Text = ""
        Me.txt_Page.Text = ""
    End Sub

    Protected Sub lnknew_Click(sender As Object, e As EventArgs) Handles lnknew.Click
        Call fp_CreateNewPublication()
    End Sub

    ''' <summary>
    ''' Clears the form and at once inserts a row with a new GUID, flag_use 0 and sort_order 1 under
    ''' the current project. That row becomes the current record, so a later save updates it instead
    ''' of inserting. Each call therefore adds a database row even if the user never saves.
    ''' </summary>
    Private Sub fp_CreateNewPublication()
        Dim objpublication As project_publication
        Dim pid As String
        Try
            Call clear_ctrls()
            objpublication = New project_publication

            pid = Session("pid").ToString
            With objpublication
                .project_publication_id = System.Guid.NewGuid()
                ' If Session("pid") is not a GUID, this throws and the method stops quietly with
                ' the form already cleared and no row inserted.
                .project_id = System.Guid.Parse(CStr(Session("pid")))
                .flag_use = 0
                .sort_order = 1
                .Insert_project_publication()
                Me.ViewState("ProjectPublicationID") = .project_publication_id
                Me.hdn_ProjectPublicationID.Value = .project_publication_id.ToString
            End With
            Call fp_FillGridProjectPublication()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the record named by the hidden field, then creates a fresh one so that the form
    ''' always points at an existing row.
    ''' </summary>
    Protected Sub lnkDelete_Click(sender As Object, e As EventArgs) Handles lnkDelete.Click
        Dim id As Guid
        Dim objpublication As project_publication
        Try
            id = System.Guid.Parse(Me.hdn_ProjectPublicationID.Value)
            objpublication = New project_publication

            objpublication.Delete_project_publication(id)
            Call clear_ctrls()
            Call fp_FillGridProjectPublication()
            ' fp_CreateNewPublication also clears the controls and refreshes the grid, so the grid
            ' ends up showing the new blank row.
            Call fp_CreateNewPublication()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saving goes through fp_SaveData, which only updates the record that is already current.
    ''' </summary>
    Protected Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        fp_SaveData()
    End Sub
End Class
