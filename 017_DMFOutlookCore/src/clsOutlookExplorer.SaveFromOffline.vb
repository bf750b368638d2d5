' Files the items of an Outlook folder into a server list by writing each item to a temporary file
' and uploading it. The async method reads a list filter from the folder description and collects
' email properties for the folder's items or the current selection. It then asks a DMF service
' client for the list's details and writes each item into a per-list temp folder. Entries are
' split by EntryId between outlookItems and its clone: one set goes through the email pipeline and
' the other through a plain file upload, and unsupported folder items get a third upload. A
' class-level semaphore serializes calls, and the shared lfu field and deleteMailItem flag are
' reassigned at each upload stage.
Imports System.Xml.Linq
Imports RallaVik.DMF.WPFExtensions

Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.ServiceProxy
Imports System.Windows
Imports System.Threading.Tasks

Partial Public Class clsOutlookExplorer
    Implements IDisposable


    ''' <summary>
    ''' Returns "Success" or "Failed" rather than throwing: any exception after the semaphore is
    ''' taken is logged and mapped to "Failed". A caller cannot tell from the result which of the up
    ''' to three upload stages ran.
    ''' </summary>
    Public Async Function SaveFromOffline_DMFPipeAsync(oFolder As Object,
                                          sCurrentUser As String, outlookItems As IOutlookItems, outlookMefExplorer As RallaVik.DMF.Extensibility.IOutlookExplorer) As Task(Of String)
        ' Only one offline save runs at a time. The wait sits outside the Try, so the Finally
        ' release is reached only after the semaphore was actually acquired.
        Await offlineSaveSemaphore.WaitAsync()

        ' Every failure from here on, including a missing list element in the service reply, ends
        ' in the Catch below.
        Try

            Dim oListFilter As SPListFilter
            Dim sSettings As String 'list filter xml
            Dim parsedDoc As XDocument
            Dim offlineItems As List(Of IEmailProperties) = New List(Of IEmailProperties)

            Dim itmProperties As IEmailProperties

            ' Collects the files written by the item loop and later passes them to the file
            ' uploader. The unsupported-item stage clears it and reuses it for its own files.
            Dim FilesToSave As List(Of ListFileUploader.FileWithProperties) = New List(Of ListFileUploader.FileWithProperties)

            ' The folder description holds the list filter as serialized XML. Any other text
            ' leaves oListFilter as Nothing.
            sSettings = Trim(oFolder.Description)
            oListFilter = Nothing
            If (sSettings.StartsWith("<SPListFilter")) Then
                'trailing chr(0) is bad for deserialization
                oListFilter = DirectCast(DMFUtilities.Serializer.DataContractDeSerialize(sSettings,
                        GetType(SPListFilter)), SPListFilter)
            End If

            ' Path.Combine with a single argument returns that argument, so sPath is just the temp
            ' location.
            Dim sPath As String = IO.Path.Combine(DMFUtilities.WindowsUtils.TempLocation)

            Dim currentUser As String
            ' Properties collected in both branches below use this name, not the sCurrentUser
            ' parameter. The parameter is used only for CollectEmailInfo and
            ' SaveEmailObjectsAsync.
            currentUser = oFolder.Application.ActiveExplorer.Session.CurrentUser.Name

            Dim allEmailInfos As List(Of IEmailProperties) = New List(Of IEmailProperties)

            'prevent the call for more thn 1 prepare objects
            Dim sItemStoreId As IOutlookItems = Nothing

            ' The clone gets the same email properties as the original further down. It later
            ' holds the entries that are uploaded as plain files.
            sItemStoreId = DirectCast(outlookItems.Clone, IOutlookItems)
            Dim arrUnsupportedItems As List(Of Object) = New List(Of Object)

            'save offline items before sending to sp
            If TypeOf oFolder Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                ' An item goes to arrUnsupportedItems only when it is an olDocument whose
                ' MessageClass is neither IPM.NOTE nor IPM.SHARING. Every other class has its
                ' properties collected.
                For Each objeach In oFolder.Items
                    ' A failure on one item is logged as a warning and the loop moves on, so one
                    ' unreadable item does not stop the save.
                    Try
                        If objeach.Class <> Microsoft.Office.Interop.Outlook.OlObjectClass.olDocument OrElse objeach.MessageClass.ToString.ToUpper = "IPM.NOTE" OrElse objeach.MessageClass.ToString.ToUpper = "IPM.SHARING" Then

                            'individual prepare object call
                            allEmailInfos.Add(Utils.GetEmailProperties(objeach, currentUser, Nothing))

                        Else
                            arrUnsupportedItems.Add(objeach)
                        End If
                    Catch ex As Exception
                        DMFUtilities.Trace.WriteWarning(ex.ToString)
                    End Try
                Next
            Else
                ' Folder objects that are not MAPIFolder use the host's current selection instead
                ' of folder items. In that case arrUnsupportedItems stays empty.
                allEmailInfos.AddRange(oFolder.HostApplication.ActiveExplorer.Selection.OfType(Of Object).Select(Function(selItem) objOutlook.CollectEmailInfoFromReg(selItem)))
            End If

            Dim strOriginalFolder As String = String.Empty

            ' The callback does nothing with the channel.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(channel)
                                                                   End Sub)

            'why do we need EntryID here? What makes the item getting uploaded UNIQUE. 
            'It is not included in UI, so why here????????
            outlookItems.SetEmailProperties(allEmailInfos, oFolder.EntryID, oFolder.Application.GetNamespace("MAPI"),
                                            oFolder.Application.ActiveExplorer.CurrentFolder.StoreID, strOriginalFolder, DMFUtilities.DMFSettings.Current.PredictiveEmailFilingType.Value.ToString)

            ' The clone gets the same properties, folder EntryID, namespace and store ID as
            ' outlookItems, so either set can be uploaded with matching metadata.
            sItemStoreId.SetEmailProperties(allEmailInfos, oFolder.EntryID, oFolder.Application.GetNamespace("MAPI"),
                                            oFolder.Application.ActiveExplorer.CurrentFolder.StoreID, strOriginalFolder, DMFUtilities.DMFSettings.Current.PredictiveEmailFilingType.Value.ToString)

            'pipe back to spGetListDetailsFromURL
            Dim sLocationUriString As String
            ' The null-conditional gives Nothing when no filter was parsed.
            sLocationUriString = oListFilter?.LocationUriString
            'this is the rest URL.....
            Dim dmfClient As New DMFServiceClient(sLocationUriString, DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl))

            ' The service reply is converted to an XDocument. The first "list" element supplies
            ' the id used for the temp subfolder, and the name used for both uploaders.
            parsedDoc = XDocument.Parse(dmfClient.GetListDetailsFromURL(sLocationUriString, True).OuterXml)
            Dim sListID = CStr(parsedDoc.Descendants("list").First.Attribute("id"))

            'create temp folder for the drafts downloaded from sp
            System.IO.Directory.CreateDirectory(sPath & "\" & sListID)

            'save offline items before sending to sp
            For Each itmData As IOutlookData In outlookItems.ItemData
                ' Each entry is resolved back to a live Outlook object through the namespace and
                ' store held by outlookItems. Every branch releases this COM reference at the end
                ' of the iteration.
                Dim objItem = Utils.GetItemFromId(outlookItems.OlNamespace, itmData.EntryId, outlookItems.StoreId)
                If SupportedEmailTypes.IsClassSupported(objItem.Class) Then
                    Dim sFilename As String
                    Dim sNewFileName As String
                    Dim sTempFullFileName As String
                    itmProperties = CollectEmailInfo(objItem, sCurrentUser, True, Nothing)
                    offlineItems.Add(itmProperties)

                    ' With addendums enabled, a supported item whose MessageClass is not IPM.NOTE
                    ' or IPM.SHARING is only logged as an error. Its save and upload still
                    ' continue below.
                    If DMFUtilities.DMFSettings.Current.EmailAddendums.Value Then
                        If UCase(objItem.MessageClass) <> "IPM.NOTE" Then
                            If UCase(objItem.MessageClass) <> "IPM.SHARING" Then
                                If TypeOf oListFilter Is SPListFilter Then
                                    DMFUtilities.Trace.WriteError(("SaveFromOffline_DMFPipe" & Environment.NewLine &
                                                   Err.Number & Environment.NewLine &
                                                    Err.Description & Environment.NewLine & DMFUtilities.DMFLanguageCentre.P239_EmailAddendumNotAttempted(
                                                    System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString) & " MessageClass:" & objItem.MessageClass & " Address:" & oListFilter.LocationUriString))
                                End If
                            End If
                        End If
                    End If


                    sFilename = String.Empty


                    ' The formatter is given an empty name and its result becomes the base file
                    ' name, which is trimmed and capped below.
                    sNewFileName = (Utils.GetClsOutlook().GetFormattedFilename(objItem, False, sFilename, ""))

                    ' Worked number: a 120-char name becomes "<name>.msg" (124 chars). A longer
                    ' name is first cut to 120 chars, so ".msg" always fits within 124 and is
                    ' kept.
                    sNewFileName = Trim(Left(sNewFileName, 120))
                    sNewFileName = Left($"{sNewFileName}.msg", 124)

                    ' Example: list id "A1" and name "Report.msg" give "<temp>\A1\Report.msg". Two
                    ' items that format to the same name write to the same path.
                    sTempFullFileName = $"{sPath}\{sListID}\{sNewFileName}"
                    ' olMSGUnicode writes the whole item, properties included, as one .msg file.
                    objItem.SaveAs(sTempFullFileName, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSGUnicode)
                    Dim fitem As ListFileUploader.FileWithProperties = New ListFileUploader.FileWithProperties(New IO.FileInfo(sTempFullFileName), itmProperties.Values, DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl))

                    ' The EntryId travels with the file, so an upload result can be tied back to
                    ' its Outlook item.
                    fitem.Arg = itmData.EntryId

                    FilesToSave.Add(fitem)

                ElseIf objItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olDocument Then
                    'handle any draft emails -- they are automatically uploaded as the whole item when there is no item.Body
                    Dim myItemtoSave = objItem

                    ' Reassigning oFolder makes the temporary mail item below land in the
                    ' document's own folder. Application calls later in the method then also go
                    ' through this folder.
                    oFolder = objItem.Parent

                    'remove illegal chars for file name from the subject. test with weird outlook email creator for unicode chars
                    ' and begin and end whitespace
                    Dim sFilename As String = Trim(Left(DMFUtilities.DMFStringProcessing.RemoveInvalidCharacters(myItemtoSave.Subject.Replace("[RallaVik State=Offline]", ""), DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl), True), 124))

                    Dim sFullFileName As String
                    sFullFileName = sPath & "\" & sListID & "\" & sFilename

                    'dummy item
                    Dim newChild As Object
                    ' A throwaway mail item is needed because the document is written to disk as
                    ' an attachment of it. Attachments(1) is the one just added, since the new
                    ' item starts with none.
                    newChild = oFolder.Items.Add(0) 'olMailItem
                    newChild.Subject = "MVTempForAttachmentSave"
                    newChild.Attachments.Add(myItemtoSave)
                    newChild.Attachments(1).SaveAsFile(sFullFileName)

                    Dim fitem As ListFileUploader.FileWithProperties = New ListFileUploader.FileWithProperties(New IO.FileInfo(sFullFileName), Nothing, DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl))

                    FilesToSave.Add(fitem)
                    fitem.Arg = itmData.EntryId

                    ' The temporary mail item is deleted and released right after the file is
                    ' written, so it does not stay in the folder.
                    newChild.delete()
                    Marshal.ReleaseComObject(newChild)

                    'remove the array object from the outlook data object so that we dont try to save with the normal prepare object
                    '(which wont work for the draft email
                    sItemStoreId.ItemData.Add(itmData)


                End If

                Marshal.ReleaseComObject(objItem)
            Next

            ' Any entry whose EntryId is now in the clone is removed from outlookItems. Lookup is
            ' by EntryId, not by reference, so distinct objects for the same item still match.
            If Not (IsNothing(sItemStoreId)) AndAlso Not IsNothing(sItemStoreId.ItemData) Then
                For Each oData In sItemStoreId.ItemData
                    Dim objData = oData
                    Dim objOutlookData As IOutlookData = (From x In outlookItems.ItemData Where x.EntryId = objData.EntryId).FirstOrDefault()

                    If Not IsNothing(objOutlookData) Then
                        outlookItems.ItemData.Remove(objOutlookData)
                    End If
                Next
            End If

            ' When nothing remains in outlookItems, the email-pipeline stage is skipped entirely.
            If IsNothing(outlookItems.ItemData) OrElse outlookItems.ItemData.Count <= 0 Then

            Else

                ' The list name is passed for both name parameters of the email uploader.
                lfu = New EmailListFileUploader(sLocationUriString, CStr(parsedDoc.Descendants("list").First.Attribute("name")),
                                                CStr(parsedDoc.Descendants("list").First.Attribute("name")), DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl))



                ' Runs the remaining outlookItems through the normal email processing with this
                ' uploader. This call comes before the completion handler is attached below.
                Await ProcessEmailAsync(oFolder.Application, outlookItems, outlookMefExplorer, Nothing,
                            DirectCast(lfu, EmailListFileUploader), currentUser, Nothing, RallaVik.DMF.Extensibility.PEF.PredictiveEmailFilingCondition.From.ToString, False, False)

                ' The handler is added to whichever uploader lfu holds at this point. Each stage
                ' attaches it to its own new uploader.
                AddHandler Me.lfu.uploadCompleted,
                            AddressOf lfu_offlineuploadCompleted
                Me.deleteMailItem = True
                Await Me.lfu.InitializeAsync
                Me.lfu.DeleteLocalFilesOnComplete()


                ' This flag and DeleteLocalFilesOnComplete are set after initialization and before
                ' any upload call in every stage.
                Me.lfu.OfflineUploadMode = True


                'all other email objects
                Await SaveEmailObjectsAsync(DirectCast(Me.lfu, EmailListFileUploader), outlookMefExplorer, sCurrentUser, False, EmailRulesOptions.None, True, Nothing)

                ' Entries handled by the email pipeline are removed from the clone by EntryId, so
                ' the file upload below does not send them a second time.
                For Each itm As Object In outlookItems.ItemData
                    Dim objData = itm

                    Dim objOutlookData As IOutlookData = (From x In sItemStoreId.ItemData Where x.EntryId = objData.EntryId).FirstOrDefault()

                    If Not IsNothing(objOutlookData) Then
                        Dim objOutlookData2 As IOutlookData = (From x In sItemStoreId.ItemData Where x.EntryId = objData.EntryId).FirstOrDefault()

                        sItemStoreId.ItemData.Remove(objOutlookData2)
                    End If


                Next

            End If


            ' The clone's remaining entries decide whether the plain file upload runs. When it
            ' does, it uploads every file in FilesToSave, .msg files and draft documents alike.
            If IsNothing(sItemStoreId.ItemData) OrElse sItemStoreId.ItemData.Count <= 0 Then

            Else

                lfu =
                            New ListFileUploader(sLocationUriString, CStr(parsedDoc.Descendants("list").First.Attribute("name")),
                                                 DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl))
                ' The uploader's args carry the clone, holding the entries this upload stands for.
                lfu.args = sItemStoreId
                Me.deleteMailItem = True

                AddHandler Me.lfu.uploadCompleted,
                            AddressOf lfu_offlineuploadCompleted

                Await lfu.InitializeAsync
                Me.lfu.DeleteLocalFilesOnComplete()

                Me.lfu.OfflineUploadMode = True

                Await lfu.UploadFilesAsync(FilesToSave)
            End If


            ' Unsupported folder items found at the start are written out the same way as drafts
            ' and uploaded in a separate, final stage.
            If arrUnsupportedItems.Count > 0 Then
                ' Clearing drops the files already uploaded above, so this stage sends only the
                ' unsupported items.
                FilesToSave.Clear()
                Dim eachitem
                Dim eachEventArg

                For Each eachitem In arrUnsupportedItems

                    eachEventArg = eachitem
                    ' Each temporary mail item is created in the unsupported item's own parent
                    ' folder.
                    oFolder = eachEventArg.Parent

                    ' Uses the same subject cleanup and 124-character cap as the draft branch. Two
                    ' items with the same cleaned subject map to the same file path.
                    Dim sFilename As String = Trim(Left(DMFUtilities.DMFStringProcessing.RemoveInvalidCharacters(eachEventArg.Subject.Replace("[RallaVik State=Offline]", ""), DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl), True), 124))

                    Dim sFullFileName As String
                    sFullFileName = sPath & "\" & sListID & "\" & sFilename

                    'dummy item
                    Dim newChild As Object
                    newChild = oFolder.Items.Add(0) 'olMailItem
                    newChild.Subject = "MVTempForAttachmentSave"
                    newChild.Attachments.Add(eachEventArg)
                    newChild.Attachments(1).SaveAsFile(sFullFileName)

                    Dim fitem As ListFileUploader.FileWithProperties = New ListFileUploader.FileWithProperties(New IO.FileInfo(sFullFileName), Nothing, DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl))
                    ' Files are tagged with the item's EntryId, as in the other stages.
                    fitem.Arg = eachitem.EntryId

                    FilesToSave.Add(fitem)

                    newChild.delete()
                    Marshal.ReleaseComObject(newChild)
                Next

                lfu = New ListFileUploader(sLocationUriString, CStr(parsedDoc.Descendants("list").First.Attribute("name")), DMFUtilities.ServerCollection.Current(oListFilter.WebAppUrl))
                ' Here args is a new clone of outlookItems, not the clone used in the previous
                ' stage.
                lfu.args = outlookItems.Clone

                Me.deleteMailItem = True

                AddHandler Me.lfu.uploadCompleted,
                            AddressOf lfu_offlineuploadCompleted


                Await lfu.InitializeAsync
                Me.lfu.DeleteLocalFilesOnComplete()

                Me.lfu.OfflineUploadMode = True


                Await lfu.UploadFilesAsync(FilesToSave)

            End If

            ' "Success" is returned once every stage that had work has been awaited.
            Return "Success"

        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Could not save offline file. " & ex.ToString)
            Return "Failed"
        Finally
            ' Releasing in Finally means a failed save never blocks later offline saves.
            offlineSaveSemaphore.Release()
        End Try

    End Function


End Class
