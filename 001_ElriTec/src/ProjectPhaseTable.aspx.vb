' Code-behind for a page that shows a project's phases as nested grids. On first load it queries
' every phase of the session's project once, caches the table in ViewState, and binds the rows
' without a parent to the top grid. Each grid's row-bound handler then filters that cached table
' by parent_id to bind the grid nested in the row, so deeper levels come from the same table
' without another query.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls.HtmlAnchor

Public Class ProjectPhaseTable
    Inherits System.Web.UI.Page
    Dim _projectId As Guid?
    Dim _clientid As Guid?

    ''' <summary>
    ''' A session whose stored ID differs from the current SessionID gets the expiry message, and
    ''' Response.End stops the page there.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)

        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' If either session value is missing or not a Guid, the exception is swallowed and the
        ' field stays Nothing.
        Try
            _projectId = New Guid(Session("Pid").ToString)
            _clientid = New Guid(Session("clientid").ToString)
        Catch ex As Exception

        End Try
        If Not Page.IsPostBack Then
            lf_fillprojectPhase()
        End If
    End Sub

    ''' <summary>
    ''' Needs lf_fillprojectPhase to have stored "PhaseTable" first. Clone copies only the schema,
    ''' and ImportRow copies each row matching the DataTable.Select filter, so each grid gets its
    ''' own table.
    ''' </summary>
    Private Function ff_GridSource(ByVal pFilter As String) As DataTable
        Dim dr As DataRow()
        Dim dt As New DataTable
        dt = CType(ViewState("PhaseTable"), DataTable).Clone
        dr = CType(ViewState("PhaseTable"), DataTable).Select(pFilter)
        For Each row As DataRow In dr
            dt.ImportRow(row)
        Next
        Return dt
    End Function

    Public Sub lf_fillprojectPhase()
        Try
            Dim sql As String
            ' Single quotes in the id are doubled so they stay inside the SQL string literal.
            sql = "Select * FROM project_phase WHERE project_id = '" & Replace(CStr(Session("pid")), "'", "''") & "'"
            Dim ProjectPhaseTable As DataTable = project_phase.Get_Project_phases(sql)
            If ProjectPhaseTable IsNot Nothing Then
                Me.ViewState.Add("PhaseTable", ProjectPhaseTable)

                Me.ProjectPhaseGrd.DataSource = ff_GridSource("parent_id IS NULL")
                Me.ProjectPhaseGrd.DataBind()
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Names over 20 characters become their first 18 plus "...". The percentage loses its last
    ''' three characters before "%" is added, so "12.50" becomes "12%".
    ''' </summary>
    Protected Sub ProjectPhaseGrd_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles ProjectPhaseGrd.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim phase As Label = TryCast(e.Row.FindControl("phasename"), Label)
            phase.Text = If(phase.Text.Length > 20, phase.Text.Substring(0, 18) & "...", phase.Text)
            Dim percentainvoice As Label = TryCast(e.Row.FindControl("percentagelbl"), Label)
            percentainvoice.Text = If(percentainvoice.Text.Length > 0, percentainvoice.Text.Substring(0, percentainvoice.Text.Length - 3) & "%", percentainvoice.Text)
        End If

        Dim row As GridViewRow = e.Row
        ' Header and footer rows have no DataItem, so only data rows reach the child binding.
        If row.DataItem Is Nothing Then
            Return
        End If
        ' An empty or "1" flag makes the row's amounts read-only and binds its child phases into
        ' the nested grid.
        If e.Row.DataItem("node_has_children") & "" = "" Or e.Row.DataItem("node_has_children") & "" = "1" Then
            CType(e.Row.FindControl("percentInvCompletedtxt"), TextBox).ReadOnly = True
            CType(e.Row.FindControl("invcurrentamunttxt"), TextBox).ReadOnly = True

            Dim ProjectPhaseGrd1 As GridView = DirectCast(row.FindControl("ProjectPhaseGrd1"), GridView)
            ProjectPhaseGrd1.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            ProjectPhaseGrd1.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' The level comes from the last character of the sender's ID. For "ProjectPhaseGrd1", n is
    ''' "1", so the labels are looked up as "l1…" and the child grid as "ProjectPhaseGrd2".
    ''' </summary>
    Protected Sub ProjectPhaseGrdN_RowBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        Dim ProjectPhaseGridN As GridViewRow = e.Row
        If ProjectPhaseGridN.DataItem Is Nothing Then
            Return
        End If
        Dim dx As GridView = CType(sender, GridView)
        Dim pGid As String = dx.ID
        Dim n As String = pGid.Substring(pGid.Length - 1, 1)
        pGid = pGid.Replace(n, n + 1)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim phase As Label = TryCast(e.Row.FindControl("l" & n & "phasename"), Label)
            phase.Text = If(phase.Text.Length > 20, phase.Text.Substring(0, 18) & "...", phase.Text)
            Dim percentainvoice As Label = TryCast(e.Row.FindControl("l" & n & "percentagelbl"), Label)
            percentainvoice.Text = If(percentainvoice.Text.Length > 0, percentainvoice.Text.Substring(0, percentainvoice.Text.Length - 3) & "%", percentainvoice.Text)
        End If
        ' Unlike the top level, only "1" counts as having children here.
        If e.Row.DataItem("node_has_children") & "" = "1" Then
            CType(e.Row.FindControl("l" & n & "percentInvCompletedtxt"), TextBox).ReadOnly = True
            CType(e.Row.FindControl("l" & n & "invcurrentamunttxt"), TextBox).ReadOnly = True

            Dim ProjectPhaseGrd1 As GridView = DirectCast(ProjectPhaseGridN.FindControl(pGid), GridView)
            ProjectPhaseGrd1.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            ProjectPhaseGrd1.DataBind()
        End If

    End Sub

    Private Sub ProjectPhaseGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProjectPhaseGrd.SelectedIndexChanged
        Try
            Dim row As GridViewRow = ProjectPhaseGrd.SelectedRow
            ' If the selected key is not in Guid format, the exception is caught and ignored.
            Dim custid As New Guid(ProjectPhaseGrd.SelectedDataKey.Value.ToString())
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' DBNull becomes 0. Any other value is implicitly converted to Integer.
    ''' </summary>
    Protected Function fixnull(ByVal blnIn As Object) As Integer
        If (IsDBNull(blnIn) = True) Then
            Return 0
        Else
            Return blnIn
        End If
    End Function

End Class
