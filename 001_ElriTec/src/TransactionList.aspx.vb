' Lists the current project's transactions in a pageable grid, optionally limited to a date range.
' Page_Load checks the session and registers hidden fields. It sends users with no project in
' session to ProjectList.aspx, and it fills the grid on first load. Paging refills the grid
' through the same lf_FillInvoiceGrid. That method takes the start date from the fromdate query
' value or else from the session, and the end date from the second query value or else from the
' session. RowDataBound adds header tooltips and hides the balance image unless the row's flag
' label reads "1".
#Region "Imports"
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region


Public Partial Class TransactionList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These initial values are only starting points. Each Date.TryParse call below overwrites
    ''' fdate or tdate, and a failed parse sets it to Date.MinValue.
    ''' </summary>
    Public fdate As Date = Date.MinValue.AddYears(10)
    Public tdate As Date = Date.MaxValue.AddYears(-10)


    Dim projectId As Nullable(Of Guid)

#Region "Events"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' Response.Redirect with its default arguments ends the current request, so the grid is
        ' not filled.
        If Session("pid") Is Nothing Then
            Response.Redirect("ProjectList.aspx")
        End If

        If Page.IsPostBack = False Then
            lf_FillInvoiceGrid()
        End If

    End Sub
#End Region


    Private Sub lf_FillInvoiceGrid()
        Dim fromdate As Nullable(Of Date), todate As Nullable(Of Date)

        Try

            projectId = New Guid(Session("Pid").ToString())
            ' Reaching this line means the Guid parsed. A missing or malformed Pid throws on the
            ' line above and lands in the Catch, which leaves the grid unbound.
            If projectId IsNot Nothing Then
                If Date.TryParse(Page.Request.QueryString("fromdate"), fdate) = True Then
                    fromdate = AOCulture.gf_ConvertToSystemDate(fdate.ToString())
                ElseIf Session("transactionfromdate") IsNot Nothing AndAlso Date.TryParse(Session("transactionfromdate").ToString(), fdate) = True Then
                    fromdate = AOCulture.gf_ConvertToSystemDate(fdate.ToString())
                End If
                ' QueryString(1) picks the second query parameter by position, whatever its name.
                ' For ?fromdate=a&todate=b it reads b, but with the two parameters swapped it
                ' would read the from value. The Count > 1 check keeps the index in range.
                If Page.Request.QueryString.Count > 1 AndAlso Date.TryParse(Page.Request.QueryString(1), tdate) = True Then
                    todate = AOCulture.gf_ConvertToSystemDate(tdate.ToString())
                ElseIf Session("transactiontodate") IsNot Nothing AndAlso Date.TryParse(Session("transactiontodate").ToString(), tdate) = True Then
                    todate = AOCulture.gf_ConvertToSystemDate(tdate.ToString())
                End If

                ' A bound that no source supplied stays Nothing and is passed that way.
                projecttransactionGrd.DataSource = Transaction.gf_GetProjectTransactions(projectId.Value, 1, fromdate, todate)
                projecttransactionGrd.DataBind()
            End If

        Catch ex As Exception
            ' The error goes only to the page trace, and the user sees an empty grid.
            Trace.Warn(ex.Message)
        End Try
    End Sub


    Protected Sub projecttransactionGrd_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles projecttransactionGrd.RowDataBound
       'used to enable client-side column sorting
        If e.Row.RowType = DataControlRowType.Header Then
            For i As Integer = 0 To projecttransactionGrd.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & projecttransactionGrd.Columns(i).HeaderText
            Next
        End If
        Try
            If e.Row.RowType = DataControlRowType.DataRow Then

                ' The cells and controls are found by position: the ninth cell, with its controls
                ' at indexes 1 and 3. Reordering the columns or the template markup shifts them. A
                ' failed cast leaves Nothing, and the resulting error is swallowed by the Catch.
                Dim rowbalneg As Label = TryCast(e.Row.Cells(8).Controls(3), Label)
                If rowbalneg.Text <> "1" Then
                    Dim rowbal As Image = TryCast(e.Row.Cells(8).Controls(1), Image)
                    rowbal.Visible = False
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub


    Protected Sub projecttransactionGrd_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles projecttransactionGrd.PageIndexChanging
        ' The new page index must be set before rebinding so that DataBind shows the requested
        ' page.
        projecttransactionGrd.PageIndex = e.NewPageIndex
        lf_FillInvoiceGrid()
    End Sub

End Class
