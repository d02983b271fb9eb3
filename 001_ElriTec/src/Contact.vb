' Maps one row of the contact table onto private fields exposed as properties, and adds shared
' helpers for billing status, payment totals, deletion and grid messages. An instance is filled
' either by the Guid constructor, which runs SELECT * and hands the reader to LoadFromReader, or
' by a caller's reader that is already positioned on a row. Create and Update send the fields back
' through SQLNative as named parameters. Delete first asks CheckRecordsForContact for a blocking
' message and removes rows only when that message is empty. Several shared methods read
' HttpContext.Current.Session ("cnGlobal", "gs_ol_client", "gs_user_id"), so they need a live web
' request with session state.
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls
Imports ElriTec.SQLNative
Public Class Contact

#Region "Private Properties"


	''' <summary>
	''' String fields start as String.Empty and Guid, Int32, Double and DateTime fields start at
	''' their type defaults. When LoadFromReader skips a NULL column, the field keeps this starting
	''' value, so a NULL text column reads back as "" and not Nothing.
	''' </summary>
	Private _contact_name As String = String.Empty
	Private _ol_client_id As Int32
	Private _company_name As String = String.Empty
	Private _contact_id As Guid
	Private _category As String = String.Empty
	Private _user_id As Guid

	Private _terms As Guid
	Private _account_number As String = String.Empty
	Private _job_title As String = String.Empty

	Private _clc_primarycommunication As String = String.Empty
	Private _first_name As String = String.Empty
	Private _last_name As String = String.Empty
	Private _salutation As String = String.Empty
	Private _name_suffix As String = String.Empty
	Private _middle_initial As String = String.Empty
	''' <summary>
	''' The three flag fields are Double, but LoadFromReader fills them with GetInt32 and Create and
	''' Update send them as SqlDbType.Float. The stored columns must therefore be integer for
	''' reading, while a Double is written on save.
	''' </summary>
	Private _clc_flag_active As [Double]
	Private _clc_flag_sync As [Double]
	Private _flag_lock As [Double]
	Private _clc_contact_name_display As String = String.Empty
	Private _clc_sync_method As String = String.Empty
	Private _misc_comments As String = String.Empty
	Private _misc_keywords As String = String.Empty
	Private _misc_referred As String = String.Empty
	Private _misc_assignedto As Guid
	Private _misc_image As String = String.Empty
	Private _create_date As DateTime
	Private _modify_date As DateTime
	Private _created_by_id As Guid
	Private _modified_by_id As Guid

	Private _clc_flag_billing As String = String.Empty
	Private _qb_id As String = String.Empty
	''' <summary>
	''' This field changes only through the property or LoadFromReader. gf_BillingColor writes the
	''' account balance straight to the database and does not touch any instance.
	''' </summary>
	Private _clc_account_balance As [Double]
	Private _contact_type As String = String.Empty
	Private _old_fmp_id As Guid
	Private _qblinkid As String = String.Empty
	Private _clc_primary_communication As String = String.Empty


	Private _clc_retainer_balance As [Double]

	''' <summary>
	''' The five fields below, like the event id further down, are never read by LoadFromReader and
	''' never written by Create or Update. The check-box insert and update methods are the only
	''' methods here that send these five to the database.
	''' </summary>
	Private _sort_order As Int32 ' Not Primary Key
	Private _contact_check_box_id As Guid ' Not Primary Key
	Private _is_selected As Int32 ' Not Primary Key
	Private _is_visible As Int32 ' Not Primary Key
	Private _vl_values_id As Guid ' Not Primary Key

#End Region

	#Region "Constructors"
	''' <summary>
	''' Leaves every field at its starting value. Newcontact uses this constructor and then sets
	''' only the id.
	''' </summary>
	Sub New()
	
	End Sub

	''' <summary>
	''' Loads one contact by primary key. The reader is closed on both branches, and when no row
	''' matches the constructor throws ApplicationException, so the caller never gets a half-empty
	''' object.
	''' </summary>
	Public Sub New(id As Guid)
		Dim reader As SqlClient.SqlDataReader
		Dim sql As New SQLNative
		sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, id)
	
		' SELECT * returns columns in table order, and LoadFromReader reads them by ordinal 0 to
		' 36. If a column is added before the end or the table's columns are reordered, every
		' later field loads from the wrong column or fails its typed getter.
		reader = sql.ExecuteSqlReader("SELECT * FROM contact WHERE contact_id = @contact_id")
	
		If reader.Read() Then
			LoadFromReader(reader)
			reader.Close()
		Else
			If Not reader.IsClosed Then reader.Close()
			Throw New ApplicationException("contact does not exist.")
		End If
	End Sub


	''' <summary>
	''' The caller must already have called Read and must supply the same column order as SELECT *
	''' FROM contact. This constructor does not advance, check or close the reader.
	''' </summary>
	Public Sub New(reader As SqlClient.SqlDataReader)
		LoadFromReader(reader)
	End Sub

#End Region

#Region "Public Properties"

	Public Property contact_name() As [String]
		Get
			Return _contact_name
		End Get
		Set(value As [String])
			_contact_name = value
		End Set
	End Property
	Public Property ol_client_id() As Int32
		Get
			Return _ol_client_id
		End Get
		Set(value As Int32)
			_ol_client_id = value
		End Set
	End Property
	Public Property company_name() As [String]
		Get
			Return _company_name
		End Get
		Set(value As [String])
			_company_name = value
		End Set
	End Property
	Public Property contact_id() As Guid
		Get
			Return _contact_id
		End Get
		Set(value As Guid)
			_contact_id = value
		End Set
	End Property
	Public Property category() As [String]
		Get
			Return _category
		End Get
		Set(value As [String])
			_category = value
		End Set
	End Property
	Public Property user_id() As Guid
		Get
			Return _user_id
		End Get
		Set(value As Guid)
			_user_id = value
		End Set
	End Property
	Public Property terms() As Guid
		Get
			Return _terms
		End Get
		Set(value As Guid)
			_terms = value
		End Set
	End Property
	Public Property account_number() As [String]
		Get
			Return _account_number
		End Get
		Set(value As [String])
			_account_number = value
		End Set
	End Property
	Public Property job_title() As [String]
		Get
			Return _job_title
		End Get
		Set(value As [String])
			_job_title = value
		End Set
	End Property
	Public Property clc_primarycommunication() As [String]
		Get
			Return _clc_primarycommunication
		End Get
		Set(value As [String])
			_clc_primarycommunication = value
		End Set
	End Property
	Public Property first_name() As [String]
		Get
			Return _first_name
		End Get
		Set(value As [String])
			_first_name = value
		End Set
	End Property
	Public Property last_name() As [String]
		Get
			Return _last_name
		End Get
		Set(value As [String])
			_last_name = value
		End Set
	End Property
	Public Property salutation() As [String]
		Get
			Return _salutation
		End Get
		Set(value As [String])
			_salutation = value
		End Set
	End Property
	Public Property name_suffix() As [String]
		Get
			Return _name_suffix
		End Get
		Set(value As [String])
			_name_suffix = value
		End Set
	End Property
	Public Property middle_initial() As [String]
		Get
			Return _middle_initial
		End Get
		Set(value As [String])
			_middle_initial = value
		End Set
	End Property
	Public Property clc_flag_active() As [Double]
		Get
			Return _clc_flag_active
		End Get
		Set(value As [Double])
			_clc_flag_active = value
		End Set
	End Property
	Public Property clc_flag_sync() As [Double]
		Get
			Return _clc_flag_sync
		End Get
		Set(value As [Double])
			_clc_flag_sync = value
		End Set
	End Property
	Public Property flag_lock() As [Double]
		Get
			Return _flag_lock
		End Get
		Set(value As [Double])
			_flag_lock = value
		End Set
	End Property

	Public Property clc_contact_name_display() As [String]
		Get
			Return _clc_contact_name_display
		End Get
		Set(value As [String])
			_clc_contact_name_display = value

		End Set
	End Property
	Public Property clc_sync_method() As [String]
		Get
			Return _clc_sync_method
		End Get
		Set(value As [String])
			_clc_sync_method = value
		End Set
	End Property
	Public Property misc_comments() As [String]
		Get
			Return _misc_comments
		End Get
		Set(value As [String])
			_misc_comments = value
		End Set
	End Property
	Public Property misc_keywords() As [String]
		Get
			' The getter returns at most the first 1000 characters, while the setter keeps the
			' whole value. Create and Update read through the getter, so a 1200-character keyword
			' string is saved as its first 1000 characters.
			Return Left(_misc_keywords, 1000)
		End Get
		Set(value As [String])
			_misc_keywords = value
		End Set
	End Property
	Public Property misc_referred() As [String]
		Get
			Return _misc_referred
		End Get
		Set(value As [String])
			_misc_referred = value
		End Set
	End Property
	Public Property misc_assignedto() As Guid
		Get
			Return _misc_assignedto
		End Get
		Set(value As Guid)
			_misc_assignedto = value
		End Set
	End Property
	Public Property misc_image() As [String]
		Get
			Return _misc_image
		End Get
		Set(value As [String])
			_misc_image = value
		End Set
	End Property
	Public Property create_date() As DateTime
		Get
			Return _create_date
		End Get
		Set(value As DateTime)
			_create_date = value
		End Set
	End Property
	Public Property modify_date() As DateTime
		Get
			Return _modify_date
		End Get
		Set(value As DateTime)
			_modify_date = value
		End Set
	End Property
	Public Property created_by_id() As Guid
		Get
			Return _created_by_id
		End Get
		Set(value As Guid)
			_created_by_id = value
		End Set
	End Property
	Public Property modified_by_id() As Guid
		Get
			Return _modified_by_id
		End Get
		Set(value As Guid)
			_modified_by_id = value
		End Set
	End Property
	Public Property clc_flag_billing() As [String]
		Get
			Return _clc_flag_billing
		End Get
		Set(value As [String])
			_clc_flag_billing = value
		End Set
	End Property
	Public Property qb_id() As [String]
		Get
			Return _qb_id
		End Get
		Set(value As [String])
			_qb_id = value
		End Set
	End Property
	Public Property clc_account_balance() As [Double]
		Get
			Return _clc_account_balance
		End Get
		Set(value As [Double])
			_clc_account_balance = value
		End Set
	End Property
	Public Property contact_type() As [String]
		Get
			Return _contact_type
		End Get
		Set(value As [String])
			_contact_type = value
		End Set
	End Property
	Public Property old_fmp_id() As Guid
		Get
			Return _old_fmp_id
		End Get
		Set(value As Guid)
			_old_fmp_id = value
		End Set
	End Property
	Public Property qblinkid() As [String]
		Get
			Return _qblinkid
		End Get
		Set(value As [String])
			_qblinkid = value
		End Set
	End Property
	Public Property clc_primary_communication() As [String]
		Get
			Return _clc_primary_communication
		End Get
		Set(value As [String])
			_clc_primary_communication = value
		End Set
	End Property

	Public Property clc_retainer_balance() As [Double]
		Get
			Return _clc_retainer_balance
		End Get
		Set(value As [Double])
			_clc_retainer_balance = value

		End Set
	End Property

	''' <summary>
	''' These check-box properties only carry values into InsertCheckBoxDtails and
	''' UpdateCheckBoxDtails.
	''' </summary>
	Public Property sort_order As Int32
		Get
			Return Me._sort_order
		End Get
		Set(ByVal value As Int32)
			Me._sort_order = value
		End Set
	End Property


	Public Property contact_check_box_id As Guid
		Get
			Return Me._contact_check_box_id
		End Get
		Set(ByVal value As Guid)
			Me._contact_check_box_id = value
		End Set
	End Property

	Public Property is_selected As Int32
		Get
			Return Me._is_selected
		End Get
		Set(ByVal value As Int32)
			Me._is_selected = value
		End Set
	End Property

	Public Property is_visible As Int32
		Get
			Return Me._is_visible
		End Get
		Set(ByVal value As Int32)
			Me._is_visible = value
		End Set
	End Property

	Public Property vl_values_id As Guid
		Get
			Return Me._vl_values_id
		End Get
		Set(ByVal value As Guid)
			Me._vl_values_id = value
		End Set
	End Property

	''' <summary>
	''' Held in memory only: the loading, insert and update methods of this class neither fill nor
	''' save it.
	''' </summary>
	Dim __event_id As Guid

	Public Property event_id As Guid
		Get
			Return Me.__event_id
		End Get
		Set(ByVal value As Guid)
			Me.__event_id = value
		End Set
	End Property

#End Region

#Region "Shared Methods"
	''' <summary>
	'''This Method Creates a new contact object
	''' </summary>
	''' <param name="id">The primary key</param>
	''' <returns>contact, new contact object</returns>
	Public Shared Function Newcontact(id As Guid) As contact
		' Nothing reaches the database here. Every other field keeps its default until the caller
		' sets it, and the row is inserted only by a later call to Create.
		Dim s As New contact()
		s.contact_id = id
		Return s
	End Function
	Public Shared Function Getcontact(id As Guid) As contact
		' Queries the database through the Guid constructor, so a missing id surfaces as
		' ApplicationException here.
		Dim s As New contact(id)
		Return s
	End Function

	''' <summary>
	''' Recomputes the contact's billing status and balance in the database and returns True, or
	''' False when any exception occurs. There is no declared return type, so the Boolean comes back
	''' as Object. The status is "red" when billed minus paid is above 0, "green" when it is 0 or
	''' less and something was billed, and "yellow" when nothing was billed.
	''' </summary>
	Public Shared Function gf_BillingColor(pContactID As String)
		Try
			Dim vSQL As String
			Dim vResult As String
			Dim vTotalBilled As Decimal
			Dim vTotalPaid As Decimal
			Dim vAO As New SQLNative
			' Guid.Parse throws FormatException for text that is not a Guid, which the Catch turns
			' into False before any query runs. A valid id is rewritten in Guid's standard text
			' form before it is placed in both queries.
			pContactID = Guid.Parse(pContactID).ToString()
			vResult = String.Empty
			'Get Billing Information
			vSQL = "SELECT SUM(ISNULL(invoice_amount, 0)) " &
			  "  FROM Invoice" &
				" WHERE contact_id = '" & pContactID & "'" &
			  " AND remit_date < '" & AOCulture.gf_ConvertToSystemDate(Date.Today) & "'"
			' A contact with no matching invoices gives a NULL sum. Appending "" turns that into
			' an empty string, and an empty string parses to 0, so the total falls back to 0.
			' Invoices count only when remit_date is strictly before today.
			vTotalBilled = ParseScalarDecimal(gf_ExecuteQueryScalar(vSQL, HttpContext.Current.Session("cnGlobal")) & "")

			' Payments count when flag_payment_to_retainer is anything but 1, with NULL counting
			' as not flagged. The date test here is "on or before today", while invoices must be
			' strictly before today, so a payment dated today counts against invoices that do not
			' count yet.
			vSQL = "SELECT SUM(ISNULL(amount, 0)) " &
			  "  FROM transaction_table" &
				" WHERE contact_id = '" & pContactID & "'" &
				" AND (flag_payment_to_retainer <> 1  or flag_payment_to_retainer is Null) AND " &
				"transaction_date <= '" & AOCulture.gf_ConvertToSystemDate(Date.Today) & "'"
			vTotalPaid = ParseScalarDecimal(gf_ExecuteQueryScalar(vSQL, HttpContext.Current.Session("cnGlobal")) & "")

			' The Decimal difference is converted to text in vResult, and that text is what
			' IsNumeric, CDbl and the Money parameter receive.
			vResult = vTotalBilled - vTotalPaid
			If IsNumeric(vResult) Then

				' The status and the balance are written together in one statement, so they cannot
				' disagree for this contact after a successful run.
				vSQL = "Update contact Set clc_flag_billing = @clc_flag_billing, clc_account_balance = @clc_account_balance WHERE contact_id = '" & pContactID & "'"
				' Worked cases: billed 500 and paid 500 gives 0, which is "green". Billed 0 and
				' paid 50 gives -50, which is "yellow" because nothing was billed. Billed 500 and
				' paid 200 gives 300, which is "red" with balance 300.
				If CDbl(vResult) <= 0 Then     'no balance
					If vTotalBilled = 0 Then
						vAO.AddParameter("@clc_flag_billing", SqlDbType.Text, "yellow")    'status
					Else
						vAO.AddParameter("@clc_flag_billing", SqlDbType.Text, "green")    'status
					End If
				Else
					vAO.AddParameter("@clc_flag_billing", SqlDbType.Text, "red")    'status
				End If
				vAO.AddParameter("@clc_account_balance", SqlDbType.Money, vResult)
				vAO.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, Guid.Parse(pContactID))
				vAO.ExecuteSql(vSQL, True)

			End If
			' Reached whenever no exception occurred, including the case where the UPDATE matched
			' no contact row.
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Parses with NumberStyles.Number under the current culture, so thousands separators and a
	''' leading sign are accepted. Under en-US "1,234.50" gives 1234.50. Empty or unparsable text
	''' gives 0 instead of throwing.
	''' </summary>
	Friend Shared Function ParseScalarDecimal(value As String) As Decimal
		Dim result As Decimal
		If Decimal.TryParse(value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture, result) Then Return result
		Return 0
	End Function
	'----------------------------------------------------------------------------------------
	Public Shared Function fg_UpdateModifyDate(contact_id As Guid, modify_date As System.DateTime) As Integer
		Try
			Dim sql As New SQLNative()
			Using cn As New SqlClient.SqlConnection(sql.ConnectionString)
				' The connection was just created, so this test always opens it.
				If cn.State <> ConnectionState.Open Then cn.Open()
				Dim cmd As SqlClient.SqlCommand = cn.CreateCommand()

				With cmd
					.CommandText = "update contact set modify_date=@modify_date where contact_id=@contact_id"
					.CommandType = CommandType.Text
					.Transaction = Nothing
					.Parameters.Clear()
					.Parameters.Add(New SqlClient.SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = contact_id
					.Parameters.Add(New SqlClient.SqlParameter("@modify_date", SqlDbType.DateTime)).Value = modify_date
				End With
				Return cmd.ExecuteNonQuery
			End Using
		Catch ex As SqlClient.SqlException
			Throw ex
		Catch ex As Exception
			Throw ex
		End Try
	End Function
	'----------------------------------------------------------------------------------------
	Public Shared Function gf_GetMACSetting() As String
		Try
			Dim vResult As String
			Dim vSQL As String

			' ToUpper makes the user-agent match case-insensitive.
			If HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT").ToUpper.Contains("MACINTOSH") Then
				vSQL = "SELECT mac_contacts_client FROM user_sync_options WHERE user_id='" & HttpContext.Current.Session("gs_user_id") & "'"
				vResult = gf_ExecuteQueryScalar(vSQL, HttpContext.Current.Session("cnGlobal"))

				' VB treats Nothing as equal to "" here, so a missing row or a NULL value also
				' falls back to "Outlook". If any exception is swallowed below, the function
				' also returns "Outlook".
				If vResult <> "" Then
					Return vResult
				Else
					Return "Outlook"
				End If
			Else
				Return "Outlook"
			End If

		Catch ex As Exception
			Return "Outlook"
		End Try
	End Function
	'----------------------------------------------------------------------------------------
#End Region

	''' <summary>
	''' Does nothing when the reader is Nothing or closed. Each column is read by ordinal only when
	''' it is not NULL, so a NULL column keeps the field's current value. Each typed getter throws
	''' InvalidCastException when the column's actual type differs, for example a
	''' non-uniqueidentifier value at ordinal 3.
	''' </summary>
	Protected Sub LoadFromReader(reader As SqlClient.SqlDataReader)
		If (IsNothing(reader) = False AndAlso reader.IsClosed = False) Then


			If Not reader.IsDBNull(0) Then _contact_name = reader.GetString(0)
			If Not reader.IsDBNull(1) Then _ol_client_id = reader.GetInt32(1)
			If Not reader.IsDBNull(2) Then _company_name = reader.GetString(2)
			If Not reader.IsDBNull(3) Then _contact_id = reader.GetGuid(3)
			If Not reader.IsDBNull(4) Then _category = reader.GetString(4)
			If Not reader.IsDBNull(5) Then _user_id = reader.GetGuid(5)
			If Not reader.IsDBNull(6) Then _terms = reader.GetGuid(6)
			If Not reader.IsDBNull(7) Then _account_number = reader.GetString(7)
			If Not reader.IsDBNull(8) Then _job_title = reader.GetString(8)
			If Not reader.IsDBNull(9) Then _clc_primarycommunication = reader.GetString(9)
			If Not reader.IsDBNull(10) Then _first_name = reader.GetString(10)
			If Not reader.IsDBNull(11) Then _last_name = reader.GetString(11)
			If Not reader.IsDBNull(12) Then _salutation = reader.GetString(12)
			If Not reader.IsDBNull(13) Then _name_suffix = reader.GetString(13)
			If Not reader.IsDBNull(14) Then _middle_initial = reader.GetString(14)
			' Read with GetInt32 and widened to Double. A column stored as float would make these
			' three calls throw.
			If Not reader.IsDBNull(15) Then _clc_flag_active = reader.GetInt32(15)
			If Not reader.IsDBNull(16) Then _clc_flag_sync = reader.GetInt32(16)
			If Not reader.IsDBNull(17) Then _flag_lock = reader.GetInt32(17)
			If Not reader.IsDBNull(18) Then _clc_contact_name_display = reader.GetString(18)
			If Not reader.IsDBNull(19) Then _clc_sync_method = reader.GetString(19)
			If Not reader.IsDBNull(20) Then _misc_comments = reader.GetString(20)
			If Not reader.IsDBNull(21) Then _misc_keywords = reader.GetString(21)
			If Not reader.IsDBNull(22) Then _misc_referred = reader.GetString(22)
			If Not reader.IsDBNull(23) Then _misc_assignedto = reader.GetGuid(23)
			If Not reader.IsDBNull(24) Then _misc_image = reader.GetString(24)
			If Not reader.IsDBNull(25) Then _create_date = reader.GetDateTime(25)
			If Not reader.IsDBNull(26) Then _modify_date = reader.GetDateTime(26)
			If Not reader.IsDBNull(27) Then _created_by_id = reader.GetGuid(27)
			If Not reader.IsDBNull(28) Then _modified_by_id = reader.GetGuid(28)
			If Not reader.IsDBNull(29) Then _clc_flag_billing = reader.GetString(29)
			If Not reader.IsDBNull(30) Then _qb_id = reader.GetString(30)
			' The two balances are read with GetDouble, so their columns must be float.
			If Not reader.IsDBNull(31) Then _clc_account_balance = reader.GetDouble(31)
			If Not reader.IsDBNull(32) Then _contact_type = reader.GetString(32)
			If Not reader.IsDBNull(33) Then _old_fmp_id = reader.GetGuid(33)
			If Not reader.IsDBNull(34) Then _qblinkid = reader.GetString(34)
			If Not reader.IsDBNull(35) Then _clc_primary_communication = reader.GetString(35)
			If Not reader.IsDBNull(36) Then _clc_retainer_balance = reader.GetDouble(36)

		End If
	End Sub


	Public Sub Create()
		Dim sql As New SQLNative
		Dim fields As New StringBuilder


		sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
		fields.Append("@contact_id")
		sql.AddParameter("@contact_name", SqlDbType.NVarChar, contact_name)
		fields.Append(", @contact_name")
		sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
		fields.Append(", @ol_client_id")
		sql.AddParameter("@company_name", SqlDbType.NVarChar, company_name)
		fields.Append(", @company_name")
		sql.AddParameter("@category", SqlDbType.NVarChar, category)
		fields.Append(", @category")
		sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, user_id)
		fields.Append(", @user_id")
		sql.AddParameter("@terms", SqlDbType.UniqueIdentifier, terms)
		fields.Append(", @terms")
		sql.AddParameter("@account_number", SqlDbType.NVarChar, account_number)
		fields.Append(", @account_number")
		sql.AddParameter("@job_title", SqlDbType.NVarChar, job_title)
		fields.Append(", @job_title")
		sql.AddParameter("@clc_primarycommunication", SqlDbType.NVarChar, clc_primarycommunication)
		fields.Append(", @clc_primarycommunication")
		sql.AddParameter("@first_name", SqlDbType.NVarChar, first_name)
		fields.Append(", @first_name")
		sql.AddParameter("@last_name", SqlDbType.NVarChar, last_name)
		fields.Append(", @last_name")
		sql.AddParameter("@salutation", SqlDbType.NVarChar, salutation)
		fields.Append(", @salutation")
		sql.AddParameter("@name_suffix", SqlDbType.NVarChar, name_suffix)
		fields.Append(", @name_suffix")
		sql.AddParameter("@middle_initial", SqlDbType.NVarChar, middle_initial)
		fields.Append(", @middle_initial")
		sql.AddParameter("@clc_flag_active", SqlDbType.Float, clc_flag_active)
		fields.Append(", @clc_flag_active")
		sql.AddParameter("@clc_flag_sync", SqlDbType.Float, clc_flag_sync)
		fields.Append(", @clc_flag_sync")
		sql.AddParameter("@flag_lock", SqlDbType.Float, flag_lock)
		fields.Append(", @flag_lock")
		sql.AddParameter("@clc_contact_name_display", SqlDbType.NVarChar, clc_contact_name_display)
		fields.Append(", @clc_contact_name_display")
		sql.AddParameter("@clc_sync_method", SqlDbType.NVarChar, clc_sync_method)
		fields.Append(", @clc_sync_method")
		sql.AddParameter("@misc_comments", SqlDbType.NVarChar, misc_comments)
		fields.Append(", @misc_comments")
		sql.AddParameter("@misc_keywords", SqlDbType.NVarChar, misc_keywords)
		fields.Append(", @misc_keywords")
		sql.AddParameter("@misc_referred", SqlDbType.NVarChar, misc_referred)
		fields.Append(", @misc_referred")
		sql.AddParameter("@misc_assignedto", SqlDbType.UniqueIdentifier, misc_assignedto)
		fields.Append(", @misc_assignedto")
		sql.AddParameter("@misc_image", SqlDbType.NText, misc_image)
		fields.Append(", @misc_image")
		sql.AddParameter("@create_date", SqlDbType.DateTime, create_date)
		fields.Append(", @create_date")
		sql.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
		fields.Append(", @modify_date")
		sql.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
		fields.Append(", @created_by_id")
		sql.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
		fields.Append(", @modified_by_id")
		sql.AddParameter("@clc_flag_billing", SqlDbType.NVarChar, clc_flag_billing)
		fields.Append(", @clc_flag_billing")
		sql.AddParameter("@qb_id", SqlDbType.NVarChar, qb_id)
		fields.Append(", @qb_id")
		sql.AddParameter("@clc_account_balance", SqlDbType.Float, clc_account_balance)
		fields.Append(", @clc_account_balance")
		sql.AddParameter("@contact_type", SqlDbType.NVarChar, contact_type)
		fields.Append(", @contact_type")
		sql.AddParameter("@old_fmp_id", SqlDbType.UniqueIdentifier, old_fmp_id)
		fields.Append(", @old_fmp_id")
		sql.AddParameter("@qblinkid", SqlDbType.NVarChar, qblinkid)
		fields.Append(", @qblinkid")
		sql.AddParameter("@clc_primary_communication", SqlDbType.NVarChar, clc_primary_communication)
		fields.Append(", @clc_primary_communication")
		sql.AddParameter("@clc_retainer_balance", SqlDbType.Float, clc_retainer_balance)
		fields.Append(", @clc_retainer_balance")

		' The same StringBuilder supplies both lists, which keeps columns and values in the same
		' order.
		Dim sqlStatement As String = String.Format("Insert Into contact ({0}) Values ({1})", fields.ToString().Replace("@", ""), fields.ToString())
		sql.ExecuteSql(sqlStatement, True)

	End Sub

	''' <summary>
	''' Writes every mapped column, create_date and created_by_id included, from the current field
	''' values. An instance that was not fully loaded first would overwrite the stored row with
	''' String.Empty, Guid.Empty, 0 or DateTime.MinValue.
	''' </summary>
	Public Sub Update()
		Dim sql As New SQLNative()
		Dim fields As New StringBuilder
		sql.AutoCloseConnection = True
		' contact_id appears both in the SET list, where it is set to itself, and in the WHERE
		' clause. An instance whose id matches no row changes nothing.
		sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
		fields.Append("contact_id = @contact_id")
		sql.AddParameter("@contact_name", SqlDbType.NText, contact_name)
		fields.Append(", contact_name = @contact_name")
		sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
		fields.Append(", ol_client_id = @ol_client_id")
		sql.AddParameter("@company_name", SqlDbType.NText, company_name)
		fields.Append(", company_name = @company_name")
		sql.AddParameter("@category", SqlDbType.NText, category)
		fields.Append(", category = @category")
		sql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, user_id)
		fields.Append(", user_id = @user_id")
		sql.AddParameter("@terms", SqlDbType.UniqueIdentifier, terms)
		fields.Append(", terms = @terms")
		sql.AddParameter("@account_number", SqlDbType.NText, account_number)
		fields.Append(", account_number = @account_number")
		sql.AddParameter("@job_title", SqlDbType.NText, job_title)
		fields.Append(", job_title = @job_title")
		sql.AddParameter("@clc_primarycommunication", SqlDbType.NText, clc_primarycommunication)
		fields.Append(", clc_primarycommunication = @clc_primarycommunication")
		sql.AddParameter("@first_name", SqlDbType.NText, first_name)
		fields.Append(", first_name = @first_name")
		sql.AddParameter("@last_name", SqlDbType.NText, last_name)
		fields.Append(", last_name = @last_name")
		sql.AddParameter("@salutation", SqlDbType.NText, salutation)
		fields.Append(", salutation = @salutation")
		sql.AddParameter("@name_suffix", SqlDbType.NText, name_suffix)
		fields.Append(", name_suffix = @name_suffix")
		sql.AddParameter("@middle_initial", SqlDbType.NText, middle_initial)
		fields.Append(", middle_initial = @middle_initial")
		sql.AddParameter("@clc_flag_active", SqlDbType.Float, clc_flag_active)
		fields.Append(", clc_flag_active = @clc_flag_active")
		sql.AddParameter("@clc_flag_sync", SqlDbType.Float, clc_flag_sync)
		fields.Append(", clc_flag_sync = @clc_flag_sync")
		sql.AddParameter("@flag_lock", SqlDbType.Float, flag_lock)
		fields.Append(", flag_lock = @flag_lock")
		sql.AddParameter("@clc_contact_name_display", SqlDbType.NText, clc_contact_name_display)
		fields.Append(", clc_contact_name_display = @clc_contact_name_display")
		sql.AddParameter("@clc_sync_method", SqlDbType.NText, clc_sync_method)
		fields.Append(", clc_sync_method = @clc_sync_method")
		sql.AddParameter("@misc_comments", SqlDbType.NText, misc_comments)
		fields.Append(", misc_comments = @misc_comments")
		sql.AddParameter("@misc_keywords", SqlDbType.NText, misc_keywords)
		fields.Append(", misc_keywords = @misc_keywords")
		sql.AddParameter("@misc_referred", SqlDbType.NText, misc_referred)
		fields.Append(", misc_referred = @misc_referred")

		sql.AddParameter("@misc_assignedto", SqlDbType.UniqueIdentifier, misc_assignedto)
		fields.Append(", misc_assignedto = @misc_assignedto")
		sql.AddParameter("@misc_image", SqlDbType.NText, misc_image)
		fields.Append(", misc_image = @misc_image")
		sql.AddParameter("@create_date", SqlDbType.DateTime, create_date)
		fields.Append(", create_date = @create_date")
		sql.AddParameter("@modify_date", SqlDbType.DateTime, modify_date)
		fields.Append(", modify_date = @modify_date")
		sql.AddParameter("@created_by_id", SqlDbType.UniqueIdentifier, created_by_id)
		fields.Append(", created_by_id = @created_by_id")
		sql.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, modified_by_id)
		fields.Append(", modified_by_id = @modified_by_id")
		sql.AddParameter("@clc_flag_billing", SqlDbType.NText, clc_flag_billing)
		fields.Append(", clc_flag_billing = @clc_flag_billing")
		sql.AddParameter("@qb_id", SqlDbType.NText, qb_id)
		fields.Append(", qb_id = @qb_id")
		sql.AddParameter("@clc_account_balance", SqlDbType.Float, clc_account_balance)
		fields.Append(", clc_account_balance = @clc_account_balance")
		sql.AddParameter("@contact_type", SqlDbType.NText, contact_type)
		fields.Append(", contact_type = @contact_type")
		sql.AddParameter("@old_fmp_id", SqlDbType.UniqueIdentifier, old_fmp_id)
		fields.Append(", old_fmp_id = @old_fmp_id")
		sql.AddParameter("@qblinkid", SqlDbType.NText, qblinkid)
		fields.Append(", qblinkid = @qblinkid")
		sql.AddParameter("@clc_primary_communication", SqlDbType.NText, clc_primary_communication)
		fields.Append(", clc_primary_communication = @clc_primary_communication")
		sql.AddParameter("@clc_retainer_balance", SqlDbType.Float, clc_retainer_balance)
		fields.Append(", clc_retainer_balance = @clc_retainer_balance")


		' Every parameter in the SET list was added to the same SQLNative instance above, so the
		' statement and its parameters always match.
		Dim stmt As [String] = [String].Format("Update contact Set {0} Where contact_id = @contact_id", fields.ToString())
		sql.ExecuteSql(stmt, True)

	End Sub
	''' <summary>
	''' Calls the shared Delete, but the message it returns is not passed on, so the caller cannot
	''' tell whether CheckRecordsForContact blocked the deletion.
	''' </summary>
	Public Sub Delete()
		contact.Delete(_contact_id)
	End Sub
	''' <summary>
	''' Sends the check-box fields, the contact id and ol_client_id to the stored procedure
	''' sp_ContactCheckBox_INS_byPK. None of the other contact fields are sent.
	''' </summary>
	Public Sub InsertCheckBoxDtails()

		Dim sql As New SQLNative
		Dim fields As New StringBuilder


		sql.AddParameter("@contact_check_box_id", SqlDbType.UniqueIdentifier, Me.contact_check_box_id)
		sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
		sql.AddParameter("@is_selected", SqlDbType.Int, is_selected)
		sql.AddParameter("@is_visible", SqlDbType.Int, is_visible)
		sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
		sql.AddParameter("@sort_order", SqlDbType.Int, sort_order)
		sql.AddParameter("@vl_values_id ", SqlDbType.UniqueIdentifier, vl_values_id)

		sql.ExecuteSP("sp_ContactCheckBox_INS_byPK")

	End Sub

	''' <summary>
	''' Sends the same parameter set as the insert method, to sp_ContactCheckBox_UPDATE_byPK.
	''' </summary>
	Public Sub UpdateCheckBoxDtails()
		Dim sql As New SQLNative
		Dim fields As New StringBuilder

		sql.AddParameter("@contact_check_box_id", SqlDbType.UniqueIdentifier, Me.contact_check_box_id)
		sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
		sql.AddParameter("@is_selected", SqlDbType.Int, is_selected)
		sql.AddParameter("@is_visible", SqlDbType.Int, is_visible)
		sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
		sql.AddParameter("@sort_order", SqlDbType.Int, sort_order)
		sql.AddParameter("@vl_values_id ", SqlDbType.UniqueIdentifier, vl_values_id)

		sql.ExecuteSP("sp_ContactCheckBox_UPDATE_byPK")
	End Sub

	''' <summary>
	''' Returns the blocking message from CheckRecordsForContact without deleting anything, or ""
	''' after deleting. A delete runs in three steps: the contact row goes first, then each
	''' user_sync_Contact row for the id is copied into sync_deleted_items, and finally those sync
	''' rows are deleted. The copy must happen before the last step, or there would be nothing left
	''' to copy.
	''' </summary>
	Public Shared Function Delete(id As Guid) As [String]
		Dim check As [String] = CheckRecordsForContact(id)
		If check = "" Then
			Dim MyAo As New SQLNative
			MyAo.ExecuteScalar("Delete contact Where contact_id = '" & id.ToString() & "'")
			Dim query As String = "SELECT * FROM user_sync_Contact where contact_id='" & id.ToString() & "'"
			Dim dt As DataTable = TypeHelper.gf_GetDataTable(query)
			For Each dr In dt.Rows
				' Each copy gets a new Guid, a fixed ol_client_id of 1, item type 'Contact' and
				' the server's getdate(). Single quotes inside the three sync id values are
				' doubled so that each value stays inside its SQL string literal.
				query = "INSERT INTO sync_deleted_items(sync_deleted_item_id,ol_client_id,item_type,sync_id_outlook,sync_id_entourage,sync_id_apple,contact_id,delete_date,user_id) values('" + System.Guid.NewGuid.ToString() + "',1,'Contact','" & dr("sync_id_outlook").ToString().Replace("'", "''") & "','" & dr("sync_id_entourage").ToString().Replace("'", "''") & "','" & dr("sync_id_apple").ToString().Replace("'", "''") & "','" & dr("contact_id").ToString() & "',getdate(),'" & dr("user_id").ToString() & "')"
				MyAo.ExecuteSql(query, False)
			Next
			MyAo.ExecuteScalar("Delete user_sync_contact Where contact_id = '" & id.ToString() & "'")
		Else
			Return check
		End If
		Return ""
	End Function
	''' <summary>
	''' Runs two scalar queries on one command. The first computes overpayments minus refunds for
	''' the contact and client, and that result decides whether refunds are subtracted in the second
	''' query, which sums the rounded payment amounts.
	''' </summary>
	Public Shared Function gf_ContactTotalPaid(contact_id As Guid, olclientID As Short) As Decimal
		Dim MyAO As New SQLNative
		Using cn As New SqlClient.SqlConnection(MyAO.ConnectionString)
			If cn.State <> ConnectionState.Open Then cn.Open()
			Dim cmd As SqlClient.SqlCommand = cn.CreateCommand()
			Dim vResult As String
			Dim vt As Object

			With cmd
				' Each SUM(CASE ...) without an ELSE is NULL when no item of that type exists, so
				' the difference is NULL unless both types are present. The WHERE test on
				' t1.contact_id drops items that have no matching transaction row.
				.CommandText = "SELECT SUM(CASE WHEN T.trans_type = 'Overpayment' THEN T.amount END) - SUM(CASE WHEN T.trans_type = 'Refund' THEN T.amount END) AS REM FROM [transaction_items] T LEFT JOIN [transaction_table] t1 	ON t.trans_id = t1.trans_id     WHERE  t1.contact_id =@contact_id AND T.ol_client_id = @ol_client_id"
				.Parameters.Add(New SqlClient.SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = contact_id
				.Parameters.Add(New SqlClient.SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
				.Transaction = Nothing

				' A NULL result comes back as DBNull, whose ToString is "". Non-numeric text
				' becomes 0 and an exact 0 becomes 1, so refunds are later included only when the
				' difference is 0 or positive. For example, overpayment 100 and refund 40 gives
				' 60, so refunds count as -40. Overpayment 50 and refund 80 gives -30, so refunds
				' are left out.
				vResult = cmd.ExecuteScalar().ToString

				If Not IsNumeric(vResult) Then
					vResult = 0
				ElseIf CDbl(vResult) = 0 Then
					vResult = 1
				End If

				' Each item is rounded to 2 places before summing. Payment, Overpayment and Credit
				' items add their amount. Retainer items add only when the parent transaction has
				' flag_payment_from_retainer = 1 and the item's flag_retainer_refund is NULL or 0.
				' Every other type maps to NULL, which SUM ignores.
				.CommandText = "SELECT    SUM   ( ROUND( CASE " &
				" WHEN T.trans_type = 'Payment' THEN T.amount " &
				" WHEN T.trans_type = 'Overpayment' THEN T.amount " &
				" WHEN T.trans_type = 'Credit' THEN T.amount "
				If CDbl(vResult) > 0 Then
					.CommandText &= "   WHEN T.trans_type = 'Refund' THEN T.amount * -1 "
				End If
				.CommandText &= " WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1  AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount " &
				" ELSE NULL  END  ,2)) AS 'Payment'" &
				"        FROM  [transaction_items] T 	LEFT JOIN [transaction_table] t1 " &
				"	ON t.trans_id = t1.trans_id        WHERE  t1.contact_id =@contact_id AND T.ol_client_id = @ol_client_id"

				.CommandType = CommandType.Text
				.Transaction = Nothing

				vt = cmd.ExecuteScalar

				' Appending "" turns a DBNull result into "", so a contact with no counted items
				' returns 0. Decimal.Parse otherwise reads the value under the current culture.
				If vt & "" <> "" Then
					Return Decimal.Parse(vt.ToString())
				Else
					Return 0.00
				End If

			End With
		End Using

	End Function
	''' <summary>
	''' Runs one COUNT query per related table in a fixed order and returns the message for the
	''' first table with any rows, or "" when all counts are 0. Most checks are scoped to the
	''' session's gs_ol_client. Integer.Parse throws if a scalar comes back as anything but integer
	''' text, and that exception reaches Delete's caller.
	''' </summary>
	Public Shared Function CheckRecordsForContact(contact_id As Guid) As String
		Dim query As String = ""
		Dim results As String = ""
		query = "SELECT COUNT(DC.document_id) FROM document_contact DC WHERE DC.contact_id = '" + contact_id.ToString & "' AND DC.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Documents to the system." & vbCrLf
			results = results & "Try deleting the Documents first before attempting to delete this Contact."
			Return results
		End If
		query = "SELECT COUNT(DC.drawing_id) FROM drawing_contact DC WHERE DC.contact_id = '" + contact_id.ToString & "' AND DC.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Drawings to the system." & vbCrLf
			results = results & "Try deleting the Drawings first before attempting to delete this Contact."
			Return results
		End If
		' Not scoped to gs_ol_client. It also counts events where the attendee's user_id equals
		' this contact's user_id, and when that user_id is NULL the second test matches nothing.
		query = "SELECT COUNT(EA.event_id) FROM event_attendee EA WHERE EA.contact_id = '" + contact_id.ToString + "'"
		query = query + " OR EA.user_id = (SELECT C.user_id from contact C where C.contact_id='" + contact_id.ToString + "')"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Events to the system." & vbCrLf
			results = results & "Try deleting the Events first before attempting to delete this Contact."
			Return results
		End If
		query = "SELECT COUNT(N.note_id) FROM note_contact N WHERE N.contact_id = '" + contact_id.ToString & "' AND N.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Notes to the system." & vbCrLf
			results = results & "Try deleting the Notes first before attempting to delete this Contact."
			Return results
		End If
		query = "SELECT COUNT(R.rfi_id) FROM rfi_contact R WHERE R.contact_id = '" + contact_id.ToString & "' AND R.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed RFI\'s to the system." & vbCrLf
			results = results & "Try deleting the RFI\'s first before attempting to delete this Contact."
			Return results
		End If
		' Time and expense rows are linked to the contact only through user_table rows whose
		' contact_id is this contact.
		query = "SELECT COUNT (TE.time_expense_id) FROM time_expense TE INNER JOIN [user_table] U ON TE.user_id = U.user_id WHERE U.contact_id = '" + contact_id.ToString & "' AND TE.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Time & Expenses to the system." & vbCrLf
			results = results & "Try deleting the Time & Expenses first before attempting to delete this Contact."
			Return results
		End If
		query = "SELECT COUNT (S.submittal_id) FROM submittal_contact S WHERE S.contact_id = '" + contact_id.ToString & "' AND S.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Submittals to the system." & vbCrLf
			results = results & "Try deleting the Submittals first before attempting to delete this Contact."
			Return results
		End If
		' Counts tasks in the session's client that are assigned, through project_task_user, to
		' the user_id stored on this contact.
		query = "SELECT COUNT(PT.project_task_id) FROM project_task PT WHERE PT.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "'"
		query = query + " AND PT.project_task_id IN (SELECT PTU.task_id FROM project_task_user PTU WHERE PTU.user_id = (SELECT C.user_id FROM contact C WHERE C.contact_id = '" + contact_id.ToString + "'))"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Tasks to the system." & vbCrLf
			results = results & "Try deleting the Tasks first before attempting to delete this Contact."
			Return results
		End If
		query = "SELECT COUNT(I.invoice_id) FROM invoice I WHERE I.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "' AND I.contact_id = '" & contact_id.ToString & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Invoices to the system." & vbCrLf
			results = results & "Try deleting the Invoices first before attempting to delete this Contact."
			Return results
		End If
		query = "SELECT COUNT(T.trans_id) FROM [transaction_table] T WHERE T.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "' AND T.contact_id = '" & contact_id.ToString & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Transactions to the system." & vbCrLf
			results = results & "Try deleting the Transactions first before attempting to delete this Contact."
			Return results
		End If
		query = "SELECT COUNT(P.contact_id) FROM [project] P WHERE P.ol_client_id = '" & HttpContext.Current.Session.Item("gs_ol_client") & "' AND P.contact_id = '" & contact_id.ToString & "'"
		If Integer.Parse(gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))) > 0 Then
			results = "This Contact can not be deleted." & vbCrLf
			results = results & "This Contact has contributed Projects to the system." & vbCrLf
			results = results & "Try deleting the Projects first before attempting to delete this Contact."
			Return results
		End If
		Return ""
	End Function
	''' <summary>
	''' Deletes one document row by its id with a parameterized statement. It uses no field of this
	''' instance.
	''' </summary>
	Public Sub DeletedocumentDetail(doc_id As Guid)

		Dim _sql As New SQLNative

		_sql.AddParameter("@doc_id", SqlDbType.UniqueIdentifier, doc_id)

		_sql.ExecuteSql("Delete document where document_id= @doc_id ", True)

	End Sub
	''' <summary>
	''' Deletes one project row by its id in the same way, again independent of this instance.
	''' </summary>
	Public Sub DeleteprojectDetail(id As Guid)

		Dim _sql As New SQLNative

		_sql.AddParameter("@proj_id", SqlDbType.UniqueIdentifier, id)

		_sql.ExecuteSql("Delete  project where project_id=@proj_id", True)

	End Sub
	''' <summary>
	''' ' Add the no result found messages in the first row of the table and the particular row.
	''' </summary>
	''' <param name="source">table </param>
	''' <param name="gv">gridview object </param>
	''' <param name="text">message to show</param>
	''' <remarks></remarks>
	Public Sub ShowNoResultFound(source As DataTable, gv As GridView, text As [String])
		' A Nothing source returns before anything is bound. Otherwise one blank row is appended
		' to the caller's DataTable, which stays in the table after this call.
		If source Is Nothing Then
			Return
		End If
		source.Rows.Add(source.NewRow())
		' create a new blank row to the DataTable
		gv.DataSource = source
		gv.DataBind()
		Dim TotalColumns As Integer = gv.Columns.Count
		gv.Rows(0).Cells.Clear()
		' clear all the cells in the row
		gv.Rows(0).Cells.Add(New TableCell())
		' add a new blank cell
		gv.Rows(0).Cells(0).ColumnSpan = TotalColumns
		' set the column span to the new added cell
		gv.Rows(0).Cells(0).HorizontalAlign = HorizontalAlign.Center
		gv.Rows(0).Cells(0).ForeColor = Drawing.Color.DarkBlue
		gv.Rows(0).Cells(0).Font.Bold = True
		' With the footer shown, the merged cell stays empty and no message text is set.
		If gv.ShowFooter = False Then
			gv.Rows(0).Cells(0).Text = text.Trim()
		End If
		' add a text to the new cell.
	End Sub
	''' <summary>
	''' Same steps for a DataGrid, but without the Nothing check, so a null source throws at the
	''' first line.
	''' </summary>
	Public Sub ShowNoResultFoundDatagrid(source As DataTable, dg As DataGrid, text As [String])
		source.Rows.Add(source.NewRow())
		' create a new blank row to the DataTable
		dg.DataSource = source
		dg.DataBind()
		Dim TotalColumns As Integer = dg.Columns.Count
		dg.Items(0).Cells.Clear()
		' clear all the cells in the row
		dg.Items(0).Cells.Add(New TableCell())
		' add a new blank cell
		dg.Items(0).Cells(0).ColumnSpan = TotalColumns
		' set the column span to the new added cell
		dg.Items(0).Cells(0).HorizontalAlign = HorizontalAlign.Center
		dg.Items(0).Cells(0).ForeColor = Drawing.Color.DarkBlue
		dg.Items(0).Cells(0).Font.Bold = True
		' As with the GridView version, the message appears only when the footer is hidden.
		If dg.ShowFooter = False Then
			dg.Items(0).Cells(0).Text = text.Trim()
		End If
		' add a text to the new cell.
	End Sub

End Class
