' Checks for internet access, then downloads plain-text feeds over HTTP. It turns the release feed
' into an update notice and the news feed into a shared, cached list of news items. Each feed is
' read with gf_GetWebDoc, stripped of LF characters and split on CR, so each value sits at a fixed
' line position. gp_GetUpdates compares the feed's major.minor.build version with the running
' assembly's file version, or with a configured AppVer setting, and returns HTML or plain text for
' display. gf_GenerateWebRequest and gf_CreateRequestObject are general request helpers with
' optional proxy and Basic credentials. NewsList holds its items and the raw feed text in shared
' state, which fills lazily.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web
Public Module mdlPatchUpdate

    ''****************************************************************
    ''Function Name :   fp_IsInternetConnectionAvailable
    ''Description   :   Checks whether Internet connection is available or not
    ''
    ''Date Created  :   19-06-2010
    ''
    ''Date Modified :   
    ''****************************************************************
    ''
    Public Function fp_IsInternetConnectionAvailable() As Boolean

        ' Connectivity counts as present only if a GET to a public site answers with status 200.
        ' DNS failures, timeouts and most non-success statuses raise a WebException, and the Catch
        ' blocks turn those into False.
        Dim objWebRequest As System.Net.HttpWebRequest
        Dim objWebResponse As System.Net.HttpWebResponse

        Try

            'Create Web Request
            objWebRequest = System.Net.WebRequest.Create("http://www.google.com")
            'Retrieve Response 
            objWebResponse = objWebRequest.GetResponse()
            'Release web request
            objWebRequest.Abort()

            ' StatusCode is still readable after Abort because the response object already holds
            ' it. Abort only drops the unread body.
            If objWebResponse.StatusCode = HttpStatusCode.OK Then
                'We have a Internet Connection - Return True
                Return True
            End If

            Return False

        Catch ex As System.Net.WebException
            'No Internet Connection - Return False
            Return False
        Catch ex As Exception
            'No Internet Connection - Return False
            Return False
        Finally
            objWebRequest = Nothing
            objWebResponse = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns HTML describing a newer, non-optional release when MessageOnly is True. Returns a
    ''' "latest version" sentence when the feed is not newer and MessageOnly is False. Every other
    ''' outcome, including any parsing or network failure, gives an empty string.
    ''' </summary>
    Public Function gp_GetUpdates(Optional ByVal MessageOnly As Boolean = False) As String

        Dim ValidateBatchNumber As Boolean
        Dim lar_updates() As String
        Dim lstr_Major As String
        Dim lstr_Minor As String
        Dim lstr_IncBug As String
        Dim lstr_Enhancement As String
        Dim lstr_Optional As String
        Dim lstr_AltPath As String
        Dim lstr_DBName As String
        Dim lstr_Query As String
        Dim lstr_ReleaseNote As String
        Dim lstr_Script As String
        Dim lstr_PatchURL As String
        Dim lstr_WebDoc As String
        Dim lstr_Description As String
        Dim lstr_ExecSequence As String
        Dim lar_WebDoc() As String

        Dim lstr_MajorMinorVersion As String
        Dim lstr_CurrentMajor As String
        Dim lstr_CurrentMinor As String
        Dim lstr_CurrentIncBug As String

        Dim lstr_CurrentVersion As String
        Dim lstr_LatestVersion As String
        Try

            'Retrive Latest Release version details
            If Not fp_IsInternetConnectionAvailable() Then
                ' Being offline gives the same empty result as having nothing to report, so
                ' callers cannot tell the two apart.
                Return String.Empty
            End If
            'End
            lstr_WebDoc = ""
            lstr_Description = ""
            ' The recheck branch further down runs only while this flag is True. It is cleared
            ' before each jump, so the recheck can repeat the parse at most once per time it is
            ' set.
            ValidateBatchNumber = False
            'Read Database Update Details
            lstr_WebDoc = gf_GetWebDoc(gs_PatchUpdateURL, False)
            'Check whether release information was gathered or Not
            If lstr_WebDoc Is Nothing Then

                'Didn't read Release information- Exiting Form
                Return String.Empty
            End If
' Jump target for parsing a freshly fetched document again. Every parsed field is reset below, so
' a second pass starts from empty values.
recheck:

            'Remove all New lines
            lstr_WebDoc = lstr_WebDoc.Replace(vbLf, "")

            'Initalize all Updates information to empty string
            lstr_Major = String.Empty
            lstr_Minor = String.Empty
            lstr_IncBug = String.Empty
            lstr_Enhancement = String.Empty
            lstr_Optional = String.Empty
            lstr_AltPath = String.Empty
            lstr_DBName = String.Empty
            lstr_Query = String.Empty
            lstr_ReleaseNote = String.Empty
            lstr_Script = String.Empty
            lstr_PatchURL = String.Empty
            lstr_ExecSequence = String.Empty
            ' The current-version parts are reset as well, so a recheck pass cannot compare
            ' against values left over from the first pass.
            lstr_CurrentMajor = String.Empty
            lstr_CurrentMinor = String.Empty
            lstr_CurrentIncBug = String.Empty


            'Split the release information
            lar_updates = lstr_WebDoc.Split(vbCr)
            'lar_updates will hold string array 
            'Get the Latest Major Minor Inc Bug Enhancement Release Version No
            If UBound(lar_updates, 1) > 0 Then
                ' Values are read only from odd line positions, 1 through 23, and the even lines
                ' between them are skipped. For example, a feed whose second line is "14" gives
                ' major 14. The guard only ensures two lines exist, so a feed with fewer than 24
                ' lines throws here, and the outer Catch then returns an empty string.
                lstr_Major = lar_updates(1)
                lstr_Minor = lar_updates(3)
                lstr_IncBug = lar_updates(5)
                ' The index-7 value becomes the download link in the notice below. The index-21
                ' value is read but is not used in the message.
                lstr_Enhancement = lar_updates(7)
                lstr_Optional = lar_updates(9)
                lstr_AltPath = lar_updates(11)
                lstr_DBName = lar_updates(13)
                lstr_Query = lar_updates(15)
                lstr_ReleaseNote = lar_updates(17)
                lstr_Script = lar_updates(19)
                lstr_PatchURL = lar_updates(21)
                lstr_ExecSequence = lar_updates(23)
            End If
            Try

                'Added on 22 MAy 2014
                lstr_MajorMinorVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
                ' Or evaluates all three tests. This is harmless when the value is Nothing,
                ' because VB string comparison treats Nothing as "". The fallback reads AppVer
                ' from the settings path stored in the current ASP.NET session, so it needs an
                ' active HttpContext; without one, the Catch below returns an empty string.
                If lstr_MajorMinorVersion Is Nothing Or lstr_MajorMinorVersion = "" Or lstr_MajorMinorVersion = "0.0.0.0" Then
                    'Get the current Major Version
                    lstr_MajorMinorVersion = ff_GetSettings("APPSETTINGS", "AppVer", CType(HttpContext.Current.Session.Item("gs_SettingPath"), String))
                    ' A setting such as "14.2.7" gives major 14, minor 2 and build 7. A value with
                    ' fewer than three dot-separated parts throws on the index access, and the
                    ' Catch returns an empty string.
                    lar_WebDoc = lstr_MajorMinorVersion.Split(".")
                    'lar_updates will hold string array 
                    'Get the Latest Major Minor Inc Bug Enhancement Release Version No
                    If lar_WebDoc.Length > 0 Then
                        lstr_CurrentMajor = lar_WebDoc(0)
                        lstr_CurrentMinor = lar_WebDoc(1)
                        lstr_CurrentIncBug = lar_WebDoc(2)
                    Else
                        Return ""
                    End If

                Else
                    'Get the current Major Version
                    lstr_CurrentMajor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
                    'Get the current Minor Version
                    lstr_CurrentMinor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
                    'Get the current IncBug Version
                    lstr_CurrentIncBug = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart

                End If


            Catch ex As Exception
                'Return Blank
                Return String.Empty

            End Try

            'Added 22 May 2014
            If CInt(lstr_Major) > CInt(lstr_CurrentMajor) OrElse (CInt(lstr_Major) = CInt(lstr_CurrentMajor) AndAlso (CInt(lstr_Minor) > CInt(lstr_CurrentMinor) OrElse (CInt(lstr_Minor) = CInt(lstr_CurrentMinor) AndAlso CInt(lstr_IncBug) > CInt(lstr_CurrentIncBug)))) Then
                'Patch update
                If lstr_Optional <> "1" Then
                    'Reset the WebDocument
                    lstr_WebDoc = ""
                    ' Reached only when the feed's version is newer than the current one, compared
                    ' by major, then minor, then build part, and the optional flag is not "1".
                    ' Example: feed 14.2.8 against current 14.2.7 reaches here.
                    If MessageOnly Then
                        lstr_LatestVersion = lstr_Major & "." & lstr_Minor & "." & lstr_IncBug
                        lstr_CurrentVersion = lstr_CurrentMajor & "." & lstr_CurrentMinor & "." & lstr_CurrentIncBug
                        ' The notice is HTML built with Chr(34) quotes. The download link and the
                        ' release-note log link both open in a browser target named new.
                        lstr_Description = "Free update is available for ElriTec 2014. You can <b>"
                        lstr_Description = lstr_Description & "<a href=" & Chr(34) & lstr_Enhancement & Chr(34) & " " & "target=" & Chr(34) & "new" & Chr(34) & ">click here to download</a> </b>this update"
                        lstr_Description = lstr_Description & "<b>(<a href=" & Chr(34) & lstr_ReleaseNote & Chr(34) & " " & " " & "target=" & Chr(34) & "new" & Chr(34) & ">" & "View log file</a>)</b>.<BR>"

                        lstr_Description = lstr_Description & "<b>" & "Important:" & "</b> Downloaded patch must only be installed on the <b>web server</b>.<BR>"
                        ''Replace ElriTec with Product Name
                        lstr_Description = lstr_Description.Replace("ElriTec", gs_ProductMode)
                        ' Every occurrence of the hard-coded product word is replaced with
                        ' gs_ProductMode, so the displayed name follows the configured product
                        ' mode.
                        Return lstr_Description
                    Else

                        ' When a newer version exists but MessageOnly is False, the result is
                        ' empty. Only message mode reports an available update.
                        Return String.Empty
                    End If
                Else

                    'No Updates has been send in ARI file
                    Return ""

                End If
            Else
                'No Patch update found
                'Recheck Previous File
                If ValidateBatchNumber Then
                    ' Fetches the same feed URL again and reparses it from the label. The flag is
                    ' cleared before the jump so the loop cannot repeat on its own.
                    lstr_WebDoc = gf_GetWebDoc(gs_PatchUpdateURL, False)
                    ValidateBatchNumber = False
                    GoTo recheck
                End If
            End If

            'Service Pack update
            If Not MessageOnly Then
                ' Reached only when the feed is not newer. In MessageOnly mode the description is
                ' still "", so the caller receives an empty string.
                lstr_Description = "You are using the latest version of ElriTec 2014."

                lstr_Description = lstr_Description.Replace("ElriTec", gs_ProductMode)

            End If
            ' 20140522 end of changes

            Return lstr_Description

        Catch ex As Exception

            ' Catches failures such as CInt on a non-numeric or empty feed value, which happens
            ' when the feed had a single line and the fields stayed empty.
            Return String.Empty

        End Try

    End Function

    ''****************************************************************
    ''Function Name :   gf_GetWebDoc
    ''Description   :   Gets the web document
    ''
    ''Date Created  :   07-03-06
    ''
    ''Date Modified :   
    ''****************************************************************
    ''
    Public Function gf_GetWebDoc(ByVal URL As String, Optional ByVal UseProxy As Boolean = False, Optional ByVal ProxyAddress As String = "", Optional ByVal ProxyPort As Integer = 0, Optional ByVal UserName As String = "", Optional ByVal PassWord As String = "", Optional ByVal Domain As String = "", Optional ByVal ShowProgress As Boolean = False) As String
        ' Sends a GET with a 5000 ms timeout and decodes the body as UTF-8. A proxy is used only
        ' when requested, and the domain is attached to the proxy credentials only when it is
        ' non-empty. Any failure returns Nothing rather than "", which is why callers test for Is
        ' Nothing.
        Try

            Dim lstr_WebDoc As String = String.Empty
            Dim byteBuffer(999) As Byte
            Dim Request As WebRequest
            Dim Response As WebResponse
            Dim postreplystream As IO.StreamReader
            Request = WebRequest.Create(URL)
            If UseProxy = True Then
                Dim Proxy As New WebProxy(ProxyAddress, ProxyPort)
                If Domain <> "" Then
                    Proxy.Credentials = New NetworkCredential(UserName, PassWord, Domain)
                Else
                    Proxy.Credentials = New NetworkCredential(UserName, PassWord)
                End If
                Request.Proxy = Proxy
            End If

            Request.Method = "GET"
            'Setting Timeout values
            Request.Timeout = 5000

            Response = Request.GetResponse

            ' When ShowProgress is True nothing is read, and the function returns an empty string
            ' even if the request succeeded.
            If ShowProgress Then

            Else
                ''Read the contents into Streemreader

                postreplystream = New IO.StreamReader(Response.GetResponseStream, System.Text.Encoding.UTF8)
                lstr_WebDoc = postreplystream.ReadToEnd
                ''Close the streems
                postreplystream.Close()
            End If

            Return lstr_WebDoc
        Catch ex As Exception

            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Never throws for request failures. Errors come back as text starting with "Error : ", so
    ''' callers must check for that prefix before using the result as response data. pTimeOut is in
    ''' milliseconds and limited by Int16 to 32767.
    ''' </summary>
    Friend Function gf_GenerateWebRequest(ByVal URL As String, ByVal pDataIn As String, Optional ByVal pContentType As String = "application/text;charset=utf-8", Optional ByVal pMethod As String = "GET", Optional ByVal UseProxy As Boolean = False, Optional ByVal ProxyAddress As String = "", Optional ByVal ProxyPort As Integer = 0, Optional ByVal Domain As String = "", Optional ByVal UserName As String = "", Optional ByVal PassWord As String = "", Optional ByVal pTimeOut As Int16 = 2000) As String


        Dim pReturnValue As String
        Dim llo_OutputStream As StreamWriter
        Dim llo_WebRequest As HttpWebRequest
        Dim llo_WebResponse As HttpWebResponse


        llo_WebRequest = Nothing
        llo_WebResponse = Nothing
        llo_OutputStream = Nothing
        pReturnValue = Nothing

        Try

            ' If request creation fails, for example because the URL is not HTTP, this returns
            ' Nothing. The next member access then throws, and the outer Catch reports that as an
            ' "Error : " string.
            llo_WebRequest = gf_CreateRequestObject(URL, pDataIn, pContentType, pMethod, UseProxy, ProxyAddress, ProxyPort, Domain, UserName, PassWord, pTimeOut)

            'Response Read of Post or Put method
            If pMethod = "POST" Then

                'Create Output to save to WebServer
                llo_OutputStream = New IO.StreamWriter(llo_WebRequest.GetRequestStream())

                'Write to output stream
                llo_OutputStream.Write(pDataIn)

                'Close output stream
                llo_OutputStream.Flush()
                llo_OutputStream.Close()

            End If

            'Read Response from WebServer
            Try
                llo_WebResponse = DirectCast(llo_WebRequest.GetResponse(), HttpWebResponse)

            Catch ex As Exception
                'Failsafe. To ensure Proper Connectivity with AO. If proxy authention or etc PRoblem.
                If ex.Message.Contains("Proxy") Or ex.Message.Contains("proxy") Or ex.Message.Contains("Authentication") Then
                    ' Any first failure whose message mentions proxy or Authentication rebuilds
                    ' the request with Proxy set to Nothing and tries again once. A failure on the
                    ' retry goes to the outer Catch. The message match is case-sensitive, so
                    ' "authentication" in lower case is not caught.
                    llo_WebRequest = Nothing
                    llo_WebRequest = gf_CreateRequestObject(URL, pDataIn, pContentType, pMethod, UseProxy, ProxyAddress, ProxyPort, Domain, UserName, PassWord, pTimeOut)
                    llo_WebRequest.Proxy = Nothing
                    llo_WebResponse = DirectCast(llo_WebRequest.GetResponse(), HttpWebResponse)
                Else
                    ' Other errors are rethrown unchanged so the outer handler formats them.
                    Throw
                End If

            End Try

            If Not llo_WebResponse Is Nothing Then

                ' The body is decoded as UTF-8 whatever charset the server declares.
                Dim myStreamReader As New StreamReader(llo_WebResponse.GetResponseStream(), Encoding.UTF8)
                pReturnValue = myStreamReader.ReadToEnd()
                myStreamReader.Close()
                myStreamReader = Nothing
                llo_WebResponse.Close()
                llo_WebResponse = Nothing

            End If

        Catch ex As Exception

            ' Timeout detection depends on the exception text containing "timed out", as in "The
            ' operation has timed out". Any other wording falls through to the generic message.
            If ex.Message.Contains("timed out") Then
                pReturnValue = "Error : Timed Out"
            Else
                pReturnValue = "Error : " & ex.Message
            End If

        Finally

            ' Cleans up a writer or response left open when an exception cut the normal path
            ' short. Closing an already closed writer does nothing.
            If Not llo_OutputStream Is Nothing Then
                llo_OutputStream.Close()
                llo_OutputStream = Nothing
            End If

            If Not llo_WebRequest Is Nothing Then
                llo_WebRequest = Nothing
            End If

            If Not llo_WebResponse Is Nothing Then
                llo_WebResponse.Close()
                llo_WebResponse = Nothing
            End If

        End Try

        Return pReturnValue

    End Function
    'This method doesnt close httprequest object as its calling function has to close the stream.
    Private Function gf_CreateRequestObject(ByVal URL As String, ByVal pDataIn As String, Optional ByVal pContentType As String = "application/text;charset=utf-8", Optional ByVal pMethod As String = "GET", Optional ByVal UseProxy As Boolean = False, Optional ByVal ProxyAddress As String = "", Optional ByVal ProxyPort As Integer = 0, Optional ByVal Domain As String = "", Optional ByVal UserName As String = "", Optional ByVal PassWord As String = "", Optional ByVal pTimeOut As Int16 = 2000) As HttpWebRequest
        ' Builds an HTTP/1.1 keep-alive request with a fixed user agent. Any failure returns
        ' Nothing, for example a non-HTTP URL failing the DirectCast or a Nothing pDataIn making
        ' GetByteCount throw.
        Dim pReturnText As String = Nothing

        Try
            'Intialize the web request object
            Dim llo_WebRequest As HttpWebRequest = DirectCast(WebRequest.Create(URL), HttpWebRequest)
            llo_WebRequest.ProtocolVersion = HttpVersion.Version11
            llo_WebRequest.KeepAlive = True
            llo_WebRequest.UserAgent = "ElriTec/14.0"

            If UseProxy = True Then
                Dim Proxy As New WebProxy(ProxyAddress, ProxyPort)
                If Domain <> "" Then
                    Proxy.Credentials = New NetworkCredential(UserName, PassWord, Domain)
                Else
                    Proxy.Credentials = New NetworkCredential(UserName, PassWord)
                End If
                llo_WebRequest.Proxy = Proxy
            End If

            ' Both values must be non-empty to add the header. The same UserName and PassWord also
            ' serve as proxy credentials above. For example, "user" and "pw" produce "Basic "
            ' followed by the Base64 encoding of "user:pw".
            If Not UserName = "" And Not PassWord = "" Then

                Dim lbt_UserName() As Byte
                lbt_UserName = System.Text.Encoding.UTF8.GetBytes(UserName & ":" & PassWord)

                llo_WebRequest.Headers.Item("Authorization") = "Basic " & Convert.ToBase64String(lbt_UserName)

            End If

            'Assign Values to the object
            llo_WebRequest.Method = pMethod
            llo_WebRequest.Timeout = pTimeOut
            llo_WebRequest.ContentType = pContentType
            ' The length counts UTF-8 bytes, which matches the default UTF-8 encoding of the
            ' StreamWriter used for POST bodies. For example, "é" counts as 2 bytes, not 1.
            llo_WebRequest.ContentLength = Encoding.UTF8.GetByteCount(pDataIn)

            Return llo_WebRequest


        Catch ex As Exception

            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Reading NewsList.GetNews calls FillNews when the list is empty. So by the time this count is
    ''' checked, the list may already hold the feed's lines, and the early Return is taken. If the
    ''' fetch returns Nothing, Replace throws and the empty Catch ends the function silently.
    ''' </summary>
    Public Function gp_GetNewsAndUpdates() As String

        Try


            If Not fp_IsInternetConnectionAvailable() Then
                Return String.Empty
            End If
            'End


            Dim lstr_News As String = ""
            Dim lar_News() As String
            'Read latest news details
            lstr_News = gf_GetWebDoc(gc_NewsURL, False)
            'Remove all New lines
            lstr_News = lstr_News.Replace(vbLf, "")

            ' The loop stops at Count - 2, which drops the last element. For example, "A" CR LF
            ' "B" CR LF splits into A, B and "", so only A and B are added. A feed without a
            ' trailing line break loses its real last line.
            lar_News = lstr_News.Split(vbCr)
            'Added Latest News to Business Object
            If NewsList.GetNews.Count > 0 Then
                Return ""
            Else
                If UBound(lar_News, 1) > 0 Then
                    For i As Integer = 0 To lar_News.Count - 2
                        NewsList.Add_News(lar_News(i).ToString, "")

                    Next

                End If

            End If
        Catch ex As Exception

        End Try

    End Function

End Module

''' <summary>
''' Shared, non-instantiable cache of news items. The private constructor blocks creating instances.
''' </summary>
Public Class NewsList
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Created on first use by GetNewsList. The GetNews setter can replace it, and setting it to
    ''' Nothing makes the next GetNewsList call start a fresh list.
    ''' </summary>
    Private Shared m_newslst As List(Of News)
    ''' <summary>
    ''' Only the GetNews getter takes this lock. Add_News and GetNewsList run without it.
    ''' </summary>
    Private Shared ReadOnly m_newsLock As New Object()
    ''' <summary>
    ''' Caches the raw news feed text once fetched, so later fills parse it again without touching
    ''' the network.
    ''' </summary>
    Public Shared gs_News As String = String.Empty
    Public Shared Sub Add_News(pNews As String, pURL As String)


        ' Goes through GetNewsList, so it works even before any fill has created the list.
        GetNewsList().Add(New News With {._News = pNews, .NewsUrl = pURL})


    End Sub
    ''' <summary>
    ''' No return type is declared, so this returns Object, and calls such as GetNewsList.Count are
    ''' late-bound.
    ''' </summary>
    Public Shared Function GetNewsList()
        If m_newslst Is Nothing Then
            m_newslst = New List(Of News)
        End If
        Return m_newslst
    End Function


    Public Shared Property GetNews() As List(Of News)
        Get
            SyncLock m_newsLock
                ' An empty list triggers FillNews, which appends to this same list through
                ' Add_News. If the feed cannot be read, the list stays empty and the next read
                ' tries again.
                If (GetNewsList.Count = 0) Then
                    FillNews()
                End If
                Return m_newslst
            End SyncLock
        End Get
        Set(value As List(Of News))
            m_newslst = value
        End Set
    End Property
    Public Shared Sub FillNews()
        Try

            ' Fetches only when no feed text is cached and a connection is present. A Nothing or
            ' empty download leaves gs_News empty, so a later call fetches again.
            If String.IsNullOrEmpty(gs_News) Then
                If fp_IsInternetConnectionAvailable() = True Then
                    gs_News = gf_GetWebDoc(gc_NewsURL, False)
                End If
            End If
            If String.IsNullOrEmpty(gs_News) Then
                Return
            End If

            'Added For Optimized Performance on 23-11-2023
            Dim lar_News() As String
            Dim lstr_News As String = gs_News
            'Remove all New lines
            lstr_News = lstr_News.Replace(vbLf, "")
            'Split the news lines
            lar_News = lstr_News.Split(vbCr)
            'Added Latest News to Business Object
            If UBound(lar_News, 1) > 0 Then
                ' Uses the same CR split and last-element drop as gp_GetNewsAndUpdates. Feed lines
                ' become items with an empty URL.
                For i As Integer = 0 To lar_News.Count - 2
                    Add_News(lar_News(i).ToString, "")
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub
End Class
''' <summary>
''' Holds the text and link of one news line. Both shown callers of Add_News pass an empty URL.
''' </summary>
Public Class News
    Private m_News As String
    Public Property _News() As String
        Get
            Return m_News
        End Get
        Set(value As String)
            m_News = value
        End Set
    End Property

    Private m_NewsUrl As String
    Public Property NewsUrl() As String
        Get
            Return m_NewsUrl
        End Get
        Set(value As String)
            m_NewsUrl = value
        End Set
    End Property
End Class
