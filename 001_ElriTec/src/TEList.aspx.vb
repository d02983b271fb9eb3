Imports System.Data.SqlClient

''' <summary>
''' Slip list of the Time &amp; Expense module (TimeExpense/TEList.aspx). It shows the slips of a
''' slip search (requestFromSearch), the cap (flag=C), no cap (flag=N) or expense (flag=R) slips of
''' invoice invid (requestFromInvoice), or else the slips listed in Session("slipsid") (the home
''' screen's list), or the user's own slips when there are none. A row opens the slip in
''' TimeAndExpense.aspx, and the listed slips become the set the slip detail steps through.
''' </summary>
Public Class TEList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The text ends with "FROM ", so callers append the table name and the join, as in gs_SQL +
    ''' " time_expense " + gs_JoinSQL.
    ''' </summary>
    Public Shared gs_SQL As String = "SELECT time_expense.time_expense_id, time_expense.slip_date, time_expense.slip_type_id, time_expense.user_id, " &
        "user_table.clc_user_name, project.project_number, project.project_name, project_phase.phase_name, project_job_code.job_code_name, " &
        "time_expense.description, time_expense.hours, time_expense.total, time_expense.completion_image FROM "
    ''' <summary>Left joins, so slips with no project, phase or job code stay in the list.</summary>
    Public Shared gs_JoinSQL As String = " LEFT OUTER JOIN user_table ON user_table.user_id = time_expense.user_id" &
        " LEFT OUTER JOIN project ON project.project_id = time_expense.project_id" &
        " LEFT OUTER JOIN project_phase ON project_phase.project_phase_id = time_expense.phase_id" &
        " LEFT OUTER JOIN project_job_code ON project_job_code.project_job_code_id = time_expense.job_code_id"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then lf_BindGrid()
    End Sub

    Private Sub lf_BindGrid()
        Try
            If Request.QueryString("requestFromSearch") IsNot Nothing Then
                Search.gf_BindGrid(Me, gridTE, "time_expense", False, String.Empty, gridTE.PageSize)
            Else
                Dim nativeSql As New SQLNative
                Dim strSQL As String = gs_SQL & " time_expense " & gs_JoinSQL
                Dim invoiceId As Guid
                If Request.QueryString("requestFromInvoice") IsNot Nothing AndAlso Guid.TryParse(Request.QueryString("invid"), invoiceId) Then
                    strSQL &= " WHERE time_expense.invoice_id = @invoice_id"
                    nativeSql.AddParameter("@invoice_id", SqlDbType.UniqueIdentifier, invoiceId)
                    Select Case Request.QueryString("flag")
                        Case "C" : strSQL &= " AND time_expense.slip_type_id = 1 AND project_job_code.flag_cap = 1"
                        Case "N" : strSQL &= " AND time_expense.slip_type_id = 1 AND (project_job_code.flag_cap IS NULL OR project_job_code.flag_cap = 0)"
                        Case "R" : strSQL &= " AND time_expense.slip_type_id = 2"
                    End Select
                Else
                    Dim ids As New List(Of String)
                    For Each slipId As String In CStr(Session("slipsid") & "").Split(","c)
                        Dim id As Guid
                        If Guid.TryParse(slipId.Trim.Trim("'"c), id) Then
                            ids.Add("@id" & ids.Count)
                            nativeSql.AddParameter(ids(ids.Count - 1), SqlDbType.UniqueIdentifier, id)
                        End If
                    Next
                    If ids.Count > 0 Then
                        strSQL &= " WHERE time_expense.time_expense_id IN (" & String.Join(",", ids) & ")"
                    Else
                        strSQL &= " WHERE time_expense.user_id = @user_id"
                        nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, Guid.Parse(Session("gs_user_id").ToString))
                    End If
                End If
                gridTE.DataSource = nativeSql.ExecuteSqlDatatable(strSQL & " ORDER BY time_expense.slip_date DESC")
                gridTE.DataBind()
            End If

            Dim dt As DataTable = CType(gridTE.DataSource, DataTable)
            If dt IsNot Nothing Then
                Session("slipsid") = String.Join(",", (From r In dt.AsEnumerable() Select "'" & r("time_expense_id").ToString & "'").ToArray())
                lblTotal.Text = dt.Rows.Count & " slips, " & Val(dt.Compute("Sum(hours)", "slip_type_id = 1").ToString) & " hours, " &
                    AOCulture.gf_ApplyCurrencyFormat(Val(dt.Compute("Sum(total)", String.Empty).ToString))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub gridTE_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gridTE.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes.Add("onclick", "javascript:window.location.href='../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TEDetail&id=" &
                DataBinder.Eval(e.Row.DataItem, "time_expense_id").ToString & "';")
        End If
    End Sub

    Private Sub gridTE_PageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs) Handles gridTE.PageIndexChanging
        gridTE.PageIndex = e.NewPageIndex
        lf_BindGrid()
    End Sub
End Class
