' Maps one row of the address table to an object and writes it back. The Guid constructor loads
' the row whose address_id matches through LoadFromReader. The parameterless constructor fills the
' fields from the table's declared column defaults through SetDefaultValues and DefaultLiteral.
' Both paths depend on the table's columns keeping the ordinal order 0 to 24 used for the fields.
' InsertAddressDetails and UpdateAddressDetails send all 25 properties as parameters. The four
' flag methods and DeleteAddressDetails act on rows chosen by contact_id and tab_number, and they
' ignore the object's own fields.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Public Class ContactAddressdetails
#Region "Private Variables"

  ''' <summary>
  ''' Integer, Guid and Date fields start at their type's zero value, and string fields start as
  ''' String.Empty. LoadFromReader and SetDefaultValues skip DBNull, so these starting values are
  ''' what a NULL column or a missing default leaves behind.
  ''' </summary>
  Private _mailing_flag As Integer
  Private _contact_id As System.Guid
  Private _ol_client_id As Integer
  Private _tab_number As Integer
  Private _address_id As System.Guid
  Private _address1 As String = String.Empty
  Private _modify_date As Date
  Private _billing_flag As Integer
  Private _zip As String = String.Empty
  Private _city As String = String.Empty
  Private _tab_name As String = String.Empty
  Private _create_date As Date
  Private _address2 As String = String.Empty
  Private _directory_flag As Integer
  Private _sync_flag As Integer
  Private _first_name As String = String.Empty
  Private _last_name As String = String.Empty
  Private _middle_initial As String = String.Empty
  Private _company_name As String = String.Empty
  Private _created_by_id As System.Guid
  Private _modified_by_id As System.Guid
  Private _salutation As String = String.Empty
  Private _country As String = String.Empty
  Private _state As String = String.Empty
  Private _qblinkid As String = String.Empty

#End Region

#Region "Constructor(s)"
  ''' <summary>
  ''' Used for a record not yet in the database. It queries the schema once to pre-fill the fields.
  ''' A non-literal default such as a function call leaves its field at the starting value, for
  ''' example Guid.Empty or Date's zero value.
  ''' </summary>
  Public Sub New()
    Me.SetDefaultValues()
  End Sub

  ''' <summary>
  ''' Loads an existing address by its key and populates every field from that row.
  ''' </summary>
  Public Sub New(ByVal id As System.Guid)
    ' Any exception, including the one thrown below when no row matches, reaches the caller, so no
    ' empty object is handed on to be written back. SetDefaultValues is not called on this path.
    Try
      Dim reader As SqlDataReader
      Dim sql As New SQLNative
      ' The id travels as a typed parameter rather than being spliced into the SQL text.
      sql.AddParameter("@address_id", SqlDbType.UniqueIdentifier, id)

      ' SELECT * returns the columns in table order, and LoadFromReader reads them by position.
      ' Adding, removing or reordering a column in the table therefore shifts every field after
      ' it. Only the first matching row is read.
      reader = sql.ExecuteSqlReader("SELECT * FROM address WHERE address_id = @address_id")
      If reader.Read Then
        ' This only runs when Read found a row, so LoadFromReader sees a positioned reader.
        Me.LoadFromReader(reader)
        reader.Close()
      Else
        If Not reader.IsClosed Then reader.Close()
        Throw New System.ApplicationException("Address Details do not exist.")
      End If
    Catch ex As Exception
      Throw
    End Try
  End Sub

#End Region

#Region "Public Property"
  ''' <summary>
  ''' Every property below passes straight through to its field with no validation. Insert and
  ''' update hand these values unchanged to AddParameter.
  ''' </summary>
  Public Property mailing_flag() As Integer
    Get
      Return _mailing_flag
    End Get
    Set(ByVal Value As Integer)
      _mailing_flag = Value
    End Set
  End Property

  Public Property contact_id() As System.Guid
    Get
      Return _contact_id
    End Get
    Set(ByVal Value As System.Guid)
      _contact_id = Value
    End Set
  End Property

  Public Property ol_client_id() As Integer
    Get
      Return _ol_client_id
    End Get
    Set(ByVal Value As Integer)
      _ol_client_id = Value
    End Set
  End Property

  Public Property tab_number() As Integer
    Get
      Return _tab_number
    End Get
    Set(ByVal Value As Integer)
      _tab_number = Value
    End Set
  End Property

  ''' <summary>
  ''' This key is what the Guid constructor looks up and what UpdateAddressDetails uses in its Where
  ''' clause. Changing it before an update points the update at a different row.
  ''' </summary>
  Public Property address_id() As System.Guid
    Get
      Return _address_id
    End Get
    Set(ByVal Value As System.Guid)
      _address_id = Value
    End Set
  End Property

  Public Property address1() As String
    Get
      Return _address1
    End Get
    Set(ByVal Value As String)
      _address1 = Value
    End Set
  End Property

  Public Property modify_date() As Date
    Get
      Return _modify_date
    End Get
    Set(ByVal Value As Date)
      _modify_date = Value
    End Set
  End Property

  Public Property billing_flag() As Integer
    Get
      Return _billing_flag
    End Get
    Set(ByVal Value As Integer)
      _billing_flag = Value
    End Set
  End Property

  Public Property zip() As String
    Get
      Return _zip
    End Get
    Set(ByVal Value As String)
      _zip = Value
    End Set
  End Property

  Public Property city() As String
    Get
      Return _city
    End Get
    Set(ByVal Value As String)
      _city = Value
    End Set
  End Property

  Public Property tab_name() As String
    Get
      Return _tab_name
    End Get
    Set(ByVal Value As String)
      _tab_name = Value
    End Set
  End Property

  Public Property create_date() As Date
    Get
      Return _create_date
    End Get
    Set(ByVal Value As Date)
      _create_date = Value
    End Set
  End Property

  Public Property address2() As String
    Get
      Return _address2
    End Get
    Set(ByVal Value As String)
      _address2 = Value
    End Set
  End Property

  Public Property directory_flag() As Integer
    Get
      Return _directory_flag
    End Get
    Set(ByVal Value As Integer)
      _directory_flag = Value
    End Set
  End Property

  Public Property sync_flag() As Integer
    Get
      Return _sync_flag
    End Get
    Set(ByVal Value As Integer)
      _sync_flag = Value
    End Set
  End Property

  Public Property first_name() As String
    Get
      Return _first_name
    End Get
    Set(ByVal Value As String)
      _first_name = Value
    End Set
  End Property

  Public Property last_name() As String
    Get
      Return _last_name
    End Get
    Set(ByVal Value As String)
      _last_name = Value
    End Set
  End Property

  Public Property middle_initial() As String
    Get
      Return _middle_initial
    End Get
    Set(ByVal Value As String)
      _middle_initial = Value
    End Set
  End Property

  Public Property company_name() As String
    Get
      Return _company_name
    End Get
    Set(ByVal Value As String)
      _company_name = Value
    End Set
  End Property

  Public Property created_by_id() As System.Guid
    Get
      Return _created_by_id
    End Get
    Set(ByVal Value As System.Guid)
      _created_by_id = Value
    End Set
  End Property

  Public Property modified_by_id() As System.Guid
    Get
      Return _modified_by_id
    End Get
    Set(ByVal Value As System.Guid)
      _modified_by_id = Value
    End Set
  End Property

  Public Property salutation() As String
    Get
      Return _salutation
    End Get
    Set(ByVal Value As String)
      _salutation = Value
    End Set
  End Property

  Public Property country() As String
    Get
      Return _country
    End Get
    Set(ByVal Value As String)
      _country = Value
    End Set
  End Property

  Public Property state() As String
    Get
      Return _state
    End Get
    Set(ByVal Value As String)
      _state = Value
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

#End Region


#Region "Protected Methods"
  ''' <summary>
  ''' Copies the current row into the fields by column position, not by name. The typed getters
  ''' throw InvalidCastException when a column's stored type differs from the one expected, for
  ''' example GetInt32 on a bit or smallint column. A NULL column keeps whatever the field already
  ''' held. Protected, so a derived class can call it with a reader it positioned itself.
  ''' </summary>
  Protected Sub LoadFromReader(ByVal reader As SqlDataReader)
    ' A closed or Nothing reader is ignored silently and the object keeps its current values.
    If (Not IsNothing(reader) AndAlso Not reader.IsClosed) Then

      If Not reader.IsDBNull(0) Then _mailing_flag = reader.GetInt32(0)
      If Not reader.IsDBNull(1) Then _contact_id = reader.GetGuid(1)
      If Not reader.IsDBNull(2) Then _ol_client_id = reader.GetInt32(2)
      If Not reader.IsDBNull(3) Then _tab_number = reader.GetInt32(3)
      If Not reader.IsDBNull(4) Then _address_id = reader.GetGuid(4)
      If Not reader.IsDBNull(5) Then _address1 = reader.GetString(5)
      If Not reader.IsDBNull(6) Then _modify_date = reader.GetDateTime(6)
      If Not reader.IsDBNull(7) Then _billing_flag = reader.GetInt32(7)
      If Not reader.IsDBNull(8) Then _zip = reader.GetString(8)
      If Not reader.IsDBNull(9) Then _city = reader.GetString(9)
      If Not reader.IsDBNull(10) Then _tab_name = reader.GetString(10)
      If Not reader.IsDBNull(11) Then _create_date = reader.GetDateTime(11)
      If Not reader.IsDBNull(12) Then _address2 = reader.GetString(12)
      If Not reader.IsDBNull(13) Then _directory_flag = reader.GetInt32(13)
      If Not reader.IsDBNull(14) Then _sync_flag = reader.GetInt32(14)
      If Not reader.IsDBNull(15) Then _first_name = reader.GetString(15)
      If Not reader.IsDBNull(16) Then _last_name = reader.GetString(16)
      If Not reader.IsDBNull(17) Then _middle_initial = reader.GetString(17)
      If Not reader.IsDBNull(18) Then _company_name = reader.GetString(18)
      If Not reader.IsDBNull(19) Then _created_by_id = reader.GetGuid(19)
      If Not reader.IsDBNull(20) Then _modified_by_id = reader.GetGuid(20)
      If Not reader.IsDBNull(21) Then _salutation = reader.GetString(21)
      If Not reader.IsDBNull(22) Then _country = reader.GetString(22)
      If Not reader.IsDBNull(23) Then _state = reader.GetString(23)
      If Not reader.IsDBNull(24) Then _qblinkid = reader.GetString(24)
    End If

  End Sub

  ''' <summary>
  ''' Reads the default expression of each address column in ordinal order, then converts the
  ''' literal ones into the matching fields. The mapping is positional, like LoadFromReader's, so
  ''' both break together if the table's column order changes.
  ''' </summary>
  Protected Sub SetDefaultValues()
    Dim sql As New SQLNative
    Dim dt As DataTable

    ' The query selects column_default in lower case, yet the code reads "COLUMN_DEFAULT". This
    ' works because DataRow lookup by column name falls back to a case-insensitive match.
    dt = sql.ExecuteSqlDatatable("SELECT column_default FROM information_schema.columns WHERE table_name = 'address' ORDER BY ordinal_position;")

    If Not dt Is Nothing Then

      ' Rewrites each raw expression in place into a bare literal or DBNull, so the CInt, CDate
      ' and New Guid conversions below never see SQL syntax.
      For Each row As DataRow In dt.Rows
        row.Item("COLUMN_DEFAULT") = DefaultLiteral(row.Item("COLUMN_DEFAULT"))
      Next

      ' Row index is taken as the column's ordinal position in the address table, the same order
      ' LoadFromReader reads. At least 25 rows must come back or this line onward raises an index
      ' error. A default that is DBNull or not a plain literal leaves the field at its initial value.
      If dt.Rows(0).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _mailing_flag = CInt(dt.Rows(0).Item("COLUMN_DEFAULT"))
      ' A string default for a Guid column must be in a Guid text format, or New Guid throws
      ' FormatException and the constructor fails.
      If dt.Rows(1).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _contact_id = New Guid(CStr(dt.Rows(1).Item("COLUMN_DEFAULT")))
      If dt.Rows(2).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _ol_client_id = CInt(dt.Rows(2).Item("COLUMN_DEFAULT"))
      If dt.Rows(3).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _tab_number = CInt(dt.Rows(3).Item("COLUMN_DEFAULT"))
      If dt.Rows(4).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _address_id = New Guid(CStr(dt.Rows(4).Item("COLUMN_DEFAULT")))
      If dt.Rows(5).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _address1 = CStr(dt.Rows(5).Item("COLUMN_DEFAULT"))
      ' CDate parses the unquoted default text using the current culture's date rules.
      If dt.Rows(6).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _modify_date = CDate(dt.Rows(6).Item("COLUMN_DEFAULT"))
      If dt.Rows(7).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _billing_flag = CInt(dt.Rows(7).Item("COLUMN_DEFAULT"))
      If dt.Rows(8).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _zip = CStr(dt.Rows(8).Item("COLUMN_DEFAULT"))
      If dt.Rows(9).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _city = CStr(dt.Rows(9).Item("COLUMN_DEFAULT"))
      If dt.Rows(10).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _tab_name = CStr(dt.Rows(10).Item("COLUMN_DEFAULT"))
      If dt.Rows(11).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _create_date = CDate(dt.Rows(11).Item("COLUMN_DEFAULT"))
      If dt.Rows(12).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _address2 = CStr(dt.Rows(12).Item("COLUMN_DEFAULT"))
      If dt.Rows(13).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _directory_flag = CInt(dt.Rows(13).Item("COLUMN_DEFAULT"))
      If dt.Rows(14).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _sync_flag = CInt(dt.Rows(14).Item("COLUMN_DEFAULT"))
      If dt.Rows(15).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _first_name = CStr(dt.Rows(15).Item("COLUMN_DEFAULT"))
      If dt.Rows(16).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _last_name = CStr(dt.Rows(16).Item("COLUMN_DEFAULT"))
      If dt.Rows(17).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _middle_initial = CStr(dt.Rows(17).Item("COLUMN_DEFAULT"))
      If dt.Rows(18).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _company_name = CStr(dt.Rows(18).Item("COLUMN_DEFAULT"))
      If dt.Rows(19).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _created_by_id = New Guid(CStr(dt.Rows(19).Item("COLUMN_DEFAULT")))
      If dt.Rows(20).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _modified_by_id = New Guid(CStr(dt.Rows(20).Item("COLUMN_DEFAULT")))
      If dt.Rows(21).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _salutation = CStr(dt.Rows(21).Item("COLUMN_DEFAULT"))
      If dt.Rows(22).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _country = CStr(dt.Rows(22).Item("COLUMN_DEFAULT"))
      If dt.Rows(23).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _state = CStr(dt.Rows(23).Item("COLUMN_DEFAULT"))
      If dt.Rows(24).Item("COLUMN_DEFAULT") IsNot DBNull.Value Then _qblinkid = CStr(dt.Rows(24).Item("COLUMN_DEFAULT"))

      ' Drops the only reference to the table once all 25 fields are set.
      dt = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Turns a SQL Server default expression into a plain value, or into DBNull when it is not a
  ''' simple literal. Example: "((0))" loses one pair of parentheses per pass, becoming "(0)" and
  ''' then "0". That is not quoted, but it parses as a number, so "0" is returned. Example:
  ''' "(N'it''s')" becomes "N'it''s'", then "'it''s'", and the result is "it's".
  ''' </summary>
  Private Shared Function DefaultLiteral(ByVal value As Object) As Object
    ' No default declared for the column; DBNull passes through so the caller skips the field.
    If value Is DBNull.Value Then Return value
    Dim text As String = CStr(value).Trim()
    ' Stops as soon as the text no longer both starts with "(" and ends with ")". Example:
    ' "(getdate())" becomes "getdate()" and the loop exits because the text starts with "g".
    Do While text.Length >= 2 AndAlso text.StartsWith("(") AndAlso text.EndsWith(")")
      text = text.Substring(1, text.Length - 2).Trim()
    Loop
    ' Drops only the N of a Unicode literal and keeps the quote, so the quoted-string check below
    ' still matches.
    If text.StartsWith("N'") Then text = text.Substring(1)
    ' A doubled quote is SQL's escape for one quote inside a string literal, so it is reduced back
    ' to one.
    If text.Length >= 2 AndAlso text.StartsWith("'") AndAlso text.EndsWith("'") Then Return text.Substring(1, text.Length - 2).Replace("''", "'")
    Dim number As Double
    ' The numeric text itself is returned, not the parsed Double, and the callers convert it with
    ' CInt. InvariantCulture makes "1.5" or "-1" parse the same way on any machine culture.
    If Double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then Return text
    ' Function calls and other expressions such as "getdate()" land here, so SetDefaultValues
    ' leaves that field unchanged.
    Return DBNull.Value
  End Function

#End Region

#Region "Public Methods"

  ''' <summary>
  ''' Every column is listed explicitly. The table's own defaults therefore never apply on insert,
  ''' and unset fields are stored with their current values. Each parameter name must equal its
  ''' column name, because the column list is built from the parameter list.
  ''' </summary>
  Public Sub InsertAddressDetails()
    Dim sql As New SQLNative
    Dim s As New StringBuilder
    Dim Query As String

    ' Parameters are added in the same order as the column list, although binding is by name.
    sql.AddParameter("@mailing_flag", SqlDbType.Int, mailing_flag)
    s.Append("@mailing_flag")

    sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
    s.Append(", @contact_id")

    sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
    s.Append(", @ol_client_id")

    sql.AddParameter("@tab_number", SqlDbType.Int, tab_number)
    s.Append(", @tab_number")

    sql.AddParameter("@address_id", SqlDbType.UniqueIdentifier, address_id)
    s.Append(", @address_id")

    sql.AddParameter("@address1", SqlDbType.NVarChar, address1)
    s.Append(", @address1")

    sql.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
    s.Append(", @modify_date")

    sql.AddParameter("@billing_flag", SqlDbType.Int, billing_flag)
    s.Append(", @billing_flag")

    sql.AddParameter("@zip", SqlDbType.NVarChar, zip)
    s.Append(", @zip")

    sql.AddParameter("@city", SqlDbType.NVarChar, city)
    s.Append(", @city")

    sql.AddParameter("@tab_name", SqlDbType.NVarChar, tab_name)
    s.Append(", @tab_name")

    sql.AddParameter("@create_date", SqlDbType.DateTime, create_date)
    s.Append(", @create_date")

    sql.AddParameter("@address2", SqlDbType.NVarChar, address2)
    s.Append(", @address2")

    sql.AddParameter("@directory_flag", SqlDbType.Int, directory_flag)
    s.Append(", @directory_flag")

    sql.AddParameter("@sync_flag", SqlDbType.Int, sync_flag)
    s.Append(", @sync_flag")

    sql.AddParameter("@first_name", SqlDbType.NVarChar, first_name)
    s.Append(", @first_name")

    sql.AddParameter("@last_name", SqlDbType.NVarChar, last_name)
    s.Append(", @last_name")

    sql.AddParameter("@middle_initial", SqlDbType.NVarChar, middle_initial)
    s.Append(", @middle_initial")

    sql.AddParameter("@company_name", SqlDbType.NVarChar, company_name)
    s.Append(", @company_name")

    sql.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
    s.Append(", @created_by_id")

    sql.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
    s.Append(", @modified_by_id")

    sql.AddParameter("@salutation", SqlDbType.NVarChar, salutation)
    s.Append(", @salutation")

    sql.AddParameter("@country", SqlDbType.NVarChar, country)
    s.Append(", @country")

    sql.AddParameter("@state", SqlDbType.NVarChar, state)
    s.Append(", @state")

    sql.AddParameter("@qblinkid", SqlDbType.NVarChar, qblinkid)
    s.Append(", @qblinkid")

    ' Removing "@" turns the parameter list into the column list. Example: "@mailing_flag,
    ' @contact_id" becomes "mailing_flag, contact_id", so the statement reads "Insert Into address
    ' (mailing_flag, contact_id, ...) Values (@mailing_flag, @contact_id, ...)".
    Query = String.Format("Insert Into address ({0}) Values ({1})", s.ToString.Replace("@", ""), s.ToString)
    sql.ExecuteSql(Query, True)

  End Sub

  ''' <summary>
  ''' Overwrites all 25 columns of the row whose address_id equals the current address_id property,
  ''' including that key column, which gets its own value. No affected-row count is checked here, so
  ''' a key that matches nothing returns without a sign.
  ''' </summary>
  Public Sub UpdateAddressDetails()
    Dim sql As New SQLNative
    Dim s As New StringBuilder
    Dim Query As String

    sql.AddParameter("@mailing_flag", SqlDbType.Int, mailing_flag)
    s.Append("mailing_flag = @mailing_flag")

    sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
    s.Append(", contact_id = @contact_id")

    sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
    s.Append(", ol_client_id = @ol_client_id")

    sql.AddParameter("@tab_number", SqlDbType.Int, tab_number)
    s.Append(", tab_number = @tab_number")

    ' The single @address_id parameter serves both the Set list and the Where clause.
    sql.AddParameter("@address_id", SqlDbType.UniqueIdentifier, address_id)
    s.Append(", address_id = @address_id")

    sql.AddParameter("@address1", SqlDbType.NVarChar, address1)
    s.Append(", address1 = @address1")

    sql.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
    s.Append(", modify_date = @modify_date")

    sql.AddParameter("@billing_flag", SqlDbType.Int, billing_flag)
    s.Append(", billing_flag = @billing_flag")

    sql.AddParameter("@zip", SqlDbType.NVarChar, zip)
    s.Append(", zip = @zip")

    sql.AddParameter("@city", SqlDbType.NVarChar, city)
    s.Append(", city = @city")

    sql.AddParameter("@tab_name", SqlDbType.NVarChar, tab_name)
    s.Append(", tab_name = @tab_name")

    sql.AddParameter("@create_date", SqlDbType.DateTime, create_date)
    s.Append(", create_date = @create_date")

    sql.AddParameter("@address2", SqlDbType.NVarChar, address2)
    s.Append(", address2 = @address2")

    sql.AddParameter("@directory_flag", SqlDbType.Int, directory_flag)
    s.Append(", directory_flag = @directory_flag")

    sql.AddParameter("@sync_flag", SqlDbType.Int, sync_flag)
    s.Append(", sync_flag = @sync_flag")

    sql.AddParameter("@first_name", SqlDbType.NVarChar, first_name)
    s.Append(", first_name = @first_name")

    sql.AddParameter("@last_name", SqlDbType.NVarChar, last_name)
    s.Append(", last_name = @last_name")

    sql.AddParameter("@middle_initial", SqlDbType.NVarChar, middle_initial)
    s.Append(", middle_initial = @middle_initial")

    sql.AddParameter("@company_name", SqlDbType.NVarChar, company_name)
    s.Append(", company_name = @company_name")

    sql.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
    s.Append(", created_by_id = @created_by_id")

    sql.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
    s.Append(", modified_by_id = @modified_by_id")

    sql.AddParameter("@salutation", SqlDbType.NVarChar, salutation)
    s.Append(", salutation = @salutation")

    sql.AddParameter("@country", SqlDbType.NVarChar, country)
    s.Append(", country = @country")

    sql.AddParameter("@state", SqlDbType.NVarChar, state)
    s.Append(", state = @state")

    sql.AddParameter("@qblinkid", SqlDbType.NVarChar, qblinkid)
    s.Append(", qblinkid = @qblinkid")

    ' Example result: "Update address Set mailing_flag = @mailing_flag, ..., qblinkid = @qblinkid
    ' Where address_id = @address_id".
    Query = String.Format("Update address Set {0} Where address_id = @address_id", s.ToString)
    sql.ExecuteSql(Query, True)

  End Sub

  ''' <summary>
  ''' Makes the chosen tab the only address of the contact carrying the given billing_flag value.
  ''' First every row of the contact is cleared, then the row with the given tab_number gets the
  ''' value. Example: a contact has tabs 1, 2 and 3 with flags 1, 0 and 0. A call with tab 2 and
  ''' flag 1 gives 0, 0, 0 after the first step and 0, 1, 0 after the second. Passing 0 clears them
  ''' all. The result is a boxed Boolean, False if either statement throws.
  ''' </summary>
  Public Function Update_AddressBillingFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkbillingflag As Byte) As Object
    Dim Query As String
    Try
      Dim sql As New SQLNative
      ' Guid.ToString gives the hyphenated form, which SQL Server converts from the quoted string
      ' when comparing with contact_id.
      Query = "Update address Set billing_flag =0 Where contact_id ='" & _contactid.ToString & "'"
      sql.ExecuteSql(Query, False)
      Query = ""
      ' The Byte and Integer arguments are concatenated as decimal text. Example: flag 1 and tab 2
      ' produce "billing_flag =1 ... and tab_number=2". More than one row with that tab_number for
      ' the contact would all receive the value.
      Query = "Update address Set billing_flag =" & _chkbillingflag & " Where contact_id ='" & _contactid.ToString & "' and tab_number=" & _tabnum & ""
      sql.ExecuteSql(Query, False)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same clear-then-set sequence as the billing method, applied to directory_flag, with the same
  ''' boxed Boolean result.
  ''' </summary>
  Public Function Update_AddressDirectoryFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkDirectoryflag As Byte) As Object
    Dim Query As String
    Try
      Dim sql As New SQLNative
      Query = "Update address Set directory_flag =0 Where contact_id ='" & _contactid.ToString & "'"
      sql.ExecuteSql(Query, False)
      Query = ""
      Query = "Update address Set directory_flag =" & _chkDirectoryflag & " Where contact_id ='" & _contactid.ToString & "' and tab_number=" & _tabnum & ""
      sql.ExecuteSql(Query, False)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same clear-then-set sequence, applied to mailing_flag. After a call with a nonzero value, only
  ''' rows with the given tab_number are nonzero for that contact.
  ''' </summary>
  Public Function Update_AddressMailingFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkMailingflag As Byte) As Object
    Dim Query As String
    Try
      Dim sql As New SQLNative
      Query = "Update address Set mailing_flag =0 Where contact_id ='" & _contactid.ToString & "'"
      sql.ExecuteSql(Query, False)
      Query = ""
      Query = "Update address Set mailing_flag =" & _chkMailingflag & " Where contact_id ='" & _contactid.ToString & "' and tab_number=" & _tabnum & ""
      sql.ExecuteSql(Query, False)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same clear-then-set sequence, applied to sync_flag. Any exception from either statement is
  ''' swallowed and reported as False.
  ''' </summary>
  Public Function Update_AddressSyncFlag(ByVal _contactid As Guid, ByVal _tabnum As Integer, ByVal _chkSyncflag As Byte) As Object
    Dim Query As String
    Try
      Dim sql As New SQLNative
      Query = "Update address Set sync_flag =0 Where contact_id ='" & _contactid.ToString & "'"
      sql.ExecuteSql(Query, False)
      Query = ""
      Query = "Update address Set sync_flag =" & _chkSyncflag & " Where contact_id ='" & _contactid.ToString & "' and tab_number=" & _tabnum & ""
      sql.ExecuteSql(Query, False)
      Return True
    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Deletes by contact and tab rather than by address_id, so every row matching both values is
  ''' removed. The instance's fields are not read or cleared by this call.
  ''' </summary>
  Public Sub DeleteAddressDetails(ByVal id As System.Guid, ByVal tabnumber As Integer)
    Dim sql As New SQLNative()
    sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, id)
    sql.AddParameter("@tab_number", SqlDbType.Int, tabnumber)
    sql.ExecuteSql("Delete FROM address WHERE contact_id = @contact_id AND tab_number = @tab_number", True)
  End Sub

#End Region

End Class
