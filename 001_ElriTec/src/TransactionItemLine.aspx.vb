' Shows the item lines of the transaction stored in Session("transObj") in a grid, along with
' their total amount. Page_Load first checks the session and, if it has expired, writes the expiry
' message and ends the response. It then registers hidden fields and tries to read the project and
' client ids from the session. On first load it binds the lines that are not marked deleted. As
' each grid row binds, RowDataBound adds sort tooltips to the header, shortens long notes and
' project names, and replaces transaction type names with two-letter codes.
#Region "Imports"
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region


Partial Public Class TransactionItemLine
    Inherits System.Web.UI.Page
    Private _projectId As Nullable(Of Guid)
    Private _clientid As Nullable(Of Guid)

#Region "Events"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session that does not hold the current SessionID under "ID" is treated as timed out.
        ' Response.End stops the request, so nothing after it runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
            Exit Sub
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' A missing key (ToString on Nothing) or a malformed Guid throws here. The error is
        ' swallowed, so either field can stay Nothing.
        Try
            _projectId = New Guid(Session("Pid").ToString())
            _clientid = New Guid(Session("clientid").ToString())

        Catch ex As Exception

        End Try

        ' The item lines of the transaction being edited (Session("transObj")), but not the ones taken off.
        Dim trans As Transaction = TryCast(Session("transObj"), Transaction)
        ' Binding happens only on first load. On postback the grid keeps what it rebuilds from
        ' view state.
        If trans IsNot Nothing AndAlso Not IsPostBack Then
            Dim items = trans.TransactionItems.Where(Function(t) t.State <> BoState.Deleted).ToList()
            transItemDetailGrd.DataSource = items
            transItemDetailGrd.DataBind()
            ' A missing amount counts as 0. For example, lines of 10.5, Nothing and 4 total 14.5,
            ' which N2 shows as "14.50", with separators set by the current culture.
            amountappliedTxt.Text = items.Sum(Function(t) t.amount.GetValueOrDefault).ToString("N2")
        End If

    End Sub


    Protected Sub transItemDetailGrd_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles transItemDetailGrd.RowDataBound
        'used to enable client-side column sorting
        If e.Row.RowType = DataControlRowType.Header Then
            For i As Integer = 0 To transItemDetailGrd.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & transItemDetailGrd.Columns(i).HeaderText
            Next
        End If
        ' Any error in a single row is swallowed, so one bad row does not stop the rest of the
        ' grid from binding.
        Try
            If e.Row.RowType = DataControlRowType.DataRow Then
                Dim notesLbl As Label = TryCast(e.Row.FindControl("notesLbl"), Label)
                If notesLbl IsNot Nothing Then
                    ' Notes longer than 100 characters are cut to 98 characters plus "...". A
                    ' 150-character note therefore shows as 101 characters.
                    notesLbl.Text = If(notesLbl.Text.Length > 100, notesLbl.Text.Substring(0, 98) + "...", notesLbl.Text)
                End If
                Dim projnameLbl As Label = TryCast(e.Row.FindControl("projectnameLbl"), Label)
                If projnameLbl IsNot Nothing Then
                    ' Names longer than 25 characters become 22 characters plus "...", which is
                    ' exactly 25 characters.
                    projnameLbl.Text = If(projnameLbl.Text.Length > 25, projnameLbl.Text.Substring(0, 22) + "...", projnameLbl.Text)
                End If
                Dim transtypeLbl As Label = TryCast(e.Row.FindControl("transtypeLbl"), Label)
                If transtypeLbl IsNot Nothing Then
                    ' Any type not listed below keeps its full text.
                    Select Case transtypeLbl.Text
                        Case "Payment"
                            transtypeLbl.Text = "DB"
                        Case "Credit"
                            transtypeLbl.Text = "CR"
                        Case "Refund"
                            transtypeLbl.Text = "RF"
                        Case "Retainer"
                            transtypeLbl.Text = "RT"
                        Case "Overpayment"
                            transtypeLbl.Text = "OP"
                    End Select
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub


#End Region

End Class
