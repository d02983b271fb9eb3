Public Class ProjectBillingInvoicesetting
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A stale or missing session ID gets the expiry message, and Response.End stops the
        ' request before the hidden product fields below are registered.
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
End Class
