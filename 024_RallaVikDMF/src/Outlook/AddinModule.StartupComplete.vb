' Sets up the Outlook add-in once Outlook has finished starting, and handles the folder events and
' ribbon buttons that file emails. Startup hooks system and unhandled-exception events and
' initialises the shared application object. It then registers a SharePoint item view on a
' dedicated Outlook folder, hooks Sent Items events, syncs favourites, and opens settings on an
' unconfigured first run. The item-added handlers pass each new item to the incoming or outgoing
' filing rules. The ribbon handlers save or tag the current selection, log any failure, show a
' message box, and release COM selections when done.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports log4net
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.TreeView
Imports Microsoft.Office.Interop.Outlook
Imports Exception = System.Exception
Imports Task = System.Threading.Tasks.Task
Imports DMFUtilities
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.OutlookShared.Monitor

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
    Implements IDmfOutlookAddIn, Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' The outer Try logs any failure so startup errors never escape this Async Sub. The inner Try
    ''' logs a failure to hook the preference events without stopping the rest of startup.
    ''' </summary>
    Private Async Sub AddinModule_OnStartupComplete(sender As Object, e As EventArgs) Handles Me.AddinStartupComplete
        Try
            Try
                AddHandler Microsoft.Win32.SystemEvents.UserPreferenceChanged, AddressOf PreferenceChangedHandler

                AddHandler Microsoft.Win32.SystemEvents.UserPreferenceChanging, AddressOf PreferenceChangingHandler
            Catch ex As Exception
                Trace.WriteError("Failed to add handler for UserPreferenceChanged. " & ex.ToString())
            End Try

            Dim log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
            If log.IsInfoEnabled Then
                log.Info(MethodBase.GetCurrentMethod().Name)
            End If

            DMFApplication.Initialise(Current, AddressOf GetCurrentWindowHandle, Utilities.IsRenderForMonitorDpi())

            SetRibbonText()

            EnsureSettingsInitialized()

            CurrentExplorer = OutlookApp.ActiveExplorer()


            Dim src = AppDomain.CurrentDomain
            WPFExtensions.Utilities.ExtensibilityUtility.SatisfyImportsOnce(Me)

            AddHandler src.UnhandledException, AddressOf DMFAddinExceptionHandler
            AddHandler System.Windows.Forms.Application.ThreadException, AddressOf DMFAddinThreadHandler

            ' GetDmfTreeView is called again after the Nothing check, so the owner is set only
            ' when a tree view exists.
            If Not IsNothing(GetDmfTreeView()) Then
                GetDmfTreeView().ActiveTreeOwner = ActiveTreeOwner.Outlook
            End If

            ' The item is added to the forms manager first, and its layout, folder and form class
            ' are then filled in within the With block.
            frmDMFFilesList = New ADXOlFormsCollectionItem(components) With {.RegionBorder = CType(1, ADXRegionBorderStyle)}
            DMFOutlookFormsManager.Items.Add(frmDMFFilesList)

            With frmDMFFilesList
                .ExplorerLayout = CType(5, ADXOlExplorerLayout)
                .AlwaysShowHeader = False

                Dim dmfSharePointFolder = GetDMFSharePointOutlookFolder()

                ' The folder path is also kept in _folderPaths and is used both as FolderName and
                ' as an entry in FolderNames, which binds the SharePoint view to that folder.
                _folderPaths.Add(dmfSharePointFolder.FolderPath)
                .FolderName = dmfSharePointFolder.FolderPath
                .FolderNames.Add(dmfSharePointFolder.FolderPath)

                .FormClassName = "RallaVik.DMF.Outlook.SharePointItemView"

                .Cached = CType(2, ADXOlCachingStrategy)
                .IsHiddenStateAllowed = True
            End With

            SetupSentItemsEvents()

            SyncDMFFavoritesAndOutlookFolders(HostApplication)

            ' This is declared As Object and starts False. It stays False if the channel callback
            ' never runs, and the later Not test reads it late-bound.
            Dim ifServiceRunning As Object = False
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(
                Sub(proxy As ILocalDMFServiceNoCallBack)
                    ifServiceRunning = proxy.IsServiceRunning
                End Sub)

            Dim servers As List(Of ServiceTypes.Server) = ServerCollection.Current.GetServers()

            ' Settings open only on an unconfigured machine. For example, zero servers, no
            ' TreeCache.xml in the cache location and no running local service all hold, so the
            ' window opens. If GetServers returns Nothing, the window is skipped.
            If Not IsNothing(servers) AndAlso servers.Count = 0 AndAlso
                    Not File.Exists(Path.Combine(WindowsUtils.CacheLocation(), "TreeCache.xml")) AndAlso
                    Not ifServiceRunning Then
                Await OpenSettingsWindowAsync(True)
            End If

            ' This runs only after any awaited settings window has closed, and it is skipped if an
            ' earlier step throws.
            CallAdditionalStartupTasks()

        Catch ex As Exception
            Trace.WriteError("Me_OnStartupComplete" & Environment.NewLine & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the ribbon handlers, this has no Try, so a failure in the filing job is not caught
    ''' here. The synchronization context is ensured before the first await.
    ''' </summary>
    Private Async Sub InboxItemsItemAdd(sender As Object, e As OutlookItemEventArgs)
        DMFApplication.Current.EnsureSynchronizationContext()

        Trace.WriteInformation("Inbox ItemAdd has been triggered")

        ' EmailFilingJob takes a list of items, so the single new item is wrapped in a one-element
        ' list.
        Dim listOfOne = New List(Of Object)({e.Item})
        Await New EmailFilingJob(Me, listOfOne, RulesProvider.All, False).RunIncomingRulesAsync()
    End Sub

    Private Async Sub SentItemsItemAdd(sender As Object, e As OutlookItemEventArgs)
        DMFApplication.Current.EnsureSynchronizationContext()

        Trace.WriteInformation("Sent Items ItemAdd has been triggered")

        Dim listOfOne = New List(Of Object)({e.Item})
        Await New EmailFilingJob(Me, listOfOne, RulesProvider.All, False).RunOutgoingRulesAsync()
    End Sub

    Private Async Sub mvHomeSharePointSave_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles OESharePointSave.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()
        Try
            Await MessageHelper.SaveSelectedAsync(CurrentInstance.HostApplication, control, Nothing, GetOutlookItems(), GetClsOutlookExplorer())
        Catch ex As Exception
            ' The exception is matched by its exact message text. "Unknown Type." produces the
            ' invalid-type notice, and any other error gets the generic error box.
            If ex.Message = "Unknown Type." Then
                DMFMessageBox.ShowInformation(DMFLanguageCentre._SaveInvalidType)
                Trace.WriteError(ex)
            Else
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the SharePoint save handler, this ensures the synchronization context inside the Try,
    ''' so a failure there is also logged and reported.
    ''' </summary>
    Private Async Sub DmfSaveOpenMessage_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles dmfSaveOpenMessage.OnClick
        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            Await MessageHelper.SaveAsync(CurrentInstance.HostApplication, True, False, GetOutlookItems(), GetClsOutlookExplorer())
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        End Try
    End Sub

    ''' <summary>
    ''' Reads a filing tag from each selected email's sender, then saves the tagged attachments
    ''' using the corporate filing rules.
    ''' </summary>
    Private Async Sub TagAndSaveButtonInlineOnClick(sender As Object, control As IRibbonControl, pressed As Boolean)
        Dim emailMessages As Selection = Nothing

        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            emailMessages = MessageHelper.GetActiveSelection(CurrentInstance.HostApplication, control)

            ' The selection's items are copied into a List, so both steps below work on the same
            ' managed collection.
            Dim mailItemsList = emailMessages.OfType(Of Object)().ToList()

            ' Get the Filing Tag from the Sender of the Email
            InsertFilingTagFromSender(sender, control, mailItemsList)

            'Save attachments that have a Filing Tag in the destination folder.
            Await SaveEmailsUsingCorporateFilingRulesAsync(mailItemsList)
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        Finally
            ' Release the selection, it is no longer required.
            If emailMessages IsNot Nothing Then
                ' Runs in Finally, so the selection is released on both success and failure. If
                ' GetActiveSelection threw, the variable is still Nothing and nothing is released.
                Marshal.ReleaseComObject(emailMessages)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Tags the selected emails from search-form criteria and saves their attachments, then
    ''' releases the selection the same way as the inline handler.
    ''' </summary>
    Private Async Sub TagAndSaveExplorerSearchFilingTagOnClick(sender As Object, control As IRibbonControl, pressed As Boolean)
        Dim selItems As Selection = Nothing

        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            selItems = MessageHelper.GetActiveSelection(CurrentInstance.HostApplication, control)

            'Show the search form, and use the entered criteria to tag selected emails and save corresponding attachments.
            Await TagAndSaveSelectedEmailsAsync(selItems)
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        Finally
            ' Release the selection, it is no longer required.
            If selItems IsNot Nothing Then
                Marshal.ReleaseComObject(selItems)
            End If
        End Try
    End Sub
End Class
End Namespace
