' Hooks the add-in into the Outlook explorer. At setup it records the active explorer and, when
' any email filing rule source is configured, attaches folder monitors to the inbox and sent items
' of each store that is not a public folder store. Explorer events drive everything after that: a
' new explorer triggers setup only while no explorer is tracked, closing the tracked explorer
' clears and releases it, and each folder switch decides whether the add-in form is enabled,
' disabled or put into web view. Folder classification compares a folder against the one returned
' by GetDMFSharePointOutlookFolder by entry ID, store ID and path, and every lookup releases its
' COM reference in a Finally block.
Imports System.Runtime.InteropServices
Imports DMFUtilities
Imports System.Threading
Imports System.Windows.Interop
Imports System.Collections.Generic

Imports RallaVik.DMF.Outlook.Rules
Imports RallaVik.DMF.OutlookShared.BackStageView
Imports RallaVik.DMF.OutlookShared.Monitor
Imports RallaVik.DMF.OutlookShared.Rules
Imports RallaVik.DMF.WPFExtensions.TreeView
Imports RallaVik.DMF.Extensibility.Email
Imports System.Runtime.CompilerServices
Imports RallaVik.DMF.Outlook.Utils
Imports RallaVik.DMF.ServiceProxy

Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports Microsoft.Office.Core
Imports RallaVik.DMF.Extensibility
Imports DMFOutlookCore
Imports Microsoft.Office.Interop.Outlook
Imports System.ComponentModel.Composition.Hosting

Imports RallaVik.DMF.OutlookShared

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
    Implements IDmfOutlookAddIn
    Implements IRibbonExtensibility



    ''' <summary>
    ''' Sets CurrentExplorer from ActiveExplorer and registers mail monitors when rules are enabled;
    ''' any exception is logged and not rethrown, so callers such as oExplorers_NewExplorer carry
    ''' on.
    ''' </summary>
    Private Sub SetupDMFInOutlook2007()
        Dim oExplorerBar As Folder = Nothing
        Dim oNamespace As [NameSpace] = Nothing
        Dim oSharedTodoFolder As MAPIFolder = Nothing
        Dim oPublicTodoFolder As Folder = Nothing


        Try
            LorneLor.CommonFunctions.getSettings()
            Trace.WriteInformation("SetupDMFInOutlook" + Environment.NewLine _
                + Err.Number.ToString & Environment.NewLine _
                + Err.Description & Environment.NewLine + "START FUNCTION")

            ' With no explorers only a warning is logged; execution still continues and
            ' CurrentExplorer is assigned from ActiveExplorer, which can then be Nothing.
            If Me.HostApplication.Explorers.Count = 0 Then
                Trace.WriteWarning("SetupDMFInOutlook" + Environment.NewLine _
                    + Err.Number.ToString & Environment.NewLine _
                    + Err.Description & Environment.NewLine + "No Explorers found. HostApplication.Explorers.Count is 0.")
            ElseIf Me.HostApplication.ActiveExplorer Is Nothing Then
                Trace.WriteError("SetupDMFInOutlook" + Environment.NewLine _
                    + Err.Number.ToString & Environment.NewLine _
                    + Err.Description & Environment.NewLine + "me.HostApplication.ActiveExplorer Is Nothing")
                ' The Outlook Explorers collection is 1-based, so Item(1) is the first open
                ' explorer; activating it is an attempt to give ActiveExplorer a value before it
                ' is read below.
                Me.HostApplication.Explorers.Item(1).Activate()

                If Me.HostApplication.ActiveExplorer Is Nothing Then
                    Trace.WriteError("SetupDMFInOutlook" + Environment.NewLine _
                        + Err.Number.ToString & Environment.NewLine _
                        + Err.Description & Environment.NewLine + "me.HostApplication.ActiveExplorer Is STILL Nothing")
                End If
            End If

            ' CurrentExplorer is the field named in the Handles clauses further down, so assigning
            ' it attaches the Close and BeforeFolderSwitch handlers to this explorer.
            CurrentExplorer = Me.HostApplication.ActiveExplorer
            oNamespace = Me.HostApplication.GetNamespace("MAPI")

            ' Folder monitors are created only when AreEmailFilingRulesEnabled finds at least one
            ' configured rule source.
            If AreEmailFilingRulesEnabled() Then
                RegisterMailboxFoldersForEmailMonitoring(oNamespace)
            End If


            Trace.WriteInformation("SetupDMFInOutlook" + Environment.NewLine _
                & Err.Number.ToString & Environment.NewLine _
                & Err.Description & Environment.NewLine + "END FUNCTION")
        Catch x As Exception
            Trace.WriteError("SetupDMFInOutlook" & Environment.NewLine + x.ToString)
        Finally
            ' Releasing in Finally frees the namespace reference even when setup throws; a failed
            ' release is caught and logged here so it cannot escape the Finally block.
            Try
                If Not IsNothing(oExplorerBar) Then
                    Marshal.ReleaseComObject(oExplorerBar)
                End If

                If Not IsNothing(oNamespace) Then
                    Marshal.ReleaseComObject(oNamespace)
                End If

                If Not IsNothing(oSharedTodoFolder) Then
                    Marshal.ReleaseComObject(oSharedTodoFolder)
                End If

                If Not IsNothing(oPublicTodoFolder) Then
                    Marshal.ReleaseComObject(oPublicTodoFolder)
                End If
            Catch x As Exception
                Trace.WriteError("SetupDMFInOutlook" + Environment.NewLine + _
                    Environment.NewLine + "Error releasing COM object. " + x.ToString)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Stores whose ExchangeStoreType is olExchangePublicFolder are skipped; every other store,
    ''' non-Exchange ones included, is passed on to RegisterMailboxFolders.
    ''' </summary>
    Private Sub RegisterMailboxFoldersForEmailMonitoring(ns As [NameSpace])
        Trace.WriteInformation($"{NameOf(RegisterMailboxFoldersForEmailMonitoring)}: Starting to register mailbox folders for email monitoring.")
        Try
            ' The same path-to-flag dictionary from the settings is shared by every store in the
            ' loop.
            Dim mailboxMonitoring = DMFSettings.Current.MailboxMonitoring.Values
            Dim mailBoxes As Stores = ns.Stores

            For Each mailBox As Store In mailBoxes
                If mailBox.ExchangeStoreType <> OlExchangeStoreType.olExchangePublicFolder Then
                    Me.RegisterMailboxFolders(mailBox, mailboxMonitoring)
                End If
            Next
        Catch ex As Exception
            ' This catch covers failures of the loop as a whole, which stop the remaining stores;
            ' per-store failures are caught inside RegisterMailboxFolders and never reach it.
            Trace.WriteError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The default folders are held as Object, so SetupMonitoringForFolder reads FolderPath
    ''' late-bound.
    ''' </summary>
    Private Sub RegisterMailboxFolders(mailBox As Store, mailboxMonitoring As Dictionary(Of String, Boolean))
        Try
            Dim inbox As Object = mailBox.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            Dim sentMail As Object = mailBox.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)


            ' The folder references are released only when monitor setup throws; on success they
            ' are not released here.
            Try
                SetupMonitoringForFolder(mailBox, inbox, mailboxMonitoring, True)
                SetupMonitoringForFolder(mailBox, sentMail, mailboxMonitoring, False)

            Catch e As Exception
                Trace.WriteWarning($"{NameOf(RegisterMailboxFoldersForEmailMonitoring)}: Exception occurred for mailbox: {mailBox.DisplayName}: " _
                                        & $" {e.ToString()}")
                If Not IsNothing(inbox) Then
                    Marshal.ReleaseComObject(inbox)
                End If
                If Not IsNothing(sentMail) Then
                    Marshal.ReleaseComObject(sentMail)
                End If
            End Try

        Catch ex As Exception
            ' This outer catch covers GetDefaultFolder itself, so a store that cannot supply its
            ' inbox or sent folder is logged and skipped without stopping the other stores.
            Trace.WriteWarning($"{NameOf(RegisterMailboxFoldersForEmailMonitoring)}: Exception occurred for mailbox: {mailBox.DisplayName}: " _
                                                  & $" {ex.ToString()}")
        End Try
    End Sub

    ''' <summary>
    ''' An explicit entry for the folder path wins: True creates a monitor and False suppresses it.
    ''' A blank or unlisted path falls back to the store type. For example, an unlisted inbox on the
    ''' primary Exchange mailbox is monitored, while the same unlisted inbox on any other store is
    ''' not.
    ''' </summary>
    Private Sub SetupMonitoringForFolder(mailBox As Store, folder As Object, mailboxMonitoring As Dictionary(Of String, Boolean), isInbox As Boolean)
        If folder IsNot Nothing Then
            Dim folderPath As String = folder.FolderPath

            If Not String.IsNullOrWhiteSpace(folderPath) AndAlso mailboxMonitoring.ContainsKey(folderPath) Then
                If mailboxMonitoring.Item(folderPath) Then
                    Me.CreateFolderMonitor(folder, isInbox)
                End If
            Else
                If mailBox.ExchangeStoreType = OlExchangeStoreType.olPrimaryExchangeMailbox Then
                    Me.CreateFolderMonitor(folder, isInbox)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks rule sources in a fixed order: corporate file path, incoming rules, save-on-send
    ''' rules, then automatic predictive filing. It returns True at the first source that is enabled
    ''' and has a value. The corporate path test uses IsNullOrEmpty, so a whitespace-only path
    ''' counts as set, while the two rule texts must be non-whitespace.
    ''' </summary>
    Private Function AreEmailFilingRulesEnabled() As Boolean
        If DMFSettings.Current.EnableCorporateFilingRules.Value Then
            If Not String.IsNullOrEmpty(DMFSettings.Current.CorporateRulesFilePath?.Value) Then
                Return True
            End If
        End If

        If DMFSettings.Current.EnableIncomingRules.Value Then
            If Not String.IsNullOrWhiteSpace(DMFSettings.Current.IncomingRules?.Value) Then
                Return True
            End If
        End If

        If DMFSettings.Current.SaveOnSend.Value Then
            If Not String.IsNullOrWhiteSpace(DMFSettings.Current.SaveOnSendRules?.Value) Then
                Return True
            End If
        End If

        ' The local service is called only when none of the earlier sources returned True. The
        ' lambda writes the captured ruleFilePath, which stays empty if the service gives nothing
        ' back.
        If DMFSettings.Current.PredictiveEmailFilingLevel.Value = RallaVik.DMF.ServiceTypes.PredictiveFilingLevel.Automatic Then
            Dim ruleFilePath = String.Empty
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(service) ruleFilePath = service.GetPredictedFilingRuleFilePath(Environment.MachineName))
            If Not String.IsNullOrEmpty(ruleFilePath) Then
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' Inbox monitors watch MessageClass with a fixed False third argument and route new items to
    ''' InboxItemsItemAdd. Sent-item monitors watch Subject, take
    ''' ProcessOnlyCurrentMailItemForOutgoingRules as that argument and route to SentItemsItemAdd.
    ''' </summary>
    Private Sub CreateFolderMonitor(folder As Object, isInbox As Boolean)
        If isInbox Then
            Dim folderMonitor As New FolderMonitor(folder, MonitoredProperty.MessageClass, False)
            AddHandler folderMonitor.NewItem, AddressOf Me.InboxItemsItemAdd

        Else

            Dim folderMonitor As New FolderMonitor(folder, MonitoredProperty.Subject, DMFSettings.Current.ProcessOnlyCurrentMailItemForOutgoingRules.Value)
            AddHandler folderMonitor.NewItem, AddressOf Me.SentItemsItemAdd

        End If
    End Sub

    ''' <summary>
    ''' Setup runs only while CurrentExplorer is Nothing, so the first explorer, or one opened after
    ''' the tracked explorer closed, becomes the tracked one; later explorers are only logged. Every
    ''' progress message here is written at error level.
    ''' </summary>
    Private Sub oExplorers_NewExplorer(Explorer As Explorer)

        Try

            Trace.WriteError("oExplorers_NewExplorer" + Environment.NewLine + Err.Number.ToString _
                                  + Environment.NewLine + Err.Description + Environment.NewLine + "START")

            If Me.HostApplication.Explorers.Count > 0 Then
                Trace.WriteError("oExplorers_NewExplorer" + Environment.NewLine + Err.Number.ToString _
                                      + Environment.NewLine + Err.Description + Environment.NewLine + "Application.Explorers.Count > 0")

                ' Activating the new explorer makes it ActiveExplorer, which is the value
                ' SetupDMFInOutlook2007 reads.
                Explorer.Activate()

                If Me.HostApplication.ActiveExplorer IsNot Nothing Then
                    Trace.WriteError("oExplorers_NewExplorer" + Environment.NewLine + Err.Number.ToString _
                                        + Environment.NewLine + Err.Description + Environment.NewLine + "NOT(me.HostApplication.ActiveExplorer Is Nothing)")

                    If CurrentExplorer Is Nothing Then
                        Trace.WriteError("oExplorers_NewExplorer" + Environment.NewLine + Err.Number.ToString _
                                             + Environment.NewLine + Err.Description + Environment.NewLine + "CurrentExplorer Is Nothing")

                        SetupDMFInOutlook2007()
                    Else

                        Trace.WriteError("oExplorers_NewExplorer" + Environment.NewLine + Err.Number.ToString _
                                     + Environment.NewLine + Err.Description + Environment.NewLine + "NOT(CurrentExplorer Is Nothing)")

                    End If
                Else
                    Trace.WriteError("oExplorers_NewExplorer" + Environment.NewLine + Err.Number.ToString _
                                     + Environment.NewLine + Err.Description + Environment.NewLine + "me.HostApplication.ActiveExplorer Is Nothing")

                End If

            Else

                Trace.WriteError("oExplorers_NewExplorer" + Environment.NewLine + Err.Number.ToString _
                                 + Environment.NewLine + Err.Description + Environment.NewLine + "NOT(Application.Explorers.Count > 0)")

            End If


        Catch x As Exception
            Trace.WriteError("oExplorers_NewExplorer" & Environment.NewLine + x.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' The explorer is copied to a local and the field is cleared before release, which detaches
    ''' the event handlers first; the next NewExplorer event then sees Nothing and runs setup again.
    ''' </summary>
    Private Sub CurrentExplorer_Close() Handles CurrentExplorer.Close
        Try
            Dim closedExplorer = Me.CurrentExplorer
            Me.CurrentExplorer = Nothing
            Marshal.ReleaseComObject(closedExplorer)

        Catch x As Exception
            Trace.WriteError("CurrentExplorer_Close" & Environment.NewLine + x.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' TryEnter with no timeout returns False at once when ItemSelectLock is held, so a switch that
    ''' arrives during that work is ignored rather than waited for. The cancel argument is never
    ''' set, so the switch itself always proceeds.
    ''' </summary>
    Private Sub CurrentExplorer_BeforeFolderSwitch(ByVal newFolder As Object, ByRef cancel As Boolean) Handles CurrentExplorer.BeforeFolderSwitch

        If Monitor.TryEnter(ItemSelectLock) Then
            Try
                Trace.WriteInformation("Folder Switch")

                Dim treeView = GetDmfTreeView()

                If treeView Is Nothing Then
                    Trace.WriteError("Could not retrieve TreeView")
                    DisableAddInForm()
                    Exit Sub
                End If

                ' TryCast yields Nothing for objects that are not MAPIFolder, and
                ' IsSharePointFolderOrChildOf reports Nothing as outside the tree, so the form is
                ' disabled.
                Dim folder = TryCast(newFolder, MAPIFolder)
                HandleFolderSwitching(folder, treeView)
            Catch ex As Exception
                Trace.WriteError(ex)
            Finally
                Monitor.Exit(ItemSelectLock)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The checks run in order and the first match wins. A folder outside the tree disables the
    ''' form. Settings are then persisted for any folder inside the tree. Email management mode
    ''' enables the form whatever the folder description is, and only after that do description and
    ''' selection decide the view.
    ''' </summary>
    Private Sub HandleFolderSwitching(ByRef folder As MAPIFolder, ByRef treeView As TreeView)
        Dim isSharePointFolderTuple = IsSharePointFolderOrChildOf(folder)

        If Not isSharePointFolderTuple.Item3 Then
            Trace.WriteInformation("Folder is not a child of <SharePoint>")
            DisableAddInForm()
            Exit Sub
        End If

        ' Offline or disconnected state is only logged; handling continues normally.
        If IsOutlookOfflineOrDisconnected(HostApplication) Then
            Trace.WriteWarning("Outlook is offline or disconnected")
        End If

        PersistCurrentSettings()

        If treeView.CurrentMode = TreeMode.EmailManagement Then
            Me.EnableAddInForm()
            SetAddInFormViewMode(folder)
            Exit Sub
        End If

        Dim folderDescription = folder.Description
        Trace.WriteInformation($"Folder Description:{folderDescription}")

        ' Item2 is True for every in-tree folder that did not match by entry ID, store and path,
        ' because IsSharePointFolderOrChildOf returns the prefix result in both Item2 and Item3.
        ' Outside email management mode, only the exactly matched folder gets past this point.
        If isSharePointFolderTuple.Item2 Then
            DisableAddInForm()
            Exit Sub
        End If

        Dim selectedTreeItem = TryCast(treeView.SelectedItem, WPFExtensions.Models.TreeItemVM)

        If selectedTreeItem Is Nothing Then
            Trace.WriteInformation("No Selected Item")
            DisableAddInForm()
            Exit Sub
        End If

        ' Tree items that support web navigation but not normal navigation, with the Outlook file
        ' list hidden, disable both the form and the ribbon commands that need the file list.
        If Not treeView.IsFileListFromOutlookVisible AndAlso selectedTreeItem.SupportsWebNavigation AndAlso Not selectedTreeItem.SupportsNavigation Then ' open web view
            Trace.WriteInformation("Setting Web View mode")
            DisableAddInForm()
            Me.DisabledNonFileListCompatibleRibbonCommand()
            Exit Sub
        End If


        ' Past the Item2 check, Item1 is always True, since (True, False, True) is the only result
        ' with Item3 set and Item2 clear. SetSelectedItemFilterForSharePointFolder therefore
        ' always runs here, and it can replace folderDescription through its ByRef argument.
        If (isSharePointFolderTuple.Item1 OrElse
            String.IsNullOrWhiteSpace(folderDescription)) AndAlso
           Not SetSelectedItemFilterForSharePointFolder(folder, folderDescription) Then
            Trace.WriteWarning("Folder Description is empty and could not be set.")
            DisableAddInForm()
            Exit Sub
        End If

        ' The description text is compared ordinally, so only this exact group marker disables the
        ' form.
        If folderDescription.Equals("<GROUP/>", StringComparison.Ordinal) Then
            Trace.WriteInformation("Group Folder Description")
            DisableAddInForm()
            Exit Sub
        End If

        ' The form's folder path is set before the view mode is chosen, so both branches below see
        ' the current folder path.
        EnsureAddInFormFolderPath(folder.FullFolderPath)
        ' Web view is used only when the description starts with http (any case) and
        ' SetAddInFormViewModeToWebView returns True; otherwise the form falls back to the enabled
        ' normal view.
        If folderDescription.StartsWith("http", StringComparison.OrdinalIgnoreCase) AndAlso
            SetAddInFormViewModeToWebView(folder, folderDescription) Then
            DisableAddInForm()
            Me.DisabledNonFileListCompatibleRibbonCommand()
        Else
            Me.EnableAddInForm()
            SetAddInFormViewMode(folder)
        End If
    End Sub

    ''' <summary>
    ''' Loads the stored settings, pushes them into oExplorerCode and reads them back before saving,
    ''' so whatever oExplorerCode returns is what gets written.
    ''' </summary>
    Private Sub PersistCurrentSettings()
        Dim oMVappSettings As LorneLor.RallaVikSettings = LorneLor.CommonFunctions.getSettings()
        oExplorerCode.SetSettings(oMVappSettings)
        oMVappSettings = oExplorerCode.GetSettings()
        LorneLor.CommonFunctions.saveSettings(oMVappSettings)
    End Sub

    ''' <summary>
    ''' Returns True only when a filter was created and the resulting description is non-empty. The
    ''' caller's description is replaced by the new folder's description only when creation
    ''' succeeded. For example, if the created folder's description is empty, this returns False and
    ''' the caller disables the form.
    ''' </summary>
    Private Function SetSelectedItemFilterForSharePointFolder(folder As MAPIFolder, ByRef folderDescription As String) As Boolean
        Dim dmfSharePointFolder As MAPIFolder = Nothing

        Try
            dmfSharePointFolder = GetDMFSharePointOutlookFolder()

            If Not IsDMFOutlookFolder(folder, dmfSharePointFolder) Then
                Trace.WriteInformation("Folder is not SharePoint Folder.")
                Return False
            End If

            Dim treeView = GetDmfTreeView()
            Dim wasSelectedItemFilterSet = FolderUtils.CreateSelectedItemFilterAndFolder(folder, treeView)
            ' Item3 is read only when Item1 is True; on failure the incoming description is kept
            ' unchanged.
            folderDescription = If(wasSelectedItemFilterSet.Item1, wasSelectedItemFilterSet.Item3.Description, folderDescription)

            Return wasSelectedItemFilterSet.Item1 AndAlso
                   Not String.IsNullOrEmpty(folderDescription)
        Catch ex As Exception
            Trace.WriteError(ex)
        Finally
            If dmfSharePointFolder IsNot Nothing Then
                Marshal.ReleaseComObject(dmfSharePointFolder)
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Convenience overload that fetches the reference folder itself and releases it once the
    ''' comparison is done.
    ''' </summary>
    Private Function IsDMFOutlookFolder(folder As MAPIFolder) As Boolean
        Dim dmfSharePointFolder As MAPIFolder = GetDMFSharePointOutlookFolder()
        Try
            Return IsDMFOutlookFolder(folder, dmfSharePointFolder)
        Finally
            If dmfSharePointFolder IsNot Nothing Then
                Marshal.ReleaseComObject(dmfSharePointFolder)
            End If
        End Try
    End Function

    ''' <summary>
    ''' A match needs an equal entry ID, an equal store ID and an ordinally equal FolderPath. A
    ''' missing reference folder, a blank entry ID or path, or any COM exception gives False instead
    ''' of throwing.
    ''' </summary>
    Private Shared Function IsDMFOutlookFolder(folder As MAPIFolder, dmfSharePointFolder As MAPIFolder) As Boolean
        Try
            If dmfSharePointFolder Is Nothing Then
                Return False
            End If

            Dim folderEntryID = folder.EntryID

            If String.IsNullOrWhiteSpace(folderEntryID) Then
                Return False
            End If

            If folderEntryID <> dmfSharePointFolder.EntryID Then
                Return False
            End If

            If folder.StoreID <> dmfSharePointFolder.StoreID Then
                Return False
            End If

            Dim folderPath = folder.FolderPath

            If String.IsNullOrWhiteSpace(folderPath) Then
                Return False
            End If

            Return folderPath.Equals(dmfSharePointFolder.FolderPath, StringComparison.Ordinal)
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns (True, False, True) for the exact reference folder. For a folder in the same store
    ''' whose FullFolderPath starts with the reference path, it returns (False, True, True);
    ''' everything else gives all False. For example, with the reference at \\Box\Sites, the folder
    ''' \\Box\Sites\Docs yields (False, True, True).
    ''' </summary>
    Private Function IsSharePointFolderOrChildOf(ByVal folder As MAPIFolder) _
       As (IsSharePointFolder As Boolean, IsSharePointDeletedItemsFolder As Boolean, IsSharePointFolderOrChildOf As Boolean)
        Dim SharePointfolder As MAPIFolder = Nothing

        Try
            If folder Is Nothing Then
                Trace.WriteInformation("folder is nothing and is therefore not SharePoint Folder (or child of)")
                Return (False, False, False)
            End If

            SharePointfolder = GetDMFSharePointOutlookFolder()

            If IsDMFOutlookFolder(folder, SharePointfolder) Then
                Return (True, False, True)
            End If

            ' The null-conditional yields Nothing when no reference folder was found, which then
            ' returns all False.
            Dim StoreID As String = SharePointfolder?.StoreID

            If String.IsNullOrEmpty(StoreID) Then
                Return (False, False, False)
            End If

            If folder.StoreID <> StoreID Then
                Return (False, False, False)
            End If

            Dim folderPath = folder.FullFolderPath
            Dim SharePointfolderPath = SharePointfolder.FullFolderPath

            If String.IsNullOrWhiteSpace(SharePointfolderPath) Then
                Return (False, False, False)
            End If

            If String.IsNullOrEmpty(folderPath) Then
                Return (False, False, False)
            End If

            ' The prefix test is ordinal and case-sensitive, and the reference path itself also
            ' passes it.
            Dim isBelowSharePointFolder = folderPath.StartsWith(SharePointfolderPath, StringComparison.Ordinal)
            Return (False, isBelowSharePointFolder, isBelowSharePointFolder)
        Catch ex As Exception
            Trace.WriteError(ex)
            Return (False, False, False)
        Finally
            If SharePointfolder IsNot Nothing Then
                Marshal.ReleaseComObject(SharePointfolder)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Returns True when there is no active explorer, so callers are not blocked. Otherwise it
    ''' returns whether the explorer's current folder is the reference folder. The local
    ''' CurrentExplorer shadows the WithEvents field of the same name.
    ''' </summary>
    Public Function EnsureSharePointFolderIsSelected() As Boolean
        Dim CurrentExplorer = OutlookApplication?.ActiveExplorer()

        If CurrentExplorer Is Nothing Then
            Trace.WriteWarning("Could not retrieve Active Explorer")
            Return True
        End If

        Dim SharePointfolder As MAPIFolder = Nothing
        Dim explorerFolder As MAPIFolder = Nothing

        Try
            SharePointfolder = GetDMFSharePointOutlookFolder()
            explorerFolder = CurrentExplorer.CurrentFolder

            If IsDMFOutlookFolder(explorerFolder, SharePointfolder) Then
                Return True
            End If

            Return False
        Finally
            ' All three COM references are released on every path, including the early return with
            ' True.
            If explorerFolder IsNot Nothing Then
                Marshal.ReleaseComObject(explorerFolder)
            End If
            If SharePointfolder IsNot Nothing Then
                Marshal.ReleaseComObject(SharePointfolder)
            End If
            Marshal.ReleaseComObject(CurrentExplorer)
        End Try
    End Function

End Class

End Namespace
