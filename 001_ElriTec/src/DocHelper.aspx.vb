Option Explicit On
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class DocHelper
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Serves a document-helper page that rejects expired sessions and exposes the helper archive's
    ''' last-write time and the preferred document link path in hidden fields. It starts a file
    ''' download either when a postback comes from the "AppletFail" event source or when a "fileurl"
    ''' query value arrives in HOST mode.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A stored session "ID" that differs from the current session ID counts as expired: the
        ' timeout message is written and Response.End stops the request, so nothing below runs.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
            Response.End()
        End If

        Try
            hdnFileHelperMDT.Value = File.GetLastWriteTime(Server.MapPath("../Sync/FileHelper.zip")).ToString("MM/dd/yyyy hh:mm:ss")
            hdnFileUncPath.Value = mdlData.gf_ExecuteQueryScalar("Select doc_link_path_win from Preferences;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))

        Catch ex As Exception
            ' Both lookups share this handler, so a failed Preferences query also replaces an
            ' already-set timestamp with "NA", and hdnFileUncPath keeps its previous value.
            hdnFileHelperMDT.Value = "NA"
        End Try

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)
        ' The download URL comes from hdnFURL, URL-decoded.
        If (Request.Form(postEventSourceID) <> Nothing AndAlso Request.Form(postEventSourceID).ToString.Trim() = "AppletFail") Then
            Document.gf_DownloadFile(Me, CType(Server.UrlDecode(hdnFURL.Value), String), "")
        End If
        ' The query-string download is only honoured when Session("Mode") is "HOST".
        If (Request.QueryString("fileurl") IsNot Nothing AndAlso Session("Mode") = "HOST") Then
            Document.gf_DownloadFile(Me, CType(Server.UrlDecode(Request.QueryString("fileurl")), String), "")
        End If
    End Sub

End Class
