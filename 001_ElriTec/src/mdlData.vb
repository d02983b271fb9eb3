Option Strict Off
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.IO
''' <summary>
''' Provides the shared SQL Server data-access helpers for the web pages: running scalar and
''' non-query commands, filling DataTables (optionally paged, with one retry after a three-second
''' pause), deleting a row by key, and building value fragments for hand-written INSERT and UPDATE
''' statements. Connection state lives in the ASP.NET session. gp_cnGlobal builds the connection
''' string from session or settings values and keeps an open SqlConnection under "cnGlobal", and the
''' command helpers call it whenever they are given no connection. The scalar, non-query and delete
''' commands take their timeout from an optional "AOCommandTimeOut" session value. Query failures
''' are passed to mdlGlobalProcs.gp_ExceptionHandler and become an empty string, zero, -1 or
''' Nothing, while connection failures write an HTML error page and end the response.
''' </summary>
Public Module mdlData

    ''' <summary>
    ''' Returns the first column of the first row as text, or an empty string for a blank query, a
    ''' NULL or missing result, or any failure, so callers cannot tell "no value" from "error" by
    ''' the return alone.
    ''' </summary>
    Public Function gf_ExecuteQueryScalar(ByVal pString As String, ByVal pCN As SqlClient.SqlConnection) As String
        Dim strReturn As String
        Dim cmd As SqlClient.SqlCommand
        Dim svar As Object

        ' A blank or whitespace-only query returns at once, before any connection is opened.
        If pString.Trim = String.Empty Then Return String.Empty
        If Not pCN Is Nothing Then
            ' A connection passed in closed is opened here and left open afterwards; closing it
            ' stays the caller's job.
            If pCN.State = ConnectionState.Closed Then
                pCN.Open()
            End If
        Else
            ' With no connection passed, gp_cnGlobal (Flag defaults to True) makes sure the
            ' session connection exists and is open before it is read back from the session.
            gp_cnGlobal()
            pCN = HttpContext.Current.Session.Item("cnGlobal")
        End If

        cmd = New SqlClient.SqlCommand(pString, pCN)
        ' The session timeout, when set, replaces the command's default (30 seconds for
        ' SqlCommand); the value must convert with CInt or the conversion throws before the Try.
        If HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing Then
            cmd.CommandTimeout = CInt(HttpContext.Current.Session.Item("AOCommandTimeOut"))
        End If
        Try
            svar = cmd.ExecuteScalar
            ' ExecuteScalar gives Nothing when there are no rows and DBNull when the first cell is
            ' NULL; both become "" so that ToString below never runs on Nothing.
            If IsDBNull(svar) Or svar Is Nothing Then
                svar = ""
            End If
            strReturn = svar.ToString
        Catch Ex As Exception
            mdlGlobalProcs.gp_ExceptionHandler(Ex)
            strReturn = String.Empty
        Finally
            cmd = Nothing
        End Try
        Return strReturn
    End Function

    Public Function gf_ExecuteQueryScalar(ByVal pString As String, ByVal pCN As SqlClient.SqlConnection, ByVal pdataType As String) As Double
        Dim strReturn As Double
        Dim cmd As SqlClient.SqlCommand
        Dim svar As Object

        If pString.Trim = String.Empty Then Return 0
        If Not pCN Is Nothing Then
            If pCN.State = ConnectionState.Closed Then
                pCN.Open()
            End If
        Else
            gp_cnGlobal()
            pCN = HttpContext.Current.Session.Item("cnGlobal")
        End If


        cmd = New SqlClient.SqlCommand(pString, pCN)
        If HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing Then
            cmd.CommandTimeout = CInt(HttpContext.Current.Session.Item("AOCommandTimeOut"))
        End If
        Try
            svar = cmd.ExecuteScalar
            If IsDBNull(svar) Or svar Is Nothing Then
                strReturn = 0
            Else
                strReturn = Convert.ToDouble(svar)
            End If

        Catch Ex As Exception
            mdlGlobalProcs.gp_ExceptionHandler(Ex)
            strReturn = 0
        Finally
            cmd = Nothing
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and gives the affected-row count; -1 is returned for a
    ''' blank statement, and it is also what SQL Server reports for statements that change no rows.
    ''' </summary>
    Public Function gf_ExecuteQuery(ByVal pCN As SqlClient.SqlConnection, ByVal pString As String) As Integer

        Dim iAffectedRows As Integer = -1

        If pString.Trim = "" Then Return iAffectedRows

        If Not pCN Is Nothing Then
            If pCN.State = ConnectionState.Closed Then
                pCN.Open()
            End If
        Else
            gp_cnGlobal()
            pCN = HttpContext.Current.Session.Item("cnGlobal")
        End If
        ' From here on any runtime error skips to the next statement, so a failing ExecuteNonQuery
        ' leaves iAffectedRows at its initial -1 and the method still returns normally without
        ' calling the exception handler.
        On Error Resume Next
        Dim cmd As New SqlClient.SqlCommand(pString, pCN)
        If HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing Then
            cmd.CommandTimeout = CInt(HttpContext.Current.Session.Item("AOCommandTimeOut"))
        End If
        iAffectedRows = cmd.ExecuteNonQuery()
        cmd = Nothing

        Return iAffectedRows

    End Function
    ''' <summary>
    ''' Fills one DataTable named "AO" from SQL on the given connection, either a single page or all
    ''' rows (optionally capped). Each Fill is tried twice with a three-second pause between
    ''' attempts; a second failure goes to the outer Catch and the method returns Nothing.
    ''' </summary>
    Public Function gf_GetDataTable(ByRef pcnGlobal As SqlClient.SqlConnection, ByVal SQL As String, ByVal pCurrentPage As Short, ByVal pPageSize As Short, ByVal maxRecords As Integer, Optional ByVal GetAllRows As Boolean = False) As DataTable

        Dim objDA As New SqlClient.SqlDataAdapter(SQL, pcnGlobal)
        Dim objDS As New DataSet
        Dim objDT As New DataTable
        Dim intStartRecord As Integer

        ' Pages are zero-based: page 2 with a page size of 20 starts at record 40. Both operands
        ' are Short, so the product is Short and has to stay within 32767.
        intStartRecord = pCurrentPage * pPageSize
        Try
            'Catch exception and wait for sql server to be avalible for 3 seconds
            objDS.EnforceConstraints = False

            If GetAllRows Then
                ' A positive maxRecords caps the rows loaded from record 0, e.g. 500 loads at most
                ' rows 0–499; zero or a negative value loads every row.
                If maxRecords > 0 Then
                    Try
                        objDA.Fill(objDS, 0, maxRecords, "AO")
                    Catch ex As Exception
                        Threading.Thread.Sleep(3000)
                        objDA.Fill(objDS, 0, maxRecords, "AO")
                    End Try

                Else
                    Try
                        objDA.Fill(objDS, "AO")
                    Catch ex As Exception
                        Threading.Thread.Sleep(3000)
                        objDA.Fill(objDS, "AO")
                    End Try

                End If
                objDT = objDS.Tables("AO")
                Return objDT
            Else
                Try
                    ' Fill with a start record and a count still reads the skipped rows from the
                    ' server and discards them, so later pages cost more to load than earlier
                    ' ones.
                    objDA.Fill(objDS, intStartRecord, pPageSize, "AO")
                Catch ex As Exception
                    Threading.Thread.Sleep(3000)
                    objDA.Fill(objDS, intStartRecord, pPageSize, "AO")
                End Try

                objDT = objDS.Tables("AO")
                Return objDT
            End If
        Catch objException As Exception
            mdlGlobalProcs.gp_ExceptionHandler(objException)
            Return Nothing
        Finally
            objDT.Dispose()

            objDS.Dispose()

            objDA.Dispose()

        End Try

    End Function

    ''' <summary>All rows of SQL on the session's company file (TypeHelper.gf_GetDataTable).</summary>
    Public Function gf_GetDataTable(ByVal SQL As String) As DataTable
        Return TypeHelper.gf_GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Loads every row of SQL into a table named "AO", with the same one-retry-after-three-seconds
    ''' behavior as gf_GetDataTable and Nothing on a second failure.
    ''' </summary>
    Public Function gf_GetDataTable2(ByRef pcnGlobal As SqlClient.SqlConnection, ByVal SQL As String) As DataTable

        Dim objDA As New SqlClient.SqlDataAdapter(SQL, pcnGlobal)
        Dim objDS As New DataSet
        Dim objDT As New DataTable

        objDS.EnforceConstraints = False
        Try

            Try
                objDA.Fill(objDS, "AO")
            Catch ex As Exception
                Threading.Thread.Sleep(3000)
                objDA.Fill(objDS, "AO")
            End Try

            objDT = objDS.Tables("AO")
            Return objDT

        Catch objException As Exception
            mdlGlobalProcs.gp_ExceptionHandler(objException)
            Return Nothing
        Finally
            objDT.Dispose()
            objDS.Dispose()
            objDA.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' OLE DB counterpart that fills a bare DataTable directly, with no DataSet and no retry,
    ''' returning Nothing after the handler on any failure.
    ''' </summary>
    Public Function gf_GetDataTableOLEDB(ByVal pSQL As String, ByVal pConn As OleDbConnection) As DataTable
        Dim objData As DataTable = Nothing
        Dim objDataAdapter As OleDbDataAdapter = Nothing

        Try
            objData = New DataTable
            objDataAdapter = New OleDbDataAdapter(pSQL, pConn)
            ' BeginLoadData suspends notifications, index upkeep and constraints while rows
            ' arrive; EndLoadData turns them back on and checks constraints then.
            objData.BeginLoadData()
            objDataAdapter.Fill(objData)
            objData.EndLoadData()

            Return objData

        Catch ex As Exception
            mdlGlobalProcs.gp_ExceptionHandler(ex)
            Return Nothing
        Finally
            ' objDataAdapter is still Nothing if the DataTable constructor throws, in which case
            ' this Dispose call raises its own exception from the Finally block.
            objDataAdapter.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the session connection directly without calling gp_cnGlobal, so "cnGlobal" must
    ''' already have been set up for the session.
    ''' </summary>
    Public Function gf_GetDataRows(ByVal SQL As String) As DataRowCollection
        Dim cnGlobal As SqlClient.SqlConnection = HttpContext.Current.Session.Item("cnGlobal")
        Dim objData As DataTable = gf_GetDataTable2(cnGlobal, SQL)
        If Not objData Is Nothing Then
            ' Callers get Nothing both for a failed query and for a query that returned no rows,
            ' never an empty collection.
            If objData.Rows.Count > 0 Then
                Return objData.Rows
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes the rows whose key column equals ls_KeyValue and returns 0, or returns 1 without
    ''' touching the database when the key is empty. The connection must already be open, because it
    ''' is not opened or created here.
    ''' </summary>
    Public Function gf_DeleteRecord(ByVal ls_KeyValue As String, _
                                        ByVal ls_KeyName As String, _
                                        ByVal ls_TableName As String, _
                                        ByVal ls_DataProvider As String, _
                                        ByRef pCN As SqlClient.SqlConnection) As Short
        Dim ls_Cmd_String As String
        Dim cmd As SqlClient.SqlCommand

        If ls_KeyValue = "" Then Return 1

        ' Only the key value travels as a parameter; the table and column names are placed into
        ' the statement text exactly as given.
        ls_Cmd_String = "DELETE FROM " & ls_TableName & " " & _
                       "WHERE " & ls_KeyName & " = @KeyValue;"
        cmd = New SqlClient.SqlCommand(ls_Cmd_String, pCN)
        cmd.Parameters.AddWithValue("@KeyValue", ls_KeyValue)
        If HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing Then
            cmd.CommandTimeout = CInt(HttpContext.Current.Session.Item("AOCommandTimeOut"))
        End If
        cmd.ExecuteNonQuery()
        Return 0

    End Function
    ''' <summary>
    ''' Produces one "Field = value" fragment for an UPDATE SET list, turning the value into a SQL
    ''' literal according to pDataType (compared case-insensitively); an empty value becomes NULL
    ''' for every type, e.g. ("Rate", "", "number") gives "Rate = NULL".
    ''' </summary>
    Public Function gf_AppendSQLUpdateString(ByVal pFieldName As String, ByVal pValue As String, Optional ByVal pDataType As String = "String") As String
        Dim lsTemp As String
        lsTemp = ""

        lsTemp = pValue

        Select Case pDataType.ToLower
            Case "guid"
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    ' Guids are wrapped in braces and quoted, e.g. "abc" becomes '{abc}'.
                    lsTemp = "'{" & lf_QuoteLiteralText(lsTemp) & "}'"
                End If
            Case "number"
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    Dim numStr As String = ""
                    numStr = gf_ConvertUSNumToGlobalDecimal(lsTemp)
                    ' The value is first normalised through the two shared number converters and
                    ' then validated; a value that is still not numeric returns an empty string
                    ' with no field name, so the caller has to check for "" before joining the
                    ' fragment into a statement.
                    If IsNumeric(numStr) Then
                        numStr = CDec(numStr)
                        numStr = gf_ConvertNumToUSDecimal(numStr)
                        lsTemp = "" & numStr & ""
                    Else
                        lsTemp = ""
                        Return (lsTemp)
                    End If
                End If
            Case "currency"
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    ' CDec parses using the current culture, and the result is written with an
                    ' invariant "." and two decimals, e.g. "12.5" becomes 12.50 and "3" becomes
                    ' 3.00; unparsable text makes CDec throw out of this function.
                    lsTemp = CDec(lsTemp).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
                End If
            Case "date"
                ' A field named LastUpdated (in any letter case) always gets the current UTC time
                ' in US date format, whatever value was passed in.
                If pFieldName.ToLower = "lastupdated" Then
                    lsTemp = mdlGlobalFunctions.MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True)
                End If

                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    lsTemp = "'" & lf_QuoteLiteralText(lsTemp) & "'"
                End If
            Case Else
                'following replace is to avoid any ' coming from user in text for sql
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    ' Free text goes through gf_CleanString and is then wrapped in single quotes.
                    lsTemp = gf_CleanString(lsTemp)
                    lsTemp = "'" & lsTemp & "'"
                End If
        End Select

        lsTemp = pFieldName & " = " & lsTemp
        Return lsTemp

    End Function

    ''' <summary>
    ''' INSERT counterpart of gf_AppendSQLUpdateString that returns only the literal, for a VALUES
    ''' list whose column order the caller controls. It differs in two ways: a non-numeric "number"
    ''' becomes an empty literal instead of ending the function early, and there is an extra "date2"
    ''' type.
    ''' </summary>
    Public Function gf_AppendSQLInsertString(ByVal pValue As String, Optional ByVal pDataType As String = "String") As String
        'pValue - Value to be inserted for the corresponding field
        'pDataType - Datatype of the pValue

        Dim lsTemp As String
        lsTemp = ""

        lsTemp = pValue

        Select Case pDataType.ToLower
            Case "guid" 'guid
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    lsTemp = "'{" & lf_QuoteLiteralText(lsTemp) & "}'"
                End If
            Case "number" 'double
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    Dim numStr As String = ""
                    numStr = gf_ConvertUSNumToGlobalDecimal(lsTemp)

                    If IsNumeric(numStr) Then
                        numStr = CDec(numStr)
                        numStr = gf_ConvertNumToUSDecimal(numStr)
                        lsTemp = "" & numStr & ""
                    Else
                        lsTemp = ""
                    End If
                End If
            Case "currency"
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    lsTemp = CDec(lsTemp).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
                End If
            Case "date", "date2"
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    If pDataType.ToLower = "date2" Then
                        ' For "date2" the text is converted implicitly to a Date (Option Strict
                        ' Off), shifted from local time to UTC, and turned back into text in the
                        ' current culture's format before it is quoted.
                        lsTemp = TimeZone.CurrentTimeZone.ToUniversalTime(lsTemp)
                    End If

                    lsTemp = "'" & lf_QuoteLiteralText(lsTemp) & "'"
                End If
            Case Else
                If lsTemp = "" Then
                    lsTemp = "NULL"
                Else
                    'following replace is to avoid any ' coming from user in text for sql
                    lsTemp = gf_CleanString(lsTemp)
                    lsTemp = "'" & lsTemp & "'"
                End If
        End Select


        Return lsTemp

    End Function
    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a SQL string literal, e.g. O'Brien
    ''' becomes O''Brien; Nothing gives an empty string.
    ''' </summary>
    Private Function lf_QuoteLiteralText(ByVal pValue As String) As String
        If pValue Is Nothing Then Return String.Empty
        Return pValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Trims the value and returns DBNull for blank or whitespace-only input, e.g. "  a " gives "a"
    ''' and "   " gives DBNull.Value, ready to use as a parameter or column value.
    ''' </summary>
    Public Function gf_ValidateConstraints(ByVal pValue As Object, Optional ByVal pDataType As String = "String") As Object
        Return IIf(pValue.ToString.Trim = "", DBNull.Value, pValue.ToString.Trim)
    End Function

    ''' <summary>
    ''' Builds the session connection string, then either ensures an open SqlConnection is stored
    ''' under "cnGlobal" (Flag True) or closes the stored one (Flag False). Every failure writes an
    ''' HTML error page and calls Response.End, which stops the request, so nothing after a failure
    ''' point runs.
    ''' </summary>
    Public Sub gp_cnGlobal(Optional ByVal Flag As Boolean = True)

        Dim ls_MsgInfo As String
        Dim ls_MsgText As String
        Dim connectionString As String = ""

        ' In HOST mode the connection string must already be in the session; only the provider is
        ' forced to SQL.
        If HttpContext.Current.Session("Mode") = "HOST" Then
            HttpContext.Current.Session("gs_DataProvider") = "SQL"
            If HttpContext.Current.Session("gs_ConnectString") = "" Then
                ls_MsgText = HttpContext.Current.Session.Item("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                ls_MsgText = ls_MsgText + ("<b>Database Connection String:-</b> " & HttpContext.Current.Session.Item("gs_ConnectString") & "<BR><BR><BR>")
                ls_MsgInfo = "If the Problem still persists, please Contact Technical Support for more Assistance. "
                HttpContext.Current.Response.Write(mdlGlobalFunctions.gf_BuildHTMLErrMsg(ls_MsgText, ls_MsgInfo, ""))
                HttpContext.Current.Response.End()
                Exit Sub
            End If
        Else
            ' In other modes every setting is re-read from the settings file at gs_SettingPath on
            ' each call, with the product code and password run through DoDecrypt, and the
            ' connection string is rebuilt from them.
            HttpContext.Current.Session("gs_DataProvider") = ff_GetSettings("APPSETTINGS", "DataProvider", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("ProdCode") = DoDecrypt(ff_GetSettings("APPSETTINGS", "ProdCode", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("gs_ServerName") = ff_GetSettings("APPSETTINGS", "ServerName", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_InitialCatalog") = ff_GetSettings("APPSETTINGS", "InitialCatalog", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saUID") = ff_GetSettings("APPSETTINGS", "UID", HttpContext.Current.Session("gs_SettingPath"))
            HttpContext.Current.Session("gs_saPWD") = DoDecrypt(ff_GetSettings("APPSETTINGS", "PWD", HttpContext.Current.Session("gs_SettingPath")))
            HttpContext.Current.Session("UseWinAuth") = ff_GetSettings("APPSETTINGS", "UseWinAuth", HttpContext.Current.Session("gs_SettingPath"))

            Dim UseWinAuth As String = ff_GetSettings("APPSETTINGS", "UseWinAuth", HttpContext.Current.Session("gs_SettingPath"))

            ' A blank UseWinAuth setting counts as "0", which means a SQL login with the stored
            ' user and password; any other value switches to Windows integrated security and the
            ' stored credentials are left out.
            If UseWinAuth.Trim = "" Then UseWinAuth = "0"
            If UseWinAuth.Trim = "0" Then
                HttpContext.Current.Session("gs_ConnectString") = "Persist Security Info=True;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";User ID=" & HttpContext.Current.Session("gs_saUID") & ";Password=" & HttpContext.Current.Session("gs_saPWD") & ";Connection Timeout=180;"
            Else
                HttpContext.Current.Session("gs_ConnectString") = "Persist Security Info=False;Data Source=" & HttpContext.Current.Session("gs_ServerName") & ";Initial Catalog=" & HttpContext.Current.Session("gs_InitialCatalog") & ";Integrated Security = SSPI;Connection Timeout=180;"
            End If

            ' The string built just above is never empty in this branch, so in practice this check
            ' fires when the decrypted product code is empty.
            If HttpContext.Current.Session("gs_ConnectString") = "" Or HttpContext.Current.Session("ProdCode") = "" Then
                ls_MsgText = HttpContext.Current.Session.Item("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                    If HttpContext.Current.Session("gs_saPWD") <> "" Then
                        ' The SQL password and the session "Password" value are each replaced with
                        ' asterisks before the connection string is shown on the error page.
                        connectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                    End If
                    If HttpContext.Current.Session("Password") <> "" Then
                        If connectionString = "" Then connectionString = HttpContext.Current.Session("gs_ConnectString").ToString()
                        connectionString = connectionString.Replace(HttpContext.Current.Session("Password").ToString(), "*****")
                    End If
                Else
                    connectionString = ""
                End If
                ls_MsgText += "Database Connection String : " & connectionString & "<BR>"
                ls_MsgText = ls_MsgText + ("<b>Product Code:-</b>  " & HttpContext.Current.Session.Item("ProdCode") & "<BR><BR>")
                ls_MsgInfo = HttpContext.Current.Session.Item("gs_MyProductName") + " is not properly configured, please click on go to Company File Options Link.<br>If the problem still persists, please Contact Technical Support for more Assistance. "
                HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(ls_MsgText, ls_MsgInfo, HttpContext.Current.Session("strAdminPage") & ""))
                HttpContext.Current.Response.End()
                Exit Sub
            End If
        End If


        If Flag Then
            If HttpContext.Current.Session("cnGlobal") Is Nothing = False Then
                ' The stored connection is reused only when its connection string still equals the
                ' one just built; otherwise a new connection replaces it.
                If CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).ConnectionString = HttpContext.Current.Session("gs_ConnectString") Then
                    If CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).State = ConnectionState.Closed Then
                        Try
                            ' A stored connection that has been closed is reopened in place
                            ' instead of being replaced.
                            CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).Open()
                        Catch objException As Exception
                            ls_MsgText = HttpContext.Current.Session.Item("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                            connectionString = ""
                            If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                                If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                    connectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                                End If
                            Else
                                connectionString = ""
                            End If
                            ls_MsgText = ls_MsgText & "Database Connection String : " & connectionString & "<BR>"
                            ls_MsgText = ls_MsgText & "Error Message:-  " & objException.Message & "<BR>"
                            ls_MsgText = ls_MsgText & "Error Stack Trace :-  " & objException.StackTrace & "<BR>"
                            ls_MsgText = ls_MsgText & "Error Source :-  " & objException.Source & "<BR><BR><BR>"
                            ls_MsgInfo = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                            HttpContext.Current.Response.Write(mdlGlobalFunctions.gf_BuildHTMLErrMsg(ls_MsgText, ls_MsgInfo, HttpContext.Current.Session("strAdminPage")))
                            HttpContext.Current.Response.End()
                        End Try
                    End If
                Else
                    'Create the connection stored in the global cn variable
                    Dim cn As New SqlClient.SqlConnection(HttpContext.Current.Session.Item("gs_ConnectString"))
                    Try
                        cn.Open()
                        ' The new connection is opened before the old one is closed and swapped
                        ' out, so a failed open leaves the previous connection stored in the
                        ' session.
                        CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).Close()
                        HttpContext.Current.Session.Item("cnGlobal") = cn
                    Catch objException As SqlClient.SqlException
                        ls_MsgText = HttpContext.Current.Session.Item("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        connectionString = ""
                        If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                            If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                connectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                            End If
                        Else
                            connectionString = ""
                        End If
                        ls_MsgText = ls_MsgText & "Database Connection String : " & connectionString & "<BR>"
                        ls_MsgText = ls_MsgText & "Error Message:-  " & objException.Message & "<BR>"
                        ls_MsgText = ls_MsgText & "Error Stack Trace :-  " & objException.StackTrace & "<BR>"
                        ls_MsgText = ls_MsgText & "Error Source :-  " & objException.Source & "<BR><BR><BR>"
                        ls_MsgInfo = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                        HttpContext.Current.Response.Write(mdlGlobalFunctions.gf_BuildHTMLErrMsg(ls_MsgText, ls_MsgInfo, HttpContext.Current.Session("strAdminPage")))
                        HttpContext.Current.Response.End()
                    End Try

                End If
            Else
                'Create the connection stored in the global cn variable

                Dim cn As New SqlClient.SqlConnection(HttpContext.Current.Session.Item("gs_ConnectString"))
                Try
                    cn.Open()
                    HttpContext.Current.Session.Item("cnGlobal") = cn
                Catch objException As SqlClient.SqlException

                    ' A failed SQL login gets its own message and ends the request here, so the
                    ' generic message below is written only for other SQL errors.
                    If objException.Message.ToLower.Contains("login failed for user") Then
                        ls_MsgText = HttpContext.Current.Session.Item("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                        connectionString = ""
                        If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                            If HttpContext.Current.Session("gs_saPWD") <> "" Then
                                connectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                            End If
                        Else
                            connectionString = ""
                        End If
                        ls_MsgText += "Database Connection String : " & connectionString & "<BR>"
                        ls_MsgText += "Your database password is incorrect. "
                        ls_MsgInfo = "If you are administrator, please click on below link and open your existing data file."""
                        ls_MsgInfo += "To open database screen, you will be prompted with Windows Authentication Logon Dialog.<BR>"
                        HttpContext.Current.Response.Write(gf_BuildHTMLErrMsg(ls_MsgText, ls_MsgInfo, HttpContext.Current.Session("strAdminPage")))
                        HttpContext.Current.Response.End()
                    End If
                    ls_MsgText = HttpContext.Current.Session.Item("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    connectionString = ""
                    If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                        If HttpContext.Current.Session("gs_saPWD") <> "" Then
                            connectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                        End If
                    Else
                        connectionString = ""
                    End If
                    ls_MsgText = ls_MsgText & "Database Connection String : " & connectionString & "<BR>"
                    ls_MsgText = ls_MsgText & "Error Message:-  " & objException.Message & "<BR>"
                    ls_MsgText = ls_MsgText & "Error Stack Trace :-  " & objException.StackTrace & "<BR>"
                    ls_MsgText = ls_MsgText & "Error Source :-  " & objException.Source & "<BR><BR><BR>"
                    ls_MsgInfo = "Please contact " + HttpContext.Current.Session("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                    HttpContext.Current.Response.Write(mdlGlobalFunctions.gf_BuildHTMLErrMsg(ls_MsgText, ls_MsgInfo, HttpContext.Current.Session("strAdminPage")))
                    HttpContext.Current.Response.End()
                Catch objException As Exception
                    ls_MsgText = HttpContext.Current.Session.Item("gs_MyProductName") + " encountered problem when trying to open your database.<BR><BR>"
                    connectionString = ""
                    If HttpContext.Current.Session("gs_ConnectString") <> "" Then
                        If HttpContext.Current.Session("gs_saPWD") <> "" Then
                            connectionString = HttpContext.Current.Session("gs_ConnectString").ToString().Replace(HttpContext.Current.Session("gs_saPWD").ToString(), "*****")
                        End If
                    Else
                        connectionString = ""
                    End If
                    ls_MsgText += "Database Connection String : " & connectionString & "<BR>"
                    ls_MsgText = ls_MsgText + "Error Message:-  " & objException.Message & "<BR>"
                    ls_MsgText = ls_MsgText + "Error Stack Trace :-  " & objException.StackTrace & "<BR>"
                    ls_MsgText = ls_MsgText + "Error Source :-  " & objException.Source & "<BR><BR><BR>"
                    ls_MsgInfo = "Please contact " + HttpContext.Current.Session.Item("gs_MyProductName") + " administrator and refer to installation guide section - Security Permission.<BR>"
                    HttpContext.Current.Response.Write(mdlGlobalFunctions.gf_BuildHTMLErrMsg(ls_MsgText, ls_MsgInfo, HttpContext.Current.Session("strAdminPage")))
                    HttpContext.Current.Response.End()
                End Try

            End If
        Else

            ' With Flag False the stored connection is closed but left in the session, so a later
            ' call with Flag True can reopen it as long as the connection string has not changed.
            If (Not HttpContext.Current.Session("cnGlobal") Is Nothing) AndAlso CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).State = ConnectionState.Open Then
                CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection).Close()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Binds pTable to the grid after padding short tables for a few list pages, so that those
    ''' grids show a full block of rows.
    ''' </summary>
    Public Sub gp_BindGrid(ByRef grid As DataGrid, ByRef pTable As DataTable)

        Dim FInfo As FileInfo
        Dim strFileName, strModuleName As String

        Dim QueryString As String = HttpContext.Current.Request.Url.AbsolutePath
        FInfo = New FileInfo(QueryString)
        ' The page name comes from the URL path, e.g. "/app/Employee.aspx" gives "Employee", and
        ' it is compared in upper case.
        strFileName = FInfo.Name.Replace(".aspx", "")
        strModuleName = strFileName

        If pTable.Rows.Count < 15 Then
            Dim RowNo As Integer
            Select Case (strModuleName.ToUpper)
                Case "EMPLOYEE", "VENDOR", "PROJECT", "CLIENT"
                    ' The loop runs from the current count to 15 inclusive, so a table with fewer
                    ' than 15 rows ends up with exactly 16, e.g. 10 rows gain 6 blank rows. The
                    ' rows are added to the caller's table itself.
                    For RowNo = pTable.Rows.Count To 15
                        Dim newDataRow As DataRow
                        newDataRow = pTable.NewRow
                        Select Case strModuleName.ToUpper
                            Case "EMPLOYEE", "VENDOR", "PROJECT"
                                ' On the Employee, Vendor and Project pages the first column of
                                ' each padding row is set to an empty string; Client padding rows
                                ' keep their column defaults.
                                newDataRow.Item(0) = ""
                        End Select
                        pTable.Rows.Add(newDataRow)
                    Next
            End Select
        End If

        ' Clearing the data source before assigning it makes the grid rebind even when the same
        ' table object is passed again.
        grid.DataSource = Nothing
        grid.DataSource = pTable
        grid.DataBind()

    End Sub

    ''' <summary>
    ''' Runs a stored procedure that takes one integer input parameter and returns its first result
    ''' set as table "AO", or Nothing after the handler on failure; unlike the SQL-text loaders it
    ''' makes no retry.
    ''' </summary>
    Public Function gf_GetDataTableByProcedureCall(ByRef pcnGlobal As SqlClient.SqlConnection, ByVal pStoredProcedure_Name As String, ByVal pParameterID As String, ByVal pParameterValue As Integer) As DataTable

        Dim objDA As New SqlClient.SqlDataAdapter(pStoredProcedure_Name, pcnGlobal)
        Dim objDS As DataSet
        Dim objDT As DataTable


        'Add the params
        Dim objParamCode As New SqlClient.SqlParameter(pParameterID, pParameterValue)
        objParamCode.Direction = ParameterDirection.Input
        objDA.SelectCommand.Parameters.Add(objParamCode)
        ' The adapter's select command is switched to StoredProcedure so that
        ' pStoredProcedure_Name is treated as a procedure name and not as SQL text.
        objDA.SelectCommand.CommandType = CommandType.StoredProcedure
        If objParamCode.Value Is Nothing Or IsDBNull(objParamCode.Value) Then
            pParameterValue = 1234
        End If

        objDS = New DataSet
        objDT = New DataTable

        Try

            objDS.EnforceConstraints = False
            objDA.Fill(objDS, "AO")

            objDT = objDS.Tables("AO")

            Return objDT

        Catch objException As Exception
            mdlGlobalProcs.gp_ExceptionHandler(objException)
            Return Nothing
        Finally
            objDT.Dispose()
            objDS.Dispose()
            objDA.Dispose()
        End Try

    End Function
End Module
