Imports System.Data.SqlClient
Imports System.Web.HttpContext

Public Class frmQBSync
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current SessionID gets the timeout message,
        ' and Response.End stops the page before anything below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot) : Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' Every space in the session connect string becomes "|.", so "Data Source=x" is sent as
        ' "Data|.Source=x".
        hdnConnection.Value = "Provider=SQLOLEDB;" & Session("gs_ConnectString").ToString.Replace(" ", "|.")

        'remove the user from the current start sync
        Try
            Dim sTmp As String
            ' Existing AOQB_SYNC_USER_ID rows are cleared before the current user's id is written.
            sTmp = "DELETE FROM AOSTABLE WHERE paramName = 'AOQB_SYNC_USER_ID'"
            Call gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sTmp)

            ' The user id is stored wrapped in braces, so abc becomes {abc}.
            Call gf_WriteSettings("AOQB_SYNC", "USER_ID", "{" & System.Web.HttpContext.Current.Session("gs_user_id").ToString & "}")
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
