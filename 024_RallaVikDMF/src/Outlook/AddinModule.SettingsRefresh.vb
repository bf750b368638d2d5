' Refreshes only the Outlook pane parts that a closed settings window marked as changed, and
' handles the ribbon clicks for save-and-send, opening files and adding favourites.
' RefreshAfterClosingSettingsWindowAsync checks the window's Require* flags in turn and hands
' server changes to RefreshServerTreeAsync. That method updates and saves the server collection,
' then shows or hides the search mode. Each ribbon handler calls EnsureSynchronizationContext
' before its first Await and traces any error it catches.
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.OutlookShared
Imports Microsoft.Office.Core
Imports RallaVik.DMF.WPFExtensions

Namespace Outlook
    Partial Public Class AddinModule
        Inherits AddinExpress.MSO.ADXAddinModule
        Implements IDmfOutlookAddIn, IRibbonExtensibility


#Region "Functions"

        ''' <summary>
        ''' The steps run in a fixed order: recent list, server tree, MAPI favourites, synced
        ''' favourites, then preview pane. Each step runs only when the window set its flag.
        ''' </summary>
        Private Async Function RefreshAfterClosingSettingsWindowAsync(settingsWindowTemp As SettingsWindow) As Task

            Dim dmfTreeView As TreeView.TreeView = GetDmfTreeView()

            ' Setting the mode to Recent again reloads the recent list, so this runs only when the
            ' tree is already showing it.
            If Not IsNothing(GetDmfTreeView()) AndAlso GetDmfTreeView.CurrentMode = TreeView.TreeMode.Recent AndAlso settingsWindowTemp.RequireRecentRefresh Then
                dmfTreeView.SetMode(TreeView.TreeMode.Recent)
            End If

            If settingsWindowTemp.RequireRefreshServerTree Then
                Await RefreshServerTreeAsync(settingsWindowTemp, dmfTreeView)
            End If

            If settingsWindowTemp.RequireMapiFolderRefresh Then
                ' When CreateMapiFolder is on, the favourites are rebuilt; when it is off, the
                ' SharePoint sub-favourites are removed instead.
                If DMFUtilities.DMFSettings.Current.CreateMapiFolder.Value Then
                    RefreshFavorites()
                Else
                    DeleteSharepointSubFavourites()
                End If
            End If

            If settingsWindowTemp.RequireSyncedFavoriteTreeRefresh AndAlso Not IsNothing(dmfTreeView) Then
                ' Synced favourites can be refreshed only when the tree's DataContext is a
                ' FavouriteRootVM; otherwise this step does nothing.
                Dim favouriteRootVM As Models.FavouriteRootVM = TryCast(dmfTreeView.DataContext, Models.FavouriteRootVM)
                If favouriteRootVM IsNot Nothing Then
                    Await dmfTreeView.RefreshSyncedFavoritesAfterUpdateAsync(favouriteRootVM, True)
                End If
            End If

            Dim fileListWithPreview As FileListWithPreview = GetFileListWithPreview()
            If Not IsNothing(fileListWithPreview) AndAlso settingsWindowTemp.RequirePreviewPaneRefresh Then
                fileListWithPreview.SetPreviewPaneLocation()
            End If

        End Function

        ''' <summary>
        ''' The servers are updated and saved before deleted ones are pruned from the search panel
        ''' and before the visibility check reads GetServers(), so the check sees the saved
        ''' collection.
        ''' </summary>
        Private Async Function RefreshServerTreeAsync(settingsWindowTemp As SettingsWindow, dmfTreeView As TreeView.TreeView) As Task

            Dim searchPanel As Search.SearchPanel = Nothing
            ' With no current pane, searchPanel stays Nothing; the server update and pruning still
            ' run, but the mode selector is left alone.
            Dim dmfPane As AddinExpress.OL.ADXOlForm = Me.OutlookPane.GetCurrentForm()
            If Not IsNothing(dmfPane) Then
                searchPanel = CType(dmfPane, OutlookPane).DMFOutlookTabs.DMFSearchPanel
            End If

            UpdateServers(settingsWindowTemp, searchPanel)
            DMFUtilities.ServerCollection.SaveChanges()

            RemoveDeletedServersFromSearchPanel(settingsWindowTemp, searchPanel)

            ' Search stays available if the panel still lists search servers, or if any stored
            ' server has search set. For example, with an empty panel and one server whose search
            ' is True, the mode is shown.
            If (Not IsNothing(searchPanel) AndAlso Not IsNothing(searchPanel.SearchServers) AndAlso searchPanel.SearchServers.Count > 0) OrElse
                (Not IsNothing(DMFUtilities.ServerCollection.Current) AndAlso Not IsNothing(
                    DMFUtilities.ServerCollection.Current.GetServers()) AndAlso
                DMFUtilities.ServerCollection.Current.GetServers().Any(Function(s) s.search)) Then
                If Not IsNothing(dmfPane) Then
                    CType(dmfPane, OutlookPane).DMFOutlookTabs.OutlookModeSelector.ShowMode(WPFExtensions.Windows.ViewMode.Search)
                End If
            Else
                If Not IsNothing(dmfPane) Then
                    CType(dmfPane, OutlookPane).DMFOutlookTabs.OutlookModeSelector.HideMode(WPFExtensions.Windows.ViewMode.Search)
                    ' When search is hidden while the tree is in Search mode, the pane switches
                    ' back to the DMF view, so the tree is not left in a mode whose selector is
                    ' gone.
                    If Not IsNothing(dmfTreeView) AndAlso dmfTreeView.CurrentMode = TreeView.TreeMode.Search Then
                        CType(dmfPane, OutlookPane).DMFOutlookTabs.SetMode(WPFExtensions.Windows.ViewMode.DMF, Nothing, False)
                    End If
                End If

            End If

            ' The collection is saved again after the mode changes, and then the window saves its
            ' own settings.
            DMFUtilities.ServerCollection.SaveChanges()
            Await settingsWindowTemp.SaveSettingsChangesAsync()

        End Function

#End Region 'Functions

#Region "OL Event Handlers"

        ''' <summary>
        ''' This handler and the message-tab handler below differ only in the isInlineResponse
        ''' value: False here, True there.
        ''' </summary>
        Private Async Sub dmfSaveAndSend_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles dmfSaveAndSend.OnClick

            ' This runs before the first Await, so the context it ensures is the one the
            ' continuation captures.
            DmfApplication.Current.EnsureSynchronizationContext()
            Await SaveAndSendAsync(False)

        End Sub

        Private Async Sub dmfMessageTabSendAndSave_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles dmfMessageTabSendAndSave.OnClick

            DmfApplication.Current.EnsureSynchronizationContext()
            Await SaveAndSendAsync(True)

        End Sub

        ''' <summary>
        ''' Any exception is traced and a generic error box is shown, so nothing escapes into the
        ''' Async Sub callers.
        ''' </summary>
        Private Async Function SaveAndSendAsync(isInlineResponse As Boolean) As Task

            Try

                Await MessageHelper.SendAndSaveAsync(CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application), isInlineResponse, Me.GetOutlookItems(), Me.GetClsOutlookExplorer())

            Catch ex As Exception

                DMFUtilities.Trace.WriteError(ex)

                DMFUtilities.DMFMessageBox.ShowError()

            End Try

        End Function

        ''' <summary>
        ''' In Search mode, or in Favorites mode with a saved search selected, the file list adds
        ''' the favourite. Otherwise the tree adds the selected location if it allows it, or an
        ''' information message is shown.
        ''' </summary>
        Private Async Sub AddFavorite()
            Dim dmfTreeView As TreeView.TreeView = GetDmfTreeView()
            If dmfTreeView Is Nothing Then Return
            If dmfTreeView.CurrentMode = TreeView.TreeMode.Search OrElse (dmfTreeView.CurrentMode = TreeView.TreeMode.Favorites AndAlso TypeOf dmfTreeView.SelectedItem Is DMF.WPFExtensions.Models.SearchVM) Then

                ' If there is no file list with preview, ?. gives Nothing and no favourite is
                ' added.
                Dim fileList As FileList = GetFileListWithPreview()?.FileList

                If fileList IsNot Nothing Then
                    fileList.AddFavorite_Executed()
                End If
            Else
                If dmfTreeView.AddFavoriteCanExecute Then
                    Await dmfTreeView.AddFavoriteExecutedAsync

                Else
                    DMFUtilities.DMFMessageBox.ShowInformation("You can't add this location to " & System.Windows.Application.Current.Resources("_DMF_P6_MyFavorites").ToString & ".")
                End If

            End If
        End Sub

        ''' <summary>
        ''' Errors from opening a file are only traced, and unlike save-and-send, no message box is
        ''' shown.
        ''' </summary>
        Private Async Sub OERallaVikTabSharePointOpen_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles OERallaVikTabSharePointOpen.OnClick
            Try
                DmfApplication.Current.EnsureSynchronizationContext()
                Await OpenFileAsync()
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)

            End Try
        End Sub

        ''' <summary>
        ''' Does the same as the handler above, bound to a different ribbon control.
        ''' </summary>
        Private Async Sub OESharePointOpen_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles OESharePointOpen.OnClick
            Try
                DmfApplication.Current.EnsureSynchronizationContext()
                Await OpenFileAsync()
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)

            End Try
        End Sub

#End Region 'OL Event Handlers

    End Class

End Namespace
