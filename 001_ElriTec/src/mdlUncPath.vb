Option Explicit On
Option Infer Off
Option Strict On

Imports System.Management
Imports System.Net
Imports System.Web

Public Module mdlUncPath
   'Purpose:   Retrieve the UNC path for the given file or folder.  Useful for
   '           retrieving the true UNC path from a mapped drive.
    Public Function GetUNCPath(ByVal pPathString As String) As String

        'Attempt to retrieve remote path name real path name will be returned if
        'already a UNC path or if the drive is not mapped. Where there are no drive letters and no
        'network shares (Linux, where Mono has no WMI) the path is already the real path.
        If IO.Path.DirectorySeparatorChar <> "\"c Then Return pPathString

        If pPathString.StartsWith("\\") = False Then
            pPathString = GetRemoteName(pPathString)
            If pPathString.StartsWith("\\") = False Then
                pPathString = ConvertLocalPathToUNCPath(pPathString)
            End If
            ' ConvertLocalPathToUNCPath returns "" on failure, so the backslash is added only to
            ' real results and a failure stays "". Example: "Z:\Docs" on a drive mapped to
            ' "\\srv\share" gives "\\srv\share\Docs\".
            If pPathString <> "" Then
                If pPathString.EndsWith("\") = False Then
                    pPathString = pPathString & "\"
                End If
            End If
        End If

        Return pPathString

    End Function 'GetUNCPath

    Public Function GetRemoteName(ByVal sFilePath As String) As String
        'Retrieve the UNC path for a mapped drive

        Try
            Dim sRemoteName As String

            'Check for an empty path name
            If (sFilePath = String.Empty) OrElse (sFilePath.IndexOf(":") > 1) Then
                Return sFilePath
            End If

            'Verify that the path getting passed in is local and not UNC
            If sFilePath.StartsWith("\") Then
                Return sFilePath
            Else
                ' Only the first two characters, the drive letter and colon, are matched against
                ' LocalName. Backslash and quote are escaped for the WQL string literal.
                Dim query As New ManagementObjectSearcher _
                    ("SELECT RemoteName FROM win32_NetworkConnection WHERE LocalName = '" _
                    & sFilePath.Substring(0, 2).Replace("\", "\\").Replace("'", "\'") & "'")

                Dim networkDrives As ManagementObjectCollection = query.Get()

                ' The first mapping found wins. The rest of the path after the drive letter is
                ' appended, e.g. "Z:\a\b.txt" with RemoteName "\\srv\share" gives
                ' "\\srv\share\a\b.txt".
                For Each drive As ManagementObject In networkDrives
                    'The follwing code returns the root UNC for the drive
                    sRemoteName = TryCast(drive("RemoteName"), String)
                    'Append the rest of the path to the UNC path so the
                    'final result includes the file name, if correct
                    sRemoteName = sRemoteName & sFilePath.Substring(2)
                    Return sRemoteName
                Next
            End If

            ' Reached when no mapping matches. Any error also returns the input unchanged, so
            ' callers cannot tell a failure from an unmapped path.
            Return sFilePath
        Catch generatedExceptionName As Exception
            Return sFilePath
        End Try
    End Function


    Public Function ConvertLocalPathToUNCPath(ByVal sharedFolderpath As String) As String
        Dim retPath As String
        Try
            ' The share lookup compares Path as an exact string, so a trailing backslash would
            ' stop it from matching.
            If sharedFolderpath.EndsWith("\") Then
                sharedFolderpath = sharedFolderpath.Substring(0, sharedFolderpath.Length - 1)
            End If
            ' No share is created when one with this name already exists. The lookup below then
            ' yields a path only if a share points at exactly this folder; otherwise the result is
            ' "".
            If gs_ProductMode.ToUpper = "ENGINEEROFFICE" Then
                MakeSharedFolder(sharedFolderpath, "EO2014_Docs", "")
            Else
                MakeSharedFolder(sharedFolderpath, "AO2014_Docs", "")
            End If
            Dim newCommonRoot As String = ConvertLocalFolderPathToIPBasedUNCPath(sharedFolderpath)
            retPath = newCommonRoot
        Catch generatedExceptionName As Exception
            retPath = ""
        End Try
        Return retPath
    End Function

    Public Function ConvertLocalFolderPathToIPBasedUNCPath(ByVal localFolderName As String) As String
        Dim retUNCPath As String = String.Empty

        Try
            Dim foundIt As ManagementObjectCollection
            Dim query As New ManagementObjectSearcher("SELECT Name FROM Win32_share WHERE path ='" + localFolderName.Replace("\", "\\").Replace("'", "\'") + "'")
            foundIt = query.Get()
            If foundIt.Count <> 0 Then

                For Each share As ManagementObject In foundIt
                    Dim ipAdr As String = ReturnMachineIP.ToString
                    retUNCPath = TryCast(share("Name"), String)
                    retUNCPath = "\\" & ipAdr & "\" & retUNCPath
                    Return retUNCPath
                Next
            End If
            Return retUNCPath
        Catch generatedExceptionName As Exception
            Return ""
        End Try
    End Function

    Public Function GetMappedDriveList() As List(Of String)
        Try
            Dim localDrivelist As New List(Of String)

            Dim connectOptions As New ConnectionOptions()
            ' Mapped drives belong to a user, so the results depend on the identity WMI runs
            ' under.
            connectOptions.Impersonation = ImpersonationLevel.Impersonate

            Dim scopePath As New ManagementPath("\\" & Environment.MachineName & "\root\cimv2")
            Dim query As New ObjectQuery("select * from Win32_MappedLogicalDisk")
            Dim scope As New ManagementScope(scopePath, connectOptions)

            Dim queryResults As New ManagementObjectSearcher(scope, query)

            For Each obMy As ManagementObject In queryResults.Get()
                localDrivelist.Add(obMy.Properties("Name").Value.ToString())
            Next

            Return localDrivelist
        Catch ex As Exception
            ' Returns Nothing rather than an empty list on any error, so callers must check for
            ' Nothing.
            Return Nothing
        End Try
    End Function

    Public Function ConvertMappedDriveLetterToSharedUNCPath(ByVal pMappedDriveLetter As String) As String
        Dim UNCPath As String
        UNCPath = GetRemoteName(pMappedDriveLetter)
        Return UNCPath
    End Function

    Public Sub MakeSharedFolder(ByVal FolderPath As String, ByVal ShareName As String, ByVal Description As String)
        Try

            If SharedFolderExists(ShareName).ToUpper = ShareName.ToUpper Then
                Exit Sub
            End If

            Dim classManagement As New ManagementClass("Win32_Share")
            Dim parameters As ManagementBaseObject = classManagement.GetMethodParameters("Create")

            'define Parameters
            parameters("Description") = Description
            parameters("Name") = ShareName
            parameters("Path") = FolderPath
            parameters("Type") = 0 'share a disk drive

            Dim result As ManagementBaseObject = classManagement.InvokeMethod("Create", parameters, Nothing)

            'check to see if it worked
            If CUInt(result.Properties("ReturnValue").Value) <> 0 Then
                Throw New Exception("Unable to share directory.")
            End If
        Catch generatedExceptionName As Exception

        End Try
    End Sub

    Public Function DeleteShare(ByVal shareName As String) As Integer
        Dim returnCode As Integer = 1

        Try
            Dim share As New ManagementObject("root\cimv2", "Win32_Share.Name='" & shareName.Replace("\", "\\").Replace("'", "\'") & "'", Nothing)

            Dim outParams As ManagementBaseObject = share.InvokeMethod("delete", Nothing, Nothing)
            returnCode = CInt(CUInt(outParams.Properties("ReturnValue").Value))
            Return returnCode
        Catch generatedExceptionName As Exception
            ' Returns 1 on any exception; otherwise returns the WMI return code, where 0 means
            ' success.
            Return 1
        End Try
    End Function

    Public Function ReturnMachineIP() As IPAddress
        Dim returnValue As IPAddress

        Try

            Dim strHostName As String
            strHostName = System.Net.Dns.GetHostName()

            Dim iphe As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strHostName)

            Dim ipheaddr As System.Net.IPAddress() = iphe.AddressList

            Dim ipadd As System.Net.IPAddress = Nothing
            ' Takes the first IPv4 address in the order DNS returns them.
            For Each curIP As System.Net.IPAddress In ipheaddr
                If curIP.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    ipadd = curIP
                    Exit For
                End If
            Next

            If ipadd Is Nothing Then
                Throw New ApplicationException("You have no IP of Version 4.Server can not run witout it")
            Else
                returnValue = ipadd
            End If

        Catch generatedExceptionName As Exception
        End Try

        ' Returns Nothing when there is no IPv4 address or the lookup fails, because the thrown
        ' exception is swallowed.
        Return returnValue

    End Function

    ''' <summary>
    ''' Lists only disk shares (Type 0) by name. WMI errors are not caught here and reach the
    ''' caller.
    ''' </summary>
    Public Function GetSharedFolders() As List(Of String)
        Dim sharedFolderNames As New List(Of String)

        ' create a ManagementObjectSearcher for all the shares
        Dim objResultsSearcher As New ManagementObjectSearcher( _
            "select * from win32_share")
        ' create a ManagementClass for the win32_share class
        Dim objShareClass As New ManagementClass("Win32_Share")
        ' loop through all of the shares
        For Each objResult As ManagementObject In objResultsSearcher.Get()

            ' get the type 
            Dim typeType As String = objResult("Type").ToString()
            ' if the type is a ...
            If typeType = "0" Then    '0 = Disk Drive
                Dim nameType As String = objResult("Name").ToString()
                Dim pathType As String = objResult("Path").ToString()
                Dim captionType As String = objResult("Caption").ToString()
                sharedFolderNames.Add(nameType)
            End If
        Next objResult
        Return sharedFolderNames
    End Function

    ''' <summary>
    ''' Returns the share name as stored, in its own case, or "" when no disk share has that name.
    ''' </summary>
    Public Function SharedFolderExists(ByVal pShareFolderName As String) As String
        Dim retFolderName As String = ""

        ' create a ManagementObjectSearcher for all the shares
        Dim objResultsSearcher As New ManagementObjectSearcher( _
            "SELECT * FROM Win32_Share WHERE name = '" + pShareFolderName.Replace("\", "\\").Replace("'", "\'") + "'")


        ' create a ManagementClass for the win32_share class
        Dim objShareClass As New ManagementClass("Win32_Share")
        ' loop through all of the shares
        For Each objResult As ManagementObject In objResultsSearcher.Get()

            ' get the type 
            Dim typeType As String = objResult("Type").ToString()
            ' if the type is a ...
            If typeType = "0" Then    '0 = Disk Drive
                Dim nameType As String = objResult("Name").ToString()
                Dim pathType As String = objResult("Path").ToString()
                Dim captionType As String = objResult("Caption").ToString()
                If nameType.ToUpper = pShareFolderName.ToUpper Then
                    retFolderName = nameType
                    Exit For
                End If

            End If
        Next objResult
        Return retFolderName
    End Function

End Module
