Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices

Namespace Outlook
    Public Class clsFolderEvents : Inherits AddinExpress.MSO.ADXOutlookFoldersEvents

        ''' <summary>
        ''' Holds EntryIDs waiting for the background loop, and folderEvents maps each pending
        ''' EntryID to its StoreID.
        ''' </summary>
        Private folders As New BlockingCollection(Of String)()

        ''' <summary>
        ''' Acts as the pending set: a folder already in it is not queued again until its upload
        ''' completes or its processing fails.
        ''' </summary>
        Private folderEvents As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private context As Threading.SynchronizationContext
        Private WithEvents oDMFOutlookFolderCode As New DMFOutlookCore.DMFOutlookFolder
        Private DMFAddinInstance As AddinModule

        Public Sub New(ADXModule As AddinExpress.MSO.ADXAddinModule)
            MyBase.New(ADXModule)

            WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext()
            ' Captured on the constructing thread so the worker can run Outlook COM calls back on
            ' it through Send. A thread without one (the favourites sync's, whose completion
            ' connects the handlers) gives the default context, whose Send runs on the worker.
            context = If(Threading.SynchronizationContext.Current, New Threading.SynchronizationContext())

            DMFAddinInstance = DirectCast(ADXModule, AddinModule)

            ' Start queue processor task
            Task.Factory.StartNew(
                Sub()
                    ' Consume will block waiting for items to be available in the queue.
                    ' When adding is completed, the loop exits.
                    For Each folderId As String In folders.GetConsumingEnumerable()
                        Dim oStoreId As String = Nothing

                        ' An id with no pending entry is skipped.
                        If folderEvents.TryGetValue(folderId, oStoreId) Then
                            Dim uploadCompletedEventHandler As EventHandler = Nothing
                            Try
                                ' Once the upload has completed, detach the handler and remove the pending folder event on the main thread.
                                uploadCompletedEventHandler = New EventHandler(
                                    Sub()
                                        ' The handler removes itself, so it runs for one
                                        ' completion only.
                                        RemoveHandler oDMFOutlookFolderCode.oExplorerCode.UploadCompleted, uploadCompletedEventHandler

                                        context.Send(Sub(state) folderEvents.TryRemove(folderId, oStoreId), Nothing)
                                    End Sub)
                                ' Subscribed before the change is processed, so a completion
                                ' raised during the Send below is not missed.
                                AddHandler oDMFOutlookFolderCode.oExplorerCode.UploadCompleted, uploadCompletedEventHandler

                                ' Get the folder and process the change on the main thread.
                                context.Send(
                                    Sub(state)
                                        ' Send blocks the worker until this finishes, so folders
                                        ' are processed one at a time.
                                        Dim outlookNamespace As Microsoft.Office.Interop.Outlook.NameSpace = CType(AddinModule.Current.HostApplication, Microsoft.Office.Interop.Outlook.Application).GetNamespace("MAPI")
                                        Try
                                            ' The folder is not released here: OutlookFoldersFolderChange is an Async Sub
                                            ' that goes on using it (the offline upload) after this call returns.
                                            oDMFOutlookFolderCode.OutlookFoldersFolderChange(outlookNamespace.GetFolderFromID(folderId, oStoreId))
                                        Finally
                                            Marshal.ReleaseComObject(outlookNamespace)
                                        End Try
                                    End Sub, Nothing)

                            Catch ex As Exception
                                DMFUtilities.Trace.WriteError(ex)

                                ' A failure releases the folder from the pending set, so a later
                                ' change event can queue it again.
                                folderEvents.TryRemove(folderId, oStoreId)
                                If uploadCompletedEventHandler IsNot Nothing AndAlso oDMFOutlookFolderCode.oExplorerCode IsNot Nothing Then
                                    RemoveHandler oDMFOutlookFolderCode.oExplorerCode.UploadCompleted, uploadCompletedEventHandler
                                End If
                            End Try
                        End If
                    Next
                End Sub, TaskCreationOptions.LongRunning
            )
        End Sub

        Public Overrides Sub ProcessFolderAdd(Folder As Object)
            ' Do nothing.
        End Sub

        Public Overrides Sub ProcessFolderChange(Folder As Object)
            Dim folderObject As Microsoft.Office.Interop.Outlook.MAPIFolder = DirectCast(Folder, Microsoft.Office.Interop.Outlook.MAPIFolder)

            ' TryAdd fails for a folder that is already pending, so repeated change events
            ' collapse into one.
            If folderEvents.TryAdd(folderObject.EntryID, folderObject.StoreID) Then
                ' If the id cannot be queued, the pending entry is undone so a later event can try
                ' again.
                If Not folders.TryAdd(folderObject.EntryID) Then
                    folderEvents.TryRemove(folderObject.EntryID, folderObject.StoreID)
                End If
            End If
        End Sub

        Public Overrides Sub ProcessFolderRemove()
            DMFUtilities.DMFRegistryInterface.SetFavoritesRequireUpdateOn()
        End Sub

        Public Overrides Sub Dispose()
            ' Ends the consuming loop once the items already queued are drained.
            folders.CompleteAdding()

            MyBase.Dispose()
        End Sub
    End Class
End Namespace
