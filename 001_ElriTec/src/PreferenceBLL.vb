Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Public Class PreferenceBLL
    ''' <summary>
    ''' Loads every task of one task type and rolls sub-task budget hours up into their parents in
    ''' memory. It then writes each task's budget_hours back one row at a time. Any exception ends
    ''' the run and is passed to the caller, and rows already written stay written.
    ''' </summary>
    Public Shared Sub fp_RecalcTasks(ByVal id As String)
        Dim dtTasks As New DataTable
        Dim selectQuery As String
        ' Doubling single quotes keeps the id inside the string literal.
        selectQuery = "SELECT * from pref_task where pref_task.pref_task_type_id='" & Replace(id, "'", "''") & "'"

        Try
            Dim cn As SqlConnection = CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection)
            dtTasks = gf_GetDataTable2(cn, selectQuery)
            Dim foundParentTasks As DataRow()
            foundParentTasks = dtTasks.Select("parent_id IS NOT NULL")
            If foundParentTasks.Length > 0 Then
                For Each _tR As DataRow In foundParentTasks
                    ' Runs once per child row, so a parent with several children is recomputed
                    ' several times. Each pass gives the same sum.
                    fp_RecalcTaskParents(_tR("parent_id").ToString(), dtTasks)
                Next
            End If
            Dim TaskBLL As pref_task

            For Each tR As DataRow In dtTasks.Rows
                TaskBLL = New pref_task

                ' A null or non-numeric budget, including a parent whose children all lack hours,
                ' is written as 0.
                If IsNumeric(tR("budget_hours").ToString()) Then
                    TaskBLL.budget_hours = CDbl(tR("budget_hours"))
                Else
                    TaskBLL.budget_hours = 0.0
                End If

                TaskBLL.Update_pref_task(tR("pref_task_id"))
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Sets the row pPTId to the sum of its direct children's non-null budget_hours, then repeats
    ''' for its parent. For example, children with 3 and 5 hours give the parent 8. Recursion stops
    ''' at a row with an empty parent_id, or at an id not in the table.
    ''' </summary>
    Private Shared Sub fp_RecalcTaskParents(ByVal pPTId As String, ByRef _dtTask As DataTable)
        Try
            Dim foundRows As DataRow()
            foundRows = _dtTask.Select("pref_task_id = '" & pPTId & "'")

            If foundRows.Length > 0 Then

                Dim ParentTask As DataRow = _dtTask.Select("pref_task_id = '" & foundRows(0).Item("pref_task_id").ToString() & "'")(0)
                ' When no child has hours, Compute returns DBNull and the parent's hours become
                ' null.
                ParentTask("budget_hours") = _dtTask.Compute("SUM(budget_hours)", "budget_hours IS NOT NULL AND parent_id = '" & foundRows(0).Item("pref_task_id").ToString() & "'")

                If foundRows(0).Item("parent_id").ToString <> "" Then
                    fp_RecalcTaskParents(foundRows(0).Item("parent_id").ToString, _dtTask)

                End If


            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
