' Shows the invoice header and footer images and lets the user replace or remove each one. Every
' request first compares the session's stored ID with the current session ID and ends the response
' on a mismatch. On first load both image controls point at a display page keyed by the field
' names "invoice_header" and "invoice_footer". The remove and add handlers pass those same keys,
' with the matching image control, to shared logo helpers.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SystemInvoiceLogos
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Response.End stops the request, so none of the code below runs for an expired session.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot) : Response.End()

        End If

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then

            imgInvoiceHeader.ImageAlign = ImageAlign.Middle
            imgInvoiceHeader.ImageUrl = "../Preference/frmDisplayImage.aspx?pField=invoice_header"

            imgInvoiceFooter.ImageAlign = ImageAlign.Middle
            imgInvoiceFooter.ImageUrl = "../Preference/frmDisplayImage.aspx?pField=invoice_footer"

        End If


        If Not IsPostBack Then

            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Invoice:SystemInvoiceLogos", "")

        End If
    End Sub

    Private Sub btnRemoveInvoiceHeader_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles btnRemoveInvoiceHeader.Click
        fp_RemoveLogo("invoice_header", imgInvoiceHeader)
    End Sub

    Private Sub btnRemoveInvoiceFooter_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles btnRemoveInvoiceFooter.Click
        fp_RemoveLogo("invoice_footer", imgInvoiceFooter)
    End Sub

    Private Sub cmdAddLogo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddLogo.Click
        Dim lsMsg As String

        ' Any other hidden value, including an empty one, sends the upload to the header.
        If HiddenHeaderOrFooter.Value = "invoice_footer" Then
            lsMsg = fp_AddLogo("invoice_footer", myFile, imgInvoiceFooter)
        Else
            lsMsg = fp_AddLogo("invoice_header", myFile, imgInvoiceHeader)
        End If

        ' A non-empty result is shown in a browser alert once the page renders, and an empty one
        ' shows nothing.
        If lsMsg <> "" Then
            Me.Page.ClientScript.RegisterStartupScript(GetType(Page), "Show Alert", "<script language=Javascript> alert('" & lsMsg & "');</script>")
            Exit Sub
        End If

    End Sub
End Class
