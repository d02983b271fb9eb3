Public Class ProjectBilling
    Inherits System.Web.UI.Page
    Public Shared projectid As Guid
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current session ID gets the expiry message,
        ' and Response.End stops the request, so nothing below runs.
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

        ' Built only on first load; postbacks keep the posted hidden value.
        If Not Me.Page.IsPostBack Then
            If Session("pid") Is Nothing Then
                Session("pid") = Session("pidOnDemand")
            End If

            ' Five flags joined by "&" in ProjectSec order, where anything but "0" counts as 1.
            ' E.g. 0,1,1,0,1 gives "0&1&1&0&1". ProjectSec needs at least five entries.
            If Session("ProjectSec")(0) = "0" Then
                hdnbillingtab.Value = "0"
            Else
                hdnbillingtab.Value = "1"
            End If

            If Session("ProjectSec")(1) = "0" Then
                hdnbillingtab.Value &= "&0"
            Else
                hdnbillingtab.Value &= "&1"
            End If

            If Session("ProjectSec")(2) = "0" Then
                hdnbillingtab.Value &= "&0"
            Else
                hdnbillingtab.Value &= "&1"
            End If

            If Session("ProjectSec")(3) = "0" Then
                hdnbillingtab.Value &= "&0"
            Else
                hdnbillingtab.Value &= "&1"
            End If

            If Session("ProjectSec")(4) = "0" Then
                hdnbillingtab.Value &= "&0"
            Else
                hdnbillingtab.Value &= "&1"
            End If
        End If
    End Sub

End Class
