' Drives the add-in's Outlook ribbon tab: it finds the tree view, search panel, file list and
' preview controls on the pane form, and it enables or shows the matching ribbon controls. It
' opens the help pages and edits the mailbox monitoring and email filing settings. It keeps the
' add-in theme in line with Office and handles copy and cut shortcuts. Most handlers call
' EnsureSynchronizationContext before doing UI work. Settings are read from and written to
' DMFSettings.Current. Copy and cut share the InternalClipboard fields CopyItems, CopyMode and
' SourceFolder, and each operation overwrites the values the other left.
Option Strict Off
Option Explicit On

#Region "Imports"

Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Windows.Forms
Imports System.Xml
Imports AddinExpress.MSO
Imports Fluent
Imports log4net
Imports DMFUtilities
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.Outlook.Rules
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.ServiceClientProxy.DMFService
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.Utilities
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.FileList
Imports RallaVik.DMF.WPFExtensions.Search
Imports RallaVik.DMF.WPFExtensions.TreeView
Imports RallaVik.DMF.WPFExtensions.Utilities
Imports RallaVik.DMF.WPFExtensions.Windows
Imports RallaVik.DMF.WPFExtensions.Windows.Dialogs
Imports RallaVik.DMF.WPFExtensions.Windows.Dialogs.Model
Imports RallaVik.SharePoint.Types
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports AddinExpress.OL

#End Region

Namespace Outlook

    ''' <summary>
    ''' Add-In Express Outlook Add-in Module
    ''' </summary>
    Partial Public Class AddinModule
        Inherits AddinExpress.MSO.ADXAddinModule
        Implements Microsoft.Office.Core.IRibbonExtensibility
        Implements IDmfOutlookAddIn

        ''' <summary>
        ''' Prefers the pane form that is currently visible. If none is visible, it falls back to
        ''' the first registered form instance, and it returns Nothing when no instance exists. Any
        ''' exception returns Nothing, including the NullReferenceException raised when TryCast
        ''' yields Nothing for a form that is not a PaneForms.OutlookPane.
        ''' </summary>
        Public Function GetDmfTreeView() As Global.RallaVik.DMF.WPFExtensions.TreeView.TreeView
            Try
                Dim customForm = OutlookPane.GetCurrentForm(EmbeddedFormStates.Visible)
                If IsNothing(customForm) Then
                    If OutlookPane.FormInstanceCount <= 0 Then
                        Return Nothing
                    End If

                    Return TryCast(OutlookPane.FormInstances(0), PaneForms.OutlookPane).DMFOutlookTabs.DMFTreeView
                End If

                Return TryCast(customForm, PaneForms.OutlookPane).DMFOutlookTabs.DMFTreeView

            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Works like GetDmfTreeView, falling back to FormInstances(0) when no form is visible, but
        ''' it skips the instance count check. Any exception raised while reaching the panel is
        ''' swallowed and returns Nothing.
        ''' </summary>
        Public Function GetSearchPanel() As SearchPanel
            Try
                Dim customForm = OutlookPane.GetCurrentForm(EmbeddedFormStates.Visible)
                If IsNothing(customForm) Then
                    Return (TryCast(OutlookPane.FormInstances(0), PaneForms.OutlookPane)).DMFOutlookTabs.DMFSearchPanel

                End If
                Return (TryCast(customForm, PaneForms.OutlookPane)).DMFOutlookTabs.DMFSearchPanel

            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike the two getters above, there is no fallback to other form instances, so callers
        ''' get only the visible form or Nothing.
        ''' </summary>
        Public Function GetOutlookPane() As ADXOlForm
            Try
                Return OutlookPane.GetCurrentForm(EmbeddedFormStates.Visible)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Each control needs both the caller's enabled flag and its own check. Only the filter
        ''' menu depends on the tree view existing. Example: enabled=True, ViewSelectCanExecute=True
        ''' and no tree view leave the five view controls enabled and the filter menu disabled.
        ''' </summary>
        Public Sub SetViewControlState(filter As SPListFilter, enabled As Boolean)
            Dim dmfTreeView = GetDmfTreeView()
            Dim viewSelectEnabled = ViewSelectCanExecute(filter)
            Dim filterEnabled As Boolean = dmfTreeView IsNot Nothing AndAlso dmfTreeView.FilterCanExecute()

            OELibraryViewsLabel.Enabled = enabled AndAlso viewSelectEnabled
            OEDmfResetColumns.Enabled = enabled AndAlso viewSelectEnabled
            OEShowPreviewPaneButton.Enabled = enabled AndAlso viewSelectEnabled
            OEHidePreviewPane.Enabled = enabled AndAlso viewSelectEnabled
            OELibraryViews.Enabled = enabled AndAlso viewSelectEnabled
            OELibraryFilterMenu.Enabled = enabled AndAlso filterEnabled
        End Sub

        Private Sub OERallaVikTabRefreshFavorites_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabRefreshFavorites.OnClick
            ' Runs first so that the favorites work below has the application's synchronization
            ' context in place.
            DMFApplication.Current.EnsureSynchronizationContext()

            ' The CreateMapiFolder setting chooses the branch: when it is on, favorites are
            ' rebuilt; when it is off, the SharePoint subfavorites are removed.
            If DMFUtilities.DMFSettings.Current.CreateMapiFolder.Value Then
                RefreshFavorites()
            Else
                'Delete outlook favourites(sharePoint subfavorites) here
                DeleteSharepointSubFavourites()
            End If

        End Sub

        Private Sub OEAddToFavorites_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OEAddToFavorites.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()

            AddFavorite()
        End Sub

        Private Sub OERallaVikSupport_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabSupport.OnClick
            ' These four link handlers only open a browser at a URL taken from settings, so they
            ' skip EnsureSynchronizationContext.
            FileHelper.OpenWebPageInBrowser(DMFUtilities.DMFSettings.Current.HelpWebSite.Value)

        End Sub

        Private Sub OERallaVikTabTutorial_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabTutorial.OnClick
            FileHelper.OpenWebPageInBrowser(DMFUtilities.DMFSettings.Current.TutorialWebSite.Value)
        End Sub

        Private Sub OERallaVikTabFeedback_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabFeedback.OnClick
            FileHelper.OpenWebPageInBrowser(DMFUtilities.DMFSettings.Current.FeedbackFormPath.Value)
        End Sub

        Private Sub OERallaVikTabWhatsNew_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabWhatsNew.OnClick
            FileHelper.OpenWebPageInBrowser(DMFUtilities.DMFSettings.Current.WhatsNewBaseUrl.Value)
        End Sub

        Private Sub OERallaVikTabMonitoredMailboxes_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabMonitoredMailboxes.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()

            MonitoredMailboxesClicked()
        End Sub

        ''' <summary>
        ''' Builds one flat list for the dialog. For each store it adds a store entry followed by
        ''' its Inbox and Sent Items entries, then shows MonitoredMailboxesWindow modally with the
        ''' current settings. Any failure is traced and no dialog appears. The MAPI namespace is
        ''' released in Finally on every path.
        ''' </summary>
        Private Sub MonitoredMailboxesClicked()
            Dim mapiNamespace As Microsoft.Office.Interop.Outlook.NameSpace = HostApplication.GetNamespace("MAPI")
            Try

                Dim mailboxItems As IList(Of MailboxItemModel) = New List(Of MailboxItemModel)
                Dim storeCollection As Microsoft.Office.Interop.Outlook.Stores = mapiNamespace.Stores
                ' Saved selections are keyed by folder path, and AddFolderToMailboxItems reads
                ' them to restore each checkbox.
                Dim mailboxMonitoring As Dictionary(Of String, Boolean) = DMFSettings.Current.MailboxMonitoring.Values

                For Each mailBox As Microsoft.Office.Interop.Outlook.Store In storeCollection
                    ' Public folder stores are left out, so only mailbox stores reach the list.
                    If (mailBox.ExchangeStoreType <> Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olExchangePublicFolder) Then
                        AddFoldersToMailbox(mailBox, mailboxItems, mailboxMonitoring)
                    End If
                Next

                Dim dialog As New MonitoredMailboxesWindow(mailboxItems, DMFSettings.Current)
                dialog.ShowDialog()
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
            Finally
                If Not IsNothing(mapiNamespace) Then
                    Marshal.ReleaseComObject(mapiNamespace)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Two try levels are used. The outer one catches failures while getting the default
        ''' folders. The inner one catches failures while building the entries and releases both
        ''' folder COM objects in Finally. Either way the error is traced and the caller's loop
        ''' moves on to the next store.
        ''' </summary>
        Private Sub AddFoldersToMailbox(mailBox As Microsoft.Office.Interop.Outlook.Store, mailboxItems As IList(Of MailboxItemModel), mailboxMonitoring As Dictionary(Of String, Boolean))
            Try
                ' The folders are typed Object, so under Option Strict Off,
                ' AddFolderToMailboxItems reads Name and FolderPath through late binding.
                Dim inbox As Object = mailBox.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
                Dim sentItems As Object = mailBox.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail)
                Try
                    Dim isPrimaryMailbox = mailBox.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olPrimaryExchangeMailbox
                    ' The store entry passes False as its third argument, while folder entries
                    ' pass True. It is added before its folders, so the dialog list reads store,
                    ' Inbox, Sent Items.
                    Dim mailboxItem = New MailboxItemModel(mailBox.DisplayName, mailBox.FilePath, False)
                    mailboxItems.Add(mailboxItem)
                    AddFolderToMailboxItems(mailboxItems, inbox, mailboxMonitoring, isPrimaryMailbox)
                    AddFolderToMailboxItems(mailboxItems, sentItems, mailboxMonitoring, isPrimaryMailbox)
                Catch ex As Exception
                    DMFUtilities.Trace.WriteError($"{NameOf(MonitoredMailboxesClicked)}: Exception occurred for mailbox: {mailBox.DisplayName}:  {ex}")
                Finally
                    If Not IsNothing(inbox) Then
                        Marshal.ReleaseComObject(inbox)
                    End If
                    If Not IsNothing(sentItems) Then
                        Marshal.ReleaseComObject(sentItems)
                    End If
                End Try
            Catch ex As Exception
                DMFUtilities.Trace.WriteError($"{NameOf(MonitoredMailboxesClicked)}: Exception occurred for mailbox: {mailBox.DisplayName}:  {ex}")
            End Try
        End Sub

        ''' <summary>
        ''' A saved value always wins. Without one, the folder is selected only when email filing
        ''' rules are enabled and the store is the primary Exchange mailbox; otherwise the model's
        ''' default is kept. Example: a shared mailbox's Inbox with no saved entry and rules enabled
        ''' gets isPrimaryMailbox=False, so IsSelected is False.
        ''' </summary>
        Private Sub AddFolderToMailboxItems(mailboxItems As IList(Of MailboxItemModel), folder As Object, mailboxMonitoring As Dictionary(Of String, Boolean), isPrimaryMailbox As Boolean)
            Dim mailboxItem As New MailboxItemModel(folder.Name, folder.FolderPath, True)

            If mailboxMonitoring.ContainsKey(folder.FolderPath) Then
                mailboxItem.IsSelected = mailboxMonitoring(folder.FolderPath)
            Else
                ' Inbox and Sent Items are only enabled by default if EmailFilingRules are enabled.
                ' Otherwise, they will be disabled.
                If AreEmailFilingRulesEnabled() Then
                    mailboxItem.IsSelected = isPrimaryMailbox
                End If
            End If
            mailboxItems.Add(mailboxItem)
        End Sub
        Private Sub OERallaVikTabSharePointRule_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabSharePointRule.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()

            EmailFilingRulesClicked()
        End Sub

        ''' <summary>
        ''' Chooses between two editors. The workflow RuleSetDialog opens when Left Ctrl is held or
        ''' when the stored XML already contains "&lt;RuleSet"; otherwise SaveOnSendRulesWindow
        ''' edits the settings.
        ''' </summary>
        Private Sub EmailFilingRulesClicked()

            Dim rulesXml As String = DMFSettings.Current.SaveOnSendRules.Value
            Dim workflowRuleSet As System.Workflow.Activities.Rules.RuleSet = Nothing

            If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftCtrl) OrElse rulesXml.Contains("<RuleSet") Then
                Dim outgoingRules As OutgoingWorkflowRules = Nothing

                ' When Ctrl is held but the stored XML is not a RuleSet, the stored
                ' OutgoingWorkflowRules are converted into a RuleSet, or an empty set is used if
                ' the setting is "". Disabled rules are included so the dialog shows every rule.
                If Not rulesXml.Contains("<RuleSet") Then
                    If DMFSettings.Current.SaveOnSendRules.Value = "" Then
                        outgoingRules = New OutgoingWorkflowRules
                    Else
                        outgoingRules = New OutgoingWorkflowRules
                        outgoingRules = CType(outgoingRules.DeserializeWorkflowRules(rulesXml), OutgoingWorkflowRules)
                    End If

                    workflowRuleSet = outgoingRules.GetWorkflowRulesetIncludingDisabled
                Else
                    Dim doc = New System.Xml.XmlDocument
                    doc.LoadXml(rulesXml)

                    workflowRuleSet = WorkflowHelper.DeserializeRuleSet(rulesXml)

                End If

                ' The dialog is bound to the mail item type from MessageHelper, so rule conditions
                ' are written and later validated against that type.
                Dim dlg = New System.Workflow.Activities.Rules.Design.RuleSetDialog(MessageHelper.GetTypeOfMailItem, Nothing, workflowRuleSet)
                dlg.ShowDialog()
                If dlg.DialogResult = DialogResult.OK Then
                    Dim validation = New System.Workflow.Activities.Rules.RuleValidation(MessageHelper.GetTypeOfMailItem, Nothing)
                    dlg.RuleSet.Validate(validation)

                    ' The setting changes only when validation reports zero errors. Once saved,
                    ' the value is RuleSet XML, so every later click opens this dialog even
                    ' without Ctrl. When validation fails, the errors are traced, a message is
                    ' shown and the stored rules stay as they were.
                    If validation.Errors.Count = 0 Then
                        ' convert to xml string

                        DMFSettings.Current.SaveOnSendRules.Value = WorkflowHelper.SerializeRuleSet(dlg.RuleSet)
                    Else
                        DMFUtilities.Trace.WriteError("Invalid Rules defined: ")
                        For Each ve As System.Workflow.ComponentModel.Compiler.ValidationError In validation.Errors
                            DMFUtilities.Trace.WriteError(ve.ErrorText)
                        Next
                        DMFMessageBox.ShowMessage(DMFLanguageCentre._InvalidRules)
                    End If
                End If
            Else

                Dim dlg = New SaveOnSendRulesWindow(DMFSettings.Current)
                dlg.ShowDialog()
            End If
        End Sub

        Private Sub OEDmfResetColumns_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OEDmfResetColumns.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()

            Dim dmfFileList As FileList = GetDmfFileList()
            ' Each null check guards the next member access in the chain, and columns are reset
            ' only when the list holds at least one item.
            If Not IsNothing(dmfFileList) _
               AndAlso Not IsNothing(dmfFileList.ItemData) _
               AndAlso Not IsNothing(dmfFileList.ItemData.Items) _
               AndAlso Not IsNothing(dmfFileList.ItemData.Items.ItemsCollection) _
               AndAlso dmfFileList.ItemData.Items.ItemsCollection.Count > 0 Then
                GetDmfFileList().ResetColumns()
            End If
        End Sub

        Private Sub OEShowPreviewPaneButton_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OEShowPreviewPaneButton.OnClick
            ShowPreviewPane()
        End Sub

        ''' <summary>
        ''' Swaps which preview button is visible, then stores DisableOutlookPreview=False locally
        ''' and through the registry service. If a file list with preview exists, it shows the pane,
        ''' replays the current selection and positions the pane.
        ''' </summary>
        Public Sub ShowPreviewPane()
            DMFApplication.Current.EnsureSynchronizationContext()

            OEShowPreviewPaneButton.Visible = False
            OEHidePreviewPane.Visible = True
            DMFSettings.Current.DisableOutlookPreview.Value = False
            'this is non-critical
            ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy) proxy.SaveUserOptions(DMFSettings.Current))

            Dim previewFileList As FileListWithPreview = GetDmfFileListWithPreview()
            If previewFileList IsNot Nothing Then
                previewFileList.ShowPreviewPane()
                ' Raising SelectedItemChanged for a non-empty selection lets the newly shown pane
                ' pick up the items already selected, without the user selecting them again.
                If previewFileList.FileList.SelectedItems IsNot Nothing AndAlso previewFileList.FileList.SelectedItems.Count > 0 Then
                    previewFileList.FileList.RaiseEvent(New System.Windows.RoutedEventArgs(FileList.SelectedItemChanged))

                End If
                previewFileList.SetPreviewPaneLocation()
            End If
        End Sub

        Private Sub OEHidePreviewPane_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles OEHidePreviewPane.OnClick
            HidePreviewPane()
        End Sub

        ''' <summary>
        ''' Mirrors ShowPreviewPane without calling EnsureSynchronizationContext. The ribbon buttons
        ''' and the setting are updated even when no file list is found.
        ''' </summary>
        Public Sub HidePreviewPane()
            Dim previewFileList As FileListWithPreview = GetDmfFileListWithPreview()
            OEShowPreviewPaneButton.Visible = True
            OEHidePreviewPane.Visible = False
            DMFSettings.Current.DisableOutlookPreview.Value = True
            'this is non-critical
            ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy) proxy.SaveUserOptions(DMFSettings.Current))

            If previewFileList IsNot Nothing Then
                previewFileList.HidePreviewPane()
            End If
        End Sub

        Private Sub AddinModule_OfficeColorSchemeChanged(ByVal sender As Object, ByVal theme As OfficeColorScheme) Handles Me.OfficeColorSchemeChanged
            SetThemeColorFromOfficeColorScheme(theme)
        End Sub

        Friend Sub RefreshColorScheme()
            SetThemeColorFromOfficeColorScheme(OfficeColorScheme)
        End Sub

        ''' <summary>
        ''' Shared so the event handler and RefreshColorScheme use one mapping. Unknown logs a
        ''' warning and applies Outlook colors without a base color. DarkGray and Black apply dark
        ''' colors. Default follows the Windows theme. Every other scheme applies Outlook colors
        ''' with the light base. Exceptions are only traced.
        ''' </summary>
        Private Shared Sub SetThemeColorFromOfficeColorScheme(officeSchemeColor As OfficeColorScheme)
            Try
                DMFUtilities.Trace.WriteInformation($"Setting Color Scheme {officeSchemeColor}")

                Select Case officeSchemeColor
                    Case OfficeColorScheme.msoOfficeThemeColorSchemeUnknown
                        DMFUtilities.Trace.WriteWarning("Unknown OfficeColorScheme")
                        ThemeHelper.SetAppToOutlookColors()
                    Case OfficeColorScheme.msoOfficeThemeColorSchemeDarkGray,
                            OfficeColorScheme.msoOfficeThemeColorSchemeBlack
                        ThemeHelper.SetAppToOfficeDarkColors()
                        ThemeHelper.SetAppToDarkThemeBaseColor()
                    Case OfficeColorScheme.msoOfficeThemeColorSchemeDefault ' System. 
                        ThemeHelper.SyncThemeWithSystem()
                    Case Else
                        ThemeHelper.SetAppToOutlookColors()
                        ThemeHelper.SetAppToLightThemeBaseColor()
                End Select
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Keyboard focus decides the action. Text in the breadcrumb path or the in-place search
        ''' box goes to the system clipboard. Otherwise, selected files go to InternalClipboard in
        ''' Copy mode, but only when CanCopy allows it, the selection is not empty and focus is
        ''' inside the file list.
        ''' </summary>
        Private Sub CopyShortCut_Action(sender As Object) Handles CopyShortCut.Action
            ' Without a file list pane there is nothing to copy.
            If GetDmfFileList() Is Nothing Then Exit Sub
            If GetDmfFileList().BreadcrumbGrid?.IsKeyboardFocusWithin Then
                System.Windows.Clipboard.SetText(GetDmfFileList().BreadcrumbControl.PathTextBox.Text)
                Exit Sub
            ElseIf GetDmfFileList().InPlaceSearchControl?.IsKeyboardFocusWithin Then
                System.Windows.Clipboard.SetText(GetDmfFileList().InPlaceSearchControl.InputTextBox.Text)
                Exit Sub
            End If

            If CanCopy() AndAlso GetDmfFileList().FilesListView.SelectedItems.Count > 0 AndAlso GetDmfFileList().IsKeyboardFocusWithin Then

                Dim spFiles As New List(Of SPFileItem)

                ' The type of the first selected item decides how the whole selection is read.
                ' SlimListItem wrappers are unwrapped through ActualItem, and SPFileItem entries
                ' are taken directly. spFiles feeds the checked-out prompt and the bulk limit,
                ' while listOfItems is what gets stored.
                If (Not IsNothing(GetDmfFileList().FilesListView.SelectedItems)) AndAlso (TypeOf GetDmfFileList().FilesListView.SelectedItems(0) Is SlimListItem) Then
                    For Each o As SlimListItem In GetDmfFileList().FilesListView.SelectedItems
                        spFiles.Add(o.ActualItem)
                    Next
                ElseIf (Not IsNothing(GetDmfFileList().FilesListView.SelectedItems)) AndAlso (TypeOf GetDmfFileList().FilesListView.SelectedItems(0) Is SPFileItem) Then
                    spFiles = GetDmfFileList().FilesListView.SelectedItems.OfType(Of SPFileItem).ToList
                End If
                Dim listOfItems As List(Of FileListItem) = GetDmfFileList().FilesListView.SelectedItems.OfType(Of FileListItem).ToList
                Try
                    'If we choose to abort returns nothing
                    If LorneLor.CheckedOutFileHelper.PromptConfirmCheckedOutItems(System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString(), spFiles) Then
                        ' When the bulk limit is exceeded, the method exits before anything is
                        ' written, so InternalClipboard keeps its earlier contents.
                        If FileUtils.IsMaximumBulkFileCountExceeded(spFiles.Count) Then
                            Exit Sub
                        End If
                        'Determine if we have a move or copy 
                        InternalClipboard.CopyItems = listOfItems
                        InternalClipboard.CopyMode = InternalClipboard.copyModeEnum.Copy
                        ' Cleared first, so a failed lookup below leaves no earlier copy's folder.
                        InternalClipboard.SourceFolder = Nothing

                        'used as source folder for this copy operation
                        If spFiles.Count > 0 AndAlso spFiles(0).ContainerPath IsNot Nothing Then
                            Dim details As XmlNode = New DMFServiceClient(spFiles(0).ContainerPath,
                                        ServerCollection.Current(GetDmfFileList().ItemData.CurrentItemFilter.WebAppUrl)).GetListDetailsFromFileName(spFiles(0).FullFilePath)
                            InternalClipboard.SourceFolder = New miveRenFolder(details,
                                                                           spFiles(0).ContainerPath,
                                                                           spFiles(0).SitePath)
                        End If
                    End If
                Catch ex As Exception
                    DMFUtilities.Trace.WriteError(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Works like copy for the two text boxes, but each box is cleared after its text is placed
        ''' on the clipboard. For files it requires CanCut and a non-empty selection. Unlike copy,
        ''' it does not check keyboard focus or prompt about checked-out items.
        ''' </summary>
        Private Sub CutShortCut_Action(sender As Object) Handles CutShortCut.Action
            ' Without a file list pane there is nothing to cut.
            If GetDmfFileList() Is Nothing Then Exit Sub
            If GetDmfFileList().BreadcrumbGrid?.IsKeyboardFocusWithin Then
                System.Windows.Clipboard.SetText(GetDmfFileList().BreadcrumbControl.PathTextBox.Text)
                GetDmfFileList().BreadcrumbControl.PathTextBox.Text = String.Empty
                Exit Sub
            ElseIf GetDmfFileList().InPlaceSearchControl?.IsKeyboardFocusWithin Then
                System.Windows.Clipboard.SetText(GetDmfFileList().InPlaceSearchControl.InputTextBox.Text)
                GetDmfFileList().InPlaceSearchControl.InputTextBox.Text = String.Empty
                Exit Sub
            End If

            If CanCut AndAlso GetDmfFileList().FilesListView.SelectedItems.Count > 0 Then
                Dim listOfItems As List(Of FileListItem) = GetDmfFileList().FilesListView.SelectedItems.OfType(Of FileListItem).ToList
                Try
                    ' The count here is taken from the FileListItem selection, not from SPFileItem
                    ' entries as in copy.
                    If FileUtils.IsMaximumBulkFileCountExceeded(listOfItems.Count) Then
                        Exit Sub
                    End If
                    'used as source folder for this copy operation
                    Dim details As XmlNode = New DMFServiceClient(listOfItems(0).ContainerPath,
                                    ServerCollection.Current(GetDmfFileList().ItemData.CurrentItemFilter.WebAppUrl)).GetListDetailsFromFileName(listOfItems(0).ContainerPath)
                    Dim sourceFolder = New miveRenFolder(details,
                                                                          listOfItems(0).ContainerPath,
                                                                          listOfItems(0).SitePath)

                    ' The clipboard is written only after the source folder is built, so a failed
                    ' lookup, which the empty Catch swallows, leaves the previous clipboard state
                    ' unchanged.
                    InternalClipboard.CopyItems = listOfItems
                    ' Determine if we have a move or copy 
                    InternalClipboard.CopyMode = InternalClipboard.copyModeEnum.Move
                    InternalClipboard.SourceFolder = sourceFolder
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when every selected item is an SPFileItem whose effective permissions
        ''' include EditListItems. Any other item type makes it False. An empty selection returns
        ''' True, and the caller rejects that case by checking the count.
        ''' </summary>
        Private Function CanCut() As Boolean
            Dim canPaste = True
            For Each item As Object In GetDmfFileList.SelectedItems
                ' Can cut to if we can edit properties.  Basic assumption that it's enabled
                Dim sp = TryCast(item, SPFileItem)
                If sp IsNot Nothing Then
                    ' ANDing with the flag gives back the flag only when that bit is set. Example:
                    ' with two selected items where the second lacks EditListItems, the AND yields
                    ' zero for that item and the result turns False.
                    canPaste = canPaste AndAlso ((sp.EffectiveBasePermissions And SPBasePermissions.EditListItems) = SPBasePermissions.EditListItems)
                Else
                    canPaste = False
                End If

            Next
            Return canPaste
        End Function
    End Class

End Namespace
