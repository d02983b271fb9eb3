Imports System.Web.UI.WebControls

Public Class ProjectBugdetPhase
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Response.End ends the request here when the session ID does not match, so the hidden
        ' fields are never registered.
        If Session.Item("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            'REDIRECT TO SESSION EXPIRE PAGE
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' NOTE: 'hdnFlavor' is the Session variable that declares if the app is 'Enterprise' or 'Professional'
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        ' Product Mode: Professional or Enterprise
        ' NOTE: 'hdnMode' is actually the Session variable that determines if the Product Mode is 'Professional' or 'Workgroup'
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
    End Sub


    Protected Sub GridView1_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowDataBound
        If e.Row.RowType = DataControlRowType.Header Then
            ' Header cells are taken to line up one to one with GridView1.Columns. E.g. HeaderText
            ' "Phase" gives the tooltip "Sort by Phase".
            For i As Integer = 0 To GridView1.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & GridView1.Columns(i).HeaderText
            Next
        End If
    End Sub

End Class
