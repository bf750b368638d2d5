' Hosts the Outlook-side navigation pane: a tree view, a search panel and a mode selector, plus a
' drop zone for dropping mail and attachments. The Loaded handler wires events and command
' bindings once, starts two polling timers, restores the last used mode and decides whether Search
' mode is offered. SetMode is the single path that keeps the mode selector, tree view, search
' panel and Outlook file list in step. A search request from the panel becomes a filtered
' SharePoint folder shown in the active Outlook explorer. Drops go either to extension handlers
' imported through MEF or, failing those, through an attachment-save and upload flow or a
' message-save flow. DPI changes are applied through DpiHelper when monitor-DPI rendering is
' supported.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports RallaVik.DMF.WPFExtensions.Interfaces
Imports RallaVik.DMF.WPFExtensions.Utilities
Imports RallaVik.DMF.WPFExtensions.Models
Imports RallaVik.DMF.WPFExtensions.SimpleMvvmToolkit
Imports RallaVik.DMF.WPFExtensions.Extensions
Imports RallaVik.DMF.Extensibility.Email
Imports System.Windows.Markup
Imports System.Windows.Media
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Search
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.Types
Imports DMFUtilities

Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.WPFExtensions.Windows
Imports RallaVik.DMF.WPFExtensions.Commands
Imports RallaVik.DMF.WPFExtensions.Controls.ModeSelector
Imports TaskDialog
Imports System.Diagnostics

Namespace Outlook
''' <summary>
''' User control placed in Outlook; it owns no data itself and drives the shared tree view, search
''' panel and the add-in's file list through AddinModule.Current.
''' </summary>
Public Class OutlookTabs
    Inherits UserControl
    Implements IDpiAware, INotifyPropertyChanged

    ''' <summary>
    ''' Polls every 500 ms after Loaded until the tree view reports ready. It is disposed and set to
    ''' Nothing once ready, so a later Loaded creates a fresh one.
    ''' </summary>
    Private favouritesAndRecentsTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Polls every 3000 ms to decide IsDropZoneEnabled. It stops for good once supported drop zone
    ''' handlers exist, and a later Loaded restarts it.
    ''' </summary>
    Private isTrackingEnabledTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Loaded can be raised more than once, for example when the control is re-parented. This flag
    ''' keeps events and command bindings from being attached twice.
    ''' </summary>
    Private areLoadHandlersAttached As Boolean = False

#Region "Members"


#End Region

    ''' <summary>
    ''' Dependency property so XAML can bind the drop zone's state. Only the tracking timer tick
    ''' writes it.
    ''' </summary>
    Public Shared ReadOnly IsDropZoneEnabledProperty As DependencyProperty = DependencyProperty.Register("IsDropZoneEnabled", GetType(Boolean), GetType(OutlookTabs))
    ''' <summary>
    ''' Mirrors DMFTreeView.CheckReady for binding. It is updated by the favourites-and-recents
    ''' timer.
    ''' </summary>
    Public Shared ReadOnly CheckReadyProperty As DependencyProperty = DependencyProperty.Register("CheckReady", GetType(Boolean), GetType(OutlookTabs))
    ''' <summary>
    ''' Read from settings once, when the control is constructed. SetSearchMode overrides it only
    ''' for the length of one SetMode call.
    ''' </summary>
    Public ExecuteLastSearchOnModeSwitch As Boolean = DMFSettings.Current.ShowLastSearchResults.Value
    ''' <summary>
    ''' Backing field filled by MEF when SatisfyImportsOnce runs in the constructor. Each Lazy
    ''' carries metadata, so a handler is created only when a filter asks for its value.
    ''' </summary>
    Private _DropZoneHandlers As IEnumerable(Of Lazy(Of IDropZoneHandler, IDictionary(Of String, Object)))
    <ImportMany(RequiredCreationPolicy:=CreationPolicy.Shared)>
    Public Property DropZoneHandlers As IEnumerable(Of Lazy(Of IDropZoneHandler, IDictionary(Of String, Object)))
        Get
            Return _DropZoneHandlers
        End Get
        Set

            _DropZoneHandlers = Value
        End Set
    End Property

#Region "Constructor"

    ''' <summary>
    ''' SkipToAppNext makes resource and inheritance lookup skip the host's ancestors and continue
    ''' at application level. SatisfyImportsOnce runs after InitializeComponent, so DropZoneHandlers
    ''' is populated before Loaded can use it.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        Me.InheritanceBehavior = InheritanceBehavior.SkipToAppNext
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.            
        ExtensibilityUtility.SatisfyImportsOnce(Me)

    End Sub

#End Region

#Region "State"


    ''' <summary>
    '''     Expose an UnbufferedLazy Collection of Valid Dropzone Handlers Provided by the UI Extension.
    ''' </summary>
    ''' <remarks>
    '''     If the UI Extension does not support IDropZoneHandler, this value will be set to Null.
    '''     We use an UnbufferedLazy Collection so that only those handlers that can support
    '''     the ContentType are instantiated. It is possible that not all handlers will be
    '''     instantiated, meaning Side-Effects will not occur. For this reason, all
    '''     IDropZoneHandler implementations should be light-weight and without significant
    '''     Side-Effect and should perform their work in the OnDrop implementation.
    ''' </remarks>
    Private ReadOnly Property SupportedDropZoneHandlers As IEnumerable(Of IDropZoneHandler)
        Get
            Return ExtensibilityUtility.GetSupportedImports(Of IDropZoneHandler)(Me.DropZoneHandlers)
        End Get
    End Property

    ''' <summary>
    ''' Fills the mode selector with its modes. Loaded calls it before SetMode and
    ''' ShowMode/HideMode, which act on those modes.
    ''' </summary>
    Private Sub LoadState()


        OutlookModeSelector.LoadModes()

    End Sub


#End Region

    ''' <summary>
    ''' Raised as a routed event by the tree view when its servers change. It refreshes the search
    ''' panel's server list, which Loaded reads to choose the start mode and Search visibility.
    ''' </summary>
    Private Sub ServerCollectionChanged(sender As Object, e As RoutedEventArgs)
        ServerUtils.UpdateSearchServersCollection(DMFSearchPanel.SearchServers)
    End Sub

#Region "Event Handlers"

    ''' <summary>
    ''' Tree shortcuts are active only while the pointer is over the tree; MouseLeave turns them off
    ''' again.
    ''' </summary>
    Public Sub TreeView_MouseEnter(sender As Object, e As System.Windows.RoutedEventArgs)

        AddinModule.Current.EnableTreeViewShortcuts()

    End Sub

    Public Sub TreeView_MouseLeave(sender As Object, e As System.Windows.RoutedEventArgs)

        AddinModule.Current.DisableTreeViewShortcuts()

    End Sub

    ''' <summary>
    ''' Set to True at the end of Loaded; no code in this control sets it back.
    ''' </summary>
    Public Property IsControlLoaded As Boolean = False

    ''' <summary>
    ''' Fetches the host application on every call rather than caching it. SearchHandler releases
    ''' the COM objects it obtains through this.
    ''' </summary>
    Private Function OutlookApp() As Microsoft.Office.Interop.Outlook.Application
        Return DirectCast(AddinExpress.MSO.ADXAddinModule.CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application)
    End Function

    ''' <summary>
    ''' Setup runs in a fixed order: one-time wiring, restarting the timers, loading the modes,
    ''' choosing the start mode, deciding Search visibility, then DPI setup and command
    ''' subscription.
    ''' </summary>
    Private Sub OutlookTabs_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not areLoadHandlersAttached Then
            areLoadHandlersAttached = True
            ' The search panel's search event delivers the new SearchMask in NewValue, which
            ' SearchHandler turns into an Outlook folder view.
            AddHandler DMFSearchPanel.SearchPanel_Search, AddressOf SearchHandler

            Dim DMFTreeViewControlTreeView As RallaVik.DMF.WPFExtensions.TreeView.TreeView = DMFTreeView
            AddHandler DMFTreeViewControlTreeView.MouseEnter, AddressOf TreeView_MouseEnter
            AddHandler DMFTreeViewControlTreeView.MouseLeave, AddressOf TreeView_MouseLeave

            ' The tracking status label acts as the drop zone. DragOver decides which drags it
            ' accepts, and Drop does the work.
            AddHandler lblTrackingTagStatus.DragOver, AddressOf dropZone_DragOver
            AddHandler lblTrackingTagStatus.Drop, AddressOf dropZone_Drop
            Me.DMFTreeView.AddHandler(RallaVik.DMF.WPFExtensions.TreeView.TreeView.ServerCollectionChanged, New RoutedEventHandler(AddressOf ServerCollectionChanged))

            ' Ribbon mode commands route through these bindings to SetMode, so ribbon clicks and
            ' the restored start mode follow the same path.
            Dim bindingBrowseMode As New CommandBinding()
            bindingBrowseMode.Command = RallaVik.DMF.WPFExtensions.Commands.RibbonCommands.BrowseMode

            AddHandler bindingBrowseMode.Executed, AddressOf BrowseModeBinding_Executed
            CommandBindings.Add(bindingBrowseMode)

            Dim bindingFavoritesMode As New CommandBinding()
            bindingFavoritesMode.Command = RallaVik.DMF.WPFExtensions.Commands.RibbonCommands.FavoritesMode

            AddHandler bindingFavoritesMode.Executed, AddressOf FavoritesModeBinding_Executed
            CommandBindings.Add(bindingFavoritesMode)

            Dim bindingRecentMode As New CommandBinding()
            bindingRecentMode.Command = RallaVik.DMF.WPFExtensions.Commands.RibbonCommands.RecentMode

            AddHandler bindingRecentMode.Executed, AddressOf RecentModeBinding_Executed
            CommandBindings.Add(bindingRecentMode)

            Dim bindingSearchMode As New CommandBinding()
            bindingSearchMode.Command = RallaVik.DMF.WPFExtensions.Commands.RibbonCommands.SearchMode

            AddHandler bindingSearchMode.Executed, AddressOf SearchModeBinding_Executed
            CommandBindings.Add(bindingSearchMode)

            ' ShowMask has a CanExecute that limits it to right-clicked saved searches.
            Dim bindingShowMask As New CommandBinding()

            AddHandler bindingShowMask.Executed, AddressOf ShowSearchMaskBinding_Executed
            AddHandler bindingShowMask.CanExecute, AddressOf ShowSearchMaskBinding_CanExecute
            bindingShowMask.Command = TreeCommands.ShowMask
            CommandBindings.Add(bindingShowMask)
        End If

        ' Created lazily because the tick handler disposes the timer and clears the field once the
        ' tree is ready.
        If favouritesAndRecentsTimer Is Nothing Then
            favouritesAndRecentsTimer = New System.Windows.Forms.Timer
            favouritesAndRecentsTimer.Interval = 500
            AddHandler favouritesAndRecentsTimer.Tick, AddressOf favouritesAndRecentsTimer_Tick
        End If

        'start timer        
        favouritesAndRecentsTimer.Stop()
        ' Stop before Start resets the interval, so a repeated Loaded does not leave an early tick
        ' pending.
        favouritesAndRecentsTimer.Start()

        If isTrackingEnabledTimer Is Nothing Then
            isTrackingEnabledTimer = New System.Windows.Forms.Timer
            isTrackingEnabledTimer.Interval = 3000
            AddHandler isTrackingEnabledTimer.Tick, AddressOf isTrackingEnabledTimer_Tick
        End If

        'start timer isTrackingEnabledTimer
        isTrackingEnabledTimer.Stop()
        isTrackingEnabledTimer.Start()

        ' The loading status text stays on screen until the timer tick finds the tree ready and
        ' collapses it.
        FavouritesRecentsStatus.Text = DMFLanguageCentre._LoadFavouritesAndRecentFilesStatus()


        LoadState()

        ' Select Case True runs the first case that is True. DefaultLastModeToFavourites overrides
        ' any saved mode. Otherwise LastMode picks the mode, and unknown values fall back to
        ' Browse.
        Select Case True
            Case DMFSettings.Current.DefaultLastModeToFavourites.Value
                SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Favorites)
            Case Else
                Select Case True
                    ' Checked before the plain Search case, so a saved mode of Search with zero
                    ' search servers opens Browse. The later Search case is reached only when
                    ' servers exist.
                    Case DMFSettings.Current.LastMode.Value = RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Browse.ToString OrElse (DMFSettings.Current.LastMode.Value = RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Search.ToString AndAlso DMFSearchPanel.SearchServers.Count = 0)
                        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Browse)
                    Case DMFSettings.Current.LastMode.Value = RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Favorites.ToString
                        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Favorites)
                    Case DMFSettings.Current.LastMode.Value = RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Recent.ToString
                        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Recent)
                    Case DMFSettings.Current.LastMode.Value = RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Search.ToString
                        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)
                    Case Else
                        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Browse)
                End Select
        End Select

        ' Runs after SetMode. With no servers in the panel, Search is offered only if the global
        ' ServerCollection has at least one server flagged for search; otherwise the mode is
        ' hidden.
        If (DMFSearchPanel.SearchServers.Count <= 0) Then
            If Not IsNothing(ServerCollection.Current) AndAlso Not IsNothing(ServerCollection.Current.GetServers) AndAlso ServerCollection.Current.GetServers.Any(Function(s) s.search) Then

                OutlookModeSelector.ShowMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)
            Else
                OutlookModeSelector.HideMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)

            End If
        Else
            OutlookModeSelector.ShowMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)
        End If

        InitDpi()

        IsControlLoaded = True

        ' Remote commands from the local service reach this control through OnCommandExecuted.
        ' ModeSelector_Unloaded removes the subscription.
        AddHandler ServiceProxy.ServiceEvents.LocalService.CommandExecuted, AddressOf OnCommandExecuted

        'Ensure the Mapi Favorites are synced with the centralized Favorites location every time the Outlook tab is selected
        FavouriteUtils.SyncOutlookMapiFavorites()

    End Sub

    ''' <summary>
    '''     Wait for TreeView Load.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub favouritesAndRecentsTimer_Tick(sender As Object, e As EventArgs)

        'stop timer   
        If (favouritesAndRecentsTimer IsNot Nothing) Then
            ' Stopped first so no second tick arrives while readiness is being checked. If the
            ' tree is not ready, the timer is started again, giving a 500 ms poll.
            favouritesAndRecentsTimer.Stop()

            'Get connectivity status
            CheckReady = DMFTreeView.CheckReady

            ' When ready, the tree, search panel and mode selector are enabled and shown, and the
            ' status text is collapsed. The timer is disposed, and the null check above covers any
            ' tick that still arrives.
            If CheckReady Then
                DMFTreeViewControl.IsEnabled = True
                DMFSearchPanelControl.IsEnabled = True
                OutlookModeSelector.Visibility = Visibility.Visible
                FavouritesRecentsStatus.Visibility = Visibility.Collapsed
                favouritesAndRecentsTimer.Dispose()
                favouritesAndRecentsTimer = Nothing
            Else
                DMFTreeViewControl.IsEnabled = False
                DMFSearchPanelControl.IsEnabled = False
                OutlookModeSelector.Visibility = Visibility.Collapsed

                ' While not ready, the status text stays visible but disabled, and the interactive
                ' parts remain disabled or collapsed.
                FavouritesRecentsStatus.IsEnabled = False

                'start timer     
                favouritesAndRecentsTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Timer to handle isTrackingEnabledTimer_Tick
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>

    Private Sub isTrackingEnabledTimer_Tick(sender As Object, e As EventArgs)

        'stop timer   
        isTrackingEnabledTimer.Stop()

        'Check if Dropzone Adapter is Enabled
        Try
            ' Assigned inside the RunOnChannel lambda below, so the closure carries the service
            ' result out of the proxy call.
            Dim locationValue = String.Empty
            ' The null-conditional yields Nothing when no handler list exists, and VB's If treats
            ' that as False. The Return inside Try skips the restart at the end, so polling stops
            ' once extension handlers are present.
            If SupportedDropZoneHandlers?.Any() Then
                IsDropZoneEnabled = True
                Return
            Else
                ' Without extension handlers, the drop zone is enabled only if the local service
                ' returns a non-empty server URL. An empty or Nothing URL disables it.
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) locationValue = proxy.GetPEFServerUrl())
                If Not String.IsNullOrEmpty(locationValue) Then
                    IsDropZoneEnabled = True
                Else
                    IsDropZoneEnabled = False
                End If
            End If
        Catch ex As Exception
            ' Any failure, including one from the service call, disables the drop zone. Polling
            ' continues, so a later tick can re-enable it.
            IsDropZoneEnabled = False
            DMFUtilities.Trace.WriteError(ex.ToString)
        End Try


        'start timer 
        isTrackingEnabledTimer.Start()
    End Sub


    ''' <summary>
    ''' Enabled only for a right-clicked SearchVM. ShowSearchMaskBinding_Executed repeats the same
    ''' checks because the item can change between CanExecute and execution.
    ''' </summary>
    Private Sub ShowSearchMaskBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim treeItemVM As TreeItemVM = Nothing
        e.CanExecute = DMFTreeView.TryGetRightClickItem(treeItemVM) AndAlso TypeOf treeItemVM Is SearchVM
    End Sub

    ''' <summary>
    ''' Localised caption for the drop zone, bound from XAML.
    ''' </summary>
    Public ReadOnly Property PEFDropboxLabel As String
        Get
            Return DMFLanguageCentre._DragFilesHere()
        End Get
    End Property

    Public Property IsDropZoneEnabled As Boolean
        Get
            Return CBool(GetValue(IsDropZoneEnabledProperty))
        End Get
        Set
            SetValue(IsDropZoneEnabledProperty, value)
        End Set
    End Property

    Public Property CheckReady As Boolean
        Get
            Return CBool(GetValue(CheckReadyProperty))
        End Get
        Set
            SetValue(CheckReadyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Exposes the named XAML tree control under the type the rest of this control works with.
    ''' </summary>
    Public ReadOnly Property DMFTreeView As RallaVik.DMF.WPFExtensions.TreeView.TreeView
        Get
            Return DMFTreeViewControl
        End Get
    End Property

    ''' <summary>
    ''' Exposes the named XAML search panel control.
    ''' </summary>
    Public ReadOnly Property DMFSearchPanel As SearchPanel
        Get
            Return DMFSearchPanelControl
        End Get
    End Property

    ''' <summary>
    ''' Only the Browse binding adds its own Try. SetMode already catches and logs exceptions inside
    ''' itself.
    ''' </summary>
    Private Sub BrowseModeBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Try
            SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Browse)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Failed to set tree mode. " & ex.ToString)
        End Try


    End Sub

    Private Sub FavoritesModeBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Favorites)
    End Sub

    Private Sub RecentModeBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Recent)
    End Sub

    Private Sub SearchModeBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)
    End Sub

    ''' <summary>
    ''' File mode is treated as Browse. PreviousMode is recorded before the switch. The target URL
    ''' is computed before FileList.Clear because GetModeSwitchTargetUrl reads the file list's
    ''' current filter and selection, and clearing first could lose them. A non-Nothing
    ''' navigateToUrl, including an empty string, takes precedence over the computed target.
    ''' </summary>
    Public Sub SetMode(mode As RallaVik.DMF.WPFExtensions.Windows.ViewMode, Optional navigateToUrl As String = Nothing, Optional enforceNavigateToLocation As Boolean = False)

        Try
            If mode = RallaVik.DMF.WPFExtensions.Windows.ViewMode.File Then
                mode = RallaVik.DMF.WPFExtensions.Windows.ViewMode.Browse
            End If


            'This applies whether or not Tab or File view is selected
            DMFTreeView.ClearRightClickItem()
            DMFTreeView.ActiveTreeOwner = RallaVik.DMF.WPFExtensions.TreeView.ActiveTreeOwner.TabView
            DMFTreeView.PreviousMode = DMFTreeView.CurrentMode
            ' Becomes True only when the add-in's file list exists and is loaded. It is stored on
            ' the tree and later gates replaying the last search.
            Dim isFileListFromOutlookVisible = CObj(False)
            Dim FileList = AddinModule.Current.GetFileList
            Dim targetUrl As String = If(navigateToUrl, GetModeSwitchTargetUrl(enforceNavigateToLocation))
            If Not IsNothing(FileList) AndAlso FileList.IsLoaded Then
                isFileListFromOutlookVisible = True
                FileList.Clear()
            End If

            DMFTreeView.IsFileListFromOutlookVisible = isFileListFromOutlookVisible
            DMFTreeView.ActiveTreeOwner = RallaVik.DMF.WPFExtensions.TreeView.ActiveTreeOwner.TabView

            ' Each branch sets the mode selector, toggles tree and search-panel visibility, aligns
            ' FileList.ActiveMode, then sets the tree mode. Only Browse and Favorites pass the
            ' target URL, and only Browse passes enforceNavigateToLocation.
            Select Case mode
                Case RallaVik.DMF.WPFExtensions.Windows.ViewMode.Browse
                    OutlookModeSelector.SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Browse)

                    DMFSearchPanel.Visibility = Visibility.Collapsed
                    DMFTreeView.Visibility = Visibility.Visible
                    If Not IsNothing(FileList) Then
                        FileList.ActiveMode = RallaVik.DMF.WPFExtensions.Windows.ViewMode.Browse
                    End If
                    DMFTreeView.SetMode(RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Browse, targetUrl, False, enforceNavigateToLocation)


                Case RallaVik.DMF.WPFExtensions.Windows.ViewMode.Favorites
                    OutlookModeSelector.SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Favorites)
                    DMFSearchPanel.Visibility = Visibility.Collapsed
                    DMFTreeView.Visibility = Visibility.Visible
                    If Not IsNothing(FileList) Then
                        FileList.ActiveMode = RallaVik.DMF.WPFExtensions.Windows.ViewMode.Favorites
                    End If
                    DMFTreeView.SetMode(RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Favorites, targetUrl)

                Case RallaVik.DMF.WPFExtensions.Windows.ViewMode.Recent
                    OutlookModeSelector.SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Recent)

                    DMFSearchPanel.Visibility = Visibility.Collapsed
                    DMFTreeView.Visibility = Visibility.Visible
                    If Not IsNothing(FileList) Then
                        FileList.ActiveMode = RallaVik.DMF.WPFExtensions.Windows.ViewMode.Recent
                    End If
                    DMFTreeView.SetMode(RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Recent)
                ' In Search mode the tree is hidden but still switched to Search, and the panel is
                ' marked as owned by the tab view before it becomes visible.
                Case RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search
                    OutlookModeSelector.SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)

                    DMFTreeView.Visibility = Visibility.Collapsed


                    DMFTreeView.SetMode(RallaVik.DMF.WPFExtensions.TreeView.TreeMode.Search)
                    If Not FileList Is Nothing Then
                        FileList.ActiveMode = RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search
                    End If

                    DMFSearchPanel.PanelOwner = RallaVik.DMF.WPFExtensions.TreeView.ActiveTreeOwner.TabView


                    DMFSearchPanel.Visibility = Visibility.Visible

                    ' The last used mask is replayed only when the Outlook file list was visible
                    ' and ExecuteLastSearchOnModeSwitch is True.
                    DMFSearchPanel.SetLastUsedMask(DMFTreeView.IsFileListFromOutlookVisible AndAlso ExecuteLastSearchOnModeSwitch)

            End Select
        Catch ex As Exception
            DMFUtilities.Trace.WriteError((ex.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' Returns String.Empty unless the NavigateToLocationOnModeSwitch setting is on or navigation
    ''' is enforced. Sources are tried in order: a selected Web or Site node's Path, the SharePoint
    ''' list filter's location, then the first selected recent file's container. Any exception, such
    ''' as a selected item that is not a RecentFileItem, also yields String.Empty.
    ''' </summary>
    Private Function GetModeSwitchTargetUrl(enforceNavigateToLocation As Boolean) As String
        Dim targetUrl As String
        Dim FileList = AddinModule.Current.GetFileList

        If Not DMFSettings.Current.NavigateToLocationOnModeSwitch.Value AndAlso Not enforceNavigateToLocation Then
            targetUrl = String.Empty
        Else

            Try
                'Use currently selected node in TreeView as target Url for new mode.
                If TypeOf DMFTreeView?.miveRenTreeView?.SelectedItem Is WebVM OrElse TypeOf DMFTreeView?.miveRenTreeView?.SelectedItem Is SiteVM Then
                    targetUrl = CType(DMFTreeView.miveRenTreeView.SelectedItem, TreeItemVM).Path
                ElseIf TypeOf FileList?.ItemData?.CurrentItemFilter Is SPListFilter Then
                    targetUrl = CType(FileList.ItemData.CurrentItemFilter, SPListFilter).LocationUriString
                ElseIf TypeOf FileList?.ItemData?.CurrentItemFilter Is RecentFilesItemFilter AndAlso
                        FileList.SelectedItems IsNot Nothing AndAlso FileList.SelectedItems.Count > 0 Then
                    'For recently accessed files, we expect only one element to get selected (at most)

                    targetUrl = CType(FileList.SelectedItems(0), RecentFileItem).ActualItem.ContainerPath
                Else
                    targetUrl = String.Empty
                End If
            Catch
                targetUrl = String.Empty
            End Try
        End If
        Return targetUrl
    End Function

    ''' <summary>
    ''' Overrides ExecuteLastSearchOnModeSwitch for a single switch to Search. SetMode catches its
    ''' own exceptions, so the saved setting is always restored.
    ''' </summary>
    Public Sub SetSearchMode(executeLastSearch As Boolean)
        Dim currentSetting As Boolean = ExecuteLastSearchOnModeSwitch
        ExecuteLastSearchOnModeSwitch = executeLastSearch
        SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)
        ExecuteLastSearchOnModeSwitch = currentSetting
    End Sub


    ''' <summary>
    ''' Undoes the CommandExecuted subscription made in Loaded.
    ''' </summary>
    Private Sub ModeSelector_Unloaded(sender As Object, e As RoutedEventArgs)

        RemoveHandler ServiceProxy.ServiceEvents.LocalService.CommandExecuted, AddressOf OnCommandExecuted


    End Sub

    ''' <summary>
    ''' Enables Dropping of Email or Dropped files on DropZone
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub dropZone_DragOver(sender As Object, e As DragEventArgs)

        ' Only drags that carry a "FileGroupDescriptor" format are accepted; all others show no
        ' drop effect. Marking the event handled stops it from routing further.
        If Not e.Data.GetDataPresent("FileGroupDescriptor") Then
            e.Effects = DragDropEffects.None
        Else
            'allow drop
            e.Effects = DragDropEffects.All
        End If

        e.Handled = True

    End Sub

#End Region


#Region "Commands"

    ''' <summary>
    ''' Runs through DispatcherUtility.Invoke, so the command acts on this control via the
    ''' dispatcher. Only commands valid for this control in the TreeView category execute.
    ''' </summary>
    Public Sub OnCommandExecuted(send As Object, command As RallaVik.DMF.WPFExtensions.Commands.RemoteCommand)
        DispatcherUtility.Invoke(Sub()
                                     If command.IsContextValid(Me, CommandCategory.TreeView) Then
                                         command.Execute(Me)
                                     End If

                                 End Sub)

    End Sub



#End Region

#Region "INotifyPropertyChanged Members"


    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so CurrentDpiScale raises
    ''' PropertyChanged for itself without a literal string.
    ''' </summary>
    Protected Sub NotifyOnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Indicates whether or not to the visual should support Render For Monitor DPI.
    ''' </summary>
    Private ReadOnly _supportsDpi As Boolean = Utilities.IsRenderForMonitorDpi()
    ''' <summary>
    ''' Title bar footer DPI scale
    ''' </summary>
    Private _currentDpiScale As Double

    ''' <summary>
    ''' A value of zero or less means unset. The first read asks DpiHelper, caches the result and
    ''' raises PropertyChanged, and later reads return the cache. For example, a first read of 1.5
    ''' stays 1.5 until OnDpiChanged stores a new value.
    ''' </summary>
    Public Property CurrentDpiScale As Double Implements IDpiAware.CurrentDpiScale
        Get
            If (_currentDpiScale > 0) Then
                Return _currentDpiScale
            Else
                _currentDpiScale = DpiHelper.GetDpiScaleForElement(Me)
                NotifyOnPropertyChanged()
                Return _currentDpiScale
            End If
        End Get
        Private Set(ByVal value As Double)
            _currentDpiScale = value
            NotifyOnPropertyChanged()
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Returns at once when monitor-DPI rendering is off. Otherwise it reads the scale, sets it as
    ''' the root DPI, and applies a matching uniform layout transform.
    ''' </summary>
    Private Sub InitDpi()
        If Not _supportsDpi Then
            Exit Sub
        End If

        Dim dpiScale = CurrentDpiScale
        ChangeDpi(dpiScale)
        DpiHelper.UpdateLayoutTransform(Me, New DpiScale(dpiScale, dpiScale))
    End Sub

    ''' <summary>
    ''' Applies the same scale on both axes to the root element that VisualHelper finds above this
    ''' control.
    ''' </summary>
    Friend Sub ChangeDpi(dpiScale As Double)
        If Not _supportsDpi Then
            Exit Sub
        End If

        VisualTreeHelper.SetRootDpi(VisualHelper.GetRootElement(Me), New DpiScale(dpiScale, dpiScale))
    End Sub

    ''' <summary>
    ''' Stores the new pixels-per-dip before calling the base class and then updates the layout
    ''' transform. Unlike InitDpi, it does not check _supportsDpi.
    ''' </summary>
    Protected Overrides Sub OnDpiChanged(oldDpi As DpiScale, newDpi As DpiScale)
        CurrentDpiScale = newDpi.PixelsPerDip
        MyBase.OnDpiChanged(oldDpi, newDpi)

        DpiHelper.UpdateLayoutTransform(Me, newDpi)
    End Sub


#End Region

    ''' <summary>
    ''' A Nothing mask just clears the file list. Otherwise the mask becomes a SearchFilter limited
    ''' to the configured row count and sent to the mask's server location. The filtered SharePoint
    ''' folder is made the explorer's current folder. The Finally block clears the panel's busy flag
    ''' and releases both COM objects on every path, including the early Return.
    ''' </summary>
    Public Async Sub SearchHandler(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim exp As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Try
            Dim mask As SearchMask = TryCast(e.NewValue, SearchMask)
            Dim fileList = AddinModule.Current.GetFileList
            If mask Is Nothing Then
                If fileList IsNot Nothing Then
                    fileList.Clear()
                End If
            Else
                Dim filter As New SearchFilter(mask, DMFSettings.Current.FileListReturnRows.Value, mask.ServerLocation)

                folder = FolderUtils.AddFilterToSharePointFolder(OutlookApp(), filter)

                AddinModule.Current.frmDMFFilesList.FormClassName = "RallaVik.DMF.Outlook.SharePointItemView"

                exp = OutlookApp().ActiveExplorer()
                exp.CurrentFolder = folder

                ' Switching WebViewOn off and on reloads the folder view, and on success the
                ' method returns. Only if toggling fails does it change the layout and header and
                ' then refresh the files through AddinModule.
                Try
                    folder.WebViewOn = False
                    folder.WebViewOn = True
                    Return
                Catch ex As Exception
                    AddinModule.Current.frmDMFFilesList.ExplorerLayout = CType(102, AddinExpress.OL.ADXOlExplorerLayout)
                    AddinModule.Current.frmDMFFilesList.AlwaysShowHeader = False
                End Try
                Await AddinModule.Current.RefreshFilesAsync(True)


            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        Finally
            DMFSearchPanel.IsBusy = False
            If folder IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(folder)
            End If

            If exp IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(exp)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Switches to the main thread first. It then exits with a logged warning if there is no
    ''' right-clicked item, the item is not a SearchVM, or no mask can be cloned. On success it
    ''' records the search as recent, loads the result of Mask.Clone into the panel, and sets the
    ''' mode selector to Search directly rather than through Me.SetMode.
    ''' </summary>
    Private Async Sub ShowSearchMaskBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try

            Await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync()

            Dim treeItemVM As TreeItemVM = Nothing
            If Not DMFTreeView.TryGetRightClickItem(treeItemVM) Then
                DMFUtilities.Trace.WriteWarning($"{NameOf(ShowSearchMaskBinding_Executed)} - Could not get RightClick item. Cannot Execute")
                Exit Try
            End If
            If Not TypeOf treeItemVM Is SearchVM Then
                DMFUtilities.Trace.WriteWarning($"{NameOf(ShowSearchMaskBinding_Executed)} - treeItemVM is not of type SearchVM. Cannot Execute.")
                Exit Try
            End If

            Dim searchVM As SearchVM = TryCast(treeItemVM, SearchVM)
            Dim clonedMask As SearchMask = TryCast(searchVM?.Mask?.Clone, SearchMask)
            If clonedMask Is Nothing Then
                DMFUtilities.Trace.WriteWarning($"{NameOf(ShowSearchMaskBinding_Executed)} - SearchMask is null. Cannot Execute.")
                Exit Try

            End If
            DMFSearchPanel.AddOrUpdateRecentSearch(searchVM)
            DMFSearchPanel.SetMask(clonedMask, True)
            OutlookModeSelector.SetMode(RallaVik.DMF.WPFExtensions.Windows.ViewMode.Search)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError((ex))
        End Try
    End Sub


    ''' <summary>
    ''' Handles a drop in one of three ways. Supported extension handlers, if any, take every drop.
    ''' Otherwise an empty "Object Descriptor" is treated as an attachment drop, and a non-empty one
    ''' as a message drop. Exceptions are logged and not rethrown, since this is Async Sub.
    ''' </summary>
    Private Async Sub dropZone_Drop(sender As Object, e As DragEventArgs)


        Try


            Dim locationValue = String.Empty
            e.Handled = True

            ' Each supported handler receives the same drop in turn, together with the add-in
            ' module.
            If SupportedDropZoneHandlers?.Any() Then
                For Each handler As IDropZoneHandler In SupportedDropZoneHandlers
                    handler.OnDrop(AddinModule.Current, e)
                Next
            ElseIf e.Data.GetDataPresent("FileGroupDescriptor") Then

                'Forget about saving documents to Dropzone here - handled by DMFService.
                Dim strFileName As String = ""
                Dim memoryOD As System.IO.MemoryStream
                Dim byteArray As Byte()
                ' If data is stored in Format "Object Descriptor", then it comes from Outlook (PointStorage Format).
                Try
                    ' Each non-zero byte of the "Object Descriptor" stream is appended as a
                    ' character. A missing stream throws and is logged, which leaves the string
                    ' empty and selects the attachment path.
                    memoryOD = e.Data.GetData("Object Descriptor")
                    byteArray = memoryOD.ToArray()
                    memoryOD.Close()
                    For iLoop As Integer = 0 To (byteArray.Length - 1)
                        If byteArray(iLoop) <> 0 Then
                            strFileName = strFileName & System.Convert.ToChar(byteArray(iLoop))
                        End If
                    Next

                Catch ex As Exception
                    DMFUtilities.Trace.WriteError(ex)
                End Try
                ' "Object Descriptor" was null or empty then assume it is an attachment drop
                If strFileName = "" Then
                    ' Attachment path: the data object is read for file names and contents, the
                    ' contents are written to the temp folder, and the user picks a destination in
                    ' SaveDialog before upload.
                    DMFUtilities.Trace.WriteInformation("""Object Descriptor"" is null or empty. Assuming dropped item/s are an attachment drop.")
                    Dim dataObject As DMFUtilities.OutlookDataObject = New DMFUtilities.OutlookDataObject(e.Data)
                    Dim tempLocation As String = DMFUtilities.WindowsUtils.TempLocation()
                    Dim memoryStreamArray As System.IO.MemoryStream()
                    'Get attachment names
                    Dim arrayOFFileNames As String() = dataObject.GetData("FileGroupDescriptorW")
                    Dim formattedPath As String

                    ' Retrieve the names of the attachments
                    If Utilities.IsOutlook64Bit() Then
                        ' On 64-bit Outlook the "FileGroupDescriptor" names are tried first. A
                        ' failure constructing DroppedDataObject or reading them falls back to
                        ' "FileGroupDescriptorW".
                        Dim droppedData As DroppedDataObject
                        Try
                            droppedData = New DroppedDataObject(e.Data)
                            arrayOFFileNames = dataObject.GetData("FileGroupDescriptor")
                        Catch ex As Exception
                            'Try GetData("FileGroupDescriptorW")
                            arrayOFFileNames = dataObject.GetData("FileGroupDescriptorW")
                        End Try
                    Else
                        arrayOFFileNames = dataObject.GetData("FileGroupDescriptorW")
                    End If

                    'Get the attachment file bytes
                    memoryStreamArray = dataObject.GetData("FileContents")

                    ' Collects the temp paths that become the upload list.
                    Dim droppedAttachmentsList As List(Of String) = New List(Of String)
                    'write attachments to temp folder
                    Dim i As Integer = 0
                    ' Streams and names are paired by index i, so the nth content stream is saved
                    ' under the nth name. GetFileName drops any folder part of the name, and
                    ' FileMode.Create overwrites an existing temp file.
                    For Each memoryStream As System.IO.MemoryStream In memoryStreamArray
                        formattedPath = System.IO.Path.Combine(tempLocation, System.IO.Path.GetFileName(arrayOFFileNames(i)))
                        Using output As System.IO.FileStream = New System.IO.FileStream(formattedPath, System.IO.FileMode.Create)
                            output.Write(memoryStream.ToArray(), 0, memoryStream.Length)
                            output.Close()
                        End Using

                        ' GetExtension gives ".msg" or ".MSG", Trim(".") leaves "msg", and
                        ' upper-casing makes it "MSG". With the naming setting on, a second copy
                        ' is written under GetFormattedFilename plus ".msg", and that renamed path
                        ' goes into the list.
                        If DMFUtilities.DMFSettings.Current.UseOutlookNamingConventionForMsgAttachments.Value AndAlso System.IO.Path.GetExtension(arrayOFFileNames(i)).Trim(".").ToUpperInvariant = "MSG" Then

                            formattedPath = DMFOutlookCore.clsOutlook.GetFormattedFilename(formattedPath)

                            formattedPath = String.Concat(formattedPath, ".msg")
                            formattedPath = System.IO.Path.Combine(tempLocation, formattedPath)

                            Using output As System.IO.FileStream = New System.IO.FileStream(formattedPath, System.IO.FileMode.Create)
                                output.Write(memoryStream.ToArray(), 0, memoryStream.Length)
                                output.Close()
                            End Using
                        End If

                        droppedAttachmentsList.Add(formattedPath)
                        i += 1
                    Next

                    'begin save attachment process
                    Dim selection As Object = Nothing


                    ' The item in an open inspector wins. Otherwise an explorer selection is used
                    ' only when exactly one item is selected, so zero or several selected items
                    ' leave selection as Nothing.
                    If OutlookApp().ActiveInspector() IsNot Nothing Then
                        selection = OutlookApp().ActiveInspector().CurrentItem
                    Else
                        If OutlookApp().ActiveExplorer() IsNot Nothing AndAlso OutlookApp().ActiveExplorer().Selection.Count = 1 Then
                            selection = OutlookApp().ActiveExplorer().Selection.Item(1)
                        End If
                    End If

                    Dim emailProps As RallaVik.DMF.Extensibility.PEF.IEmailProperties = Nothing
                    ' Email properties are copied onto attachments only when the setting is on and
                    ' an item was found. A failure is logged and leaves emailProps as Nothing.
                    If DMFSettings.Current.ReuseEmailPropertiesToApplyToAttachments.Value Then
                        Try

                            If Not IsNothing(selection) Then
                                emailProps = DMFOutlookCore.Utils.GetEmailProperties(selection, AddinExpress.MSO.ADXAddinModule.CurrentInstance.HostApplication.Session.CurrentUser.Name, Nothing)
                            End If

                        Catch ex As Exception
                            DMFUtilities.Trace.WriteError(ex.ToString)

                        End Try
                    End If


                    ' Construct List Of Files To Upload:
                    Dim filesToUpload As List(Of RallaVik.DMF.FileOperations.ListFileUploader.FileWithProperties) = New List(Of RallaVik.DMF.FileOperations.ListFileUploader.FileWithProperties)


                    'Prepare attachment properties.            
                    'After saving from dialog then show upload dialog to allow users categorise them.
                    'The metadata (includes tags) dialog.
                    'for each attachment - if we want them to be tagged
                    For Each Filename As String In droppedAttachmentsList
                        Dim file As New System.IO.FileInfo(Filename)
                        ' Files get bare FileInfo entries unless email properties were gathered,
                        ' in which case those property values go with each file.
                        If emailProps Is Nothing Then

                            filesToUpload.Add(New RallaVik.DMF.FileOperations.ListFileUploader.FileWithProperties(file))

                        Else
                            filesToUpload.Add(New RallaVik.DMF.FileOperations.ListFileUploader.FileWithProperties(file, emailProps.Values, Nothing))

                        End If
                    Next


                    ' The Outlook item data is built from the same selection, for the current
                    ' user.
                    Dim currentuser As String = OutlookApp().ActiveExplorer().Session.CurrentUser.Name
                    Dim itemData As RallaVik.DMF.Extensibility.PEF.IOutlookData = DMFOutlookCore.Utils.GetItemData(selection, currentuser, AddinModule.Current.GetOutlookItems)


                    Dim itemsList As IList(Of RallaVik.DMF.Extensibility.PEF.IOutlookData) = New List(Of RallaVik.DMF.Extensibility.PEF.IOutlookData)()
                    Dim emailProperties As List(Of RallaVik.DMF.Extensibility.PEF.IEmailProperties) = New List(Of RallaVik.DMF.Extensibility.PEF.IEmailProperties)

                    emailProperties.Add(emailProps)
                    Dim pefService As RallaVik.DMF.Extensibility.PEF.IOutlookItems = AddinModule.Current.GetOutlookItems


                    locationValue = String.Empty
                    ' The server URL is fetched again from the local service here, rather than
                    ' reusing the value from the tracking timer.
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) locationValue = proxy.GetPEFServerUrl())


                    ' Configures the filing service with the active folder's EntryID and StoreID,
                    ' the MAPI namespace, the server URL and the configured filing type, and
                    ' matches incoming mail on the From field.
                    pefService.SetEmailProperties(emailProperties, OutlookApp().ActiveExplorer.CurrentFolder.EntryID, OutlookApp().ActiveExplorer.Application.GetNamespace("MAPI"),
                                                  OutlookApp().ActiveExplorer.CurrentFolder.StoreID, locationValue, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString)
                    pefService.IncomingFieldCondition = RallaVik.DMF.Extensibility.PEF.PredictiveEmailFilingCondition.From.ToString()


                    ' The pre-operation result is treated as the user's chosen location.
                    itemsList = Await Utilities.ProcessPEFPreOperationsAsync(pefService, pefService.IncomingFieldCondition,
                locationValue, DMFSettings.Current.RetainExistingPEFLocation.Value.ToString(), False)

                    Dim userSelectedLocation As IList(Of RallaVik.DMF.Extensibility.PEF.IOutlookData) = itemsList

                    itemsList = New List(Of RallaVik.DMF.Extensibility.PEF.IOutlookData)
                    Dim suggestedLocations As IDictionary(Of String, String) = New Dictionary(Of String, String)
                    Dim strURLName = String.Empty

                    ' When a location came back, its first entry becomes the dialog's item data
                    ' and its SavedLocation prefills the URL. Otherwise the selection's own item
                    ' data is used with an empty URL.
                    itemsList.Add(itemData)
                    If Not IsNothing(userSelectedLocation) AndAlso userSelectedLocation.Count > 0 Then

                        itemData = userSelectedLocation.FirstOrDefault

                        strURLName = userSelectedLocation.First.SavedLocation

                    Else
                        itemData = itemsList.FirstOrDefault
                    End If

                    If Not IsNothing(itemData.SuggestedLocations) AndAlso itemData.SuggestedLocations.Count > 0 Then

                        For Each kvp As KeyValuePair(Of String, String) In itemData.SuggestedLocations

                            suggestedLocations.Add(kvp.Key, kvp.Value)
                        Next
                    End If


                    ' The save dialog opens with the multi-file upload terminal, the email format
                    ' lock setting, the prefilled URL and the chosen item data.
                    Dim sd As RallaVik.DMF.WPFExtensions.Windows.SaveDialog = New RallaVik.DMF.WPFExtensions.Windows.SaveDialog(DMFUtilities.DMFStringTerminals.MultipleFileUploadTerminal(), DMFUtilities.DMFSettings.Current.LockEmailFormat.Value, Nothing, strURLName, itemData, Nothing)

                    sd.ShowDialog()
                    ' Upload runs only when the dialog produced a list URL. The uploader is
                    ' initialised, told to delete the temp files on completion, and then given the
                    ' prepared files.
                    If Not String.IsNullOrEmpty(sd.ListFullURL) Then

                        Dim lfu As New RallaVik.DMF.FileOperations.ListFileUploader(sd.ListFullURL, sd.ListName, sd.Server)
                        Await lfu.InitializeAsync()
                        lfu.DeleteLocalFilesOnComplete()
                        Await lfu.UploadFilesAsync(filesToUpload)
                    End If
                Else


                    ' Message path: it does nothing unless the local service returns a non-empty
                    ' server URL.
                    DMFUtilities.Trace.WriteInformation("""Object Descriptor"" is not empty. Assuming dropped item/s are not an attachment drop.")

                    Dim locationVal = String.Empty
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) locationVal = proxy.GetPEFServerUrl())

                    If Not String.IsNullOrEmpty(locationVal) Then

                        'Is the host Outlook major version 15?
                        If DMFUtilities.DMFStringProcessing.GetMajorVersion(AddinExpress.MSO.ADXAddinModule.CurrentInstance.HostApplication.Version).StartsWith("15") Then

                            'Call MessageHelper.SaveSelectedAsync() without an event argument.
                            Await MessageHelper.SaveSelectedAsync(CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application), Nothing, Nothing, AddinModule.Current.GetOutlookItems, AddinModule.Current.GetClsOutlookExplorer)
                        Else

                            'Call MessageHelper.SaveSelectedAsync() including the Drop as the third event argument.
                            Await MessageHelper.SaveSelectedAsync(CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application), Nothing, e, AddinModule.Current.GetOutlookItems, AddinModule.Current.GetClsOutlookExplorer)
                        End If

                    End If

                End If
            End If
        Catch ex As Exception
            ' Any failure in the drop flow ends here and is only logged.
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub

End Class
End Namespace
