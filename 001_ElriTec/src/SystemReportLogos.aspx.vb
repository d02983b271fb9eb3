' Shows the report header and footer images and lets the user upload or remove either one. An
' expired session writes a message and ends the response before anything else runs. On the first
' request the two image controls are pointed at a display page, keyed by "report_header" or
' "report_footer", and the page view is logged. The remove buttons and the add button pass the
' same keys, with the matching image control, to the fp_RemoveLogo and fp_AddLogo helpers.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class SystemReportLogos
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A mismatch between the stored Session("ID") and the current session id counts as
        ' expired, and Response.End stops processing, so the click handlers never run.
        If Session("ID") <> Session.SessionID Then
            'This session has expired
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'Pass in Product Flavor for client script
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            ''''' Header  '''''
            Me.imgReportHeader.ImageAlign = ImageAlign.Middle
            ' The pField value uses the same key strings that the add and remove handlers pass, so
            ' each image control tracks its own stored logo.
            Me.imgReportHeader.ImageUrl = "../Preference/frmDisplayImage.aspx?pField=report_header"

            ''''' Footer  '''''
            Me.imgReportFooter.ImageAlign = ImageAlign.Middle
            Me.imgReportFooter.ImageUrl = "../Preference/frmDisplayImage.aspx?pField=report_footer"
        End If


        'Save Usage Log
        If Not IsPostBack Then AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Logos:SystemReportLogos", "")


    End Sub


    Private Sub btnRemoveReportHeader_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnRemoveReportHeader.Click
        Call fp_RemoveLogo("report_header", imgReportHeader)
    End Sub

    Private Sub btnRemoveReportFooter_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnRemoveReportFooter.Click
        Call fp_RemoveLogo("report_footer", imgReportFooter)

    End Sub

    Private Sub cmdAddLogo_Click(sender As Object, e As System.EventArgs) Handles cmdAddLogo.Click

        Dim sMSG As String

        If Me.HiddenHeaderOrFooter.Value = "report_footer" Then
            sMSG = fp_AddLogo("report_footer", myFile, Me.imgReportFooter)
        Else
            ' Any value other than report_footer, including an empty one, updates the header logo.
            sMSG = fp_AddLogo("report_header", myFile, Me.imgReportHeader)
        End If


        ' An empty string from fp_AddLogo means there is nothing to report; any other text is
        ' shown in a browser alert once the page loads.
        If sMSG <> "" Then
            Me.Page.ClientScript.RegisterStartupScript(GetType(Page), "Show Alert", "<script language=Javascript> alert('" & sMSG & "');</script>")
        End If


    End Sub

End Class
