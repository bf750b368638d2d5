' Files selected Outlook emails and their attachments into a document list. UploadEmailsAsync
' drives the whole sequence, reading the dropped items from args. It saves each item under a
' unique temporary name, checks it for stub messages and turns it into upload entries through the
' Outlook explorer's GetFileLocationsToSave. The entries then pass through duplicate preloading,
' version prompts and metadata prompts before SendFilesAsync uploads whatever is still active.
' PreLoadListItems fills listItemCache so the metadata step can tell which destination paths
' already exist. Entries cancelled along the way move to CancelledFileInfos, where Outlook
' tracking tags and profiling-required flags are updated; when nothing is left to send, the
' completed event is raised and a summary dialog may be shown.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Windows.Forms
Imports System.Xml
Imports Aspose.Email.Mapi
Imports DMFUtilities
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.Extensibility.Profiling
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.FileOperations
Imports RallaVik.DMF.WPFExtensions.Models
Imports RallaVik.DMF.WPFExtensions.Outlook
Imports RallaVik.DMF.WPFExtensions.Utilities
Imports RallaVik.DMF.WPFExtensions.Windows.Dialogs
Imports RallaVik.SharePoint.Types

Public Class EmailListFileUploader
    Inherits ListFileUploader

    ''' <summary>
    ''' Read only in the metadata loop. When False, an automatically filed item that needs profiling
    ''' is cancelled with reason ProfilingRequired instead of being prompted for metadata.
    ''' </summary>
    Public Property IsInteractive As Boolean = True
    ''' <summary>
    ''' Passed unchanged to AddProfilingRequiredFlag whenever an automatically filed item is
    ''' cancelled because profiling is required.
    ''' </summary>
    Public Property UsedFilingRule As RulesProvider = RulesProvider.None

    Private preLoadCancelled As Boolean = False

    ''' <summary>
    ''' preLoadCancelled is reset at the start of each UploadEmailsAsync call. After a cancel,
    ''' the Lite preload of that call marks all entries cancelled and returns False.
    ''' </summary>
    Public Overrides Sub Cancel()
        ' Set before the base cancel runs. A Lite preload that is still running sees the flag on
        ' its next file and marks every entry cancelled.
        preLoadCancelled = True
        MyBase.Cancel()
    End Sub

    ''' <summary>
    ''' Within this class only uploadCompletedFromDerived is raised; nothing here raises
    ''' uploadCompleted.
    ''' </summary>
    Public Event uploadCompleted As UploadCompleteEventHandler
    Public Event uploadCompletedFromDerived As UploadCompleteEventHandler

    Private sListName As String
    Private sLocation As String
    Private uploadTimerTask As Task
    Private optionsDialog As FileOperationWaitDialog
    Private server As RallaVik.DMF.ServiceTypes.Server
    ''' <summary>
    ''' Stays False unless the summary dialog is dispatched through DispatcherUtility because no
    ''' main menu exists. In that case it is set to True so the otherwise ownerless dialog gets a
    ''' taskbar button.
    ''' </summary>
    Private showInTaskBar As Boolean = False
    Private Shared oOutlook As New clsOutlook()

    Public Property Location As String
        Get
            Return sLocation
        End Get
        Set(value As String)
            sLocation = value
        End Set
    End Property

    Public Property ListName As String
        Get
            Return sListName
        End Get
        Set(value As String)
            sListName = value
        End Set
    End Property

    Public Sub New(listPath As String, listTitle As String, urlDisplayName As String, server As RallaVik.DMF.ServiceTypes.Server)
        MyBase.New(listPath, listTitle, server)
        ' The stored location comes from the listPath argument, so Location and the base list path
        ' start out equal.
        sLocation = listPath
        sListName = listTitle
        Me.UrlDisplayName = urlDisplayName
        Me.server = server
    End Sub

    Public Sub New(folder As FolderVM, listTitle As String, urlDisplayName As String, server As RallaVik.DMF.ServiceTypes.Server)
        MyBase.New(folder, listTitle, server)
        ' Here listPath is the inherited member, which the base constructor fills from the folder.
        ' The web URL is then taken from the folder rather than derived from a path.
        sLocation = listPath
        sListName = listTitle
        Me.UrlDisplayName = urlDisplayName
        Me.server = server
        Me.WebUrl = folder.WebUrl
    End Sub

    ''' <summary>
    ''' When List is not loaded, the event arguments carry an empty web id instead of List.webID.
    ''' The uploader's args are attached so handlers can reach the original Outlook selection.
    ''' </summary>
    Public Overrides Sub RaiseUploadCompletedEvent()
        Dim completeArgs As UploadCompleteEventArgs = Nothing
        If IsNothing(Me.List) Then
            completeArgs = New UploadCompleteEventArgs(Me, listPath, listTitle, String.Empty, ServerUrl)
        Else
            completeArgs = New UploadCompleteEventArgs(Me, listPath, listTitle, Me.List.webID.ToString(), ServerUrl)
        End If
        completeArgs.Args = args
        RaiseEvent uploadCompletedFromDerived(Me, completeArgs)
    End Sub

    ''' <summary>
    ''' Saves each wrapped item through its late-bound saveas call, in list order. A failure on one
    ''' item stops the loop for the remaining items.
    ''' </summary>
    Private Sub SaveEmails(emails As List(Of EmailWithName))
        For Each email As EmailWithName In emails
            email.SaveToDisk()
        Next
    End Sub

    ''' <summary>
    ''' Shows the modal summary of UploadFileInfos. When DelayConfirm is set, it first blocks on
    ''' confirmDlgWait, so the dialog appears only after that handle is signalled.
    ''' </summary>
    Private Sub WaitForComplete()
        Dim dialog As New UploadCompleteDialog(UploadFileInfo.GetWpfList(UploadFileInfos))
        AddHandler dialog.Closed, AddressOf UploaderOnClose
        If DelayConfirm Then
            confirmDlgWait.WaitOne()
        End If
        dialog.ShowInTaskbar = showInTaskBar
        dialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Detaches itself from the dialog's Closed event before disposing, so the shared handler holds
    ''' no reference to a closed dialog.
    ''' </summary>
    Private Shared Sub UploaderOnClose(sender As Object, e As EventArgs)
        Dim dialog As UploadCompleteDialog = TryCast(sender, UploadCompleteDialog)
        If dialog IsNot Nothing Then
            RemoveHandler dialog.Closed, AddressOf UploaderOnClose
            dialog.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Pairs a late-bound Outlook item with a target path and a save-format code. SaveToDisk passes
    ''' both straight to the item's saveas method.
    ''' </summary>
    Private Class EmailWithName
        Public Property Name As String
        Public Property MailItem As Object
        Public Property Type As Integer

        Public Sub New(emailName As String, ByRef emailItem As Object, saveType As Integer)
            Name = emailName
            MailItem = emailItem
            Type = saveType
        End Sub

        Public Sub SaveToDisk()
            MailItem.saveas(Name, Type)
        End Sub
    End Class

    ''' <summary>
    ''' Looks up which files in preloadAsyncFiles already exist in the list and stores them in
    ''' listItemCache. Keys are local-to-server paths. It returns False when the non-Lite lookup
    ''' fails or finds nothing, or when Cancel was called during a Lite lookup; in every other case
    ''' it returns True.
    ''' </summary>
    Public Async Function PreLoadListItems(preloadAsyncFiles As Dictionary(Of String, String), showUploadDialog As Boolean, listid As Guid) As Task(Of Boolean)
        ' Progress is shown only when requested. It is also suppressed when the host process name
        ' starts with OUTLOOK and its main module reports major file version 14.
        Dim showProgress As Boolean = showUploadDialog AndAlso (Not Process.GetCurrentProcess().ProcessName.ToUpperInvariant().StartsWith("OUTLOOK") OrElse Not Process.GetCurrentProcess().MainModule.FileVersionInfo.FileMajorPart = 14)
        TotalCount = preloadAsyncFiles.Count
        Try
            ' Both the type and the verb show the processing text while the lookup runs. The
            ' Finally block below switches them back to the upload texts, whether the lookup
            ' succeeds or throws.
            OperationType = DMFApplication.Current.GetStringResource("_DMF_FileTaskTypeProcessing")
            OperationVerb = DMFApplication.Current.GetStringResource("_DMF_FileTaskTypeProcessing")
            Return Await Task.Run(
                Async Function()
                    Dim result As Boolean = True
                    ' With duplicate prompting turned off, no existing-item lookup is needed, so
                    ' the cache is left untouched and the result stays True.
                    If Not DMFSettings.Current.DontPromptToOverwriteDuplicates.Value Then
                        ' A concurrent dictionary is needed because the Lite branch adds to it
                        ' from parallel workers.
                        Dim listItems As New ConcurrentDictionary(Of String, miveRenListItem)()
                        Dim client As New DMFServiceClient(WebUrl, server)
                        ' Lite servers are queried one path at a time in parallel under a progress
                        ' operation. Other servers are sent the whole file set in a single XML
                        ' request.
                        If Convert.ToBoolean(server.IsLite) Then
                            Await OperationProgress.RunOperationAsync(Me,
                                Function(progress As IOperationProgress)
                                    progress.DisableHideButton = True
                                    Dim options As New ParallelOptions()
                                    ' A setting of zero or less leaves MaxDegreeOfParallelism at
                                    ' its default, so the runtime picks the worker count.
                                    If DMFSettings.Current.MaxDegreeOfParallelism.Value > 0 Then
                                        options.MaxDegreeOfParallelism = DMFSettings.Current.MaxDegreeOfParallelism.Value
                                    End If
                                    Parallel.ForEach(preloadAsyncFiles, options,
                                        Sub(fileName As KeyValuePair(Of String, String))
                                            Dim values As Dictionary(Of String, String)
                                            Try
                                                currentLocalFileName = fileName.Key
                                                ' The cancel check does not skip the lookup. The
                                                ' current file is still queried, but result becomes
                                                ' False, so UploadEmailsAsync stops after the
                                                ' preload returns.
                                                If preLoadCancelled Then
                                                    For Each info As UploadFileInfo In UploadFileInfos
                                                        info.checkInDialogResult.checkInType = CType(-1, CheckInDialogResult.CheckInTypeEnum)
                                                        info.CancelReason = CancelReasons.UploadCancel
                                                        info.cancelled = True
                                                    Next
                                                    result = False
                                                End If
                                                values = client.GetLiteListItemValuesFromPath(WebUrl, fileName.Key, listid)
                                                If Not IsNothing(values) Then
                                                    Dim liteItem As miveRenListItem = miveRenListItem.CreateFromLiteValues(values)
                                                    If Not IsNothing(liteItem) Then
                                                        ' Lite keys are the URL-decoded absolute URL with
                                                        ' its casing kept. For example, a URL ending in
                                                        ' Shared%20Documents/a.msg becomes the key ending in
                                                        ' Shared Documents/a.msg.
                                                        Dim itemKey As String = HttpUtility.UrlDecode(New Uri(liteItem.EncodedAbsUrl).OriginalString)
                                                        ' If two files resolve to the same key, the first
                                                        ' one added wins. TryAdd would not replace an
                                                        ' existing entry in any case.
                                                        If Not listItems.ContainsKey(itemKey) Then
                                                            listItems.TryAdd(itemKey, liteItem)
                                                        End If
                                                    End If
                                                End If
                                            Finally
                                                ' Runs in Finally so the progress count reaches the
                                                ' total even when a lookup throws.
                                                progress.Increment()
                                            End Try
                                        End Sub)
                                    Return Task.FromResult(0)
                                End Function, Nothing, showProgress, False, DMFApplication.Current.MainWindowHandle)
                        Else
                            Dim xmlNode As XmlNode
                            Try
                                ' Uses the list of the first content type, so ContentTypes must
                                ' contain at least one entry before this runs.
                                xmlNode = client.GetListItemsFromPath(WebUrl, preloadAsyncFiles, ContentTypes(0).List.Id.ToString())
                            Catch ex As Exception
                                DMFUtilities.Trace.WriteError(ex.ToString())
                                ' A failed request is logged and ends the preload with False,
                                ' which makes UploadEmailsAsync close the wait dialog and return
                                ' without uploading.
                                Return False
                            End Try
                            If xmlNode Is Nothing OrElse xmlNode.OuterXml.StartsWith("<notfound") AndAlso xmlNode.OuterXml.Contains("not found") Then
                                Return False
                            End If
                            If xmlNode IsNot Nothing Then
                                ' Child nodes whose markup starts with notfound or error are
                                ' skipped, so only items the server actually returned are cached.
                                For Each node As XmlNode In xmlNode.ChildNodes
                                    If node IsNot Nothing AndAlso Not node.OuterXml.StartsWith("<notfound") AndAlso Not node.OuterXml.StartsWith("<error") Then
                                        Dim listItem As miveRenListItem = miveRenListItem.CreateFromXML(node)
                                        If listItem IsNot Nothing Then
                                            Dim itemUri As New Uri(listItem.EncodedAbsUrl)
                                            ' Keys start out lowercased. If a caller key matches
                                            ' ignoring case, that key replaces it, so the cache
                                            ' uses the caller's casing. For example, a server key
                                            ' of .../docs/report.msg becomes .../Docs/Report.msg
                                            ' when that is the key passed in.
                                            Dim key As String = HttpUtility.UrlDecode(itemUri.OriginalString).ToLowerInvariant()
                                            If preloadAsyncFiles.Keys.Where(Function(k) k.ToLowerInvariant() = key.ToLowerInvariant()).FirstOrDefault() IsNot Nothing Then
                                                key = preloadAsyncFiles.Keys.Where(Function(k) k.ToLowerInvariant() = key.ToLowerInvariant()).FirstOrDefault()
                                            End If
                                            If Not listItems.ContainsKey(key) Then
                                                listItems.TryAdd(key, listItem)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' Hands the collected items to listItemCache. The metadata loop in
                        ' UploadEmailsAsync later queries that cache by joined list path and file
                        ' name.
                        listItemCache.AddItems(listItems)
                    End If
                    Return result
                End Function)
        Finally
            OperationType = DMFApplication.Current.GetStringResource("_DMF_FileTaskTypeUpload")
            OperationVerb = DMFApplication.Current.GetStringResource("_DMF_Uploading")
        End Try
    End Function

    ''' <summary>
    ''' Builds and uploads entries for every item in args.ItemData. It returns early, without
    ''' raising the completed event, when a stub prompt is declined, when the explorer reports
    ''' nothing to save, or when the preload returns False.
    ''' </summary>
    Public Async Function UploadEmailsAsync(currentUser As String, ruleProperties As Dictionary(Of String, String), isAutomaticFiling As Boolean, showUploadDialog As Boolean, outlookMefExplorer As IOutlookExplorer, emailRulesOptions As EmailRulesOptions) As Task
        If Not DMFSettings.Current.ShowUploadProgress.Value Then
            showUploadDialog = False
        End If
        ' Clears the entry list and both cancel flags so that state from an earlier call on the
        ' same uploader cannot leak into this one.
        UploadFileInfos.Clear()
        cancelRemaining = False
        preLoadCancelled = False
        ' The Ctrl state is sampled once, at the start of the call, and applies to the whole
        ' batch.
        If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftCtrl) OrElse System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightCtrl) Then
            IsCtrlKeyPressedOnDrop = True
        Else
            IsCtrlKeyPressedOnDrop = False
        End If
        Dim selectedItems As IList(Of IOutlookData) = CType(args.ItemData, IList(Of IOutlookData))
        Dim stubPrompted As Boolean = False
        Dim savedFiles As New List(Of String)
        Dim itemIndex As Integer = 1

        For Each item As IOutlookData In selectedItems
            Dim extension As String = Path.GetExtension(item.EmailProperties.Filename)
            ' Only a .pdf extension is kept, compared case-insensitively. Every other name gets
            ' .eml or .msg depending on SaveEmailsAsEml. For example, Invoice.PDF stays
            ' Invoice.PDF, while Meeting becomes Meeting.msg when that setting is off.
            If String.IsNullOrEmpty(extension) OrElse Not extension.Equals(".pdf", StringComparison.OrdinalIgnoreCase) Then
                extension = If(DMFSettings.Current.SaveEmailsAsEml.Value, ".eml", ".msg")
            End If
            ' Trailing dots are trimmed from the base name, so a filename such as Notes..msg maps
            ' to Notes.msg rather than Notes..msg.
            Dim tempFile As String = TempFilePath & "\" & Path.GetFileNameWithoutExtension(item.EmailProperties.Filename).TrimEnd("."c) & extension
            Dim checkDuplicate As Boolean = True
            Try
                ' Appends an underscore until the temporary path is unused within this batch, and
                ' rewrites the item's Filename to match. For a third Report.msg, the name goes
                ' Report.msg, then Report_.msg, then Report__.msg.
                While checkDuplicate
                    If savedFiles.Contains(tempFile) Then
                        item.EmailProperties.Filename = Path.GetFileNameWithoutExtension(item.EmailProperties.Filename).TrimEnd("."c) & "_" & extension
                        tempFile = TempFilePath & "\" & item.EmailProperties.Filename
                    Else
                        checkDuplicate = False
                    End If
                End While
            Catch exDuplicate As Exception
                DMFUtilities.Trace.WriteError(String.Format("Unable to process duplicate file name: {0}", exDuplicate))
            End Try
            ' Records the final temporary path, even if renaming threw, so later items are
            ' compared against it.
            savedFiles.Add(tempFile)
            Dim skipStub As Boolean = False
            Dim emailFile As FileWithProperties

            ' Unsupported item types skip the stub check and explorer call. They become a single
            ' entry with a forced UnsupportedMessageTypeException, named after the sanitized
            ' subject.
            If item.EmailProperties.IsSupportedType Then
                Dim emailProperties As New List(Of IEmailProperties)
                emailProperties.Add(item.EmailProperties)
                Try
                    DMFUtilities.Trace.WriteInformation("uploadEmails - SaveStubMessage: " & CStr(DMFSettings.Current.SaveStubMessage.Value))
                    If DMFSettings.Current.SaveStubMessage.Value Then
                        Dim mailItem As Object = Nothing
                        Try
                            Try
                                DMFUtilities.Trace.WriteInformation("uploadEmails - IsMessage: " & item.EmailProperties.IsMessage.ToString())
                                ' Only message items are stub-checked. The item is saved with
                                ' format code 9 only if the temp file is missing, and deleteTemp
                                ' ensures only a file created here is deleted afterwards.
                                If item.EmailProperties.IsMessage Then
                                    mailItem = Utils.GetItemFromId(args.olNameSpace, item.EntryId, CStr(args.StoreID))
                                    Dim deleteTemp As Boolean = False
                                    If Not File.Exists(tempFile) Then
                                        deleteTemp = True
                                        mailItem.SaveAs(tempFile, 9)
                                    End If
                                    Using stream As FileStream = File.OpenRead(tempFile)
                                        Dim message As MapiMessage = Nothing
                                        Try
                                            Try
                                                message = MapiMessage.Load(stream)
                                                ' Any exception while loading or testing the message
                                                ' is logged and treated as a non-stub, so the item
                                                ' continues through filing.
                                                If EmailUtility.Current.IsStub(mailItem, message) Then
                                                    DMFUtilities.Trace.WriteInformation("uploadEmails - Message is a Stub.")
                                                    Dim stubResult As DialogResult = DialogResult.No
                                                    DMFUtilities.Trace.WriteInformation("uploadEmails - SaveStubMessageBlocked: " & CStr(DMFSettings.Current.SaveStubMessageBlocked.Value))
                                                    ' When stub saving is blocked and several items are
                                                    ' selected, only the first stub prompts OK/Cancel.
                                                    ' Later stubs are skipped silently, since
                                                    ' stubPrompted is already True. A single blocked
                                                    ' stub only shows a notice, leaving stubResult at
                                                    ' No, so the upload stops.
                                                    If DMFSettings.Current.SaveStubMessageBlocked.Value Then
                                                        stubResult = DialogResult.No
                                                        If selectedItems.Count > 1 Then
                                                            DMFUtilities.Trace.WriteInformation("uploadEmails - Prompting to skip stub file save.")
                                                            If Not stubPrompted Then
                                                                stubResult = DMFMessageBox.ShowOkCancel(System.Windows.Application.Current.Resources("_DMF_CustomStubMsgMultiple").ToString())
                                                                If stubResult = DialogResult.OK Then
                                                                    skipStub = True
                                                                End If
                                                            Else
                                                                skipStub = True
                                                                stubResult = DialogResult.OK
                                                            End If
                                                            DMFUtilities.Trace.WriteInformation("uploadEmails - Skip stub file is " & skipStub.ToString())
                                                        Else
                                                            DMFMessageBox.ShowOk(System.Windows.Application.Current.Resources("_DMF_CustomStubMsgSingle").ToString())
                                                        End If
                                                    ElseIf selectedItems.Count > 1 AndAlso Not stubPrompted Then
                                                        stubResult = DMFMessageBox.ShowYesNo(DMFLanguageCentre._SaveStubMessageWarningOneOf())
                                                    Else
                                                        stubResult = DMFMessageBox.ShowYesNo(DMFLanguageCentre._SaveStubMessageWarning("'" & message.Subject & extension))
                                                    End If
                                                    stubPrompted = True
                                                    ' Declining any stub prompt abandons the whole call,
                                                    ' including items already prepared. No entries are
                                                    ' sent and no completed event is raised.
                                                    If stubResult = DialogResult.No OrElse stubResult = DialogResult.Cancel Then
                                                        CloseWaitDialog()
                                                        Return
                                                    End If
                                                Else
                                                    DMFUtilities.Trace.WriteInformation("uploadEmails - Message is not a Stub.")
                                                End If
                                            Catch exStub As Exception
                                                DMFUtilities.Trace.WriteError("uploadEmails - Error determining if message as a stub (vault)." & exStub.ToString())
                                            End Try
                                        Finally
                                            If Not IsNothing(message) Then
                                                message.Dispose()
                                                message = Nothing
                                            End If
                                        End Try
                                    End Using
                                    If deleteTemp AndAlso File.Exists(tempFile) Then
                                        Try
                                            File.Delete(tempFile)
                                        Catch exDelete As Exception
                                            DMFUtilities.Trace.WriteWarning("Unable to delete temporary stub file " & tempFile)
                                        End Try
                                    End If
                                End If
                            Catch exValidate As Exception
                                DMFUtilities.Trace.WriteError("uploadEmails - Error validating message as a stub (vault)." & exValidate.ToString())
                            End Try
                        Finally
                            If Not IsNothing(mailItem) Then
                                ' Releases the COM item in Finally, so the Outlook reference is
                                ' freed even when the save or stub test throws.
                                Marshal.ReleaseComObject(mailItem)
                                mailItem = Nothing
                            End If
                        End Try
                    End If

                    ' A rule value replaces an email value that has the same key.
                    If Not IsNothing(ruleProperties) Then
                        ' Copies the email values into a new dictionary before applying rule
                        ' values, so emailProperties(0).Values itself is left unchanged.
                        Dim values As New Dictionary(Of String, String)
                        For Each pair As KeyValuePair(Of String, String) In emailProperties(0).Values
                            values.Add(pair.Key, pair.Value)
                        Next
                        For Each pair As KeyValuePair(Of String, String) In ruleProperties
                            values(pair.Key) = pair.Value
                        Next
                        emailFile = New FileWithProperties(New FileInfo(tempFile), values, ServerCollection.Current(item.WebAppUrl))
                    ElseIf Not IsNothing(emailProperties(0)) Then
                        emailFile = New FileWithProperties(New FileInfo(tempFile), emailProperties(0).Values, ServerCollection.Current(item.WebAppUrl))
                    Else
                        emailFile = New FileWithProperties(New FileInfo(tempFile), ServerCollection.Current(item.WebAppUrl))
                    End If
                Catch exProperties As Exception
                    ' A failure while gathering properties produces a placeholder entry named
                    ' Unsupported Message with a forced corrupt-message error. That entry shows up
                    ' as an error instead of stopping the batch.
                    emailFile = New FileWithProperties(New FileInfo("Unsupported Message"), ServerCollection.Current(item.WebAppUrl))
                    emailFile.ForceError(New Exception(DMFLanguageCentre._CorruptMessage()))
                End Try
            Else
                emailFile = New FileWithProperties(New FileInfo(DMFStringProcessing.RemoveInvalidCharacters(item.Subject & extension, ServerCollection.Current(item.WebAppUrl))), ServerCollection.Current(item.WebAppUrl))
                emailFile.ForceError(New UnsupportedMessageTypeException(item.EntryId))
            End If

            ' A skipped stub adds no entry at all. itemIndex still advances, so later items keep
            ' their position in the selection.
            If Not skipStub Then
                emailFile.Arg = item.EntryId
                Try
                    Dim mailObject As Object = Utils.GetItemFromId(args.olNameSpace, item.EntryId, CStr(args.StoreID))
                    ' The explorer receives its inputs as one XML parameters element. itemIndex is
                    ' 1-based and itemBulkCount is the selection size; for example, the second of
                    ' three items sends itemIndex 2 and itemBulkCount 3.
                    Dim parameters As New XDocument()
                    Dim root As New XElement("parameters")
                    parameters.Add(root)
                    root.Add(New XAttribute("emailTemporaryLocation", tempFile))
                    root.Add(New XAttribute("outlookFormat", DMFSettings.Current.OutlookFormat.Value))
                    root.Add(New XAttribute("lorneLorAppDataLocation", WindowsUtils.TempLocation()))
                    root.Add(New XAttribute("useOutlookNamingConventionForMsgAttachments", DMFSettings.Current.UseOutlookNamingConventionForMsgAttachments.Value))
                    root.Add(New XAttribute("isAutomaticFiling", isAutomaticFiling))
                    root.Add(New XAttribute("itemBulkCount", selectedItems.Count))
                    root.Add(New XAttribute("itemIndex", itemIndex))
                    root.Add(New XAttribute("saveAttachmentType", DMFSettings.Current.SaveAttachmentType.Value.ToString()))
                    root.Add(New XAttribute("currentUser", currentUser))
                    root.Add(New XAttribute("isMessage", item.EmailProperties.IsMessage))
                    root.Add(New XAttribute("outlookNamespaceType", CType(args.olNameSpace, Microsoft.Office.Interop.Outlook.[NameSpace]).Type))
                    root.Add(New XAttribute("outlookEntryId", item.EntryId))
                    root.Add(New XAttribute("outlookStoreId", args.StoreID))
                    Dim saveAttachment As ISaveAttachment = outlookMefExplorer.GetFileLocationsToSave(parameters.ToString(), args.olNameSpace)

                    If Not IsNothing(saveAttachment) AndAlso Not IsNothing(saveAttachment.FileLocationsToSave) Then
                        ' An empty location set, or a cancel with no Email location, records one
                        ' cancelled entry and returns from the whole call. Remaining selected
                        ' items are not processed, and the completed event is not raised.
                        If saveAttachment.FileLocationsToSave.Count = 0 OrElse (saveAttachment.Cancel AndAlso saveAttachment.FileLocationsToSave.Where(Function(x) x.Value = OutlookFileType.Email.ToString()).Count() = 0) Then
                            Dim cancelledInfo As New EmailUploadInfo(emailFile, item.EntryId, args.StoreID, args.olNameSpace)
                            cancelledInfo.arg = emailFile.Arg
                            cancelledInfo.cancelled = True
                            cancelledInfo.IsAutomaticFiling = isAutomaticFiling
                            cancelledInfo.OutlookFileType = OutlookFileType.Email
                            cancelledInfo.checkInDialogResult.checkInType = CType(-1, CheckInDialogResult.CheckInTypeEnum)
                            cancelledInfo.CancelReason = CancelReasons.UploadCancel
                            UploadFileInfos.Add(cancelledInfo)
                            CloseWaitDialog()
                            Return
                        End If

                        ' onlyEmails starts True and turns False as soon as any error-free entry
                        ' is not a plain .msg or .eml email or email-without-attachment, or
                        ' already carries a Content Type value.
                        Dim onlyEmails As Boolean = True
                        For Each fileLocation As KeyValuePair(Of String, String) In saveAttachment.FileLocationsToSave
                            Try
                                Dim attachmentFile As FileWithProperties = Nothing
                                Dim uploadInfo As UploadFileInfo
                                ' Each location string picks the entry type. Email wraps the
                                ' prepared email file. EmailNoAttachment gets an EmailUploadInfo
                                ' built around the saved file. MailAsAttachment and any other
                                ' value become a plain UploadFileInfo, with only MailAsAttachment
                                ' tagged.
                                If fileLocation.Value = OutlookFileType.Email.ToString() Then
                                    emailFile.Arg = item.EntryId
                                    uploadInfo = New EmailUploadInfo(emailFile, item.EntryId, args.StoreID, args.olNameSpace)
                                    uploadInfo.arg = emailFile.Arg
                                    uploadInfo.IsAutomaticFiling = isAutomaticFiling
                                    uploadInfo.OutlookFileType = OutlookFileType.Email
                                Else
                                    If DMFSettings.Current.ReuseEmailPropertiesToApplyToAttachments.Value Then
                                        ' Attachments reuse the properties collected from the
                                        ' email, minus the attachment-name and attachment-count
                                        ' fields, which come from the email rather than the
                                        ' attachment.
                                        attachmentFile = New FileWithProperties(New FileInfo(fileLocation.Key), clsOutlookExplorer.CollectEmailInfo(mailObject, "", False, Nothing).Values, server)
                                        If attachmentFile.Values.ContainsKey("ows_Attachment_X0020_Names") Then
                                            attachmentFile.Values.Remove("ows_Attachment_X0020_Names")
                                        End If
                                        If attachmentFile.Values.ContainsKey("ows_ATTACH_X0020_COUNT") Then
                                            attachmentFile.Values.Remove("ows_ATTACH_X0020_COUNT")
                                        End If
                                    Else
                                        attachmentFile = New FileWithProperties(New FileInfo(fileLocation.Key))
                                    End If
                                    uploadInfo = New UploadFileInfo(attachmentFile)
                                    If fileLocation.Value = OutlookFileType.EmailNoAttachment.ToString() Then
                                        uploadInfo = New EmailUploadInfo(attachmentFile, item.EntryId, args.StoreID, args.olNameSpace)
                                        uploadInfo.OutlookFileType = OutlookFileType.EmailNoAttachment
                                    Else
                                        uploadInfo = New UploadFileInfo(attachmentFile)
                                        If fileLocation.Value = OutlookFileType.MailAsAttachment.ToString() Then
                                            uploadInfo.OutlookFileType = OutlookFileType.MailAsAttachment
                                        End If
                                    End If
                                    uploadInfo.arg = attachmentFile.Arg
                                End If

                                If uploadInfo.Error Is Nothing Then
                                    Dim fileExtension As String = uploadInfo.FileExtension.ToLower()
                                    If (fileExtension <> ".msg" AndAlso fileExtension <> ".eml") OrElse uploadInfo.values.ContainsKey("Content Type") OrElse (uploadInfo.OutlookFileType <> OutlookFileType.Email AndAlso uploadInfo.OutlookFileType <> OutlookFileType.EmailNoAttachment) Then
                                        onlyEmails = False
                                    End If
                                End If

                                UploadFileInfos.Add(uploadInfo)
                                ' The wait dialog opens at most once per call: only after the
                                ' first entry is added, only when no dialog exists yet, and only
                                ' when profiling is not required for that entry.
                                If DMFSettings.Current.ShowUploadProgressDialog.Value AndAlso UploadFileInfos.Count = 1 AndAlso IsNothing(optionsDialog) AndAlso Not Await IsProfilingRequiredAsync(uploadInfo, server, DMFSettings.Current.DontPromptToOverwriteDuplicates.Value) Then
                                    Try
                                        FileOperationWaitDialog.Show(Me)
                                        optionsDialog = FileOperationWaitDialog.WaitWindow
                                    Catch exWait As Exception
                                        DMFUtilities.Trace.WriteError(exWait.ToString())
                                    End Try
                                End If
                            Catch exLocation As Exception
                                DMFUtilities.Trace.WriteError(exLocation.ToString())
                            End Try
                        Next

                        ' The default email content type is applied only when every entry is an
                        ' email. For example, one .msg plus one .pdf attachment clears
                        ' DefaultEmailContentTypeNames.
                        If onlyEmails Then
                            DefaultEmailContentTypeNames = DMFSettings.Current.DefaultContentType.Value
                        Else
                            DefaultEmailContentTypeNames = ""
                        End If
                    End If
                Catch exSave As Exception
                    DMFUtilities.Trace.WriteError(exSave.ToString())
                End Try
            End If
            itemIndex += 1
        Next

        cancelRemaining = False
        ' Metadata providers are notified before validation, so they see the entries exactly as
        ' built above.
        ExtensibilityUtility.ForEach(MetadataProviders.Providers, Sub(provider As IMetadataProvider) provider.OnNewUpload(Me))
        Dim validFiles As Dictionary(Of String, String) = ValidateUpload(server)
        ' Preloading is limited to the files ValidateUpload returned, and the list id comes from
        ' Me.List, so List must be loaded by this point.
        Dim preLoaded As Boolean = Await PreLoadListItems(validFiles, showUploadDialog, Me.List.Id)
        Dim versionCancelled As Boolean = False
        If Not preLoaded Then
            CloseWaitDialog()
            Return
        End If

        TotalCount = validFiles.Count
        ' Both prompt counters start at the full entry count, including entries with errors. The
        ' version loop decrements its counter for every entry it visits.
        remainingFilesVersionPrompt = UploadFileInfos.Count
        remainingFilesDuplicatePrompt = UploadFileInfos.Count
        Dim autoFiling As Boolean = isAutomaticFiling
        Dim ruleAutoFiling As Boolean = False

        For Each uploadInfo As UploadFileInfo In UploadFileInfos
            If uploadInfo.Error Is Nothing Then
                uploadInfo.ListPath = listPath
                ' The prompting branches stop once versionCancelled is set, and all entries
                ' are marked cancelled below.
                If DMFSettings.Current.PromptVersionComments.Value AndAlso uploadInfo.OutlookFileType <> OutlookFileType.Email Then
                    If versionCancelled Then
                        Exit For
                    End If
                    DispatcherUtility.Invoke(Sub() PromptVersionDialog(uploadInfo, versionCancelled))
                ElseIf DMFSettings.Current.DontPromptToOverwriteDuplicates.Value Then
                    uploadInfo.checkInDialogResult.checkInType = CheckInDialogResult.CheckInTypeEnum.MajorType
                Else
                    If versionCancelled Then
                        Exit For
                    End If
                    DispatcherUtility.Invoke(Sub() PromptVersionDialog(uploadInfo, versionCancelled))
                End If
            End If
            currentLocalFileName = uploadInfo.localFile.Name
            remainingFilesVersionPrompt -= 1
        Next

        If versionCancelled Then
            For Each info As UploadFileInfo In UploadFileInfos
                info.checkInDialogResult.checkInType = CType(-1, CheckInDialogResult.CheckInTypeEnum)
                info.CancelReason = CancelReasons.UploadCancel
                info.cancelled = True
            Next
        End If

        ' TotalCount is recomputed only while something is still active. After a Cancel Remaining
        ' choice, it becomes the active entry count; otherwise it is the validated file count.
        If UploadFileInfos.FindAll(Function(x) Not CType(x, IFileUpload).Cancelled).Count <> 0 AndAlso Not versionCancelled Then
            If cancelRemaining Then
                TotalCount = UploadFileInfos.FindAll(Function(x) Not CType(x, IFileUpload).Cancelled).Count
            Else
                TotalCount = validFiles.Count
            End If
        End If
        remainingFilesMetadataPrompt = UploadFileInfos.FindAll(Function(x) Not CType(x, IFileUpload).Cancelled).Count
        ' Alternate named properties are added before the metadata loop so the prompts show them.
        AddAlternateNamedProperties(UploadFileInfos, False)

        Dim firstItem As Boolean = True
        Dim metadataResult As Object = False

        ' Loops over a snapshot of the active entries. Cancelling an entry inside the loop does
        ' not change which entries are visited.
        For Each uploadInfo As UploadFileInfo In UploadFileInfos.FindAll(Function(x) Not CType(x, IFileUpload).Cancelled)
            Dim itemAutoFiling As Boolean = autoFiling
            If Cancelled Then
                uploadInfo.cancelled = True
                uploadInfo.CancelReason = CancelReasons.UploadCancel
            ElseIf uploadInfo.Error Is Nothing Then
                Dim existingItem As miveRenListItem
                If DMFSettings.Current.RemoveInvalidChars.Value Then
                    ' The cache is queried with the same invalid-character removal the upload will
                    ' apply, so existing-item detection matches the final server name.
                    existingItem = listItemCache.GetListItem(DMFStringProcessing.JoinPaths(listPath, DMFStringProcessing.RemoveInvalidCharacters(uploadInfo.fileName, server)))
                Else
                    existingItem = listItemCache.GetListItem(DMFStringProcessing.JoinPaths(listPath, uploadInfo.fileName))
                End If
                If Not IsNothing(existingItem) Then
                    uploadInfo.FileExists = True
                End If
                Dim dontPrompt As Boolean = DMFSettings.Current.DontPromptToOverwriteDuplicates.Value
                ' When no existing item is found, there is nothing to overwrite, so the duplicate
                ' prompt is suppressed for this entry.
                If Not dontPrompt AndAlso IsNothing(existingItem) Then
                    dontPrompt = True
                End If
                If Not IsNothing(uploadInfo.arg) Then
                    Dim outlookData As IOutlookData = CType(args, IOutlookItems).ItemData.Cast(Of IOutlookData)().FirstOrDefault(Function(i) i.EntryId = uploadInfo.arg)
                    ' itemAutoFiling starts from autoFiling for each item and is only
                    ' reassigned while it is False. An item with the "From" condition and a
                    ' rule match is filed automatically; later items are not affected.
                    If Not IsNothing(outlookData) AndAlso Not itemAutoFiling AndAlso emailRulesOptions = EmailRulesOptions.None AndAlso Not String.IsNullOrEmpty(CType(args, IOutlookItems).IncomingFieldCondition) Then
                        If CType(args, IOutlookItems).IncomingFieldCondition = PredictiveEmailFilingCondition.From.ToString() Then
                            itemAutoFiling = outlookData.HasRuleMatch
                            ruleAutoFiling = ruleAutoFiling OrElse itemAutoFiling
                        End If
                    End If
                End If

                ' IsProfilingRequiredAsync is awaited only when itemAutoFiling is True.
                ' Cancelling for profiling happens only when IsInteractive is False; interactive
                ' filing falls through to the metadata prompt.
                If itemAutoFiling AndAlso Await IsProfilingRequiredAsync(uploadInfo, server, dontPrompt) AndAlso Not IsInteractive Then
                    DMFUtilities.Trace.WriteInformation(String.Format("Cancelling automatic filing as profiling is required for destination '{0}'", uploadInfo.destinationFilePath))
                    uploadInfo.checkInDialogResult.checkInType = CType(-1, CheckInDialogResult.CheckInTypeEnum)
                    uploadInfo.CancelReason = CancelReasons.ProfilingRequired
                    uploadInfo.cancelled = True
                ElseIf firstItem Then
                    ' Only the first entry's metadata result is kept. firstItem is cleared even
                    ' for a cancelled or errored first entry, in which case metadataResult stays
                    ' False and every later Email entry is prompted with True as the second
                    ' argument.
                    metadataResult = Await PromptMetadataAsync(uploadInfo, False, server, dontPrompt)
                Else
                    Await PromptMetadataAsync(uploadInfo, Not metadataResult AndAlso uploadInfo.OutlookFileType = OutlookFileType.Email, server, dontPrompt)
                End If
            End If
            currentLocalFileName = uploadInfo.localFile.Name
            remainingFilesMetadataPrompt -= 1
            firstItem = False
        Next

        ' The active count is taken before cancelled entries are removed below, and decides at the
        ' end whether anything is sent.
        Dim activeCount As Integer = UploadFileInfos.FindAll(Function(x) Not CType(x, IFileUpload).Cancelled).Count
        If UploadFileInfos.FindAll(Function(x) CType(x, IFileUpload).Cancelled).Count > 0 Then
            ' Cancelled entries are moved to a freshly cleared CancelledFileInfos, except those
            ' cancelled for SaveStubEmail or VersionControl. Those two reasons stay in
            ' UploadFileInfos so the summary dialog can list them.
            Dim cancelledInfos As List(Of IUploadFileInfo) = UploadFileInfos.FindAll(Function(x) CType(x, IFileUpload).Cancelled AndAlso x.CancelReason <> CancelReasons.SaveStubEmail AndAlso Not x.CancelReason = CancelReasons.VersionControl)
            cancelledInfos.ForEach(Sub(info) UploadFileInfos.Remove(info))
            CancelledFileInfos.Clear()
            cancelledInfos.ForEach(Sub(info) CancelledFileInfos.Add(info))
        End If

        Dim pefServerUrl As String = String.Empty
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy As ILocalDMFServiceNoCallBack) pefServerUrl = proxy.GetPEFServerUrl())
        ' The tracking-tag pass runs only when the local service reports a PEF server URL. Without
        ' one, the branch below only adds profiling-required flags.
        If Not String.IsNullOrEmpty(pefServerUrl) AndAlso Not IsNothing(CancelledFileInfos) AndAlso CancelledFileInfos.Count > 0 Then
            Dim filedTags As New List(Of EmailTagContainer)
            Dim allTags As New List(Of EmailTagContainer)
            For Each cancelledInfo As UploadFileInfo In CancelledFileInfos
                Try
                    Dim licenceDetails As New XmlDocument()
                    ' Licence details are fetched again for each cancelled entry, and an entry is
                    ' tagged only when the HasLicence attribute parses as True.
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy As ILocalDMFServiceNoCallBack) licenceDetails.LoadXml(proxy.GetPEFLicenceDetails()))
                    Dim outlookData As IOutlookData = CType(args, IOutlookItems).ItemData.Cast(Of IOutlookData)().FirstOrDefault(Function(i) i.EntryId = cancelledInfo.arg)
                    If Convert.ToBoolean(licenceDetails.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) Then
                        Dim outlookItem As Object = Utils.GetItemFromId(args.olNameSpace, CStr(cancelledInfo.arg), CStr(args.StoreID))
                        Dim tag As New EmailTagContainer()
                        tag.OutlookItem = outlookItem
                        tag.OutlookData = outlookData
                        tag.Filename = outlookData.FileName
                        tag.OldMvTag = outlookData.ExistingTagId
                        tag.NewMvTag = outlookData.NewTagId
                        allTags.Add(tag)
                        ' Automatically filed entries cancelled for profiling get a flag on the
                        ' Outlook item. Every other licensed cancellation goes into filedTags,
                        ' whose tracking tags are removed afterwards, but only for manual filing.
                        If (autoFiling OrElse ruleAutoFiling) AndAlso cancelledInfo.CancelReason = CancelReasons.ProfilingRequired Then
                            clsOutlookExplorer.AddProfilingRequiredFlag(outlookItem.Application, outlookItem, UsedFilingRule)
                        Else
                            filedTags.Add(tag)
                        End If
                    End If
                Catch exTag As Exception
                    DMFUtilities.Trace.WriteError(exTag.ToString())
                End Try
            Next
            If Not autoFiling Then
                clsOutlookExplorer.RemoveAndDeleteTrackingTag(filedTags, CType(args, IOutlookItems))
            End If
        ElseIf Not IsNothing(CancelledFileInfos) AndAlso CancelledFileInfos.Count > 0 Then
            For Each outlookItem As Object In CancelledFileInfos.Select(Function(ufi) CType(ufi, UploadFileInfo)).Where(Function(ufi) (autoFiling OrElse ruleAutoFiling) AndAlso ufi.CancelReason = CancelReasons.ProfilingRequired).Select(Function(ufi) Utils.GetItemFromId(args.olNameSpace, CStr(ufi.arg), CStr(args.StoreID)))
                clsOutlookExplorer.AddProfilingRequiredFlag(outlookItem.Application, outlookItem, UsedFilingRule)
            Next
        End If

        Dim skippedCount As Integer = UploadFileInfos.FindAll(Function(x) x.CancelReason = CancelReasons.VersionControl OrElse x.CancelReason = CancelReasons.SaveStubEmail).Count
        ' When nothing is active, or every remaining entry was skipped as a stub or by version
        ' control, no upload happens. The completed event is raised, and the summary dialog is
        ' shown only if such skips exist and the notification setting allows it.
        If activeCount = 0 OrElse skippedCount = UploadFileInfos.Count Then
            CloseWaitDialog()
            RaiseUploadCompletedEvent()
            If Not IsNothing(UploadFileInfos) Then
                If UploadFileInfos.Exists(Function(x) x.CancelReason = CancelReasons.VersionControl OrElse x.CancelReason = CancelReasons.SaveStubEmail) AndAlso ShowUserNotificationAfterSaveOperation() Then
                    Dim waitCall As New WaitForDialog(AddressOf WaitForComplete)
                    ' With a main menu, the summary dialog is invoked on it. Without one, it is
                    ' queued on the dispatcher, but only when ReturnBeforeUploading is False.
                    If ThreadingHelper.DMFMainMenu Is Nothing Then
                        If Not ReturnBeforeUploading Then
                            showInTaskBar = True
                            DispatcherUtility.BeginInvoke(Sub() waitCall.Invoke())
                        End If
                    Else
                        ThreadingHelper.DMFMainMenu.Invoke(waitCall)
                    End If
                End If
            End If
        Else
            CloseWaitDialog()
            ' The wait dialog is closed first so that SendFilesAsync can show its own progress.
            Await SendFilesAsync(showUploadDialog)
        End If
    End Function

    ''' <summary>
    ''' Closes the wait dialog, if one is shown, and clears optionsDialog so the next call can
    ''' show a new one.
    ''' </summary>
    Private Sub CloseWaitDialog()
        Try
            If Not IsNothing(optionsDialog) Then
                If Not IsNothing(optionsDialog.Dialog) Then
                    optionsDialog.Dialog.ClickCustomButton(0)
                    optionsDialog.Dialog = Nothing
                End If
                optionsDialog = Nothing
            End If
        Catch exClose As Exception
            DMFUtilities.Trace.WriteError(exClose.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Lets WaitForComplete be passed to the main menu's Invoke or called from the dispatcher
    ''' lambda.
    ''' </summary>
    Private Delegate Sub WaitForDialog()

End Class
