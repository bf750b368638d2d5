' Saves one Outlook mail item, with its attachments as chosen, to the library recorded on the
' first tracked item. It gathers the email's properties and fills gaps from the session user and
' from the first entry of outlookItems. It may then ask for a predictive filing tag and write it
' into the subject. Next it saves the message to the temp folder and asks the MEF explorer which
' files to upload. It uploads them through a ListFileUploader held in lfu, sets the error and
' saveCancelled fields from the result, and removes the issued tracking tag if the save failed.
Imports System.Security.Permissions
Imports System.Xml
Imports System.Xml.Linq
Imports RallaVik
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Outlook
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.Services
Imports System.IO
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.FileOperations.ListFileUploader
Imports RallaVik.DMF.Office
Imports DMFUtilities


Partial Public Class clsOutlookExplorer
    Implements IDisposable

    Public Async Function SaveEmailObjectAsync(oOutlookApp As Object, oItem As Object, outlookItems As IOutlookItems, currentUser As String, send As Boolean, fileName As String, existingMvTag As String, overrideTag As Boolean, fieldCondition As String, server As Server, outlookMefExplorer As IOutlookExplorer) As Task

        ' Cleared at the start so a cancellation from an earlier save does not carry over; it is
        ' set again only when the uploader reports Cancelled.
        Me.saveCancelled = False
        ' d holds the property dictionary that later becomes the upload metadata of the email
        ' file, because filesWithProperties(0) is this same object.
        Dim d As IEmailProperties = clsOutlookExplorer.CollectEmailInfo(oItem, currentUser, True, Nothing)
        Dim strTag As String = System.String.Empty
        ' Holds a Boolean inside an Object and is passed to ReplaceEmailTag; it turns True when
        ' the caller supplies existingMvTag or when the tagging reply carries an ExistingTagId.
        Dim usingExistingTag As Object = False
        Try
            ' If the key is missing, ToString on the lookup throws, and the Catch below turns that
            ' into a warning only.
            Dim fromAddress As String = d.Values("OWS_SMTP_FROM").ToString()
            If String.IsNullOrEmpty(fromAddress) Then
                ' Each null-conditional link yields Nothing when absent, so a missing session,
                ' user or Exchange user leaves the From value empty instead of throwing.
                Dim currentUserEntry As Microsoft.Office.Interop.Outlook.AddressEntry = oOutlookApp?.Session?.CurrentUser?.AddressEntry
                Dim smtpAddress As String = currentUserEntry?.GetExchangeUser()?.PrimarySmtpAddress
                If Not String.IsNullOrEmpty(smtpAddress) Then
                    fromAddress = smtpAddress.ToLowerInvariant()
                    d.Values("OWS_SMTP_FROM") = fromAddress
                End If
            End If
            ' Copies the tracking tag and conversation topic from the first tracked item so the
            ' uploaded metadata matches it; only non-empty values overwrite d.
            If Not IsNothing(outlookItems?.ItemData(0)?.EmailProperties?.Values) Then
                Dim trackingTag As String = String.Empty
                If outlookItems.ItemData(0).EmailProperties.Values.TryGetValue("ows_mvTrackingTag", trackingTag) AndAlso Not String.IsNullOrEmpty(trackingTag) Then
                    d.Values("ows_mvTrackingTag") = trackingTag
                End If
                Dim conversationTopic As String = String.Empty
                If outlookItems.ItemData(0).EmailProperties.Values.TryGetValue("OWS_CONVERSATIONTOPIC", conversationTopic) AndAlso Not String.IsNullOrEmpty(conversationTopic) Then
                    d.Values("OWS_CONVERSATIONTOPIC") = conversationTopic
                End If
            End If
        Catch ex As Exception
            ' A failure while filling in properties does not stop the save; the upload goes ahead
            ' with whatever d holds by then.
            Trace.WriteWarning(ex.ToString())
        End Try
        ' A caller-supplied tag seeds strTag; the tagging branch below can replace it with the
        ' reply's NewTagId.
        If Not String.IsNullOrEmpty(existingMvTag) Then
            usingExistingTag = True
            strTag = existingMvTag
        End If
        Dim filesWithProperties As New List(Of IEmailProperties)
        filesWithProperties.Add(d)
        Dim filesWithPropertiesToUpload As New List(Of DMF.FileOperations.ListFileUploader.FileWithProperties)
        ' With a single element, Path.Combine returns the temp location unchanged.
        Dim extractTemporaryLocation As String = Path.Combine(New String() {WindowsUtils.TempLocation()})

        If String.IsNullOrEmpty(fileName) Then
            fileName = filesWithProperties(0).Filename
        End If

        ' The subject is read before any tag rewrite, so ReplaceEmailTag always starts from the
        ' subject the user saw.
        Dim orginalSubject As String = oItem.Subject
        ' The invalid-character setting applies only to the file name, while dot trimming below
        ' applies to both the subject and the name.
        If (DMFSettings.Current.RemoveInvalidChars.Value) Then
            fileName = DMFStringProcessing.RemoveInvalidCharacters(fileName)
        End If
        If Not String.IsNullOrEmpty(orginalSubject) Then
            orginalSubject = DMFStringProcessing.TrimDotsFromStartAndEndOfFileName(orginalSubject)
        End If
        If Not String.IsNullOrEmpty(fileName) Then
            fileName = DMFStringProcessing.TrimDotsFromStartAndEndOfFileName(fileName)
        End If

        ' The first tracked item supplies the upload target (SavedLocation, SavedLibraryName) and
        ' the tag ids used here and in the failure cleanup.
        Dim savedItem As IOutlookData = outlookItems.ItemData.First
        Dim newMvTrackingTag As String = String.Empty
        ' If the local service returns no identifier, all tag handling below is skipped, and so is
        ' the tag removal after a failed upload.
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) newMvTrackingTag = proxy.GetNewEmailIdentifier())
        If Not String.IsNullOrEmpty(newMvTrackingTag) Then
            ' Two paths: with overrideTag, a fresh tag is requested through PEF XML; otherwise, in
            ' DatabaseOnly mode, tags already on savedItem are reused.
            If (overrideTag AndAlso (Not IsNothing(outlookItems)) AndAlso outlookItems.ItemData.Count > 0) Then
                Try
                    Dim licenceDetails As XmlDocument = GetPefLicenceDetailsXml()
                    ' Cleared first so fields left from an earlier call do not end up in the
                    ' generated XML.
                    outlookItems.AdditionalFields.Clear()
                    outlookItems.AdditionalFields.Add("Condition", fieldCondition)
                    outlookItems.AdditionalFields.Add("OverrideTag", "true")
                    outlookItems.AdditionalFields.Add("RetainExistingPEFLocation", DMFSettings.Current.RetainExistingPEFLocation.Value.ToString())
                    Dim pefXML As String = outlookItems.CreatePEFXML(outlookItems.ItemData)
                    Trace.WriteInformation($"saveEmailObject XML {pefXML}")
                    ' A tag is requested only when the licence attribute HasLicence converts to
                    ' True and the server registered for the item's web app URL has tag assignment
                    ' enabled.
                    If Convert.ToBoolean(licenceDetails.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) AndAlso (Not IsNothing(ServerCollection.Current(savedItem.WebAppUrl))) AndAlso ServerCollection.Current(savedItem.WebAppUrl).AssignPredictiveEmailFilingTags Then
                        Dim outputXML As String = savedItem.CreateEmailTag(pefXML, newMvTrackingTag)
                        If Not String.IsNullOrEmpty(outputXML) Then
                            Dim pefItems As IList(Of PEF.IOutlookData) = outlookItems.GetPEFXMLFields(outputXML)
                            If pefItems.Count > 0 Then
                                strTag = pefItems(0).NewTagId
                                If Not String.IsNullOrEmpty(pefItems(0).ExistingTagId) Then
                                    usingExistingTag = True
                                End If
                                ' Only when the rewritten subject differs is the Outlook item
                                ' saved and the tracking column set on both the PEF item and d, so
                                ' an unchanged subject leaves no tracking column.
                                savedItem.Subject = savedItem.ReplaceEmailTag(orginalSubject, pefItems(0).NewTagId, pefItems(0).ExistingTagId, usingExistingTag)
                                If (savedItem.Subject <> oItem.Subject) Then
                                    oItem.Subject = savedItem.Subject
                                    oItem.Save()
                                    pefItems(0).EmailProperties.SetMvTrackingTagColumn(newMvTrackingTag, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString(), strTag)
                                    filesWithProperties(0).SetMvTrackingTagColumn(newMvTrackingTag, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString(), strTag)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Tagging errors are logged and the email is still saved, just without a tag.
                    Trace.WriteError(ex.ToString())
                End Try
                ' Runs on the overrideTag path whether or not tagging succeeded, using d's values.
                clsOutlook.AddAddendum(oItem, savedItem.SavedLocation, filesWithProperties(0).Values)
            ElseIf DMFSettings.Current.PredictiveEmailFilingType.Value = PredictiveFilingType.DatabaseOnly Then

                ' Prefers NewTagId and falls back to ExistingTagId; for example, NewTagId "" and
                ' ExistingTagId "T1" give "T1".
                If Not String.IsNullOrEmpty(savedItem.NewTagId) OrElse Not String.IsNullOrEmpty(savedItem.ExistingTagId) Then
                    Dim emailAlternativeTag As String = savedItem.NewTagId
                    If (String.IsNullOrEmpty(savedItem.NewTagId)) Then
                        emailAlternativeTag = savedItem.ExistingTagId
                    End If
                    savedItem.EmailProperties.SetMvTrackingTagColumn(newMvTrackingTag, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString, emailAlternativeTag)
                    filesWithProperties(0).SetMvTrackingTagColumn(newMvTrackingTag, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString, emailAlternativeTag)
                End If
            End If

        End If
        ' The subject was saved to Outlook above, before this SaveAs, so the file on disk carries
        ' any new tag.
        fileName = extractTemporaryLocation & "\" & fileName
        Dim filesToCreateUploadInfoFor As New List(Of UploadFileInfo)
        Dim fileWithProperties As DMF.FileOperations.ListFileUploader.FileWithProperties
        Try
            ' The returned path replaces fileName and is what both the upload entry and the
            ' extraction request use.
            fileName = EmailUtility.OutlookItemSaveAs(oItem, fileName)
            fileWithProperties = New DMF.FileOperations.ListFileUploader.FileWithProperties(New FileInfo(fileName), filesWithProperties(0).Values, server)
            fileWithProperties.Arg = oItem.entryid
        Catch ex As Exception
            ' If saving fails, the email still enters the upload list, as a placeholder that
            ' carries the corrupt-message error.
            fileWithProperties = New DMF.FileOperations.ListFileUploader.FileWithProperties(New FileInfo("Unsupported Message"), server)
            fileWithProperties.ForceError(New Exception(DMFLanguageCentre._CorruptMessage))
        End Try
        Try
            ' Builds the request for GetFileLocationsToSave, describing a single manual save (item
            ' 1 of 1) with the item's entry and store ids and the attachment settings.
            Dim extractFilesRequest As New XDocument()
            Dim parameters As New XElement("parameters")
            extractFilesRequest.Add(parameters)
            parameters.Add(New XAttribute("emailTemporaryLocation", fileName))
            parameters.Add(New XAttribute("outlookFormat", DMFSettings.Current.OutlookFormat.Value))
            parameters.Add(New XAttribute("lorneLorAppDataLocation", WindowsUtils.TempLocation))
            parameters.Add(New XAttribute("useOutlookNamingConventionForMsgAttachments", DMFSettings.Current.UseOutlookNamingConventionForMsgAttachments.Value))
            parameters.Add(New XAttribute("isAutomaticFiling", False))
            parameters.Add(New XAttribute("itemBulkCount", 1))
            parameters.Add(New XAttribute("itemIndex", 1))
            parameters.Add(New XAttribute("saveAttachmentType", DMFSettings.Current.SaveAttachmentType.Value))
            parameters.Add(New XAttribute("currentUser", currentUser))
            parameters.Add(New XAttribute("isMessage", "true"))
            parameters.Add(New XAttribute("outlookNamespaceType", CType(oOutlookApp.ActiveExplorer.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).Type))
            parameters.Add(New XAttribute("outlookEntryId", oItem.entryid))
            parameters.Add(New XAttribute("outlookStoreId", oOutlookApp.ActiveExplorer.CurrentFolder.StoreID))
            ' The reply maps each file path to the name of an OutlookFileType value.
            Dim saveAttachment As ISaveAttachment = outlookMefExplorer.GetFileLocationsToSave(extractFilesRequest.ToString, oOutlookApp.ActiveExplorer.Application.GetNamespace("MAPI"))

            If Not IsNothing(saveAttachment) AndAlso Not IsNothing(saveAttachment.FileLocationsToSave) Then
                ' With no locations, or a cancel that left no Email entry, only the whole email
                ' file is uploaded, and Exit Try skips the loop.
                If saveAttachment.FileLocationsToSave.Count = 0 OrElse (saveAttachment.Cancel AndAlso saveAttachment.FileLocationsToSave.Where(Function(fileLocation) fileLocation.Value = OutlookFileType.Email.ToString()).Count = 0) Then
                    filesWithPropertiesToUpload.Add(fileWithProperties)
                    Exit Try
                End If
                For Each kvp As KeyValuePair(Of String, String) In saveAttachment.FileLocationsToSave
                    Try
                        Dim fileWithProperties1 As DMF.FileOperations.ListFileUploader.FileWithProperties = Nothing
                        ' An Email entry uploads the already-saved message file with d's
                        ' properties.
                        If kvp.Value = OutlookFileType.Email.ToString() Then
                            fileWithProperties.Arg = oItem.EntryId
                            Dim emailFileUploadInfo As UploadFileInfo = New EmailUploadInfo(fileWithProperties, oItem.EntryId, oOutlookApp.ActiveExplorer.CurrentFolder.StoreID, oOutlookApp.ActiveExplorer.Application.GetNamespace("MAPI"))
                            emailFileUploadInfo.arg = fileWithProperties.Arg
                            emailFileUploadInfo.OutlookFileType = OutlookFileType.Email
                            filesWithPropertiesToUpload.Add(fileWithProperties)
                        Else
                            ' Attachments can reuse freshly collected email properties; the
                            ' attachment-name and attachment-count columns are removed because
                            ' they describe the email, not the attachment.
                            If DMFSettings.Current.ReuseEmailPropertiesToApplyToAttachments.Value Then
                                fileWithProperties1 = New DMF.FileOperations.ListFileUploader.FileWithProperties(New FileInfo(kvp.Key), clsOutlookExplorer.CollectEmailInfo(oItem, "", False, Nothing).Values, server)

                                If fileWithProperties1.Values.ContainsKey("ows_Attachment_X0020_Names") Then
                                    fileWithProperties1.Values.Remove("ows_Attachment_X0020_Names")
                                End If
                                If fileWithProperties1.Values.ContainsKey("ows_ATTACH_X0020_COUNT") Then
                                    fileWithProperties1.Values.Remove("ows_ATTACH_X0020_COUNT")
                                End If
                            Else
                                fileWithProperties1 = New DMF.FileOperations.ListFileUploader.FileWithProperties(New FileInfo(kvp.Key))
                            End If
                            Dim uploadFileInfoAttachment As New UploadFileInfo(fileWithProperties1)
                            ' EmailNoAttachment entries carry the entry and store ids like the
                            ' email itself, MailAsAttachment entries are only flagged, and any
                            ' other type stays a plain UploadFileInfo.
                            If kvp.Value = OutlookFileType.EmailNoAttachment.ToString() Then
                                uploadFileInfoAttachment = New EmailUploadInfo(fileWithProperties1, oItem.EntryId, oOutlookApp.ActiveExplorer.CurrentFolder.StoreID, oOutlookApp.ActiveExplorer.Application.GetNamespace("MAPI"))
                                uploadFileInfoAttachment.OutlookFileType = OutlookFileType.EmailNoAttachment
                            Else
                                uploadFileInfoAttachment = New UploadFileInfo(fileWithProperties1)
                                If kvp.Value = OutlookFileType.MailAsAttachment.ToString() Then
                                    uploadFileInfoAttachment.OutlookFileType = OutlookFileType.MailAsAttachment
                                End If
                            End If
                            uploadFileInfoAttachment.arg = fileWithProperties1.Arg
                            filesToCreateUploadInfoFor.Add(uploadFileInfoAttachment)
                            filesWithPropertiesToUpload.Add(fileWithProperties1)
                        End If
                    Catch ex As Exception
                        ' A failure on one entry is logged and the remaining entries are still
                        ' processed.
                        Trace.WriteError(ex.ToString)
                    End Try
                Next
            End If
        Catch ex As Exception

            ' Any wider failure drops partly built attachment entries and falls back to uploading
            ' only the email file.
            Trace.WriteError($"Unable to save attachments separately {ex.ToString}")
            filesWithPropertiesToUpload.Clear()
            filesWithPropertiesToUpload.Add(fileWithProperties)
        End Try
        ' The uploader must finish InitializeAsync before the completion handler is attached and
        ' the upload starts, so the handler sees this run's completion.
        Me.lfu = New DMF.FileOperations.ListFileUploader(savedItem.SavedLocation, savedItem.SavedLibraryName, server)
        Me.lfu.args = outlookItems
        Await Me.lfu.InitializeAsync()
        AddHandler lfu.uploadCompleted, AddressOf lfu_uploadCompleted
        Me.lfu.DeleteLocalFilesOnComplete()
        Await lfu.UploadOutlookFilesAsync(filesWithPropertiesToUpload, filesToCreateUploadInfoFor)
        ' Any of three outcomes marks the save as failed, but only an uploader error sets Me.error
        ' and only a cancel sets saveCancelled.
        Dim saveFailed As Boolean = False
        If Not lfu.Error Is Nothing Then
            Me.error = True
            saveFailed = True
        End If
        If lfu.Cancelled Then
            Me.saveCancelled = True
            saveFailed = True
        End If
        If (Not IsNothing(lfu.CancelledFileInfos)) AndAlso lfu.CancelledFileInfos.Count > 0 Then
            saveFailed = True
        End If
        ' When the save fails after an identifier was issued, the licensed tag is rolled back
        ' through RemoveAndDeleteTrackingTag, using savedItem's old and new tag ids with an empty
        ' file name.
        If saveFailed AndAlso Not String.IsNullOrEmpty(newMvTrackingTag) Then
            Dim licenceDetails As XmlDocument = GetPefLicenceDetailsXml()
            If Not IsNothing(outlookItems) AndAlso Not IsNothing(outlookItems.ItemData) AndAlso outlookItems.ItemData.Count > 0 AndAlso Convert.ToBoolean(licenceDetails.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) Then
                Dim emailTagContainerList = New List(Of EmailTagContainer)
                Dim etc As New EmailTagContainer
                etc.OutlookItem = oItem
                etc.Filename = String.Empty
                etc.OldMvTag = savedItem.ExistingTagId
                etc.NewMvTag = savedItem.NewTagId
                etc.OutlookData = savedItem
                emailTagContainerList.Add(etc)
                RemoveAndDeleteTrackingTag(emailTagContainerList, outlookItems)
            End If
        End If
    End Function

End Class
