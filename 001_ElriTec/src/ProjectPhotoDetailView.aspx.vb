Imports System.Web.UI

Partial Public Class ProjectPhotoDetailView
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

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

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)


    End Sub
End Class
