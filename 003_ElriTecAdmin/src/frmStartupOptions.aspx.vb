Imports System.Web

''' <summary>
''' Admin start page (/Admin/frmStartupOptions.aspx). The application (Default.aspx, mdlStartUp) sends the
''' user here with ReturnURL (its Default.aspx) and ReturnPath (its folder, which holds Setting\AO2014Setting.ini)
''' when no company file is set up; the user picks a new, an existing or the sample company file (frmNewdatabase),
''' and the admin pages return to ReturnURL when done.
''' </summary>
Public Class frmStartupOptions
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lnkNew As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkOpen As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkOpenSample As System.Web.UI.WebControls.HyperLink

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request.QueryString("ReturnURL") IsNot Nothing Then
            Session("strRequestReturnURL") = Request.QueryString("ReturnURL")
        End If
        If Request.QueryString("ReturnPath") IsNot Nothing Then
            Session("gs_SettingPath") = Request.QueryString("ReturnPath") & "\Setting\AO2014Setting.ini"
        End If

        lnkNew.NavigateUrl = "frmNewdatabase.aspx?Mode=NEW&DataProviderType=SQL"
        lnkOpen.NavigateUrl = "frmNewdatabase.aspx?Mode=OPEN&DataProviderType=SQL"
        lnkOpenSample.NavigateUrl = "frmNewdatabase.aspx?Mode=OPENSAMPLE&DataProviderType=SQL"
    End Sub

End Class
