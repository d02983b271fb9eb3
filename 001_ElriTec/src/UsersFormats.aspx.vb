' Lets a user edit a name-display template and applies it to the stored display names of users. On
' load it checks that the session is still valid and registers hidden fields. It also writes a
' client-side array `st` holding the current user's name parts. On the first load it fills the
' textbox from the saved preference. Saving inserts or updates a preferences_locale row keyed by
' the stored id, and delete blanks that row's format. btnUpdate saves any changed template first,
' then substitutes the name tokens for each user row and writes the result to clc_user_name.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Data
Imports BQTimeLock2014Net
Imports System.Web
Imports System.Text
Imports System.Linq
Partial Public Class UsersFormats
  Inherits System.Web.UI.Page

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    'make sure the session is still active to continue
    If Session("ID") <> Session.SessionID Then
      MaintainScrollPositionOnPostBack = False
      gp_DisplaySessionTimeOutMessage()
      Response.Write(gs_SessionExpireMessageRoot)
      Response.End()
    End If

    ' The product flavor and mode are exposed as hidden fields for client script to read.
    JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
    JS.RegisterHiddenField("hdnMode", gs_ProductMode)
    '############  Fill Client Side Array ###################
    fp_FillArray()

    If Not IsPostBack Then
      'If the page was already displayed then there's no need to reload the data again
      fp_fillControls()

    End If


    If Not IsPostBack Then
      AOCulture.gf_SaveUserPageView(Page, Security.SecModules.Preferances, "Formats:UsersFormats", "")
    End If

  End Sub


  Private Sub fp_fillControls()
    Dim user_name_display_format As String = pref_User_functions.gf_GetPreferenceLocaleValue("user_name_display_format")

    If user_name_display_format <> "" Then
      ' The stored format uses angle brackets, but the textbox shows braces, so "<firstname>" is
      ' displayed as "{firstname}".
      txtUserNameFormat.Text = user_name_display_format.Replace("<", "{").Replace(">", "}")
    End If
  End Sub
  'add Javascript Array 
  Private Sub fp_FillArray()
    ' The name query runs only on the first request, and its table is kept in Session("ldt_User"),
    ' so each postback rebuilds the array from that session copy.
    If Not IsPostBack Then
      Dim sQuery As String
      sQuery = "SELECT first_name, middle_initial, last_name FROM contact INNER JOIN [user_table]"
      sQuery &= " ON [user_table].contact_id = contact.contact_id "
      ' Single quotes in the user id are doubled before it is concatenated into the SQL literal.
      sQuery += " WHERE [user_table].[user_id] = '" & Replace(CStr(Session("gs_user_id")), "'", "''") & "';"
      'store the Data Table in the cache object
      Session("ldt_User") = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sQuery)
    End If
    Dim ldt_User As Data.DataTable = Session("ldt_User")
    Dim sbJS As New StringBuilder
    sbJS.Append("<script type='text/javascript'> " + vbCrLf)

    ' Index 0 is never filled; slots 1 to 5 hold first initial, first name, middle initial, last
    ' initial and last name.
    sbJS.Append("var st=new Array();" + vbCrLf)

    ''Otherwise use the criteria  ==> in the db  
    If Not ldt_User Is Nothing AndAlso ldt_User.Rows.Count > 0 Then
      'first_name_Array
      If ldt_User.Rows.Item(0).Item("first_name").ToString <> "" Then
        ' The non-empty check above keeps Substring(0, 1) from failing on an empty first name.
        Dim FirstInitial As String = ldt_User.Rows.Item(0).Item("first_name").ToString.Substring(0, 1)
        ' JavaScriptStringEncode escapes quotes and control characters, so the value stays inside
        ' the single-quoted JavaScript literal.
        sbJS.AppendFormat("st[1] = '{0}';" & vbCrLf, HttpUtility.JavaScriptStringEncode(FirstInitial))
        sbJS.AppendFormat("st[2] = '{0}';" + vbCrLf, HttpUtility.JavaScriptStringEncode(ldt_User.Rows.Item(0).Item("first_name").ToString))

      End If

      'middle_initialvarst_Array
      If ldt_User.Rows.Item(0).Item("middle_initial").ToString <> "" Then
        ' This slot depends on middle initial being non-empty.
        sbJS.AppendFormat("st[3] = '{0}';" & vbCrLf, HttpUtility.JavaScriptStringEncode(ldt_User.Rows.Item(0).Item("middle_initial").ToString))
      End If

      'last_name_Array
      If ldt_User.Rows.Item(0).Item("last_name").ToString <> "" Then
        Dim LastInitial As String = ldt_User.Rows.Item(0).Item("last_name").ToString.Substring(0, 1)
        sbJS.AppendFormat("st[4] = '{0}';" + vbCrLf, HttpUtility.JavaScriptStringEncode(LastInitial))
        sbJS.AppendFormat("st[5] = '{0}';" + vbCrLf, HttpUtility.JavaScriptStringEncode(ldt_User.Rows.Item(0).Item("last_name").ToString))
      End If
    Else
      ''If the required record was Not found then set the default values in the array
      sbJS.AppendFormat("st[1] = '{0}';" & vbCrLf, "")
      sbJS.AppendFormat("st[2] = '{0}';" & vbCrLf, "")
      'middle_initialvarst_Array
      sbJS.AppendFormat("st[3] = '{0}';" & vbCrLf, "")
      sbJS.AppendFormat("st[4] = '{0}';" & vbCrLf, "")

      sbJS.AppendFormat("st[5] = '{0}';" & vbCrLf, "")

    End If

    sbJS.Append("</script>" + vbCrLf)
    ' The fixed key "sbArray" and page type identify the block, and a second registration under
    ' the same key is ignored.
    ClientScript.RegisterClientScriptBlock(Me.GetType(), "sbArray", sbJS.ToString)
  End Sub


  ''' <summary>
  ''' Only the format is set on the new object; when no preference id exists, a row is inserted with
  ''' the session client id and a fresh Guid, otherwise the existing id is parsed and updated.
  ''' </summary>
  Protected Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
    Dim _preference As New preferences_locale
    _preference.user_name_display_format = txtUserNameFormat.Text
    Dim preferences_locale_id As String

    preferences_locale_id = pref_User_functions.gf_GetPreferenceLocaleValue("preferences_locale_id")
    If preferences_locale_id = "" Then
      _preference.ol_client_id = Session("gs_ol_client")
      _preference.preferences_locale_id = Guid.NewGuid
      _preference.Insert_preferences_locale()

    Else
      _preference.Update_preferences_locale(Guid.Parse(preferences_locale_id))

    End If


  End Sub

  ''' <summary>
  ''' cmdSave_Click never reads its arguments, so passing Nothing is enough; afterwards a success
  ''' message is queued and the buffer flag is reset to "0".
  ''' </summary>
  Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
    cmdSave_Click(Nothing, Nothing)
    ScriptManager.RegisterStartupScript(Page, GetType(ElriTec.ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    hdnBufferState.Value = "0"
  End Sub


  ''' <summary>
  ''' The empty format is written only when a preference row already exists, but both textboxes are
  ''' cleared in every case.
  ''' </summary>
  Private Sub btnDeleteUSerFormat_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteUSerFormat.Click
    Dim _preference As New preferences_locale
    _preference.user_name_display_format = ""
    Dim preferences_locale_id As String

    preferences_locale_id = pref_User_functions.gf_GetPreferenceLocaleValue("preferences_locale_id")
    If preferences_locale_id <> "" Then
      _preference.Update_preferences_locale(Guid.Parse(preferences_locale_id))

    End If
    txtUserNameFormat.Text = ""
    txtSample.Text = ""
  End Sub

  Protected Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
    Dim userNameFormat As String = ""
    Dim firstName As String = ""
    Dim firstInitial As String = ""
    Dim lastName As String = ""
    Dim lastInitial As String = ""
    Dim middleInitial As String = ""

    Dim myDataAdapter As SqlDataAdapter
    Dim myDataSet As DataSet
    Dim user_name_display As String

    myDataSet = New DataSet

    user_name_display = ""

    ''0-Check user display 
    userNameFormat = pref_User_functions.gf_GetPreferenceLocaleValue("user_name_display_format")

    ' When the textbox differs from the saved template, it is persisted first, so the names below
    ' are built from what the user typed.
    If userNameFormat <> txtUserNameFormat.Text Then
      lnkSave_Click(Nothing, Nothing)
      userNameFormat = txtUserNameFormat.Text
    End If
    ' A blank template falls back to "{firstname}", so no name is built from an empty pattern.
    If userNameFormat.Trim = "" Then userNameFormat = "{firstname}"

    '1-Get Users

    Dim sSQL As String = "SELECT U.user_id,clc_user_name, first_name, last_name,middle_initial, is_deleted FROM contact C INNER JOIN user_table U ON C.user_id = U.user_id ORDER BY U.user_id ASC"

    ' Fill opens the session connection if it is closed and leaves it in its earlier state
    ' afterwards.
    myDataAdapter = New SqlDataAdapter(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
    myDataAdapter.Fill(myDataSet)


    '2-Foreach user Update Name
    For Each drData As DataRow In myDataSet.Tables(0).Rows
      '2-1-Set user Name

      user_name_display = userNameFormat

      If drData("first_name").ToString <> "" Then
        firstName = drData("first_name").ToString
        ' ElementAt(0) returns the first character, which is stored as a one-character string.
        firstInitial = drData("first_name").ToString.ElementAt(0)
      End If

      If drData("middle_initial").ToString <> "" Then middleInitial = CType(drData("middle_initial"), String)

      If drData("last_name").ToString <> "" Then
        lastName = drData("last_name").ToString
        lastInitial = drData("last_name").ToString.ElementAt(0)
      End If


      ' Example: the template "{lastname}, {first-initial}" with Smith and John gives "Smith, J",
      ' and with no last name gives ", J", which the comma step below reduces to "J".
      user_name_display = user_name_display.Replace("{firstname}", firstName)
      user_name_display = user_name_display.Replace("{lastname}", lastName)
      user_name_display = user_name_display.Replace("{first-initial}", firstInitial)
      user_name_display = user_name_display.Replace("{last-initial}", lastInitial)
      user_name_display = user_name_display.Replace("{middle-initial}", middleInitial)

      user_name_display = user_name_display.Trim
      ' Removes a leading and a trailing comma with the space next to it, so ", John" becomes
      ' "John".
      If user_name_display.StartsWith(",") Then
        user_name_display = user_name_display.Substring(1).Trim
      End If
      If user_name_display.EndsWith(",") Then
        user_name_display = user_name_display.Substring(0, user_name_display.Length - 1).Trim
      End If


      '2-2-Update user Name
      If user_name_display.Trim <> "" Then
        ' Blank results are skipped, so that user keeps the old clc_user_name; quotes in the name
        ' and id are doubled for the SQL literals.
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE user_table SET clc_user_name = '" & user_name_display.Replace("'", "''") & "' WHERE user_id = '" & drData("user_id").ToString.Replace("'", "''") & "'")

      End If
      ' The parts are reset after each row, so a missing name part in the next row becomes empty
      ' instead of reusing the previous user's value.
      firstName = ""
      firstInitial = ""
      lastName = ""
      lastInitial = ""
      middleInitial = ""


    Next drData

  End Sub
End Class
