''' <summary>
''' The settings file reader and writer (ff_), used here and by the admin pages as
''' TimeLockRegLic.ff_GetSettings/ff_WriteSettings. The file is a Windows-style ini file,
''' Setting\AO2014Setting.ini below the site root (gp_InitializeSettingsFilePath), with
''' "[SECTION]" lines and "Key=Value" lines; section and key names ignore case, lines starting
''' with ";" are comments.
''' </summary>
Partial Module TimeLockRegLic

    Private ReadOnly fo_SettingsLock As New Object

    ''' <summary>
    ''' The value of pKey in [pSection] of the file, trimmed and without surrounding quotes; ""
    ''' when the file, the section or the key is missing.
    ''' </summary>
    Public Function ff_GetSettings(ByVal pSection As String, ByVal pKey As String, ByVal pFilePath As String) As String
        Dim ls_Lines As List(Of String) = lf_ReadSettingsFile(pFilePath)
        Dim li_Line As Integer = lf_FindSetting(ls_Lines, pSection, pKey, Nothing)
        If li_Line < 0 Then Return ""
        Dim ls_Value As String = ls_Lines(li_Line).Substring(ls_Lines(li_Line).IndexOf("="c) + 1).Trim
        If ls_Value.Length >= 2 AndAlso ls_Value.StartsWith("""") AndAlso ls_Value.EndsWith("""") Then ls_Value = ls_Value.Substring(1, ls_Value.Length - 2)
        Return ls_Value
    End Function

    ''' <summary>
    ''' Sets pKey in [pSection] to pValue, adding the key, the section, the file and its folder
    ''' as needed. Other lines are kept as they are.
    ''' </summary>
    Public Sub ff_WriteSettings(ByVal pSection As String, ByVal pKey As String, ByVal pValue As String, ByVal pFilePath As String)
        SyncLock fo_SettingsLock
            Dim ls_Lines As List(Of String) = lf_ReadSettingsFile(pFilePath)
            Dim li_SectionEnd As Integer
            Dim li_Line As Integer = lf_FindSetting(ls_Lines, pSection, pKey, li_SectionEnd)
            Dim ls_Entry As String = pKey & "=" & pValue
            If li_Line >= 0 Then
                ls_Lines(li_Line) = ls_Entry
            ElseIf li_SectionEnd >= 0 Then
                ls_Lines.Insert(li_SectionEnd, ls_Entry)
            Else
                ls_Lines.Add("[" & pSection & "]")
                ls_Lines.Add(ls_Entry)
            End If
            Dim ls_File As String = ff_LocalPath(pFilePath)
            Dim ls_Folder As String = IO.Path.GetDirectoryName(ls_File)
            If ls_Folder <> "" AndAlso Not IO.Directory.Exists(ls_Folder) Then IO.Directory.CreateDirectory(ls_Folder)
            IO.File.WriteAllLines(ls_File, ls_Lines.ToArray, Text.Encoding.Default)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The code builds paths with "\"; where the platform separator differs they are turned
    ''' into it, so the same settings path works on both.
    ''' </summary>
    Public Function ff_LocalPath(ByVal pPath As String) As String
        If pPath Is Nothing Then Return ""
        If IO.Path.DirectorySeparatorChar = "\"c Then Return pPath
        Return pPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    Private Function lf_ReadSettingsFile(ByVal pFilePath As String) As List(Of String)
        Dim ls_File As String = ff_LocalPath(pFilePath)
        SyncLock fo_SettingsLock
            If ls_File = "" OrElse Not IO.File.Exists(ls_File) Then Return New List(Of String)
            Return New List(Of String)(IO.File.ReadAllLines(ls_File, Text.Encoding.Default))
        End SyncLock
    End Function

    ''' <summary>
    ''' Index of the key's line, or -1. pSectionEnd gets the index where a new key of the
    ''' section goes (after its last non-blank line), or -1 when the section is missing.
    ''' </summary>
    Private Function lf_FindSetting(ByVal pLines As List(Of String), ByVal pSection As String, ByVal pKey As String, ByRef pSectionEnd As Integer) As Integer
        Dim lb_InSection As Boolean = False
        pSectionEnd = -1
        For li_Line As Integer = 0 To pLines.Count - 1
            Dim ls_Text As String = pLines(li_Line).Trim
            If ls_Text.StartsWith("[") AndAlso ls_Text.EndsWith("]") Then
                lb_InSection = String.Equals(ls_Text.Substring(1, ls_Text.Length - 2).Trim, pSection.Trim, StringComparison.OrdinalIgnoreCase)
                If lb_InSection Then pSectionEnd = li_Line + 1
            ElseIf lb_InSection AndAlso ls_Text <> "" Then
                pSectionEnd = li_Line + 1
                Dim li_Eq As Integer = ls_Text.IndexOf("="c)
                If Not ls_Text.StartsWith(";") AndAlso li_Eq > 0 AndAlso String.Equals(ls_Text.Substring(0, li_Eq).Trim, pKey.Trim, StringComparison.OrdinalIgnoreCase) Then Return li_Line
            End If
        Next
        Return -1
    End Function

End Module
