Imports System.Data
Imports System.Data.SqlClient
Imports System.Web


''' <summary>
''' Holds one project_task row as private fields with plain properties. It also has shared helpers
''' that query or recalculate tasks, and instance methods that insert, update and delete rows. Those
''' methods use either the session connection "cnGlobal" or a SQLNative proxy.
''' </summary>
Public Class project_task
    ''' <summary>
    ''' Row key. Insert_project_task writes it only when it is not Guid.Empty, so an unset id leaves
    ''' the column to the database default.
    ''' </summary>
    Private _project_task_id As System.Guid
    Private _task_comment As String
    Private _completed_by_id As System.Guid
    Private _pref_task_id As System.Guid
    Private _phase_id As System.Guid
    Private _project_id As System.Guid
    Private _sort_order As Short
    Private _shuffle As Short
    Private _status As String
    Private _task As String
    Private _ol_client_id As Short
    Private _parent_id As System.Guid
    Private _project_task_type_id As System.Guid
    ''' <summary>
    ''' Nothing means "never set", so Insert_project_task and Update_project_task skip the column.
    ''' After the property setter runs it holds a value, even 0, and is written.
    ''' </summary>
    Private _budget_hours As System.Nullable(Of Double)
    Private _budget_amount As System.Nullable(Of Double)
    Private _clc_actual_amount As Double
    Private _clc_actual_hours As Double
    Private _clc_actual_start_date As Date
    Private _clc_actual_complete_date As Date
    Private _budget_start_date As Date
    Private _budget_complete_date As Date
    Private _dependency_task_id As System.Guid
    Private _dependency_type_id As System.Guid
    Private _dependency_offset_hrs As Double
    Private _clc_variance_start_date As Double
    Private _clc_variance_complete_date As Double
    Private _clc_variance_amount As Double
    Private _clc_variance_hours As Double
    Private _clc_percent_complete_actual As Double
    Private _create_date As Date
    Private _created_by_id As System.Guid
    Private _modify_date As Date
    Private _modified_by_id As System.Guid
    Private _node_expanded As Short
    Private _node_has_children As Short
    Private _node_is_parent As Short
    Private _node_last_child As Short
    Private _clc_node_symbol As String
    Private _clc_node_type As Short
    ''' <summary>
    ''' Same "Nothing means unset" rule as the budget nullables; only a set value reaches the
    ''' database.
    ''' </summary>
    Private _percent_complete_estimated As System.Nullable(Of Double)
    ''' <summary>
    ''' This field, the adapter and the command builder are replaced on every Insert_project_task or
    ''' Update_project_task call, so they only reflect the last call.
    ''' </summary>
    Private _ds_project_task As DataSet
    Private _da_project_task As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Property project_task_id() As System.Guid
        Get
            Return _project_task_id
        End Get
        Set(ByVal value As System.Guid)
            _project_task_id = value
        End Set
    End Property

    Public Property task_comment() As String
        Get
            Return _task_comment
        End Get
        Set(ByVal value As String)
            _task_comment = value
        End Set
    End Property

    Public Property completed_by_id() As System.Guid
        Get
            Return _completed_by_id
        End Get
        Set(ByVal value As System.Guid)
            _completed_by_id = value
        End Set
    End Property

    Public Property pref_task_id() As System.Guid
        Get
            Return _pref_task_id
        End Get
        Set(ByVal value As System.Guid)
            _pref_task_id = value
        End Set
    End Property

    Public Property phase_id() As System.Guid
        Get
            Return _phase_id
        End Get
        Set(ByVal value As System.Guid)
            _phase_id = value
        End Set
    End Property

    Public Property project_id() As System.Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As System.Guid)
            _project_id = value
        End Set
    End Property

    Public Property sort_order() As Short
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Short)
            _sort_order = value
        End Set
    End Property

    Public Property shuffle() As Short
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Short)
            _shuffle = value
        End Set
    End Property

    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

    Public Property task() As String
        Get
            Return _task
        End Get
        Set(ByVal value As String)
            _task = value
        End Set
    End Property

    Public Property ol_client_id() As Short
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Short)
            _ol_client_id = value
        End Set
    End Property

    Public Property parent_id() As System.Guid
        Get
            Return _parent_id
        End Get
        Set(ByVal value As System.Guid)
            _parent_id = value
        End Set
    End Property

    Public Property project_task_type_id() As System.Guid
        Get
            Return _project_task_type_id
        End Get
        Set(ByVal value As System.Guid)
            _project_task_type_id = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reports 0 for an unset value through GetValueOrDefault. Assigning any Double,
    ''' including 0.0, marks the column to be written.
    ''' </summary>
    Public Property budget_hours() As Double
        Get
            Return _budget_hours.GetValueOrDefault()
        End Get
        Set(ByVal value As Double)
            _budget_hours = value
        End Set
    End Property

    ''' <summary>
    ''' The setter always gives the nullable a value, so a later Insert_project_task or
    ''' Update_project_task writes budget_amount.
    ''' </summary>
    Public Property budget_amount() As Double
        Get
            Return _budget_amount
        End Get
        Set(ByVal value As Double)
            _budget_amount = value
        End Set
    End Property

    Public Property clc_actual_amount() As Double
        Get
            Return _clc_actual_amount
        End Get
        Set(ByVal value As Double)
            _clc_actual_amount = value
        End Set
    End Property

    Public Property clc_actual_hours() As Double
        Get
            Return _clc_actual_hours
        End Get
        Set(ByVal value As Double)
            _clc_actual_hours = value
        End Set
    End Property

    Public Property clc_actual_start_date() As Date
        Get
            Return _clc_actual_start_date
        End Get
        Set(ByVal value As Date)
            _clc_actual_start_date = value
        End Set
    End Property

    Public Property clc_actual_complete_date() As Date
        Get
            Return _clc_actual_complete_date
        End Get
        Set(ByVal value As Date)
            _clc_actual_complete_date = value
        End Set
    End Property

    Public Property budget_start_date() As Date
        Get
            Return _budget_start_date
        End Get
        Set(ByVal value As Date)
            _budget_start_date = value
        End Set
    End Property

    Public Property budget_complete_date() As Date
        Get
            Return _budget_complete_date
        End Get
        Set(ByVal value As Date)
            _budget_complete_date = value
        End Set
    End Property

    Public Property dependency_task_id() As System.Guid
        Get
            Return _dependency_task_id
        End Get
        Set(ByVal value As System.Guid)
            _dependency_task_id = value
        End Set
    End Property

    Public Property dependency_type_id() As System.Guid
        Get
            Return _dependency_type_id
        End Get
        Set(ByVal value As System.Guid)
            _dependency_type_id = value
        End Set
    End Property

    Public Property dependency_offset_hrs() As Double
        Get
            Return _dependency_offset_hrs
        End Get
        Set(ByVal value As Double)
            _dependency_offset_hrs = value
        End Set
    End Property

    Public Property clc_variance_start_date() As Double
        Get
            Return _clc_variance_start_date
        End Get
        Set(ByVal value As Double)
            _clc_variance_start_date = value
        End Set
    End Property

    Public Property clc_variance_complete_date() As Double
        Get
            Return _clc_variance_complete_date
        End Get
        Set(ByVal value As Double)
            _clc_variance_complete_date = value
        End Set
    End Property

    Public Property clc_variance_amount() As Double
        Get
            Return _clc_variance_amount
        End Get
        Set(ByVal value As Double)
            _clc_variance_amount = value
        End Set
    End Property

    Public Property clc_variance_hours() As Double
        Get
            Return _clc_variance_hours
        End Get
        Set(ByVal value As Double)
            _clc_variance_hours = value
        End Set
    End Property

    Public Property clc_percent_complete_actual() As Double
        Get
            Return _clc_percent_complete_actual
        End Get
        Set(ByVal value As Double)
            _clc_percent_complete_actual = value
        End Set
    End Property

    Public Property create_date() As Date
        Get
            Return _create_date
        End Get
        Set(ByVal value As Date)
            _create_date = value
        End Set
    End Property

    Public Property created_by_id() As System.Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal value As System.Guid)
            _created_by_id = value
        End Set
    End Property

    Public Property modify_date() As Date
        Get
            Return _modify_date
        End Get
        Set(ByVal value As Date)
            _modify_date = value
        End Set
    End Property

    Public Property modified_by_id() As System.Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal value As System.Guid)
            _modified_by_id = value
        End Set
    End Property

    Public Property node_expanded() As Short
        Get
            Return _node_expanded
        End Get
        Set(ByVal value As Short)
            _node_expanded = value
        End Set
    End Property

    Public Property node_has_children() As Short
        Get
            Return _node_has_children
        End Get
        Set(ByVal value As Short)
            _node_has_children = value
        End Set
    End Property

    Public Property node_is_parent() As Short
        Get
            Return _node_is_parent
        End Get
        Set(ByVal value As Short)
            _node_is_parent = value
        End Set
    End Property

    Public Property node_last_child() As Short
        Get
            Return _node_last_child
        End Get
        Set(ByVal value As Short)
            _node_last_child = value
        End Set
    End Property

    Public Property clc_node_symbol() As String
        Get
            Return _clc_node_symbol
        End Get
        Set(ByVal value As String)
            _clc_node_symbol = value
        End Set
    End Property

    Public Property clc_node_type() As Short
        Get
            Return _clc_node_type
        End Get
        Set(ByVal value As Short)
            _clc_node_type = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning through this setter gives the nullable a value, so Update_project_task writes
    ''' percent_complete_estimated.
    ''' </summary>
    Public Property percent_complete_estimated() As Double
        Get
            Return _percent_complete_estimated
        End Get
        Set(ByVal value As Double)
            _percent_complete_estimated = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a DataTable with columns text, value and haschild for a list control, in one of
    ''' three modes. Two modes list tasks of the phase; the third lists task types of the phase. In
    ''' the task modes, value is the task id text with "_1" appended when node_has_children = 1, so
    ''' the value alone marks rows that have children.
    ''' </summary>
    Public Shared Function gf_getProjectTaskForAjaxList(project_phase_id As Guid, Optional gettask As Boolean = False, Optional task_type_id As Guid? = Nothing, Optional isparent As Boolean = False) As DataTable
        Dim proxy As New SQLNative
        Using cnLocal As New SqlConnection(proxy.ConnectionString)

            ' A new connection starts closed, so this always opens it. The Using block closes it
            ' on exit.
            If cnLocal.State <> ConnectionState.Open Then
                cnLocal.Open()
            End If

            Dim da As SqlDataAdapter
            Dim cmdSelect As SqlCommand = cnLocal.CreateCommand
            ' Both gettask and a task_type_id value are needed to list tasks. Otherwise the
            ' task-type list below is returned.
            If gettask AndAlso task_type_id.HasValue Then
                ' In this mode task_type_id is compared to parent_id, so it carries a parent task
                ' id. The query returns that task's children in the phase without filtering on
                ' status.
                If isparent Then
                    With cmdSelect
                        .CommandText = " select task as text,convert(varchar(50),project_task_id ) + case when node_has_children =1 then '_1'else''end as value , isnull(node_has_children,0) haschild  from project_task where  parent_id=@project_task_type_id and phase_id=@phase_id  order by sort_order, task "
                        .CommandType = CommandType.Text
                        .Transaction = Nothing
                        .Parameters.Clear()

                        .Parameters.Add(New SqlParameter("@phase_id", System.Data.SqlDbType.UniqueIdentifier)).Value = project_phase_id
                        .Parameters.Add(New SqlParameter("@project_task_type_id", System.Data.SqlDbType.UniqueIdentifier)).Value = task_type_id
                    End With

                Else
                    ' Lists top-level tasks (parent_id is null) of the given type. UPPER makes the
                    ' exclusion of completed and not-applicable tasks ignore case.
                    With cmdSelect
                        .CommandText = " select task as text,convert(varchar(50),project_task_id ) + case when node_has_children =1 then '_1'else''end as value , isnull(node_has_children,0) haschild  from project_task where  project_task_type_id=@project_task_type_id and phase_id=@phase_id  and parent_id is null and upper(status) not in('COMPLETED' ,'NOT APPLICABLE')  order by  sort_order, task "
                        .CommandType = CommandType.Text
                        .Transaction = Nothing
                        .Parameters.Clear()

                        .Parameters.Add(New SqlParameter("@phase_id", System.Data.SqlDbType.UniqueIdentifier)).Value = project_phase_id
                        .Parameters.Add(New SqlParameter("@project_task_type_id", System.Data.SqlDbType.UniqueIdentifier)).Value = task_type_id
                    End With
                End If
            Else
                ' Lists task types of the phase that have at least one open task with ol_client_id
                ' = 1, ordered by description. The left join yields childcount 1 for any type with
                ' an open task in the phase, so every row that passes the IN filter gets haschild
                ' = 1.
                With cmdSelect
                    .CommandText = "SELECT 		PTT.description as text, PTT.project_task_type_id as  value, pt.childcount as haschild	FROM 	project_task_type PTT 	left join (select 1 as childcount,project_task_type_id from project_task pt  where  pt.phase_id=@project_phase_id and upper(pt.status) not in('COMPLETED','NOT APPLICABLE')  group by project_task_type_id   )as pt on pt.project_task_type_id=ptt.project_task_type_id  WHERE	PTT.project_phase_id = @project_phase_id AND  PTT.project_task_type_id IN (  SELECT PT.project_task_type_id FROM project_task PT WHERE  PT.ol_client_id = 1 AND PT.phase_id = @project_phase_id 	 AND UPPER( PT.status) not in('COMPLETED','NOT APPLICABLE')) order by PTT.description "
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Clear()

                    .Parameters.Add(New SqlParameter("@project_phase_id", System.Data.SqlDbType.UniqueIdentifier)).Value = project_phase_id

                End With
            End If


            ' The connection is already open, so Fill leaves it open and the Using block disposes
            ' it after the return.
            Dim tView As New DataTable("projectTaskForAjaxList")
            da = New SqlDataAdapter(cmdSelect)
            da.Fill(tView)


            Return tView
        End Using


    End Function


    ''' <summary>
    ''' Cycles statuses Pending → Completed → Not Applicable → Pending. Matching is case-sensitive,
    ''' so Nothing, "" or "pending" all map to "Pending".
    ''' </summary>
    Public Shared Function gf_GetNextTaskStatus(ByVal pOldStatus As String) As String
        Select Case pOldStatus
            Case "Completed"
                Return "Not Applicable"

            Case "Pending"
                Return "Completed"

            Case Else
                Return "Pending"
        End Select
    End Function

    ''' <summary>
    ''' id is a phase id. Loads every task of the phase, rolls leaf budgets up into their ancestors
    ''' in memory, then writes each parent row's budgets back through Update_project_task.
    ''' </summary>
    Public Shared Sub fp_RecalcTasks(ByVal id As String)
        Dim dtTask As New DataTable
        Try
            ' Doubling single quotes keeps the id inside its SQL string literal.
            Dim tQuery As String = _
                "SELECT * " & _
                "from project_task " & _
                "where project_task.phase_id='" & Replace(id, "'", "''") & "'"
            ' Needs a live HttpContext with a session holding "cnGlobal"; outside a web request
            ' Current is Nothing.
            Dim cn As SqlConnection = Global.System.Web.HttpContext.Current.Session("cnGlobal")
            dtTask = gf_GetDataTable2(cn, tQuery)
            ' Leaf rows are those with node_has_children null or 0 that have a parent. Each leaf
            ' walks its whole ancestor chain, so a parent with several leaves is summed again once
            ' per leaf.
            Dim drs As DataRow() = dtTask.Select("(node_has_children IS NULL OR node_has_children = 0) AND parent_id IS NOT NULL")
            If drs.Length > 0 Then
                For Each dr As DataRow In drs
                    fp_RecalcTaskParents(dr("parent_id").ToString(), dtTask)
                Next
            End If

            ' Only rows with children are written back; their budget columns now hold the
            ' in-memory sums.
            For Each dr As DataRow In dtTask.Rows
                If (dr("node_has_children").ToString = "0" Or dr("node_has_children").ToString = "") Then ' could have been updated from auto-recalc above
                Else
                    ' A fresh instance leaves status, task, type and the other fields unset, so
                    ' Update_project_task skips them. node_expanded is 0 here, so the column is
                    ' reset to 0.
                    Dim pt As New project_task

                    ' DBNull turns into "" through ToString, which is not numeric, so a null sum
                    ' becomes 0.0. It is still written, because setting the property gives the
                    ' nullable a value.
                    If IsNumeric(dr("budget_hours").ToString) Then
                        pt.budget_hours = CType(dr("budget_hours"), Double)
                    Else
                        pt.budget_hours = 0.0
                    End If

                    If IsNumeric(dr("budget_amount").ToString) Then
                        pt.budget_amount = CType(dr("budget_amount"), Double)
                    Else
                        pt.budget_amount = 0.0
                    End If

                    ' Update_project_task sets budget_start_date to NULL when the field is unset,
                    ' so copying it here keeps an existing start date. A null start date stays
                    ' null.
                    If Not IsDBNull(dr("budget_start_date")) Then pt.budget_start_date = CType(dr("budget_start_date"), Date)

                    ' The row's project_task_id picks which database row Update_project_task loads
                    ' and saves.
                    pt.Update_project_task(dr("project_task_id"))

                End If
            Next
        Catch ex As Exception
            ' Rethrows with the original stack; no cleanup is needed since nothing here is opened.
            Throw

        End Try

    End Sub
    ''' <summary>
    ''' Sets the row pPTId's budget_hours and budget_amount to the sums over its direct children in
    ''' _dtTask, ignoring null children. It then recurses to that row's parent until a row has an
    ''' empty parent_id. Example: children of 2.5, 4 and null hours give the parent 6.5.
    ''' </summary>
    Private Shared Sub fp_RecalcTaskParents(ByVal pPTId As String, ByRef _dtTask As DataTable)
        Try
            ' An id not found in the phase table returns no rows, which ends the walk.
            Dim drs As DataRow() = _dtTask.Select("project_task_id = '" & pPTId & "'")
            If drs.Length > 0 Then
                ' The parent is updated from children that are already refreshed on this path.
                ' Other subtrees are refreshed when their own leaves walk up, which sums this row
                ' again.
                _dtTask.Select("project_task_id = '" & drs(0)("project_task_id").ToString() & "'")(0)("budget_hours") = _dtTask.Compute("SUM(budget_hours)", "budget_hours IS NOT NULL AND parent_id = '" & drs(0)("project_task_id").ToString() & "'")
                _dtTask.Select("project_task_id = '" & drs(0)("project_task_id").ToString() & "'")(0)("budget_amount") = _dtTask.Compute("SUM(budget_amount)", "budget_amount IS NOT NULL AND parent_id = '" & drs(0)("project_task_id").ToString() & "'")
                If drs(0)("parent_id").ToString() <> "" Then
                    fp_RecalcTaskParents(drs(0)("parent_id").ToString(), _dtTask)
                Else
                    Exit Sub

                End If

            End If
        Catch ex As Exception
            ' Any error ends the walk quietly, keeping whatever sums were already written into the
            ' table.
            Exit Sub

        End Try
    End Sub
    ''' <summary>
    ''' Inserts a new project_task record based on other properties of this entity
    ''' </summary>
    Public Function Insert_project_task() As Boolean
        ' "WHERE 1=2" returns no rows but gives the adapter the table's column layout.
        ' SqlCommandBuilder can then generate the INSERT from it.
        _da_project_task = New SqlDataAdapter("SELECT * FROM project_task WHERE 1=2;", CType(Global.System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_task = New DataSet

        _da_project_task.Fill(_ds_project_task)
        _cmdBuilder = New SqlCommandBuilder(_da_project_task)

        Dim dr As DataRow = _ds_project_task.Tables(0).NewRow

        dr.BeginEdit()

        ' Left at their defaults (Date default and Guid.Empty), these act as "unset" markers: a
        ' field equal to them is not copied.
        Dim tempDate As Date
        Dim tempGuid As System.Guid

        ' Each field is copied only when it differs from its type's default, so unset columns take
        ' the database default or NULL. For a String, <> Nothing in VB compares against "", so an
        ' empty string is also skipped. For numbers, <> Nothing means <> 0, so a sort_order of 0
        ' is never written.
        If _project_task_id <> tempGuid Then dr("project_task_id") = _project_task_id
        If _task_comment IsNot Nothing Then dr("task_comment") = _task_comment
        If _completed_by_id <> tempGuid Then dr("completed_by_id") = _completed_by_id
        If _pref_task_id <> tempGuid Then dr("pref_task_id") = _pref_task_id
        If _phase_id <> tempGuid Then dr("phase_id") = phase_id
        If _project_id <> tempGuid Then dr("project_id") = _project_id
        If _sort_order <> 0 Then dr("sort_order") = _sort_order
        If _shuffle <> 0 Then dr("shuffle") = _shuffle
        If _status <> Nothing Then dr("status") = _status
        If _task <> Nothing Then dr("task") = _task
        If _ol_client_id <> Nothing Then dr("ol_client_id") = _ol_client_id
        If _parent_id <> tempGuid Then dr("parent_id") = _parent_id
        If _project_task_type_id <> tempGuid Then dr("project_task_type_id") = _project_task_type_id
        If _budget_hours IsNot Nothing Then dr("budget_hours") = _budget_hours
        If _budget_amount IsNot Nothing Then dr("budget_amount") = _budget_amount
        If _clc_actual_amount <> Nothing Then dr("clc_actual_amount") = _clc_actual_amount
        If _clc_actual_hours <> Nothing Then dr("clc_actual_hours") = _clc_actual_hours
        If _clc_actual_start_date <> tempDate Then dr("clc_actual_start_date") = _clc_actual_start_date
        If _clc_actual_complete_date <> tempDate Then dr("clc_actual_complete_date") = _clc_actual_complete_date
        If _budget_start_date <> tempDate Then dr("budget_start_date") = _budget_start_date
        If _budget_complete_date <> tempDate Then dr("budget_complete_date") = _budget_complete_date
        If _dependency_task_id <> tempGuid Then dr("dependency_task_id") = _dependency_task_id
        If _dependency_type_id <> tempGuid Then dr("dependency_type_id") = _dependency_type_id
        If _dependency_offset_hrs <> Nothing Then dr("dependency_offset_hrs") = _dependency_offset_hrs
        If _clc_variance_start_date <> Nothing Then dr("clc_variance_start_date") = _clc_variance_start_date
        If _clc_variance_complete_date <> Nothing Then dr("clc_variance_complete_date") = _clc_variance_complete_date
        If _clc_variance_amount <> Nothing Then dr("clc_variance_amount") = _clc_variance_amount
        If _clc_variance_hours <> Nothing Then dr("clc_variance_hours") = _clc_variance_hours
        If _clc_percent_complete_actual <> Nothing Then dr("clc_percent_complete_actual") = _clc_percent_complete_actual
        If _create_date <> tempDate Then dr("create_date") = _create_date
        If _created_by_id <> tempGuid Then dr("created_by_id") = _created_by_id
        If _modify_date <> tempDate Then dr("modify_date") = _modify_date
        If _modified_by_id <> tempGuid Then dr("modified_by_id") = _modified_by_id
        If _node_expanded <> Nothing Then dr("node_expanded") = _node_expanded
        If _node_has_children <> Nothing Then dr("node_has_children") = _node_has_children
        If _node_is_parent <> Nothing Then dr("node_is_parent") = _node_is_parent
        If _node_last_child <> Nothing Then dr("node_last_child") = _node_last_child
        If _clc_node_symbol <> Nothing Then dr("clc_node_symbol") = _clc_node_symbol
        If _clc_node_type <> Nothing Then dr("clc_node_type") = _clc_node_type
        If _percent_complete_estimated IsNot Nothing Then dr("percent_complete_estimated") = _percent_complete_estimated

        dr.EndEdit()

        _ds_project_task.Tables(0).Rows.Add(dr)
        ' Runs the builder's INSERT for the one added row. The method returns True whenever no
        ' exception is raised.
        _da_project_task.Update(_ds_project_task)


        Return True
    End Function

    ''' <summary>
    ''' Updates an existing project_task record with the property values of this entity
    ''' </summary>
    Public Function Update_project_task(ByVal p_id As System.Guid)
        _da_project_task = New SqlDataAdapter("SELECT * FROM project_task WHERE project_task_id = '" + p_id.ToString + "';", CType(Global.System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_task = New DataSet
        _da_project_task.Fill(_ds_project_task)
        _cmdBuilder = New SqlCommandBuilder(_da_project_task)
        ' No matching row means nothing to update; the caller gets False and no SQL write happens.
        If _ds_project_task.Tables(0).Rows.Count = 0 Then Return False ' probably a delete
        Dim dr As DataRow = _ds_project_task.Tables(0).Rows(0)
        dr.BeginEdit()
        Dim tempDate As Date
        Dim tempGuid As System.Guid

        If project_task_type_id <> tempGuid Then dr("project_task_type_id") = _project_task_type_id
        If _task <> Nothing Then dr("task") = _task
        ' Unlike most columns, an unset budget_start_date clears the stored value to NULL. Callers
        ' that want to keep it must set the property first.
        If _budget_start_date <> tempDate Then dr("budget_start_date") = _budget_start_date Else dr("budget_start_date") = DBNull.Value
        ' An unset budget_complete_date keeps the stored value.
        If _budget_complete_date <> tempDate Then dr("budget_complete_date") = _budget_complete_date Else dr("budget_complete_date") = dr("budget_complete_date")
        If _budget_hours IsNot Nothing Then dr("budget_hours") = _budget_hours
        If _task_comment IsNot Nothing Then dr("task_comment") = _task_comment
        If _budget_amount IsNot Nothing Then dr("budget_amount") = _budget_amount
        ' An unset nullable boxes to Nothing, which IsNumeric rejects, so the column is written
        ' only when a value was set.
        If IsNumeric(_percent_complete_estimated) Then dr("percent_complete_estimated") = _percent_complete_estimated
        If _status <> Nothing Then dr("status") = _status
        If _completed_by_id <> tempGuid Then dr("completed_by_id") = _completed_by_id
        If _node_has_children <> Nothing Then dr("node_has_children") = _node_has_children
        ' node_expanded is always written, so an instance that never set it stores 0.
        If _node_expanded = 0 Then dr("node_expanded") = 0 Else dr("node_expanded") = _node_expanded

        dr.EndEdit()

        ' The builder's UPDATE matches on the row's original values. If the row changed in the
        ' database after the Fill above, the adapter raises DBConcurrencyException.
        _da_project_task.Update(_ds_project_task)

        Return True
    End Function
    ''' <summary>
    ''' Only reads: sums budget_hours and clc_actual_hours over the direct children of parentTaskId.
    ''' Returns a two-element array, [0] = budget sum and [1] = actual sum. Null or non-numeric
    ''' values are skipped, so children with 3, null and 2 budget hours give 5.
    ''' </summary>
    Public Function UpdateParentTask(ByVal parentTaskId As System.Guid) As Double()
        Dim reader As SqlDataReader
        Dim SqlQuery As String

        Dim proxy As SQLNative

        Dim budgetHours As Double = 0
        Dim clcActualHour As Double = 0
        proxy = New SQLNative
        SqlQuery = "SELECT project_task.task, project_task.budget_hours, project_task.clc_actual_hours from project_task where project_task.parent_id='" + parentTaskId.ToString + "';"

        reader = proxy.ExecuteSqlReader(SqlQuery)

        If reader.HasRows = True Then
            While reader.Read = True
                If IsNumeric(reader("budget_hours")) Then
                    budgetHours = budgetHours + Double.Parse(CStr(reader("budget_hours")))
                End If
                If IsNumeric(reader("clc_actual_hours")) Then
                    clcActualHour = clcActualHour + Double.Parse(CStr(reader("clc_actual_hours")))
                End If
            End While
        End If
        reader.Close()
        ' In VB, (1) is the upper bound, so the array has two elements.
        Dim retVar(1) As Double
        retVar(0) = budgetHours
        retVar(1) = clcActualHour
        Return retVar
    End Function
    ''' <summary>
    ''' Deletes a project_task record from the DB against the sent ProjectTaskId and all subTasks 
    ''' and budget_hours field of its parent task
    ''' </summary>
    Public Function Delete_project_task(ByVal p_id As System.Guid) As Boolean
        Dim nt As New SQLNative
        Dim parentTaskId As Object ' Guid

        ' When the task has no parent the subquery yields only NULL, so no row is updated.
        Dim sql As String =
            "UPDATE project_task SET project_task.budget_hours = '0' " & _
            "WHERE project_task_id IN (SELECT parent_id FROM project_task  WHERE project_task_id='" & p_id.ToString & "');"
        nt.ExecuteSql(sql, False)

        sql = "SELECT parent_id FROM project_task WHERE project_task_id = '" & p_id.ToString & "';"
        parentTaskId = nt.ExecuteScalar(sql)
        ' Appending "" turns a DBNull parent_id into an empty string, so top-level tasks skip the
        ' parent handling.
        If Not parentTaskId Is Nothing AndAlso (parentTaskId.ToString & "") <> "" Then
            sql = "SELECT COUNT(project_task_id) FROM project_task WHERE parent_id = '" & parentTaskId.ToString & "';"
            Dim result As String = nt.ExecuteScalar(sql).ToString
            ' The count still includes the task being deleted, so 1 means it is the parent's last
            ' child. The parent then loses its child flag and becomes 'Not Applicable'.
            If CType(result, Double) = 1 Then
                sql = "UPDATE project_task SET node_has_children = 0, status = 'Not Applicable' WHERE project_task_id = '" & parentTaskId.ToString & "';"
                nt.ExecuteSql(sql, False)
            End If

        End If
        ' The recursive CTE starts from direct children and repeatedly joins on parent_id to
        ' collect grandchildren and deeper levels. All of them are deleted in one statement,
        ' before the task itself.
        sql = "WITH sub_tasks AS (SELECT project_task_id FROM project_task WHERE parent_id = '" & p_id.ToString & "' " & _
              "UNION ALL SELECT pt.project_task_id FROM project_task pt INNER JOIN sub_tasks st ON pt.parent_id = st.project_task_id) " & _
              "DELETE FROM project_task WHERE project_task_id IN (SELECT project_task_id FROM sub_tasks);"
        nt.ExecuteSql(sql, False)

        sql = "DELETE FROM project_task WHERE project_task_id = '" & p_id.ToString & "';"
        Return nt.ExecuteSql(sql, False)

    End Function

    ''' <summary>
    ''' Deletes all project_task records and project_task_type records for a specific phase id
    ''' </summary>
    Public Function Delete_project_phase_tasks(ByVal p_id As System.Guid) As Boolean
        Dim nt As New SQLNative

        Dim sql As String = "DELETE FROM project_task WHERE phase_id = '" & p_id.ToString & "';"
        nt.ExecuteSql(sql, False)

        sql = "DELETE FROM project_task_type WHERE project_phase_id = '" & p_id.ToString & "';"
        Return nt.ExecuteSql(sql, False)

    End Function

    ''' <summary>
    ''' Checks if a given task status match with its parent task or not, and updates it as per the required sub/parent tasks status
    ''' </summary>
    ''' <param name="pTaskId">taskIs whose status to check and update in the database as per required </param>
    Public Sub UpdateTaskStatus(ByVal pTaskId As String)

        ' Initialization

        Dim reader As SqlDataReader
        ' Stays Nothing unless the task exists and has a parent. In VB, Nothing = String.Empty is
        ' True, so the check below then exits.
        Dim parentTaskId As String
        Dim mStatus As String
        Dim tSql As String
        Dim proxy As New SQLNative

        ' Logic of this function 

        '-> Get the parent id of this given task, and sub task's status if any
        '-> this task is checked for not-matching status with all sibling tasks, if one or more tasks found with different status, recur on parent task and exit, else update parent task with matching status as that of subtasks and exit

        '############ Logic Begins Here ############

        Try
            tSql = "SELECT status, parent_id FROM project_task WHERE project_task_id = '" & Replace(pTaskId, "'", "''") & "'"
            reader = proxy.ExecuteSqlReader(tSql)

            If reader.HasRows Then
                While reader.Read
                    If reader("parent_id").ToString <> "" Then
                        parentTaskId = reader("parent_id").ToString
                        mStatus = reader("status").ToString
                    End If
                End While
            End If
            reader.Close()

            If parentTaskId = String.Empty Then Exit Sub

            Dim matchStatusTaskCount As String

            ' The count includes the task itself, which never differs from its own status.
            ' Siblings with a NULL status are not counted, because both COUNT(status) and <> skip
            ' NULLs.
            tSql = "SELECT count(status) from project_task WHERE parent_id='" & parentTaskId & "' AND status <> '" & Replace(mStatus, "'", "''") & "'"

            matchStatusTaskCount = proxy.ExecuteScalar(tSql).ToString
            ' The scalar comes back as text; "0" means no child differs, so the parent takes the
            ' shared status.
            If matchStatusTaskCount <> String.Empty AndAlso matchStatusTaskCount = "0" Then
                tSql = "Update project_task SET status = '" & Replace(mStatus, "'", "''") & "' WHERE project_task_id = '" & parentTaskId & "'"
            Else
                tSql = "Update project_task SET status = 'Pending' WHERE project_task_id = '" & parentTaskId & "'"
            End If

            ' The recursive call that follows re-reads the parent's new status and its own parent,
            ' so the change climbs the tree one level per call.
            proxy.ExecuteSql(tSql, False)

            ' Recur Like a c programmer

            UpdateTaskStatus(parentTaskId)

        Catch ex As Exception
            ' The reader may already be closed if the failure came after the first query, so it is
            ' closed only when still open.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            Throw
        End Try

        '############ Logic Ends Here ############

    End Sub

End Class
