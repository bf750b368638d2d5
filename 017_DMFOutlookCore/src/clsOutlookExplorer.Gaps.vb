Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.ServiceTypes.ServiceContracts

Partial Public Class clsOutlookExplorer
    Implements IDisposable

    ''' <summary>The Outlook item itself: mi when already set, else the item when it is an Outlook item (it has an EntryID).</summary>
    Private Shared Function EnsureItemIsValidOutlookItem(ByVal item As Object, ByVal mi As Object) As Object
        If mi IsNot Nothing Then Return mi
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
        If String.IsNullOrEmpty(CStr(item.EntryID)) Then Throw New ArgumentException("The item has no Outlook entry ID.", NameOf(item))
        Return item
    End Function

    ''' <summary>
    ''' Creates the item's tracking tag on the tracking server (the tag records the item's PEF data) and returns its id.
    ''' </summary>
    Private Shared Function AddTrackingTag(oOutlookApp As Object, outlookMailItem As Object, outlookItems As IOutlookItems, outlookData As IOutlookData,
                                           currentUser As String, location As String, listName As String, urlDisplayName As String,
                                           trackingServer As String, filingTags As IList(Of String), existingTag As String, isPreviouslyTagged As Boolean) As String
        Dim itemsXml As String = outlookItems.CreatePEFXML(New List(Of IOutlookData) From {outlookData})
        Return outlookData.CreateEmailTag(itemsXml, trackingServer)
    End Function

    ''' <summary>The e-mail properties of an item for the current Outlook user.</summary>
    Public Function CollectEmailInfoFromReg(item As Object) As RallaVik.DMF.WPFExtensions.EmailProperties
        Return CollectEmailInfo(item, CStr(item.Session.CurrentUser.Name), True, Nothing)
    End Function

    Private ReadOnly Property objOutlook As clsOutlookExplorer
        Get
            Return Me
        End Get
    End Property

End Class

''' <summary>Local-service look-ups of the Outlook core.</summary>
Friend Module SharePointDriver

    ''' <summary>The library e-mail tracking tags are kept in: the tracking (PEF) server's.</summary>
    Public Sub GetLibraryNameForEmail(channel As ILocalDMFServiceNoCallBack, ByRef libraryName As String)
        libraryName = channel.GetPEFServerUrl()
    End Sub

End Module

''' <summary>Opens a SharePoint address in the user's browser.</summary>
Friend NotInheritable Class SharePointBrowser

    Public Shared Sub NavigateInBrowser(url As String, fileName As String, owner As Object, newWindow As Boolean, server As Object)
        Process.Start(url)
    End Sub

End Class

Partial Public Class EmailUploadResult

    ''' <summary>The result of an uploader's e-mail upload: one entry per file sent or cancelled.</summary>
    Public Shared Function Create(lfu As EmailListFileUploader) As EmailUploadResult
        Dim result As New EmailUploadResult With {.Path = lfu.Location, .WebUrl = lfu.WebUrl}
        For Each info As RallaVik.DMF.FileOperations.ListFileUploader.UploadFileInfo In lfu.UploadFileInfos.Concat(lfu.CancelledFileInfos)
            Dim emailInfo = TryCast(info, EmailUploadInfo)
            result.Items.Add(New EmailUpload With {
                .DestinationPath = info.destinationFilePath,
                .FileExtension = info.FileExtension,
                .FileName = info.fileName,
                .OutlookEntryId = CStr(info.arg),
                .OutlookStoreId = If(emailInfo Is Nothing, Nothing, CStr(emailInfo.OutlookStoreId)),
                .Success = info.Success,
                .Cancelled = info.cancelled})
        Next
        Return result
    End Function

End Class
