' Provides the Outlook-side helpers for the document add-in: bootstrapping settings, opening items
' chosen in the file list, detecting Outlook's version and bitness from the registry, pointing a
' top-level mail folder at a web page, and handling drops onto the library tree.
' HandleTreeDropAsync is the main path. It first resolves the target's web URL, list name, path
' and display label from the tree item. It then branches on the drag format: file-list items are
' moved or copied through the FileCopyMover, Explorer files go to the ListFileUploader, and
' Outlook drags are split into attachments (written to temp files and uploaded) or whole emails
' (optionally tagged by corporate rules and saved through an email uploader). Every member is
' Shared and no state is kept between calls, so callers pass the Outlook application, uploaders
' and selections in each time.
Imports System.Windows
Imports AddinExpress.OL
Imports LorneLor
Imports RallaVik.DMF.Extensibility
Imports DMFOutlookCore
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.Outlook.Rules.Utility
Imports RallaVik.DMF.ServiceTypes
Imports DMFUtilities
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.CEF
Imports RallaVik.DMF.WPFExtensions.Models
Imports RallaVik.DMF.WPFExtensions.Utilities
Imports RallaVik.SharePoint.Types
Imports MSOutlook = Microsoft.Office.Interop.Outlook

Namespace Outlook
    Public Class Utilities

        ''' <summary>
        ''' Tries the shared settings from getSettings first. If that throws, yields Nothing, or
        ''' yields an empty brand name, it builds a fresh object from the long brand-name resource,
        ''' the host "Outlook", the major version from Outlook's Version string and a fixed
        ''' bracketed path template. Because oSettings is ByRef, the caller's variable is
        ''' overwritten with the same value that is returned. The result is Nothing when even the
        ''' fresh object has an empty brand name, or on any exception.
        ''' </summary>
        Public Shared Function EnsureSettingsInitialised(ByRef oSettings As RallaVikSettings, OutlookAppObj As MSOutlook.Application) As RallaVikSettings
            Try
                Try
                    ' A failure here is only logged: oSettings keeps whatever the caller passed
                    ' in, and the two checks below decide whether it must be rebuilt.
                    oSettings = CommonFunctions.getSettings()
                Catch ex As Exception
                    Trace.WriteError("EnsureSettingsInitialised" & Environment.NewLine & Environment.NewLine & "Settings not initialized. Trying to create new settings object.")
                End Try
                If IsNothing(oSettings) Then
                    oSettings = New RallaVikSettings(Application.Current.Resources("_DMF_BrandNameLong").ToString, "Outlook", DMFStringProcessing.GetMajorVersion(OutlookAppObj.Version), "[DMF]/[DMFPro]/[Message]")
                    ' A freshly built object with an empty brand name is dropped, so callers get
                    ' Nothing rather than an unbranded settings object.
                    If oSettings.GetBrandName() = "" Then
                        oSettings = Nothing
                    End If
                End If
                ' This second check covers settings that getSettings returned successfully but
                ' with an empty brand name; they are replaced the same way as a missing object.
                If oSettings.GetBrandName() = "" Then
                    oSettings = New RallaVikSettings(Application.Current.Resources("_DMF_BrandNameLong").ToString, "Outlook", DMFStringProcessing.GetMajorVersion(OutlookAppObj.Version), "[DMF]/[DMFPro]/[Message]")
                    If oSettings.GetBrandName() = "" Then
                        oSettings = Nothing
                    End If
                End If
                Return oSettings
            Catch ex As Exception
                ' Any unexpected failure produces Nothing, so every caller has to handle a null
                ' result.
                Trace.WriteError("EnsureSettingsInitialised" & Environment.NewLine & ex.ToString)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The docked file list's selection drives the open. The type of the first selected item
        ''' picks the branch, and every item is then cast to that same type. A mixed selection
        ''' therefore makes a cast throw part-way through; the exception is logged and the remaining
        ''' items are not opened.
        ''' </summary>
        Public Shared Sub HandleFileListMouseDoubleClick()
            Try
                Dim selectedItems As List(Of FileListItem) = New List(Of FileListItem)()
                ' The casts require the docked form to be a SharePointItemView whose host child is
                ' a FileListWithPreview; any other form layout throws and is only logged. The
                ' empty list created above is replaced here straight away.
                selectedItems =  CType(CType(AddinModule.FileListForm.GetCurrentForm(EmbeddedFormStates.Docked), SharePointItemView).FileListHost.Child, FileListWithPreview).FileList.SelectedItems
                If Not IsNothing(selectedItems) AndAlso selectedItems.Count > 0 Then
                    ' Folder items are excluded explicitly, so double-clicking a folder opens
                    ' nothing on this path.
                    If TypeOf selectedItems(0) Is SPFileItem AndAlso Not TypeOf selectedItems(0) Is SPFolderItem Then
                        For Each fi As SPFileItem In selectedItems
                            OpenFileAsync(fi)
                        Next
                    ElseIf TypeOf selectedItems(0) Is RecentFileItem Then
                        For Each fi As RecentFileItem In selectedItems
                            OpenFileAsync(CType(fi.ActualItem, SPFileItem))
                        Next
                    ElseIf TypeOf selectedItems(0) Is SPSearchResultItem AndAlso TypeOf CType(selectedItems(0), SPSearchResultItem).ActualItem Is SPFileItem Then
                        For Each fi As SPSearchResultItem In selectedItems
                            OpenFileAsync(CType(fi.ActualItem, SPFileItem))
                        Next
                    ElseIf TypeOf selectedItems(0) Is SPSearchResultItem AndAlso TypeOf CType(selectedItems(0), SPSearchResultItem).ActualItem Is FileSystemSearchResultItem Then
                        For Each fi As SPSearchResultItem In selectedItems
                            OpenFileAsync(CType(fi.ActualItem, FileSystemSearchResultItem))
                        Next
                    End If

                End If
            Catch ex As Exception
                Trace.WriteError(ex.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' Dispatches on the runtime type of the item. For SharePoint files and SlimListItem
        ''' wrappers, GetActualOrLinkedFileListItem resolves the item to open and fills ourlUrl. If
        ''' that URL has no file extension and its web application is a registered server, it is
        ''' treated as a location: the tree switches to Search mode and navigates there instead of
        ''' opening. Long-term checkouts held by someone else open read-only. After an open, the
        ''' item's entry is refreshed in the file list.
        ''' </summary>
        Public Shared Sub OpenFileAsync(item As FileListItem)
            Try
                If Not IsNothing(item) AndAlso TypeOf item Is SPFileItem Then
                    Dim ourlUrl As String = String.Empty
                    Dim currentItem As FileListItem = RallaVik.DMF.FileOperations.FilePropertiesHelper.GetActualOrLinkedFileListItem(item, ourlUrl)

                    ' Example: a resolved URL ending in ".../Shared Documents/Projects" has no
                    ' extension, so with a registered server the tree navigates to it. A URL
                    ' ending in "report.docx" has an extension and falls through to opening.
                    If Not String.IsNullOrEmpty(ourlUrl) AndAlso Not System.IO.Path.HasExtension(ourlUrl) AndAlso Not IsNothing(ServerCollection.Current(currentItem.WebAppURL)) Then
                        ' SetMode is called only when the tree is not already in Search mode;
                        ' NavigateToUrl then runs in either case.
                        If AddinModule.Current.GetDmfTreeView().CurrentMode <> TreeView.TreeMode.Search Then
                            AddinModule.Current.GetDmfTreeView().SetMode(TreeView.TreeMode.Search)
                        End If
                        AddinModule.Current.GetDmfTreeView().NavigateToUrl(ourlUrl, False, False)
                        ' Returning here skips the file-list refresh at the end, since nothing was
                        ' opened.
                        Return
                    ElseIf currentItem.CheckedOutStatus = "LongTerm" AndAlso Not currentItem.CheckedOutToMe Then
                        currentItem.OpenReadOnlyAsync()
                    Else
                        currentItem.OpenAsync()
                    End If

                ElseIf Not IsNothing(item) AndAlso TypeOf item Is FileSystemSearchResultItem Then
                    CType(item, FileSystemSearchResultItem).OpenAsync()
                ElseIf Not IsNothing(item) AndAlso TypeOf item Is SharedListItem Then
                    CType(item, SharedListItem).OpenAsync()
                ElseIf TypeOf item Is SlimListItem AndAlso Not IsNothing(CType(item, SlimListItem).ActualItem) Then
                    Dim fi As FileListItem = CType(item, SlimListItem).ActualItem
                    Dim ourlUrl As String = String.Empty
                    Dim currentItem As FileListItem = RallaVik.DMF.FileOperations.FilePropertiesHelper.GetActualOrLinkedFileListItem(fi, ourlUrl)

                    If Not String.IsNullOrEmpty(ourlUrl) AndAlso Not System.IO.Path.HasExtension(ourlUrl) AndAlso Not IsNothing(ServerCollection.Current(currentItem.WebAppURL)) Then
                        If AddinModule.Current.GetDmfTreeView().CurrentMode <> TreeView.TreeMode.Search Then
                            AddinModule.Current.GetDmfTreeView().SetMode(TreeView.TreeMode.Search)
                        End If
                        AddinModule.Current.GetDmfTreeView().NavigateToUrl(ourlUrl, False, False)
                        Return
                    ElseIf currentItem.CheckedOutStatus = "LongTerm" AndAlso Not currentItem.CheckedOutToMe Then
                        currentItem.OpenReadOnlyAsync()
                    Else
                        currentItem.OpenAsync()
                    End If
                End If

                ' Refreshes only this one entry, identified by its UniqueID parsed into a Guid. A
                ' UniqueID that is not a GUID string makes the Guid constructor throw, which lands
                ' in the Catch below.
                Dim items As New List(Of Guid)
                items.Add(New Guid(item.UniqueID))
                AddinModule.Current.GetDmfFileList().RefreshFiles(items, False, False, False)
            Catch
                ' The bare Catch covers both a failed open and a bad UniqueID; either way only the
                ' item's path is logged.
                Trace.WriteError("Outlook - Cannot open the file - " & item.FullFilePath)
            End Try
        End Sub

        ''' <summary>
        ''' Tries three sources in order. First the version number from the app context, then the
        ''' host major version reported by the add-in module, and finally the file version of
        ''' outlook.exe under the App Paths registry key. Example: a file version of
        ''' "16.0.1234.1000" gives Left(…, 2) = "16", which parses to 16. Taking two characters
        ''' assumes a two-digit major version.
        ''' </summary>
        Private Shared Function GetOutlookVersion() As Int32
            ' Declared As Object so either source's numeric type can be held; the > 0 tests and
            ' CInt rely on late-bound conversion.
            Dim mOutlookVersion As Object
            mOutlookVersion = AppContextHelper.OutlookModuleVersionNumber
            If mOutlookVersion > 0 Then
                Return CInt(mOutlookVersion)
            End If
            mOutlookVersion = AddinModule.Current.HostMajorVersion
            If mOutlookVersion > 0 Then
                Return CInt(mOutlookVersion)
            End If
            Dim outlookPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\OUTLOOK.EXE", "Path", Nothing)
            If outlookPath Is Nothing Then
                Trace.WriteError("Unable to determine Outlook version!")
                ' When no source yields a version, 16 is returned as the default after the error
                ' is logged.
                Return 16
            Else
                Return Integer.Parse(Left(FileVersionInfo.GetVersionInfo(outlookPath & "\outlook.exe").FileVersion, 2))
            End If
        End Function


        ''' <summary>
        ''' Both registry checks look up Outlook options under the major version from
        ''' GetOutlookVersion. A wrong version there makes them read another version's settings.
        ''' </summary>
        Public Shared Function IsEnableRoamingFolderHomePages() As Boolean
            Return DMFRegistryInterface.OutlookEnableRoamingFolderHomePages(GetOutlookVersion)
        End Function
        Public Shared Function IsRenderForMonitorDpi() As Boolean
            Return DMFRegistryInterface.OutlookRenderForMonitorDpi(GetOutlookVersion)
        End Function
        ''' <summary>
        ''' Reads the major version only from outlook.exe's file version, not from the sources used
        ''' by GetOutlookVersion. It then reads the Bitness value under HKLM
        ''' Office\&lt;major&gt;.0\Outlook. Example: file version "16.0.x" gives "16", so the key is
        ''' ...\Office\16.0\Outlook, and a Bitness of "x64" returns True. A missing path, missing
        ''' value or any exception returns False.
        ''' </summary>
        Public Shared Function IsOutlook64Bit() As Boolean
            Dim isX64 As Boolean = False
            Try
                Dim outlookMajorVersion As String = String.Empty

                Dim outlookPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\OUTLOOK.EXE", "Path", Nothing)
                If outlookPath IsNot Nothing Then
                    outlookMajorVersion = Left(FileVersionInfo.GetVersionInfo(outlookPath & "\outlook.exe").FileVersion, 2)
                End If

                If Not String.IsNullOrEmpty(outlookMajorVersion) Then
                    Dim bitness As String = My.Computer.Registry.GetValue(
                        "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\" & outlookMajorVersion & ".0\Outlook",
                        "Bitness", Nothing)
                    If Not IsNothing(bitness) Then
                        ' Any value containing "64" counts as 64-bit; "x86", an empty string or
                        ' anything else stays False.
                        If bitness = "x64" OrElse CStr(bitness).Contains("64") Then
                            isX64 = True
                        End If
                    End If
                End If
            Catch
                isX64 = False
            End Try
            Return isX64
        End Function

        ''' <summary>
        ''' NavigateFolderToUrl disables the add-in form and never re-enables it itself; this passes
        ''' straight through to the add-in module's enable call.
        ''' </summary>
        Public Shared Sub EnableAddInForm()
            AddinModule.Current.EnableAddInForm()
        End Sub

        ''' <summary>
        ''' Finds or creates the top-level folder through GetSharePointFolder, disables the add-in
        ''' form, then stores the URL as the folder's web-view URL and description. It turns web
        ''' view off and back on around a second URL assignment, and makes the folder current in the
        ''' active explorer so its page is shown. If the folder cannot be found or created, it exits
        ''' before the form is disabled. The folder and explorer COM references are released in
        ''' Finally; app belongs to the caller and is not released.
        ''' </summary>
        Public Shared Sub NavigateFolderToUrl(ByRef app As Object, ByVal url As String)
            Dim myFolder As MSOutlook.MAPIFolder = Nothing
            Dim explorer As MSOutlook.Explorer = Nothing
            Try
                If Not GetSharePointFolder(app, myFolder) Then
                    Exit Sub
                End If
                AddinModule.Current.DisableAddInForm()
                Try
                    ' This first assignment can throw when Outlook refuses folder home pages; the
                    ' failure is only logged, and the rest of the sequence still runs.
                    myFolder.WebViewURL = url
                Catch ex As Exception
                    Trace.WriteError(String.Format("Site homepage not shown because security patch override not set. {0}", ex))
                End Try
                explorer = app.activeexplorer
                myFolder.Description = url
                ' Web view is switched off, the URL is assigned again, and web view is switched
                ' back on before the explorer moves to the folder. A failure of the second
                ' assignment is logged and does not stop the sequence.
                myFolder.WebViewOn = False
                Try
                    myFolder.WebViewURL = url
                Catch ex As Exception
                    Trace.WriteError(ex)
                End Try
                myFolder.WebViewOn = True
                ' Making the folder current in the active explorer is what brings its web view on
                ' screen. Both references are then released in Finally, so no folder reference is
                ' handed back to the caller.
                explorer.CurrentFolder = myFolder
            Catch ex As Exception
                Trace.WriteError(ex)
            Finally
                ' Releasing in Finally runs on every path, including early failures where only one
                ' of the two variables was ever assigned.
                If Not IsNothing(myFolder) Then Runtime.InteropServices.Marshal.ReleaseComObject(myFolder)
                If Not IsNothing(explorer) Then Runtime.InteropServices.Marshal.ReleaseComObject(explorer)
            End Try
        End Sub

        ''' <summary>
        ''' Works from the default store's root, which is the parent of the Inbox. It looks for a
        ''' folder named after the _DMF_PlatformLabel resource in angle brackets, e.g.
        ''' "&lt;Docs&gt;" for a label of "Docs". If that folder is missing, it looks for a folder
        ''' named "&lt;SharePoint&gt;" and renames it; otherwise it creates the folder. On True the
        ''' folder is returned through the ByRef argument, and the caller owns it and must release
        ''' it, as NavigateFolderToUrl does. The intermediate namespace and folder objects are
        ''' released in Finally.
        ''' </summary>
        Public Shared Function GetSharePointFolder(ByRef oOutlookApp As Object, ByRef dmfSharePointFolder As MSOutlook.MAPIFolder) As Boolean
            Dim oNameSpace As Object = Nothing
            Dim oRoot As MSOutlook.Folder = Nothing
            Dim outlookRootPath As MSOutlook.Folder = Nothing
            Dim rootFolders As MSOutlook.Folders = Nothing
            ' 6 is the Outlook Inbox value of OlDefaultFolders, written as a literal because the
            ' namespace is used late-bound through Object.
            Const folderInboxConst = 6

            dmfSharePointFolder = Nothing
            Try
                oNameSpace = oOutlookApp.GetNamespace("MAPI")
                oRoot = oNameSpace.GetDefaultFolder(folderInboxConst)
                ' The Inbox's Parent is the store's root folder, so the folder sits at the top
                ' level of the default store, beside Inbox.
                outlookRootPath = oRoot.Parent
                rootFolders = outlookRootPath.Folders
                Dim sPath As String = $"<{Application.Current.Resources("_DMF_PlatformLabel")}>"
                Try
                    ' Indexing Folders by a name that does not exist raises an error rather than
                    ' returning Nothing. Each lookup is therefore wrapped, and a miss is logged as
                    ' a warning before the next attempt.
                    dmfSharePointFolder = rootFolders(sPath)
                    If Not dmfSharePointFolder Is Nothing Then
                        Return True
                    End If
                Catch ex As Exception
                    Trace.WriteWarning(ex.ToString)
                End Try
                Try
                    dmfSharePointFolder = rootFolders("<SharePoint>")
                    If Not dmfSharePointFolder Is Nothing Then
                        Trace.WriteInformation($"Renaming <SharePoint> folder to {sPath}")
                        ' Renaming keeps the existing folder and its contents under the new label
                        ' instead of creating a second folder next to it.
                        dmfSharePointFolder.Name = sPath
                        Return True
                    End If
                Catch ex As Exception
                    Trace.WriteWarning(ex.ToString)
                End Try
                ' -- folder missing - add it again
                Trace.WriteInformation($"Adding new folder {sPath}")
                ' Missing.Value leaves Add's folder-type argument unspecified, so the new folder
                ' takes the parent folder's default type.
                dmfSharePointFolder = rootFolders.Add(sPath, Reflection.Missing.Value)

                Return Not dmfSharePointFolder Is Nothing
            Catch ex As Exception
                Trace.WriteError(ex)
                Return False
            Finally
                ' Released in reverse order of acquisition. dmfSharePointFolder is deliberately
                ' left alone because ownership passes to the caller.
                If Not IsNothing(rootFolders) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(rootFolders)
                End If
                If Not IsNothing(outlookRootPath) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(outlookRootPath)
                End If
                If Not IsNothing(oRoot) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(oRoot)
                End If
                If Not IsNothing(oNameSpace) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(oNameSpace)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Turns the callback-style ProcessEmailsAsync into an awaitable Task. The returned task
        ''' finishes only when outlookItems completes or fails tcs, so a call that never completes
        ''' it leaves the task pending forever. All arguments are passed through unchanged.
        ''' </summary>
        Public Shared Function ProcessPEFPreOperationsAsync(outlookItems As PEF.IOutlookItems, fieldCondition As String, predictiveEmailFilingServer As String, retainExistingLocation As String, isAutomaticFiling As Boolean) As Task(Of IList(Of PEF.IOutlookData))
            Dim tcs = New WPFExtensions.RemoteTaskCompletionSource(Of IList(Of PEF.IOutlookData))
            outlookItems.ProcessEmailsAsync(fieldCondition, predictiveEmailFilingServer, retainExistingLocation, isAutomaticFiling, tcs)
            Return tcs.Task
        End Function

        ''' <summary>
        ''' Runs in two phases. First it derives strListLevel (the target web URL), strListName,
        ''' strFullPath and the display label strParentWebUrl from the tree item under the drop
        ''' point. Then it handles the dropped data by format. Only list, folder and document-set
        ''' items are accepted as targets. The lfu argument is replaced for email drops, and
        ''' selectedItems is read only for file-list drags. Every exception, including those
        ''' rethrown by inner blocks, ends in the outer Catch, which logs it and shows a generic
        ''' error box.
        ''' </summary>
        Public Shared Async Function HandleTreeDropAsync(sender As Object, e As DragEventArgs, OutlookAppObj As MSOutlook.Application,
                                                         lfu As FileOperations.ListFileUploader, fcm As FileOperations.FileCopyMover,
                                                         selectedItems As List(Of FileListItem), server As ServiceTypes.Server) As Task
            Try
                ' The target is found from the element under the pointer through its DataContext;
                ' drops on anything that is not a tree item view model are ignored silently.
                Dim element = TryCast(e.OriginalSource, FrameworkElement)

                If element Is Nothing Then Return
                Dim treeItem As TreeItemVM = TryCast(element.DataContext, TreeItemVM)

                If treeItem Is Nothing Then Return
                Dim strListLevel As String = String.Empty
                Dim strListName As String = String.Empty

                Dim strFullPath As String = String.Empty
                Dim strTrackingTag As String = String.Empty
                Dim strDisplayName As String = String.Empty

                Dim strParent As String = String.Empty
                Dim strParentWebUrl As String = String.Empty

                Try
                    Dim mtv As TreeView.TreeView = AddinModule.Current.GetDmfTreeView()
                    If mtv Is Nothing Then Return
                    ' When BlockTeamsSharedLibraryRootSave reports the target as blocked, the user
                    ' gets an information message and nothing is saved.
                    If Await mtv.BlockTeamsSharedLibraryRootSave(treeItem) Then
                        DMFMessageBox.ShowOk(Application.Current.Resources("_DMF_CannotSaveToLocation").ToString, MessageBoxIcon.Information)
                        Return
                    End If

                    ' For a list, the name and path come straight from the model. The label is
                    ' "Parent - List" when there is a parent, e.g. "Projects - Documents", and
                    ' just the list name otherwise.
                    If TypeOf treeItem Is ListVM Then
                        Dim listModel As ListVM = CType(treeItem, ListVM)

                        strListLevel = listModel.WebUrl

                        strListName = listModel.ListName
                        strFullPath = listModel.Path

                        If Not IsNothing(listModel.Parent) Then
                            strParent = listModel.Parent.Name
                            strParentWebUrl = strParent & " - " & listModel.Name
                        Else
                            strParentWebUrl = listModel.Name
                        End If
                    ElseIf TypeOf treeItem Is FolderVM Then
                        Dim folderModel As FolderVM = CType(treeItem, FolderVM)

                        strListLevel = folderModel.WebUrl

                        strFullPath = folderModel.Path
                        ' The service client is created for every folder drop but is only called
                        ' when the model has no list name.
                        Dim client As New ServiceProxy.DMFServiceClient(folderModel.Folder.ServerPath.OriginalString, ServerCollection.Current(treeItem.WebAppUrl))
                        If String.IsNullOrWhiteSpace(folderModel.Folder.ListName) Then
                            Dim listNameFromFolderPath = client.GetListNameFromURL(folderModel.Folder.FullPathString)
                            If IsNothing(listNameFromFolderPath) OrElse listNameFromFolderPath.InnerXml.StartsWith("<error") Then
                                If Not IsNothing(listNameFromFolderPath) AndAlso listNameFromFolderPath.InnerXml.StartsWith("<error") Then
                                    Trace.WriteError($"Error on drag and drop for location {folderModel.Folder.FullPathString}. - {listNameFromFolderPath.InnerXml}")
                                Else
                                    Trace.WriteError($"Error on drag and drop for location {folderModel.Folder.FullPathString}. - ")
                                End If
                                DMFMessageBox.ShowError()
                                Return

                            End If
                            strListName = listNameFromFolderPath.FirstChild.Attributes("name").Value
                        Else
                            strListName = folderModel.Folder.ListName
                        End If

                        ' Label rules, checked in order: no parent gives the list name. A
                        ' top-level FolderGroupVM parent with a known list name gives "List -
                        ' Folder", e.g. "Finance - Invoices". A nested FolderGroupVM gives
                        ' "GroupParent - Folder". A ListVM parent gives "ListName - Folder". Any
                        ' other parent gives "ParentName - Folder".
                        If IsNothing(folderModel.Parent) Then
                            strParentWebUrl = strListName
                        ElseIf TypeOf folderModel.Parent Is FolderGroupVM AndAlso IsNothing(folderModel.Parent.Parent) AndAlso Not String.IsNullOrEmpty(strListName) Then
                            strParentWebUrl = strListName & " - " & folderModel.FolderName
                        ElseIf TypeOf folderModel.Parent Is FolderGroupVM AndAlso Not IsNothing(folderModel.Parent.Parent) Then
                            strParentWebUrl = CType(folderModel.Parent, FolderGroupVM).Parent.Name & " - " & folderModel.FolderName
                        ElseIf TypeOf folderModel.Parent Is ListVM Then
                            strParentWebUrl = CType(folderModel.Parent, ListVM).Name & " - " & folderModel.FolderName
                        Else
                            strParentWebUrl = folderModel.Parent.Name & " - " & folderModel.FolderName
                        End If

                    ElseIf TypeOf treeItem Is DocumentSetVM Then
                        Dim documentSetModel As DocumentSetVM = CType(treeItem, DocumentSetVM)

                        strListLevel = documentSetModel.WebUrl
                        strFullPath = documentSetModel.Path
                        Dim client As New ServiceProxy.DMFServiceClient(documentSetModel.Folder.ServerPath.OriginalString, ServerCollection.Current(treeItem.WebAppUrl))
                        If String.IsNullOrWhiteSpace(documentSetModel.Folder.ListName) Then
                            Dim listNameFromFolderPath = client.GetListNameFromURL(documentSetModel.Folder.FullPathString)
                            If IsNothing(listNameFromFolderPath) OrElse listNameFromFolderPath.InnerXml.StartsWith("<error") Then
                                If Not IsNothing(listNameFromFolderPath) AndAlso listNameFromFolderPath.InnerXml.StartsWith("<error") Then
                                    Trace.WriteError($"Error on drag and drop for location {documentSetModel.Folder.FullPathString}. - {listNameFromFolderPath.InnerXml}")
                                Else
                                    Trace.WriteError($"Error on drag and drop for location {documentSetModel.Folder.FullPathString}. - ")

                                End If
                                DMFMessageBox.ShowError()
                                Return
                            End If
                            strListName = listNameFromFolderPath.FirstChild.Attributes("name").Value
                        Else
                            strListName = documentSetModel.Folder.ListName
                        End If


                        If IsNothing(documentSetModel.Parent) Then
                            strParentWebUrl = strListName
                        ElseIf TypeOf documentSetModel.Parent Is FolderGroupVM AndAlso IsNothing(CType(documentSetModel.Parent, FolderGroupVM).Parent) AndAlso Not String.IsNullOrEmpty(strListName) Then
                            strParentWebUrl = strListName & " - " & documentSetModel.FolderName
                        ElseIf TypeOf documentSetModel.Parent Is FolderGroupVM AndAlso Not IsNothing(CType(documentSetModel.Parent, FolderGroupVM).Parent) Then
                            strParentWebUrl = CType(documentSetModel.Parent, FolderGroupVM).Parent.Name & " - " & documentSetModel.FolderName
                        ElseIf TypeOf documentSetModel.Parent Is ListVM Then
                            strParentWebUrl = CType(documentSetModel.Parent, ListVM).Name & " - " & documentSetModel.FolderName
                        Else
                            strParentWebUrl = documentSetModel.Parent.Name & " - " & documentSetModel.FolderName
                        End If
                    Else
                        Return 'we need to stop here since this tree item is not a valid drag and drop location.
                    End If
                Catch ex As Exception
                    Trace.WriteError("Unable to set display name correctly.  Defaulting name to the selected node title")
                    'there could be a possibility of exceptions if the Treeviewitems are updated  while drag and drop is in progress
                    'ideally we should stop here but still we will set the display name to selected item
                    If Not IsNothing(treeItem) AndAlso Not String.IsNullOrEmpty(treeItem.Name) Then
                        If TypeOf treeItem Is ListVM OrElse TypeOf treeItem Is FolderVM OrElse
                        TypeOf treeItem Is DocumentSetVM Then
                            strParentWebUrl = treeItem.Name
                        End If
                    End If
                End Try
                Dim dtm As DateTime = Now
                dtm.ToString()

                ' Formats are checked in this order, and the first match wins: "DMFListViewItem"
                ' for drags from the add-in's file list, "FileDrop" for files from Windows
                ' Explorer, and the file-group descriptors for drags out of Outlook.
                If e.Data.GetDataPresent("DMFListViewItem") Then
                    ' A selection over the bulk limit ends the drop here; nothing is moved.
                    If Not IsNothing(selectedItems) AndAlso DMFUtilities.FileUtils.IsMaximumBulkFileCountExceeded(selectedItems.Count) Then
                        Return
                    End If
                    If selectedItems.Count > 0 AndAlso Not IsNothing(fcm) Then
                        ' Both clients, and the web id below, come from the first selected item's
                        ' site, so every item is looked up against that one site and web.
                        Dim hostClient As New ServiceProxy.DMFServiceClient(selectedItems.Item(0).SitePath, ServerCollection.Current(selectedItems.Item(0).WebAppURL))
                        Dim listsClient As New ServiceProxy.ListsServiceClient(selectedItems.Item(0).SitePath, ServerCollection.Current(selectedItems.Item(0).WebAppURL))
                        ' The "webid" attribute of the web details identifies the source web that
                        ' each list-item lookup below is scoped to.
                        Dim webid As String = hostClient.GetWebDetailsFromUrl(selectedItems.Item(0).SitePath).Attributes("webid").Value
                        Dim listOfFileItemsInSharePoint As List(Of miveRenListItem) = New List(Of miveRenListItem)()

                        For Each ListFileItem As FileListItem In selectedItems
                            Dim dmfListItem = ListFileItem
                            Dim currentListFileItem As miveRenListItem = Nothing

                            ' SPFileItem entries are looked up by their numeric list-item ID; all
                            ' other entries by UniqueID. Each result is appended in selection
                            ' order, whatever the lookup returned.
                            If TypeOf dmfListItem Is SPFileItem Then
                                currentListFileItem = SPHelper.getListItemByID(hostClient, dmfListItem.ListID, dmfListItem.ParentListName, New Guid(webid), dmfListItem.ID)

                            Else
                                currentListFileItem = SPHelper.getListItemByUniqueID(hostClient, dmfListItem.ParentListName, New Guid(webid), ListFileItem.UniqueID)

                            End If
                            listOfFileItemsInSharePoint.Add(currentListFileItem)

                        Next
                        ' The authorities from GetPathAuthority are compared lower-cased with
                        ' slashes trimmed. When source and target share one, Ctrl selects
                        ' CopyWithMetadata and otherwise Move; across authorities, SharePointCopy
                        ' or SharePointMove is used. The equality test needs Ctrl alone, so Ctrl
                        ' combined with Shift or Alt counts as a move.
                        If DMFStringProcessing.GetPathAuthority(selectedItems.Item(0).SitePath).ToLowerInvariant().Trim("/") = DMFStringProcessing.GetPathAuthority(strListLevel).ToLower.Trim("/") Then
                            If e.KeyStates = DragDropKeyStates.ControlKey Then

                                fcm.MoveMode = FileOperations.FileCopyMover.MoveModeEnum.CopyWithMetadata
                            Else
                                fcm.MoveMode = FileOperations.FileCopyMover.MoveModeEnum.Move
                            End If
                        Else
                            If e.KeyStates = DragDropKeyStates.ControlKey Then
                                fcm.MoveMode = FileOperations.FileCopyMover.MoveModeEnum.SharePointCopy
                            Else
                                fcm.MoveMode = FileOperations.FileCopyMover.MoveModeEnum.SharePointMove
                            End If
                        End If
                        Try
                            ' Move failures are logged with context and rethrown, so the outer
                            ' handler also shows the error box.
                            Await fcm.MoveAsync(listOfFileItemsInSharePoint)
                        Catch ex As Exception
                            Trace.WriteError("HandleTreeDrop - Error calling fcm.move().  Please make sure that the location is present and valid.")
                            Throw
                        End Try


                    End If

                ElseIf e.Data.GetDataPresent("FileDrop") Then

                    ' The uploader is initialised before anything is checked. A List that is still
                    ' Nothing afterwards abandons the drop without a message.
                    Await lfu.InitializeAsync()
                    If lfu.List Is Nothing Then
                        Return
                    End If
                    lfu.DeleteLocalFilesOnComplete()
                    Await DragDropUtilities.UploadFilesOrFoldersFromSystemAsync(e.Data, lfu, TryCast(e.OriginalSource, DependencyObject))

                ElseIf e.Data.GetDataPresent("FileGroupDescriptor") OrElse e.Data.GetDataPresent("FileGroupDescriptorW") Then
                    ' The "Object Descriptor" format tells the two kinds of Outlook drag apart:
                    ' empty means attachments, non-empty means whole items from the message list.
                    ' Zero bytes are skipped while copying, which turns UTF-16 text of ASCII
                    ' characters into a plain string. Only whether the result is empty matters
                    ' below.
                    Dim objectDescriptor As String = ""
                    Try
                        Dim ms As IO.MemoryStream = CType(e.Data.GetData("Object Descriptor"), IO.MemoryStream)
                        If Not ms Is Nothing Then
                            Dim msArray As Byte() = ms.ToArray
                            ms.Close()
                            ms = Nothing

                            For i As Integer = 0 To msArray.Length - 1
                                If msArray(i) <> 0 Then
                                    objectDescriptor &= Convert.ToChar(msArray(i))
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        Trace.WriteError(ex)
                    End Try


                    ' Attachment path: contents and names are read from the drag data, each
                    ' attachment is written to the temp folder, optional email properties are
                    ' gathered, and then everything is uploaded through lfu.
                    If objectDescriptor = "" Then
                        Trace.WriteInformation("""Object Descriptor"" is null or empty. Assuming dropped item/s are an attachment drop.")
                        Dim attachmentsAsMemoryStreams() As IO.MemoryStream = Nothing
                        Dim oddo As OutlookDataObject = New OutlookDataObject(e.Data)
                        Dim tempFolder As String = WindowsUtils.TempLocation
                        Dim attachmentFileNames() As String = Nothing
                        Dim attachmentInformation As List(Of String) = New List(Of String)()

                        ' In 64-bit Outlook the contents are read through DroppedDataObject, and
                        ' the ANSI descriptor is tried when the Unicode one yields no names. If
                        ' anything throws, only the names are re-read through OutlookDataObject.
                        If IsOutlook64Bit() Then
                            Try
                                'It places the attachments in memory stream format (attachmentsAsMemoryStreams).
                                Dim dobj As DroppedDataObject = New DroppedDataObject(e.Data)
                                attachmentsAsMemoryStreams = dobj.GetData("FileContents")
                                attachmentFileNames = dobj.GetData("FileGroupDescriptorW")

                                If (attachmentFileNames.Count = 0) Then
                                    attachmentFileNames = dobj.GetData("FileGroupDescriptor")
                                End If
                            Catch ex As Exception
                                attachmentFileNames = oddo.GetData("FileGroupDescriptorW")
                            End Try

                        Else
                            ' As per the current Microsoft support case the Memory stream file contents types like 'MS Word' and 'Attachments'
                            ' are not supported on the 32bit versions of Office 2013 from SP1 onward.
                            ' Ref: https://support.microsoft.com/kb/3087285
                            attachmentFileNames = oddo.GetData("FileGroupDescriptorW")

                            attachmentsAsMemoryStreams = oddo.GetData("FileContents")
                        End If

                        ' Names and streams are paired by position through count: the n-th stream
                        ' is written under the n-th name. The name list must therefore stay
                        ' aligned with the stream array.
                        attachmentFileNames = DragDropUtilities.EliminateDuplicateAttachmentFileNames(attachmentFileNames)
                        If attachmentFileNames.Any Then
                            Dim count As Int32 = 0
                            For Each attachmentContent As IO.MemoryStream In attachmentsAsMemoryStreams
                                ' Three paths are derived per attachment. localFile is the temp
                                ' folder plus the name's file part. strTargetUrl is the trimmed
                                ' target path plus the name cleaned for the target server. strPath
                                ' is the temp folder plus the name cleaned of attachment-invalid
                                ' characters, and it is used only for the length check. Example:
                                ' strFullPath "/sites/a/Docs/" and name "report.pdf" give
                                ' "sites/a/Docs/report.pdf".
                                Dim localFile As String = IO.Path.Combine(tempFolder, IO.Path.GetFileName(attachmentFileNames(count)))
                                Dim strTargetUrl As String = String.Concat(strFullPath.Trim("/"), "/", DMFStringProcessing.RemoveInvalidCharacters(attachmentFileNames(count), ServerCollection.Current(New Uri(strListLevel).GetLeftPart(UriPartial.Authority))))
                                Dim strPath As String = IO.Path.Combine(tempFolder, DMFStringProcessing.RemoveInvalidAttachmentCharacters(attachmentFileNames(count)))
                                ' One over-long URL or local path stops the whole drop with a
                                ' message. Attachments already written to temp stay there, and
                                ' nothing is uploaded.
                                If UrlUtility.UrlTooLong(strTargetUrl) OrElse DMFUtilities.FileUtils.LocalFilePathTooLong(strPath) Then
                                    DMFMessageBox.ShowError(DMFLanguageCentre._FileNameOrUrlTooLong)
                                    Return

                                End If
                                Using outStream As IO.FileStream = New IO.FileStream(localFile, IO.FileMode.Create)
                                    ' ToArray copies the whole buffer regardless of the stream's
                                    ' position, so the full attachment is written every time.
                                    outStream.Write(attachmentContent.ToArray(), 0, attachmentContent.Length)
                                    outStream.Close()
                                End Using
                                ' With the naming setting on and a ".msg" attachment, a second
                                ' copy is written under GetFormattedFilename's name plus ".msg".
                                ' Only that copy is queued for upload; the first copy stays in
                                ' temp.
                                If DMFSettings.Current.UseOutlookNamingConventionForMsgAttachments.Value AndAlso IO.Path.GetExtension(attachmentFileNames(count)).Trim("."c).ToUpperInvariant = "MSG" Then
                                    Dim newFile As String = clsOutlook.GetFormattedFilename(localFile)
                                    newFile &= ".msg"
                                    localFile = IO.Path.Combine(tempFolder, newFile)
                                    Using outStream As IO.FileStream = New IO.FileStream(localFile, IO.FileMode.Create)
                                        outStream.Write(attachmentContent.ToArray(), 0, attachmentContent.Length)
                                        outStream.Close()
                                    End Using
                                End If

                                attachmentInformation.Add(localFile)

                                count += 1
                                ' Each stream is closed and disposed once its file exists. The
                                ' array is then dropped, and a collection is forced so the large
                                ' buffers can be reclaimed.
                                attachmentContent.Close()
                                attachmentContent.Dispose()

                            Next
                            attachmentsAsMemoryStreams = Nothing

                            Try
                                ' CompactOnce makes the next blocking collection also compact the
                                ' large object heap, after which the mode resets on its own. Any
                                ' failure here is ignored.
                                Runtime.GCSettings.LargeObjectHeapCompactionMode = Runtime.GCLargeObjectHeapCompactionMode.CompactOnce
                                GC.Collect()
                            Catch
                            End Try

                            ' The source email for property reuse is the first item selected in
                            ' the active explorer. If the explorer has been closed, the active
                            ' inspector's current item is used instead. Any other failure leaves
                            ' currentSelection as Nothing.
                            Dim currentSelection As Object = Nothing
                            Try
                                Dim outlookExplorer As MSOutlook.Explorer = AddinModule.CurrentInstance.HostApplication.ActiveExplorer()
                                currentSelection = outlookExplorer.Selection(1)
                            Catch ex As Exception
                                If TypeOf ex Is System.Runtime.InteropServices.COMException AndAlso ex.Message.Contains("The Explorer has been closed and cannot be used for further operations") Then
                                    If Not IsNothing(AddinModule.CurrentInstance.HostApplication.ActiveInspector()) Then
                                        currentSelection = AddinModule.CurrentInstance.HostApplication.ActiveInspector().CurrentItem
                                    End If
                                End If
                            End Try
                            Dim dict As IDictionary(Of String, String) = Nothing

                            ' With property reuse switched on, properties of the source email are
                            ' collected for the attachments. A failure here, or no source item,
                            ' leaves dict as Nothing, and the files are uploaded without those
                            ' properties.
                            If DMFSettings.Current.ReuseEmailPropertiesToApplyToAttachments.Value Then
                                Try
                                    If Not IsNothing(currentSelection) Then
                                        Dim selectionContainer = New Object() {currentSelection}
                                        dict = clsOutlookExplorer.CollectEmailInfo(selectionContainer, String.Empty, False, Nothing).Values

                                    End If
                                Catch ex As Exception
                                    Trace.WriteError(ex.ToString)
                                End Try
                            End If

                            Dim lstFiles As List(Of ListFileUploader.FileWithProperties) = New List(Of ListFileUploader.FileWithProperties)

                            For Each x In attachmentInformation
                                Dim fi As New IO.FileInfo(x)
                                ' Without properties, each file gets only the target server, found
                                ' from the scheme and authority of strListLevel. With properties,
                                ' they are collected again from the same source item for every
                                ' file before it is queued.
                                If dict Is Nothing Then
                                    lstFiles.Add(New ListFileUploader.FileWithProperties(fi, ServerCollection.Current(New Uri(strListLevel).GetLeftPart(UriPartial.Authority))))

                                Else
                                    If Not IsNothing(currentSelection) Then

                                        Dim selectionContainer = New Object() {currentSelection}
                                        dict = clsOutlookExplorer.CollectEmailInfo(selectionContainer, String.Empty, False, Nothing).Values

                                    End If
                                    lstFiles.Add(New ListFileUploader.FileWithProperties(fi, dict, ServerCollection.Current(New Uri(strListLevel).GetLeftPart(UriPartial.Authority))))

                                End If
                            Next
                            Try
                                ' The uploader is initialised again right before the upload, and
                                ' its failures are rethrown to the outer handler.
                                Await lfu.InitializeAsync()
                                lfu.DeleteLocalFilesOnComplete()
                                Await lfu.UploadFilesAsync(lstFiles)
                            Catch ex As Exception
                                Trace.WriteError("HandleTreeDrop - Error calling a FileGroupDescriptor upload.  Please make sure that the location is present and valid.")
                                Throw

                            End Try

                        End If

                    Else
                        Trace.WriteInformation("""Object Descriptor"" is not empty. Assuming dropped item/s are not an attachment drop.")

                        'if the number of emails or files is too large,alert and stop
                        If DMFUtilities.FileUtils.IsMaximumBulkFileCountExceeded(AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Selection.Count) Then
                            Return
                        End If


                        ' Detect any Workflow Rules in the Corporate Exchange Rules Config file at the Active Explorer branches (Inbox, Sent Items, etc.)
                        Dim rules As Extensibility.Outlook.IWorkflowRules = OutlookShared.EmailFilingUtilities.GetCorporateFilingRules()

                        ' Detect any Tracking Tag
                        Dim tag As String = String.Empty
                        Dim changeTrackingTag As Boolean = False
                        Dim matchingRule As Extensibility.Outlook.IWorkflowRule = Nothing
                        ' Tagging applies only when corporate rules exist and the setting is on.
                        ' IsLocationValidForCorporateEmailFiling decides whether to change the tag
                        ' and fills tag and matchingRule through its ByRef arguments.
                        If rules IsNot Nothing AndAlso DMFSettings.Current.EnableCorporateFilingRules.Value Then
                            Dim location As ISPLocation = CefUtility.GetLocationOfTreeItem(treeItem)
                            If location IsNot Nothing Then
                                changeTrackingTag = InsertTagUtility.IsLocationValidForCorporateEmailFiling(location, rules, tag, matchingRule)
                            End If
                        End If

                        Dim emailProps As New List(Of Extensibility.PEF.IEmailProperties)
                        ' When the explorer reports no selected items, the selection is asked
                        ' late-bound for GetSelection(1). Each entry's getitems() is then
                        ' enumerated, and every item in it is treated as a MailItem. An entry that
                        ' fails stops part-way: properties already added from it are kept, and its
                        ' remaining items are skipped.
                        If AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Selection.Count = 0 Then
                            Dim currentSelection As MSOutlook.Selection = CType(AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Selection, Object).GetSelection(1)

                            For Each selectedItem In currentSelection
                                Try
                                    Dim mailItens As Object = CType(selectedItem, Object).getitems()
                                    For Each item In CType(mailItens, IEnumerable)
                                        Dim mailObject As MSOutlook.MailItem = item
                                        If changeTrackingTag Then
                                            Await SetSubjectAndTrackingTagAsync(treeItem, matchingRule, rules, tag, emailProps, mailObject, AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Session.CurrentUser.Name)


                                        Else
                                            emailProps.Add(DMFOutlookCore.Utils.GetEmailProperties(mailObject, AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Session.CurrentUser.Name, Nothing))

                                        End If
                                    Next
                                Catch
                                    'skip item.

                                End Try
                            Next
                        Else

                            ' Each selected item is either tagged by
                            ' SetSubjectAndTrackingTagAsync, which adds its own properties, or has
                            ' its properties collected directly. emailProps keeps selection order.
                            For Each selectedItem In AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Selection
                                If changeTrackingTag Then
                                    Await SetSubjectAndTrackingTagAsync(treeItem, matchingRule, rules, tag, emailProps, selectedItem, AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Session.CurrentUser.Name)

                                Else
                                    emailProps.Add(DMFOutlookCore.Utils.GetEmailProperties(selectedItem, AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Session.CurrentUser.Name, Nothing))
                                End If

                            Next

                        End If

                        Dim outlookItems As Extensibility.PEF.IOutlookItems = AddinModule.Current.GetOutlookItems()
                        Dim localPath As String = String.Empty
                        ' The predictive filing server URL comes from the local service and is
                        ' assigned inside the lambda; if the call does not set it, localPath stays
                        ' empty.
                        ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) localPath = proxy.GetPEFServerUrl())
                        ' The collected properties are handed to outlookItems together with the
                        ' current folder's EntryID and StoreID, the MAPI namespace, the server URL
                        ' and the configured filing type, before any email is processed.
                        Call outlookItems.SetEmailProperties(emailProps,
                                                           AddinModule.Current.HostApplication.ActiveExplorer().CurrentFolder.EntryID,
                                                           AddinModule.Current.HostApplication.GetNamespace("MAPI"),
                                                           AddinModule.Current.HostApplication.ActiveExplorer().CurrentFolder.StoreID,
                                                           localPath, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString)

                        Dim emailCore As clsOutlookExplorer = New clsOutlookExplorer()

                        ' The uploader passed in is replaced here. Folder targets build the email
                        ' uploader from the folder model itself; lists and document sets build it
                        ' from the path strings resolved earlier.
                        If TypeOf treeItem Is FolderVM Then
                            lfu = New EmailListFileUploader(CType(treeItem, FolderVM), strListName, strParentWebUrl, ServerCollection.Current(treeItem.WebAppUrl))
                        Else
                            lfu = New EmailListFileUploader(strFullPath, strListName, strParentWebUrl, ServerCollection.Current(treeItem.WebAppUrl))
                        End If

                        ' ProcessEmailAsync runs with the "From" filing condition. Its
                        ' outlookItems are then attached to the uploader as args before
                        ' SaveEmailObjectsAsync saves the emails with the Move rules option. That
                        ' order is needed so the save sees the processed items.
                        Await clsOutlookExplorer.ProcessEmailAsync(AddinModule.CurrentInstance.HostApplication, outlookItems, AddinModule.Current.GetClsOutlookExplorer(), Nothing, lfu, AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Session.CurrentUser.Name, Nothing, Extensibility.PEF.PredictiveEmailFilingCondition.From.ToString(), False, False)
                        lfu.args = outlookItems
                        Try
                            Await emailCore.SaveEmailObjectsAsync(lfu, AddinModule.Current.GetClsOutlookExplorer(), AddinModule.CurrentInstance.HostApplication.ActiveExplorer().Session.CurrentUser.Name, False, EmailRulesOptions.Move, True, Nothing)

                        Catch ex As Exception
                            Trace.WriteError($"HandleTreeDrop - Error calling saveEmailObjects().  Please make sure that the location is present and valid: {ex}")
                            Throw
                        End Try

                    End If
                End If

            Catch ex As Exception
                Trace.WriteError("DmfSharePointTreeViewPlusMenus1_DMFSharePointTreeViewPlusMenus_HandleDrop" & Environment.NewLine & ex.ToString)
                DMFMessageBox.ShowError()
            End Try
        End Function

        ''' <summary>
        ''' Does nothing when tag is empty, and in that case adds no properties, so the email is
        ''' left out of emailProps. Otherwise it inserts the filing tag into the subject using a
        ''' name derived from the tree item and rule, and saves the item. It then gathers tags
        ''' already present in the conversation, builds the email's properties with them and appends
        ''' them.
        ''' </summary>
        Private Shared Async Function SetSubjectAndTrackingTagAsync(treeItem As TreeItemVM, matchingRule As Extensibility.Outlook.IWorkflowRule, rules As Extensibility.Outlook.IWorkflowRules, tag As String, emailProps As List(Of Extensibility.PEF.IEmailProperties), mailObject As Object, currentUser As String) As Task
            If Not String.IsNullOrEmpty(tag) Then
                Dim wItem As OutlookShared.WorkflowOutlookItem = New OutlookShared.WorkflowOutlookItem(mailObject)
                Dim name As String = OutlookShared.EmailFilingUtilities.GetNameInformationForTag(treeItem, matchingRule)
                OutlookShared.EmailFilingUtilities.InsertFilingTagIntoEmailSubject(rules, wItem, tag, name)
                ' Saving first persists the changed subject, so the conversation search and
                ' property collection below read the tagged item.
                wItem.Save()

                Dim existingTags As IList(Of String) = Await OutlookShared.EmailFilingUtilities.FindFilingTagsInConversationTopicAsync(wItem, tag, DMFUtilities.RulesProvider.Outlook, False)
                Dim tags As IList(Of String) = existingTags
                Dim props As Extensibility.PEF.IEmailProperties = DMFOutlookCore.Utils.GetEmailProperties(mailObject, currentUser, tags)
                emailProps.Add(props)
                ' The subject is checked after insertion: only when it really contains the tag is
                ' the tracking tag also added to the email's properties.
                If wItem.Subject.Contains(tag) Then
                    OutlookShared.EmailFilingUtilities.AddMvTrackingTagToEmailProperties(DMFUtilities.RulesProvider.Outlook, tag, props)
                End If

            End If

        End Function

    End Class
End Namespace
