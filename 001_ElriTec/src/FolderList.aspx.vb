Imports System.Collections.Generic
Imports System.IO
Imports System

Public Partial Class FolderList

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, including postbacks, so the session values always reflect the current
    ''' request's parameters.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Concatenating with an empty string turns a missing parameter (Nothing) into "", so later
        ' comparisons against session values work on strings.
        Session("srcForm") = Request("frm") + ""
        Session("srcTextBox") = Request("txtBox") + ""
        Session("pRootFolder") = Request("RootFolder") + ""
        Session("pFileType") = Request("FileType") + ""
        Session("pSelMode") = Request("SelMode") + ""

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' On first load with PathType=ProjectFolderPath, the tree is filled from the UNC path in
        ' pPath or from the machine's shared folders. The method then exits, skipping the root
        ' folder resolution and drive listing below.
        If Not Page.IsPostBack Then
            If Request.QueryString IsNot Nothing Then
                If Request.QueryString("PathType") = "ProjectFolderPath" Then

                    If Not Request.QueryString("pPath") = Nothing Then
                        If Request.QueryString("pPath").StartsWith("\\") Then
                            ' UNC path
                            txtDirectory.Text = Request.QueryString("pPath")
                            ' Passing Nothing is fine because the handler ignores its arguments
                            ' and only reads txtDirectory.
                            btnGo_Click(Nothing, Nothing)
                        Else
                            fp_LoadSharedFolders()
                        End If
                    Else
                        fp_LoadSharedFolders()
                    End If
                    Exit Sub
                Else
                    txtDirectory.Text = Document.DocumentPath("", 1)
                End If
            Else
                txtDirectory.Text = Document.DocumentPath("", 1)
            End If
        End If

        ' The flag changes only when IsAbsolutePath is supplied. A value CBool cannot parse stores
        ' False, and an absent value keeps whatever the session already holds.
        If Not Request("IsAbsolutePath") = "" Then
            Try
                Session("pIsAbsolutePath") = CBool(Request("IsAbsolutePath"))
            Catch ex As Exception
                Session("pIsAbsolutePath") = False
            End Try
        End If
        ' In absolute mode, the root is prefixed with everything before the first backslash of the
        ' page's physical folder. For example, "C:\inetpub\site" gives "C:", so RootFolder "Docs"
        ' becomes "C:\Docs". On Unix, "/var/www" becomes "\var\www", the prefix is empty, and the
        ' result is "\Docs". The prefix is not applied twice because the raw RootFolder is stored
        ' again at the top of each request.
        If Session("pIsAbsolutePath") = True Then
            Dim RootDir As String = Server.MapPath(".").Replace(Path.DirectorySeparatorChar, "\"c)
            RootDir = RootDir.Substring(0, RootDir.IndexOf("\"))
            Session("pRootFolder") = RootDir + "\" & Session("pRootFolder")
        Else
            ' Relative mode maps the root folder under the page's own physical directory.
            Session("pRootFolder") = Server.MapPath(".\" & Session("pRootFolder"))
        End If

        ' On first load, an explicit SpecificPath becomes the only root; otherwise every ready
        ' drive becomes a root.
        If Not Page.IsPostBack Then
            If Not Request.QueryString("SpecificPath") Is Nothing AndAlso Request.QueryString("SpecificPath").ToString <> "" Then
                fp_PopulatePointedLocation(Request.QueryString("SpecificPath").ToString)
            Else
                fp_PopulateCurrentSystemDrives()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds "\\" plus the machine's address and adds one root node per shared folder that exists
    ''' there. The tree is cleared only when at least one share is returned, so an empty list leaves
    ''' the existing nodes. Any exception is swallowed after the textbox has already been set.
    ''' </summary>
    Private Sub fp_LoadSharedFolders()
        Try
            Dim strServerPath As String = "\\" & ReturnMachineIP().ToString()
            txtDirectory.Text = strServerPath

            Dim alSharedFolders As New List(Of String)
            alSharedFolders = GetSharedFolders()

            If alSharedFolders.Count > 0 Then
                tv.Nodes.Clear()
            End If
            For Each objFolder As String In alSharedFolders
                If System.IO.Directory.Exists(strServerPath & "\" & objFolder) Then
                    fp_PopulateDirectories(strServerPath & "\" & objFolder)
                Else
                    Continue For
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds one root node showing the full path, with its immediate subdirectories as children.
    ''' Those children load their own contents lazily through tv_TreeNodePopulate because
    ''' PopulateOnDemand is set.
    ''' </summary>
    Private Sub fp_PopulateDirectories(ByVal strReportDir As String)
        Dim objTn As New TreeNode
        Dim objSubTn As TreeNode
        Dim strDirectory As String
        Dim arrSubDirectories() As String
        objTn.Text = strReportDir
        ' the value path joins node values with "/": the root "/" of a Unix disk adds none of its own
        If Path.DirectorySeparatorChar = "/"c Then objTn.Value = strReportDir.TrimEnd("/"c)
        ' The node for the configured root folder keeps its default expansion state; every other
        ' root is collapsed.
        If strReportDir = Session("pRootFolder") Then
        Else
            objTn.Collapse()
        End If

        tv.Nodes.Add(objTn)
        ' Every call re-expands the first root in the tree, whichever node was just added.
        tv.Nodes.Item(0).Expanded = True

        Try
            arrSubDirectories = Directory.GetDirectories(TimeLockRegLic.ff_LocalPath(strReportDir))
            For Each strDirectory In arrSubDirectories
                ' Separators are normalised to backslashes so LastIndexOf("\") finds the last
                ' segment. For example, "C:\Data\Reports" gives text and value "Reports".
                strDirectory = strDirectory.Replace(Path.DirectorySeparatorChar, "\"c)
                objSubTn = New TreeNode
                objSubTn.SelectAction = TreeNodeSelectAction.SelectExpand
                objSubTn.Text = strDirectory.Substring(strDirectory.LastIndexOf("\") + 1, strDirectory.Length - (strDirectory.LastIndexOf("\") + 1))
                objSubTn.Value = strDirectory.Substring(strDirectory.LastIndexOf("\") + 1, strDirectory.Length - (strDirectory.LastIndexOf("\") + 1))
                objSubTn.Expanded = False

                objSubTn.PopulateOnDemand = True
                objTn.ChildNodes.Add(objSubTn)
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Drives that are not ready are skipped, so they never appear as roots.
    ''' </summary>
    Private Sub fp_PopulateCurrentSystemDrives()
        If Not tv Is Nothing And tv.Nodes.Count > 0 Then
            tv.Nodes.Clear()
        End If
        Dim dirios() As System.IO.DriveInfo
        Dim driveInfos As System.IO.DriveInfo

        Try
            dirios = System.IO.DriveInfo.GetDrives()
            For Each driveInfos In dirios
                If driveInfos.IsReady Then
                    fp_PopulateDirectories(driveInfos.Name)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole tree with a single root for pPath; the Go button calls this with the
    ''' trimmed textbox text.
    ''' </summary>
    Private Sub fp_PopulatePointedLocation(ByVal pPath As String)
        If Not tv Is Nothing And tv.Nodes.Count > 0 Then
            tv.Nodes.Clear()
        End If
        Try
            fp_PopulateDirectories(pPath)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Turns the selected node's ValuePath, whose segments are joined with "/", into a
    ''' JavaScript-escaped path. It then emits a script that calls updateWin with that path, the
    ''' target textbox id and the name without extension, and closes the window.
    ''' </summary>
    Protected Sub tv_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tv.SelectedNodeChanged
        Dim strNode As TreeNode = tv.SelectedNode

        Dim strValuePath As String = ""
        Dim strFileName As String = System.IO.Path.GetFileNameWithoutExtension(tv.SelectedNode.Text)
        ' The "|." placeholder protects a leading UNC double backslash. For example,
        ' "\\srv\share/Docs" becomes "\\srv\share\Docs", then "|.srv\\share\\Docs", then
        ' "\\\\srv\\share\\Docs", which JavaScript reads as "\\srv\share\Docs".
        If Session("pIsAbsolutePath") = True Then
            strValuePath = strNode.ValuePath
            strValuePath = strValuePath.Replace("/", "\")
            strValuePath = strValuePath.Replace("\\", "|.")
            strValuePath = strValuePath.Replace("\", "\\")
            strValuePath = strValuePath.Replace("|.", "\\\\")
            Page.ClientScript.RegisterClientScriptBlock(GetType(FolderList), "Close Window", "<script language=Javascript> updateWin('" + strValuePath + "','" & System.Web.HttpUtility.JavaScriptStringEncode(Session("srcTextBox") & "") & "','" & strFileName & "');window.close(); </script>")

        Else
            ' Relative mode keeps only the part after the root. For example, "C:\/Reports/Sales"
            ' drops everything through the last backslash to give "/Reports/Sales", then the first
            ' "/" to give "Reports/Sales", and ends as "Reports\\Sales".
            strValuePath = strNode.ValuePath
            strValuePath = strValuePath.Substring(strValuePath.LastIndexOf("\") + 1)
            strValuePath = strValuePath.Substring(strValuePath.IndexOf("/") + 1)
            strValuePath = strValuePath.Replace("/", "\")
            strValuePath = strValuePath.Replace("\", "\\")
            Page.ClientScript.RegisterClientScriptBlock(GetType(FolderList), "Close Window", "<script language=Javascript> updateWin('" + strValuePath + "','" & System.Web.HttpUtility.JavaScriptStringEncode(Session("srcTextBox") & "") & "','" & strFileName & "');window.close(); </script>")

        End If

    End Sub

    ''' <summary>
    ''' Fires when a node marked PopulateOnDemand is first expanded and fills its children according
    ''' to the session's selection mode. Any other mode value adds nothing.
    ''' </summary>
    Protected Sub tv_TreeNodePopulate(ByVal sender As Object, ByVal e As TreeNodeEventArgs) Handles tv.TreeNodePopulate
        Try
            Dim currentNode As New TreeNode()
            currentNode = e.Node
            ' File mode lists matching files first, as select-only leaves, then subfolders, which
            ' are themselves lazy-loaded.
            If Session("pSelMode") = "File" Then

                Dim CurrentPath As String
                ' The relative path is rebuilt under pRootFolder with the same trimming used when
                ' a node is selected, so both resolve to the same folder.
                If Session("pIsAbsolutePath") = False Then
                    Dim strRelPath As String = e.Node.ValuePath
                    strRelPath = strRelPath.Substring(strRelPath.LastIndexOf("\") + 1)
                    strRelPath = strRelPath.Substring(strRelPath.IndexOf("/") + 1)
                    CurrentPath = Session("pRootFolder") & "\" & strRelPath.Replace("/", "\")
                Else
                    CurrentPath = e.Node.ValuePath
                    CurrentPath = CurrentPath.Replace("/", "\")
                End If
                CurrentPath = TimeLockRegLic.ff_LocalPath(CurrentPath)
                If Directory.Exists(CurrentPath) Then
                    'Get all files of the Clicked Folder
                    Dim filesList As String() = Directory.GetFiles(CurrentPath, "*." & Session("pFileType"))

                    Dim currentStr As String
                    Dim currentNode1 As TreeNode
                    For Each currentStr In filesList
                        currentNode1 = New TreeNode()
                        currentNode1.SelectAction = TreeNodeSelectAction.Select
                        currentNode1.Text = System.IO.Path.GetFileName(currentStr)
                        currentNode1.Value = System.IO.Path.GetFileName(currentStr)
                        currentNode.ChildNodes.Add(currentNode1)
                    Next

                    For Each currentStr In Directory.GetDirectories(CurrentPath)
                        currentNode1 = New TreeNode()
                        currentNode1.SelectAction = TreeNodeSelectAction.Select
                        currentNode1.Text = System.IO.Path.GetFileName(currentStr)
                        currentNode1.Value = System.IO.Path.GetFileName(currentStr)
                        currentNode1.PopulateOnDemand = True
                        currentNode.ChildNodes.Add(currentNode1)
                    Next
                End If
            ElseIf Session("pSelMode") = "Folder" Then
                ' Folder mode treats the node's ValuePath directly as a filesystem path and adds
                ' only subdirectories.
                Dim CurrentPath As String
                CurrentPath = e.Node.ValuePath
                CurrentPath = TimeLockRegLic.ff_LocalPath(CurrentPath.Replace("/", "\"))
                If Directory.Exists(CurrentPath) Then

                    Dim currentStr As String
                    Dim currentNode1 As TreeNode
                    For Each currentStr In Directory.GetDirectories(CurrentPath)
                        currentNode1 = New TreeNode()
                        currentNode1.SelectAction = TreeNodeSelectAction.SelectExpand
                        currentNode1.Text = System.IO.Path.GetFileName(currentStr)
                        currentNode1.Value = System.IO.Path.GetFileName(currentStr)
                        currentNode1.PopulateOnDemand = True
                        currentNode.ChildNodes.Add(currentNode1)
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Also called directly from Page_Load with Nothing arguments, which is harmless because
    ''' neither argument is read.
    ''' </summary>
    Protected Sub btnGo_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnGo.Click
        fp_PopulatePointedLocation(txtDirectory.Text.Trim())
    End Sub

End Class
