' Keeps Outlook folders in line with the DMF favorites, runs the add-in's shutdown work and wires
' Sent Items events. SyncDMFFavoritesAndOutlookFolders starts a threaded FavoritesSynchronizer
' when Exchange is online, and its completion event leads to synchComplete. When Exchange is
' offline it connects folder event handlers and starts favSyncTimer, which synchComplete later
' disposes. Both AddinBeginShutdown and, for one shutdown behavior, Quit route to
' HandleAddinBeginShutdown, which pushes rules, the server tree and favorites to the local
' service. FavHandler, favSyncTimer and oExplorerCode are shared module state that these methods
' replace or update in turn.
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports LorneLor
Imports Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.WPFExtensions.Models

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Works only when CreateMapiFolder is on, and otherwise removes the SharePoint sub-favourites.
    ''' A session with no Exchange connection at all does nothing here, not even connecting folder
    ''' event handlers, because the olNoExchange test has no Else.
    ''' </summary>
    Public Sub SyncDMFFavoritesAndOutlookFolders(ByRef oOutlookApp As Object)

        If DMFUtilities.DMFSettings.Current.CreateMapiFolder.Value Then
            Try

                If DMFUtilities.DMFRegistryInterface.GetFavoritesRequireUpdate() Then

                    If OutlookApp.Session.ExchangeConnectionMode <> OlExchangeConnectionMode.olNoExchange Then

                        ' Only modes outside these four offline or disconnected states start a
                        ' real sync; the four listed modes fall through to the retry branch.
                        If OutlookApp.Session.ExchangeConnectionMode <> OlExchangeConnectionMode.olCachedOffline AndAlso OutlookApp.Session.ExchangeConnectionMode <> OlExchangeConnectionMode.olOffline AndAlso OutlookApp.Session.ExchangeConnectionMode <> OlExchangeConnectionMode.olDisconnected AndAlso OutlookApp.Session.ExchangeConnectionMode <> OlExchangeConnectionMode.olCachedDisconnected Then
                            ' The synchronizer receives the oOutlookApp argument, while the
                            ' connection-mode checks above read the module's OutlookApp property.
                            Dim fSync As DMFOutlookCore.FavoritesSynchronizer = New DMFOutlookCore.FavoritesSynchronizer(oOutlookApp)
                            ' The handler is attached before the threaded start, so a fast
                            ' completion still reaches synchComplete, which disposes any retry
                            ' timer and reconnects folder events.
                            AddHandler fSync.synchComplete, AddressOf synchComplete
                            fSync.synchronizeThreaded(True)

                        Else
                            DMFUtilities.Trace.WriteError("SyncDMFFavoritesAndOutlookFolders - Could not sync favorites because Outlook is disconnected. " & OutlookApp.Session.ExchangeConnectionMode.ToString)
                            ConnectFavoriteFolderEventHandlers()

                            ' The counter grows on every disconnected call, but the timer takes a
                            ' boxed copy once, at creation. For example, the first call boxes 1,
                            ' and later calls raise syncAttempts to 2 and 3 while the timer state
                            ' stays 1.
                            syncAttempts += 1
                            If IsNothing(favSyncTimer) Then
                                ' A due time of 0 fires favSyncHandler at once on a thread-pool
                                ' thread and then every 5000 ms until synchComplete disposes the
                                ' timer. The IsNothing guard keeps repeated calls from stacking
                                ' timers.
                                favSyncTimer = New System.Threading.Timer(AddressOf favSyncHandler, CType(syncAttempts, Object), 0, 5000)

                            End If

                        End If

                    End If

                Else
                    ' No favorites update is pending, so only the event wiring and, when the
                    ' session is online, the offline check against the inbox and the current user
                    ' name run.
                    DMFUtilities.Trace.WriteInformation("SyncDMFFavoritesAndOutlookFolders - No sync required.")
                    ConnectFavoriteFolderEventHandlers()
                    If Not CType(HostApplication, Microsoft.Office.Interop.Outlook.Application).Session.Offline Then

                        Dim olNs As Microsoft.Office.Interop.Outlook.NameSpace = HostApplication.GetNamespace("MAPI")
                        Dim inbox = olNs.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
                        Dim iThread As DMFOutlookCore.OfflineChecker = New DMFOutlookCore.OfflineChecker(oExplorerCode, HostApplication, inbox,
                           olNs.CurrentUser.Name)
                        iThread.synchronizeThreaded(True)

                    End If


                End If

            Catch ex As System.Exception
                DMFUtilities.Trace.WriteError("SyncDMFFavoritesAndOutlookFolders - " & ex.ToString)
            End Try
        Else
            DeleteSharepointSubFavourites()
        End If
    End Sub
    ''' <summary>
    ''' Replaces FavHandler with a new clsFolderEvents connected to the DMF SharePoint folder and
    ''' its children, then hands fresh settings to oExplorerCode. Exceptions are logged at
    ''' information level and are not rethrown.
    ''' </summary>
    Private Sub ConnectFavoriteFolderEventHandlers()

        Try
            Dim root As MAPIFolder
            root = GetDMFSharePointOutlookFolder()

            ' If GetDMFSharePointOutlookFolder returns Nothing, this line throws into the Catch,
            ' and the settings step below is skipped.
            Dim path = root.FolderPath
            DMFUtilities.Trace.WriteInformation($"Connecting Favorite folder events to children of {path} folder.")
            ' The old handler is disposed before its replacement is built, so repeated calls keep
            ' a single FavHandler.
            FavHandler?.Dispose()
            FavHandler = New clsFolderEvents(Me)
            FavHandler.ConnectTo(root, True, True)

            Dim olNs As Microsoft.Office.Interop.Outlook.NameSpace = HostApplication.GetNamespace("MAPI")
            Dim inbox = olNs.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            Dim settings = LorneLor.CommonFunctions.getSettings()
            ' The standard multi-save options are initialised on the settings object before
            ' oExplorerCode receives it.
            settings.InitialiseStandardMultiSaveOptions()


            oExplorerCode.SetSettings(settings)


        Catch ex As System.Exception
            DMFUtilities.Trace.WriteInformation("Error in ConnectFavoriteFolderEventHandlers. " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' This parameterless overload is the form attached to the synchronizer's synchComplete event,
    ''' and it always asks for the offline check.
    ''' </summary>
    Private Sub synchComplete()
        synchComplete(True)
    End Sub
    ''' <summary>
    ''' Repeats the folder-event and settings wiring of ConnectFavoriteFolderEventHandlers, then
    ''' optionally starts an OfflineChecker.
    ''' </summary>
    Private Sub synchComplete(checkoffline As Boolean)
        ' The timer is stopped first, before the setting test, so the retry loop ends even when
        ' CreateMapiFolder has since been turned off.
        If Not IsNothing(favSyncTimer) Then
            favSyncTimer.Dispose()
            favSyncTimer = Nothing
        End If
        Try
            If DMFUtilities.DMFSettings.Current.CreateMapiFolder.Value = False Then
                Exit Sub
            End If
            Dim root As MAPIFolder
            root = GetDMFSharePointOutlookFolder()

            Dim path = root.FolderPath
            DMFUtilities.Trace.WriteInformation($"Connecting Favorite folder events to children of {path} folder.")
            FavHandler?.Dispose()
            FavHandler = New clsFolderEvents(Me)
            FavHandler.ConnectTo(root, True, True)

            Dim olNs As Microsoft.Office.Interop.Outlook.NameSpace = HostApplication.GetNamespace("MAPI")
            Dim inbox = olNs.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            Dim settings = LorneLor.CommonFunctions.getSettings()
            settings.InitialiseStandardMultiSaveOptions()


            oExplorerCode.SetSettings(settings)

            ' When checkoffline is False, or the session is offline, no OfflineChecker starts; the
            ' shown caller always passes True.
            If checkoffline AndAlso Not CType(HostApplication, Microsoft.Office.Interop.Outlook.Application).Session.Offline Then


                Dim iThread As DMFOutlookCore.OfflineChecker = New DMFOutlookCore.OfflineChecker(oExplorerCode, HostApplication, inbox,
                   olNs.CurrentUser.Name)
                iThread.synchronizeThreaded(True)

            End If

        Catch ex As System.Exception
            DMFUtilities.Trace.WriteInformation("Error in synchComnplete. " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This runs on the framework's AddinBeginShutdown event and shares its work with the Quit
    ''' path.
    ''' </summary>
    Private Sub AddinModule_OnBeginShutdown(sender As Object, e As EventArgs) Handles Me.AddinBeginShutdown
        HandleAddinBeginShutdown()
    End Sub

    Private Sub adxOutlookEvents_Quit(sender As Object, e As EventArgs) Handles adxOutlookEvents.Quit

        ' Only for shutdown behavior value 1 does Quit run the shutdown work; for any other value,
        ' the AddinBeginShutdown handler does it.
        If OutlookShutdownBehavior = CType(1, AddinExpress.MSO.OutlookShutdownBehavior) Then
            ' If running Outlook 2007 or earlier (or in 2010 using Internet Only shutdown option),
            ' addin does NOT receive "AddinBeginShutdown' event.
            ' At this stage, we should do same thing as if "AddinBeginShutdown' was called.
            HandleAddinBeginShutdown()
        End If

    End Sub

    Private Sub HandleAddinBeginShutdown()
        'tasks to be completed at beginning of shut down.

        Try
            ' All steps share one Try, in order: telemetry, clearing corporate rules, saving
            ' ServersTree, and updating FavsTree. A failure in an earlier step skips every later
            ' one, including the page-state reset.
            TelemetryServiceClient.TrackEvent("OutlookShutdown")
            ' Each RunOnChannel call gets its own channel action, so the three service calls are
            ' issued one after another.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy As ILocalDMFServiceNoCallBack)
                                                                       proxy.ClearCorporateRules(DMFUtilities.DMFSettings.Current.CorporateRulesFilePath.Value)
                                                                   End Sub)

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy As ILocalDMFServiceNoCallBack)
                                                                       proxy.SaveSharePointTree(ServersTree, True, True)
                                                                   End Sub)

            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy As ILocalDMFServiceNoCallBack)
                                                                       proxy.UpdateFavorites(FavsTree, False)
                                                                   End Sub)
            ' Page fields and the open forms list are cleared only after the service calls
            ' succeed.
            PageTitle = ""
            PageType = ""
            PageControl = Nothing
            DMFOutlookFormsManager.Items.Clear()
        Catch ex As System.Exception
            ' Only the exception message is logged here, without the stack trace.
            DMFUtilities.Trace.WriteError("AddinModule_OnBeginShutdown" & Environment.NewLine &
                               ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Logs Add-in Express errors and sets Handled, so the framework treats the error as dealt with
    ''' after it is traced.
    ''' </summary>
    Private Sub AddinModule_OnError(e As ADXErrorEventArgs) Handles Me.OnError

        DMFUtilities.Trace.WriteError("Addin Express Error" & Environment.NewLine &
                                e.ADXError.Message)

        e.Handled = True
    End Sub


    ''' <summary>
    ''' EnableSaveOnSendForSecondaryMailboxes chooses between wiring every non-public-folder store
    ''' and wiring the primary Sent Items folder only.
    ''' </summary>
    Private Sub SetupSentItemsEvents()
        If DMFUtilities.DMFSettings.Current.EnableSaveOnSendForSecondaryMailboxes.Value Then
            SetupSentItemsEventsForAllMailboxes()
        Else
            SetupSentItemsEventsForPrimarySentItemsFolder()
        End If
    End Sub

    ''' <summary>
    ''' Calls SentItemsEvents.Initialize once, for the default Sent Items folder of the MAPI
    ''' namespace. The outer Try catches a failing GetDefaultFolder, and the inner Try catches a
    ''' failing Initialize; both only log a warning.
    ''' </summary>
    Private Sub SetupSentItemsEventsForPrimarySentItemsFolder()
        DMFUtilities.Trace.WriteInformation("Setting up Sent Items Events for primary SentItems folder")
        Dim ns As Microsoft.Office.Interop.Outlook.NameSpace = CType(HostApplication.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace)
        Try
            ' This code was extended to catch the problem case of having a secondary mailbox open in cached mode,
            ' in which shared root folder throws an exception when trying to get its default folder (case 18066).

            Dim sentItems As Microsoft.Office.Interop.Outlook.MAPIFolder = CType(ns.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail), Microsoft.Office.Interop.Outlook.MAPIFolder)
            Try
                SentItemsEvents.Initialize(Me, CType(sentItems, Microsoft.Office.Interop.Outlook.MAPIFolder))
            Catch ex As System.Exception
                ' do nothing, there is something wrong with the sent items folder for this mailbox
                DMFUtilities.Trace.WriteWarning(String.Format("{0}: Exception occurred for primary SentItems folder:  {1}", "SetupSentItemsEventsForPrimarySentItemsFolder", ex))
            Finally
                ' The folder is released after Initialize returns or fails, so a SentItemsEvents
                ' that needs the folder must hold its own reference.
                If Not (IsNothing(sentItems)) Then
                    Marshal.ReleaseComObject(sentItems)
                End If
            End Try
        Catch ex As System.Exception
            ' do nothing, there is something wrong with the sent items folder for this mailbox
            DMFUtilities.Trace.WriteWarning(String.Format("{0}: Exception occurred for primary SentItems folder:  {1}", "SetupSentItemsEventsForPrimarySentItemsFolder", ex))
        Finally
            ' The namespace is released in the outer Finally, after the folder, and the finished
            ' message is logged whether or not setup succeeded.
            If Not (IsNothing(ns)) Then
                Marshal.ReleaseComObject(ns)
            End If
            DMFUtilities.Trace.WriteInformation("Finished setting up Sent Items Events for primary SentItems folder")
        End Try
    End Sub

    ''' <summary>
    ''' Walks every store in the profile and skips Exchange public-folder stores. Each remaining
    ''' store is wired inside its own Try, so one failing mailbox, such as a cached secondary
    ''' mailbox, does not stop the rest.
    ''' </summary>
    Private Sub SetupSentItemsEventsForAllMailboxes()
        DMFUtilities.Trace.WriteInformation("Setting up Sent Items Events for all mailboxes")
        Dim ns As Microsoft.Office.Interop.Outlook.NameSpace = CType(HostApplication.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace)
        Try
            Dim mailStores As Microsoft.Office.Interop.Outlook.Stores = ns.Stores
            For Each store As Microsoft.Office.Interop.Outlook.Store In mailStores
                If store.ExchangeStoreType <> OlExchangeStoreType.olExchangePublicFolder Then
                    ' This code was extended to catch the problem case of having a secondary mailbox open in cached mode,
                    ' in which shared root folder throws an exception when trying to get its default folder (case 18066).
                    Try
                        ' GetDefaultFolder may throw for a store; that case is caught by the outer
                        ' per-store Catch and logged with the store's display name.
                        Dim sentItems As Microsoft.Office.Interop.Outlook.MAPIFolder = CType(store.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail), Microsoft.Office.Interop.Outlook.MAPIFolder)
                        Try
                            ' Initialize runs once per qualifying store with that store's Sent
                            ' Items folder.
                            SentItemsEvents.Initialize(Me, CType(sentItems, Microsoft.Office.Interop.Outlook.MAPIFolder))
                        Catch ex As System.Exception
                            DMFUtilities.Trace.WriteWarning(String.Format("{0}: Exception occurred for mailbox: {1}:  {2}", "SetupSentItemsEventsForAllMailboxes", store.DisplayName, ex))
                        Finally
                            If Not (IsNothing(sentItems)) Then
                                Marshal.ReleaseComObject(sentItems)
                            End If
                        End Try
                    Catch ex As System.Exception
                        DMFUtilities.Trace.WriteWarning(String.Format("{0}: Exception occurred for mailbox: {1}:  {2}", "SetupSentItemsEventsForAllMailboxes", store.DisplayName, ex))
                    End Try
                End If
            Next

        Catch ex As System.Exception
            ' Reaching here means getting or enumerating the Stores collection failed, which ends
            ' the loop for all remaining stores.
            DMFUtilities.Trace.WriteError(ex)
        Finally
            If Not (IsNothing(ns)) Then
                Marshal.ReleaseComObject(ns)
            End If
            DMFUtilities.Trace.WriteInformation("Finished setting up Sent Items Events for all mailboxes")
        End Try
    End Sub

    ''' <summary>
    ''' Only traces the preference category; the change itself is not acted on.
    ''' </summary>
    Private Sub PreferenceChangingHandler(ByVal sender As Object, ByVal e As Microsoft.Win32.UserPreferenceChangingEventArgs)
        DMFUtilities.Trace.WriteInformation("UserPreferenceChanging event raised. " & e.Category.ToString)
    End Sub

    Private Sub PreferenceChangedHandler(ByVal sender As Object, ByVal e As Microsoft.Win32.UserPreferenceChangedEventArgs)
        ' Traces the category again after the change and does nothing else.
        DMFUtilities.Trace.WriteInformation($"UserPreferenceChanged event raised. {e.Category}")
    End Sub

    ''' <summary>
    ''' Logs the full text of an unhandled exception object; the event arguments are not altered.
    ''' </summary>
    Private Sub DMFAddinExceptionHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        DMFUtilities.Trace.WriteError("An unhandled exception was received from the Outlook 2010 Add-in." & Environment.NewLine & Environment.NewLine & e.ExceptionObject.ToString)
    End Sub

    Private Sub DMFAddinThreadHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' Logs the full text of a thread exception; the exception is not rethrown.
        DMFUtilities.Trace.WriteError("An unhandled thread exception was received from the Outlook 2010 Add-in." & Environment.NewLine & Environment.NewLine & e.Exception.ToString)
    End Sub


End Class
End Namespace
