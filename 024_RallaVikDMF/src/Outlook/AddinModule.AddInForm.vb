' Hosts the Outlook add-in module's form and ribbon plumbing. It logs process-wide exceptions,
' keeps the module instance reachable through a shared reference, and manages the file-list form
' that Add-in Express embeds in Outlook explorer windows. Enabling the file list for a folder adds
' the folder's path to a list that is copied into the form's FolderNames each time, and disables
' ribbon commands that don't work with the file list; DisableAddInForm reverses both. The tree
' view and the file list share the Refresh shortcut through two flags, so each disable call leaves
' Refresh on while the other view is still active. Forms-manager initialization builds the
' navigation pane form at runtime from settings.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports AddinExpress.Extensions
Imports AddinExpress.OL
Imports DMFOutlookCore
Imports RallaVik.DMF.Office
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.Extensibility.Outlook
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.WPFExtensions
Imports System.Threading
Imports System.Windows
Imports RallaVik.DMF.SharePointArtifacts.SharePointServices.Models

Namespace Outlook
Partial Public Class AddinModule
    Inherits ADXAddinModule
    Implements Microsoft.Office.Core.IRibbonExtensibility
    Implements IDmfOutlookAddIn

    Dim _mostRecentCorporateFilingTag As String = String.Empty
    ''' <summary>
    ''' Distinct full folder paths for which the file-list form was requested. These methods add
    ''' entries but never remove them, so after DisableAddInForm clears the form's names, the next
    ''' enable restores every earlier path as well.
    ''' </summary>
    Dim _folderPaths As New List(Of String)

#Region "Component Designer generated code"

    'Required by Add-in Express - do not modify
    'the following code is used by Visual AddIn maker when adding new ADX designer
    'therefore, please do not modify it using the Visual AddIn Maker, Class View or Message Map tools
    'you can modify it manually 

    ''' <summary>
    ''' Required method for Add-in Express support - do not modify
    ''' the contents of this method with the Visual AddIn Maker, Class View or Message Map tools
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        ' Creates the container lazily on first request. The runtime-built OutlookPane is created
        ' with the same components, so designer and runtime components share one container.
        If components Is Nothing Then
            components = New System.ComponentModel.Container()
        End If
        GetContainer = components
        'Add ADX controls below to make them known to Add-in Express      
    End Function
    ''' <summary>
    ''' COM registration hooks that hand off to Add-in Express, so registering the assembly for COM
    ''' also registers or removes the add-in with Office.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub AddinRegister(ByVal t As System.Type)
        ADXAddinModule.ADXRegister(t)
    End Sub
    <ComUnregisterFunction()>
    Public Shared Sub AddinUnregister(ByVal t As System.Type)
        ADXAddinModule.ADXUnregister(t)
    End Sub
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub


#End Region
    Dim appDomain As AppDomain = AppDomain.CurrentDomain
    Public blnUploadingFiles As Boolean = False
    '' use "AddinModule.Current" to get the friend reference then 
    '' you could access this object from other classes
    Public Sub DomainExHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        ' Logs the full ToString so the stack trace and inner exceptions reach the trace. An
        ' AppDomain UnhandledException handler cannot stop the process from terminating.
        DMFUtilities.Trace.WriteError(CType(args.ExceptionObject, Exception).ToString())
    End Sub
    ''' <summary>
    ''' While this handler is subscribed, Windows Forms routes UI-thread exceptions here instead of
    ''' to its default dialog, so they are logged and the message loop continues.
    ''' </summary>
    Public Sub ThreadExHandler(ByVal sender As Object, ByVal args As ThreadExceptionEventArgs)
        DMFUtilities.Trace.WriteError(args.Exception.ToString)
    End Sub
    ''' <summary>
    ''' Applies the same resource string to every tab and group caption. If the WPF application or
    ''' the resource key is missing, ToString throws at that caption: captions set before it keep
    ''' the new text and the rest keep their design-time text.
    ''' </summary>
    Private Sub SetRibbonText()
        Try
            OERallaVikTab.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            OETabMail.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            OERallaVikGroup.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            dmfMailItemRibbon.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            MailComposeRallaVikGroup.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            dmfReadMailRibbon.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            MailReadRallaVikGroup.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            dmfMailInsertGroup.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            OERallaVikMessageTab.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
            dmfMessageTabSharePointGroup.Caption = System.Windows.Application.Current.Resources("_DMF_CompanyName").ToString
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Both exception handlers are attached before InitializeComponent, so failures during
    ''' component setup are logged. The shared instance is assigned only after setup completes.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        '' we should set the global reference here for using it from other classes
        '' otherwise this class will never be "constructed"
        '' because class modules are initialized on demand
        AddHandler appDomain.UnhandledException, AddressOf DomainExHandler
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf ThreadExHandler
        System.Windows.Forms.Application.EnableVisualStyles()
        InitializeComponent()
        staticInstance = Me
    End Sub
    ''' <summary>
    ''' Unlike the parameterless constructor, this one publishes the instance before
    ''' InitializeComponent and does not enable visual styles. Application is typed Object, so
    ''' ActiveExplorer is a late-bound call.
    ''' </summary>
    Public Sub New(ByVal Application As Object)
        MyBase.New()
        '' we should set the global reference here for using it from other classes
        '' otherwise this class will never be "constructed"
        '' because class modules are initialized on demand
        AddHandler appDomain.UnhandledException, AddressOf DomainExHandler
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf ThreadExHandler
        staticInstance = Me
        InitializeComponent()
        CurrentExplorer = CType(Application.ActiveExplorer, Explorer)
    End Sub
    ''' <summary>
    ''' With WithEvents, the Handles clauses subscribe automatically, and assigning a new object to
    ''' one of these fields moves the subscriptions to it.
    ''' </summary>
    Dim WithEvents CurrentExplorer As Explorer
    Dim WithEvents oExplorers As Explorers
    Dim WithEvents oSentItems As Items
    Dim WithEvents oInboxItems As Items
    Dim WithEvents oExplorerCode As DMFOutlookCore.clsOutlookExplorer = New DMFOutlookCore.clsOutlookExplorer
    Dim olFolderInbox As Integer = OlDefaultFolders.olFolderInbox
    Public WithEvents DMFOutlookFormsManager As AddinExpress.OL.ADXOlFormsManager
    Public WithEvents frmDMFFilesList As AddinExpress.OL.ADXOlFormsCollectionItem
    Public WithEvents frmDMFMySharePoint As AddinExpress.OL.ADXOlFormsCollectionItem
    Public WithEvents OutlookPane As AddinExpress.OL.ADXOlFormsCollectionItem

    Public Shared ReadOnly Property FileListForm As AddinExpress.OL.ADXOlFormsCollectionItem
        Get
            Return Current.frmDMFFilesList
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when the preview host or its file list is absent, because the null-conditional
    ''' yields Nothing.
    ''' </summary>
    Public Sub DisableFileList()
        Dim fileList = GetFileListWithPreview()?.FileList
        If fileList IsNot Nothing Then
            fileList.Disable()
        End If
    End Sub

    Public Sub EnableFileList()
        Dim fileList = GetFileListWithPreview()?.FileList
        If fileList IsNot Nothing Then
            fileList.FilesListView.AllowDrop = True
            fileList.EnableInPlaceSearch()
        End If
    End Sub

    'https://docs.microsoft.com/en-us/dotnet/framework/winforms/how-to-send-keystrokes-to-another-application
    Private IsTreeViewActive As Boolean = False
    ''' <summary>
    ''' These flags record which view currently wants its shortcuts. Example: the tree view and file
    ''' list are both active; disabling the tree view keeps Refresh on because IsFileListActive is
    ''' True, and a later DisableFileListShortcuts then turns it off.
    ''' </summary>
    Private IsFileListActive As Boolean = False

    ''' <summary>
    ''' Only Refresh belongs to the tree view; cut, copy and paste are left as they are.
    ''' </summary>
    Public Sub EnableTreeViewShortcuts()
        RefreshShortCut.Enabled = True
        IsTreeViewActive = True
    End Sub

    ''' <summary>
    ''' Refresh is shared with the file list. This leaves it on while the file list is still
    ''' active.
    ''' </summary>
    Public Sub DisableTreeViewShortcuts()
        RefreshShortCut.Enabled = IsFileListActive
        IsTreeViewActive = False
    End Sub

    ''' <summary>
    ''' Turns on all four file-list shortcuts, including the shared Refresh.
    ''' </summary>
    Public Sub EnableFileListShortcuts()
        CutShortCut.Enabled = True
        CopyShortCut.Enabled = True
        PasteShortcut.Enabled = True
        RefreshShortCut.Enabled = True
        IsFileListActive = True
    End Sub

    ''' <summary>
    ''' Refresh is shared with the tree view. This leaves it on while the tree view is still
    ''' active.
    ''' </summary>
    Public Sub DisableFileListShortcuts()
        CutShortCut.Enabled = False
        CopyShortCut.Enabled = False
        PasteShortcut.Enabled = False
        RefreshShortCut.Enabled = IsTreeViewActive
        IsFileListActive = False
    End Sub

    ''' <summary>
    ''' Resolves the handle of whatever Outlook window is active, explorer or inspector, through the
    ''' shared instance's host application.
    ''' </summary>
    Private Shared Function GetCurrentWindowHandle() As IntPtr
        Dim outlookApp As Microsoft.Office.Interop.Outlook.Application = CurrentInstance.HostApplication
        Return CurrentInstance.GetOutlookWindowHandle(outlookApp.ActiveWindow)
    End Function

    Public Shared Function IsOutlookOfflineOrDisconnected(outlookApp As _Application) As Boolean

        Try
            ' A session marked Offline counts as offline before the Exchange mode is read. Among
            ' the connection modes, olCachedDisconnected and olDisconnected count as disconnected. Any
            ' exception, including one from a missing active explorer, reports the host as online.
            If (outlookApp.ActiveExplorer _
              .Session.Offline = True) Then

                DMFUtilities.Trace.WriteInformation("ActiveExplorer Session is Offline")

                Return True
            End If

            ' "MAPI" is the only namespace name Outlook accepts. The mode is traced before it is
            ' evaluated, so the log records the connection state even when the host counts as
            ' online.
            Dim connectionMode As OlExchangeConnectionMode = outlookApp.GetNamespace("MAPI") _
                                                                       .Session.ExchangeConnectionMode

            DMFUtilities.Trace.WriteInformation($"ExchangeConnectionMode:{connectionMode}")

            Select Case connectionMode

                ' Any other mode, for example olCachedConnectedFull, falls through to Case Else
                ' and reports the host as online.
                Case OlExchangeConnectionMode.olCachedDisconnected, OlExchangeConnectionMode.olDisconnected

                    Return True

                Case Else

                    Return False

            End Select

        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' The ribbon queries this before showing the context-menu button. For the Visible property,
    ''' the button is shown only when the selection yields a non-blank save-location URL; other
    ''' property types leave e.Value untouched.
    ''' </summary>
    Private Sub btnContextMenuOpenMessageLocation_PropertyChanging(sender As Object,
        e As ADXRibbonPropertyChangingEventArgs) Handles btnContextMenuOpenMessageLocation.PropertyChanging

        DMFApplication.Current.EnsureSynchronizationContext()

        If e.PropertyType = ADXRibbonControlPropertyType.Visible Then

            Try
                ' If the context is not a Selection, the cast fails before the inner Try, so the
                ' outer catch hides the button and there is no COM object to release.
                Dim selection = CType(e.Context, Selection)
                Try
                    Dim saveLocation = GetSaveLocationUrlFromSelection(selection)
                    e.Value = Not String.IsNullOrWhiteSpace(saveLocation)

                Catch ex As Exception
                    DMFUtilities.Trace.WriteError(ex)
                    e.Value = False

                Finally
                    ' Releases the selection whether or not the URL lookup throws, so the COM
                    ' reference does not outlive the callback.
                    Marshal.ReleaseComObject(selection)
                End Try

            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
                e.Value = False
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Returns the first instance that is visible and active and whose own handle or host Outlook
    ''' window handle equals the active window handle. Returns Nothing when no instance matches or
    ''' when the lookup throws.
    ''' </summary>
    Public Function FindCurrentForm(item As ADXOlFormsCollectionItem) As ADXOlForm

        Try
            Dim CurrentHandle As IntPtr = GetActiveWindow()
            For i As Integer = 0 To item.FormInstanceCount - 1
                If DirectCast(item.FormInstances(i), ADXForm).Visible AndAlso DirectCast(item.FormInstances(i), ADXForm).Active Then
                    If (CurrentHandle = item.FormInstances(i).Handle) OrElse (CurrentHandle = item.FormInstances(i).CurrentOutlookWindowHandle) Then
                        Return item.FormInstances(i)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("FindCurrentForm" & Environment.NewLine & ex.ToString())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Blank paths are ignored and duplicates are not re-added, but FolderNames is rebuilt from the
    ''' whole list on every call. Example: with "\\A" stored, passing "\\B" sets FolderNames to
    ''' "\\A","\\B"; passing "\\A" again leaves it unchanged.
    ''' </summary>
    Public Sub EnsureAddInFormFolderPath(folderPath As String)
        If Not String.IsNullOrWhiteSpace(folderPath) Then
            If Not _folderPaths.Contains(folderPath) Then
                _folderPaths.Add(folderPath)
            End If
            frmDMFFilesList.FolderNames.Clear()
            frmDMFFilesList.FolderNames.AddRange(_folderPaths.ToArray())
        End If
    End Sub

    ''' <summary>
    ''' Returns early, without touching the ribbon or form, when no add-in folder exists; the
    ''' Finally still runs but has nothing to release. The folder's COM reference is released after
    ''' its name and path have been copied.
    ''' </summary>
    Public Sub EnableAddInForm()
        Dim folder As MAPIFolder = Nothing
        Try
            folder = Current.GetDMFSharePointOutlookFolder()
            If folder Is Nothing Then
                Return
            End If
            DisabledNonFileListCompatibleRibbonCommand()
            If Not _folderPaths.Contains(folder.FullFolderPath) Then
                _folderPaths.Add(folder.FullFolderPath)
            End If
            frmDMFFilesList.FolderName = folder.Name
            frmDMFFilesList.FormClassName = "RallaVik.DMF.Outlook.SharePointItemView"
            frmDMFFilesList.FolderNames.Clear()
            frmDMFFilesList.FolderNames.AddRange(_folderPaths.ToArray())
            frmDMFFilesList.Enabled = True
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        Finally
            If folder IsNot Nothing Then
                Marshal.ReleaseComObject(folder)
            End If
        End Try
    End Sub

    Private Sub EnableNonFileListCompatibleRibbonCommand()
        SetNonFileListCompatibleRibbonCommandsEnabled(True)
    End Sub

    Private Sub DisabledNonFileListCompatibleRibbonCommand()
        SetNonFileListCompatibleRibbonCommandsEnabled(False)
    End Sub

    ''' <summary>
    ''' The tab's save button also needs a non-empty explorer selection. Example: with enabled True
    ''' and nothing selected, it stays off. If reading the selection throws, the button follows the
    ''' flag alone.
    ''' </summary>
    Private Sub SetNonFileListCompatibleRibbonCommandsEnabled(enabled As Boolean)
        OEShowTagLocation.Enabled = enabled
        OETagAndSaveMenu.Enabled = enabled
        OESharePointSave.Enabled = enabled

        Try
            OERallaVikTabSharePointSave.Enabled = CurrentExplorer?.Selection?.Count > 0 AndAlso enabled
        Catch ex As Exception
            OERallaVikTabSharePointSave.Enabled = enabled
        End Try


    End Sub

    Public ReadOnly Property OutlookApp() As Microsoft.Office.Interop.Outlook.Application
        Get
            Return Me.HostApplication
        End Get
    End Property

    Public Sub SetAddInFormViewMode(folder As MAPIFolder)
        SetAddInFormViewMode(folder, String.Empty)
    End Sub

    ''' <summary>
    ''' Tries the web-view layout first and uses the folder-view layout only when web view reports
    ''' False.
    ''' </summary>
    Public Sub SetAddInFormViewMode(folder As MAPIFolder, url As String)
        If Not SetAddInFormViewModeToWebView(folder, url) Then
            SetAddInFormViewModeToFolderView()
        End If
    End Sub

    ''' <summary>
    ''' Returns False without changing anything when roaming folder home pages are disabled, and
    ''' returns False on any exception. Otherwise the folder's web view is switched off, given the
    ''' URL when one is provided, and switched on again; an empty url keeps the existing URL and
    ''' shows it again.
    ''' </summary>
    Public Function SetAddInFormViewModeToWebView(folder As MAPIFolder, url As String) As Boolean
        Try
            If Not Utilities.IsEnableRoamingFolderHomePages() Then
                Return False
            End If

            frmDMFFilesList.ExplorerLayout = ADXOlExplorerLayout.WebViewPane

            frmDMFFilesList.AlwaysShowHeader = False

            folder.WebViewOn = False

            If Not String.IsNullOrWhiteSpace(url) Then
                folder.WebViewURL = url
            End If

            folder.WebViewOn = True

            frmDMFFilesList.Enabled = True

            Return True

        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning($"Could not show file list using WebView {ex}")
            Return False

        End Try
    End Function

    ''' <summary>
    ''' The layout is set before the file-list checks, so an early exit leaves folder-view layout in
    ''' place with visibility unchanged. The preview splitter and panels are made visible only when
    ''' the DisableOutlookPreview setting is off.
    ''' </summary>
    Public Sub SetAddInFormViewModeToFolderView()
        frmDMFFilesList.ExplorerLayout = ADXOlExplorerLayout.FolderView
        frmDMFFilesList.AlwaysShowHeader = False
        Dim fileListWithPreview = AddinModule.Current.GetFileListWithPreview()
        Dim fileList = fileListWithPreview?.FileList
        If fileListWithPreview Is Nothing Then
            DMFUtilities.Trace.WriteInformation("GetFileListWithPreview returned Nothing.")
            Exit Sub
        End If
        If fileList Is Nothing Then
            DMFUtilities.Trace.WriteWarning("GetFileListWithPreview.FileList returned Nothing.")
            Exit Sub
        End If
        fileListWithPreview.Visibility = Visibility.Visible
        fileList.Visibility = Visibility.Visible
        If DMFUtilities.DMFSettings.Current.DisableOutlookPreview.Value Then Exit Sub
        Dim columnDock = fileListWithPreview.PreviewDockPanel
        Dim previewDock = fileListWithPreview.PreviewPanel
        Dim gridSplitter = fileListWithPreview.GridSplitter
        gridSplitter.Visibility = Visibility.Visible
        columnDock.Visibility = Visibility.Visible
        previewDock.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Reverses EnableAddInForm: clears the form's folders, restores the ribbon commands that were
    ''' disabled for the file list, and tells the tree view that the Outlook file list is hidden.
    ''' _folderPaths itself is kept.
    ''' </summary>
    Public Sub DisableAddInForm()
        frmDMFFilesList.FolderNames.Clear()
        frmDMFFilesList.FolderName = String.Empty
        frmDMFFilesList.Enabled = False
        EnableNonFileListCompatibleRibbonCommand()

        Dim treeView As TreeView.TreeView = GetDmfTreeView()
        If treeView IsNot Nothing Then treeView.IsFileListFromOutlookVisible = False

    End Sub

    ''' <summary>
    ''' Marking the error handled stops Add-in Express from reporting it further after it has been
    ''' logged.
    ''' </summary>
    Private Sub DMFOutlookFormsManager_OnError(sender As Object, args As AddinExpress.OL.ErrorEventArgs) Handles DMFOutlookFormsManager.OnError
        DMFUtilities.Trace.WriteError(args.Exception.ToString)
        args.Handled = True
    End Sub

    Private Sub DMFOutlookFormsManager_OnInitialize() Handles DMFOutlookFormsManager.OnInitialize
        Try
            ' Runs first because every following step reads DMFSettings.Current.
            EnsureSettingsInitialized()
            dmfSaveAndSend.Visible = Not DMFUtilities.DMFSettings.Current.SaveOnSendNoRules.Value
            dmfMessageTabSendAndSave.Visible = Not DMFUtilities.DMFSettings.Current.SaveOnSendNoRules.Value
            dmfOpenMessageSaveLocation.Visible = DMFUtilities.DMFSettings.Current.EnableEmailSaveLocationCategory.Value
            InitialiseRibbonsForInsertingCorporateFilingTag()
            ' Compares the host's major version with 14. Example: "16.0" gives 16, so both
            ' context-menu save buttons show; "14.0" hides them.
            btnContextMenuSaveToSharePoint.Visible =
                Convert.ToInt32(DMFUtilities.DMFStringProcessing.GetMajorVersion(CStr(HostApplication.Version))) > 14
            btnContextMenuSaveToSharePointMailItem.Visible = btnContextMenuSaveToSharePoint.Visible

            Dim myAccessPoint As String = DMFUtilities.DMFSettings.Current.MySharePointLocation.Value
            ' The navigation pane form is built at runtime, and one instance is shared across all
            ' matching mail and public folders.
            OutlookPane = New AddinExpress.OL.ADXOlFormsCollectionItem(components)
            OutlookPane.Cached = AddinExpress.OL.ADXOlCachingStrategy.OneInstanceForAllFolders
            OutlookPane.ExplorerItemTypes =
                CType(
                    (AddinExpress.OL.ADXOlExplorerItemTypes.olPublicFolder Or
                        AddinExpress.OL.ADXOlExplorerItemTypes.olPublicFolderAll Or
                        AddinExpress.OL.ADXOlExplorerItemTypes.olPublicMailFolderItem Or
                        AddinExpress.OL.ADXOlExplorerItemTypes.olPrivateMailFolderItem Or
                        AddinExpress.OL.ADXOlExplorerItemTypes.olTypeMailFolderItem),
                    AddinExpress.OL.ADXOlExplorerItemTypes)
            OutlookPane.RegionBorder = AddinExpress.OL.ADXRegionBorderStyle.None
            OutlookPane.AlwaysShowHeader = True
            OutlookPane.UseOfficeThemeForBackground = True
            OutlookPane.FormClassName = "RallaVik.DMF.Outlook.OutlookPane"
            DMFOutlookFormsManager.Items.Add(OutlookPane)
            ' The layout is set after the item has been added to the manager. "navigation bar" in
            ' any letter case places the pane in the bottom navigation pane; any other value uses
            ' the folder list. If the setting is Nothing, Equals throws after the pane has been
            ' added, and the catch logs the error.
            OutlookPane.ExplorerLayout = If(
                myAccessPoint.Equals("navigation bar", StringComparison.OrdinalIgnoreCase),
                ADXOlExplorerLayout.BottomNavigationPane, ADXOlExplorerLayout.FolderList)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every corporate-filing control follows the corporate-rules check, so the explorer and
    ''' message ribbons always agree.
    ''' </summary>
    Private Sub InitialiseRibbonsForInsertingCorporateFilingTag()
        If GetAreCorporateRulesEnabled() Then
            SetVisibilityOfCorporateEmailFilingRibbons(True)
        Else
            SetVisibilityOfCorporateEmailFilingRibbons(False)
        End If
    End Sub

    ''' <summary>
    ''' Covers the six corporate-filing controls across the message, new-mail and explorer ribbons.
    ''' </summary>
    Private Sub SetVisibilityOfCorporateEmailFilingRibbons(isVisible As Boolean)
        dmfMessageTabInsertCorporateFilingTag.Visible = isVisible
        dmfNewMailInsertCorporateFilingTag.Visible = isVisible
        dmfSaveTagAndSave.Visible = isVisible
        dmfSaveShowTagLocation.Visible = isVisible
        OETagAndSaveMenu.Visible = isVisible
        OEShowTagLocation.Visible = isVisible
    End Sub

    Private syncAttempts As Integer = 0

    ''' <summary>
    ''' state carries the attempt number. Attempts up to 5 run the favorites-to-folders sync; any
    ''' higher value disposes the timer and clears the field. Example: state 6 only stops the timer.
    ''' Errors are logged rather than rethrown.
    ''' </summary>
    Private Sub favSyncHandler(state As Object)
        Try
            DMFUtilities.Trace.WriteInformation("favSyncHandler - Attempt " & CInt(state) & ". ")
            If CInt(state) <= 5 Then
                Dim hostApp As Object = Me.HostApplication
                SyncDMFFavoritesAndOutlookFolders(hostApp)
            Else
                favSyncTimer.Dispose()
                favSyncTimer = Nothing
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("favSyncHandler - " & ex.ToString())
        End Try
    End Sub
End Class
End Namespace
