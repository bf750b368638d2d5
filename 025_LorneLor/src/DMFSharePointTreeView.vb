' Windows Forms tree that shows a root node with one child per visible configured server, and
' finds nodes by URL. The constructor loads the image lists, creates the node tooltip and reads
' display settings. SetupInitialTreeView then builds the root and server nodes, and gives each
' server a "Loading..." placeholder child. RefreshRootNode discards the on-disk tree cache,
' reloads the server list and rebuilds the tree. selectNode walks the loaded nodes and compares
' URLs with node tags; the mouse handlers drive tooltips and forward clicks through an event.
Imports RallaVik.DMF

Public Class DMFSharePointTreeView
    Inherits System.Windows.Forms.TreeView

    Public Event RequestParentCloseEvent As EventHandler


    ''' <summary>
    ''' The BeforeExpand handler sets this to True and the mouse-click handler reads it; this class
    ''' never sets it back to False.
    ''' </summary>
    Public blnExpanding As Boolean



    Private nodeToolTip As ToolTip

    'Site name style
    Private iSiteNameStyle As String

    'Max nodes at 1 level
    Private iMaxNodesAtLevel As Integer

    Private bTreeViewThreading As Boolean

    Public sNavigateToNode_TargetURL As String

    ''' <summary>
    ''' Deletes DMFTreeCache.xml from the temp location, then clears the nodes and reloads the
    ''' servers. If any step fails, the error is logged and the tree is rebuilt anyway, so the root
    ''' node comes back.
    ''' </summary>
    Public Sub RefreshRootNode()
        Try

            Dim tempLocation As String = DMFUtilities.WindowsUtils.TempLocation()
            If System.IO.File.Exists(tempLocation + "\DMFTreeCache.xml") Then
                System.IO.File.Delete(tempLocation + "\DMFTreeCache.xml")
            End If

            Nodes.Clear()
            DMFUtilities.ServerCollection.Reload()
            SetupInitialTreeView()

        Catch ex As Exception
            DMFUtilities.Trace.WriteError("RootRefresh_Click" & Environment.NewLine & Err.Number & Environment.NewLine & Err.Description & Environment.NewLine & "EXCEPTION:" & vbCrLf & ex.ToString)

            Nodes.Clear()
            SetupInitialTreeView()
        End Try
    End Sub

    Private Sub SetupDMFTreeViewListViewComponent()
        On Error Resume Next
        SetupDMFTreeViewDisplay()
        Application.DoEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Caches the site-name style and node trigger count from the current settings and turns
    ''' threading on; with On Error Resume Next, a failed read leaves the previous value in place.
    ''' </summary>
    Public Sub SetupDMFTreeViewDisplay()
        On Error Resume Next
        iSiteNameStyle = DMFUtilities.DMFSettings.Current.SiteNamesStyle.Value
        iMaxNodesAtLevel = DMFUtilities.DMFSettings.Current.NodestoTrigger.Value
        bTreeViewThreading = True
    End Sub

    Public Property Threading() As Boolean
        Get
            Return bTreeViewThreading
        End Get
        Set(value As Boolean)
            bTreeViewThreading = value
        End Set
    End Property

    Private Function GetServerIcon() As String
        On Error Resume Next
        Return "SITECOLLECTION"
    End Function

    Private Function GetRootNodeIcon() As String
        On Error Resume Next
        Return "SITECOLLECTION"
    End Function

    ''' <summary>
    ''' The root node's key and text are both the root node name, and its Tag is the root marker;
    ''' errors are suppressed throughout.
    ''' </summary>
    Private Sub SetupInitialTreeView()
        On Error Resume Next
        Dim NewNode As TreeNode

        NewNode = Nodes.Add(DMFUtilities.DMFStringTerminals.DMFTree_RootNodeName, DMFUtilities.DMFStringTerminals.DMFTree_RootNodeName, GetRootNodeIcon)
        NewNode.SelectedImageKey = GetRootNodeIcon()
        NewNode.Tag = DMFUtilities.DMFStringTerminals.DMFTree_RootNodeTag

        FromRootNodeGetServerDummyNodes(NewNode)

        NewNode = Nothing
        Application.DoEvents()
    End Sub

    Private Sub FromRootNodeGetServerDummyNodes(ByVal oThisNode As TreeNode)
        Try
            Dim oServer As ServiceTypes.Server

            Dim NewNode As TreeNode
            Dim sDummyChildNodeTag As String
            Dim oDummyChildNode As TreeNode


            'Check that a server exists.
            CommonFunctions.getSettings().EnsureAServerExists(Me)

            Cursor = Cursors.WaitCursor
            oThisNode.Nodes.Clear()

            'Obtain server collection
            For Each oServer In DMFUtilities.ServerCollection.Current
                'Do not add to the treeview those servers that are disabled.

                If oServer.hideInTreeView = False Then

                    NewNode = oThisNode.Nodes.Add(DMFUtilities.DMFStringProcessing.GetMyServerDummy(oServer.Title), oServer.Title, GetServerIcon)
                    NewNode.SelectedImageKey = GetServerIcon()

                    ' The Tag is the server marker followed by the server path with its outer
                    ' slashes removed, so a path of "/sites/team/" becomes the marker plus
                    ' "sites/team".
                    NewNode.Tag = DMFUtilities.DMFStringTerminals.DMFTree_ServerNodeTag & oServer.path.ToString.Trim(New Char() {"/"c})
                    sDummyChildNodeTag = "DummyChild"

                    ' The placeholder gives the server node an expand glyph before real children
                    ' exist; its key is the server key plus "/DUMMYCHILD" and its Tag is
                    ' "DummyChild".
                    oDummyChildNode = NewNode.Nodes.Add(DMFUtilities.DMFStringProcessing.GetMyServerDummy(oServer.Title) & "/DUMMYCHILD", "Loading...", DMFUtilities.DMFStringTerminals.DMFTree_DummyChildIcon)
                    oDummyChildNode.SelectedImageKey = DMFUtilities.DMFStringTerminals.DMFTree_DummyChildIcon()
                    oDummyChildNode.Tag = sDummyChildNodeTag

                End If
            Next

            Cursor = Cursors.Default

        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError()
        End Try
    End Sub

    ''' <summary>
    ''' Needs at least one root node, since the search starts at Nodes(0) and only looks at its
    ''' descendants. On a match, every ancestor is expanded so the node is visible before it becomes
    ''' SelectedNode.
    ''' </summary>
    Public Function selectNode(url As String) As Boolean
        Dim node As TreeNode = getNode(url, Nodes(0))
        If Not node Is Nothing Then
            Dim parentNode As TreeNode = node.Parent
            While Not parentNode Is Nothing
                parentNode.Expand()
                parentNode = parentNode.Parent
            End While
            SelectedNode = node
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Depth-first search over loaded nodes. A child whose tag matches is returned at once;
    ''' otherwise the search descends into it only if it may contain the URL, and the first hit
    ''' wins.
    ''' </summary>
    Private Function getNode(url As String, node As TreeNode) As TreeNode
        Dim aNode As TreeNode
        Dim match As Boolean
        Dim possibleParent As Boolean
        For Each aNode In node.Nodes
            match = nodeIsMatch(url, aNode)
            If match = True Then
                Return aNode
            End If
            possibleParent = nodeIsPossibleParent(url, aNode)
            If possibleParent = True Then
                Dim nodeLast As TreeNode = getNode(url, aNode)
                If Not nodeLast Is Nothing Then
                    Return nodeLast
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares without regard to case and with outer slashes trimmed, so the tag "Sites/Team/"
    ''' matches the URL "/sites/team". A node whose Tag is Nothing throws inside the Try and counts
    ''' as no match.
    ''' </summary>
    Private Function nodeIsMatch(url As String, node As TreeNode) As Boolean
        Dim nodeTag As String = node.Tag
        Dim nodeUrl As String

        Try
            nodeUrl = nodeTag.ToLower.Trim(New Char() {"/"c})
            url = url.ToLower.Trim(New Char() {"/"c})
            If Not IsNothing(url) Then
                If nodeUrl.Equals(url) Then
                    Return True
                End If
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Unlike nodeIsMatch, this prefix test is case-sensitive and uses the raw tag. Folder
    ''' placeholder nodes and untagged nodes titled "Folders" always count as possible parents.
    ''' </summary>
    Private Function nodeIsPossibleParent(url As String, node As TreeNode) As Boolean
        Dim nodeTag As String = node.Tag
        If Not IsNothing(nodeTag) Then
            If url.StartsWith(nodeTag) OrElse nodeTag = "DMFFolderPlaceHolder" Then
                Return True
            End If
        ElseIf node.Text = "Folders" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Errors are suppressed throughout; the tooltip waits 300 ms before it shows, and display
    ''' settings are read last.
    ''' </summary>
    Public Sub New()
        On Error Resume Next

        Application.DoEvents()

        ItemHeight = 18

        ImageList = DMFUtilities.ImageListHelper.GetDMFImages()
        StateImageList = DMFUtilities.ImageListHelper.GetDMFStateImages()

        Application.DoEvents()

        'Setup stuff which is common to all DMF Treeviews

        'Setup the tooltip for nodes
        nodeToolTip = New ToolTip()
        nodeToolTip.InitialDelay = 300

        ' Call the sub for setting up the Listview component.
        SetupDMFTreeViewListViewComponent()

        Application.DoEvents()
    End Sub

    Private Sub DMFSharePointTreeView_BeforeExpand(ByVal sender As Object, _
        ByVal e As TreeViewCancelEventArgs) Handles _
        Me.BeforeExpand

        blnExpanding = True

    End Sub

    Public Event DMFSharePointTreeView_TreeView_MouseClickEvent(sender As Object, e As MouseEventArgs)

    Private Sub DMFSharePointTreeView_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        Application.DoEvents()

        ' Once any node has been expanded, right clicks are not forwarded while blnExpanding stays
        ' True; every other click raises the event with the original arguments.
        If blnExpanding AndAlso e.Button = MouseButtons.Right Then
            'Nothing here, allowing right click to continue to the handler for listview right click.
        Else
            RaiseEvent DMFSharePointTreeView_TreeView_MouseClickEvent(sender, e)
        End If

        Application.DoEvents()
    End Sub

    Private Sub DMFSharePointTreeView_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Shows the tooltip text of the node under the pointer, and turns the tooltip off over
        ' empty space or over nodes without tooltip text.
        Dim tempNode As TreeNode = GetNodeAt(e.X, e.Y)

        If IsNothing(tempNode) = False Then
            If tempNode.ToolTipText <> "" Then
                ' The tooltip is set only while inactive or when the text differs, so moving within
                ' the same node does not reset it on every mouse move.
                If nodeToolTip.Active = False OrElse nodeToolTip.GetToolTip(Me) <> tempNode.ToolTipText Then
                    nodeToolTip.SetToolTip(Me, tempNode.ToolTipText)
                    nodeToolTip.Active = True
                End If
            Else
                nodeToolTip.Active = False
            End If
        Else
            nodeToolTip.Active = False
        End If

    End Sub

End Class
