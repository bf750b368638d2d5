' Hosts a WPF file list with a preview panel inside an Outlook form built on Add-in Express, and
' routes the list's events and information-bar commands to handlers that mostly delegate to the
' add-in module's tree view, search panel and Outlook pane. On activation the form creates its
' ElementHost and FileListWithPreview if they are missing and attaches handlers and command
' bindings. Then, under the module's item-select lock, it reads the current Outlook folder's
' description, which is either a file path or inline text, and uses it to show a notice, stop, or
' parse XML that may hold a null-filter error node. Deactivation disposes the list and host and
' resets the library-view controls, so each activation starts with fresh ones. The open, send,
' take-offline and sort handlers take their items from the routed event's OriginalSource.
Imports System.IO
Imports System.Threading
Imports System.Windows.Input
Imports AddinExpress.OL
Imports AddinExpress.OL.ADXOlForm
Imports RallaVik.DMF.ServiceProxy
Imports DMFOutlook = RallaVik.DMF.Outlook
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.FileOperations
Imports RallaVik.DMF.WPFExtensions.TreeView
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.WPFExtensions.Commands
Imports RallaVik.DMF.WPFExtensions.Models
Imports RallaVik.DMF.WPFExtensions.Search
Imports System.Windows

Namespace Outlook
Partial Public Class SharePointItemView
    Inherits AddinExpress.OL.ADXOlForm

#Region "Member variables"

    Dim SharePointFolderName As String
    ''' <summary>
    ''' Domain whose UnhandledException event gets DomainExHandler during the locked part of
    ''' activation and loses it again on deactivation.
    ''' </summary>
    Dim appDomain As AppDomain 'Create AppDomain reference
#End Region

#Region "File List Exception Handlers"

    ''' <summary>
    ''' Writes the full text of the unhandled exception to the trace and shows no UI.
    ''' ExceptionObject is cast with DirectCast, so it is expected to be an Exception.
    ''' </summary>
    Public Sub DomainExHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        DMFUtilities.Trace.WriteError(DirectCast(args.ExceptionObject, Exception).ToString)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The getter returns False whatever was set, while the setter still passes the value to the
    ''' base form, so any code that reads this property sees the header as disabled.
    ''' </summary>
    Protected Overrides Property EnableHeader As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            MyBase.EnableHeader = value
        End Set
    End Property

#Region "DMF TreeView Events"

    ''' <summary>
    ''' Brings this form to the front, then turns off the active explorer's preview pane through the
    ''' Outlook object model; previews here come from the list's own PreviewPanel.
    ''' </summary>
    Private Sub OnAdxAfterFormShow()
        Me.Activate()
        OutlookApp().ActiveExplorer().ShowPane(Microsoft.Office.Interop.Outlook.OlPane.olPreview, False)
    End Sub

    ''' <summary>
    ''' Converts the DPI reported by the form into a WPF scale and passes it to the list. The null
    ''' check matters because the list exists only between activation and deactivation.
    ''' </summary>
    Private Sub OnAdxFormDpiChanged(ByVal sender As Object, ByVal e As ADXDPIChangedEventArgs)
        If SharePointFileList IsNot Nothing Then
            SharePointFileList.ChangeDpi(WPFExtensions.Utilities.DpiHelper.DpiToWpfDpiScale(e.DPI))
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the routed args are UrlChangedEventArgs carrying the old and new folder URLs,
    ''' which go to the tree view's HandleFolderUrlChanged; with no tree view the null-conditional
    ''' call does nothing.
    ''' </summary>
    Private Sub HandleFolderRename(sender As Object, e As RoutedEventArgs)
        Dim args As Events.UrlChangedEventArgs = TryCast(e, Events.UrlChangedEventArgs)
        If args IsNot Nothing Then
            DMFOutlook.AddinModule.Current.GetDmfTreeView()?.HandleFolderUrlChanged(args.FromUrl, args.ToUrl)
        End If
    End Sub

    ''' <summary>
    ''' Passes the routed args unchanged to the tree view's RemoveRecentFileItems; nothing here
    ''' inspects them.
    ''' </summary>
    Private Sub HandleRemoveRecentFileItems(sender As Object, e As RoutedEventArgs)
        DMFOutlook.AddinModule.Current.GetDmfTreeView().RemoveRecentFileItems(e)
    End Sub

    ''' <summary>
    ''' Shared because it uses only the add-in module singleton. The target URL is the ToString of
    ''' the event's OriginalSource. A blank value or a missing tree view is logged and ignored, and
    ''' any failure during navigation is logged and reported to the user with a message that names
    ''' that URL.
    ''' </summary>
    Private Shared Sub HandleOpenLocationEvent(sender As Object, e As RoutedEventArgs)
        Dim input As String = e.OriginalSource?.ToString()
        Try
            If String.IsNullOrWhiteSpace(input) Then
                DMFUtilities.Trace.WriteError("Could not get Url from source")
                Return
            End If
            If DMFOutlook.AddinModule.Current.GetDmfTreeView() Is Nothing Then
                DMFUtilities.Trace.WriteError("Could not find TreeView from AddinModule")
                Return
            End If
            DMFOutlook.AddinModule.Current.NavigateTreeView(input, True)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowInformation(DMFUtilities.DMFLanguageCentre._CannotNavigateToLocation(input))
        End Try
    End Sub

    ''' <summary>
    ''' Clears the list's filter, telling ClearFilterExecuted whether the tree's current selection
    ''' is a ChoiceVM, then hides the information bar. Setting Handled stops the ClearFilter command
    ''' from routing further once it is done here.
    ''' </summary>
    Private Sub ClearFilterBinding_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        FileList.ClearFilterExecuted(SharePointFileList.FileList, TypeOf DMFOutlook.AddinModule.Current.GetDmfTreeView().miveRenTreeView.SelectedItem Is ChoiceVM)
        SharePointFileList.FileList.InformationBar.Hide()
        e.Handled = True

    End Sub

    ''' <summary>
    ''' The Add-in Express host application is the running Outlook instance; the preview-pane toggle
    ''' and both send handlers reach Outlook through this cast.
    ''' </summary>
    Private Function OutlookApp() As Microsoft.Office.Interop.Outlook.Application
        Return CType(Me.AddinModule.CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application)
    End Function

    ''' <summary>
    ''' Shows the panel content carried by the event on the inner list's information bar; Handled
    ''' keeps the event from bubbling past this form's list.
    ''' </summary>
    Private Sub HandleShowInformationBar(ByVal sender As Object, e As Events.InformationPanelRoutedEventArgs)
        SharePointFileList.FileList.InformationBar.Show(e.PanelInfo)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Counterpart of HandleShowInformationBar. For example, SetNullFilterVisibility raises the
    ''' hide event when a null filter has no error text.
    ''' </summary>
    Private Sub HandleHideInformationBar(sender As Object, e As RoutedEventArgs)
        SharePointFileList.FileList.InformationBar.Hide()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Client-only searches deliver their refiners in e.Refiners, and server searches in
    ''' HandleSearchComplete deliver them in e.Results. Without a search panel, neither the refiners
    ''' nor the sort-order setup in HandleSearchCompleted is applied.
    ''' </summary>
    Private Sub HandleClientOnlySearchComplete(sender As Object, e As Events.ClientOnlySearchResultEventArgs)
        Dim searchPanel = DMFOutlook.AddinModule.Current.GetSearchPanel()

        If searchPanel IsNot Nothing Then
            searchPanel.SetResultRefiners(e.Refiners)

            HandleSearchCompleted()
        End If
    End Sub

    ''' <summary>
    ''' Lets the Outlook pane react to an invalid location, then disables the file list. The
    ''' module's pane is DirectCast to OutlookPane, so a pane of another type throws, while Nothing
    ''' passes through and only the pane step is skipped.
    ''' </summary>
    Private Shared Sub HandleInvalidLocation(sender As Object, e As RoutedEventArgs)
        Dim outlookPane = DirectCast(DMFOutlook.AddinModule.Current.GetOutlookPane(), OutlookPane)
        outlookPane?.HandleInvalidLocation(sender, e)
        DMFOutlook.AddinModule.Current.DisableFileList()
    End Sub

    ''' <summary>
    ''' Same path as HandleClientOnlySearchComplete, but the refiners are read from e.Results.
    ''' </summary>
    Private Sub HandleSearchComplete(sender As Object, e As Events.SearchResultEventArgs)
        Dim searchPanel = DMFOutlook.AddinModule.Current.GetSearchPanel()

        If searchPanel IsNot Nothing Then
            searchPanel.SetResultRefiners(e.Results)

            HandleSearchCompleted()
        End If
    End Sub

    ''' <summary>
    ''' Common tail of both search-complete handlers. The sort-order combo is set up first whatever
    ''' the panel state. The search is saved as a recent search only when the panel is visible, the
    ''' tree is not in Home mode and its selected item is a SearchVM. Example: a search run in Home
    ''' mode updates the sort orders but adds no recent entry.
    ''' </summary>
    Private Sub HandleSearchCompleted()
        InitializeSearchResultSortingOrders()
        Dim searchPanel = DMFOutlook.AddinModule.Current.GetSearchPanel()
        Dim treeView As WPFExtensions.TreeView.TreeView = DMFOutlook.AddinModule.Current.GetDmfTreeView()
        If searchPanel IsNot Nothing AndAlso treeView IsNot Nothing AndAlso searchPanel.Visibility = Visibility.Visible Then
            Dim searchVM = TryCast(treeView.SelectedItem, SearchVM)

            If treeView.CurrentMode <> TreeMode.Home AndAlso searchVM IsNot Nothing Then
                searchPanel.AddOrUpdateRecentSearch(DirectCast(searchVM, SearchVM))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Keeps the order combo in step with the search filter. When nothing is selected yet, the
    ''' combo is filled with the three localized choices (Relevance, Date_Newest, Date_Oldest),
    ''' Relevance at index 0 is selected, and the method stops. Otherwise the selection is derived
    ''' from the current SearchFilter's Mask.Sort, the reverse of the mapping in
    ''' SelectSortOrderExecuted.
    ''' </summary>
    Private Sub InitializeSearchResultSortingOrders()
        Dim fileList = DMFOutlook.AddinModule.Current?.GetFileList()
        If fileList Is Nothing Then Return
        If fileList.OrderComboBox?.SelectedItem Is Nothing Then
            Dim sortOrders = New List(Of String)
            sortOrders.Add(Application.Current.Resources("_DMF_Relevance").ToString())
            sortOrders.Add(Application.Current.Resources("_DMF_Date_Newest").ToString())
            sortOrders.Add(Application.Current.Resources("_DMF_Date_Oldest").ToString())
            fileList.OrderComboBox.ItemsSource = sortOrders
            fileList.OrderComboBox.SelectedItem = sortOrders(0)
            Return

        End If
        ' The current item filter must be a SearchFilter for these casts. Example: Mask.Sort
        ' "write-" selects the Date_Newest text, "write+" selects Date_Oldest, and any other
        ' value, including an empty string, falls to Relevance.
        If CType(fileList.ItemData?.CurrentItemFilter, SearchFilter).Mask.Sort = "write-" Then
            fileList.OrderComboBox.SelectedItem =
                Application.Current.Resources("_DMF_Date_Newest").ToString()
        ElseIf CType(fileList.ItemData?.CurrentItemFilter, SearchFilter).Mask.Sort = "write+" Then
            fileList.OrderComboBox.SelectedItem =
                Application.Current.Resources("_DMF_Date_Oldest").ToString()
        Else
            fileList.OrderComboBox.SelectedItem = Application.Current.Resources("_DMF_Relevance").ToString()
        End If
    End Sub


    ''' <summary>
    ''' Keeps the preview panel in step with the selection. A preview is loaded only when something
    ''' is selected, the first selected item is not an SPFolderItem and the preview dock is visible;
    ''' otherwise the preview is cleared. In the no-selection or folder case, it is cleared only
    ''' when the preview panel itself is visible.
    ''' </summary>
    Private Sub HandleItemChanged(sender As Object, e As RoutedEventArgs)
        If DirectCast(sender, FileListWithPreview).FileList.SelectedItems.Count > 0 _
            AndAlso Not TypeOf DirectCast(sender, FileListWithPreview).FileList.SelectedItems.Item(0) Is SPFolderItem Then
            ' Compares exact runtime types, so a subclass of FileList or FileListWithPreview lands
            ' in the final Else and only clears the preview. Both typed branches load just the
            ' first selected item.
            If sender.GetType() = GetType(FileList) Then
                If CType(sender, FileList).SelectedItems IsNot Nothing AndAlso
                    CType(sender, FileList).SelectedItems.Count > 0 AndAlso
                    SharePointFileList.PreviewDockPanel.Visibility = Visibility.Visible Then
                    SharePointFileList.PreviewPanel.LoadPreview(CType(sender, FileList).SelectedItems(0))
                Else
                    SharePointFileList.PreviewPanel.ClearPreview()
                End If

            ElseIf sender.GetType() = GetType(FileListWithPreview) Then
                If CType(sender, FileListWithPreview).FileList.SelectedItems IsNot Nothing AndAlso
                CType(sender, FileListWithPreview).FileList.SelectedItems.Count > 0 AndAlso
                SharePointFileList.PreviewDockPanel.Visibility = Visibility.Visible Then
                    SharePointFileList.PreviewPanel.LoadPreview(CType(sender, FileListWithPreview).FileList.SelectedItems(0))
                Else
                    SharePointFileList.PreviewPanel.ClearPreview()
                End If
            Else
                SharePointFileList.PreviewPanel.ClearPreview()
            End If
        Else
            If SharePointFileList.PreviewPanel.Visibility = Visibility.Visible Then
                SharePointFileList.PreviewPanel.ClearPreview()
            End If
        End If
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Builds and wires the list each time the form is activated. The first part runs without the
    ''' lock: it creates the ElementHost and FileListWithPreview if they are absent, attaches routed
    ''' handlers and info-bar command bindings, and logs any failure. Handlers are added on every
    ''' activation, and they do not pile up only because deactivation disposes the list and clears
    ''' the field, so the next activation wires a fresh instance. The second part reads the current
    ''' Outlook folder's description and needs the add-in's item-select lock.
    ''' </summary>
    Private Sub SharePointItemView_Activated(sender As Object, e As EventArgs)
        ' Empty document that is filled only when the folder description turns out to be XML;
        ' GetNullFilterXmlNode then scans it.
        Dim xmlPrevious = New Xml.XmlDocument()
        Try
            If IsNothing(FileListHost) Then
                ' The WinForms ElementHost places the WPF list inside this Add-in Express form; it
                ' fills the form and is disposed on deactivation.
                FileListHost = New System.Windows.Forms.Integration.ElementHost()
                FileListHost.Dock = DockStyle.Fill
                FileListHost.Location = New System.Drawing.Point(0, 0)
                FileListHost.Name = "FileListHost"
                FileListHost.Size = New System.Drawing.Size(300, 300)
                FileListHost.TabIndex = 0
                FileListHost.Text = "ElementHost1"
                Me.Controls.Add(FileListHost)
            End If
            If IsNothing(SharePointFileList) Then
                SharePointFileList = New FileListWithPreview()
                FileListHost.Child = SharePointFileList
            End If

            ' Routed handlers are attached to the FileListWithPreview rather than the inner
            ' FileList, so they catch events raised by the list and by the preview panel alike.
            SharePointFileList.AddHandler(FileList.ItemDoubleClick, New RoutedEventHandler(AddressOf FileList_MouseDoubleClick))
            SharePointFileList.AddHandler(FileList.SelectedItemChanged, New RoutedEventHandler(AddressOf HandleItemChanged))
            SharePointFileList.AddHandler(FileList.SearchComplete, New RoutedEventHandler(AddressOf HandleSearchComplete))
            SharePointFileList.AddHandler(FileList.ClientOnlySearchComplete, New RoutedEventHandler(AddressOf HandleClientOnlySearchComplete))
            SharePointFileList.AddHandler(FileList.FolderNavigation, New RoutedEventHandler(AddressOf HandleFolderNavigation))
            SharePointFileList.AddHandler(FileList.OpenLocationEvent, New RoutedEventHandler(AddressOf HandleOpenLocationEvent))
            SharePointFileList.AddHandler(FileList.TakeItemsOffline, New RoutedEventHandler(AddressOf HandleTakeItemsOffline))
            SharePointFileList.AddHandler(FileList.SendLink, New RoutedEventHandler(AddressOf HandleSendLink))
            SharePointFileList.AddHandler(FileList.SendFile, New RoutedEventHandler(AddressOf HandleSendFile))
            SharePointFileList.AddHandler(FileList.FilesOpen, New RoutedEventHandler(AddressOf HandleFilesOpen))
            SharePointFileList.AddHandler(FileList.FilesOpenReadOnly, New RoutedEventHandler(AddressOf HandleFilesOpenReadOnly))
            SharePointFileList.AddHandler(FileList.FolderRename, New RoutedEventHandler(AddressOf HandleFolderRename))
            SharePointFileList.AddHandler(WPFExtensions.Controls.PreviewPanel.PrintPreviewItem, New RoutedEventHandler(AddressOf HandlePrintPreviewItem))
            SharePointFileList.AddHandler(FileList.FolderUpdated, New RoutedEventHandler(AddressOf HandleFolderUpdate))
            SharePointFileList.AddHandler(WPFExtensions.Events.InformationPanelEvents.HideEvent, New RoutedEventHandler(AddressOf HandleHideInformationBar))
            SharePointFileList.AddHandler(WPFExtensions.Events.InformationPanelEvents.ShowEvent, New Events.InformationPanelRoutedEventHandler(AddressOf HandleShowInformationBar))
            SharePointFileList.AddHandler(FileList.RemoveRecentFileItems, New RoutedEventHandler(AddressOf HandleRemoveRecentFileItems))
            SharePointFileList.AddHandler(FileList.TogglePreviewPane, New RoutedEventHandler(AddressOf HandleTogglePreviewPane))
            SharePointFileList.AddHandler(FileList.FilterExecuted, New RoutedEventHandler(AddressOf HandleFilterExecuted))
            SharePointFileList.AddHandler(FileList.SelectSortOrderExecuted, New RoutedEventHandler(AddressOf SelectSortOrderExecuted))
            SharePointFileList.AddHandler(FileList.MoveToExecuted, New RoutedEventHandler(AddressOf MoveToExecuted))
            SharePointFileList.AddHandler(FileList.NavigateToUrlAsync, New RoutedEventHandler(AddressOf HandleNavigateToUrlAsync))

            ' InvalidLocation, ClientOnlySearchComplete and RemoveRecentFileItems are not removed
            ' in SharePointItemView_Deactivate; they stay on the list instance that deactivation
            ' disposes and drops.
            SharePointFileList.AddHandler(FileList.InvalidLocation, New RoutedEventHandler(AddressOf HandleInvalidLocation))

            ' KeyDown turns Return into an open, as a double-click would; PreviewKeyDown matches
            ' the list's command gestures before child controls receive the key.
            AddHandler SharePointFileList.KeyDown, AddressOf HandleKeyDown
            AddHandler SharePointFileList.PreviewKeyDown, AddressOf SharePointFileList_PreviewKeyDown

            ' While a key is held in the preview dock, the add-in's file-list shortcuts are
            ' suspended, so keys typed into the preview are not taken as list commands.
            AddHandler SharePointFileList.PreviewDockPanel.KeyDown, AddressOf HandlePreviewDockPanelKeyDown
            AddHandler SharePointFileList.PreviewDockPanel.KeyUp, AddressOf HandlePreviewDockPanelKeyUp

            ' Info-bar commands raised inside the inner FileList find their handlers through these
            ' bindings; each InfoBarCommands entry maps to one handler below.
            Dim retryClearRestrictionCb = New CommandBinding()
            AddHandler retryClearRestrictionCb.Executed, AddressOf infoBarRetryClearRestriction_Executed
            retryClearRestrictionCb.Command = InfoBarCommands.ClearLocationRestriction
            SharePointFileList.FileList.CommandBindings.Add(retryClearRestrictionCb)

            Dim lvtMoreInformationCb = New CommandBinding()
            AddHandler lvtMoreInformationCb.Executed, AddressOf infoBarLVTBinding_Executed
            lvtMoreInformationCb.Command = InfoBarCommands.LVTMoreInformation
            SharePointFileList.FileList.CommandBindings.Add(lvtMoreInformationCb)

            Dim outlook2017SecurityUpdateCb = New CommandBinding()
            AddHandler outlook2017SecurityUpdateCb.Executed, AddressOf outlook2017SecurityUpdateBinding_Executed
            outlook2017SecurityUpdateCb.Command = InfoBarCommands.Outlook2017SecurityUpdate
            SharePointFileList.FileList.CommandBindings.Add(outlook2017SecurityUpdateCb)

            Dim signInCb = New CommandBinding()
            AddHandler signInCb.Executed, AddressOf infoBarSignInBinding_Executed
            signInCb.Command = InfoBarCommands.SignInAnotherAccount
            SharePointFileList.FileList.CommandBindings.Add(signInCb)

            Dim refreshLicensesCb = New CommandBinding()
            AddHandler refreshLicensesCb.Executed, AddressOf InfoBarRefreshLicensesBinding_Executed
            refreshLicensesCb.Command = InfoBarCommands.RefreshLicenses
            SharePointFileList.FileList.CommandBindings.Add(refreshLicensesCb)

            Dim contactUsCb = New CommandBinding()
            AddHandler contactUsCb.Executed, AddressOf InfoBarContactUsBinding_Executed
            contactUsCb.Command = InfoBarCommands.ContactUs
            SharePointFileList.FileList.CommandBindings.Add(contactUsCb)

            ' Only this binding has a CanExecute handler, so the remove-favourite action is
            ' enabled only when the current tree item is a favourite.
            Dim removeFavouriteCb = New CommandBinding()
            AddHandler removeFavouriteCb.CanExecute, AddressOf InfoBarRemoveFavouriteBinding_CanExecute
            AddHandler removeFavouriteCb.Executed, AddressOf InfoBarRemoveFavouriteBinding_Executed
            removeFavouriteCb.Command = InfoBarCommands.RemoveFavorite
            SharePointFileList.FileList.CommandBindings.Add(removeFavouriteCb)

        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Failed to add host for file list to sharepoint file view. " + ex.ToString())
        End Try

        ' TryEnter does not wait. If another thread holds ItemSelectLock, the folder-description
        ' part is skipped for this activation, including the ClearFilter binding and mouse
        ' handlers below. Monitor is re-entrant, so a thread that already holds the lock goes
        ' ahead. The Finally releases the lock on every exit path, including the early Return and
        ' Exit Sub statements.
        If Monitor.TryEnter(Me.AddinModule.ItemSelectLock) Then

            Try
                ' These bindings and mouse handlers exist only when the lock was taken;
                ' RemoveHandler in deactivation has no effect when they were never added.
                Dim cb As New CommandBinding()
                AddHandler cb.Executed, AddressOf ClearFilterBinding_Executed
                AddHandler SharePointFileList.MouseEnter, AddressOf SharepointFileList_MouseEnter
                AddHandler SharePointFileList.MouseLeave, AddressOf SharepointFileList_MouseLeave
                cb.Command = ListDataCommands.ClearFilter
                SharePointFileList.FileList.CommandBindings.Add(cb)

                ' Gives the list a callback that reads the tree's selected item when called,
                ' instead of a stored copy.
                SharePointFileList.FileList.GetCurrentLocation = AddressOf GetCurrentLocation

                ' Applies the tree view's current mode to the module again on each activation. A
                ' missing tree view throws here and ends in the Catch with an error box.
                DMFOutlook.AddinModule.Current.SetMode(DMFOutlook.AddinModule.Current.GetDmfTreeView().CurrentMode)

                ' Paired with the RemoveHandler in SharePointItemView_Deactivate.
                AddHandler appDomain.UnhandledException, AddressOf DomainExHandler

                SharePointFileList.PreviewPanel.ClearPreview()

                ' The Outlook folder's description holds either a path to a file with the folder
                ' details or the details themselves. When the path points to an existing file,
                ' that file's whole text is read.
                Dim details As String = String.Empty
                If File.Exists(Me.AddinModule.CurrentInstance.HostApplication.ActiveExplorer.CurrentFolder.description) Then
                    details = File.ReadAllText(Me.AddinModule.CurrentInstance.HostApplication.ActiveExplorer.CurrentFolder.description)
                Else
                    details = Me.AddinModule.CurrentInstance.HostApplication.ActiveExplorer.CurrentFolder.description
                End If

                ' A blank description triggers a favourites synchronisation against the host
                ' application, after which the description is read again under the same
                ' file-or-text rule.
                If String.IsNullOrWhiteSpace(details) Then
                    Dim sync = New DMFOutlookCore.FavoritesSynchronizer(Me.AddinModule.CurrentInstance.HostApplication)
                    sync.synchronize()
                    If File.Exists(Me.AddinModule.CurrentInstance.HostApplication.ActiveExplorer.CurrentFolder.description) Then
                        details = File.ReadAllText(Me.AddinModule.CurrentInstance.HostApplication.ActiveExplorer.CurrentFolder.description)
                    Else
                        details = Me.AddinModule.CurrentInstance.HostApplication.ActiveExplorer.CurrentFolder.description
                    End If
                End If

                ' No details even after synchronisation means there is nothing more to configure;
                ' the Finally still releases the lock.
                If String.IsNullOrEmpty(details) Then Exit Sub
                ' A description that begins with http, in any letter case, is a plain URL rather
                ' than XML. Unless DisableOutlookNavigateToSite is set or roaming folder home
                ' pages are enabled, a notice is shown whose More Information action runs the
                ' security-update info binding. Either way, processing stops here.
                If (details.StartsWith("http", StringComparison.OrdinalIgnoreCase)) Then
                    If Not DMFUtilities.DMFSettings.Current.DisableOutlookNavigateToSite.Value AndAlso Not Utilities.IsEnableRoamingFolderHomePages() Then
                        SharePointFileList.RaiseEvent(New Events.InformationPanelRoutedEventArgs(WPFExtensions.Events.InformationPanelEvents.ShowEvent, Me, New Controls.InformationPanelModel(String.Empty, Application.Current.Resources("_DMF_October2017OutlookUpdate").ToString(), Application.Current.Resources("_DMF_MoreInformation").ToString(), InfoBarCommands.Outlook2017SecurityUpdate, Me)))
                    End If
                    Return
                ElseIf (details.StartsWith("<GROUP")) Then
                    Exit Sub
                Else
                    xmlPrevious.LoadXml(details)
                End If

                ' A top-level node whose name contains nullfilter marks a location that could not
                ' be loaded and takes the error path; otherwise the raw details text goes to
                ' SetSupportedFilterVisibility.
                Dim nullFilterNode = GetNullFilterXmlNode(xmlPrevious)

                If nullFilterNode IsNot Nothing Then
                    SetNullFilterVisibility(nullFilterNode)
                Else
                    SetSupportedFilterVisibility(details)
                End If


            Catch ex As Exception

                DMFUtilities.Trace.WriteError("Error on activation of Outlook files list. " & ex.ToString)
                DMFUtilities.DMFMessageBox.ShowError()
            Finally
                Monitor.Exit(Me.AddinModule.ItemSelectLock)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Passed to the list as GetCurrentLocation. Returns Nothing when there is no tree view or its
    ''' selection is not a TreeItemVM.
    ''' </summary>
    Private Shared Function GetCurrentLocation() As TreeItemVM
        Dim dmfTreeView = DMFOutlook.AddinModule.Current.GetDmfTreeView()
        Return TryCast(dmfTreeView?.SelectedItem, TreeItemVM)
    End Function

    ''' <summary>
    ''' Looks only at the document's direct children, not at deeper nodes, and matches names by
    ''' substring regardless of case. Example: a root element named NullFilter or MyNullFilterData
    ''' matches, while a root Folder element that contains a NullFilter child does not. Returns
    ''' Nothing for a null or empty document.
    ''' </summary>
    Private Shared Function GetNullFilterXmlNode(xmlFolderDetails As Xml.XmlDocument) As Xml.XmlNode
        If xmlFolderDetails Is Nothing OrElse xmlFolderDetails.ChildNodes.Count <= 0 Then Return Nothing
        For Each node As Xml.XmlNode In xmlFolderDetails.ChildNodes
            If node.Name.ToLower().Contains("nullfilter") Then
                Return node
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Puts the list into its error state for a null filter and chooses the information-bar
    ''' message. The view selector is hidden and ItemData cleared before deserializing, so they stay
    ''' that way whatever message follows. Any exception, including a failed deserialization or
    ''' cast, is logged and hides the list.
    ''' </summary>
    Private Sub SetNullFilterVisibility(nullFilterXmlNode As Xml.XmlNode)

        'we disable the library views control because we don't know what the view will be
        DMFOutlook.AddinModule.Current.SetViewControlState(Nothing, False)

        SharePointFileList.FileList.HideViewSelect = True
        SharePointFileList.FileList.ItemData = Nothing
        SharePointFileList.ForceSoftwareRendering = True
        Try
            ' DataContract deserialization of the node's outer XML; a result of Nothing hides the
            ' whole list instead of showing a message.
            Dim nullFilter As WPFExtensions.NullFilter = CType(DMFUtilities.Serializer.DataContractDeSerialize(nullFilterXmlNode.OuterXml, GetType(NullFilter)), WPFExtensions.NullFilter)
            If nullFilter Is Nothing Then
                SharePointFileList.Visibility = Visibility.Hidden
                Return
            End If
            Dim errMsg As String = nullFilter.ErrorMessage
            ' No error text means there is nothing to report, so any information bar already
            ' showing is hidden.
            If String.IsNullOrWhiteSpace(errMsg) Then
                SharePointFileList.FileList.RaiseEvent(New RoutedEventArgs(WPFExtensions.Events.InformationPanelEvents.HideEvent, SharePointFileList.FileList))
                Return
            End If
            ' The two known messages are the location-not-found text and the _DeleteFavourite
            ' text; only these two lead to the tree-aware messages below.
            Dim dmfLocationNotFound As Object = Application.Current.Resources("_DMF_LocationNotFoundOrNoAccess").ToString()
            Dim ownerRemovedMsg As Object = DMFUtilities.DMFLanguageCentre._DeleteFavourite

            ' Any other error text is shown as it stands under the unexpected-error heading, with
            ' no action button.
            If errMsg <> ownerRemovedMsg AndAlso errMsg <> dmfLocationNotFound Then

                SharePointFileList.FileList.RaiseEvent(
                            New Events.InformationPanelRoutedEventArgs(
                                WPFExtensions.Events.InformationPanelEvents.ShowEvent,
                                Me,
                                New Controls.InformationPanelModel(DMFUtilities.DMFLanguageCentre._UnexpectedError(), errMsg)))
                Return
            End If
            ' CType throws if the tree's selection is some other type, and the Catch turns that
            ' into a hidden list; a missing tree or selection gives a Nothing path instead.
            Dim dmfTree As WPFExtensions.TreeView.TreeView = DMFOutlook.AddinModule.Current.GetDmfTreeView
            Dim treeItem As TreeItemVM = CType(dmfTree?.SelectedItem, TreeItemVM)
            Dim path = treeItem?.Path
            ' Without a path the message cannot name the location. The owner-removed case still
            ' offers Remove favourite bound to the tree, and the not-found case shows only the
            ' text.
            If String.IsNullOrEmpty(path) Then
                If errMsg = ownerRemovedMsg Then
                    SharePointFileList.FileList.RaiseEvent(
                        New Events.InformationPanelRoutedEventArgs(
                            WPFExtensions.Events.InformationPanelEvents.ShowEvent,
                            Me,
                            New Controls.InformationPanelModel(
                                DMFUtilities.DMFLanguageCentre._UnexpectedError(),
                                dmfLocationNotFound,
                                DMFUtilities.DMFLanguageCentre._DeleteFavourite(),
                                InfoBarCommands.RemoveFavorite,
                                dmfTree)))
                Else
                    SharePointFileList.FileList.RaiseEvent(
                        New Events.InformationPanelRoutedEventArgs(
                            WPFExtensions.Events.InformationPanelEvents.ShowEvent,
                            Me,
                            New Controls.InformationPanelModel(
                                DMFUtilities.DMFLanguageCentre._UnexpectedError(),
                                dmfLocationNotFound)))

                End If

                Return
            End If

            ' With a path, the owner-removed case names the missing path through _PathDoesNotExist
            ' and offers Remove favourite; the not-found case asks GetAccount whether signing in
            ' could help.
            If errMsg = ownerRemovedMsg Then
                SharePointFileList.FileList.RaiseEvent(
                    New Events.InformationPanelRoutedEventArgs(
                        WPFExtensions.Events.InformationPanelEvents.ShowEvent,
                        Me,
                        New Controls.InformationPanelModel(
                            DMFUtilities.DMFLanguageCentre._UnexpectedError(),
                            DMFUtilities.DMFLanguageCentre._PathDoesNotExist(treeItem.Path),
                           DMFUtilities.DMFLanguageCentre._DeleteFavourite(),
                            InfoBarCommands.RemoveFavorite, dmfTree)))
            Else
                ' There are three outcomes. If a signed-in user is known, the message names that
                ' user and offers signing in with another account. If the server uses isAad
                ' sign-in but no user is signed in, plain sign-in is offered. Otherwise only the
                ' text is shown. The lambda given to both sign-in panels refreshes the current
                ' tree node.
                Dim account = GetAccount(treeItem.Server)
                If account.Item1 IsNot Nothing Then
                    SharePointFileList.FileList.RaiseEvent(New Events.InformationPanelRoutedEventArgs(WPFExtensions.Events.InformationPanelEvents.ShowEvent, Me,
                                                                                                      New Controls.InformationPanelModel(
                                                                                                      DMFUtilities.DMFLanguageCentre._UnexpectedError(),
                                                                                                      $"{Application.Current.Resources("_DMF_LocationNotFoundOrNoAccess").ToString()} ({account.Item1.Username})",
                                                                                                      Application.Current.Resources("_DMF_SignInWithAnotherAccount").ToString(),
                                                                                                      InfoBarCommands.SignInAnotherAccount, treeItem, Sub() DMFOutlook.AddinModule.Current.GetDmfTreeView().RefreshThisNode())))
                ElseIf account.Item2 Then
                    SharePointFileList.FileList.RaiseEvent(
                        New Events.InformationPanelRoutedEventArgs(
                            WPFExtensions.Events.InformationPanelEvents.ShowEvent,
                            Me,
                            New Controls.InformationPanelModel(
                                DMFUtilities.DMFLanguageCentre._UnexpectedError(),
                                Application.Current.Resources("_DMF_LocationNotFoundOrNoAccess").ToString(),
                                Application.Current.Resources("_DMF_SignIn").ToString(),
                                InfoBarCommands.SignInAnotherAccount, treeItem, Sub() DMFOutlook.AddinModule.Current.GetDmfTreeView().RefreshThisNode())))
                Else
                    SharePointFileList.FileList.RaiseEvent(
                        New Events.InformationPanelRoutedEventArgs(
                            WPFExtensions.Events.InformationPanelEvents.ShowEvent,
                            Me,
                            New Controls.InformationPanelModel(
                                DMFUtilities.DMFLanguageCentre._UnexpectedError(),
                                Application.Current.Resources("_DMF_LocationNotFoundOrNoAccess").ToString())))
                End If
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            SharePointFileList.Visibility = Visibility.Hidden

            Return
        End Try

    End Sub

    ''' <summary>
    ''' Returns the signed-in user, if any, and whether the server uses isAad sign-in. With
    ''' EnableModernAuthentication off, it returns (Nothing, False) at once. Is365 = True settles
    ''' the question locally; when Is365 is unset or False, the local service is asked through
    ''' RunOnChannel. Example: Is365 unset, the service reports True and no user is signed in, which
    ''' gives (Nothing, True); SetNullFilterVisibility turns that into a plain sign-in offer.
    ''' </summary>
    Private Shared Function GetAccount(server As ServiceTypes.Server) As (WPFExtensions.Windows.Dialogs.Model.AuthenticatedUserModel, Boolean)

        If Not DMFUtilities.DMFSettings.Current.EnableModernAuthentication.Value Then
            Return (Nothing, False)
        End If

        Dim isAad = server.Is365.HasValue AndAlso server.Is365.Value
        If Not isAad Then

            ' The lambda assigns the captured local, so isAad reflects the service's answer only
            ' if RunOnChannel runs it before returning.
            ServiceClient.LocalServiceAsync.RunOnChannel(Sub(proxy)
                                                             isAad = proxy.IsAadAuth(server.path.ToString())
                                                         End Sub)
        End If

        Dim user = If(isAad, WPFExtensions.Windows.Dialogs.ViewModel.AuthenticatedUserViewModel.GetSignedInUser(server), Nothing)
        Return (user, isAad)
    End Function

    ''' <summary>
    ''' Opens the configured security-update information address in the default browser.
    ''' </summary>
    Private Sub outlook2017SecurityUpdateBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        DMFUtilities.FileHelper.OpenWebPageInBrowser(DMFUtilities.DMFSettings.Current.Outlook2017SecurityUpdateInfo.Value)
    End Sub

    ''' <summary>
    ''' Retry action for a restricted search: the restrictions are cleared before the search runs
    ''' again. Nothing happens when the module's search panel is not a SearchPanel.
    ''' </summary>
    Public Sub infoBarRetryClearRestriction_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim searchPanel = TryCast(DMFOutlook.AddinModule.Current.GetSearchPanel(), SearchPanel)
        searchPanel?.ClearRestrictions()
        searchPanel?.ExecuteSearch()
    End Sub

    ''' <summary>
    ''' Starts the configured support-article path through the shell.
    ''' </summary>
    Public Sub infoBarLVTBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Process.Start(CType(DMFUtilities.DMFSettings.Current.LVTSupportArticlePath.Value, String))
    End Sub

    ''' <summary>
    ''' Handled is set before the first Await, so routing stops at once. The command parameter must
    ''' be an InformationPanelCommandParameter whose Target is a TreeItemVM; otherwise nothing
    ''' happens. The item's server session is signed out and then signed in again, in that order,
    ''' and the parameter's retry delegate, if any, runs afterwards.
    ''' </summary>
    Public Async Sub infoBarSignInBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        e.Handled = True
        Dim commandParameter = TryCast(e.Parameter, WPFExtensions.Controls.InformationPanelCommandParameter)
        If commandParameter Is Nothing Then Return
        Dim treeItem = TryCast(commandParameter.Target, TreeItemVM)
        If treeItem Is Nothing Then Return

        Await ServiceClient.LocalServiceAsync.RunOnChannelAsync(Async Function(proxy As ServiceTypes.ServiceContracts.IDMFServiceAsync)
                                                                    Dim serverPath As String = treeItem.Server.Path.ToString()
                                                                    Await proxy.SignOutAsync(serverPath)
                                                                    Await proxy.SignInAsync(serverPath)
                                                                End Function)
        commandParameter.retryDelegate?.Invoke()
    End Sub

    ''' <summary>
    ''' Exceptions are caught and logged here because nothing awaits this Async Sub.
    ''' </summary>
    Public Async Sub InfoBarRefreshLicensesBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Await WPFExtensions.Utilities.LicenseUtility.RefreshLicensesAsync(SharePointFileList.FileList)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub

    Private Sub InfoBarContactUsBinding_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        WPFExtensions.Utilities.LicenseUtility.ContactUs()
    End Sub

    ''' <summary>
    ''' Enables Remove favourite only when the tree reports its current item as a favourite (first
    ''' tuple element); with no tree, the command is disabled.
    ''' </summary>
    Private Shared Sub InfoBarRemoveFavouriteBinding_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim dmfTree As WPFExtensions.TreeView.TreeView = DMFOutlook.AddinModule.Current.GetDmfTreeView
        If dmfTree Is Nothing Then
            e.CanExecute = False
            Return
        End If

        Dim favoriteState = dmfTree.IsCurrentTreeItemAFavorite()
        e.CanExecute = favoriteState.Item1
    End Sub

    ''' <summary>
    ''' Removes the item that was right-clicked in the tree, which is not necessarily the selected
    ''' one. Nothing happens if there is no tree or no right-click item. The removal prompts the
    ''' user, and Handled is set only when it went ahead.
    ''' </summary>
    Private Async Sub InfoBarRemoveFavouriteBinding_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim treeItem As TreeItemVM = Nothing
        Dim dmfTree As WPFExtensions.TreeView.TreeView = DMFOutlook.AddinModule.Current.GetDmfTreeView()
        If dmfTree Is Nothing OrElse Not dmfTree.TryGetRightClickItem(treeItem) Then Return

        If Await dmfTree.RemoveFavoriteWithPromptAsync(treeItem) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' True only while a key press inside the preview dock has suspended the file-list shortcuts,
    ''' so the matching key-up re-enables only what this form disabled.
    ''' </summary>
    Private isFileShortcutEnabled As Boolean
#Region "Scenarios that disable and enable file list shortcuts"
    ''' <summary>
    ''' Suspends shortcuts only if they are enabled now, judged by the copy shortcut's state, and
    ''' records that it did so.
    ''' </summary>
    Private Sub HandlePreviewDockPanelKeyDown(sender As Object, e As KeyEventArgs)
        If DMFOutlook.AddinModule.Current.CopyShortCut.Enabled Then
            DMFOutlook.AddinModule.Current.DisableFileListShortcuts()
            isFileShortcutEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Restores shortcuts once, on the first key-up after they were suspended; key-ups with nothing
    ''' suspended change nothing.
    ''' </summary>
    Private Sub HandlePreviewDockPanelKeyUp(sender As Object, e As KeyEventArgs)
        If isFileShortcutEnabled Then
            isFileShortcutEnabled = False
            DMFOutlook.AddinModule.Current.EnableFileListShortcuts()
        End If
    End Sub

    ''' <summary>
    ''' Return opens the current selection the same way a double-click does, through the shared
    ''' helper.
    ''' </summary>
    Private Sub HandleKeyDown(ByVal sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Then
            Utilities.HandleFileListMouseDoubleClick()
        End If
    End Sub

    ''' <summary>
    ''' Runs in the tunnelling phase, so the list's own command gestures are matched before child
    ''' controls receive the key. Every binding with a RoutedUICommand is checked, and the loop does
    ''' not stop at a match, so two bindings sharing a gesture would both run. Errors are logged and
    ''' the key is processed normally.
    ''' </summary>
    Private Sub SharePointFileList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Try
            Dim fileList = SharePointFileList.FileList
            If fileList Is Nothing Then Return
            For Each cb As CommandBinding In fileList.CommandBindings
                Dim routedUICommand = TryCast(cb.Command, RoutedUICommand)
                If routedUICommand IsNot Nothing Then
                    HandleFileListCommandGesture(sender, e, routedUICommand, fileList)
                End If
            Next
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only KeyGesture entries are considered. The first gesture that matches the key marks the
    ''' event handled even when the command cannot execute, so the key is consumed either way. The
    ''' command then runs against the list with a Nothing parameter.
    ''' </summary>
    Private Shared Sub HandleFileListCommandGesture(ByVal sender As Object, e As KeyEventArgs, ByVal routedCommand As RoutedUICommand, fileList As FileList)
        Dim inputGestureCollection = routedCommand.InputGestures
        For Each inputGesture As InputGesture In inputGestureCollection
            Dim gesture = TryCast(inputGesture, KeyGesture)
            If gesture IsNot Nothing AndAlso gesture.Matches(sender, e) Then
                e.Handled = True
                If routedCommand.CanExecute(Nothing, fileList) Then
                    routedCommand.Execute(Nothing, fileList)
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shortcuts are active while the pointer is over the list and switched off when it leaves;
    ''' deactivation also switches them off.
    ''' </summary>
    Public Sub SharepointFileList_MouseEnter(sender As Object, e As RoutedEventArgs)
        DMFOutlook.AddinModule.Current.EnableFileListShortcuts()
    End Sub

    Public Sub SharepointFileList_MouseLeave(sender As Object, e As RoutedEventArgs)
        DMFOutlook.AddinModule.Current.DisableFileListShortcuts()
    End Sub
#End Region
    ''' <summary>
    ''' Disables shortcuts before anything that can fail. It then removes the domain handler, the
    ''' mouse handlers and most routed handlers, disposes the list and its host, and sets both to
    ''' Nothing so the next activation builds new ones. Finally it resets the library-view items and
    ''' the view control. New delegate instances work with RemoveHandler because delegates compare
    ''' equal by target and method. Errors are only logged.
    ''' </summary>
    Private Sub SharePointItemView_Deactivate(ByVal sender As Object, ByVal e As EventArgs)
        DMFOutlook.AddinModule.Current.DisableFileListShortcuts()
        Try
            RemoveHandler appDomain.UnhandledException, AddressOf DomainExHandler

            If Not IsNothing(SharePointFileList) Then
                'Cleanup
                RemoveHandler SharePointFileList.MouseEnter, AddressOf SharepointFileList_MouseEnter
                RemoveHandler SharePointFileList.MouseLeave, AddressOf SharepointFileList_MouseLeave
                SharePointFileList.RemoveHandler(FileList.ItemDoubleClick, New RoutedEventHandler(AddressOf FileList_MouseDoubleClick))
                SharePointFileList.RemoveHandler(FileList.SelectedItemChanged, New RoutedEventHandler(AddressOf HandleItemChanged))
                SharePointFileList.RemoveHandler(FileList.SearchComplete, New RoutedEventHandler(AddressOf HandleSearchComplete))
                SharePointFileList.RemoveHandler(FileList.FolderNavigation, New RoutedEventHandler(AddressOf HandleFolderNavigation))
                SharePointFileList.RemoveHandler(FileList.OpenLocationEvent, New RoutedEventHandler(AddressOf HandleOpenLocationEvent))
                SharePointFileList.RemoveHandler(FileList.TakeItemsOffline, New RoutedEventHandler(AddressOf HandleTakeItemsOffline))
                SharePointFileList.RemoveHandler(FileList.SendLink, New RoutedEventHandler(AddressOf HandleSendLink))
                SharePointFileList.RemoveHandler(FileList.FilesOpen, New RoutedEventHandler(AddressOf HandleFilesOpen))
                SharePointFileList.RemoveHandler(FileList.FilesOpenReadOnly, New RoutedEventHandler(AddressOf HandleFilesOpenReadOnly))
                SharePointFileList.RemoveHandler(FileList.FolderRename, New RoutedEventHandler(AddressOf HandleFolderRename))
                SharePointFileList.RemoveHandler(FileList.FolderUpdated, New RoutedEventHandler(AddressOf HandleFolderUpdate))
                SharePointFileList.RemoveHandler(FileList.TogglePreviewPane, New RoutedEventHandler(AddressOf HandleTogglePreviewPane))
                SharePointFileList.RemoveHandler(FileList.FilterExecuted, New RoutedEventHandler(AddressOf HandleFilterExecuted))
                SharePointFileList.RemoveHandler(FileList.SelectSortOrderExecuted, New RoutedEventHandler(AddressOf SelectSortOrderExecuted))
                SharePointFileList.RemoveHandler(WPFExtensions.Controls.PreviewPanel.PrintPreviewItem, New RoutedEventHandler(AddressOf HandlePrintPreviewItem))
                SharePointFileList.RemoveHandler(FileList.MoveToExecuted, New RoutedEventHandler(AddressOf MoveToExecuted))
                SharePointFileList.RemoveHandler(FileList.NavigateToUrlAsync, New RoutedEventHandler(AddressOf HandleNavigateToUrlAsync))
                SharePointFileList.RemoveHandler(WPFExtensions.Events.InformationPanelEvents.HideEvent, New RoutedEventHandler(AddressOf HandleHideInformationBar))
                SharePointFileList.RemoveHandler(WPFExtensions.Events.InformationPanelEvents.ShowEvent, New Events.InformationPanelRoutedEventHandler(AddressOf HandleShowInformationBar))

                SharePointFileList.Dispose()
                SharePointFileList = Nothing
            End If
            If Not IsNothing(FileListHost) Then
                FileListHost.Dispose()
                FileListHost = Nothing
            End If

            DMFOutlook.AddinModule.Current.OELibraryViews.Items.Clear()
            DMFOutlook.AddinModule.Current.SetViewControlState(Nothing, False)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Error on de-activation of Outlook files list. " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The show button's visibility decides the direction: when it is visible the pane is shown,
    ''' otherwise the pane is hidden.
    ''' </summary>
    Private Sub HandleTogglePreviewPane(sender As Object, e As RoutedEventArgs)
        If DMFOutlook.AddinModule.Current.OEShowPreviewPaneButton.Visible Then
            DMFOutlook.AddinModule.Current.ShowPreviewPane()
        Else
            DMFOutlook.AddinModule.Current.HidePreviewPane()
        End If
    End Sub

    ''' <summary>
    ''' Asks the running add-in module to show the library filter dialog. If the module is not this
    ''' namespace's AddinModule, TryCast yields Nothing and the resulting exception is caught.
    ''' Failures, including the generic error text, are only written to the trace, with no message
    ''' box.
    ''' </summary>
    Private Sub HandleFilterExecuted(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try

            TryCast(Me.AddinModule.CurrentInstance, AddinModule).ShowFilterDialog()
        Catch ex As Exception
            DMFUtilities.Trace.WriteError($"Error showing filter dialog for library. {ex}")
            DMFUtilities.Trace.WriteError(DMFUtilities.DMFLanguageCentre._GenericError())
        End Try
    End Sub

    ''' <summary>
    ''' Turns the combo selection into the search filter's sort mask and reloads: Date_Newest gives
    ''' "write-", Date_Oldest gives "write+", and Relevance gives an empty mask. Example: choosing
    ''' Date_Oldest sets Mask.Sort to "write+", which InitializeSearchResultSortingOrders maps back
    ''' to Date_Oldest. An unrecognised selection leaves the mask as it was but still refreshes. The
    ''' filter must be a SearchFilter, or the cast fails and is logged.
    ''' </summary>
    Private Sub SelectSortOrderExecuted(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim fileList = DMFOutlook.AddinModule.Current?.GetFileList()
            If fileList IsNot Nothing Then
                Dim selectedSortOrder As String = fileList.OrderComboBox.SelectedItem
                If selectedSortOrder = Application.Current.Resources("_DMF_Date_Newest").ToString() Then
                    CType(fileList.ItemData.CurrentItemFilter, SearchFilter).Mask.Sort = "write-"
                ElseIf selectedSortOrder = Application.Current.Resources("_DMF_Date_Oldest").ToString() Then
                    CType(fileList.ItemData.CurrentItemFilter, SearchFilter).Mask.Sort = "write+"
                ElseIf selectedSortOrder = Application.Current.Resources("_DMF_Relevance").ToString() Then
                    CType(fileList.ItemData.CurrentItemFilter, SearchFilter).Mask.Sort = ""
                End If
                fileList.ItemData.RefreshFiles()
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Error sorting search results. " & ex.ToString)
        End Try
    End Sub

#End Region

#Region "File List Client Events"

    ''' <summary>
    ''' OriginalSource carries the selected items as a List(Of FileListItem), which are sent as
    ''' links. Handled is set in Finally, so it holds after success or failure; failures are logged
    ''' and shown in an error box.
    ''' </summary>
    Private Async Sub HandleSendLink(sender As Object, e As RoutedEventArgs)
        Try
            Await WPFExtensions.Utilities.SendUtils.SendItemsAsync(OutlookApp, DirectCast(e.OriginalSource, List(Of FileListItem)), WPFExtensions.Utilities.SendUtils.SendType.Link, False, Nothing)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Exception in Send Link: " & ex.ToString)
            DMFUtilities.DMFMessageBox.ShowError()
        Finally
            e.Handled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as HandleSendLink but with attachments; here a failure is only traced, together
    ''' with the generic error text, and no box is shown.
    ''' </summary>
    Private Async Sub HandleSendFile(sender As Object, e As RoutedEventArgs)
        Try
            Await WPFExtensions.Utilities.SendUtils.SendItemsAsync(OutlookApp, DirectCast(e.OriginalSource, List(Of FileListItem)), WPFExtensions.Utilities.SendUtils.SendType.Attachment, False, Nothing)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Exception in Send Attachment: " & ex.ToString)
            DMFUtilities.Trace.WriteError(DMFUtilities.DMFLanguageCentre._GenericError())
        Finally
            e.Handled = True
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the chosen files to the local offline folder of the selected tree node. Only a
    ''' ListVM, FolderVM or DocumentSetVM selection does anything; any other selection returns
    ''' silently. The progress operation's total and titles are seeded from the item count and the
    ''' first item before the work starts.
    ''' </summary>
    Private Async Sub HandleTakeItemsOffline(sender As Object, e As RoutedEventArgs)
        Try
            If TypeOf DMFOutlook.AddinModule.Current.GetDmfTreeView().miveRenTreeView.SelectedItem Is ListVM OrElse TypeOf DMFOutlook.AddinModule.Current.GetDmfTreeView().miveRenTreeView.SelectedItem Is FolderVM OrElse TypeOf DMFOutlook.AddinModule.Current.GetDmfTreeView().miveRenTreeView.SelectedItem Is DocumentSetVM Then

                ' The local folder is resolved once for the selected tree node, before the loop.
                Dim local As String = WPFExtensions.TreeView.TreeView.EnsureLocalOfflineLocation(DMFOutlook.AddinModule.Current.GetDmfTreeView().SelectedTreeViewItem)

                Dim op As New WPFExtensions.FileOperations.FileOperation
                op.TotalCount = DirectCast(e.OriginalSource, List(Of FileListItem)).Count
                op.OperationVerb = Application.Current.Resources("_DMF_P20_Download").ToString
                op.DestinationPath = local
                op.DestinationTitle = DirectCast(e.OriginalSource, List(Of FileListItem)).FirstOrDefault.FileName
                op.SourcePath = DirectCast(e.OriginalSource, List(Of FileListItem)).FirstOrDefault.ContainerPath
                op.SourceTitle = DirectCast(e.OriginalSource, List(Of FileListItem)).FirstOrDefault.FileName

                Dim offlineRequests As New List(Of FileListItem)

                Dim strLocal As String = local
                ' The per-item loop runs on a pool thread through Task.Run, and the list refresh
                ' after it has its own Try.
                Await FileOperationProgress.RunOperationAsync(op,
                        Async Function(progress As IOperationProgress)
                            Await Task.Run(Sub()
                                               ' For each item, folders are skipped, other
                                               ' SPFileItem entries are checked out and downloaded
                                               ' to the local folder under their file name, and
                                               ' items of other types are passed over. Progress
                                               ' increments in Finally, which also runs on Continue
                                               ' For, so the count always reaches the total.
                                               ' Example: three items, one of them a folder and one
                                               ' a failed download, end at 3 of 3 with one entry in
                                               ' offlineRequests.
                                               For Each item As FileListItem In DirectCast(e.OriginalSource, List(Of FileListItem))
                                                   ' CurrentFilePath is assigned twice; the second
                                                   ' value, the destination under the local folder, is
                                                   ' the one the operation holds.
                                                   op.CurrentFilePath = item.FullFilePath
                                                   op.CurrentFilePath = System.IO.Path.Combine(strLocal, item.FileName)
                                                   op.DestinationPath = strLocal
                                                   op.SourcePath = item.ContainerPath
                                                   op.DestinationTitle = item.FileName
                                                   op.SourceTitle = item.FileName
                                                   Try
                                                       If TypeOf item Is SPFileItem Then
                                                           If TryCast(item, SPFileItem).IsFolder Then
                                                               Continue For
                                                           End If
                                                           Dim spItem = TryCast(item, SPFileItem)
                                                           spItem.CheckOut()
                                                           spItem.Download(System.IO.Path.Combine(strLocal, item.FileName), Guid.Empty)

                                                       End If
                                                   Catch ex As Exception
                                                       offlineRequests.Add(item)
                                                       DMFUtilities.Trace.WriteError("Exception taking item offline: " & item.FullFilePath & " " & ex.ToString)
                                                   Finally
                                                       progress.Increment()
                                                   End Try

                                               Next
                                           End Sub)
                            Try
                                SharePointFileList.FileList.RefreshFiles(False, False) ' Refresh your file list.
                            Catch
                                ' Ignore file list refresh errors. Usually just errors about adding to a collection from the wrong thread.
                            End Try

                            Return Task.FromResult(0)
                        End Function, Nothing, True)

                ' One error box covers all failures; the trace already has an entry for each
                ' failed item.
                If offlineRequests.Count > 0 Then
                    DMFUtilities.DMFMessageBox.ShowError()
                End If

            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Exception in Take Offline: " & ex.ToString)
            DMFUtilities.DMFMessageBox.ShowError()
        Finally
            e.Handled = True
        End Try
    End Sub

    ''' <summary>
    ''' Prints only the item currently shown in the preview panel, and only if both the panel and
    ''' the item exist.
    ''' </summary>
    Private Async Function HandlePrintPreviewItem(ByVal sender As Object, e As RoutedEventArgs) As Task
        If Not IsNothing(SharePointFileList.PreviewPanel) AndAlso Not IsNothing(SharePointFileList.PreviewPanel.CurrentItem) Then
            Await PrintItems.PrintAsync(New List(Of FileListItem) From {SharePointFileList.PreviewPanel.CurrentItem})
        End If
    End Function

    ''' <summary>
    ''' Opens for editing; the read-only variant below differs only in the flag. Exceptions are
    ''' logged because no caller awaits this Async Sub.
    ''' </summary>
    Private Async Sub HandleFilesOpen(ByVal sender As Object, e As RoutedEventArgs)
        Try
            Await HandleFilesOpen(sender, e, False, DirectCast(e.OriginalSource, List(Of FileListItem)))
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub

    Private Async Sub HandleFilesOpenReadOnly(ByVal sender As Object, e As RoutedEventArgs)
        Try
            Await HandleFilesOpen(sender, e, True, DirectCast(e.OriginalSource, List(Of FileListItem)))
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The target URL comes from OriginalSource as a String. A request from the preview list marks
    ''' the file list as visible. In Search or Home mode, the tree first tries a non-browse
    ''' navigation and falls back to NavigateTreeView if that fails; other modes navigate straight
    ''' to the URL. Failures are traced at information level only.
    ''' </summary>
    Private Async Function HandleNavigateToUrlAsync(ByVal sender As Object, e As RoutedEventArgs) As Task
        Dim url = TryCast(e.OriginalSource, String)

        Try
            Dim treeView = DMFOutlook.AddinModule.Current.GetDmfTreeView()
            If TypeOf sender Is FileListWithPreview Then
                treeView.IsFileListFromOutlookVisible = True
            End If

            If DMFOutlook.AddinModule.Current.GetDmfTreeView().CurrentMode = TreeMode.Search OrElse DMFOutlook.AddinModule.Current.GetDmfTreeView().CurrentMode = TreeMode.Home Then
                Dim success = Await treeView.TryNavigateToPathInNonBrowseModeAsync(url)
                If Not success Then
                    DMFOutlook.AddinModule.Current.NavigateTreeView(url, False)
                End If
            Else
                Await treeView.NavigateToUrlAsync(url, False, False, True, False)
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteInformation($"Failed to navigate to '{url}': {ex}")
        End Try
    End Function

    ''' <summary>
    ''' Opens the given items. A single folder or document set is opened in place: an
    ''' IsOneNoteNotebook item is opened directly, and anything else raises FolderNavigation on the
    ''' module's file list. Otherwise all items go through one of two loops, chosen by whether any
    ''' item is a .msg or .eml file; validItems only picks the loop, and both loops process every
    ''' item. A Nothing list fails in the extension loop, outside the Try blocks, and the exception
    ''' reaches the caller.
    ''' </summary>
    Private Async Function HandleFilesOpen(ByVal sender As Object, e As RoutedEventArgs, openreadonly As Boolean, items As List(Of FileListItem)) As Task

        Dim folderUrl As String = String.Empty
        Dim folderCount As Integer = 0
        DMFApplication.Current.EnsureSynchronizationContext()

        If items IsNot Nothing AndAlso items.Count = 1 AndAlso TypeOf items(0) Is SPFileItem AndAlso (DirectCast(items(0), SPFileItem).IsDocSet OrElse DirectCast(items(0), SPFileItem).IsFolder) Then
            Dim folderItem = DirectCast(items(0), SPFileItem)
            If folderItem.IsOneNoteNotebook Then
                Await folderItem.OpenAsync()
            Else
                Dim route = New RoutedEventArgs(FileList.FolderNavigation, items(0))
                Dim view As FileList = DMFOutlook.AddinModule.Current.GetFileList()
                view.RaiseEvent(route)
            End If
        Else
            Dim validItems As New List(Of FileListItem)

            ' The extension check ignores case, so REPORT.MSG counts as mail.
            For Each item As FileListItem In items

                If System.IO.Path.GetExtension(item.FileName).ToLowerInvariant() = ".msg" OrElse System.IO.Path.GetExtension(item.FileName).ToLowerInvariant() = ".eml" Then
                    validItems.Add(item)
                End If
            Next

            If validItems.Any() Then
                Try
                    Dim documentids As New List(Of Guid)
                    Dim virtualFolderItems As List(Of FileListItem) = New List(Of FileListItem)()
                    ' Each entry is first replaced by its real item when it is a RecentFileItem
                    ' wrapper, then passed with folderUrl to the actual-or-linked lookup. entity
                    ' keeps folderUrl's value from before the lookup, and every path except the
                    ' folder-counting one puts it back.
                    For Each spitem In items

                        Dim actualItem As FileListItem = Nothing
                        Dim recentItem = TryCast(spitem, RecentFileItem)
                        If recentItem IsNot Nothing Then
                            actualItem = recentItem.ActualItem
                        End If

                        Dim item = If(actualItem IsNot Nothing, actualItem, spitem)

                        ' UniqueID must parse as a Guid. Otherwise the FormatException ends the
                        ' whole open in the Catch below, and nothing is opened.
                        documentids.Add(New Guid(item.UniqueID))
                        Dim entity As Object = folderUrl
                        Dim linkedItem = FilePropertiesHelper.GetActualOrLinkedFileListItem(item, folderUrl)

                        ' The first item after whose lookup folderUrl holds a non-empty URL
                        ' without an extension on a known server counts as a folder, and that URL
                        ' is kept. Every other case restores folderUrl and queues the linked item
                        ' to open. Example: a URL ending in /Shared on a registered server sets
                        ' folderCount to 1, while a URL ending in .docx fails the HasExtension
                        ' test and the item is queued.
                        If folderCount = 0 AndAlso Not String.IsNullOrEmpty(folderUrl) AndAlso Not System.IO.Path.HasExtension(folderUrl) Then

                            If Not IsNothing(DMFUtilities.ServerCollection.Current(item.WebAppURL)) Then
                                folderCount += 1
                            Else
                                folderUrl = entity
                                virtualFolderItems.Add(linkedItem)
                            End If
                        Else
                            folderUrl = entity
                            virtualFolderItems.Add(linkedItem)
                        End If
                    Next
                    ' A folderCount above zero means a folder was found: the tree switches to
                    ' Browse mode if needed and navigates to it. Queued files are opened
                    ' afterwards in either case.
                    If Not folderCount <= 0 AndAlso Not String.IsNullOrEmpty(folderUrl) Then
                        If DMFOutlook.AddinModule.Current.GetDmfTreeView().CurrentMode <> TreeMode.Browse Then
                            DMFOutlook.AddinModule.Current.GetDmfTreeView().SetMode(TreeMode.Browse)
                        End If

                        Await DMFOutlook.AddinModule.Current.GetDmfTreeView().NavigateToUrlAsync(folderUrl, False, False, True, False)
                    End If

                    ' A host major version starting with 14 takes the download-and-start path; any
                    ' other version opens items through Utilities.OpenFileAsync.
                    If DMFUtilities.DMFStringProcessing.GetMajorVersion(Me.AddinModule.CurrentInstance.HostApplication.Version).StartsWith("14") Then
                        For Each item In virtualFolderItems
                            Dim capturedItem = item
                            ' Each item runs on the dispatcher, and Wait holds the loop until that
                            ' item finishes, so items open one at a time. The previous temp copy
                            ' loses its read-only flag and is deleted, the file is downloaded
                            ' synchronously into the temp directory, marked read-only when
                            ' requested, started through the shell and recorded as a recent file.
                            ' Example: an earlier read-only copy with the same name is unflagged
                            ' and deleted before the new download.
                            WPFExtensions.Utilities.DispatcherUtility.BeginInvoke(Sub()
                                                                                      Try
                                                                                          Dim previousFile As New FileInfo(System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName))
                                                                                          If previousFile.Exists Then
                                                                                              previousFile.IsReadOnly = False
                                                                                              previousFile.Delete()
                                                                                          End If
                                                                                      Catch ex As Exception
                                                                                          DMFUtilities.Trace.WriteWarning("Failed to delete previously downloaded file.")
                                                                                      End Try

                                                                                      Dim openUrl As Action(Of ServiceTypes.ServiceContracts.ILocalDMFServiceNoCallBack) = Sub(proxy As ServiceTypes.ServiceContracts.ILocalDMFServiceNoCallBack)
                                                                                                                                                                               ' The item's UniqueID must parse as a Guid for this
                                                                                                                                                                               ' download call.
                                                                                                                                                                               proxy.DownloadFileSync(capturedItem.FullFilePath, System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName), New Guid(capturedItem.UniqueID))
                                                                                                                                                                           End Sub
                                                                                      LocalServiceClient.LocalServiceNoCallback.RunOnChannel(openUrl)

                                                                                      If openreadonly Then
                                                                                          Try
                                                                                              Dim fp As New FileInfo(System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName))
                                                                                              fp.IsReadOnly = openreadonly
                                                                                          Catch ex As Exception
                                                                                              DMFUtilities.Trace.WriteWarning("Failed to set read only flag on downloaded file.")
                                                                                          End Try
                                                                                      End If

                                                                                      System.Diagnostics.Process.Start(System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName))

                                                                                      RecentFileHelper.AddRecentFile(New RecentFileItem(capturedItem, AccessTypes.Available, Nothing))

                                                                                  End Sub).Wait()
                        Next
                    Else
                        Dim localitems As List(Of FileListItem) = virtualFolderItems
                        ' Parallel.ForEach only posts each open to the dispatcher, and the opens
                        ' are not awaited here, so their failures do not reach this Catch;
                        ' openreadonly is not used on this path.
                        Parallel.ForEach(localitems, Sub(item)
                                                         WPFExtensions.Utilities.DispatcherUtility.BeginInvoke(Sub()
                                                                                                                   Utilities.OpenFileAsync(item)
                                                                                                               End Sub)
                                                     End Sub)
                    End If
                Catch ex As Exception
                    DMFUtilities.Trace.WriteError(ex)
                    DMFUtilities.DMFMessageBox.ShowError()
                End Try
            Else
                ' Non-mail branch: the same steps as above, except that the known-server test uses
                ' the linked item's WebAppURL instead of the resolved item's.
                Try
                    Dim documentids As New List(Of Guid)
                    Dim virtualFolderItems As List(Of FileListItem) = New List(Of FileListItem)()
                    For Each spitem In items

                        Dim actualItem As FileListItem = Nothing
                        Dim recentItem = TryCast(spitem, RecentFileItem)
                        If recentItem IsNot Nothing Then
                            actualItem = recentItem.ActualItem
                        End If

                        Dim item = If(actualItem IsNot Nothing, actualItem, spitem)

                        documentids.Add(New Guid(item.UniqueID))
                        Dim entity As Object = folderUrl
                        Dim linkedItem = FilePropertiesHelper.GetActualOrLinkedFileListItem(item, folderUrl)

                        If folderCount = 0 AndAlso Not String.IsNullOrEmpty(folderUrl) AndAlso Not System.IO.Path.HasExtension(folderUrl) Then

                            If Not IsNothing(DMFUtilities.ServerCollection.Current(linkedItem.WebAppURL)) Then
                                folderCount += 1
                            Else
                                folderUrl = entity
                                virtualFolderItems.Add(linkedItem)
                            End If
                        Else
                            folderUrl = entity
                            virtualFolderItems.Add(linkedItem)
                        End If
                    Next
                    If Not folderCount <= 0 AndAlso Not String.IsNullOrEmpty(folderUrl) Then
                        If DMFOutlook.AddinModule.Current.GetDmfTreeView().CurrentMode <> TreeMode.Browse Then
                            DMFOutlook.AddinModule.Current.GetDmfTreeView().SetMode(TreeMode.Browse)
                        End If

                        Await DMFOutlook.AddinModule.Current.GetDmfTreeView().NavigateToUrlAsync(folderUrl, False, False, True, False)
                    End If

                    ' Same split by host version as in the mail branch.
                    If DMFUtilities.DMFStringProcessing.GetMajorVersion(Me.AddinModule.CurrentInstance.HostApplication.Version).StartsWith("14") Then
                        For Each item In virtualFolderItems
                            Dim capturedItem = item
                            WPFExtensions.Utilities.DispatcherUtility.BeginInvoke(Sub()
                                                                                      Try
                                                                                          Dim previousFile As New FileInfo(System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName))
                                                                                          If previousFile.Exists Then
                                                                                              previousFile.IsReadOnly = False
                                                                                              previousFile.Delete()
                                                                                          End If
                                                                                      Catch ex As Exception
                                                                                          DMFUtilities.Trace.WriteWarning("Failed to delete previously downloaded file.")
                                                                                      End Try

                                                                                      Dim openUrl As Action(Of ServiceTypes.ServiceContracts.ILocalDMFServiceNoCallBack) = Sub(proxy As ServiceTypes.ServiceContracts.ILocalDMFServiceNoCallBack)
                                                                                                                                                                               proxy.DownloadFileSync(capturedItem.FullFilePath, System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName), New Guid(capturedItem.UniqueID))
                                                                                                                                                                           End Sub
                                                                                      LocalServiceClient.LocalServiceNoCallback.RunOnChannel(openUrl)

                                                                                      If openreadonly Then
                                                                                          Try
                                                                                              Dim fp As New FileInfo(System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName))
                                                                                              fp.IsReadOnly = openreadonly
                                                                                          Catch ex As Exception
                                                                                              DMFUtilities.Trace.WriteWarning("Failed to set read only flag on downloaded file.")
                                                                                          End Try
                                                                                      End If

                                                                                      System.Diagnostics.Process.Start(System.IO.Path.Combine(DMFUtilities.FileHelper.TempDownloadDirectory, capturedItem.FileName))

                                                                                      RecentFileHelper.AddRecentFile(New RecentFileItem(capturedItem, AccessTypes.Available, Nothing))

                                                                                  End Sub).Wait()
                        Next
                    Else
                        Dim localitems As List(Of FileListItem) = virtualFolderItems
                        Parallel.ForEach(localitems, Sub(item)
                                                         WPFExtensions.Utilities.DispatcherUtility.BeginInvoke(Sub()
                                                                                                                   Utilities.OpenFileAsync(item)
                                                                                                               End Sub)
                                                     End Sub)
                    End If
                Catch ex As Exception
                    DMFUtilities.Trace.WriteError(ex)
                    DMFUtilities.DMFMessageBox.ShowError()
                End Try
            End If

        End If
    End Function


    ''' <summary>
    ''' Handles FolderNavigation from the list. Without an SPFileItem source, it only refreshes the
    ''' current tree node. Otherwise the tree navigates to the matching child of its selection,
    ''' using the container path for a file and the item's own path for a folder, and the result is
    ''' used to build an SPListFilter for that location. Errors, including a Nothing tree item, are
    ''' logged.
    ''' </summary>
    Private Async Sub HandleFolderNavigation(ByVal sender As Object, e As RoutedEventArgs)

        Try
            Dim spFileItem As Types.SPFileItem = TryCast(e.OriginalSource, Types.SPFileItem)
            If spFileItem Is Nothing Then
                Await DMFOutlook.AddinModule.Current.GetDmfTreeView().RefreshThisNode()
                Return
            End If

            Dim item = Await DMFOutlook.AddinModule.Current.GetDmfTreeView().NavigateToChildOfSelectedItemAsync(If(spFileItem.IsFile, spFileItem.ContainerPath, spFileItem.FullFilePath))
            Dim treeItem As TreeItemVM = item

            Dim treeView As WPFExtensions.TreeView.TreeView = DMFOutlook.AddinModule.Current.GetDmfTreeView()
            If treeView IsNot Nothing Then
                ' OrElse keeps the flag True once it is set; it turns True only when the reached
                ' item supports web or plain navigation.
                treeView.IsFileListFromOutlookVisible = treeView.IsFileListFromOutlookVisible OrElse (treeItem.SupportsWebNavigation OrElse treeItem.SupportsNavigation)
            End If

            Dim folderVM = TryCast(treeItem, FolderVM)
            Dim fileListItem = DirectCast(e.OriginalSource, FileListItem)
            ' When the tree did not return a FolderVM but the source is an SPFolderItem, a
            ' FolderVM is built from its site path and server-relative URL, with the site path as
            ' WebUrl if none was derived.
            If IsNothing(folderVM) AndAlso TypeOf fileListItem Is SPFolderItem Then
                Dim spFolder As SPFolderItem = TryCast(fileListItem, SPFolderItem)
                folderVM = New FolderVM(spFolder.SitePath, DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(spFolder.FullFilePath))
                If String.IsNullOrWhiteSpace(folderVM.WebUrl) Then
                    folderVM.WebUrl = CType(fileListItem, SPFolderItem).SitePath
                End If
            End If

            Dim filter As SPListFilter = Nothing
            If folderVM Is Nothing Then
                ' Without a folder model, the filter comes from the sender's first selected item
                ' and the current filter's web app URL; this needs the sender to be a
                ' FileListWithPreview with a selection.
                filter = New SPListFilter(CType(sender, WPFExtensions.FileListWithPreview).FileList.SelectedItems.Item(0).FullFilePath, CType(sender, WPFExtensions.FileListWithPreview).FileList.ItemData.CurrentItemFilter.WebAppUrl, CType(sender, WPFExtensions.FileListWithPreview).FileList.SelectedItems.Item(0).SitePath)
            Else
                filter = New SPListFilter(folderVM)
            End If

            ' The page size comes from settings. With sticky views enabled, the stored Outlook
            ' view takes precedence over the folder's default view; with neither, the view stays
            ' Nothing. Sorting is ascending.
            filter.PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value

            Dim view As String = Nothing
            If DMFUtilities.DMFSettings.Current.EnableStickyViews.Value Then
                view = DMFUtilities.DMFSettings.Current.OutlookView.Value
            ElseIf Not IsNothing(folderVM) Then
                view = folderVM.DefaultView
            End If

            filter.ViewName = view
            filter.SortAscending = True

            e.Handled = True

        Catch ex As Exception

            DMFUtilities.Trace.WriteError("Folder navigation: " + ex.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' Double-click opens the one clicked item for editing through the same path as the Open
    ''' command.
    ''' </summary>
    Private Async Sub FileList_MouseDoubleClick(sender As Object, e As RoutedEventArgs)
        Dim items As New List(Of FileListItem)
        items.Add(DirectCast(e.OriginalSource, FileListItem))
        Await HandleFilesOpen(sender, e, False, items)
    End Sub

    ''' <summary>
    ''' FolderUpdated only refreshes the selected tree node.
    ''' </summary>
    Private Async Sub HandleFolderUpdate()
        Await DMFOutlook.AddinModule.Current.GetDmfTreeView().RefreshThisNode()
    End Sub

    ''' <summary>
    ''' Move-to is delegated to the Outlook pane, which is DirectCast to OutlookPane.
    ''' </summary>
    Private Async Sub MoveToExecuted(sender As Object, e As RoutedEventArgs)
        Await DirectCast(DMFOutlook.AddinModule.Current.GetOutlookPane(), OutlookPane).MoveToExecuted(sender, e)
    End Sub


#End Region


#End Region


End Class
End Namespace
