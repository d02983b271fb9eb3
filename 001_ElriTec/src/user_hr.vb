' Maps one row of the user_hr table onto nullable fields and writes it through ADO.NET, and also
' offers a shared lookup of a user's settings. Callers set properties, then call Insert_user_hr or
' Update_user_hr; both build an adapter on the session connection "cnGlobal", let a
' SqlCommandBuilder produce the SQL, and copy only fields holding a value. The two delete methods
' send DELETE text through SQLNative, one by row id and one by user_id. gf_getTimeExpenseSettings
' is Shared, opens its own connection and runs a parameterized join.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Data.SqlClient
Public Class user_hr
    ''' <summary>
    ''' These three are rebuilt on each Insert_user_hr or Update_user_hr call and hold only the last
    ''' write's adapter, rows and builder.
    ''' </summary>
    Dim _ds_user_hr As System.Data.DataSet
    Dim _da_user_hr As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'property variable
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Private variables


   
    Private _user_hr_id As System.Guid
   
    ''' <summary>
    ''' Every nullable field uses "no value" to mean "not set"; the write methods skip such fields
    ''' and leave those columns to the database default or the stored value.
    ''' </summary>
    Private _ol_client_id As System.Nullable(Of Integer)
  
     
    Private _bill_rate As System.Nullable(Of Double)
  
    ''' <summary>
    ''' For String fields the unset marker is Nothing, so an empty string counts as a value and is
    ''' written to the column.
    ''' </summary>
    Private _bio As String
  
    Private _cost_rate As System.Nullable(Of Double)
  
    Private _dpe_salary As System.Nullable(Of Double)
  
    Private _dse_salary As System.Nullable(Of Double)
  
    Private _employee_number As String
  
    ''' <summary>
    ''' Date fields follow the same rule: only a DateTime that was actually assigned reaches the
    ''' row.
    ''' </summary>
    Private _hourly_date_of_adjustment As System.Nullable(Of DateTime)
  
    Private _hourly_wage As System.Nullable(Of Double)
  
    Private _overhead_tag As System.Nullable(Of Integer)
  
    ''' <summary>
    ''' req_hours1 to req_hours7 are seven independent columns, each copied only if its own field
    ''' was set.
    ''' </summary>
    Private _req_hours1 As System.Nullable(Of Double)
  
    Private _req_hours2 As System.Nullable(Of Double)
  
    Private _req_hours3 As System.Nullable(Of Double)
  
    Private _req_hours4 As System.Nullable(Of Double)
  
    Private _req_hours5 As System.Nullable(Of Double)
  
    Private _req_hours6 As System.Nullable(Of Double)
  
    Private _req_hours7 As System.Nullable(Of Double)
  
    Private _salary_annual As System.Nullable(Of Double)
  
    Private _salary_date_of_adjustment As System.Nullable(Of DateTime)
  
    Private _ssn As String
   
    Private _birth_date As System.Nullable(Of DateTime)
  
    Private _start_date As System.Nullable(Of DateTime)
  
    Private _termination_date As System.Nullable(Of DateTime)
  
    Private _picture_image As String
  
    Private _is_hourly As System.Nullable(Of Integer)

    ''' <summary>
    ''' This field is not cleared by fpSetVariableToNothing, but a new Nullable field already starts
    ''' with no value, so a fresh instance still skips it on write.
    ''' </summary>
    Private _is_te_prefilled As System.Nullable(Of Integer)
  
    Private _time_expense_slip_date_option As String
  
    Private _time_expense_slip_proj_option As String
  
    Private _time_expense_slip_emp_option As String
  
    Private _time_expense_slip_type_option As String
  
    Private _comments As String
  
    ''' <summary>
    ''' Like user_hr_id, this Guid uses Guid.Empty as its unset marker rather than a nullable
    ''' wrapper.
    ''' </summary>
    Private _user_id As System.Guid
  
    Private _qblinkid As String
  
    Private _modify_date As System.Nullable(Of DateTime)
  



    ''Public properties



    Public Property user_hr_id() As System.Guid
        Get
            Return _user_hr_id
        End Get
        Set(ByVal Value As System.Guid)
            _user_hr_id = Value
        End Set
    End Property
  

    ''' <summary>
    ''' The getter narrows the nullable field to Integer, so reading it while unset throws
    ''' InvalidOperationException; the Double and DateTime properties behave the same way.
    ''' </summary>
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property
  

    ''' <summary>
    ''' Assigning a Double stores a value and marks the field as set; there is no way through this
    ''' property to unset it again.
    ''' </summary>
    Public Property bill_rate() As Double
        Get
            Return _bill_rate
        End Get
        Set(ByVal Value As Double)
            _bill_rate = Value
        End Set
    End Property
  

    Public Property bio() As String
        Get
            Return _bio
        End Get
        Set(ByVal Value As String)
            _bio = Value
        End Set
    End Property
  

    Public Property cost_rate() As Double
        Get
            Return _cost_rate
        End Get
        Set(ByVal Value As Double)
            _cost_rate = Value
        End Set
    End Property
  

    Public Property dpe_salary() As Double
        Get
            Return _dpe_salary
        End Get
        Set(ByVal Value As Double)
            _dpe_salary = Value
        End Set
    End Property
  

    Public Property dse_salary() As Double
        Get
            Return _dse_salary
        End Get
        Set(ByVal Value As Double)
            _dse_salary = Value
        End Set
    End Property
  

    Public Property employee_number() As String
        Get
            Return _employee_number
        End Get
        Set(ByVal Value As String)
            _employee_number = Value
        End Set
    End Property
  

    Public Property hourly_date_of_adjustment() As DateTime
        Get
            Return _hourly_date_of_adjustment
        End Get
        Set(ByVal Value As DateTime)
            _hourly_date_of_adjustment = Value
        End Set
    End Property
  

    Public Property hourly_wage() As Double
        Get
            Return _hourly_wage
        End Get
        Set(ByVal Value As Double)
            _hourly_wage = Value
        End Set
    End Property
  

    Public Property overhead_tag() As Integer
        Get
            Return _overhead_tag
        End Get
        Set(ByVal Value As Integer)
            _overhead_tag = Value
        End Set
    End Property
  

    Public Property req_hours1() As Double
        Get
            Return _req_hours1
        End Get
        Set(ByVal Value As Double)
            _req_hours1 = Value
        End Set
    End Property
  

    Public Property req_hours2() As Double
        Get
            Return _req_hours2
        End Get
        Set(ByVal Value As Double)
            _req_hours2 = Value
        End Set
    End Property
  

    Public Property req_hours3() As Double
        Get
            Return _req_hours3
        End Get
        Set(ByVal Value As Double)
            _req_hours3 = Value
        End Set
    End Property
  

    Public Property req_hours4() As Double
        Get
            Return _req_hours4
        End Get
        Set(ByVal Value As Double)
            _req_hours4 = Value
        End Set
    End Property
  

    Public Property req_hours5() As Double
        Get
            Return _req_hours5
        End Get
        Set(ByVal Value As Double)
            _req_hours5 = Value
        End Set
    End Property
  

    Public Property req_hours6() As Double
        Get
            Return _req_hours6
        End Get
        Set(ByVal Value As Double)
            _req_hours6 = Value
        End Set
    End Property
  

    Public Property req_hours7() As Double
        Get
            Return _req_hours7
        End Get
        Set(ByVal Value As Double)
            _req_hours7 = Value
        End Set
    End Property
  

    Public Property salary_annual() As Double
        Get
            Return _salary_annual
        End Get
        Set(ByVal Value As Double)
            _salary_annual = Value
        End Set
    End Property
  

    Public Property salary_date_of_adjustment() As DateTime
        Get
            Return _salary_date_of_adjustment
        End Get
        Set(ByVal Value As DateTime)
            _salary_date_of_adjustment = Value
        End Set
    End Property
  

    Public Property ssn() As String
        Get
            Return _ssn
        End Get
        Set(ByVal Value As String)
            _ssn = Value
        End Set
    End Property
  

    Public Property birth_date() As DateTime
        Get
            Return _birth_date
        End Get
        Set(ByVal Value As DateTime)
            _birth_date = Value
        End Set
    End Property
  

    Public Property start_date() As DateTime
        Get
            Return _start_date
        End Get
        Set(ByVal Value As DateTime)
            _start_date = Value
        End Set
    End Property
  

    Public Property termination_date() As DateTime
        Get
            Return _termination_date
        End Get
        Set(ByVal Value As DateTime)
            _termination_date = Value
        End Set
    End Property
  

    Public Property picture_image() As String
        Get
            Return _picture_image
        End Get
        Set(ByVal Value As String)
            _picture_image = Value
        End Set
    End Property
  

    Public Property is_hourly() As Integer
        Get
            Return _is_hourly
        End Get
        Set(ByVal Value As Integer)
            _is_hourly = Value
        End Set
    End Property


    Public Property is_te_prefilled() As Integer
        Get
            Return _is_te_prefilled
        End Get
        Set(ByVal Value As Integer)
            _is_te_prefilled = Value
        End Set
    End Property
  

    Public Property time_expense_slip_date_option() As String
        Get
            Return _time_expense_slip_date_option
        End Get
        Set(ByVal Value As String)
            _time_expense_slip_date_option = Value
        End Set
    End Property
  

    Public Property time_expense_slip_proj_option() As String
        Get
            Return _time_expense_slip_proj_option
        End Get
        Set(ByVal Value As String)
            _time_expense_slip_proj_option = Value
        End Set
    End Property
  

    Public Property time_expense_slip_emp_option() As String
        Get
            Return _time_expense_slip_emp_option
        End Get
        Set(ByVal Value As String)
            _time_expense_slip_emp_option = Value
        End Set
    End Property
  

    Public Property time_expense_slip_type_option() As String
        Get
            Return _time_expense_slip_type_option
        End Get
        Set(ByVal Value As String)
            _time_expense_slip_type_option = Value
        End Set
    End Property
  

    Public Property comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal Value As String)
            _comments = Value
        End Set
    End Property
  

    Public Property user_id() As System.Guid
        Get
            Return _user_id
        End Get
        Set(ByVal Value As System.Guid)
            _user_id = Value
        End Set
    End Property
  

    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal Value As String)
            _qblinkid = Value
        End Set
    End Property
  

    Public Property modify_date() As DateTime
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As DateTime)
            _modify_date = Value
        End Set
    End Property
  


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public sub: class initialize
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Sub New()
        ' Starts every field as unset, so a fresh instance writes only what the caller assigns.
        Call fpSetVariableToNothing()
    End Sub
 


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' private sub: set properties value to nothing
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub fpSetVariableToNothing()
        ' Nothing assigned to a Guid becomes Guid.Empty, which the write methods compare against
        ' to skip the key.
        _user_hr_id = Nothing
        _ol_client_id = Nothing
        _bill_rate = Nothing
        _bio = Nothing
        _cost_rate = Nothing
        _dpe_salary = Nothing
        _dse_salary = Nothing
        _employee_number = Nothing
        _hourly_date_of_adjustment = Nothing
        _hourly_wage = Nothing
        _overhead_tag = Nothing
        _req_hours1 = Nothing
        _req_hours2 = Nothing
        _req_hours3 = Nothing
        _req_hours4 = Nothing
        _req_hours5 = Nothing
        _req_hours6 = Nothing
        _req_hours7 = Nothing
        _salary_annual = Nothing
        _salary_date_of_adjustment = Nothing
        _ssn = Nothing
        _birth_date = Nothing
        _start_date = Nothing
        _termination_date = Nothing
        _picture_image = Nothing
        _is_hourly = Nothing
        _time_expense_slip_date_option = Nothing
        _time_expense_slip_proj_option = Nothing
        _time_expense_slip_emp_option = Nothing
        _time_expense_slip_type_option = Nothing
        _comments = Nothing
        _user_id = Nothing
        _qblinkid = Nothing
        _modify_date = Nothing
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public function Insert_user_hr()
    ' no params
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Insert_user_hr() As Boolean
        ' WHERE 1=2 returns no rows, so Fill brings back only the column layout that NewRow and
        ' the command builder require. HttpContext.Current must be present, which ties this to a
        ' web request.
        _da_user_hr = _
                New SqlDataAdapter("SELECT * FROM user_hr WHERE 1=2;" _
                , CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_hr = New System.Data.DataSet
        _da_user_hr.Fill(_ds_user_hr)
        ' The builder produces the INSERT from that SELECT when the adapter's Update runs, so it
        ' must be created before that call.
        _cmdBuilder = New SqlCommandBuilder(_da_user_hr)

        Dim rowNew As DataRow = _
            _ds_user_hr.Tables(0).NewRow

        rowNew.BeginEdit()
        ' A Guid.Empty id is not written, leaving the key column to whatever the table provides.
        If _user_hr_id <> Nothing Then
            rowNew("user_hr_id") = _user_hr_id
        End If
        If Not _ol_client_id Is Nothing Then
            rowNew("ol_client_id") = _ol_client_id
        End If
        If Not _bill_rate Is Nothing Then
            rowNew("bill_rate") = _bill_rate
        End If
        ' Each optional column is handled the same way: copy when set, otherwise leave the new
        ' row's cell empty so the database supplies its default or null.
        If Not _bio Is Nothing Then
            rowNew("bio") = _bio
        End If
        If Not _cost_rate Is Nothing Then
            rowNew("cost_rate") = _cost_rate
        End If
        If Not _dpe_salary Is Nothing Then
            rowNew("dpe_salary") = _dpe_salary
        End If
        If Not _dse_salary Is Nothing Then
            rowNew("dse_salary") = _dse_salary
        End If
        If Not _employee_number Is Nothing Then
            rowNew("employee_number") = _employee_number
        End If
        If Not _hourly_date_of_adjustment Is Nothing Then
            rowNew("hourly_date_of_adjustment") = _hourly_date_of_adjustment
        End If
        If Not _hourly_wage Is Nothing Then
            rowNew("hourly_wage") = _hourly_wage
        End If
        If Not _overhead_tag Is Nothing Then
            rowNew("overhead_tag") = _overhead_tag
        End If
        If Not _req_hours1 Is Nothing Then
            rowNew("req_hours1") = _req_hours1
        End If
        If Not _req_hours2 Is Nothing Then
            rowNew("req_hours2") = _req_hours2
        End If
        If Not _req_hours3 Is Nothing Then
            rowNew("req_hours3") = _req_hours3
        End If
        If Not _req_hours4 Is Nothing Then
            rowNew("req_hours4") = _req_hours4
        End If
        If Not _req_hours5 Is Nothing Then
            rowNew("req_hours5") = _req_hours5
        End If
        If Not _req_hours6 Is Nothing Then
            rowNew("req_hours6") = _req_hours6
        End If
        If Not _req_hours7 Is Nothing Then
            rowNew("req_hours7") = _req_hours7
        End If
        If Not _salary_annual Is Nothing Then
            rowNew("salary_annual") = _salary_annual
        End If
        If Not _salary_date_of_adjustment Is Nothing Then
            rowNew("salary_date_of_adjustment") =  _
                _salary_date_of_adjustment
        End If
        If Not _ssn Is Nothing Then
            rowNew("ssn") = _ssn
        End If
        If Not _birth_date Is Nothing Then
            rowNew("birth_date") = _birth_date
        End If
        If Not _start_date Is Nothing Then
            rowNew("start_date") = _start_date
        End If
        If Not _termination_date Is Nothing Then
            rowNew("termination_date") = _termination_date
        End If
        If Not _picture_image Is Nothing Then
            rowNew("picture_image") = _picture_image
        End If
        If Not _is_hourly Is Nothing Then
            rowNew("is_hourly") = _is_hourly
        End If
        If Not _time_expense_slip_date_option Is Nothing Then
            rowNew("time_expense_slip_date_option") =  _
                _time_expense_slip_date_option
        End If
        If Not _time_expense_slip_proj_option Is Nothing Then
            rowNew("time_expense_slip_proj_option") =  _
                _time_expense_slip_proj_option
        End If
        If Not _time_expense_slip_emp_option Is Nothing Then
            rowNew("time_expense_slip_emp_option") =  _
                _time_expense_slip_emp_option
        End If
        If Not _time_expense_slip_type_option Is Nothing Then
            rowNew("time_expense_slip_type_option") =  _
                _time_expense_slip_type_option
        End If
        If Not _comments Is Nothing Then
            rowNew("comments") = _comments
        End If
        ' An empty user_id is skipped, so the row is inserted without a linked user value unless
        ' the table fills one in.
        If _user_id <> Nothing Then
            rowNew("user_id") = _user_id
        End If
        If Not _qblinkid Is Nothing Then
            rowNew("qblinkid") = _qblinkid
        End If
        If Not _modify_date Is Nothing Then
            rowNew("modify_date") = _modify_date
        End If
        ' This column is copied last, but order does not matter here because each cell is set
        ' independently before EndEdit.
        If Not _is_te_prefilled Is Nothing Then
            rowNew("is_te_prefilled") = _is_te_prefilled
        End If
        rowNew.EndEdit()
        ' Adding the row marks it as Added, which is what makes the adapter send an INSERT.
        _ds_user_hr.Tables(0).Rows.Add(rowNew)
        _da_user_hr.Update(_ds_user_hr)
        ' True means the adapter's Update did not throw; failures come back as exceptions.
        Return True
    End Function
 

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public function Update_user_hr()
    ' 1 param  
    '       (ByVal p_id As Guid)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Update_user_hr(ByVal p_id As Guid) As Boolean
        ' Loads the target row by its id; Fill opens the session connection if it is closed and
        ' then restores its original state.
        _da_user_hr = _
            New SqlDataAdapter("SELECT * FROM user_hr WHERE " _
            & "user_hr_id" & " = '" & p_id.ToString() & "';" _
            , CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_hr = New DataSet
        _da_user_hr.Fill(_ds_user_hr)
        _cmdBuilder = New SqlCommandBuilder(_da_user_hr)
        ' An id with no row returns False and nothing is written.
        If _ds_user_hr.Tables(0).Rows.Count = 0 Then

            Return False
        End If

        Dim rowEdit As DataRow = _
            _ds_user_hr.Tables(0).Rows(0)

        rowEdit.BeginEdit()
        ' Unset fields keep the values already stored, so callers can change a few columns without
        ' loading the rest first; a set user_hr_id overwrites the key itself.
        If _user_hr_id <> Nothing Then
            rowEdit("user_hr_id") = _user_hr_id
        End If
        If Not _ol_client_id Is Nothing Then
            rowEdit("ol_client_id") = _ol_client_id
        End If
        If Not _bill_rate Is Nothing Then
            rowEdit("bill_rate") = _bill_rate
        End If
        If Not _bio Is Nothing Then
            rowEdit("bio") = _bio
        End If
        If Not _cost_rate Is Nothing Then
            rowEdit("cost_rate") = _cost_rate
        End If
        If Not _dpe_salary Is Nothing Then
            rowEdit("dpe_salary") = _dpe_salary
        End If
        If Not _dse_salary Is Nothing Then
            rowEdit("dse_salary") = _dse_salary
        End If
        If Not _employee_number Is Nothing Then
            rowEdit("employee_number") = _employee_number
        End If
        If Not _hourly_date_of_adjustment Is Nothing Then
            rowEdit("hourly_date_of_adjustment") =  _
                _hourly_date_of_adjustment
        End If
        If Not _hourly_wage Is Nothing Then
            rowEdit("hourly_wage") = _hourly_wage
        End If
        If Not _overhead_tag Is Nothing Then
            rowEdit("overhead_tag") = _overhead_tag
        End If
        If Not _req_hours1 Is Nothing Then
            rowEdit("req_hours1") = _req_hours1
        End If
        If Not _req_hours2 Is Nothing Then
            rowEdit("req_hours2") = _req_hours2
        End If
        If Not _req_hours3 Is Nothing Then
            rowEdit("req_hours3") = _req_hours3
        End If
        If Not _req_hours4 Is Nothing Then
            rowEdit("req_hours4") = _req_hours4
        End If
        If Not _req_hours5 Is Nothing Then
            rowEdit("req_hours5") = _req_hours5
        End If
        If Not _req_hours6 Is Nothing Then
            rowEdit("req_hours6") = _req_hours6
        End If
        If Not _req_hours7 Is Nothing Then
            rowEdit("req_hours7") = _req_hours7
        End If
        If Not _salary_annual Is Nothing Then
            rowEdit("salary_annual") = _salary_annual
        End If
        If Not _salary_date_of_adjustment Is Nothing Then
            rowEdit("salary_date_of_adjustment") =  _
                _salary_date_of_adjustment
        End If
        If Not _ssn Is Nothing Then
            rowEdit("ssn") = _ssn
        End If
        If Not _birth_date Is Nothing Then
            rowEdit("birth_date") = _birth_date
        End If
        If Not _start_date Is Nothing Then
            rowEdit("start_date") = _start_date
        End If
        If Not _termination_date Is Nothing Then
            rowEdit("termination_date") = _termination_date
        End If
        If Not _picture_image Is Nothing Then
            rowEdit("picture_image") = _picture_image
        End If
        If Not _is_hourly Is Nothing Then
            rowEdit("is_hourly") = _is_hourly
        End If
        ' The copy order differs from Insert_user_hr, which has no effect since every column is
        ' assigned separately.
        If Not _is_te_prefilled Is Nothing Then
            rowEdit("is_te_prefilled") = _is_te_prefilled
        End If
        If Not _time_expense_slip_date_option Is Nothing Then
            rowEdit("time_expense_slip_date_option") =  _
                _time_expense_slip_date_option
        End If
        If Not _time_expense_slip_proj_option Is Nothing Then
            rowEdit("time_expense_slip_proj_option") =  _
                _time_expense_slip_proj_option
        End If
        If Not _time_expense_slip_emp_option Is Nothing Then
            rowEdit("time_expense_slip_emp_option") =  _
                _time_expense_slip_emp_option
        End If
        If Not _time_expense_slip_type_option Is Nothing Then
            rowEdit("time_expense_slip_type_option") =  _
                _time_expense_slip_type_option
        End If
        If Not _comments Is Nothing Then
            rowEdit("comments") = _comments
        End If
        If _user_id <> Nothing Then
            rowEdit("user_id") = _user_id
        End If
        If Not _qblinkid Is Nothing Then
            rowEdit("qblinkid") = _qblinkid
        End If
        ' modify_date is only written when the caller sets it; nothing here stamps it
        ' automatically.
        If Not _modify_date Is Nothing Then
            rowEdit("modify_date") = _modify_date
        End If
        rowEdit.EndEdit()
        ' The builder turns the edited row into an UPDATE; this depends on the loaded columns
        ' giving it a key to match the row by.
        _da_user_hr.Update(_ds_user_hr)
        Return True
    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public function Delete_user_hr()
    ' 1 param  
    '       (ByVal p_id As Guid)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Delete_user_hr(ByVal p_id As Guid) As Boolean
        ' Removes a single row by id through SQLNative; the return value of ExecuteSql is treated
        ' as the count of rows deleted.
        Dim l_sSQL As String = "DELETE FROM user_hr WHERE " _
            & "user_hr_id" & " = '" & p_id.ToString() & "';"
        Dim l_nRecordAffected As Integer
        Dim l_oSQL As New SQLNative
        l_nRecordAffected = l_oSQL.ExecuteSql(l_sSQL, False)
        ' Zero affected rows, for example an id that does not exist, yields False.
        If l_nRecordAffected = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    'Delete user hr records by user
    Public Function Delete_user_security_report_by_user_id(ByVal p_id As Guid) As Boolean
        ' Deletes by user_id, so every user_hr row for that user is removed in one statement; True
        ' means at least one row went.
        Dim l_sSQL As String = "DELETE FROM user_hr WHERE " _
            & "user_id" & " = '" & p_id.ToString() & "';"
        Dim l_nRecordAffected As Integer
        Dim l_oSQL As New SQLNative
        l_nRecordAffected = l_oSQL.ExecuteSql(l_sSQL, False)
        If l_nRecordAffected = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Shared, so no instance fields are touched; it returns a DataTable named timehrsettings with
    ''' zero or one row.
    ''' </summary>
    Public Shared Function gf_getTimeExpenseSettings(ByVal userid As Guid) As DataTable
        Try
            Dim l_SQL As New SQLNative
            ' Uses its own connection from SQLNative.ConnectionString rather than the session
            ' connection, and Using closes it on return or on an exception.
            Using connection As SqlConnection = New SqlConnection(l_SQL.ConnectionString)
                If connection.State <> ConnectionState.Open Then
                    connection.Open()
                End If

                Dim command As SqlCommand = connection.CreateCommand
                With command
                    ' The left outer join keeps the user_hr row even with no matching user_table
                    ' row, in which case time_project_vl_format is DBNull. top(1) limits the
                    ' result to one row if a user has several, and with no ORDER BY the row chosen
                    ' is not fixed.
                    .CommandText = "select top(1) u.time_project_vl_format ,uhr.* from [user_hr] uhr left outer join [user_table] u on u.user_id=uhr.user_id where uhr.user_id=@user_id"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    ' The user id is passed as a typed UniqueIdentifier parameter, not spliced
                    ' into the SQL text.
                    .Parameters.Add(New SqlParameter("@user_id", SqlDbType.UniqueIdentifier)).Value = userid
                End With
               
                Dim settingsTable As New DataTable("timehrsettings")
                Dim dataAdapter As New SqlDataAdapter(command)
                ' A user with no user_hr row gives an empty table rather than Nothing.
                dataAdapter.Fill(settingsTable)
                Return settingsTable
            End Using

        Catch sqlEx As SqlException
            Throw sqlEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
