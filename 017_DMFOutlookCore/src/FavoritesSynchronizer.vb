' Mirrors the favourites tree from the local service as a tree of Outlook folders under the
' mailbox root, beside the Inbox, then prunes stale and empty folders. The public entry points
' start a new thread that runs synchronize or deleteSharepointSubFolders, and the shared lock lets
' only one such run proceed at a time. Each run fetches the root through
' GetFavoritesOutlookFolder, then asks doUpdate to check and flip an updateCurrent/updatePending
' flag pair kept as XML in the root's Description. Synced folders carry either "<GROUP/>" or a
' serialized SPListFilter stamped with a per-run Guid, and removeOldFolders deletes folders whose
' Guid differs from the current run's. completeUpdate then rewrites the flags and clears the
' DMFRegistryInterface update marker.
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Models
Imports RallaVik.DMF.ServiceProxy
Imports Microsoft.Office
Imports System.ComponentModel
Imports System.Windows
Imports System.Threading

Public Class FavoritesSynchronizer
    Private app As Object
    Private DMFAddinModule As Object
    ''' <summary>
    ''' Read by doUpdate and completeUpdate, where True makes both stored flags count as False, so
    ''' the run always proceeds. It is only set through synchronizeThreaded(Boolean) and stays set
    ''' on this instance afterwards.
    ''' </summary>
    Private forceSync As Boolean = False
    ''' <summary>
    ''' Worklist shared by the recursive calls of removeOldFolders and removeEmptyFolders. Each
    ''' top-level call replaces it with a new list before recursing, so the two passes must not run
    ''' at the same time on one instance.
    ''' </summary>
    Private foldersToDelete As List(Of Object)
    Private emptyFoldersToDelete As List(Of Object)
    ''' <summary>
    ''' Shared across all instances, so only one synchronize or delete pass runs in the process at
    ''' once. Callers use Monitor.TryEnter, so a competing pass is skipped and logged, not queued.
    ''' </summary>
    Private Shared updateLocker As New Object
    ''' <summary>
    ''' Uses the application's Outlook object, or creates a new Outlook Application through COM
    ''' interop when there is none. It then starts a threaded sync on a fresh synchronizer, so
    ''' forceSync is False. Errors are only traced, and nothing is thrown to the caller.
    ''' </summary>
    Public Shared Sub synchronizeThreadedOutlook()
        Dim oOutlookApp
        Try
            oOutlookApp = DMFApplication.OutlookApp
            If IsNothing(oOutlookApp) Then
                oOutlookApp = New Interop.Outlook.Application
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(String.Format("Favorite sync to Outlook failed: {0}", ex))
            Return
        End Try
        Try
            Dim synchronizer As New FavoritesSynchronizer(oOutlookApp)
            synchronizer.synchronizeThreaded()
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(String.Format("Favorite sync to Outlook failed: {0}", ex))
        End Try

    End Sub

    ''' <summary>
    ''' Same acquisition pattern as synchronizeThreadedOutlook, but the thread deletes every
    ''' subfolder of the favourites root instead of syncing.
    ''' </summary>
    Public Shared Sub deleteSharepointSubFoldersFromOutlook()
        Dim oOutlookApp
        Try
            oOutlookApp = DMFApplication.OutlookApp
            If IsNothing(oOutlookApp) Then
                oOutlookApp = New Interop.Outlook.Application
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(String.Format("Favorite sync (Delete) to Outlook failed: {0}", ex))
            Return
        End Try
        Try
            Dim synchronizer As New FavoritesSynchronizer(oOutlookApp)
            synchronizer.deleteSharepointSubFoldersThreaded()
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(String.Format("Favorite sync (Delete) to Outlook failed: {0}", ex))
        End Try

    End Sub

    ''' <summary>
    ''' Under On Error Resume Next, a failure at any step, including GetNamespace, leaves Err set
    ''' and leads into the create branch. The lookup is a child of the Inbox's parent, the mailbox
    ''' root, named by SharePointFavoritesTerminal. Returns Nothing only when creation also fails.
    ''' </summary>
    Public Shared Function GetFavoritesOutlookFolder(ByRef oOutlookApp As Object) As Object
        On Error Resume Next
        Dim oNamespace As Object = oOutlookApp.GetNamespace("MAPI")
        Dim parentFolder As Object = oNamespace.GetDefaultFolder(Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Dim inboxFolder As Object = parentFolder.Parent
        Dim sharePointRoot As Object = parentFolder.Parent.Folders(DMFUtilities.DMFStringTerminals.SharePointFavoritesTerminal())
        ' When the root folder had to be created, the registry marker is set on first, so a later
        ' completeUpdate must succeed to clear it. The new root is tagged "<GROUP/>" like other
        ' group folders.
        If Err.Number <> 0 Then
            Err.Clear()
            DMFUtilities.DMFRegistryInterface.SetFavoritesRequireUpdateOn()
            sharePointRoot = inboxFolder.Folders.Add(DMFUtilities.DMFStringTerminals.SharePointFavoritesTerminal())
            If Err.Number <> 0 Then
                DMFUtilities.Trace.WriteError("SyncDMFFavoritesAndOutlookFolders" & System.Environment.NewLine _
                           & CStr(Err.Number) & System.Environment.NewLine _
                           & Err.Description & System.Environment.NewLine _
                           & "Couldn't create " & DMFUtilities.DMFStringTerminals.SharePointFavoritesTerminal() & " folder in your Inbox.")
                Return Nothing
            Else
                sharePointRoot.Description = "<GROUP/>"
            End If
        End If
        GetFavoritesOutlookFolder = sharePointRoot
    End Function
    ''' <summary>
    ''' Both constructors require a non-null Outlook application and keep it in app for every later
    ''' COM call.
    ''' </summary>
    Public Sub New(DMFFavoritesManager As Object, outlookApplication As Object)
        If outlookApplication Is Nothing Then
            Throw New ArgumentNullException("outlookApplication")
        Else
            app = outlookApplication
        End If
    End Sub
    Public Sub New(outlookApplication As Object)
        If outlookApplication Is Nothing Then
            Throw New ArgumentNullException("outlookApplication")
        Else
            app = outlookApplication
        End If
    End Sub
    Public Sub synchronizeThreaded(forceSync As Boolean)
        Me.forceSync = forceSync
        synchronizeThreaded()
    End Sub
    Public Sub deleteSharepointSubFoldersThreaded()
        ' The thread is started and not joined. Completion is reported only through synchComplete.
        Dim syncThread As New Thread(AddressOf deleteSharepointSubFolders)
        syncThread.Start()
    End Sub
    Public Sub synchronizeThreaded()
        Dim syncThread As New Thread(AddressOf synchronize)
        syncThread.Start()
    End Sub

    Public Event synchComplete As EventHandler

    ''' <summary>
    ''' Exit Sub inside the Try still runs the Finally, so the lock is released and synchComplete is
    ''' raised even when doUpdate refuses the run. Nothing is raised when TryEnter fails.
    ''' </summary>
    Private Sub deleteSharepointSubFolders()
        If Monitor.TryEnter(updateLocker) Then
            Try
                Dim topFolder As Object = Nothing
                Dim sessionGuid As Guid = Guid.NewGuid()
                DMFUtilities.Trace.WriteError("FavoritesSynchronizer.deleteSharepointFolder - START SUB")
                topFolder = GetFavoritesOutlookFolder(app)
                If Not IsNothing(topFolder) Then
                    If Not doUpdate(topFolder) Then
                        Marshal.ReleaseComObject(topFolder)
                        Exit Sub
                    End If
                End If
                If Not IsNothing(topFolder) Then
                    ' Subfolders are copied into a list first, so that deleting them does not
                    ' alter the live Folders collection being enumerated.
                    Dim fList = New List(Of Object)
                    For Each fldr In topFolder.Folders
                        fList.Add(fldr)
                    Next
                    For Each fd In fList
                        fd.Delete()
                        Marshal.ReleaseComObject(fd)
                    Next

                End If

            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
            Finally
                Monitor.Exit(updateLocker)
                RaiseEvent synchComplete(Me, Nothing)
                DMFUtilities.Trace.WriteError("FavoritesSynchronizer.deleteSharepointFolder - END SUB")
            End Try
        Else
            DMFUtilities.Trace.WriteInformation("Synchronize (Delete) of Favorites was blocked by a previous synchronization task.")
        End If
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. The sequence is doUpdate gate, fetch favourites, add or refresh
    ''' folders, remove stale folders, remove empty groups, then completeUpdate. If
    ''' GetFavoritesOutlookFolder returns Nothing, doUpdate fails on the late-bound Description call
    ''' and returns False, so the run exits through Finally.
    ''' </summary>
    Public Sub synchronize()
        If Monitor.TryEnter(updateLocker) Then
            Try
                Dim favs As FavouriteRootVM
                Dim topFolder As Object = Nothing
                Dim sessionGuid As Guid = Guid.NewGuid()
                DMFUtilities.Trace.WriteInformation("FavoritesSynchronizer.synchronize - START SUB")
                topFolder = GetFavoritesOutlookFolder(app)
                If Not doUpdate(topFolder) Then
                    ReleaseObject(topFolder)
                    Exit Sub
                End If
                favs = Nothing
                ' The service call runs inside the channel lambda and stores its result in the
                ' local favs. Only the first child of the returned root is mirrored into the
                ' Outlook root folder.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) favs = proxy.GetFavorites(False))
                ' A fresh Guid per run is stamped into every SPListFilter written by AddFavFolder.
                ' removeOldFolders treats any filter folder carrying a different Guid as no longer
                ' present in the favourites.
                Dim updatedGuid As Guid = Guid.NewGuid
                If Not IsNothing(favs) AndAlso Not IsNothing(favs.Children) Then
                    AddSubFavFolders(favs.Children.Item(0), topFolder, updatedGuid)
                    removeOldFolders(topFolder, updatedGuid, True)
                    removeEmptyFolders(topFolder, True)
                End If
                ' completeUpdate still runs when favs or its Children is Nothing, and in that case
                ' no folders are added or removed.
                ReleaseObject(topFolder)
                completeUpdate()
            Catch ex As ThreadAbortException

            Catch ex As Exception
                ' A ThreadAbortException is swallowed above without logging. Any other failure is
                ' traced and also shown to the user as an error message box.
                DMFUtilities.Trace.WriteError(ex)
                DMFUtilities.DMFMessageBox.ShowError(DMFUtilities.DMFLanguageCentre.errorSynchingOutlookFavs())
            Finally
                Monitor.Exit(updateLocker)
                RaiseEvent synchComplete(Me, Nothing)
                DMFUtilities.Trace.WriteInformation("FavoritesSynchronizer.synchronize - END SUB")
            End Try
        Else
            DMFUtilities.Trace.WriteInformation("Synchronize of Favorites was blocked by a previous synchronization task.")
        End If

    End Sub

    Private Shared Sub ReleaseObject(topFolder As Object)
        If Not IsNothing(topFolder) Then
            Marshal.ReleaseComObject(topFolder)
        End If
    End Sub
    ''' <summary>
    ''' Reopens the root folder and applies the same flag transition as doUpdate to the first
    ''' element whose name contains "Filter". For example, False/False becomes True/False,
    ''' True/False becomes True/True, and True/True is left unchanged. The XML is always written
    ''' back and the registry marker is cleared. Any failure sets the marker on instead, so a later
    ''' run sees an update is still required.
    ''' </summary>
    Private Sub completeUpdate()
        Dim topFolder As Object
        Dim sValue As String
        Dim n As Xml.XmlDocument
        Try
            topFolder = GetFavoritesOutlookFolder(app)
            sValue = topFolder.Description
            ' Descriptions that are blank, that do not start with "<", that start with an XML
            ' declaration "<?", or that hold a "<favfolder" element are replaced by a serialized
            ' NullFilter. The flags then start on a fresh element.
            If String.IsNullOrWhiteSpace(sValue) OrElse Not sValue.StartsWith("<") OrElse sValue.StartsWith("<?") OrElse sValue.StartsWith("<favfolder") Then
                sValue = DMFUtilities.Serializer.SerializeToString(New NullFilter, Nothing, Nothing)
            End If
            n = New Xml.XmlDocument()
            n.LoadXml(sValue)
            ' Only direct children of the document are examined, and the loop ends at the first
            ' element whose name contains "Filter" in any case. A non-boolean attribute value
            ' makes Convert.ToBoolean throw, and that node is skipped with a warning.
            For Each node As Object In n.ChildNodes
                Try
                    Dim element = TryCast(node, Xml.XmlElement)
                    If String.IsNullOrWhiteSpace(element?.Name) Then
                        Continue For
                    End If
                    If element.Name.IndexOf("Filter", StringComparison.OrdinalIgnoreCase) < 0 Then
                        Continue For
                    End If
                    Dim updateCurrentAttribute = element.Attributes("updateCurrent")
                    Dim updatePendingAttribute = element.Attributes("updatePending")
                    If IsNothing(updateCurrentAttribute) Then
                        updateCurrentAttribute = n.CreateAttribute("updateCurrent")
                        updateCurrentAttribute.Value = Convert.ToString(False)
                        element.Attributes.Append(updateCurrentAttribute)
                    End If
                    If IsNothing(updatePendingAttribute) Then
                        updatePendingAttribute = n.CreateAttribute("updatePending")
                        updatePendingAttribute.Value = Convert.ToString(False)
                        element.Attributes.Append(updatePendingAttribute)
                    End If
                    Dim updateCurrent = Convert.ToBoolean(updateCurrentAttribute.Value)
                    Dim updatePending = Convert.ToBoolean(updatePendingAttribute.Value)
                    If forceSync Then
                        updateCurrent = False
                        updatePending = False
                    End If
                    If updateCurrent AndAlso updatePending Then
                        ' overlapping updates - error
                        Exit For
                    ElseIf updateCurrent Then
                        updatePending = True
                        updatePendingAttribute.Value = Convert.ToString(updatePending)
                        Exit For
                    Else
                        updateCurrent = True
                        updatePending = False
                        updatePendingAttribute.Value = Convert.ToString(updatePending)
                        updateCurrentAttribute.Value = Convert.ToString(updateCurrent)
                        Exit For
                    End If
                Catch ex As Exception
                    DMFUtilities.Trace.WriteWarning($"Error during completing favorites sync. Ignoring and continuing. Exception: {ex}")
                End Try
            Next
            topFolder.Description = n.OuterXml
            Marshal.ReleaseComObject(topFolder)
            DMFUtilities.DMFRegistryInterface.SetFavoritesRequireUpdateOff()
        Catch ex As Exception
            DMFUtilities.DMFRegistryInterface.SetFavoritesRequireUpdateOn()
            DMFUtilities.Trace.WriteError($"Error completing favorites sync. {ex}")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Returns True when this run may proceed, after setting updateCurrent=True and
    ''' updatePending=False on the first Filter element and saving it to the Description. For
    ''' example, flags False/False cause True to be returned and True/False to be stored. Flags
    ''' True/False record updatePending=True and return False, so the running sync is told another
    ''' was requested. Flags True/True return False and write nothing. Any exception, including a
    ''' Nothing folder, also returns False.
    ''' </summary>
    Private Function doUpdate(topFolder As Object) As Boolean
        Dim sValue As String
        Dim n As Xml.XmlDocument
        Try
            sValue = topFolder.Description
            If String.IsNullOrWhiteSpace(sValue) OrElse Not sValue.StartsWith("<") OrElse sValue.StartsWith("<?") OrElse sValue.StartsWith("<favfolder") Then
                sValue = DMFUtilities.Serializer.SerializeToString(New NullFilter, Nothing, Nothing)
            End If
            n = New Xml.XmlDocument()
            n.LoadXml(sValue)
            For Each node As Object In n.ChildNodes
                Try
                    Dim element = TryCast(node, Xml.XmlElement)
                    If String.IsNullOrWhiteSpace(element?.Name) Then
                        Continue For
                    End If
                    If element.Name.IndexOf("Filter", StringComparison.OrdinalIgnoreCase) < 0 Then
                        Continue For
                    End If
                    Dim updateCurrentAttribute = element.Attributes("updateCurrent")
                    Dim updatePendingAttribute = element.Attributes("updatePending")
                    If IsNothing(updateCurrentAttribute) Then
                        updateCurrentAttribute = n.CreateAttribute("updateCurrent")
                        updateCurrentAttribute.Value = Convert.ToString(False)
                        element.Attributes.Append(updateCurrentAttribute)
                    End If
                    If IsNothing(updatePendingAttribute) Then
                        updatePendingAttribute = n.CreateAttribute("updatePending")
                        updatePendingAttribute.Value = Convert.ToString(False)
                        element.Attributes.Append(updatePendingAttribute)
                    End If
                    Dim updateCurrent = Convert.ToBoolean(updateCurrentAttribute.Value)
                    Dim updatePending = Convert.ToBoolean(updatePendingAttribute.Value)
                    ' With forceSync set, the stored flags are ignored and the else branch always
                    ' claims the update.
                    If forceSync Then
                        updateCurrent = False
                        updatePending = False
                    End If
                    If updateCurrent AndAlso updatePending Then
                        ' overlapping updates - error
                        Return (False)
                    ElseIf updateCurrent Then
                        updatePending = True
                        updatePendingAttribute.Value = Convert.ToString(updatePending)
                        topFolder.Description = n.OuterXml
                        Return (False)
                    Else
                        updateCurrent = True
                        updatePending = False
                        updatePendingAttribute.Value = Convert.ToString(updatePending)
                        updateCurrentAttribute.Value = Convert.ToString(updateCurrent)
                        Exit For
                    End If
                Catch ex As Exception
                    DMFUtilities.Trace.WriteWarning($"Error during doUpdate favorites sync. Ignoring and continuing. Exception: {ex}")
                End Try
            Next
            ' Reached after claiming the flags, or when no child element names a Filter. In the
            ' second case the XML is saved unchanged and the run proceeds.
            topFolder.Description = n.OuterXml
            Return (True)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Return (False)
        End Try

    End Function
    ''' <summary>
    ''' First recursive pass: walks the tree and collects each folder for which ShouldDeleteFolder
    ''' is True, without descending into it. Otherwise it recurses into the folder's children. Only
    ''' the topLevel call resets the list and performs the deletions.
    ''' </summary>
    Private Sub removeOldFolders(parentFolder As Object, updatedGuid As Guid, topLevel As Boolean)
        Try
            If topLevel Then
                foldersToDelete = New List(Of Object)
            End If
            If ShouldDeleteFolder(parentFolder, updatedGuid) Then
                foldersToDelete.Add(parentFolder)
            Else

                For Each f In parentFolder.Folders
                    removeOldFolders(f, updatedGuid, False)
                Next
            End If
            If topLevel Then
                ' now delete the bottom most folders, then the folder groups when they have no folders remaining
                Dim FolderNames As New List(Of String)
                ' Collected folders that still have subfolders are released but kept. Deleted
                ' names are then purged from Deleted Items by removeFromDeleted.
                For Each f In foldersToDelete
                    If f.Folders.Count = 0 Then
                        FolderNames.Add(f.Name)
                        f.Delete()
                    End If
                    Marshal.ReleaseComObject(f)
                Next
                removeFromDeleted(FolderNames)
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning("Failed to removal all old folders when synchronizing folders. " & ex.ToString)
        End Try


    End Sub
    ''' <summary>
    ''' True when any descendant is a non-group folder, or when parentFolder is not itself a group.
    ''' For example, group A holding only an empty group B gives False for B and then False for A.
    ''' </summary>
    Private Function HasAnyValidFolders(parentFolder As Object)
        DMFUtilities.Trace.WriteInformation("Checking if " & parentFolder.Name & " has any valid folders.")
        For Each f In parentFolder.Folders
            If f.Description <> "<GROUP/>" Then
                DMFUtilities.Trace.WriteInformation(f.Name & " is valid.")
                Return True
            ElseIf HasAnyValidFolders(f) Then
                Return True
            End If
        Next
        ' if no valid folders, only empty groups below it, a group folder is invalid
        If parentFolder.Description = "<GROUP/>" Then
            DMFUtilities.Trace.WriteInformation(parentFolder.Name & " is not valid.")
            Return False
        End If
        DMFUtilities.Trace.WriteInformation(parentFolder.Name & " is valid.")
        Return True 'no folders to delete
    End Function
    ''' <summary>
    ''' Second recursive pass: it descends only into "&lt;GROUP/&gt;" children. Any non-top group
    ''' with no subfolders, or no valid descendant per HasAnyValidFolders, is collected whole. The
    ''' root is never collected. Unlike removeOldFolders, collected folders are deleted even when
    ''' they still contain subfolders.
    ''' </summary>
    Private Sub removeEmptyFolders(parentFolder As Object, topLevel As Boolean)
        Try
            If topLevel Then
                foldersToDelete = New List(Of Object)
            End If
            If Not topLevel AndAlso (parentFolder.Folders.Count = 0 Or Not HasAnyValidFolders(parentFolder)) Then
                foldersToDelete.Add(parentFolder)
            Else
                For Each f In parentFolder.Folders
                    If f.Description = "<GROUP/>" Then
                        removeEmptyFolders(f, False)
                    End If
                Next
            End If
            If topLevel Then
                ' now delete the bottom most folders, then the folder groups when they have no folders remaining
                Dim FolderNames As New List(Of String)
                For Each f In foldersToDelete
                    FolderNames.Add(f.Name)
                    f.Delete()
                    Marshal.ReleaseComObject(f)
                Next
                removeFromDeleted(FolderNames)
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning("Failed to removal all empty folders when synchronizing folders. " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Looks for direct children of Deleted Items whose names match the deleted folders and deletes
    ''' them. A failure on one name is logged and the loop continues to the next.
    ''' </summary>
    Private Sub removeFromDeleted(FolderNames As List(Of String))
        Dim nSpace As Object
        Dim deletedFolder As Object
        Try
            nSpace = app.GetNamespace("MAPI")
            deletedFolder = nSpace.GetDefaultFolder(Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            For Each FolderName In FolderNames
                If folderContainsFolder(deletedFolder, FolderName) Then
                    Dim toDelete As Object = deletedFolder.Folders(FolderName)
                    Try
                        toDelete.Delete()
                    Catch ex As Exception
                        DMFUtilities.Trace.WriteWarning("Failed to delete deleted items favorite folder - " & FolderName & ". " & ex.ToString)
                    Finally
                        Marshal.ReleaseComObject(toDelete)
                    End Try
                End If
            Next
            Marshal.ReleaseComObject(deletedFolder)
            Marshal.ReleaseComObject(nSpace)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The checks run in order and the first match decides. A folder with no description is kept if
    ''' it holds items and deleted if empty. The folder named "&lt;" plus the platform label
    ''' resource plus "&gt;" is kept. An unstamped folder with no subfolders, or a group with none,
    ''' is deleted, while an unstamped folder with subfolders is kept so the recursion can check its
    ''' children. A stamped folder from another run is deleted, and one from this run falls through
    ''' to False. Errors also keep the folder.
    ''' </summary>
    Private Function ShouldDeleteFolder(Folder As Interop.Outlook.Folder, updatedGuid As Guid) As Boolean
        Dim s As String = ""
        Try
            Dim description As String = Folder.Description
            s = Folder.Name
            Dim mailItems = Folder.Items.Count
            If description = "" AndAlso mailItems = 0 Then
                Return True
            ElseIf description = "" AndAlso mailItems > 0 Then
                ' there is something in this folder already
                Return False
            End If
            If s = "<" & System.Windows.Application.Current.Resources("_DMF_PlatformLabel").ToString & ">" Then
                Return False
            End If
            Dim folderGuid As Guid = getGuid(Folder)
            If folderGuid.Equals(Guid.Empty) AndAlso Folder.Folders.Count = 0 Then
                Return True
            ElseIf description = "<GROUP/>" AndAlso Folder.Folders.Count = 0 Then
                Return True
            ElseIf folderGuid.Equals(Guid.Empty) Then
                Return False
            ElseIf Not folderGuid.Equals(updatedGuid) Then
                Return True ' must have been deleted in DMF
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning("Error in ShouldDeleteFolder - " & ex.Message.ToString & ". Folder " & s & " will not be deleted")
        End Try
        Return False  ' if no filter, make sure not deleted
    End Function

    ''' <summary>
    ''' Only descriptions containing "&lt;SPListFilter" yield a Guid, namely the deserialized
    ''' UpdateGuid. Groups, other text and deserialization failures all give Guid.Empty, which
    ''' ShouldDeleteFolder treats as unstamped.
    ''' </summary>
    Private Function getGuid(Folder As Object) As Guid
        Try
            Dim desc As String
            desc = Folder.Description
            Select Case desc
                Case "<GROUP/>"
                    Return Guid.Empty
                Case Else
                    If desc.Contains("<SPListFilter") Then
                        Return CType(DMFUtilities.Serializer.DataContractDeSerialize(desc, GetType(SPListFilter)), SPListFilter).UpdateGuid
                    End If
                    Return Guid.Empty
            End Select
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Adds each child of a group under flder with the same run Guid. An exception stops the
    ''' remaining siblings and is only traced.
    ''' </summary>
    Private Sub AddSubFavFolders(favs As FavouriteGroupVM, flder As Object, g As Guid)
        Try
            If Not IsNothing(favs) Then
                For Each fav In favs.Children
                    AddFavFolder(fav, flder, g)
                Next
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' True if any descendant at any depth is not a FavouriteGroupVM. For example, a group holding
    ''' only empty groups returns False, so AddFavFolder creates no folder for it.
    ''' </summary>
    Private Function HasAnyValidChildren(parentItem As TreeItemVM)
        Dim itemHasValidChildren As Boolean = False
        For Each child In parentItem.Children
            If Not TypeOf child Is FavouriteGroupVM Then
                itemHasValidChildren = True
            Else

                itemHasValidChildren = itemHasValidChildren OrElse HasAnyValidChildren(child)
            End If
        Next
        Return itemHasValidChildren
    End Function

    Private Sub AddFavFolder(favItem As TreeItemVM, flder As Object, g As Guid)
        Dim newFolder As Object = Nothing
        Dim s As String
        Dim theFilter As SPListFilter = Nothing
        ' Lists and folders (also as the service's favourites give them: lite nodes of a name and
        ' URL) get a folder, and so do groups with at least one non-group descendant. Other item
        ' types, and groups holding only groups, are skipped.
        If (TypeOf favItem Is ListVM OrElse TypeOf favItem Is FolderVM OrElse TypeOf favItem Is LiteFavouriteListVM OrElse TypeOf favItem Is LiteFavouriteFolderVM OrElse TypeOf favItem Is FavouriteGroupVM) AndAlso Not (TypeOf favItem Is FavouriteGroupVM AndAlso Not HasAnyValidChildren(favItem)) Then
            If Not TypeOf favItem Is FavouriteGroupVM Then
                s = favItem.Name
            Else
                ' Group names are wrapped in angle brackets, so a group "Sales" becomes folder
                ' "<Sales>" and cannot share a name with a list called "Sales".
                s = "<" & favItem.Name & ">"
            End If
            Try
                If TypeOf favItem Is ListVM Then
                    theFilter = New SPListFilter(CType(favItem, ListVM))
                    theFilter.UpdateGuid = g
                ElseIf TypeOf favItem Is FolderVM Then
                    theFilter = New SPListFilter(CType(favItem, FolderVM))
                    theFilter.UpdateGuid = g
                ElseIf TypeOf favItem Is LiteFavouriteListVM OrElse TypeOf favItem Is LiteFavouriteFolderVM Then
                    theFilter = New SPListFilter(favItem)
                    theFilter.UpdateGuid = g
                End If
            Catch ex As NullReferenceException
                If Not IsNothing(newFolder) Then
                    Marshal.ReleaseComObject(newFolder)
                End If
                If ex.Message.StartsWith("Server does not exist") Then
                    Exit Sub
                End If
            End Try
            ' An existing folder has its Description rewritten with the new filter, carrying this
            ' run's Guid, which is what keeps removeOldFolders from deleting it.
            If folderContainsFolder(flder, s) Then
                newFolder = flder.Folders(s)
                If Not IsNothing(theFilter) Then
                    newFolder.Description = DMFUtilities.Serializer.DataContractSerialize((theFilter))
                ElseIf TypeOf favItem Is FavouriteGroupVM Then
                    newFolder.Description = "<GROUP/>"
                End If
            Else
                Try
                    ' New folders are created as mail folders. If creation fails, the warning is
                    ' logged and newFolder stays Nothing for the group recursion below.
                    newFolder = flder.Folders.Add(s, Interop.Outlook.OlDefaultFolders.olFolderInbox)
                    If Not IsNothing(theFilter) Then
                        newFolder.Description = DMFUtilities.Serializer.DataContractSerialize((theFilter))
                    ElseIf TypeOf favItem Is FavouriteGroupVM Then
                        newFolder.Description = "<GROUP/>"
                    End If
                Catch ex As Exception
                    DMFUtilities.Trace.WriteWarning("Error folder " & s & " to " & favItem.Name & " at " & (flder.name) & ". " & ex.ToString)
                End Try

            End If
            ' Groups recurse into their own folder, so the Outlook tree follows the favourites
            ' nesting.
            If TypeOf favItem Is FavouriteGroupVM Then
                AddSubFavFolders(favItem, newFolder, g)
            End If
            If Not IsNothing(newFolder) Then
                Marshal.ReleaseComObject(newFolder)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does the same as AddSubFavFolders, but starts from a FavouriteRootVM.
    ''' </summary>
    Private Sub AddFavFolders(favs As FavouriteRootVM, flder As Object, g As Guid)
        ' currently not used
        Try
            If Not IsNothing(favs) Then
                For Each fav In favs.Children
                    AddFavFolder(fav, flder, g)
                Next
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Checks direct children only, comparing Name with "=". Any COM failure returns False, so
    ''' AddFavFolder then tries to add the folder.
    ''' </summary>
    Private Function folderContainsFolder(folder As Object, folderName As String) As Boolean
        Try
            For Each f In folder.Folders
                If f.Name = folderName Then
                    DMFUtilities.Trace.WriteInformation("Folder " & folder.Name & " contains " & folderName)
                    Return True
                End If
            Next
            DMFUtilities.Trace.WriteInformation("Folder " & folder.Name & " does not contain " & folderName)
            Return False
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Return False
        End Try
    End Function

End Class
