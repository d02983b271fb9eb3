Option Strict Off
Option Explicit On

Imports BuildersCloudData
Imports System.Web

Public Class frmDisplayImage
    Inherits System.Web.UI.Page
    Private fField As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current session ID gets the expiry message,
        ' and Response.End stops the request, so nothing below runs for it.
        If Session("ID") <> Session.SessionID Then
            'user not logged in
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' The query-string value names the column to read, and it is also used as the key into the
        ' result row.
        fField = Request.QueryString("pField")

        fp_GetData()

    End Sub

    Private Sub fp_GetData()

        Dim s As String
        ' Closing brackets in the column name are doubled, so a]b becomes [a]]b], and the row is
        ' picked by the client ID held in session.
        s = "SELECT [" & Replace(fField, "]", "]]") & "] FROM ol_client WHERE ol_client_id =" & Session("gs_ol_client") & ";"

        Try
            Dim dt As DataTable
            dt = gf_GetDataTable(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), s, 0, 0, 100, True)


            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' A NULL value writes no bytes, so the response is empty.
                If Not IsDBNull(dt.Rows(0).Item(fField)) Then

                    Dim bytes As Byte() = CType(dt.Rows(0).Item(fField), Byte())
                    Dim ms As New IO.MemoryStream(bytes)
                    ' Decoding throws on bytes that are not an image, and the Catch then sets
                    ' status 500.
                    Dim imgResults As Drawing.Image = Drawing.Image.FromStream(ms)

                    Response.Buffer = True
                    Response.ContentType = "Image/JPEG"
                    ' The stored bytes are sent unchanged under a JPEG content type, whatever
                    ' format they are in.
                    Response.BinaryWrite(bytes)
                    imgResults.Dispose()
                    ms.Close()


                End If
            End If


        Catch ex As Exception
            gp_ExceptionHandler(ex)
            Response.StatusCode = 500
        End Try
    End Sub

End Class
