''' <summary>
''' Billing module container: the tabs Projects (Billing_Projects.aspx), Outstanding, History
''' (Billing_Histoyr.aspx) and Drafts open in the frame ifBilling. SelTab names the tab to show;
''' without it the user's last tab is restored (user_registry), else Projects shows.
''' </summary>
Public Class Billing
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        gf_SetUserPageView(Me, Security.SecModules.BillingPayments)
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        hdnAOMode.Value = Session("Mode")

        If Not IsPostBack Then
            Select Case Convert.ToString(Request.QueryString("SelTab"))
                Case "Outstanding"
                    hdnSelTab.Value = "Outstanding"
                Case "History"
                    hdnSelTab.Value = "History"
                Case "Drafts"
                    hdnSelTab.Value = "Drafts"
                Case Else
                    hdnSelTab.Value = "projectsTab"
            End Select
        End If
    End Sub

End Class
