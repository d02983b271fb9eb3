' Lets a user view, save and clear the accounting settings of the session's client: the account
' name format and its sample, the sync choice, the export type and the memo format. Each load
' first checks that the session is still current, then registers hidden fields and writes a
' client-side array of sample values. On the first load it builds that array from the database,
' caches it in the session and fills the controls from the client's accounting row. Save and
' delete both find the client's accounting_id first; save inserts a new row when none is found,
' otherwise it updates the existing row.
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports Telneria.App.HTTP.Server
Imports ElriTec.Source.Server
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class BillingIntegration

    Inherits System.Web.UI.Page
#Region "Page Events"

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ''*****************************************
        'checks if the session's id and the actual sessionID are not the same
        'this happend when the session has being overwritten by a second login of the same user
        If Session("ID") <> Session.SessionID Then
            ' A mismatch means a later login replaced this session, so only the expiry message is
            ' written, and Response.End stops the rest of the page.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These hidden fields are registered on every load, postbacks included, so client script
        ' can always read the product flavor and mode.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        '' FILL ARRAY THAT GONE CONTAIN TEXT THAT WE NE ED REPLACE
        fp_FillArray()

        ' Controls are filled from the database only on the first load, so that values a user
        ' changes are not overwritten on postback.
        If Not IsPostBack Then
            txtSample.Attributes.Add("readonly", "readonly")
            fp_fillControls()
        End If
        ' The panel is hidden on every load, whatever the radio selection.
        pnlAE.Style.Add("display", "none")
        'save preference cache
        If Not IsPostBack Then
            gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Integration:BillingIntegration", "")
        End If
    End Sub

#End Region

#Region "Buttons actions"

    ''' <summary>
    ''' The row is not removed; the client's existing row is updated with an empty name format and
    ''' an empty sample.
    ''' </summary>
    Private Sub cmdDelete_Click(sender As Object, e As ImageClickEventArgs) Handles cmdDelete.Click
        Dim lobj_accounting As New accounting
        ''assign values
        lobj_accounting.account_name_format = ""
        lobj_accounting.account_name_format_sample = ""
        ''we execute delete ol_client_module from this ol_client
        Dim ls_sql As String = "SELECT accounting_id FROM accounting WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        ls_sql = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))

        ' An empty result is read as "no accounting row". The text boxes are cleared even then.
        If ls_sql <> "" Then
            lobj_accounting.Update_accounting(Guid.Parse(ls_sql))
        End If
        txtAccountNameFormat.Text = ""
        txtSample.Text = ""

    End Sub

    Protected Sub cmdSave_Click(sender As Object, e As ImageClickEventArgs) Handles cmdSave.Click

        Dim lobj_accounting As New accounting
        ''assign values
        lobj_accounting.account_name_format = txtAccountNameFormat.Text
        lobj_accounting.account_name_format_sample = txtSample.Text
        lobj_accounting.use_qbooks_sync = 0
        ' CInt(True) is -1 in VB, so a checked radQB stores 1 and an unchecked one stores 0. This
        ' overwrites the 0 set on the line above.
        lobj_accounting.use_qbooks_sync = CInt(radQB.Checked) * -1
        lobj_accounting.export_type = ddExportType.SelectedValue
        lobj_accounting.account_memo_format = ddAccountMemoFormat.SelectedValue

        ''find ol_client_id
        Dim ls_sql As String = "SELECT accounting_id FROM accounting WHERE ol_client_id = " & Session("gs_ol_client") & ";"
        ls_sql = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
        ' With no existing row, a new row is inserted under a fresh Guid and the session's client
        ' id. Otherwise the returned id is parsed and that row is updated.
        If ls_sql = "" Then
            ''Insert
            lobj_accounting.ol_client_id = Session("gs_ol_client")
            lobj_accounting.accounting_id = Guid.NewGuid
            lobj_accounting.Insert_accounting()
        Else
            ''Update
            lobj_accounting.Update_accounting(Guid.Parse(ls_sql))
        End If

        ' The success message is shown after either an insert or an update.
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

    End Sub

    ''' <summary>
    ''' Passing Nothing works because cmdSave_Click never reads sender or e.
    ''' </summary>
    Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        cmdSave_Click(Nothing, Nothing)
    End Sub


#End Region

#Region "Fill Controls"
    ''' <summary>
    ''' Only the first returned row is used. With no row, the controls keep their page defaults.
    ''' </summary>
    Private Sub fp_fillControls()
        Dim ls_sql As String = "SELECT * FROM accounting WHERE ol_client_id = " & Session("gs_ol_client") & ";"
        Dim ldt_Account As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_sql)

        ''Exists 
        If ldt_Account IsNot Nothing AndAlso ldt_Account.Rows.Count > 0 Then
            ' Any stored value other than "0", such as "1", checks radQB. For "0", both radios are
            ' left unchecked, so neither option is selected.
            If ldt_Account.Rows(0)("use_qbooks_sync").ToString <> "0" Then
                radQB.Checked = True
                radAE.Checked = False
            Else
                radQB.Checked = False
                radAE.Checked = False
            End If
            ' ASP.NET requires each stored value to match an item in its drop-down list when
            ' SelectedValue is set.
            ddExportType.SelectedValue = ldt_Account.Rows(0)("export_type")
            ddAccountMemoFormat.SelectedValue = ldt_Account.Rows(0)("account_memo_format")
            ' Stored angle brackets are shown as braces, so "<x>" displays as "{x}". Save writes
            ' the text exactly as entered.
            txtAccountNameFormat.Text = ldt_Account.Rows(0)("account_name_format").ToString.Replace("<", "{").Replace(">", "}")
            txtSample.Text = ldt_Account.Rows(0)("account_name_format_sample").ToString.Replace("<", "{").Replace(">", "}")
        End If

    End Sub


#End Region

    ''' <summary>
    ''' Builds the sample-value array that client script reads as st. The values come from the
    ''' database on the first load and from the session cache on postbacks.
    ''' </summary>
    Private Sub fp_FillArray()
        ''SI LA TABLA NO EXISTE GUARDAR VALORES 
        If Not Page.IsPostBack Then
            ''Se debe poner los valores iniciales sobre la cual se va hacer el cambio

            ''linea 1
            Dim ldt_User As New DataTable
            ' Each row holds one sample value in a fixed order: company name, user first name,
            ' project number, project name.
            ldt_User.Columns.Add("Col1", Type.GetType("System.String"))
            Dim ls_sql = "SELECT company_name" &
                              " FROM ol_client "
            ls_sql += " WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
            ''linea 2
            ldt_User.Rows.Add(gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal")))
            ''linea 3'
            ls_sql = "SELECT first_name" &
                              " FROM contact INNER JOIN [user_table]"

            ls_sql += " ON [user_table].contact_id = contact.contact_id "
            ls_sql += " WHERE [user_table].[user_id] = '" & Session("gs_user_id") & "' AND contact.ol_client_id = '" & Session("gs_ol_client") & "';"
            ldt_User.Rows.Add(gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal")))
            ''Linea 4 
            ls_sql = "SELECT Top 1 project_number" & " FROM project "
            ' Only a project with a non-empty number is picked.
            ls_sql += " WHERE project_number <> '' AND ol_client_id = " & Session("gs_ol_client") & ";"
            ldt_User.Rows.Add(gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal")))

            ''Linea 5 
            ls_sql = "SELECT Top 1 project_name" & " FROM project "
            ls_sql += " WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
            ldt_User.Rows.Add(gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal")))
            ' Caching the table lets postbacks rebuild the script without running the queries
            ' again.
            Session("ldt_User") = ldt_User
        End If
        ''recuperamos el array del Sesion
        Dim ldt_ArrayTable As DataTable = CType(Session("ldt_User"), DataTable)
        ''Creating JS Array
        Dim sb As New StringBuilder()
        sb.Append("<script type='text/javascript'> " & vbNewLine)
        sb.Append("var st=new Array();" & vbNewLine)
        ' Table rows 0 to 3 map to st[1] through st[4], and st[0] is left unset.
        ' JavaScriptStringEncode escapes quotes so that each value fits inside its single-quoted
        ' literal.
        If ldt_ArrayTable IsNot Nothing AndAlso ldt_ArrayTable.Rows.Count > 0 Then
            sb.AppendFormat("st[1] = '{0}';" & vbNewLine, HttpUtility.JavaScriptStringEncode(ldt_ArrayTable.Rows(0)(0).ToString()))
            sb.AppendFormat("st[2] = '{0}';" & vbNewLine, HttpUtility.JavaScriptStringEncode(ldt_ArrayTable.Rows(1)(0).ToString()))
            sb.AppendFormat("st[3] = '{0}';" & vbNewLine, HttpUtility.JavaScriptStringEncode(ldt_ArrayTable.Rows(2)(0).ToString()))
            sb.AppendFormat("st[4] = '{0}';" & vbNewLine, HttpUtility.JavaScriptStringEncode(ldt_ArrayTable.Rows(3)(0).ToString()))
        Else
            ''Fill message
            sb.AppendFormat("st[1] = '{0}';" & vbNewLine, "")
            sb.AppendFormat("st[2] = '{0}';" & vbNewLine, "")
            sb.AppendFormat("st[3] = '{0}';" & vbNewLine, "")
            sb.AppendFormat("st[4] = '{0}';" & vbNewLine, "")
        End If
        sb.Append("</script>" & vbCrLf)
        ' The block is registered under the key "sbArray" for this page type. ASP.NET ignores a
        ' second registration with the same type and key in the same request.
        ClientScript.RegisterClientScriptBlock([GetType](), "sbArray", sb.ToString())
    End Sub


End Class
