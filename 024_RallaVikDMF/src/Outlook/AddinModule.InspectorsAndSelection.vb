' Wires this add-in part to Outlook: startup setup, inspector and explorer events, and the
' email-filing interface calls. At initialisation it registers an assembly resolver that loads
' missing dependencies from the add-in's own folder, then configures log4net. When an inspector
' opens or is activated, the item it shows sets whether the compose and read ribbon buttons are
' enabled, and the COM item is then released. When the explorer selection changes, or the folder
' switches while roaming home pages are enabled, the cached _explorerSelection is replaced, and
' buttons are only updated if the selection really differs. The interface methods turn Outlook
' entry and store IDs into email property sets and into XML save parameters.
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.Types
Imports System.IO
Imports System.Runtime.InteropServices
Imports ADUI = AddinExpress.MSO
Imports RallaVik.DMF.OutlookShared

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
    Implements RallaVik.DMF.Extensibility.Email.IDmfOutlookAddIn
    Implements Microsoft.Office.Core.IRibbonExtensibility

#Region "Fields"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Checks if selected item can be copied.
    ''' </summary>
    ''' <returns>True if the selected item can be copied; otherwise, false.</returns>
    Private Function CanCopy() As Boolean
        ' Checks run in order and the first failing one returns False. Any exception is logged and
        ' also returns False, so the copy command is disabled rather than erroring.
        Try
            ' A licensed current location disables copying before the selection is even read.
            If GetDmfFileList().IsLocationLicensed() Then
                Return False
            End If

            ' No selection or an empty selection returns False, which makes indexing item 0 below
            ' safe.
            Dim selectedItems As IList(Of FileListItem) = GetDmfFileList.SelectedItems
            If selectedItems Is Nothing OrElse selectedItems.Count <= 0 Then
                Return False
            End If
            Dim selectedItem As FileListItem = selectedItems(0)

            ' Only the first item's type is tested. A multi-selection whose first item is a
            ' SlimListItem is refused, while a single SlimListItem goes on to the later checks.
            If selectedItems.Count > 1 AndAlso TypeOf selectedItem Is SlimListItem Then
                Return False
            End If

            'prevent moving local files or folders
            If (From item As FileListItem In selectedItems
                    Where TypeOf item Is LocalFolderItem OrElse TypeOf item Is LocalFileItem
                    Select item).FirstOrDefault IsNot Nothing Then
                Return False
            End If

            'prevent copying files or folders from SP Workflow Results
            Dim spSearchResultItem As SPSearchResultItem = TryCast(selectedItem, SPSearchResultItem)
            ' The stricter rules apply only when the first selected item is a SharePoint search
            ' result. One item flagged NoLongerExists then refuses the whole selection.
            If spSearchResultItem IsNot Nothing Then
                'make sure they never copy workflow results
                If (From p In selectedItems Where p.NoLongerExists).FirstOrDefault IsNot Nothing Then
                    Return False
                End If

                'prevent copying SP files or folders from SP Workflow Results
                If (From item As FileListItem In selectedItems
                        Where Not TypeOf selectedItem Is SPLocationItem
                        Select item).FirstOrDefault IsNot Nothing Then
                    Return False
                End If
            End If

            ' A SharePoint folder anywhere in the selection refuses the copy, not just when it is
            ' the first item.
            If (From selectedItem1 As FileListItem In selectedItems
                    Where TypeOf selectedItem1 Is SPFolderItem
                    Select selectedItem1).FirstOrDefault IsNot Nothing Then
                Return False
            End If

            ' Reached only when every check passed, for example two SharePoint files that are not
            ' search results.
            Return True
        Catch exception As Exception
            DMFUtilities.Trace.WriteError(exception)
            Return False
        End Try
    End Function

    Private Sub AddinModule_AddinInitialize(sender As Object, e As EventArgs) Handles Me.AddinInitialize

        ' The resolver is registered before logging is configured. Any later assembly load failure
        ' in this AppDomain, including one during log4net setup, is offered to OnAssemblyResolve.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve

        Dim localService As Boolean = False
        Dim dt = WPFExtensions.Utilities.TimedExecution.Start(
            Sub()
            End Sub)
        log4net.Config.XmlConfigurator.Configure(LorneLor.Log4NetConfig.GetConfig())
        If localService Then
            DMFUtilities.Trace.WriteInformation(String.Format("Local service ready in {0}", dt))
        End If
    End Sub

    ''' <summary>
    ''' Reduces the requested name to a simple assembly name and loads "&lt;Name&gt;.dll" from the
    ''' folder of the executing assembly. Every failure path returns Nothing, so the runtime reports
    ''' its usual load failure.
    ''' </summary>
    Private Function OnAssemblyResolve(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
        Try

            Dim argName = args.Name

            Dim referenceName As Reflection.AssemblyName
            Try
                ' A blank name cannot map to a file.
                If String.IsNullOrWhiteSpace(argName) Then
                    Return Nothing
                End If

                ' The last slash marks a path prefix in front of the display name, for requests
                ' that carry one.
                Dim slashPosition = argName.LastIndexOf("/", StringComparison.OrdinalIgnoreCase)
                Dim ainfo As Reflection.AssemblyName = Nothing
                ' Parsing throws for text that is not a valid display name. ainfo then stays
                ' Nothing, and the name mapping below still runs.
                Try
                    ainfo = New Reflection.AssemblyName(argName)
                Catch
                End Try
                ' Culture-specific satellite requests such as "X.resources, Culture=de-DE" are
                ' declined here, so no X.resources.dll is looked up in the add-in folder.
                ' Neutral-culture resource requests, whose culture name is empty, carry on.
                If ainfo IsNot Nothing AndAlso
                    ainfo.Name.EndsWith(".resources", StringComparison.OrdinalIgnoreCase) AndAlso
                    ainfo.CultureInfo IsNot Nothing AndAlso
                   Not String.IsNullOrEmpty(ainfo.CultureInfo.Name) Then
                    Return Nothing
                End If

                ' Any request that mentions WPFExtensions, whatever its version, culture or path,
                ' is mapped to the bare name. The file RallaVik.DMF.WPFExtensions.dll beside the
                ' add-in is then loaded for all of them.
                If argName.IndexOf("RallaVik.DMF.WPFExtensions", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    referenceName = New Reflection.AssemblyName("RallaVik.DMF.WPFExtensions")
                ElseIf slashPosition > 0 AndAlso slashPosition < argName.Length Then
                    referenceName = New Reflection.AssemblyName(argName.Substring(slashPosition + 1))
                Else
                    referenceName = New Reflection.AssemblyName(argName)
                End If

            Catch ex As Exception
                Return Nothing
            End Try

            ' The search folder is the one holding this add-in's own assembly, not the host
            ' process folder.
            Dim folder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            If String.IsNullOrWhiteSpace(folder) Then
                Return Nothing
            End If

            ' Only Name is used, so the version, culture and public key token in the request play
            ' no part in choosing the file.
            Dim filePath = Path.Combine(folder, String.Format("{0}.dll", referenceName.Name))
            If File.Exists(filePath) Then
                Return System.Reflection.Assembly.LoadFrom(filePath)
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub AddinModule_OnRibbonBeforeCreate(sender As Object, ribbonId As String) Handles Me.OnRibbonBeforeCreate
        DMFUtilities.DMFLanguageCentre.SetLanguageForCurrentThread()

    End Sub

    ''' <summary>
    ''' The dmf* buttons are fields shared by all inspectors. Every new or re-activated inspector
    ''' must therefore reset them for the item now in front.
    ''' </summary>
    Private Sub adxOutlookEvents_NewInspector(sender As System.Object, inspector As System.Object, folderName As System.String) Handles adxOutlookEvents.NewInspector
        SetInspectorButtons(inspector)
    End Sub

    Private Sub adxOutlookEvents_InspectorActivate(sender As System.Object, inspector As System.Object, folderName As System.String) Handles adxOutlookEvents.InspectorActivate
        SetInspectorButtons(inspector)
    End Sub

    Private Sub SetInspectorButtons(inspector As Object)

        ' CurrentItem returns a COM object that is released at the end of this method, whatever
        ' its type.
        Dim inspectorItem = CType(inspector, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem

        Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        ' Non-mail items leave mailItem as Nothing, so every button falls back to default options.
        ' The save-location button's visibility is only updated for mail.
        If TypeOf inspectorItem Is Microsoft.Office.Interop.Outlook.MailItem Then
            mailItem = CType(inspectorItem, Microsoft.Office.Interop.Outlook.MailItem)
            SetOpenMessageSaveLocationButtonState(inspectorItem)
        End If

        SetInspectorOptionsButtonState(mailItem)

        ' mailItem refers to the same COM object, so it must not be used after this release.
        If Not IsNothing(inspectorItem) Then Marshal.ReleaseComObject(inspectorItem)
    End Sub

    ''' <summary>
    ''' Each option is a nullable flag read with GetValueOrDefault(True). A button is disabled only
    ''' by an explicit False; a missing value leaves it enabled.
    ''' </summary>
    Private Sub SetInspectorOptionsButtonState(Optional mailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing)

        ' Without a mail item, InspectorOptions.Default supplies the flags.
        Dim op As InspectorOptions = If(mailItem IsNot Nothing, InspectorOptions.FromMailItem(mailItem), InspectorOptions.Default)

        ' new mail message buttons
        Me.dmfMailItemSaveAs.Enabled = op.IsSaveDraftMessageEnabled.GetValueOrDefault(True)
        Me.dmfSaveAndSend.Enabled = op.IsSendAndSaveEnabled.GetValueOrDefault(True)
        Me.dmfMailItemInsertAttachment.Enabled = op.IsInsertAttachmentEnabled.GetValueOrDefault(True)
        Me.dmfMailItemInsertLinkMenu.Enabled = op.IsInsertLinkEnabled.GetValueOrDefault(True)
        Me.dmfMailItemInsertLinkToFile.Enabled = op.IsInsertLinkToFileEnabled.GetValueOrDefault(True)
        Me.dmfMailItemInsertLinkToLocation.Enabled = op.IsInsertLinkToLocationEnabled.GetValueOrDefault(True)
        Me.dmfNewMailInsertPicture.Enabled = op.IsInsertPictureEnabled.GetValueOrDefault(True)
        Me.dmfNewMailInsertCorporateFilingTag.Enabled = op.IsInsertTagEnabled.GetValueOrDefault(True)

        ' existing mail message buttons
        Me.dmfMailInsertAttachment.Enabled = op.IsInsertAttachmentEnabled.GetValueOrDefault(True)
        Me.dmfMailInsertLinkMenu.Enabled = op.IsInsertLinkEnabled.GetValueOrDefault(True)
        Me.dmfMailInsertLinkToFile.Enabled = op.IsInsertLinkToFileEnabled.GetValueOrDefault(True)
        Me.dmfMailInsertLinkToLocation.Enabled = op.IsInsertLinkToLocationEnabled.GetValueOrDefault(True)
        Me.dmfMailInsertPicture.Enabled = op.IsInsertPictureEnabled.GetValueOrDefault(True)

        Me.dmfSaveOpenMessage.Enabled = op.IsSaveMessageEnabled.GetValueOrDefault(True)
        Me.dmfSaveOpenMessageAttachments.Enabled = op.IsSaveAttachmentsEnabled.GetValueOrDefault(True)
        Me.dmfOpenMessageSaveLocation.Enabled = op.IsOpenMessageLocationEnabled.GetValueOrDefault(True)

        ' save as and tag buttons
        Me.dmfSaveTagAndSave.Enabled = op.IsTagAndSaveEnabled.GetValueOrDefault(True)
        Me.dmfSaveShowTagLocation.Enabled = op.IsShowTagLocationEnabled.GetValueOrDefault(True)

    End Sub

    Private Sub SetOpenMessageSaveLocationButtonState(mailItem As Object)
        Try
            ' When the setting is off, visibility is left as it was set earlier.
            If Not DMFUtilities.DMFSettings.Current.EnableEmailSaveLocationCategory.Value Then
                Return
            End If

            ' Categories is read late-bound on Object. An item with no categories hides the
            ' button.
            If (IsNothing(mailItem.Categories)) Then
                Me.dmfOpenMessageSaveLocation.Visible = False
                Return
            End If

            Dim saveLocationUrl As String = DMFOutlookCore.Utils.GetSaveLocationFromCategories(mailItem)
            ' The button shows only when the categories yield a non-blank save location URL.
            Me.dmfOpenMessageSaveLocation.Visible = Not String.IsNullOrWhiteSpace(saveLocationUrl)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(String.Format("Exception ocurred while trying to set button state. Hiding button. {0}", ex))
            ' Any failure while reading the item hides the button instead of leaving a stale
            ' state.
            Me.dmfOpenMessageSaveLocation.Visible = False
        End Try

    End Sub

    Private Sub adxOutlookEvents_ExplorerSelectionChange(sender As Object, explorer As Object) Handles adxOutlookEvents.ExplorerSelectionChange
        UpdateExplorerSelection(explorer)
    End Sub

    Private Sub adxOutlookEvents_ExplorerFolderSwitch(sender As Object, explorer As Object) Handles adxOutlookEvents.ExplorerFolderSwitch
        ' A folder switch refreshes the selection only when roaming folder home pages are enabled.
        ' Otherwise only selection changes trigger it.
        If Utilities.IsEnableRoamingFolderHomePages() Then
            UpdateExplorerSelection(explorer)
        End If
    End Sub

    Private Sub UpdateExplorerSelection(explorer As Object)
        Try
            ' A non-Explorer argument throws here, and the outer handler logs the error and
            ' disables the rule buttons.
            Dim outlookExplorer = CType(explorer, Microsoft.Office.Interop.Outlook.Explorer)
            If outlookExplorer Is Nothing Then
                ' no explorer to get selection from
                Return
            End If

            Try

                ' _explorerSelection holds one COM Selection across calls. The fresh one always
                ' replaces it, and the dropped reference is released below on both paths.
                Dim oldSelection = Me._explorerSelection
                Me._explorerSelection = outlookExplorer.Selection
                ' IsSameSelection returns False when the old value is Nothing, so the first call
                ' always goes on to update the buttons.
                If IsSameSelection(oldSelection, Me._explorerSelection) Then
                    ' no change in selection so skip all actions below
                    Marshal.ReleaseComObject(oldSelection)
                    Return
                End If

                ' The old selection's COM reference is released once it has been replaced by
                ' a different selection.
                If oldSelection IsNot Nothing Then
                    Marshal.ReleaseComObject(oldSelection)
                End If

                ' Show tag location is enabled only for exactly one selected item, for example two
                ' selected mails disable it.
                If Me.OEShowTagLocation.Visible Then
                    Me.OEShowTagLocation.Enabled = (Me._explorerSelection.Count = 1)
                End If

                ' Any non-empty selection counts here, whatever the item types.
                Dim isEmailSelected As Boolean = (Me._explorerSelection.Count > 0)
                SetRibbonButtonStates(isEmailSelected)

            Catch ex As COMException
                ' COM errors leave every button as it was, with no logging.
                Return
            End Try
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)

            ' On unexpected errors the rule commands are disabled and hidden, so none can run
            ' against an unknown selection.
            Me.OERallaVikTabRunReceivedRules.Enabled = False
            Me.OERallaVikTabRunSentRules.Enabled = False

            Me.OERunReceivedRules.Visible = False
            Me.OERunSentRules.Visible = False
            Me.OERunRulesMenu.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Two selections match only if both exist and have the same Count and the same Location, and
    ''' the mail EntryIDs match position by position.
    ''' </summary>
    Private Function IsSameSelection(selectionOne As Microsoft.Office.Interop.Outlook.Selection, selectionTwo As Microsoft.Office.Interop.Outlook.Selection) As Boolean
        Try
            If selectionOne Is Nothing Then
                Return False
            End If

            If selectionTwo Is Nothing Then
                Return False
            End If

            If selectionOne.Count <> selectionTwo.Count Then
                Return False
            End If

            If selectionOne.Location <> selectionTwo.Location Then
                Return False
            End If

            ' Selection is 1-based. Items are compared by position, so the same two mails in
            ' swapped order count as a change.
            For index = 1 To selectionOne.Count
                Dim itemOne As Object = TryCast(selectionOne(index), Microsoft.Office.Interop.Outlook.MailItem)
                Dim itemTwo As Object = TryCast(selectionTwo(index), Microsoft.Office.Interop.Outlook.MailItem)

                If itemOne?.EntryID <> itemTwo?.EntryID Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            ' Any failure reports "different", so the caller redoes the button update instead of
            ' skipping it.
            DMFUtilities.Trace.WriteWarning(ex.Message)
            ' just in case return false
            Return False
        End Try
    End Function

    Private Sub SetRibbonButtonStates(isEmailSelected As Boolean)

        ' update these buttons no matter what the OEShowTagLocation visibility is
        Me.OERallaVikTabRunReceivedRules.Enabled = isEmailSelected
        ' These tab buttons follow the selection even when the tag location button is hidden.
        Me.OERallaVikTabRunSentRules.Enabled = isEmailSelected

        If Me.OEShowTagLocation.Visible Then
            ' Trace: with an email, ReceivedRules becomes visible, so SentRules (True AndAlso Not
            ' True) and the menu are hidden. With no email, both buttons are hidden and the menu
            ' (True AndAlso True) becomes visible. Exactly one run-rules control shows.
            Me.OERunRulesMenu.Enabled = isEmailSelected
            Me.OERunReceivedRules.Enabled = isEmailSelected
            Me.OERunReceivedRules.Visible = isEmailSelected
            Me.OERunSentRules.Visible = isEmailSelected AndAlso Not Me.OERunReceivedRules.Visible
            Me.OERunRulesMenu.Visible = Not Me.OERunReceivedRules.Visible AndAlso Not Me.OERunSentRules.Visible
        End If

        ' The save and tag-and-save commands need at least one selected item.
        Me.OERallaVikTabSharePointSave.Enabled = isEmailSelected
        Me.btnContextMenuSaveToSharePoint.Enabled = isEmailSelected
        Me.btnContextMenuSaveToSharePointMailItem.Enabled = isEmailSelected
        Me.OETagAndSaveMenu.Enabled = isEmailSelected
    End Sub

    ''' <summary>
    ''' Gets save location URL from selection
    ''' </summary>
    ''' <param name="selectedMails">the selection</param>
    ''' <returns>URL of the save location in SharePoint</returns>
    Private Function GetSaveLocationUrlFromSelection(selectedMails As Microsoft.Office.Interop.Outlook.Selection) As String
        Try
            ' Only the first selected item is used. An empty selection makes the (0) index throw,
            ' which the catch turns into String.Empty.
            Dim selectedItem = selectedMails.OfType(Of Object)().ToList()(0)
            Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = TryCast(selectedItem, Microsoft.Office.Interop.Outlook.MailItem)
            ' A first item that is not a mail item, for example a meeting request, yields
            ' String.Empty.
            If mailItem IsNot Nothing Then
                Return DMFOutlookCore.Utils.GetSaveLocationFromCategories(mailItem)
            End If

            Return String.Empty
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Return String.Empty
        End Try
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property OutlookApplication() As Microsoft.Office.Interop.Outlook.Application
        Get
            ' The Add-in Express host object is the Outlook Application, cast for typed access.
            Return CType(HostApplication, Microsoft.Office.Interop.Outlook.Application)
        End Get
    End Property

    Public ReadOnly Property AutomationService() As Office.Extensibility.Outlook.DmfEmailAutomationService
        Get
            Return _automationService
        End Get
    End Property

#End Region

#Region "IDmfOutlookAddIn Implementation"

    Private Function GetItemProperties(outlookItem As Object) As Extensibility.Email.IOutlookItemProperties Implements Extensibility.Email.IDmfOutlookAddIn.GetItemProperties
        ' Properties are built for the current session user's display name.
        Return DMFOutlookCore.Utils.GetEmailProperties(outlookItem, OutlookApplication.Session.CurrentUser.Name, Nothing)
    End Function

    ''' <summary>
    ''' Builds an XML parameters document describing one manual save of the item identified by
    ''' entryId and storeId. It then asks the explorer helper which file locations the save
    ''' produces.
    ''' </summary>
    Private Function PrepareItemForSave(entryId As String, storeId As String, fileName As String) As Extensibility.Email.IOutlookItemSaveInfo Implements Extensibility.Email.IDmfOutlookAddIn.PrepareItemForSave

        Dim outlookNamespace = OutlookApplication.GetNamespace("MAPI")

        ' Each call gets its own random subfolder of the temp path, so fileName cannot clash with
        ' the files of another save.
        Dim tempFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        If Not Directory.Exists(tempFolder) Then
            Directory.CreateDirectory(tempFolder)
        End If

        Dim doc = New Xml.Linq.XDocument
        Dim parameters = New Xml.Linq.XElement("parameters")
        doc.Add(parameters)

        parameters.Add(New Xml.Linq.XAttribute("emailTemporaryLocation", Path.Combine(tempFolder, fileName)))
        parameters.Add(New Xml.Linq.XAttribute("outlookFormat", DMFUtilities.DMFSettings.Current.OutlookFormat.Value))
        parameters.Add(New Xml.Linq.XAttribute("lorneLorAppDataLocation", DMFUtilities.WindowsUtils.TempLocation))
        parameters.Add(New Xml.Linq.XAttribute("useOutlookNamingConventionForMsgAttachments", DMFUtilities.DMFSettings.Current.UseOutlookNamingConventionForMsgAttachments.Value))
        ' One manual save: not automatic filing, a bulk of 1 at index 1.
        parameters.Add(New Xml.Linq.XAttribute("isAutomaticFiling", False))
        parameters.Add(New Xml.Linq.XAttribute("itemBulkCount", 1))
        parameters.Add(New Xml.Linq.XAttribute("itemIndex", 1))
        parameters.Add(New Xml.Linq.XAttribute("saveAttachmentType", DMFUtilities.DMFSettings.Current.SaveAttachmentType.Value))
        parameters.Add(New Xml.Linq.XAttribute("currentUser", OutlookApplication.Session.CurrentUser.Name))
        parameters.Add(New Xml.Linq.XAttribute("isMessage", "true"))
        parameters.Add(New Xml.Linq.XAttribute("outlookNamespaceType", outlookNamespace.Type))

        parameters.Add(New Xml.Linq.XAttribute("outlookEntryId", entryId))
        parameters.Add(New Xml.Linq.XAttribute("outlookStoreId", storeId))

        ' The parameters travel as serialized XML text together with the MAPI namespace.
        Dim fileLocationsToSave = Me.GetClsOutlookExplorer().GetFileLocationsToSave(doc.ToString(), outlookNamespace).FileLocationsToSave

        Return New OutlookItemSaveInfo(fileLocationsToSave)
    End Function

    ''' <summary>
    ''' Throws for a null ID array or a blank store ID. Returns (False, Nothing) when no items are
    ''' found or the bulk limit is exceeded, and (True, items) otherwise.
    ''' </summary>
    Private Function GetOutlookItemsFromIds(storeId As String, itemEntryIds() As String) As Tuple(Of Boolean, Extensibility.PEF.IOutlookItems)

        If itemEntryIds Is Nothing Then
            Throw New ArgumentNullException("itemEntryIds")
        End If

        If String.IsNullOrWhiteSpace(storeId) Then
            Throw New ArgumentNullException("storeId")
        End If

        Dim dictOutlookItems As IDictionary(Of String, Object) = WPFExtensions.Outlook.EmailUtility.GetOutlookItems(Me.OutlookApplication, storeId, itemEntryIds.ToList())

        Dim itemCount = dictOutlookItems.Count
        ' Unresolved IDs simply leave no entry, so only a wholly empty result stops here.
        If itemCount <= 0 Then
            DMFUtilities.Trace.WriteWarning(String.Format("{0} - No items returned from GetOutlookItems method. Cannot continue.", NameOf(GetOutlookItemsFromIds)))
            Return New Tuple(Of Boolean, Extensibility.PEF.IOutlookItems)(False, Nothing)
        End If

        ' The limit check uses the count of items actually found, not the number of IDs passed in.
        If DMFUtilities.FileUtils.IsMaximumBulkFileCountExceeded(itemCount) Then
            DMFUtilities.Trace.WriteWarning(String.Format("{0} - Item count of {1} exceeds limit.", NameOf(GetOutlookItemsFromIds), itemCount))
            Return New Tuple(Of Boolean, Extensibility.PEF.IOutlookItems)(False, Nothing)
        End If

        Dim currentUser As String = Me.OutlookApplication.Session.CurrentUser.Name

        Dim emails As New List(Of Extensibility.PEF.IEmailProperties)

        For Each keyValuePair In dictOutlookItems
            Dim eprop = DMFOutlookCore.Utils.GetEmailProperties(keyValuePair.Value, currentUser, Nothing)
            emails.Add(eprop)
        Next

        ' The parent folder comes from the first returned item only; the folders of the other
        ' items are not compared.
        Dim parentEntryID = GetParentEntryID(dictOutlookItems.Values.First)

        Dim outlookNamespace = Me.OutlookApplication.GetNamespace("MAPI")

        Dim outlookItems As Extensibility.PEF.IOutlookItems = New WPFExtensions.OutlookItems
        outlookItems.SetEmailProperties(emails, parentEntryID, outlookNamespace, storeId, String.Empty, String.Empty)

        Return New Tuple(Of Boolean, Extensibility.PEF.IOutlookItems)(True, outlookItems)
    End Function

    ''' <summary>
    ''' Returns the corporate filing tag for the location at path. The result is empty when no rules
    ''' are configured or the location fails validation.
    ''' </summary>
    Public Function GetManagedFilingTag(path As String) As String Implements Extensibility.Email.IDmfOutlookAddIn.GetManagedFilingTag
        Dim tag As String = String.Empty
        Dim rule As Extensibility.Outlook.IWorkflowRule = Nothing
        Dim rules = OutlookShared.EmailFilingUtilities.GetCorporateFilingRules()
        If rules Is Nothing Then
            Return String.Empty
        End If

        ' tag and rule are handed to the validity check, and tag is returned only when the check
        ' passes.
        If Not Outlook.Rules.Utility.InsertTagUtility.IsLocationValidForCorporateEmailFiling(SPLocation.FromPath(path, False), rules, tag, rule) Then
            Return String.Empty
        End If

        Return tag
    End Function

    ''' <summary>
    ''' Returns the EntryID of the item's parent Folder, or empty when the parent is not a Folder or
    ''' has a blank EntryID.
    ''' </summary>
    Private Shared Function GetParentEntryID(item As Object) As String
        Try

            ' A Nothing item only logs a warning here. Reading Parent then fails, and the catch
            ' returns empty.
            If item Is Nothing Then
                DMFUtilities.Trace.WriteWarning(String.Format("{0} - Item is Nothing. Could not get Parent GetParentEntryID from item.", NameOf(GetParentEntryID)))
            End If

            Dim outlookFolder = TryCast(item.Parent, Microsoft.Office.Interop.Outlook.Folder)
            Return If(String.IsNullOrWhiteSpace(outlookFolder?.EntryID), String.Empty, outlookFolder.EntryID)
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning(String.Format("{0} - Could not get Parent itemID from item. {1}", NameOf(GetParentEntryID), ex))
            Return String.Empty
        End Try
    End Function

#End Region

End Class
End Namespace
