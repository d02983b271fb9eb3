Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports BQTimeLock2014Net.TimeLockRegLic


Partial Class ProjectRFIDetailView
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Treats the request as expired when the session's stored "ID" no longer matches the
        ' current SessionID; it writes the timeout message and ends the response, so none of the
        ' code below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Session("Mode") is copied on every request, postbacks included, so the client script
        ' always sees the current mode.
        hdnAOMode.Value = Session("Mode")

        Try
            Session("_currwindowLog") = "pnlRFI"
            If Not IsPostBack Then
                If ((Request.QueryString("Page") <> "Project") And (Request.QueryString("LogPage") <> "Project")) Then
                    Session("pid") = Nothing
                    Session("pnum") = Nothing
                    Session("pname") = Nothing
                End If
                ' Index 3 of the RFI security array gates deleting RFIs the user created, and
                ' index 4 gates deleting anyone else's; a 0 denies. The two hidden fields below
                ' pass those results to the client for the matching case only.
                Session("RFISec") = gf_getSecurity(SecModules.RFIs)
            Dim v_isCreator As Boolean = fp_IsRFICreator(Request.QueryString("RFI_ID"))
            If ((Session("RFISec")(3) = 0) And v_isCreator) Then
                hdnDelRfi.Value = "false"
            Else
                hdnDelRfi.Value = "true"
            End If
            If ((Session("RFISec")(4) = 0) And (Not v_isCreator)) Then
                hdnDelRfiall.Value = "false"
            Else
                hdnDelRfiall.Value = "true"
            End If

                ' The RFI id is kept in three places: ViewState for this page, the session, and
                ' hdn_RFIID, which is the one LnkDel_Click and the filter handler read on
                ' postback.
                Me.ViewState("RFI_ID") = Request.QueryString("RFI_ID")
                Session("RFI_ID") = Request.QueryString("RFI_ID")
                Me.hdn_RFIID.Value = Me.ViewState("RFI_ID")

                ' For example, when Page and LogPage are both something other than "Project",
                ' Session("pid") was cleared above, so without a Project_ID query value the
                ' fallback is Nothing and the next step turns it into "".
                If Request.QueryString("Project_ID") <> Nothing Then
                    Me.ViewState("Project_ID") = Request.QueryString("Project_ID")
                Else
                    Me.ViewState("Project_ID") = Session("pid")
                End If

                If (Me.ViewState("Project_ID")) Is Nothing Then
                    Me.ViewState("Project_ID") = ""
                End If

                ' Runs before oldProjectId overwrites Session("pid"), so the grid is built from
                ' the project id chosen above.
                fp_FillGridRFI()


                If Request.QueryString("oldProjectId") <> Nothing Then

                    Session("pid") = Request.QueryString("oldProjectId")
                    Session("new_pid") = Request.QueryString("newProjectId")

                End If

                ' Comparing a String to Nothing in VB also matches "", so a missing RFI_ID becomes
                ' String.Empty and the ToString call in the script below cannot fail.
                If (Me.ViewState("RFI_ID") & "" = Nothing) Then Me.ViewState("RFI_ID") = String.Empty

                If Request.QueryString("LogPage") = "Project" Then
                    Session("CancelTo") = "&cancel=" & Request.QueryString("cancel")
                ElseIf Request.QueryString("LogPage") = "Contact" Then
                    Session("CancelTo") = "&cancel=" & Request.QueryString("cancel")
                End If

                ScriptManager.RegisterStartupScript(Me, Me.GetType, "_func", "RefreshbottomGrid('" + HttpUtility.JavaScriptStringEncode(Me.ViewState("Project_ID").ToString) + "','" + HttpUtility.JavaScriptStringEncode(Me.ViewState("RFI_ID").ToString) + "')", True)
            End If

            AOCulture.gf_AddDateFormatInfo(Me)

        Catch ex As Exception
            Throw


        End Try

        AOCulture.gf_AddDateFormatInfo(Me)

        ' On postbacks the filter boxes go through gf_RemoveFormat before the TextChanged handlers
        ' read them, and PreRender applies gf_ApplyFormat again before rendering.
        If Page.IsPostBack Then
            AOCulture.gf_RemoveFormat(0, txtfilterRFIFrom, txtfilterRFITo)
        End If
    End Sub

    Protected Sub LnkDel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkDel.Click
        Dim clsRfi As New rfi
        Dim clse_Event As New clsEvents
        Dim clsRfiproj As New rfi_project
        Dim clsRfiCont As New rfi_contact

        Dim v_rfi_id As String = hdn_RFIID.Value

        ' Rechecks delete rights on the server with freshly read security, using the same
        ' creator/index 3 and other/index 4 split as Page_Load.
        Dim v_rfiSec As Object = gf_getSecurity(SecModules.RFIs)
        If fp_IsRFICreator(v_rfi_id) Then
            If v_rfiSec(3) = 0 Then Exit Sub
        ElseIf v_rfiSec(4) = 0 Then
            Exit Sub
        End If

        clse_Event.DeleteEntry(Session("event_ID"))

        ' Guid.Parse throws if the hidden field does not hold a GUID. The RFI row and its project
        ' and contact links are all removed by that same id.
        clsRfi.Delete_rfi(Guid.Parse(v_rfi_id))
        clsRfiproj.Delete_rfi_project(Guid.Parse(v_rfi_id))
        clsRfiCont.Delete_rfi_contact(Guid.Parse(v_rfi_id))

        ' The opener refresh is wrapped in a script try/catch so the window still closes when it
        ' has no opener or the opener lacks refreshPage.
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "closeme", "window.close();try{window.opener.window.refreshPage('RFI');}catch(e){}", True)

    End Sub

    Private Sub fp_FillGridRFI()
        Dim v_FilterSDate As String, v_FilterEDate As String

        Try

            Dim v_project_id As String = Me.ViewState("Project_ID")

            ' Treats Nothing, "&nbsp;" and the empty GUID alike as no project, which leaves the
            ' RFI list unfiltered by project.
            If v_project_id = Nothing Or v_project_id = "&nbsp;" Or v_project_id = Guid.Empty.ToString Then
                v_project_id = ""
            End If

            Dim str As String
            str = "SELECT  r.rfi_id,r.create_date,"
            str += "ut.clc_user_name,"
            str += "r.description from rfi r "
            str += " LEFT OUTER JOIN [user_table] ut on r.created_by_id = ut.user_id "
            str += " LEFT OUTER join rfi_project rp on r.rfi_id = rp.rfi_id "

            ' Because rfi_project is left-joined, an unfiltered list shows RFIs with no project
            ' link, and shows an RFI once per linked project.
            If v_project_id.Trim() <> "" Then
                str += " WHERE rp.project_id='" & Replace(v_project_id, "'", "''") & "'"
            End If

            ' The date range applies only when both boxes are filled. It opens with WHERE, or with
            ' AND when the project clause already added WHERE. With no project and both dates
            ' filled, the query gets " WHERE r.create_date BETWEEN 'from' AND 'to'".
            If txtfilterRFIFrom.Text <> String.Empty And txtfilterRFITo.Text <> String.Empty Then
                v_FilterSDate = Replace(txtfilterRFIFrom.Text.Trim(), "'", "''")
                v_FilterEDate = Replace(txtfilterRFITo.Text.Trim(), "'", "''")
                If v_project_id.Trim() <> "" Then
                    str += " AND"
                Else
                    str += " WHERE"
                End If
                str += " r.create_date BETWEEN '" & v_FilterSDate & "' AND '" & v_FilterEDate & "'"
            End If

            str += "ORDER BY  r.create_date Asc;"

            Dim dt As New DataTable

            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), str)

            gridRFI.DataSource = dt
            gridRFI.DataBind()
            dt.Dispose()

        Catch ex As Exception
            ' Any failure while building or binding, such as a date the database cannot convert,
            ' shows an alert instead of raising the error.
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "_fillErr", "alert('Unable to load RFIs. Please check the filter dates.');", True)
        End Try
    End Sub

    Private Function fp_IsRFICreator(ByVal rfiId As String) As Boolean
        Dim v_guid As Guid
        ' Text that is not a GUID counts as not the creator, and no query is run for it.
        If Not Guid.TryParse(rfiId, v_guid) Then Return False
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@rfi_id", SqlDbType.UniqueIdentifier, v_guid)
        Dim dt As DataTable = lo_SqlNative.ExecuteSqlDatatable("SELECT created_by_id FROM rfi WHERE rfi_id=@rfi_id")
        Dim v_creator As String = ""
        If dt.Rows.Count > 0 Then v_creator = Convert.ToString(dt.Rows(0)("created_by_id"))
        dt.Dispose()
        ' An RFI with no creator value never matches. Otherwise the creator id is compared with
        ' the session user id, ignoring case.
        Return v_creator <> "" AndAlso String.Equals(Convert.ToString(Session("gs_user_id")), v_creator, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Handles both filter boxes. It rebuilds the grid, then reruns the client refresh with the RFI
    ''' id from the hidden field.
    ''' </summary>
    Private Sub txtfilterRFITo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtfilterRFITo.TextChanged, txtfilterRFIFrom.TextChanged
        fp_FillGridRFI()
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "_func2", "RefreshbottomGrid('" + HttpUtility.JavaScriptStringEncode(Me.ViewState("Project_ID").ToString) + "','" + HttpUtility.JavaScriptStringEncode(hdn_RFIID.Value) + "')", True)
    End Sub
    Private Sub ProjectRFIDetailView_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' FromList adds a requestFrom that points back to the RFI list. If neither query value is
        ' present, hdnModule keeps its existing value.
        If Not Request.QueryString("FromList") Is Nothing Then
            hdnModule.Value = "?page=" & Request.QueryString("LogPage") & "&requestFrom=../ListForms/RFIList.aspx"
        ElseIf Not Request.QueryString("LogPage") Is Nothing Then
            hdnModule.Value = "?page=" & Request.QueryString("LogPage") 'modified to solve when navigating from list not logged in
        End If

        AOCulture.gf_ApplyFormat(0, txtfilterRFIFrom, txtfilterRFITo)
    End Sub
End Class
