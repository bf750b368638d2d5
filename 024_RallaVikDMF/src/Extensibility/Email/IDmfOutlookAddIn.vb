' Defines the COM-imported contract through which callers reach the Outlook application, read item
' properties, prepare items for saving and start asynchronous saves.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Namespace Extensibility.Email
    <ComImport, Guid("459B114F-109E-4670-A553-B0761CA11D68")>
    Public Interface IDmfOutlookAddIn
        ReadOnly Property Application As Outlook.Application
        Function GetItemProperties(ByVal outlookItem As Object) As IOutlookItemProperties
        Function PrepareItemForSave(entryId As String, storeId As String, fileName As String) As IOutlookItemSaveInfo
        ''' <summary>
        ''' Completion is reported through the optional tcs rather than a returned task; when tcs is
        ''' Nothing, no completion callback is supplied.
        ''' </summary>
        Sub SaveOutlookItemsAsync(saveLocationUrl As String, storeId As String, itemEntryIds() As String, Optional showUploadDialog As Boolean = True, Optional tcs As IRemoteTaskCompletionSource = Nothing)
        Function GetManagedFilingTag(path As String) As String
    End Interface
End Namespace
