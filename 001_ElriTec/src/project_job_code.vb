' Reads and writes rows of the project_job_code table, whose rows point to a parent row through
' parent_id and are linked to phases through project_phase_job_code. The shared functions each
' open their own connection for one query: a phase's job codes as text/value pairs, one code's
' bill rate, a usage count against time_expense, and all job codes of a project. An instance holds
' one row's column values in its properties. Insert and Update copy only the properties that were
' set into a DataRow and save it over the session's "cnGlobal" connection, using a SqlDataAdapter
' whose commands a SqlCommandBuilder generates. Properties must be assigned before either call,
' while Delete works from its arguments alone.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Shared members need no instance. Instance members start from New with every property unset, and
''' then Insert or Update writes whatever the caller has assigned.
''' </summary>
Public Class project_job_code
    ''' <summary>
    ''' Returns active job codes attached to the given phase, with columns text, value, haschild and
    ''' sort_order. It has two modes: the children of one parent when getsubjobcode is True and
    ''' parent_id is supplied, and otherwise the top-level codes.
    ''' </summary>
    Public Shared Function gf_getProjectJobCode(ByVal project_phase_id As Guid, Optional ByVal getsubjobcode As Boolean = False, Optional ByVal parent_id As Guid? = Nothing) As DataTable
        ' SQLNative supplies the connection string. The Using block closes the connection when the
        ' function returns or throws.
        Dim oSQLNative As New ElriTec.SQLNative
        Using cnNW As New SqlConnection(oSQLNative.ConnectionString)
            If cnNW.State <> ConnectionState.Open Then cnNW.Open()
            ' Create a new command.
            Dim cmdNW As SqlCommand = cnNW.CreateCommand
            With cmdNW
                ' A parent node (node_has_children=1) gets only its id as value. A leaf gets its
                ' id, the separator " |. " and its flag_cap, so a leaf whose flag_cap is 1 yields
                ' "<id> |. 1", and callers must split on that separator to recover the id.
                ' sort_order is selected because SQL Server requires ORDER BY columns to appear in
                ' the select list when DISTINCT is used. DISTINCT collapses a code that is joined
                ' to the phase more than once.
                .CommandText = "SELECT distinct job_code_name as text,  case when node_has_children=1 then CONVERT(varchar(50), PJC.project_job_code_id) else CONVERT(varchar(50), PJC.project_job_code_id) + ' |. ' + CONVERT(varchar(50),PJC.flag_cap)  end as value,node_has_children as haschild,sort_order " & _
                    "From project_job_code PJC INNER JOIN [project_phase_job_code] PPJC ON PJC.project_job_code_id = PPJC.project_job_code_id WHERE flag_active=1 and PPJC.project_phase_id  = @project_phase_id "

                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                .Parameters.Add(New System.Data.SqlClient.SqlParameter("@project_phase_id", System.Data.SqlDbType.UniqueIdentifier)).Value = project_phase_id
                ' Both conditions must hold for the child query. A parent_id passed with
                ' getsubjobcode False is ignored, and the top-level branch runs instead.
                If getsubjobcode = True AndAlso parent_id.HasValue = True Then
                    ' The leading space matters here. The base text ends with a space after
                    ' @project_phase_id, which is also what keeps the other branch's "and" from
                    ' running into the parameter name.
                    .CommandText += " and parent_id=@parent_id"
                    .Parameters.Add(New System.Data.SqlClient.SqlParameter("@parent_id", System.Data.SqlDbType.UniqueIdentifier)).Value = parent_id
                Else
                    ' In top-level mode a row counts as a root when parent_id is NULL or equals
                    ' the value bound to @parent_id just below.
                    .CommandText += "and (PJC.parent_id is null or PJC.parent_id=@parent_id)"
                    ' @parent_id is bound to Guid.Empty in this branch, whatever the caller
                    ' passed.
                    .Parameters.Add(New System.Data.SqlClient.SqlParameter("@parent_id", System.Data.SqlDbType.UniqueIdentifier)).Value = Guid.Empty

                End If


                ' Codes are ordered by sort_order, and ties are broken alphabetically by name.
                .CommandText += " order by sort_order, job_code_name asc"


            End With
            ' The table name "project_Phase_job" is fixed and does not depend on the arguments. An
            ' empty table comes back when the phase has no matching active codes.
            Dim tblNW As DataTable = New DataTable("project_Phase_job")
            Dim daNW As SqlDataAdapter = New SqlDataAdapter(cmdNW)
            ' The adapter fills using the already open connection and leaves it open, so the Using
            ' block is what closes it.
            daNW.Fill(tblNW)
            Return tblNW
        End Using
    End Function
    ''' <summary>
    ''' Returns the bill_rate of one job code. -1 is returned when the column is NULL, so callers
    ''' can tell "no rate" apart from a rate of 0.
    ''' </summary>
    Public Shared Function gf_GetBillRate(ByVal project_job_code_id As Guid) As Decimal
        Dim oSQLNative As New ElriTec.SQLNative
        Using cnNW As New SqlConnection(oSQLNative.ConnectionString)
            If cnNW.State <> ConnectionState.Open Then cnNW.Open()
            ' Create a new command.
            Dim cmdNW As SqlCommand = cnNW.CreateCommand
            With cmdNW
                ' ISNULL turns a NULL rate into -1 in the database, so the scalar read below gets
                ' a number whenever the row exists.
                .CommandText = "SELECT isnull(pjc.bill_rate,-1) FROM project_job_code pjc WHERE pjc.project_job_code_id = @project_job_code_id"


                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                .Parameters.Add(New System.Data.SqlClient.SqlParameter("@project_job_code_id", System.Data.SqlDbType.UniqueIdentifier)).Value = project_job_code_id


            End With
            ' ExecuteScalar yields the first column of the first row, which is then converted to
            ' text and parsed back to Decimal. An id with no matching row gives no value, and the
            ' parse throws, so callers must pass an id that exists.
            Return Decimal.Parse(CStr(cmdNW.ExecuteScalar))


        End Using
    End Function
    ''' <summary>
    ''' Returns True when any time_expense row charges this job code or one of its direct children.
    ''' It also returns True whenever the query fails, so an error counts as "in use". Grandchildren
    ''' and deeper descendants are not checked.
    ''' </summary>
    Public Shared Function gf_CheckInUse(ByVal pJobCodeId As String) As Boolean


        Dim ins_cmd As String
        Try
            ' The subquery collects the ids of codes whose parent_id equals the argument, and the
            ' outer condition also matches the code itself. A code with two children and 3, 0 and
            ' 2 time entries respectively gives a count of 5.
            ins_cmd = "SELECT count(*) " & _
                " FROM time_expense WHERE  job_code_id in(Select distinct project_job_code_id from project_job_code where parent_id= @job_code_id) or job_code_id=@job_code_id;"

            ' The connection string is that of the "cnGlobal" session connection, so this method must
            ' run inside a request that has session state. The class's other queries use SQLNative
            ' instead.
            Using cnNW As New SqlConnection(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection).ConnectionString)
                ' The connection is opened explicitly because ExecuteScalar, unlike an adapter
                ' Fill, does not open it.
                cnNW.Open()
                Using cmdNW As SqlCommand = cnNW.CreateCommand
                    cmdNW.CommandText = ins_cmd
                    cmdNW.CommandType = CommandType.Text
                    ' The id is sent as nvarchar text rather than as a uniqueidentifier. A Nothing
                    ' argument becomes DBNull, no comparison with NULL matches, and the count is
                    ' 0, so the method returns False.
                    cmdNW.Parameters.Add(New System.Data.SqlClient.SqlParameter("@job_code_id", System.Data.SqlDbType.NVarChar, -1)).Value = If(pJobCodeId, CObj(DBNull.Value))
                    Dim result As Object = cmdNW.ExecuteScalar()
                    ' COUNT(*) returns a single row even when nothing matches. The Nothing and
                    ' DBNull checks only add a guard that maps a missing result to "", which is
                    ' treated as 0 below.
                    If result Is Nothing OrElse IsDBNull(result) Then
                        ins_cmd = ""
                    Else
                        ' The count is kept as a string, so that CBool can turn it into the result
                        ' at the end.
                        ins_cmd = CStr(result)
                    End If
                End Using
            End Using
            ' An empty result counts as "0", which means not in use.
            If ins_cmd = "" Then ins_cmd = CStr(0)
        Catch ex As Exception
            ' Any failure, including a missing session or a database error, sets "1", so the
            ' method reports the code as in use.
            ins_cmd = CStr(1)
        End Try

        ' CBool on a numeric string is False only for "0". "5" gives True, as does the "1" set on
        ' failure.
        Return CBool(ins_cmd)
    End Function

    ''' <summary>
    ''' The four Guid properties use Guid.Empty as their "not set" marker. Insert and Update skip a
    ''' column whose value is Guid.Empty, so these columns cannot be written as the empty Guid or
    ''' cleared through this class.
    ''' </summary>
    Private _project_job_code_id As Guid
    Public Property project_job_code_id() As Guid
        Get
            Return _project_job_code_id
        End Get
        Set(ByVal value As Guid)
            _project_job_code_id = value
        End Set
    End Property

    ''' <summary>
    ''' The Nullable properties use Nothing to mean "not set", and Insert and Update leave that
    ''' column untouched. A value such as 0 is written as given.
    ''' </summary>
    Private _flag_active As Short?
    Public Property flag_active() As Short?
        Get
            Return _flag_active
        End Get
        Set(ByVal value As Short?)
            _flag_active = value
        End Set
    End Property

    Private _bill_rate As Double?
    Public Property bill_rate() As Double?
        Get
            Return _bill_rate
        End Get
        Set(ByVal value As Double?)
            _bill_rate = value
        End Set
    End Property

    Private _budget_fees As Double?
    Public Property budget_fees() As Double?
        Get
            Return _budget_fees
        End Get
        Set(ByVal value As Double?)
            _budget_fees = value
        End Set
    End Property

    Private _budget_hours As Double?
    Public Property budget_hours() As Double?
        Get
            Return _budget_hours
        End Get
        Set(ByVal value As Double?)
            _budget_hours = value
        End Set
    End Property

    Private _flag_cap As Short?
    Public Property flag_cap() As Short?
        Get
            Return _flag_cap
        End Get
        Set(ByVal value As Short?)
            _flag_cap = value
        End Set
    End Property

    Private _project_id As Guid
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As Guid)
            _project_id = value
        End Set
    End Property

    Private _sort_order As Short?
    Public Property sort_order() As Short?
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Short?)
            _sort_order = value
        End Set
    End Property

    Private _shuffle As Short?
    Public Property shuffle() As Short?
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Short?)
            _shuffle = value
        End Set
    End Property

    Private _ol_client_id As Short?
    Public Property ol_client_id() As Short?
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Short?)
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' For the String properties, Nothing means "not set" and the column is skipped. An empty
    ''' string is not Nothing, so it is written to the column.
    ''' </summary>
    Private _job_code_name As String
    Public Property job_code_name() As String
        Get
            Return _job_code_name
        End Get
        Set(ByVal value As String)
            _job_code_name = value
        End Set
    End Property

    Private _parent_id As Guid
    Public Property parent_id() As Guid
        Get
            Return _parent_id
        End Get
        Set(ByVal value As Guid)
            _parent_id = value
        End Set
    End Property

    Private _pref_job_code_id As Guid
    Public Property pref_job_code_id() As Guid
        Get
            Return _pref_job_code_id
        End Get
        Set(ByVal value As Guid)
            _pref_job_code_id = value
        End Set
    End Property

    Private _node_expanded As Short?
    Public Property node_expanded() As Short?
        Get
            Return _node_expanded
        End Get
        Set(ByVal value As Short?)
            _node_expanded = value
        End Set
    End Property

    Private _node_has_children As Short?
    Public Property node_has_children() As Short?
        Get
            Return _node_has_children
        End Get
        Set(ByVal value As Short?)
            _node_has_children = value
        End Set
    End Property

    Private _node_last_child As Short?
    Public Property node_last_child() As Short?
        Get
            Return _node_last_child
        End Get
        Set(ByVal value As Short?)
            _node_last_child = value
        End Set
    End Property

    Private _node_is_parent As Short?
    Public Property node_is_parent() As Short?
        Get
            Return _node_is_parent
        End Get
        Set(ByVal value As Short?)
            _node_is_parent = value
        End Set
    End Property

    Private _clc_actual_fees As Double?
    Public Property clc_actual_fees() As Double?
        Get
            Return _clc_actual_fees
        End Get
        Set(ByVal value As Double?)
            _clc_actual_fees = value
        End Set
    End Property

    Private _clc_actual_hours As Double?
    Public Property clc_actual_hours() As Double?
        Get
            Return _clc_actual_hours
        End Get
        Set(ByVal value As Double?)
            _clc_actual_hours = value
        End Set
    End Property

    Private _clc_actual_percent As Double?
    Public Property clc_actual_percent() As Double?
        Get
            Return _clc_actual_percent
        End Get
        Set(ByVal value As Double?)
            _clc_actual_percent = value
        End Set
    End Property

    Private _clc_actual_rate As Double?
    Public Property clc_actual_rate() As Double?
        Get
            Return _clc_actual_rate
        End Get
        Set(ByVal value As Double?)
            _clc_actual_rate = value
        End Set
    End Property

    Private _clc_budget_rate As Double?
    Public Property clc_budget_rate() As Double?
        Get
            Return _clc_budget_rate
        End Get
        Set(ByVal value As Double?)
            _clc_budget_rate = value
        End Set
    End Property

    Private _clc_invoiced_fees As Double?
    Public Property clc_invoiced_fees() As Double?
        Get
            Return _clc_invoiced_fees
        End Get
        Set(ByVal value As Double?)
            _clc_invoiced_fees = value
        End Set
    End Property

    Private _clc_invoiced_percent As Double?
    Public Property clc_invoiced_percent() As Double?
        Get
            Return _clc_invoiced_percent
        End Get
        Set(ByVal value As Double?)
            _clc_invoiced_percent = value
        End Set
    End Property

    Private _clc_invoiced_remaining As Double?
    Public Property clc_invoiced_remaining() As Double?
        Get
            Return _clc_invoiced_remaining
        End Get
        Set(ByVal value As Double?)
            _clc_invoiced_remaining = value
        End Set
    End Property

    Private _budget_rate As Double?
    Public Property budget_rate() As Double?
        Get
            Return _budget_rate
        End Get
        Set(ByVal value As Double?)
            _budget_rate = value
        End Set
    End Property

    Private _tax_slipspecific_rate As Double?
    Public Property tax_slipspecific_rate() As Double?
        Get
            Return _tax_slipspecific_rate
        End Get
        Set(ByVal value As Double?)
            _tax_slipspecific_rate = value
        End Set
    End Property

    Private _tax_tworates_userate1 As Short?
    Public Property tax_tworates_userate1() As Short?
        Get
            Return _tax_tworates_userate1
        End Get
        Set(ByVal value As Short?)
            _tax_tworates_userate1 = value
        End Set
    End Property

    Private _tax_tworates_userate2 As Short?
    Public Property tax_tworates_userate2() As Short?
        Get
            Return _tax_tworates_userate2
        End Get
        Set(ByVal value As Short?)
            _tax_tworates_userate2 = value
        End Set
    End Property

    Private _clc_qv_cost As Double?
    Public Property clc_qv_cost() As Double?
        Get
            Return _clc_qv_cost
        End Get
        Set(ByVal value As Double?)
            _clc_qv_cost = value
        End Set
    End Property

    Private _clc_qv_billed As Double?
    Public Property clc_qv_billed() As Double?
        Get
            Return _clc_qv_billed
        End Get
        Set(ByVal value As Double?)
            _clc_qv_billed = value
        End Set
    End Property

    Private _clc_qv_remaining As Double?
    Public Property clc_qv_remaining() As Double?
        Get
            Return _clc_qv_remaining
        End Get
        Set(ByVal value As Double?)
            _clc_qv_remaining = value
        End Set
    End Property

    Private _clc_budget_hours As Double?
    Public Property clc_budget_hours() As Double?
        Get
            Return _clc_budget_hours
        End Get
        Set(ByVal value As Double?)
            _clc_budget_hours = value
        End Set
    End Property

    Private _clc_budget_fees As Double?
    Public Property clc_budget_fees() As Double?
        Get
            Return _clc_budget_fees
        End Get
        Set(ByVal value As Double?)
            _clc_budget_fees = value
        End Set
    End Property

    Private _clc_quickview_bars As String
    Public Property clc_quickview_bars() As String
        Get
            Return _clc_quickview_bars
        End Get
        Set(ByVal value As String)
            _clc_quickview_bars = value
        End Set
    End Property

    Private _qblinkid As String
    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal value As String)
            _qblinkid = value
        End Set
    End Property

    Private _clc_display_jobcodename As String
    Public Property clc_display_jobcodename() As String
        Get
            Return _clc_display_jobcodename
        End Get
        Set(ByVal value As String)
            _clc_display_jobcodename = value
        End Set
    End Property


    Private _parent_id_copy As Short?
    Public Property parent_id_copy() As Short?
        Get
            Return _parent_id_copy
        End Get
        Set(ByVal value As Short?)
            _parent_id_copy = value
        End Set
    End Property

    Private _modify_date As Date?
    Public Property modify_date() As Date?
        Get
            Return _modify_date
        End Get
        Set(ByVal value As Date?)
            _modify_date = value
        End Set
    End Property

    ''' <summary>
    ''' These three fields are replaced on every Insert or Update call. They hold the adapter, the
    ''' filled DataSet and the command builder, which must exist together from the Fill until the
    ''' Update for the generated commands to run.
    ''' </summary>
    Private _ds_project_job_code As DataSet
    Private _da_project_job_code As SqlDataAdapter
    ''' <summary>
    ''' The command builder attaches to the adapter and builds the INSERT and UPDATE statements from
    ''' the schema of the adapter's SELECT when Update is called.
    ''' </summary>
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' A new instance has every Nullable and String property set to Nothing and every Guid property
    ''' set to Guid.Empty. Nothing is written until properties are assigned.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds one row built from the properties that are set. It returns True when the adapter saved
    ''' it, and False on any exception, without reporting the cause.
    ''' </summary>
    Public Function Insert_project_job_code() As Boolean

        Try
            ' The condition 1=2 returns no rows but still loads the table's column schema. NewRow
            ' and the command builder need that schema to build the row and the INSERT statement.
            ' The adapter opens the session connection for Fill and Update if it is closed.
            _da_project_job_code = New SqlDataAdapter("SELECT * FROM project_job_code WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_project_job_code = New DataSet()
            _da_project_job_code.Fill(_ds_project_job_code)
            _cmdBuilder = New SqlCommandBuilder(_da_project_job_code)

            ' NewRow creates a detached row with the table's columns. It is not part of the table
            ' until it is added below.
            Dim _projectjobcodeRow As DataRow = _ds_project_job_code.Tables(0).NewRow()
            _projectjobcodeRow.BeginEdit()
            ' The key is assigned only when one was set. Otherwise the row carries no value for
            ' project_job_code_id into the INSERT.
            If _project_job_code_id <> Guid.Empty Then _projectjobcodeRow.Item("project_job_code_id") = _project_job_code_id
            If _flag_active IsNot Nothing Then _projectjobcodeRow.Item("flag_active") = _flag_active
            If _bill_rate IsNot Nothing Then _projectjobcodeRow.Item("bill_rate") = _bill_rate
            If _budget_fees IsNot Nothing Then _projectjobcodeRow.Item("budget_fees") = _budget_fees
            If _budget_hours IsNot Nothing Then _projectjobcodeRow.Item("budget_hours") = _budget_hours
            If _flag_cap IsNot Nothing Then _projectjobcodeRow.Item("flag_cap") = _flag_cap
            If _project_id <> Guid.Empty Then _projectjobcodeRow.Item("project_id") = _project_id
            If _sort_order IsNot Nothing Then _projectjobcodeRow.Item("sort_order") = _sort_order
            If _shuffle IsNot Nothing Then _projectjobcodeRow.Item("shuffle") = _shuffle
            If _ol_client_id IsNot Nothing Then _projectjobcodeRow.Item("ol_client_id") = _ol_client_id
            If _job_code_name IsNot Nothing Then _projectjobcodeRow.Item("job_code_name") = _job_code_name
            If _parent_id <> Guid.Empty Then _projectjobcodeRow.Item("parent_id") = _parent_id
            If _pref_job_code_id <> Guid.Empty Then _projectjobcodeRow.Item("pref_job_code_id") = _pref_job_code_id
            If _node_expanded IsNot Nothing Then _projectjobcodeRow.Item("node_expanded") = _node_expanded
            If _node_has_children IsNot Nothing Then _projectjobcodeRow.Item("node_has_children") = _node_has_children
            If _node_last_child IsNot Nothing Then _projectjobcodeRow.Item("node_last_child") = _node_last_child
            If _node_is_parent IsNot Nothing Then _projectjobcodeRow.Item("node_is_parent") = _node_is_parent
            If _clc_actual_fees IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_fees") = _clc_actual_fees
            If _clc_actual_hours IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_hours") = _clc_actual_hours
            If _clc_actual_percent IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_percent") = _clc_actual_percent
            If _clc_actual_rate IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_rate") = _clc_actual_rate
            If _clc_budget_rate IsNot Nothing Then _projectjobcodeRow.Item("clc_budget_rate") = _clc_budget_rate
            If _clc_invoiced_fees IsNot Nothing Then _projectjobcodeRow.Item("clc_invoiced_fees") = _clc_invoiced_fees
            If _clc_invoiced_percent IsNot Nothing Then _projectjobcodeRow.Item("clc_invoiced_percent") = _clc_invoiced_percent
            If _clc_invoiced_remaining IsNot Nothing Then _projectjobcodeRow.Item("clc_invoiced_remaining") = _clc_invoiced_remaining
            If _budget_rate IsNot Nothing Then _projectjobcodeRow.Item("budget_rate") = _budget_rate
            If _tax_slipspecific_rate IsNot Nothing Then _projectjobcodeRow.Item("tax_slipspecific_rate") = _tax_slipspecific_rate
            If _tax_tworates_userate1 IsNot Nothing Then _projectjobcodeRow.Item("tax_tworates_userate1") = _tax_tworates_userate1
            If _tax_tworates_userate2 IsNot Nothing Then _projectjobcodeRow.Item("tax_tworates_userate2") = _tax_tworates_userate2
            If _clc_qv_cost IsNot Nothing Then _projectjobcodeRow.Item("clc_qv_cost") = _clc_qv_cost
            If _clc_qv_billed IsNot Nothing Then _projectjobcodeRow.Item("clc_qv_billed") = _clc_qv_billed
            If _clc_qv_remaining IsNot Nothing Then _projectjobcodeRow.Item("clc_qv_remaining") = _clc_qv_remaining
            If _clc_budget_hours IsNot Nothing Then _projectjobcodeRow.Item("clc_budget_hours") = _clc_budget_hours
            If _clc_budget_fees IsNot Nothing Then _projectjobcodeRow.Item("clc_budget_fees") = _clc_budget_fees
            If _clc_quickview_bars IsNot Nothing Then _projectjobcodeRow.Item("clc_quickview_bars") = _clc_quickview_bars
            If _qblinkid IsNot Nothing Then _projectjobcodeRow.Item("qblinkid") = _qblinkid
            If _clc_display_jobcodename IsNot Nothing Then _projectjobcodeRow.Item("clc_display_jobcodename") = _clc_display_jobcodename
            If _parent_id_copy IsNot Nothing Then _projectjobcodeRow.Item("parent_id_copy") = _parent_id_copy
            If _modify_date IsNot Nothing Then _projectjobcodeRow.Item("modify_date") = _modify_date
            ' EndEdit commits the values proposed since BeginEdit, so the row holds them before it
            ' is added.
            _projectjobcodeRow.EndEdit()
            ' Adding the row marks it Added, which is what makes the adapter issue an INSERT for
            ' it.
            _ds_project_job_code.Tables(0).Rows.Add(_projectjobcodeRow)
            ' Update sends the generated INSERT for each added row. With the single row here, a
            ' constraint violation or type mismatch throws and is turned into False below.
            _da_project_job_code.Update(_ds_project_job_code)
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads the row whose key is p_id, overwrites only the columns whose properties are set, and
    ''' saves it. It returns False when no row matches or when any step throws.
    ''' </summary>
    Public Function Update_project_job_code(ByVal p_id As Guid) As Boolean

        Try
            ' p_id is put into the query text through Guid.ToString. The fill gives the command
            ' builder both the schema and the row's original values.
            _da_project_job_code = New SqlDataAdapter("SELECT * FROM project_job_code WHERE project_job_code_id = '" + p_id.ToString + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_project_job_code = New DataSet()
            _da_project_job_code.Fill(_ds_project_job_code)
            _cmdBuilder = New SqlCommandBuilder(_da_project_job_code)
            ' An unknown p_id returns False before any change is made.
            If _ds_project_job_code.Tables(0).Rows.Count = 0 Then
                Return False
            End If
            ' Only the first row returned is edited.
            Dim _projectjobcodeRow As DataRow = _ds_project_job_code.Tables(0).Rows(0)
            _projectjobcodeRow.BeginEdit()
            ' If project_job_code_id is set to a value other than p_id, the saved row's key
            ' changes to that value. Leaving the property at Guid.Empty keeps the key.
            If _project_job_code_id <> Guid.Empty Then _projectjobcodeRow.Item("project_job_code_id") = _project_job_code_id
            ' Unset properties keep the values just loaded, so this is a partial update, and no
            ' column can be set to NULL through it.
            If _flag_active IsNot Nothing Then _projectjobcodeRow.Item("flag_active") = _flag_active
            If _bill_rate IsNot Nothing Then _projectjobcodeRow.Item("bill_rate") = _bill_rate
            If _budget_fees IsNot Nothing Then _projectjobcodeRow.Item("budget_fees") = _budget_fees
            If _budget_hours IsNot Nothing Then _projectjobcodeRow.Item("budget_hours") = _budget_hours
            If _flag_cap IsNot Nothing Then _projectjobcodeRow.Item("flag_cap") = _flag_cap
            If _project_id <> Guid.Empty Then _projectjobcodeRow.Item("project_id") = _project_id
            If _sort_order IsNot Nothing Then _projectjobcodeRow.Item("sort_order") = _sort_order
            If _shuffle IsNot Nothing Then _projectjobcodeRow.Item("shuffle") = _shuffle
            If _ol_client_id IsNot Nothing Then _projectjobcodeRow.Item("ol_client_id") = _ol_client_id
            If _job_code_name IsNot Nothing Then _projectjobcodeRow.Item("job_code_name") = _job_code_name
            If _parent_id <> Guid.Empty Then _projectjobcodeRow.Item("parent_id") = _parent_id
            If _pref_job_code_id <> Guid.Empty Then _projectjobcodeRow.Item("pref_job_code_id") = _pref_job_code_id
            If _node_expanded IsNot Nothing Then _projectjobcodeRow.Item("node_expanded") = _node_expanded
            If _node_has_children IsNot Nothing Then _projectjobcodeRow.Item("node_has_children") = _node_has_children
            If _node_last_child IsNot Nothing Then _projectjobcodeRow.Item("node_last_child") = _node_last_child
            If _node_is_parent IsNot Nothing Then _projectjobcodeRow.Item("node_is_parent") = _node_is_parent
            If _clc_actual_fees IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_fees") = _clc_actual_fees
            If _clc_actual_hours IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_hours") = _clc_actual_hours
            If _clc_actual_percent IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_percent") = _clc_actual_percent
            If _clc_actual_rate IsNot Nothing Then _projectjobcodeRow.Item("clc_actual_rate") = _clc_actual_rate
            If _clc_budget_rate IsNot Nothing Then _projectjobcodeRow.Item("clc_budget_rate") = _clc_budget_rate
            If _clc_invoiced_fees IsNot Nothing Then _projectjobcodeRow.Item("clc_invoiced_fees") = _clc_invoiced_fees
            If _clc_invoiced_percent IsNot Nothing Then _projectjobcodeRow.Item("clc_invoiced_percent") = _clc_invoiced_percent
            If _clc_invoiced_remaining IsNot Nothing Then _projectjobcodeRow.Item("clc_invoiced_remaining") = _clc_invoiced_remaining
            If _budget_rate IsNot Nothing Then _projectjobcodeRow.Item("budget_rate") = _budget_rate
            If _tax_slipspecific_rate IsNot Nothing Then _projectjobcodeRow.Item("tax_slipspecific_rate") = _tax_slipspecific_rate
            If _tax_tworates_userate1 IsNot Nothing Then _projectjobcodeRow.Item("tax_tworates_userate1") = _tax_tworates_userate1
            If _tax_tworates_userate2 IsNot Nothing Then _projectjobcodeRow.Item("tax_tworates_userate2") = _tax_tworates_userate2
            If _clc_qv_cost IsNot Nothing Then _projectjobcodeRow.Item("clc_qv_cost") = _clc_qv_cost
            If _clc_qv_billed IsNot Nothing Then _projectjobcodeRow.Item("clc_qv_billed") = _clc_qv_billed
            If _clc_qv_remaining IsNot Nothing Then _projectjobcodeRow.Item("clc_qv_remaining") = _clc_qv_remaining
            If _clc_budget_hours IsNot Nothing Then _projectjobcodeRow.Item("clc_budget_hours") = _clc_budget_hours
            If _clc_budget_fees IsNot Nothing Then _projectjobcodeRow.Item("clc_budget_fees") = _clc_budget_fees
            If _clc_quickview_bars IsNot Nothing Then _projectjobcodeRow.Item("clc_quickview_bars") = _clc_quickview_bars
            If _qblinkid IsNot Nothing Then _projectjobcodeRow.Item("qblinkid") = _qblinkid
            If _clc_display_jobcodename IsNot Nothing Then _projectjobcodeRow.Item("clc_display_jobcodename") = _clc_display_jobcodename
            If _parent_id_copy IsNot Nothing Then _projectjobcodeRow.Item("parent_id_copy") = _parent_id_copy
            If _modify_date IsNot Nothing Then _projectjobcodeRow.Item("modify_date") = _modify_date
            _projectjobcodeRow.EndEdit()
            ' Update sends an UPDATE only if some column actually changed. The builder's WHERE
            ' clause compares the original values, so a row changed in the database since the fill
            ' affects no rows, which throws a concurrency exception that ends in False.
            _da_project_job_code.Update(_ds_project_job_code)
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Deletes by key, or, when deleteByParentaId is not empty, deletes the rows whose parent_id
    ''' matches it. In that case p_id is ignored and the parent row itself is not deleted.
    ''' </summary>
    Public Function Delete_project_job_code(ByVal p_id As Guid, Optional ByVal deleteByParentaId As String = "") As Boolean
        Try
            Dim strQuery As String
            Dim oSQLNative As New ElriTec.SQLNative

            Using cnNW As New SqlConnection(oSQLNative.ConnectionString)
                If cnNW.State <> ConnectionState.Open Then cnNW.Open()
                Using cmdNW As SqlCommand = cnNW.CreateCommand
                    ' An empty deleteByParentaId, which is the default, selects deletion of the
                    ' single row keyed by p_id.
                    If deleteByParentaId = "" Then
                        strQuery = "DELETE FROM project_job_code WHERE project_job_code_id = @p_id;"
                        cmdNW.Parameters.Add(New System.Data.SqlClient.SqlParameter("@p_id", System.Data.SqlDbType.UniqueIdentifier)).Value = p_id
                    Else
                        strQuery = "DELETE FROM project_job_code WHERE parent_id = @parent_id;"
                        ' The parent id is passed as text in an nvarchar parameter rather than as
                        ' a uniqueidentifier.
                        cmdNW.Parameters.Add(New System.Data.SqlClient.SqlParameter("@parent_id", System.Data.SqlDbType.NVarChar, -1)).Value = deleteByParentaId
                    End If
                    cmdNW.CommandText = strQuery
                    cmdNW.CommandType = CommandType.Text

                    ' This returns True when at least one row was deleted. Deleting a parent that
                    ' has no children, or an id that does not exist, returns False, just as a
                    ' failure does.
                    Return cmdNW.ExecuteNonQuery() <> 0
                End Using
            End Using

        Catch ex As Exception
            ' Any exception, such as a foreign-key conflict, is reported only as False.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns every column of every job code belonging to the project, active or not, in a
    ''' DataTable named "project JobCodes". Unlike most methods in this class, it passes exceptions
    ''' on to the caller instead of returning a status.
    ''' </summary>
    Public Shared Function gf_GetProjectDetailJobCodes(ByVal project_id As Guid) As DataTable
        Try
            Dim oSQLNative As New ElriTec.SQLNative
            Using cnNW As New SqlConnection(oSQLNative.ConnectionString)
                If cnNW.State <> ConnectionState.Open Then cnNW.Open()
                ' Create a new command.
                Dim cmdNW As SqlCommand = cnNW.CreateCommand
                With cmdNW
                    ' No filter on flag_active and no ORDER BY are applied, so rows come back in
                    ' whatever order the database returns them.
                    .CommandText = "SELECT * FROM [project_job_code] WHERE ([project_id] = @project_id)"


                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New System.Data.SqlClient.SqlParameter("@project_id", System.Data.SqlDbType.UniqueIdentifier)).Value = project_id


                End With
                Dim tblNW As DataTable = New DataTable("project JobCodes")

                Dim daNW As SqlDataAdapter = New SqlDataAdapter(cmdNW)

                ' Fill uses the connection opened above and leaves it open, and the Using block
                ' closes it on return.
                daNW.Fill(tblNW)


                Return tblNW
            End Using

        Catch cfEx As System.Data.SqlClient.SqlException
            Dim cfSQLExc As SqlException
            cfSQLExc = cfEx
            ' SQL errors are thrown again to the caller, so a database failure is not hidden as an
            ' empty table.
            Throw cfEx
        Catch cfExcept As Exception
            Throw cfExcept
        End Try
    End Function


End Class
