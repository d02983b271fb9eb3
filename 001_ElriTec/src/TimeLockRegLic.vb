Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

Imports System.Web
Imports System.Management


''' <summary>
''' Module fields are Shared, so the gs_ and gvi_ values are process-wide and shared by every
''' request and session. Only ProdFlavorFullName is also kept per session.
''' </summary>
Public Module TimeLockRegLic

    Private Declare Ansi Function CheckTimeLockInternal Lib "BQTimeLock2014.dll" (ByVal strCoName As String, ByVal strProdCode As String, ByVal strAppendChars As String, _
          ByVal strAppName As String, ByVal lpszHelpFilePathName As String, ByVal lnHelpMapID As Integer, ByVal nFromUserManag As Integer) As Integer

    Public Declare Ansi Function IsRegKeyOK Lib "BQTimeLock2014.dll" (ByVal strRegKey As String, ByVal strCoName As String, ByVal strProdCode As String, ByVal strAppendChars As String) As Integer

    'Returns -1 if data was entered incorrectly
    '0 if the reg key is valid, or blank if there is no key in the registry
    '1 if the app has expired and is not registered
    Public Declare Ansi Function IsLicKeyOk Lib "BQTimeLock2014.dll" (ByVal strLicKey As String, ByVal strNUsers As String, ByVal strCoName As String, ByVal strProdCode As String, ByVal strAppendChars As String) As Integer

    'Writes a registration key into the windows registry for this appcode
    'Returns -1 if successful, 0 if failure.
    Public Declare Ansi Function gf_WriteRegKey Lib "BQTimeLock2014.dll" (ByVal strRegKey As String, ByVal strAppCode As String, ByVal strAppendChars As String) As Integer

    'Should be called immediately after the user types in an evaluation key
    'and clicks the OK button. RegisterEval will set the enddate to be 30 days
    'from today (regardless of the enddate that is encrypted in the eval key).
    'Note: unlike the other durable reg. keys, users can only 'use' an
    'eval key once. if the eval already has the end date set and is expired
    'RegisterEval will declare the randomly generated eval key bogus and
    'states it is not valid.
    '/////////////////////////////////////////////////////
    'Returns -1 if successful, 0 if failure.
    '/////////////////////////////////////////////////////
    Public Declare Ansi Function RegisterEval Lib "BQTimeLock2014.dll" (ByVal strEvalKey As String, ByVal strAppCode As String, ByVal strAppChars As String) As Integer

    Public Declare Ansi Function GetDBConnectString Lib "BQConnection2014.dll" (ByVal strAppTitle As String, ByVal strAppPath As String, ByVal strConnectionString As String, _
    ByVal strDBFilePath As String, ByVal strErrMsg As String, ByVal strRegKeySearched As String) As Integer


    Public gs_ProdCode As String = ""
    Public gs_ProdFlavor As String = ""
    Public gvi_NumOfPaidUsers As Short
    Public gs_ProdFlavorFullName As String = ""
    Public gs_ProdName As String = ""
    Public gs_ProdAppendChars As String = ""
    Public gs_Lickey As String = ""

    Public Function gf_CheckTimeLock(pls_CoName As String, pls_ProdCode As String, _
                              pls_ProdName As String, pls_ProdAppendChar As String) As Integer
        Try
            Dim li_rtncode As Integer = -1 'default to failure
            Dim ls_helpfilepathname As String = ""
            Const li_helpmapid As Integer = 45
            ' The append characters go before the product name, which is not the order of this
            ' function's parameters.
            li_rtncode = CheckTimeLockInternal(pls_CoName, pls_ProdCode, pls_ProdAppendChar, pls_ProdName, ls_helpfilepathname, li_helpmapid, 0)

            ' An exception falls through to the end, and the function returns 0.
            Return li_rtncode
        Catch ex As Exception
            Dim ls_err As String = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Tries Enterprise, then Pro, then Basic, and the first flavour whose key validates wins.
    ''' Returns 0 when licensed and 1 when nothing validates. An exception makes it return 0, the
    ''' Integer default.
    ''' </summary>
    Public Function gf_CheckLicensing(ByVal pls_Connection As SqlConnection, ByVal pls_CoName As String, _
                          ByVal pls_PrimaryProdCode As String, ByVal pls_PrimaryProdName As String, ByVal pls_ProdAppendChar As String, _
                          Optional ByVal pLicKey As String = "") As Integer
        Try
            ' Cleared first so that a key left over from an earlier call is never tested.
            gs_Lickey = ""
            gs_ProdAppendChars = pls_ProdAppendChar
            Dim ls_Ent As String = pls_PrimaryProdCode & "E"
            Dim ls_Pro As String = pls_PrimaryProdCode & "P"
            Dim ls_BasedOnExpirationDateOnly As String = pls_PrimaryProdCode & "B" 'flavor of pls_PrimaryProdCode with no user limits
            Dim ls_ForInternalUseOnly As String = pls_PrimaryProdCode & "L" 'for internal reviews/demos with 30 day time frame
            ' The 999 start value makes the expired branch run even when no flavour has a key to
            ' test.
            Dim ll_rtncode As Short = 999

            Dim ll_userLevel As Short = 0
            Dim ls_sql As String = ""

            If pLicKey <> "" Then
                gs_Lickey = pLicKey
            Else
                ' Quotes are doubled for the SQL string literal. An empty result skips this
                ' flavour.
                ls_sql = "SELECT [license] FROM [ol_client] WHERE ProductCode = '" & ls_Ent.Replace("'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_sql, pls_Connection)
            End If
            If gs_Lickey <> "" Then
                ' The user count is not read out of the key. Instead, each count from 1 to 5000 is
                ' offered to the library until it accepts one, which can mean up to 5000 native
                ' calls per flavour.
                For ll_userLevel = 1 To 5000

                    ' The Integer result is narrowed to Short. A value outside the Short range
                    ' would throw, and the function would then return 0.
                    ll_rtncode = CShort(IsLicKeyOk(gs_Lickey, ll_userLevel.ToString, pls_CoName, ls_Ent, gs_ProdAppendChars))
                    If ll_rtncode = 0 Then
                        gvi_NumOfPaidUsers = ll_userLevel
                        gs_ProdFlavor = "ENT"
                        gs_ProdFlavorFullName = "Enterprise"
                        gs_ProdCode = ls_Ent
                        gs_ProdName = pls_PrimaryProdName & " Enterprise"
                        'store in session
                        HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                        Return 0 'return here when ls_Ent works
                    End If
                Next
            End If

            ' A supplied key is tested again against each flavour's product code. A stored key is
            ' looked up anew for each flavour.
            If pLicKey <> "" Then
                gs_Lickey = pLicKey
            Else
                ls_sql = "SELECT [license] FROM [ol_client] WHERE ProductCode = '" & ls_Pro.Replace("'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_sql, pls_Connection)
            End If
            If gs_Lickey <> "" Then
                For ll_userLevel = 1 To 5000
                    ll_rtncode = CShort(IsLicKeyOk(gs_Lickey, ll_userLevel.ToString, pls_CoName, ls_Pro, gs_ProdAppendChars))
                    If ll_rtncode = 0 Then
                        gvi_NumOfPaidUsers = ll_userLevel
                        gs_ProdFlavor = "PRO"
                        gs_ProdFlavorFullName = "Professional"
                        gs_ProdCode = ls_Pro
                        gs_ProdName = pls_PrimaryProdName & " Pro"
                        'store in session
                        HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                        Return 0 'return here when ls_Pro works
                    End If
                Next
            End If

            If pLicKey <> "" Then
                gs_Lickey = pLicKey
            Else
                ls_sql = "SELECT [license] FROM [ol_client] WHERE ProductCode = '" & ls_BasedOnExpirationDateOnly.Replace("'", "''") & "';"
                gs_Lickey = gf_ExecuteQueryScalar(ls_sql, pls_Connection)
            End If
            If gs_Lickey <> "" Then

                For ll_userLevel = 1 To 5000
                    ll_rtncode = CShort(IsLicKeyOk(gs_Lickey, ll_userLevel.ToString, pls_CoName, ls_BasedOnExpirationDateOnly, gs_ProdAppendChars))
                    If ll_rtncode = 0 Then
                        gvi_NumOfPaidUsers = ll_userLevel
                        gs_ProdFlavor = "BAS"
                        gs_ProdFlavorFullName = "Basic"
                        gs_ProdCode = ls_BasedOnExpirationDateOnly
                        gs_ProdName = pls_PrimaryProdName & " Basic"
                        'store in session
                        HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                        Return 0 'return here when ls_BasedOnExpirationDateOnly works
                    End If
                Next
            End If
    
            'must set the nbr of users so that we can set single-user mode
            If ll_rtncode <> 0 Then 'expired mode
                gvi_NumOfPaidUsers = 0
                gs_ProdFlavor = "ENT"
                gs_ProdFlavorFullName = "Enterprise"
                gs_ProdCode = pls_PrimaryProdCode & "E"
                gs_ProdName = pls_PrimaryProdName & " Enterprise"
                'store in session
                HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                Return 1
            End If
            Return 0
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns -1 when the key is valid for pls_ProdCode and 0 otherwise, which is not the
    ''' convention of gf_CheckLicensing. An exception also gives 0. It uses gs_ProdAppendChars, set
    ''' by an earlier gf_CheckLicensing, and not pls_ProdAppendChar.
    ''' </summary>
    Public Function gf_ValidateLicenseKey(ByVal pls_Connection As SqlConnection, ByVal pls_CoName As String, _
                      ByVal pls_ProdCode As String, ByVal pls_ProdName As String, _
                         ByVal pls_ProdAppendChar As String, ByVal pls_LicenseKey As String) As Integer

        Try
            Dim ll_userLevel As Short
            Dim li_rtncode As Integer
            Dim ls_sql As String = ""
            Dim ls_ProdLicKey As String = ""
            Dim ls_prodFlavor As String = ""

            If pls_LicenseKey = "" Then
                ls_sql = "SELECT [license] FROM [ol_client];"
                gs_Lickey = gf_ExecuteQueryScalar(ls_sql, pls_Connection)
            Else
                gs_Lickey = pls_LicenseKey
            End If
            If gs_Lickey <> "" Then
                ' Starts at 0 and stops at 500, unlike the 1 to 5000 range in gf_CheckLicensing.
                For ll_userLevel = 0 To 500
                    li_rtncode = IsLicKeyOk(gs_Lickey, ll_userLevel.ToString, pls_CoName, pls_ProdCode, gs_ProdAppendChars)
                    If li_rtncode = 0 Then
                        gvi_NumOfPaidUsers = ll_userLevel
                        gs_ProdCode = pls_ProdCode
                        gs_ProdName = pls_ProdName

                        ' The flavour comes from the last character of the product code, e.g. a
                        ' code ending in "P" gives PRO. Other letters leave the flavour globals as
                        ' they were. An empty code throws, and the function returns 0.
                        ls_prodFlavor = gs_ProdCode.Substring(gs_ProdCode.Length - 1, 1)
                        Select Case ls_prodFlavor.ToUpper
                            Case "E"
                                gs_ProdFlavor = "ENT"
                                gs_ProdFlavorFullName = "Enterprise"
                                'store in session
                                HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                            Case "P"
                                gs_ProdFlavor = "PRO"
                                gs_ProdFlavorFullName = "Professional"
                                'store in session
                                HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                            Case "B"
                                gs_ProdFlavor = "BAS"
                                gs_ProdFlavorFullName = "Basic"
                                'store in session
                                HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                            Case "L"
                                gs_ProdFlavor = "LITE"
                                gs_ProdFlavorFullName = "Lite"
                                'store in session
                                HttpContext.Current.Session.Item("ProdFlavorFullName") = gs_ProdFlavorFullName
                        End Select
                        Return -1

                    End If
                Next

            End If
            Return 0
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Removes every character with a code of 32 or less, not only tab, space and return. Nothing
    ''' or "" gives "".
    ''' </summary>
    Public Function MyTrim(inString As String) As String
        ' Purpose:   This routine trims blanks, Chr$(9) = TAB, Chr$(32) = Space, & Chr$)13) = Return fm both sides of selected string

        Dim tmpString As String

        tmpString = MyRTrim(MyLTrim(inString))
        Return tmpString

    End Function

    Public Function MyRTrim(inString As String) As String
        ' Purpose:   This routine trims blanks, Chr$(9) = TAB, Chr$(32) = Space, & Chr$)13) = Return fm right side of selected string

        Dim tmpLen As Integer

        tmpLen = Len(inString)
        If tmpLen > 0 Then
            Do
                ' Mid and Left are 1-based here. If every character is 32 or below, the loop ends
                ' with an empty string.
                If Asc(Mid(inString, tmpLen, 1)) > 32 Then
                    Return Left(inString, tmpLen)
                Else
                    tmpLen = tmpLen - 1
                    If tmpLen = 0 Then
                        Return String.Empty
                    End If
                End If
            Loop
        Else
            Return String.Empty
        End If

    End Function

    Public Function MyLTrim(inString As String) As String
        ' Purpose:   This routine trims blanks, Chr$(9) = TAB, Chr$(32) = Space, & Chr$)13) = Return fm left side of selected string

        Dim tmpLen, tmpCnt As Integer

        tmpLen = Len(inString)
        If tmpLen > 0 Then
            tmpCnt = 1
            Do
                If Asc(Mid(inString, tmpCnt, 1)) > 32 Then
                    Return Mid(inString, tmpCnt)
                Else
                    tmpCnt = tmpCnt + 1
                    If tmpCnt > tmpLen Then
                        Return String.Empty
                    End If
                End If
            Loop
        Else
            Return String.Empty
        End If

    End Function

    Public Sub fp_LoadWSSettings()

    End Sub


    Private Sub fp_SetDisplayVars()


    End Sub

End Module
