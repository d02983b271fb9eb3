' A new company file made as frmNewdatabase makes it (AONewDB and the schema script), on the SQL
' Server stand-in at 127.0.0.1,1433, and requests with a fresh session on its connection, as the
' pages find them once the login has opened the session (gp_OpenUserSession).
Public Class CompanyDatabase
    Implements IDisposable

    Public Const AdminID As String = "00000001-0000-0000-0000-000000000000"
    Public Const Server As String = "127.0.0.1,1433"
    Public ReadOnly Name As String = "Tests_" & Guid.NewGuid.ToString("N")
    Public ReadOnly Connection As SqlClient.SqlConnection

    Public Shared ReadOnly ScriptPath As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _
        "..", "..", "..", "003_ElriTecAdmin", "site", "Database_SQLScripts", "AO2014_CreateTables.sql"))

    ' The test's folder is the web root of every request (JavaScriptSerializer reads the web configuration
    ' of the application the first time it is used, and Server.MapPath finds the report files there).
    Shared Sub New()
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
    End Sub

    Public Sub New()
        Dim ls_Err As String = ""
        If Not NewCompanyFile(Name).gf_CreateDatabase(ls_Err) Then Throw New InvalidOperationException(ls_Err)
        Connection = New SqlClient.SqlConnection(ConnectionString(Name))
        Connection.Open()
    End Sub

    Public Shared Function NewCompanyFile(ByVal pName As String) As ElriTecAdmin.AONewDB
        Return New ElriTecAdmin.AONewDB With {.gs_ServerName = Server, .gs_UserName = "sa", .gs_Password = "sa", _
                                              .gs_DatabaseName = pName, .gs_ScriptPath = ScriptPath}
    End Function

    Public Shared Function ConnectionString(ByVal pName As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & pName & ";User ID=sa;Password=sa;"
    End Function

    ''' <summary>A request on the company file with a fresh session; pUserID opens it as the login does.</summary>
    ' A page with each of its controls made, as its markup would.
    Public Shared Function NewPage(Of T As {Web.UI.Page, New})() As T
        Dim lo_Page As New T
        For Each lo_Field In GetType(T).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If GetType(Web.UI.Control).IsAssignableFrom(lo_Field.FieldType) Then lo_Field.SetValue(lo_Page, Activator.CreateInstance(lo_Field.FieldType))
        Next
        Return lo_Page
    End Function

    ' The markup's ScriptManager1 on a page, as the page's Init makes it.
    Public Shared Sub AddScriptManager(ByVal pPage As Web.UI.Page)
        Dim lo_Manager = CType(Activator.CreateInstance(Type.GetType("System.Web.UI.ScriptManager, System.Web.Extensions, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35")), Web.UI.Control)
        pPage.Controls.Add(lo_Manager)
        lo_Manager.GetType().GetMethod("OnInit", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Manager, {EventArgs.Empty})
    End Sub

    Public Function NewSession(Optional ByVal pUserID As String = Nothing) As Web.SessionState.HttpSessionState
        Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("Default.aspx", "http://127.0.0.1/Default.aspx", ""), New Web.HttpResponse(New IO.StringWriter()))
        Dim lo_Container As New Web.SessionState.HttpSessionStateContainer(Guid.NewGuid.ToString("N"), New Web.SessionState.SessionStateItemCollection(), _
            New Web.HttpStaticObjectsCollection(), 20, True, Web.HttpCookieMode.UseCookies, Web.SessionState.SessionStateMode.InProc, False)
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, lo_Container)
        Web.HttpContext.Current = lo_Context
        mdlGlobalDeclarations.gs_ProductMode = "ElriTec"
        lo_Context.Session("cnGlobal") = Connection
        lo_Context.Session("gs_ConnectString") = ConnectionString(Name)
        lo_Context.Session("gs_ol_client") = 1
        If pUserID IsNot Nothing Then gp_OpenUserSession(pUserID)
        Return lo_Context.Session
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Close()
    End Sub

End Class
