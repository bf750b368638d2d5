' Handles the end of an upload of Outlook items to a document destination, with separate handlers
' for offline and normal uploads. Each handler walks the uploader's cancelled and uploaded file
' entries and resolves each entry to its Outlook item by id. It then marks the item as saved,
' deletes it or adds an addendum depending on the outcome and settings, and gathers predictive
' email filing tag entries into a list that is passed to RemoveAndDeleteTrackingTag at the end.
' Every delete runs under deleteLocker with the shared deleting flag set only for the call. In
' Finally, each handler clears deleteMailItem, unhooks itself from the uploader's event and
' disposes the uploader, then raises UploadCompleted.
Imports Microsoft.Office.Interop
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceTypes.ServiceContracts

Partial Public Class clsOutlookExplorer
    Implements IDisposable
#Region "Directory and File Operations"
    
    ''' <summary>
    ''' The licence XML is fetched here before the PEF server URL is known. This differs from
    ''' lfu_uploadCompleted, where the fetch depends on the URL being set.
    ''' </summary>
    Private Sub lfu_offlineuploadCompleted(ByVal sender As Object, ByVal e As RallaVik.DMF.FileOperations.ListFileUploader.UploadCompleteEventArgs)
        Dim lfu As RallaVik.DMF.FileOperations.ListFileUploader = Nothing

        Try
            Dim predictiveEmailFilingServer As String
            Dim outlookItem As Object
            Dim gcEmailTagContainer As New List(Of EmailTagContainer)
            Dim xdoc As System.Xml.XmlDocument
            xdoc = GetPefLicenceDetailsXml()
            lfu = sender
            predictiveEmailFilingServer = String.Empty
            ' The lambda writes the URL into the local variable. If the service returns an empty
            ' string, no tag entries are added, because AddItemToPEFEmailTagContainer checks the
            ' URL first.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(locSrv As ILocalDMFServiceNoCallBack) predictiveEmailFilingServer = locSrv.GetPEFServerUrl())
            'check if for all lfu items Outlook item have been deleted
            If e.Lfu.OfflineUploadMode AndAlso TypeOf e.Args Is IOutlookItems AndAlso
                Not IsNothing(CType(e.Args, IOutlookItems).AutoDupCancelEntryIDs) Then
                ' In offline mode, items cancelled as automatic duplicates are deleted outright,
                ' without any flags or tag entries.
                For Each EntryID As String In CType(e.Args, IOutlookItems).AutoDupCancelEntryIDs
                    outlookItem = Utils.GetItemFromId(e.Args.olNameSpace, EntryID, e.Args.StoreID)
                    SyncLock deleteLocker
                        deleting = True
                        outlookItem.delete()
                        deleting = False
                    End SyncLock
                Next
            End If

            ' Cancelled entries carry the Outlook id in fi.arg. Only restore cancellations
            ' (RestoreCancelled or RestoreNotAllowed) are acted on: they get the saved flag and a
            ' tag entry.
            For Each fi As RallaVik.DMF.FileOperations.ListFileUploader.UploadFileInfo In e.Lfu.CancelledFileInfos
                Dim outlookStringId As String = CType(fi.arg, String)
                ' A missing e.Args skips every entry, since the check does not depend on fi.
                If IsNothing(e.Args) Then
                    Continue For
                End If
                outlookItem = Utils.GetItemFromId(e.Args.olNameSpace, outlookStringId, e.Args.StoreID)
                Dim bIsRestore As Boolean = (fi.CancelReason = DMFUtilities.CancelReasons.RestoreCancelled OrElse fi.CancelReason = DMFUtilities.CancelReasons.RestoreNotAllowed)
                If bIsRestore Then
                    AddSavedToSharePointFlag(outlookItem.application, outlookItem, GetUsedFilingRule(lfu), fi.destinationFilePath)
                    UpdatePEFEmailTagContainer(predictiveEmailFilingServer, e, fi, xdoc, gcEmailTagContainer)
                End If
            Next
            ' Successfully uploaded entries are deleted from Outlook. Failed or cancelled ones
            ' only get a tag entry, unless deleteMailItem asks for removal.
            For Each fi As RallaVik.DMF.FileOperations.ListFileUploader.UploadFileInfo In e.Lfu.UploadFileInfos
                Dim outlookStringId As String = CType(fi.arg, String)
                If IsNothing(e.Args) Then
                    Continue For
                End If
                outlookItem = Utils.GetItemFromId(e.Args.olNameSpace, outlookStringId, e.Args.StoreID)
                Dim bIsRestore As Boolean = (fi.CancelReason = DMFUtilities.CancelReasons.RestoreCancelled OrElse fi.CancelReason = DMFUtilities.CancelReasons.RestoreNotAllowed)
                If bIsRestore Then
                    AddSavedToSharePointFlag(outlookItem.application, outlookItem, GetUsedFilingRule(lfu), fi.destinationFilePath)
                End If

                ' Any error or cancellation records a tag entry so the tracking tag can be cleaned
                ' up later.
                If Not IsNothing(fi.Error) OrElse fi.cancelled Then
                    UpdatePEFEmailTagContainer(predictiveEmailFilingServer, e, fi, xdoc, gcEmailTagContainer)
                End If

                If fi.Error Is Nothing AndAlso Not fi.cancelled Then
                    ' Document items get the saved flag before removal. DoEvents after the delete
                    ' lets pending Outlook UI messages run while the lock is still held.
                    If outlookItem.Class = Outlook.OlObjectClass.olDocument Then
                        If Not fi.cancelled AndAlso fi.Error Is Nothing Then

                            AddSavedToSharePointFlag(outlookItem.application, outlookItem, GetUsedFilingRule(lfu), fi.destinationFilePath)


                            SyncLock deleteLocker
                                deleting = True
                                outlookItem.delete()
                                System.Windows.Forms.Application.DoEvents()
                                deleting = False
                            End SyncLock
                        End If
                    Else
                        If Not fi.cancelled AndAlso fi.Error Is Nothing Then

                            SyncLock deleteLocker
                                deleting = True
                                outlookItem.delete()
                                deleting = False
                            End SyncLock
                        End If
                    End If
                ElseIf deleteMailItem Then 'error cased by cancel should already be deleted
                    SyncLock deleteLocker
                        deleting = True
                        outlookItem.delete()
                        deleting = False
                    End SyncLock
                End If

                ' Releases the COM reference taken for this entry before the next lookup replaces
                ' it.
                Marshal.ReleaseComObject(outlookItem)
            Next
            ' The collected tag entries are handed over once, after both loops.
            RemoveAndDeleteTrackingTag(gcEmailTagContainer, CType(e.Args, IOutlookItems)) '  perform offline check
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Error deleting emails after upload. " & ex.ToString())
        Finally
            ' Reset so that a later upload does not inherit this upload's delete request.
            deleteMailItem = False
            ' The handler is unhooked so the uploader's event no longer reaches this instance
            ' before the uploader is disposed.
            RemoveHandler e.Lfu.uploadCompleted, AddressOf lfu_offlineuploadCompleted

            If Not IsNothing(lfu) Then
                lfu.Dispose()
                lfu = Nothing
            End If
        End Try
        ' Runs after Try/Catch, so subscribers are notified even when processing failed and the
        ' error was only traced.
        NotifyUploadCompleted()
    End Sub

    ''' <summary>
    ''' Adds or Updates PEF taglist file.
    ''' 1. if taglist file doesn't exist newly add, else update latest info
    ''' 2. Finally write all the existing tags which are not completed yet.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lfu_uploadCompleted(ByVal sender As Object,
                                    ByVal e As RallaVik.DMF.FileOperations.ListFileUploader.UploadCompleteEventArgs)
        ' Only entries whose OutlookFileType is Email or EmailNoAttachment are processed. Restore
        ' cancellations here also include PasteEmailNotAllowed, and deletion follows DeleteOnSave
        ' and the Ctrl key as well as deleteMailItem.
        Dim lfu As RallaVik.DMF.FileOperations.ListFileUploader = Nothing

        Try
            Dim predictiveEmailFilingServer As String

            Dim outlookItem As Object
            Dim gcEmailTagContainer As New List(Of EmailTagContainer)

            lfu = sender

            DMFUtilities.Trace.WriteInformation(String.Format("Upload processing complete. Destination: '{0}'", lfu.DestinationPath))
            Dim xdoc As System.Xml.XmlDocument = Nothing
            predictiveEmailFilingServer = String.Empty
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(locSrv As ILocalDMFServiceNoCallBack) predictiveEmailFilingServer = locSrv.GetPEFServerUrl())
            ' When there is no PEF server, xdoc stays Nothing. It is never read in that case,
            ' because AddItemToPEFEmailTagContainer tests the URL with AndAlso before touching the
            ' licence document.
            If Not String.IsNullOrEmpty(predictiveEmailFilingServer) Then xdoc = GetPefLicenceDetailsXml() '  calling the web service is costly, so only call it when necessary

            'check if for all lfu items Outlook item have been deleted
            If e.Lfu.OfflineUploadMode AndAlso TypeOf e.Args Is IOutlookItems AndAlso
                Not IsNothing(CType(e.Args, IOutlookItems).AutoDupCancelEntryIDs) Then
                For Each EntryID As String In CType(e.Args, IOutlookItems).AutoDupCancelEntryIDs
                    outlookItem = Utils.GetItemFromId(e.Args.olNameSpace, EntryID, e.Args.StoreID)
                    ' Automatic duplicate cancellations in offline mode are removed through the
                    ' shared locked delete.
                    DeleteEmail(outlookItem)
                Next
            End If

            For Each fi As RallaVik.DMF.FileOperations.ListFileUploader.UploadFileInfo In e.Lfu.CancelledFileInfos
                If fi.OutlookFileType = OutlookFileType.Email OrElse fi.OutlookFileType = OutlookFileType.EmailNoAttachment Then
                    Dim outlookStringId As String = CType(fi.arg, String)
                    If String.IsNullOrEmpty(outlookStringId) AndAlso fi.OutlookFileType = OutlookFileType.EmailNoAttachment Then
                        ' For attachment-less emails with an empty fi.arg, the id comes from the
                        ' EmailUploadInfo. DirectCast requires fi to be that type; otherwise the
                        ' exception ends all processing through the outer Catch.
                        outlookStringId = DirectCast(fi, EmailUploadInfo).OutlookEntryId
                    End If
                    ' Entries with no resolvable id, or calls with no e.Args, are skipped.
                    If IsNothing(e.Args) OrElse String.IsNullOrEmpty(outlookStringId) Then
                        Continue For
                    End If
                    outlookItem = Utils.GetItemFromId(e.Args.olNameSpace, outlookStringId, e.Args.StoreID)
                    Dim outlookData As IOutlookData
                    Dim bIsRestore As Boolean = (fi.CancelReason = DMFUtilities.CancelReasons.RestoreCancelled OrElse fi.CancelReason = DMFUtilities.CancelReasons.RestoreNotAllowed OrElse fi.CancelReason = DMFUtilities.CancelReasons.PasteEmailNotAllowed)
                    If bIsRestore Then
                        ' outlookData can be Nothing when no item data matches.
                        ' IsEmailFiledByRulesOrPEF treats Nothing as filed, so no delete happens.
                        outlookData = CType(e.Args, IOutlookItems).ItemData.Cast(Of IOutlookData)().FirstOrDefault(Function(t) t.OutlookStringId = outlookStringId)

                        AddSavedFlags(outlookItem.application, outlookItem, GetUsedFilingRule(lfu), fi.destinationFilePath)

                        ' A delete is wanted when deleteMailItem was set, or when DeleteOnSave is
                        ' on and Ctrl was not held during the drop. For example, DeleteOnSave on
                        ' with Ctrl held keeps the email.
                        If deleteMailItem OrElse (DMFUtilities.DMFSettings.Current.DeleteOnSave.Value AndAlso Not e.Lfu.IsCtrlKeyPressedOnDrop) Then
                            ' Only a clean cancellation with no error is eligible for deletion.
                            If fi.cancelled AndAlso fi.Error Is Nothing Then
                                If Not IsEmailFiledByRulesOrPEF(predictiveEmailFilingServer, outlookData) Then
                                    DeleteEmail(outlookItem)
                                End If
                            End If

                        End If
                        ' Runs in its own Try, so a failure while building the tag entry is traced
                        ' and the loop moves on to the next entry.
                        Try
                            AddItemToPEFEmailTagContainer(predictiveEmailFilingServer, e, xdoc, gcEmailTagContainer, fi, outlookData) 'make entry of cancelled email in gcEmailTagContainer
                        Catch ex As Exception
                            DMFUtilities.Trace.WriteError(ex.ToString())
                        End Try
                    End If
                End If
            Next
            For Each fi As RallaVik.DMF.FileOperations.ListFileUploader.UploadFileInfo In e.Lfu.UploadFileInfos
                If fi.OutlookFileType = OutlookFileType.Email OrElse fi.OutlookFileType = OutlookFileType.EmailNoAttachment Then

                    Dim outlookStringId As String = CType(fi.arg, String)
                    If String.IsNullOrEmpty(outlookStringId) AndAlso fi.OutlookFileType = OutlookFileType.EmailNoAttachment Then
                        outlookStringId = DirectCast(fi, EmailUploadInfo).OutlookEntryId
                    End If
                    If IsNothing(e.Args) OrElse String.IsNullOrEmpty(outlookStringId) Then
                        Continue For
                    End If
                    outlookItem = Utils.GetItemFromId(e.Args.olNameSpace, outlookStringId, e.Args.StoreID)

                    Dim bIsRestore As Boolean = (fi.CancelReason = DMFUtilities.CancelReasons.RestoreCancelled OrElse fi.CancelReason = DMFUtilities.CancelReasons.RestoreNotAllowed OrElse fi.CancelReason = DMFUtilities.CancelReasons.PasteEmailNotAllowed)
                    ' Restore cancellations that also appear among uploaded entries get the saved
                    ' flags as well.
                    If bIsRestore Then
                        AddSavedFlags(outlookItem.application, outlookItem, GetUsedFilingRule(lfu), fi.destinationFilePath)
                    End If
                    ' Looks up the item data whose OutlookStringId matches the entry. The result
                    ' is Nothing when there is no match.
                    Dim outlookData As IOutlookData = CType(e.Args, IOutlookItems).ItemData.Cast(Of IOutlookData)().FirstOrDefault(Function(t) t.OutlookStringId = outlookStringId)

                    If Not IsNothing(fi.Error) OrElse fi.cancelled Then
                        Try
                            ' Only when ErrorCode is exactly the string "401" is the
                            ' not-auto-filed flag removed from the item.
                            If fi.ErrorCode = "401" Then
                                RemoveNotAutoFiledFlag(outlookItem, Nothing, GetUsedFilingRule(lfu))
                            End If

                            AddItemToPEFEmailTagContainer(predictiveEmailFilingServer, e, xdoc, gcEmailTagContainer, fi, outlookData)
                        Catch ex As Exception
                            DMFUtilities.Trace.WriteError(ex.ToString())
                        End Try
                    End If

                    If fi.Error Is Nothing AndAlso Not fi.cancelled Then
                        ' Document items are only flagged; they are never deleted or given an
                        ' addendum in this branch.
                        If outlookItem.Class = Outlook.OlObjectClass.olDocument Then
                            If Not fi.cancelled AndAlso fi.Error Is Nothing Then

                                AddSavedFlags(outlookItem.application, outlookItem, GetUsedFilingRule(lfu), fi.destinationFilePath)

                            End If
                        Else
                            AddSavedFlags(outlookItem.application, outlookItem, GetUsedFilingRule(lfu), fi.destinationFilePath)

                            ' Example: with DeleteOnSave on, Ctrl not held and
                            ' outlookData.HasRuleMatch true, IsEmailFiledByRulesOrPEF returns
                            ' True. The email is kept and receives an addendum with the
                            ' destination path and fi.values.
                            If deleteMailItem OrElse (DMFUtilities.DMFSettings.Current.DeleteOnSave.Value AndAlso Not e.Lfu.IsCtrlKeyPressedOnDrop) Then
                                If Not fi.cancelled AndAlso fi.Error Is Nothing AndAlso Not IsEmailFiledByRulesOrPEF(predictiveEmailFilingServer, outlookData) Then
                                    DeleteEmail(outlookItem)
                                ElseIf Not fi.cancelled AndAlso fi.Error Is Nothing Then
                                    clsOutlook.AddAddendum(outlookItem, e.Lfu.DestinationPath, fi.values)
                                End If
                            Else
                                ' If no delete is wanted, the successful email always receives the
                                ' addendum.
                                clsOutlook.AddAddendum(outlookItem, e.Lfu.DestinationPath, fi.values)
                            End If

                        End If
                    ElseIf deleteMailItem AndAlso Not IsEmailFiledByRulesOrPEF(predictiveEmailFilingServer, outlookData) Then

                        DeleteEmail(outlookItem)
                    End If

                    Marshal.ReleaseComObject(outlookItem)
                End If
            Next
            RemoveAndDeleteTrackingTag(gcEmailTagContainer, CType(e.Args, IOutlookItems)) '  perform offline check
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Error deleting emails after upload. " & ex.ToString())
        Finally
            deleteMailItem = False
            RemoveHandler e.Lfu.uploadCompleted, AddressOf lfu_uploadCompleted
            ' Only the normal handler disposes the drag object; the offline handler does not.
            DisposeDragObject()
            If Not IsNothing(lfu) Then
                lfu.Dispose()
                lfu = Nothing
            End If
        End Try
        NotifyUploadCompleted()
    End Sub

    ''' <summary>
    ''' Uploaders other than EmailListFileUploader fail the TryCast, and for those
    ''' RulesProvider.None is returned.
    ''' </summary>
    Private Shared Function GetUsedFilingRule(fileUploader As ListFileUploader) As DMFUtilities.RulesProvider
        Dim elfu = TryCast(fileUploader, EmailListFileUploader)
        Dim usedFilingRule As DMFUtilities.RulesProvider = DMFUtilities.RulesProvider.None
        If Not IsNothing(elfu) Then
            usedFilingRule = elfu.UsedFilingRule
        End If
        Return usedFilingRule
    End Function
    ''' <summary>
    ''' Check if uploaded item has been automatically filed with PEF or rules.
    ''' </summary>
    ''' <returns></returns>
    Private Function IsEmailFiledByRulesOrPEF(ByVal predictiveEmailFilingServer As String, ByVal outlookData As IOutlookData) As Boolean
        Dim isFiled As Boolean = True
        ' The result is False only when outlookData exists without a rule match and either there
        ' is no PEF server, or there is one and PEF is not DisablePEF. Example: server set, level
        ' DisablePEF, HasRuleMatch false gives True.
        If (String.IsNullOrEmpty(predictiveEmailFilingServer) AndAlso Not IsNothing(outlookData) AndAlso Not outlookData.HasRuleMatch) OrElse (Not String.IsNullOrEmpty(predictiveEmailFilingServer) AndAlso DMFUtilities.DMFSettings.Current.PredictiveEmailFilingLevel.Value <> PredictiveFilingLevel.DisablePEF AndAlso Not IsNothing(outlookData) AndAlso Not outlookData.HasRuleMatch) Then
            isFiled = False
        End If
        DMFUtilities.Trace.WriteInformation($"Is email filed by automatic rules or PEF: {isFiled}")
        Return isFiled
    End Function

    ''' <summary>
    ''' Calls delete late-bound on any Outlook item. The lock serialises deletes, and deleting is
    ''' True only while the call runs.
    ''' </summary>
    Private Sub DeleteEmail(oEmailTemp As Object)
        DMFUtilities.Trace.WriteInformation("Deleting email.")
        SyncLock deleteLocker
            deleting = True
            oEmailTemp.delete()
            deleting = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Finds the item data by CStr(ufi.arg) and adds a tag entry for it. Any exception, including
    ''' one from a failed match, is traced rather than thrown.
    ''' </summary>
    Private Sub UpdatePEFEmailTagContainer(ByVal predictiveEmailFilingServer As String, ByVal e As RallaVik.DMF.FileOperations.ListFileUploader.UploadCompleteEventArgs, ByVal ufi As RallaVik.DMF.FileOperations.ListFileUploader.UploadFileInfo, ByVal pefLicenceDetails As System.Xml.XmlDocument, ByVal oContainerItems As List(Of EmailTagContainer))

        Try
            Dim outlookData As IOutlookData = CType(e.Args, IOutlookItems).ItemData.Cast(Of IOutlookData)().FirstOrDefault(Function(t) t.OutlookStringId = CStr(ufi.arg))
            AddItemToPEFEmailTagContainer(predictiveEmailFilingServer, e, pefLicenceDetails, oContainerItems, ufi, outlookData)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex.ToString())
        End Try


    End Sub

    Private Sub AddItemToPEFEmailTagContainer(ByVal predictiveEmailFilingServer As String, ByVal e As RallaVik.DMF.FileOperations.ListFileUploader.UploadCompleteEventArgs, ByVal pefLicenceDetails As System.Xml.XmlDocument, ByVal oContainerItems As List(Of EmailTagContainer), ByVal ufi As RallaVik.DMF.FileOperations.ListFileUploader.UploadFileInfo, ByVal outlookData As IOutlookData)

        ' Requires a PEF server URL and a HasLicence attribute on the licence root that
        ' Convert.ToBoolean reads as True. A value such as "true" passes; non-Boolean text throws
        ' FormatException.
        If Not String.IsNullOrEmpty(predictiveEmailFilingServer) AndAlso Convert.ToBoolean(pefLicenceDetails.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) Then

            ' Fetches a separate item reference by outlookData's id. That reference is stored in
            ' the container, independent of the caller's reference.
            Dim outlookItem As Object = Utils.GetItemFromId(e.Args.olNameSpace, outlookData.OutlookStringId, e.Args.StoreID)
            Dim objEmailTagContainer As New EmailTagContainer
            objEmailTagContainer.OutlookItem = outlookItem
            objEmailTagContainer.OutlookData = outlookData
            objEmailTagContainer.Filename = outlookData.FileName
            objEmailTagContainer.OldMvTag = outlookData.ExistingTagId
            objEmailTagContainer.NewMvTag = outlookData.NewTagId
            ' Appends to the caller's list, which RemoveAndDeleteTrackingTag consumes once after
            ' the upload loops.
            oContainerItems.Add(objEmailTagContainer)

        End If
    End Sub

    ''' <summary>
    ''' Starts the Email Processor
    ''' </summary>
    ''' <param name="outlookItems"></param>
    ''' <param name="predictiveEmailFilingServer"></param>
    ''' <returns></returns>
    Public Shared Function ProcessEmailsAsync(ByVal outlookItems As IOutlookItems, ByVal predictiveEmailFilingServer As String, ByVal retainExistingLocation As String, ByVal isAutomaticFiling As Boolean) As Task(Of IList(Of IOutlookData))

        ' The completion source is passed to the items' processor together with
        ' IncomingFieldCondition. Its Task is returned, so the result is whatever list the
        ' processor sets on that source.
        Dim remote = New RallaVik.DMF.WPFExtensions.RemoteTaskCompletionSource(Of IList(Of IOutlookData))()
        outlookItems.ProcessEmailsAsync(outlookItems.IncomingFieldCondition, predictiveEmailFilingServer, retainExistingLocation, isAutomaticFiling, remote)
        Return remote.Task
    End Function

    Public Sub NotifyUploadCompleted()
        ' Raised with EventArgs.Empty; listeners learn only that an upload finished, not its
        ' outcome.
        RaiseEvent UploadCompleted(Me, EventArgs.Empty)
    End Sub
#End Region

#Region "Dispose Object"
    ''' <summary>
    ''' Has an empty body, so disposing the explorer releases nothing here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
#End Region
End Class
