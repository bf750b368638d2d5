' Holds the Outlook-side state and helpers for a COM-visible class, identified by its ProgId, that
' saves mail into mapped SharePoint list folders. Shared members (the offline-save semaphore, the
' deleting flag and the delete lock) are common to every instance, while the drag arguments and
' settings belong to one instance. The offline helpers walk the Outlook folder tree through late
' binding and build small XML documents: one lists the mapped folders that still hold items, and
' one lists item details and errors for a single folder. Other members open a filed mail in the
' browser, adjust file extensions after the save dialog, start predictive filing through a remote
' task completion source, and report licence status through the local service.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports DMFUtilities
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.Outlook
Imports RallaVik.DMF.ServiceProxy.LocalServiceClient
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Utilities
Imports RallaVik.DMF.WPFExtensions.Windows
Imports RallaVik.DMF.WPFExtensions.Wrappers
Imports RallaVik.DMF.WPFExtensions.Wrappers.Windows
Imports OutlookApp = Microsoft.Office.Interop.Outlook.Application

<ProgId("clsOutlookExplorer_NET.clsOutlookExplorer")>
Partial Public Class clsOutlookExplorer
    Implements IDisposable

#Region "Variables"

    ' COM visible variables can not be defined as instances of .NET Enterprise server components.
    ' For this reasons, the shared variables used when handling events are declared as Objects.
    Public ParentTreeView As Object ' TreeView

    ' Handle to the Outlook application
    Public AppObject As OutlookApp

    ' This component is used to handle all save and relocate events maintaining the 
    ' Outlook link and file propertes. 
    Public WithEvents lfu As ListFileUploader

    ' This component is used for background uploading of attachments for a list item.
    Private WithEvents attachmentlfu As ListFileUploader

    ''' <summary>
    ''' Shared by every instance and starts with one free slot, so only one holder runs at a time
    ''' across all instances until it calls Release.
    ''' </summary>
    Public Shared offlineSaveSemaphore As New SemaphoreSlim(1, 1)
    Public Shared deleting As Boolean = False

#End Region

    Public Event UploadCompleted As EventHandler

#Region " RallaVik Save Variables "

    ''' <summary>
    ''' Backing field for DragEventArgs. DisposeDragObject sets it back to Nothing.
    ''' </summary>
    Private oDragEventArgs As System.Windows.DragEventArgs

    Public Property DragEventArgs As System.Windows.DragEventArgs
        Get
            Return oDragEventArgs
        End Get
        Set(value As System.Windows.DragEventArgs)
            oDragEventArgs = value
        End Set
    End Property

    ''' <summary>
    ''' A single object shared by all instances, so a SyncLock on it serializes the code that uses
    ''' it across every instance.
    ''' </summary>
    Public Shared deleteLocker As Object = New Object()
    Private oSettings As LorneLor.RallaVikSettings

    ''' <summary>
    ''' Only the reference is stored, even though the parameter is ByRef.
    ''' CollectBulkEmailSaveItemInfoFromOfflineFolder passes the stored value to
    ''' CreateFormattedOutlookXMLExtra.
    ''' </summary>
    Public Sub SetSettings(ByRef oNew As LorneLor.RallaVikSettings)
        oSettings = oNew
    End Sub

    Public Function GetSettings() As LorneLor.RallaVikSettings
        Return oSettings
    End Function

    ''' <summary>
    ''' Reads the fullurl attribute under open/fileinfo/location and asks the local service for the
    ''' file's name. Only when both are non-blank does it queue a browser navigation. The settings
    ''' passed in are always returned unchanged, whether it navigates, bails out or fails.
    ''' </summary>
    Public Function OpenEmailInBrowserWithFullDetails(ByRef settings As LorneLor.RallaVikSettings) As LorneLor.RallaVikSettings
        Try
            ' Only a missing location node is checked here. A missing open or fileinfo node makes
            ' the chained SelectSingleNode call throw, and the Catch below logs it.
            If settings.ActionXML.SelectSingleNode("open").SelectSingleNode("fileinfo").SelectSingleNode("location") Is Nothing Then
                DMFUtilities.Trace.WriteError(String.Format("OpenEmailInBrowserWithFullDetails - No 'location' node. XML--> {0}{1}", Environment.NewLine, settings.ActionXML.OuterXml))
                Return settings
            End If

            Dim fullurl As String = settings.ActionXML.SelectSingleNode("open").SelectSingleNode("fileinfo").SelectSingleNode("location").Attributes.GetNamedItem("fullurl").InnerText
            Dim filename As String = String.Empty
            ' The lambda writes into the captured filename variable, which stays empty if the call
            ' does not set it.
            LocalServiceNoCallback.RunOnChannel(
                Sub(client)
                    filename = client.GetFilename(fullurl)
                End Sub)
            ' If the URL or the resolved filename is blank, no navigation is queued.
            If String.IsNullOrWhiteSpace(fullurl) OrElse String.IsNullOrWhiteSpace(filename) Then
                Return settings
            End If

            DispatcherUtility.BeginInvoke(
                Sub()
                    SharePointBrowser.NavigateInBrowser(fullurl, filename, Me, True, Nothing)
                End Sub)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
        Return settings
    End Function

    Public deleteMailItem As Boolean = False
    Public [error] As Boolean = False

    ''' <summary>
    ''' Declared without an As clause, so as a field it is typed Object and holds a boxed Boolean.
    ''' </summary>
    Public blnSaving = False
    Public saveCancelled As Boolean = False

    ''' <summary>
    ''' Finds the SharePoint favourites folder as a sibling of the given inbox, then scans its
    ''' subtree. It returns True only if at least one mapped folder still holds items. If the
    ''' favourites folder cannot be found, the error is logged and the result is False.
    ''' </summary>
    Function CheckForOfflineFiles(ByRef oInboxFolder As Object, ByRef sCurrentUser As String) As Boolean
        Dim ShareFolder As Object = Nothing

        Try
            ShareFolder = oInboxFolder.Parent.Folders(DMFStringTerminals.SharePointFavoritesTerminal)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("CheckForOfflineFiles -> Error retrieving Sharepoint Folder - " & ex.ToString)
        End Try

        ' Because the parameter is ByRef, this also clears the caller's inbox reference.
        oInboxFolder = Nothing

        If ShareFolder Is Nothing Then
            Return False
        End If

        Dim doc = New XmlDocument
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, "", "items", "")
        doc.AppendChild(node)

        doc = GetXMLShowingFoldersToUpload(ShareFolder, doc)

        DMFUtilities.Trace.WriteInformation(doc.OuterXml)

        ' FirstChild is the items root, so this count is the number of mapped folders that hold
        ' items.
        DMFUtilities.Trace.WriteInformation(doc.FirstChild.ChildNodes.Count.ToString)

        If doc.FirstChild.ChildNodes.Count > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Walks the tree depth-first and adds one item element (name, entryid, url, count) to the
    ''' shared document for each matching folder. On Error Resume Next makes a failing late-bound
    ''' call move on to the next statement instead of ending the walk.
    ''' </summary>
    Private Function GetXMLShowingFoldersToUpload(ByVal oParentFolder As Object, ByVal oCurrentXML As XmlDocument) As XmlDocument
        On Error Resume Next
        Dim oSubFolder As Object
        Dim oItemNode As XmlNode
        Dim oSubItemNode As XmlNode
        Dim oRootNode As XmlNode
        Dim oQueuedItemBytes As XmlNode

        ' A folder counts as a mapped list folder only when its Description starts with "<"
        ' followed by the list-filter XML document name, compared case-insensitively.
        If oParentFolder.Description.ToString.StartsWith($"<{DMFStringTerminals.SPListFilter_XMLDocumentName()}", StringComparison.OrdinalIgnoreCase) Then

            ' The favourites root is skipped even if its description matches, and so are empty
            ' folders.
            If oParentFolder.Name <> DMFStringTerminals.SharePointFavoritesTerminal Then
                If oParentFolder.Items.Count > 0 Then
                    oRootNode = oCurrentXML.FirstChild
                    oItemNode = oCurrentXML.CreateNode(XmlNodeType.Element, "item", "")
                    oRootNode.AppendChild(oItemNode)

                    oSubItemNode = oCurrentXML.CreateNode(XmlNodeType.Element, "name", "")
                    oSubItemNode.InnerText = oParentFolder.Name
                    oItemNode.AppendChild(oSubItemNode)

                    oSubItemNode = oCurrentXML.CreateNode(XmlNodeType.Element, "entryid", "")
                    oSubItemNode.InnerText = oParentFolder.EntryId
                    oItemNode.AppendChild(oSubItemNode)

                    ' The url element is appended only when the folder's info XML has a
                    ' LocationUriString child, so an item can lack a url element.
                    oSubItemNode = oCurrentXML.CreateNode(XmlNodeType.Element, "url", "")
                    For Each oQueuedItemBytes In Utils.GetClsOutlook().GetOutlookFavFolderXMLInfo(oParentFolder).DocumentElement.ChildNodes
                        If oQueuedItemBytes.Name = "LocationUriString" Then
                            oSubItemNode.InnerText = oQueuedItemBytes.InnerText
                            oItemNode.AppendChild(oSubItemNode)
                            Exit For
                        End If
                    Next

                    oSubItemNode = oCurrentXML.CreateNode(XmlNodeType.Element, "count", "")
                    oSubItemNode.InnerText = oParentFolder.Items.Count
                    oItemNode.AppendChild(oSubItemNode)
                    ' DoEvents pumps pending window messages so the UI stays responsive during a
                    ' long scan. Event handlers can therefore run in the middle of the walk.
                    Application.DoEvents()
                End If
            End If
        End If

        ' Each call returns the same document it was given, so the tree accumulates into one
        ' XmlDocument.
        For Each oSubFolder In oParentFolder.Folders
            oCurrentXML = GetXMLShowingFoldersToUpload(oSubFolder, oCurrentXML)
            Application.DoEvents()
            ' Releasing each subfolder's runtime callable wrapper right after its subtree is done
            ' lets Outlook free folder objects during deep walks.
            Marshal.ReleaseComObject(oSubFolder)
        Next

        Application.DoEvents()
        GetXMLShowingFoldersToUpload = oCurrentXML
        Application.DoEvents()
    End Function

    ''' <summary>
    ''' Visits the folder's items from the highest index down to 1, because Outlook collections are
    ''' 1-based. Each saveable item gets an item element holding title, itemindex, filename and
    ''' props. Skipped items add a line starting with "*" to an errors attribute on the root. For
    ''' example, with three items the indexes visited are 3, 2 and 1.
    ''' </summary>
    Private Function CollectBulkEmailSaveItemInfoFromOfflineFolder(ByRef oFolder As Object, ByVal sCurrentUser As String) As XmlDocument
        On Error Resume Next

        Dim oItem As Object = Nothing
        Dim oMailItem As Object = Nothing
        Dim sErrors As String = Nothing
        Dim lItems As Long = 0

        lItems = CType(oFolder.Items.Count, Long)
        Dim oDoc = New XmlDocument
        Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "", "items", "")
        oDoc.AppendChild(oNode)

        lItems = oFolder.Items.Count
        While lItems >= 1
            ' The previous iteration's COM item is released before the next one is fetched. Only
            ' the last item is released after the loop.
            If Not IsNothing(oItem) Then
                Marshal.ReleaseComObject(oItem)
            End If
            oItem = Nothing
            oMailItem = Nothing

            oItem = oFolder.Items.Item(lItems)

            Dim oPropertiesNode As XmlNode
            Dim oTitleNode As XmlNode
            Dim oContentNode As XmlNode
            Dim oFilenameNode As XmlNode

            ' Unsupported classes are recorded as errors and produce no item element.
            If Not SupportedEmailTypes.IsClassSupported(oItem.Class) Then
                sErrors = sErrors & "*" & DMFLanguageCentre.P240_ItemIsNotAnEmailFile(oItem.Subject.ToString) & vbCrLf

                GoTo Continue_Node
            End If


            Dim oDMFProperties As System.Xml.XmlNode = Nothing
            Dim sTitle As String = Nothing
            Dim sFilename As String = Nothing
            If SupportedEmailTypes.IsClassSupported(oItem.Class) Then

                oDMFProperties = clsOutlook.CreateFormattedOutlookXMLExtra(oItem, sCurrentUser, DMFRegistryInterface.GetLastServer, oSettings, True, Nothing)

                sTitle = DMFStringProcessing.ListContentEncode(oItem.Subject.ToString)
                ' Truncates to 252 characters plus "..." so the title stays at 255. For example, a
                ' 300-character encoded title becomes 252 + 3 = 255.
                If Len(sTitle) > 255 Then
                    sTitle = Left(sTitle, 252) & "..."
                End If

                Dim sourcePath As String = String.Empty
                sFilename = Utils.GetClsOutlook().GetFormattedFilename(oItem, False, sourcePath, "")

                ' Under Resume Next, Err.Number reflects any failure since the Err.Clear of the
                ' previous iteration, including a failed property build or filename build.
                If Err.Number <> 0 OrElse IsNothing(oDMFProperties) OrElse String.IsNullOrEmpty(sFilename) Then
                    sErrors = sErrors & "*" & "Item '" & oItem.Subject & "' was not saved: " & Err.Description & vbCrLf

                    GoTo Continue_Node
                End If

                ' ".msg" is appended before the length check, so the 128 limit includes its four
                ' characters. For example, a 125-character formatted name becomes 129 and is
                ' rejected.
                sFilename = sFilename & ".msg"

                If Len(sFilename) > 128 Then
                    sErrors = sErrors & "*" & "Item '" & oItem.Subject & "' was not saved because the filename '" & sFilename & "' it exceeds 128 characters (current name length:" & Len(sFilename) & "). Please adjust your system email filename format." & vbCrLf

                    GoTo Continue_Node
                End If
            ElseIf oItem.Class = 41 Then
                oMailItem = oItem

                If oMailItem.Subject.Contains("[RallaVik State=Offline]") Then
                    sFilename = Trim(Left(DMFStringProcessing.RemoveInvalidCharacters(oMailItem.Subject.Replace("[RallaVik State=Offline]", "")), 124))
                    sTitle = oMailItem.Subject.Replace("[RallaVik State=Offline]", "")
                Else
                    sFilename = Trim(Left(DMFStringProcessing.RemoveInvalidCharacters(oMailItem.Subject.Replace("[RallaVik State=Offline]", "")), 124))
                End If
            End If
            oPropertiesNode = oDoc.CreateNode(XmlNodeType.Element, "", "item", "")
            oNode.AppendChild(oPropertiesNode)

            oTitleNode = oDoc.CreateNode(XmlNodeType.Element, "", "title", "")
            oTitleNode.InnerText = sTitle
            oPropertiesNode.AppendChild(oTitleNode)

            oTitleNode = oDoc.CreateNode(XmlNodeType.Element, "", "itemindex", "")
            ' Stores the 1-based Items index this element came from, for example "3" for the last
            ' of three items.
            oTitleNode.InnerText = CStr(lItems)
            oPropertiesNode.AppendChild(oTitleNode)

            oFilenameNode = oDoc.CreateNode(XmlNodeType.Element, "", "filename", "")
            oFilenameNode.InnerText = sFilename
            oPropertiesNode.AppendChild(oFilenameNode)

            Dim candidateProperties As Xml.XmlNode = Nothing
            If Not IsNothing(oDMFProperties) Then
                ' Only the inner XML of the first child is copied into props, so that child's own
                ' outer element is not kept.
                candidateProperties = oDMFProperties.ChildNodes.Item(0).Clone

                Application.DoEvents()

                oContentNode = oDoc.CreateNode(XmlNodeType.Element, "", "props", "")
                oContentNode.InnerXml = candidateProperties.InnerXml
            Else

                ' Without properties, props is written as an empty element.
                oContentNode = oDoc.CreateNode(XmlNodeType.Element, "", "props", "")
            End If
            oPropertiesNode.AppendChild(oContentNode)
            Application.DoEvents()
            candidateProperties = Nothing
            oContentNode = Nothing
            oPropertiesNode = Nothing
            oDMFProperties = Nothing

            Application.DoEvents()
' Skipped items jump here too. Clearing Err keeps one item's failure from rejecting the next item
' at the Err.Number check.
Continue_Node:
            Err.Clear()
            lItems -= 1
        End While

        Application.DoEvents()

        'Attach errors to node "items" if any. This node is a property of the XmlDocument
        If sErrors <> "" Then
            ' The attribute holds every error line, each prefixed with "*" and ending in CRLF.
            Dim oAttribute As XmlAttribute
            oAttribute = oDoc.CreateAttribute("errors")
            oAttribute.InnerText = sErrors
            oDoc.ChildNodes.Item(0).Attributes.Append(oAttribute)
        End If
        Application.DoEvents()

        If Not IsNothing(oItem) Then
            Marshal.ReleaseComObject(oItem)
        End If

        If Not IsNothing(oMailItem) Then
            Marshal.ReleaseComObject(oMailItem)
        End If

        CollectBulkEmailSaveItemInfoFromOfflineFolder = oDoc

        Application.DoEvents()
    End Function

#End Region

#Region "Overrides"

    ''' <summary>
    ''' If the mail's filename has an extension other than .eml or .msg, the allowed file types are
    ''' replaced by that extension alone. For example, "report.pdf" leaves only ".pdf", while
    ''' "mail.msg" or a name without an extension leaves the list as it was.
    ''' </summary>
    Private Shared Sub CheckFileExtensionForNonEmailFileTypes(emailFileName As String, fileTypes As List(Of String))
        Dim fileExtension = Path.GetExtension(emailFileName)

        If String.IsNullOrEmpty(fileExtension) OrElse IsEmailFileExtension(fileExtension) Then
            Return
        End If

        fileTypes.Clear()
        fileTypes.Add(fileExtension)
    End Sub

    ''' <summary>
    ''' The comparison is case-insensitive, so ".MSG" counts as an email extension.
    ''' </summary>
    Private Shared Function IsEmailFileExtension(fileExtension As String) As Boolean
        Return fileExtension.Equals(".eml", StringComparison.OrdinalIgnoreCase) OrElse fileExtension.Equals(".msg", StringComparison.OrdinalIgnoreCase)
    End Function


    ''' <summary>
    ''' Applies the file type chosen in the dialog. A single item takes the dialog's FileName with
    ''' the new extension, and both its name fields get that same value. With several items, each
    ''' keeps its own name and only its extension changes. For example, "Mail.msg" with type "eml"
    ''' becomes "Mail.eml".
    ''' </summary>
    Private Shared Sub UpdateFileExtensionInFileNames(outlookItems As IOutlookItems, saveDialog As SaveDialog)
        Dim userSelectedFileType = saveDialog.FileType
        For Each outlookData In outlookItems.ItemData
            ' This is checked on the first pass, so a single-item batch returns before any
            ' per-item renaming happens.
            If outlookItems.ItemData.Count = 1 Then
                Dim fileName As String = Path.ChangeExtension(saveDialog.FileName, CStr(userSelectedFileType))
                outlookData.FileName = fileName
                outlookData.EmailProperties.Filename = fileName
                Return
            End If
            outlookData.FileName = Path.ChangeExtension(outlookData.FileName, CStr(userSelectedFileType))
            outlookData.EmailProperties.Filename = Path.ChangeExtension(outlookData.EmailProperties.Filename, CStr(userSelectedFileType))
        Next
    End Sub


#End Region

#Region "Predictive Email Filing"

    ''' <summary>
    ''' Returns at once with a task that completes only when ProcessEmailsAsync (or whatever it
    ''' hands the completion source to) sets the result on the source.
    ''' </summary>
    Public Shared Function ProcessPEFPreOperations(outlookItems As IOutlookItems, fieldCondition As String, predictiveEmailFilingServer As String, retainExistingLocation As String, isAutomaticFiling As Boolean) As Tasks.Task(Of IList(Of IOutlookData))
        Dim remoteTaskCompletionSource As New RemoteTaskCompletionSource(Of IList(Of IOutlookData))()
        outlookItems.ProcessEmailsAsync(fieldCondition, predictiveEmailFilingServer, retainExistingLocation, isAutomaticFiling, remoteTaskCompletionSource)
        Return remoteTaskCompletionSource.Task
    End Function

    ''' <summary>
    ''' Does nothing for an empty batch. The document element must carry HasLicence, LicenceStatus
    ''' and LicenceExpiryDate attributes, otherwise reading them throws.
    ''' </summary>
    Public Sub VerifyPefLicenceExpiry(outlookItems As IOutlookItems, pefLicenceDetails As XmlDocument)
        If outlookItems.ItemData.Count <= 0 Then Return
        ' Notifies for any status when HasLicence is false, and for NearExpiry when it is true.
        If Not Convert.ToBoolean(pefLicenceDetails.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) OrElse
           (Convert.ToBoolean(pefLicenceDetails.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) AndAlso
            pefLicenceDetails.DocumentElement.Attributes.GetNamedItem("LicenceStatus").Value = LicenceStatus.NearExpiry.ToString()) Then
            ' Enum.Parse is case-sensitive and throws on a name that is not a LicenceStatus
            ' member. Convert.ToDateTime parses the date using the current culture.
            Call ShowPefLicenseNotification(CType([Enum].Parse(GetType(LicenceStatus), pefLicenceDetails.DocumentElement.Attributes.GetNamedItem("LicenceStatus").Value), LicenceStatus), Convert.ToDateTime(pefLicenceDetails.DocumentElement.Attributes.GetNamedItem("LicenceExpiryDate").Value))
        End If
    End Sub

    ''' <summary>
    ''' Picks the localized message that matches the status. Any other status leaves message empty,
    ''' and the empty string is still sent to the local service.
    ''' </summary>
    Public Shared Sub ShowPefLicenseNotification(ByVal status As LicenceStatus, ByVal expiryDate As DateTime)
        Dim message As String = String.Empty
        If status = LicenceStatus.Expired Then
            message = DMFLanguageCentre._PEFLicenceExpired()
        ElseIf status = LicenceStatus.Unknown Then
            message = DMFLanguageCentre._PEFLoadLicenceXmlFailed()
        ElseIf status = LicenceStatus.NotFound Then
            message = DMFLanguageCentre._PEFLicenceNotFound()
        ElseIf status = LicenceStatus.NotActivated Then
            message = DMFLanguageCentre._PEFLicenceNotActivated()
        ElseIf status = LicenceStatus.DMForMessageNotFound Then
            message = DMFLanguageCentre._PEFDMFLicenceNotFound()
        ElseIf status = LicenceStatus.NearExpiry Then
            message = DMFLanguageCentre._PEFLicenceNearingExpiry(expiryDate)
        End If
        LocalServiceNoCallback.RunOnChannel(
            Sub(client)
                client.ShowNotification(message)
            End Sub)
    End Sub
#End Region
    ''' <summary>
    ''' Reads the two named formats from the stored drag data, then clears DragEventArgs. If reading
    ''' throws, the error is logged and DragEventArgs stays set.
    ''' </summary>
    Private Sub DisposeDragObject()
        Try
            If Not IsNothing(DragEventArgs) Then
                Dim data As New DMFUtilities.OutlookDataObject(DragEventArgs.Data)
                Dim i = DragEventArgs.Data.GetData("RenPrivateMessages")
                Dim j = DragEventArgs.Data.GetData("FileGroupDescriptor")

                DragEventArgs = Nothing
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex.ToString)
        End Try
    End Sub
End Class
