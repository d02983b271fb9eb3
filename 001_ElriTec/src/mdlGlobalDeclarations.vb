''' <summary>
''' Application-wide values. Module fields are Shared, so they are process-wide like the ones
''' in TimeLockRegLic; per-user values live in the Session.
''' </summary>
Public Module mdlGlobalDeclarations

    ''' <summary>"ElriTec" or "EngineerOffice", set by gp_LoadApplicationSettings.</summary>
    Public gs_ProductMode As String = ""
    ''' <summary>Written by pages after gp_DisplaySessionTimeOutMessage has built it.</summary>
    Public gs_SessionExpireMessageRoot As String = ""
    ''' <summary>Set by gp_DisplaySessionTimeOutMessage; Default.aspx shows divSessionExpired once and clears it.</summary>
    Public gb_SessionTimeOutFlag As Boolean = False
    Public gs_PatchUpdateURL As String = ""
    Public gc_NewsURL As String = ""

    ''' <summary>Number format with six decimals (Project_Invoices); no rule of its own, values keep their text.</summary>
    Public Const formatNum6Dec As AOCulture.Format = AOCulture.Format.AONumber

    ''' <summary>
    ''' The session's open company connection (Session("cnGlobal")), for pages that use it
    ''' without the Session lookup.
    ''' </summary>
    Public ReadOnly Property cnGlobal() As SqlClient.SqlConnection
        Get
            Return CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection)
        End Get
    End Property

End Module
