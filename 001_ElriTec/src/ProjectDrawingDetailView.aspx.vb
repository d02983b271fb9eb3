' The drawing popup (Project/ProjectDrawingDetailView.aspx): the frame around ProjectDrawingDetail, as
' ProjectRFIDetailView is for ProjectRFIDetail. It opens the drawings' security for the form and hands
' its query string on to the form in its frame.
Partial Class ProjectDrawingDetailView
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        hdnAOMode.Value = Session("Mode")

        If Not IsPostBack Then
            Session("_currwindowLog") = "pnlDrawing"
            If ((Request.QueryString("Page") <> "Project") And (Request.QueryString("LogPage") <> "Project")) Then
                Session("pid") = Nothing
                Session("pnum") = Nothing
                Session("pname") = Nothing
            End If
            Session("DrawingSec") = Security.gf_getSecurity(Security.SecModules.Drawings)

            If Request.QueryString("oldProjectId") <> Nothing Then
                Session("pid") = Request.QueryString("oldProjectId")
                Session("new_pid") = Request.QueryString("newProjectId")
            End If

            ifDrawing.Attributes("src") = "ProjectDrawingDetail.aspx" & Request.Url.Query
        End If
    End Sub
End Class
