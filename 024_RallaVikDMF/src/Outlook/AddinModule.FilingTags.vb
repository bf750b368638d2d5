' Filing-tag support for the Outlook add-in. It finds or creates the SharePoint favorites mail
' folder, initializes stored settings, and builds the dynamic ribbon menus of recently used filing
' tags. It also inserts a chosen tag into mail subjects, shows the tag-location dialog and
' forwards picture and link commands. Each menu's OnCreate handler calls
' BuildDynamicMenuOfMostRecentlyUsedTags, which adds one button per recent tag (id = prefix +
' index, Tag2 = tag) and an optional search button. A tag click goes through
' InsertFilingTagFromSender; a search click goes through SelectLocationAndInsertFilingTag. There,
' the dialog's can-execute callback stores the chosen tag and rule in instance fields, and those
' fields are read after the dialog closes.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.Extensibility.Outlook
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.OutlookCore
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.Outlook.Rules
Imports RallaVik.DMF.Outlook.Rules.Model
Imports RallaVik.DMF.Office

Imports RallaVik.DMF.WPFExtensions
Imports System.Windows
Imports RallaVik.DMF.Outlook.Rules.Utility
Imports RallaVik.DMF.WPFExtensions.Models
Imports RallaVik.DMF.WPFExtensions.Dialogs
Imports RallaVik.DMF.WPFExtensions.Windows.Dialogs.EmailFilingRules
Imports RallaVik.DMF.WPFExtensions.CEF
Imports RallaVik.DMF.WPFExtensions.TreeView
Imports System.Globalization

Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Windows.Input

Imports LorneLor
Imports DMFUtilities

#End Region 'Imports

Namespace Outlook

    ''' <summary>
    '''    The RallaVik DMF Outlook Add-In
    ''' </summary>
    Partial Public Class AddinModule
        Inherits ADXAddinModule
        Implements IDmfOutlookAddIn
        Implements Microsoft.Office.Core.IRibbonExtensibility

#Region ""

        ''' <summary>
        '''     Gets DMF SharePoint folder.
        ''' </summary>
        Private Function GetDMFSharePointOutlookFolder() As Microsoft.Office.Interop.Outlook.MAPIFolder

            ' All three COM references are declared outside the Try so that the Catch block can
            ' reuse objOutlook and the Finally block can release objNS.
            Dim objNS As Microsoft.Office.Interop.Outlook.NameSpace = Nothing
            Dim objOutlook As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim objFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            Try
                objNS = CType(HostApplication.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace)
                ' The parent of the default Inbox is the root folder of the default store, so the
                ' lookups below search that store's top-level folders.
                objOutlook = CType(objNS.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).Parent, Microsoft.Office.Interop.Outlook.MAPIFolder)

                ' An Outlook Folders lookup throws when no folder has that name; the empty Catch
                ' turns that into Nothing so the fallback checks can run.
                Try
                    objFolder = objOutlook.Folders(DMFStringTerminals.SharePointFavoritesTerminal())
                Catch
                End Try

                ' Lookup order: the current platform name first, then the legacy "<SharePoint>"
                ' name, which is renamed in place so its contents are kept; a new folder is added
                ' only when neither exists.
                If IsNothing(objFolder) Then
                    Trace.WriteInformation("No folder matching the current platform (" & DMFStringTerminals.SharePointFavoritesTerminal() & ") name was found.")

                    Try
                        objFolder = objOutlook.Folders("<SharePoint>")
                    Catch
                    End Try

                    If IsNothing(objFolder) Then
                        Trace.WriteInformation("No folder matching the legacy platform (<SharePoint>) name was found. Adding " & DMFStringTerminals.SharePointFavoritesTerminal())
                        objFolder = objOutlook.Folders.Add(DMFStringTerminals.SharePointFavoritesTerminal())
                    Else
                        Trace.WriteInformation("Updating <SharePoint> to " & DMFStringTerminals.SharePointFavoritesTerminal())
                        ' Renaming the legacy folder means the next call finds it by the current
                        ' name on the first lookup.
                        objFolder.Name = DMFStringTerminals.SharePointFavoritesTerminal()
                    End If

                End If
                Return objFolder

            Catch ex As Exception

                ' Recovery path after any failure above: rename a legacy folder if one exists,
                ' otherwise look up the current name; if objOutlook was never set, these calls
                ' throw and ex2 makes the function return Nothing.
                Try
                    Trace.WriteInformation("Error in GetDMFSharePointOutlookFolder. " & ex.ToString)
                    Try
                        objFolder = objOutlook.Folders("<SharePoint>")
                    Catch
                    End Try

                    If Not IsNothing(objFolder) Then
                        Trace.WriteInformation("Updating <SharePoint> to " & DMFStringTerminals.SharePointFavoritesTerminal())
                        objFolder.Name = DMFStringTerminals.SharePointFavoritesTerminal()
                    Else
                        ' This lookup has no inner Try, so a missing folder here also ends in the
                        ' ex2 handler and returns Nothing.
                        objFolder = objOutlook.Folders(DMFStringTerminals.SharePointFavoritesTerminal())
                    End If
                    Return objFolder

                Catch ex2 As Exception
                    Return Nothing
                End Try

            Finally
                ' Runs on every exit path, including both Return statements, so the namespace
                ' reference is released whether or not the lookup succeeded.
                If objNS IsNot Nothing Then
                    Marshal.ReleaseComObject(objNS)
                End If

            End Try

        End Function

#End Region 'Public Properties

#Region ""

        ''' <summary>
        '''     Ensure settings are initialized with default if needed and save to storage.
        ''' </summary>
        Private Function EnsureSettingsInitialized() As Boolean
            ' Passing a Nothing variable makes the ByRef overload load or build the settings
            ' itself; only the success flag reaches the caller.
            Dim settings As RallaVikSettings = Nothing
            Return EnsureSettingsInitialized(settings)
        End Function

        ''' <summary>
        '''     Ensures settings are initialized with default if needed.
        '''     If settings is null then settings will be assigned the initialized value.
        ''' </summary>
        ''' <param name="settings">settings may be null</param>
        Private Function EnsureSettingsInitialized(ByRef settings As RallaVikSettings) As Boolean

            Try
                ' Settings supplied by the caller are saved as given, without the brand-name check
                ' below.
                If settings IsNot Nothing Then
                    CommonFunctions.saveSettings(settings)
                    Return True
                End If

                ' When no settings are stored, settings stays Nothing, so the null-conditional
                ' call yields Nothing and the default-building branch runs.
                If CommonFunctions.settingsInitialized() Then settings = CommonFunctions.getSettings()
                Dim brandName As String = settings?.GetBrandName()

                If String.IsNullOrEmpty(brandName) Then
                    ' Falls back to the application's brand resource; if there is no current WPF
                    ' Application or the resource is missing, brandName stays empty and the method
                    ' fails.
                    brandName = System.Windows.Application.Current?.Resources("_DMF_BrandNameLong")?.ToString()
                    If String.IsNullOrEmpty(brandName) Then
                        ' Clears the ByRef argument so a caller never keeps a partially built
                        ' value on failure.
                        settings = Nothing
                        Return False
                    End If
                    ' Defaults are built only when neither stored settings nor a stored brand name
                    ' was available.
                    settings = New RallaVikSettings(brandName, "Outlook", "14", "[DMF]/[DMFPro]/[Message]")
                End If

                CommonFunctions.saveSettings(settings)
                ' settings is never Nothing here, because a non-empty brand name implies either
                ' loaded settings or newly built ones, so reaching this line returns True.
                Return settings IsNot Nothing

            Catch ex As Exception
                ' A failure in loading or saving is logged, and the caller receives False with
                ' settings cleared.
                Trace.WriteError(ex)
                settings = Nothing
                Return False
            End Try

        End Function


#End Region 'Public Methods

#Region ""

#Region "View"

        ''' <summary>
        ''' Something changed in the folder or view. Therefore the state of the Delete menu might have changed.
        ''' </summary>
        Private Sub CurrentExplorer_FolderSwitch()
            ' adxThisRibbon can be Nothing before the ribbon has loaded; invalidating makes Office
            ' query the control callbacks again, so the built-in DeleteThisFolder state is
            ' refreshed for the new folder.
            If Not IsNothing(adxThisRibbon) Then
                adxThisRibbon.InvalidateControlMso("DeleteThisFolder")
                adxThisRibbon.Invalidate()
            End If
        End Sub

#End Region 'View

#Region "IRibbonExtensibility Members"

        Public Function GetCustomUI(ByVal RibbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
            ' Supplies no ribbon XML through this interface method.
            Return Nothing
        End Function


        Private Sub OERallaVikTabSharePointSave_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabSharePointSave.OnClick
            ' The synchronization context is set up before delegating, so the Home-tab save
            ' handler runs with the same context as the other ribbon entry points.
            DMFApplication.Current.EnsureSynchronizationContext()
            Me.mvHomeSharePointSave_OnClick(sender, control, pressed)
        End Sub

#End Region 'IRibbonExtensibility Members

#Region "Add Tag with tag history"

        Private Sub dmfNewMailInsertCorporateFilingTag_Create(ByVal sender As Object, ByVal e As ADXRibbonCreateMenuEventArgs) Handles dmfNewMailInsertCorporateFilingTag.OnCreate
            Try
                ' The four OnCreate handlers differ only in id prefixes, click handlers and
                ' Ribbons flags, so the same tag list is shown in each context with
                ' context-specific ids.
                DMFApplication.Current.EnsureSynchronizationContext()
                Dim insertCorporateFilingTag As ADXRibbonOnAction_EventHandler = AddressOf InsertTagButtonMailInspector_Click
                Dim searchForFilingTag As ADXRibbonOnAction_EventHandler = AddressOf NewMailSearchFilingTag_Click

                ' The compose-mail menu targets both the mail compose and meeting request send
                ' ribbons.
                BuildDynamicMenuOfMostRecentlyUsedTags(e, "dmfComposeNewMailTag", insertCorporateFilingTag, "dmfComposeNewMailSearchFilingTag", searchForFilingTag, ADXRibbons.msrOutlookMailCompose Or ADXRibbons.msrOutlookMeetingRequestSend)

            Catch ex As Exception
                Trace.WriteError(ex)
            End Try
        End Sub

        Private Shared Sub InsertTagButtonMailInspector_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)
            Dim inspectorItem As Object = Nothing
            Try
                DMFApplication.Current.EnsureSynchronizationContext()
                ' Resolves the item in the inspector that raised the ribbon event and wraps it in
                ' a one-element list, because the insertion routine works on lists of items.
                inspectorItem = MessageHelper.GetInspectorItem(CurrentInstance.HostApplication, control?.Context)
                InsertFilingTagFromSender(sender, control, New List(Of Object)(New Object() {inspectorItem}))

            Catch ex As Exception
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()

            Finally
                ' This handler owns the inspector item and releases it after insertion, even on
                ' error.
                If inspectorItem IsNot Nothing Then
                    Marshal.ReleaseComObject(inspectorItem)
                End If
            End Try
        End Sub

        Private Sub NewMailSearchFilingTag_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)
            Try
                DMFApplication.Current.EnsureSynchronizationContext()
                ' This item is not released here; SelectLocationAndInsertFilingTag releases it in
                ' its Finally block.
                Dim objInspector As Object = MessageHelper.GetInspectorItem(CurrentInstance.HostApplication, control?.Context)
                SelectLocationAndInsertFilingTag(objInspector)

            Catch ex As Exception
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()
            End Try
        End Sub

        Private Sub dmfMessageTabInsertCorporateFilingTag_Create(ByVal sender As Object, ByVal e As ADXRibbonCreateMenuEventArgs) Handles dmfMessageTabInsertCorporateFilingTag.OnCreate
            DMFApplication.Current.EnsureSynchronizationContext()
            Dim insertCorporateFilingTag As ADXRibbonOnAction_EventHandler = AddressOf InsertTagButtonMailInline_Click
            Dim searchForFilingTag As ADXRibbonOnAction_EventHandler = AddressOf MessageTabSearchFilingTag_Click

            BuildDynamicMenuOfMostRecentlyUsedTags(e, "dmfInlineResponseTag", insertCorporateFilingTag, "dmfInlineResponseSearchFilingTag", searchForFilingTag, ADXRibbons.msrOutlookExplorer)
        End Sub

        Private Shared Sub InsertTagButtonMailInline_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)
            Dim objInspector As Object = Nothing
            Try
                DMFApplication.Current.EnsureSynchronizationContext()
                ' Prefers the inline reply being composed; when there is none, the first item of
                ' the explorer selection is used instead (Outlook collections are one-based).
                objInspector = MessageHelper.GetInlineMailItem(CurrentInstance.HostApplication, True, control?.Context)

                If objInspector Is Nothing Then
                    objInspector = MessageHelper.GetActiveSelection(CurrentInstance.HostApplication, control).Item(1)
                End If

                InsertFilingTagFromSender(sender, control, New List(Of Object)(New Object() {objInspector}))

            Catch ex As Exception
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()

            Finally
                If objInspector IsNot Nothing Then
                    Marshal.ReleaseComObject(objInspector)
                End If
            End Try
        End Sub

        Private Sub MessageTabSearchFilingTag_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)
            DMFApplication.Current.EnsureSynchronizationContext()
            ' The fallback is the same as in InsertTagButtonMailInline_Click, but without a Try;
            ' the called routine releases the item.
            Dim objInspector As Object = MessageHelper.GetInlineMailItem(CurrentInstance.HostApplication, True, control?.Context)

            If IsNothing(objInspector) Then
                objInspector = MessageHelper.GetActiveSelection(CurrentInstance.HostApplication, control).Item(1)
            End If

            SelectLocationAndInsertFilingTag(objInspector)
        End Sub

        Private Sub OETagAndSaveMenuOnCreate(ByVal sender As Object, ByVal e As ADXRibbonCreateMenuEventArgs) Handles OETagAndSaveMenu.OnCreate
            DMFApplication.Current.EnsureSynchronizationContext()
            Dim insertCorporateFilingTag As ADXRibbonOnAction_EventHandler = AddressOf TagAndSaveButtonInlineOnClick
            Dim searchForFilingTag As ADXRibbonOnAction_EventHandler = AddressOf TagAndSaveExplorerSearchFilingTagOnClick

            ' The tag-and-save menus reuse the same builder; only their click handlers and ids
            ' differ from the insert-tag menus.
            BuildDynamicMenuOfMostRecentlyUsedTags(e, "dmfReadMailExplorerTag", insertCorporateFilingTag, "dmfReadMailExplorerSearchFilingTag", searchForFilingTag, ADXRibbons.msrOutlookExplorer)
        End Sub

        Private Sub DmsSaveTagAndSaveOnCreate(ByVal sender As Object, ByVal e As ADXRibbonCreateMenuEventArgs) Handles dmfSaveTagAndSave.OnCreate
            DMFApplication.Current.EnsureSynchronizationContext()
            Dim insertCorporateFilingTag As ADXRibbonOnAction_EventHandler = AddressOf TagAndSaveButtonMailInspectorOnClick
            Dim searchForFilingTag As ADXRibbonOnAction_EventHandler = AddressOf TagAndSaveInspectorSearchFilingTagOnClick

            BuildDynamicMenuOfMostRecentlyUsedTags(e, "dmfReadMailInspectorTag", insertCorporateFilingTag, "dmfReadMailInspectorSearchFilingTag", searchForFilingTag, ADXRibbons.msrOutlookMailRead)
        End Sub

#End Region

#Region "Show tag location"

        Private Sub dmfShowTagLocationButton_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfSaveShowTagLocation.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()
            ' The item is fetched before the Try, so a failure to resolve it is not handled by
            ' this handler's Catch.
            Dim objInspector As Object = MessageHelper.GetInspectorItem(CurrentInstance.HostApplication, control?.Context)
            Try
                ShowCorporateFilingTagLocation(objInspector)

            Catch ex As Exception
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()

            Finally
                If objInspector IsNot Nothing Then
                    Marshal.ReleaseComObject(objInspector)
                End If
            End Try
        End Sub

        Private Sub dmfShowTagLocationRibbonButton_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles OEShowTagLocation.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()
            ' Show-tag from the explorer ribbon uses the first selected item rather than an
            ' inspector item.
            Dim objInspector As Object = MessageHelper.GetActiveSelection(CurrentInstance.HostApplication, control).Item(1)
            Try
                ShowCorporateFilingTagLocation(objInspector)

            Catch ex As Exception
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()

            Finally
                Marshal.ReleaseComObject(objInspector)
            End Try
        End Sub

        Private Sub ShowCorporateFilingTagLocation(ByVal mailObject As Object)

            Trace.WriteInformation("User invoked 'Show tag' dialog.")

            ' The DMF tree view is passed to the dialog so it can present locations for the tags.
            Dim tv = GetDmfTreeView()

            Dim oi = New WorkflowOutlookItem(mailObject)

            ' The lambda defers the tag lookup until the dialog invokes it, and it returns a task,
            ' so loading tags with their locations does not block dialog construction.
            Dim callback As Func(Of Task(Of IList(Of RallaVik.DMF.Outlook.Rules.Model.EmailFilingTag))) = Function() oi.GetMostRecentTagsWithLocations()

            Dim dlg = New FilingTagInformationDialog(tv, callback)

            dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
            ' Modal and centered on its owner; the method returns only after the user closes the
            ' dialog.
            dlg.ShowDialog()

        End Sub

#End Region 'Show tag location

#Region "Handle new mail tag"

        ''' <summary>
        ''' Prompt user to select a location and insert its filing tag
        ''' </summary>
        ''' <param name="mailObject"></param>
        Private Sub SelectLocationAndInsertFilingTag(ByVal mailObject As Object)


            Try

                Dim item = New WorkflowOutlookItem(mailObject)
                ' The rules are loaded before prompting, because the dialog's can-execute callback
                ' checks each selected location against them.
                Dim mailRules = EmailFilingUtilities.GetCorporateFilingRules()

                ' Nothing means the user closed the dialog without a selected location, in which
                ' case no tag is inserted.
                Dim treeItemVM = PromptForLocationAndGenerateFilingTag(mailRules)

                If Not IsNothing(treeItemVM) Then

                    ' Reads the tag and rule stored by CreateInsertTagCanExecute while the dialog
                    ' was open, so they reflect the last location for which the check succeeded.
                    Dim nameInfo = EmailFilingUtilities.GetNameInformationForTag(treeItemVM, _mostRecentMatchingRuleForInsertingTag)
                    EmailFilingUtilities.InsertFilingTagIntoEmailSubject(mailRules, item, _mostRecentCorporateFilingTag, nameInfo)

                End If

            Catch ex As Exception
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()

            Finally
                ' This routine owns the mail object passed by the search handlers and releases it
                ' after use, whether or not a tag was inserted.
                If mailObject IsNot Nothing Then
                    Marshal.ReleaseComObject(mailObject)
                End If

            End Try

        End Sub

        ''' <summary>
        '''     Displays a modal search dialog and returns the location selected by the user.
        ''' </summary>
        ''' <param name="mailRules">Configured email rules in the latest schema</param>
        ''' <returns>The selected tree item</returns>
        Private Function PromptForLocationAndGenerateFilingTag(ByVal mailRules As IWorkflowRules) As TreeItemVM
            ' The can-execute callback captures mailRules, so the dialog's confirm command is
            ' enabled only for locations that the rules accept.
            Dim dlg = New SelectLocation(Sub(o, args) CreateInsertTagCanExecute(mailRules, o, args), "")
            dlg.ShowDialog()
            Return dlg.SelectedLocation
        End Function

        ''' <summary>
        ''' WPF calls this repeatedly as the selection changes; each call resets the dialog title,
        ''' decides enablement, and on success records the tag for use after the dialog closes.
        ''' </summary>
        Private Sub CreateInsertTagCanExecute(ByVal rules As IWorkflowRules, ByVal o As Object, ByVal canExecuteRoutedEventArgs As CanExecuteRoutedEventArgs)
            Try
                If IsNothing(rules) Then
                    canExecuteRoutedEventArgs.CanExecute = False
                    Exit Sub
                End If

                Dim dlg = TryCast(o, SelectLocation)
                If IsNothing(dlg) Then
                    canExecuteRoutedEventArgs.CanExecute = False
                    Exit Sub
                End If

                ' The generic title is restored first, so an invalid selection never keeps the
                ' previous location's tag in the title.
                dlg.Title = System.Windows.Application.Current.Resources("_DMF_SelectLocation").ToString

                Dim itm = TryCast(dlg.SelectedTreeView.SelectedItem, TreeItemVM)
                If IsNothing(itm) Then
                    canExecuteRoutedEventArgs.CanExecute = False
                    Exit Sub
                End If

                ' Maps the tree item to its SharePoint location; items without a location cannot
                ' carry a filing tag.
                Dim spLocation = CefUtility.GetLocationOfTreeItem(itm)
                If IsNothing(spLocation) Then
                    canExecuteRoutedEventArgs.CanExecute = False
                    Exit Sub
                End If

                Dim tag As String = String.Empty
                Dim associatedRuleWorkflowSupport As IWorkflowRule = Nothing

                ' On success, tag and associatedRuleWorkflowSupport are filled through the ByRef
                ' arguments and used for both the title and the stored fields.
                If InsertTagUtility.IsLocationValidForCorporateEmailFiling(spLocation, rules, tag, associatedRuleWorkflowSupport) Then
                    dlg.Title = System.Windows.Application.Current.Resources("_DMF_InsertTag").ToString & ": " & tag

                    ' Store in instance variables to be used after dialog is closed
                    _mostRecentCorporateFilingTag = tag
                    ' The fields outlive the dialog, so the last accepted selection is still
                    ' available to SelectLocationAndInsertFilingTag.
                    _mostRecentMatchingRuleForInsertingTag = associatedRuleWorkflowSupport

                    canExecuteRoutedEventArgs.CanExecute = True
                Else
                    canExecuteRoutedEventArgs.CanExecute = False
                End If

            Catch ex As Exception
                ' Any failure during validation disables the command instead of letting the
                ' exception reach the command system.
                Trace.WriteError(ex)
                canExecuteRoutedEventArgs.CanExecute = False
            End Try

        End Sub

#End Region 'Handle new mail tag


        ''' <summary>
        ''' Inserts the selected filing tag
        ''' </summary>
        ''' <param name="sender">Clicked button in the dropdown list.</param>
        Private Shared Sub InsertFilingTagFromSender(ByVal sender As Object, ByVal control As IRibbonControl, ByVal mailObjects As List(Of Object))

            ' Check if sender is of specific type and in case yes set the CorporateFilingTag as targetTag
            Dim targetTag As CorporateFilingTag = TryCast(TryCast(sender, ADXRibbonButton)?.Tag2, CorporateFilingTag)

            ' In case of %search in tags% the targetTag should not be set - in such case we try to get the tag from the recent tag list
            If Not IsNothing(targetTag) Then
                ' Menu buttons built by BuildDynamicMenuOfMostRecentlyUsedTags carry their tag in
                ' Tag2, so this fast path skips id parsing.
                EmailFilingUtilities.InsertSelectedTagIntoEmailsFromListOfMostRecentlyUsedTags(mailObjects, targetTag)
                Exit Sub
            End If

            ' UI Control Id should end with digit values - extracting those digits and trying to parse them
            Dim controlId = control?.Id

            ' Check if id is not empty - handling null value
            If controlId Is Nothing Then
                ' Replaces a missing id with an empty string so Regex.Match receives a non-null
                ' input.
                controlId = String.Empty
            End If

            ' Takes the trailing digits of the id, with a one-second regex timeout; for example
            ' "dmfComposeNewMailTag3" gives "3" and index 3, while a search id such as
            ' "dmfComposeNewMailSearchFilingTag" gives an empty string and the method exits below.
            Dim indexAsString As String = Regex.Match(controlId, "\d+$", RegexOptions.None, TimeSpan.FromSeconds(1)).Value
            Dim index = -1

            ' Parsing uses the invariant culture; the negative check is a further guard, since a
            ' digit-only match cannot be negative.
            If Not Integer.TryParse(indexAsString, NumberStyles.Integer, CultureInfo.InvariantCulture, index) OrElse index < 0 Then
                Trace.WriteInformation($"ControlId '{control?.Id}' is not a valid index reference")
                Exit Sub
            End If

            ' The index refers to the list as it was when the menu was built; if the list has
            ' since become shorter, the bounds check below stops insertion.
            Dim mostRecentTagsSortedByCurrency As List(Of CorporateFilingTag) = DMFSettings.Current.RecentTags.Value
            If index >= mostRecentTagsSortedByCurrency.Count Then
                Trace.WriteInformation("ControlId index reference is out of bounds")
                Exit Sub
            End If

            targetTag = mostRecentTagsSortedByCurrency(index)
            EmailFilingUtilities.InsertSelectedTagIntoEmailsFromListOfMostRecentlyUsedTags(mailObjects, targetTag)
        End Sub

        ''' <summary>
        ''' Populate the create menu with the most recent created tags
        ''' </summary>
        ''' <param name="e">Create event arguments by context</param>
        ''' <param name="menuIdPrefix">The id prefix for the menu. By default the context sensitivity is preserved by number.</param>
        ''' <param name="clickHandler">The event handler for the button clicked action</param>
        Private Sub BuildDynamicMenuOfMostRecentlyUsedTags(ByVal e As ADXRibbonCreateMenuEventArgs, menuIdPrefix As String, ByVal clickHandler As ADXRibbonOnAction_EventHandler, searchButtonId As String, ByVal searchButtonClickHandler As ADXRibbonOnAction_EventHandler, ribbons As ADXRibbons)
            ' Removes the controls from the previous opening, so the menu always reflects the
            ' current recent-tag list.
            e.Clear()
            Dim mostRecentCorporateFilingTags As List(Of CorporateFilingTag) = DMFSettings.Current.RecentTags.Value

            ' An empty list adds no tag buttons, but the search button can still be added below.
            If Enumerable.Any(mostRecentCorporateFilingTags) Then

                For i As Integer = 0 To mostRecentCorporateFilingTags.Count - 1
                    ' Button ids end in the list position, for example prefix
                    ' "dmfInlineResponseTag" with i = 2 gives "dmfInlineResponseTag2", which
                    ' InsertFilingTagFromSender can parse back into an index.
                    Dim buttonId = menuIdPrefix & i.ToString(CultureInfo.InvariantCulture)
                    ' Skips an id that is already present, so a duplicate id is never added to the
                    ' same menu.
                    If Not e.Contains(buttonId) Then
                        ' Buttons are created in the module's components container, which owns
                        ' them.
                        Dim tagButton As ADXRibbonButton = New ADXRibbonButton(Me.components)
                        tagButton.Id = buttonId
                        ' The caption shows the tag followed by its name, separated by a space.
                        tagButton.Caption = mostRecentCorporateFilingTags(i).Tag & " " & mostRecentCorporateFilingTags(i).Name
                        ' Stores the tag object on the button, which lets the click handler insert
                        ' it without looking it up again.
                        tagButton.Tag2 = mostRecentCorporateFilingTags(i)
                        tagButton.Ribbons = ribbons
                        AddHandler tagButton.OnClick, clickHandler
                        e.AddControl(tagButton)
                    End If
                Next i
            End If

            ' Search is offered only when a corporate rules configuration exists, because the
            ' search path validates locations against those rules.
            If CorporateRulesConfigurationFileExists() Then
                AddSearchButton(e, searchButtonId, searchButtonClickHandler, ribbons)
            End If

        End Sub

        Private Sub AddSearchButton(createMenuEventArgs As ADXRibbonCreateMenuEventArgs, buttonId As String, clickHandler As ADXRibbonOnAction_EventHandler, ribbons As ADXRibbons)
            Dim searchButton As ADXRibbonButton = New ADXRibbonButton(Me.components)
            searchButton.Id = buttonId
            ' Uses the built-in Office "InstantSearch" icon, so no custom image is required.
            searchButton.ImageMso = "InstantSearch"
            ' The caption comes from the WPF application resources, so it follows the loaded
            ' resource dictionary.
            searchButton.Caption = System.Windows.Application.Current.Resources("_DMF_P9_Search").ToString
            searchButton.Ribbons = ribbons
            AddHandler searchButton.OnClick, clickHandler
            createMenuEventArgs.AddControl(searchButton)
        End Sub
#End Region

#Region "Outlook commands"

#Region "Insert picture"

        Private Sub dmfMailInsertPicture_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMailInsertPicture.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()
            ' False selects the inspector (separate window) path; the Message-tab handler passes
            ' True for an inline response.
            InsertDMFPicture(control, False)
        End Sub
        Private Sub dmfMessageTabInsertPicture_Click(sender As Object, control As IRibbonControl, pressed As Boolean) Handles dmfMessageTabInsertPicture.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()
            InsertDMFPicture(control, True)
        End Sub

        Private Sub InsertDMFPicture(ByVal control As IRibbonControl, isInlineResponse As Boolean)
            Try
                ' Exceptions from picture insertion are logged and reported with a generic error
                ' box rather than passed to Office.
                InsertPicture(control, isInlineResponse)
            Catch ex As Exception
                Trace.WriteError(ex)
                DMFMessageBox.ShowError()
            End Try
        End Sub



#End Region 'Insert picture


#Region "Insert link to saved location"


        Private Sub dmfMessageTabInsertLinkToLocation_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMessageTabInsertLinkToLocation.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()
            ' True marks an inline response in the reading pane; the mail and mail-item buttons
            ' share the handler below, which passes False.
            InsertLinkToLocation(True)
        End Sub

        Private Sub dmfMailInsertLinkToLocation_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMailItemInsertLinkToLocation.OnClick, dmfMailInsertLinkToLocation.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()
            InsertLinkToLocation(False)
        End Sub
#End Region
#End Region

    End Class

End Namespace
