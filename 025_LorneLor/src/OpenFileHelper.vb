' Opens SharePoint files, read-only or not, from URLs or SPFileItem objects. The URL overloads
' build an SPFileItem and pass it to OpenAsync(item, openAsReadonly). That method checks the item,
' may check it out first, hands it to DMFXMLTaskWorker.OpenFile and records it as a recent file.
' Shared-item URLs go straight to DMFXMLTaskWorker.OpenFile without any of those steps.
Imports RallaVik.DMF
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.WPFExtensions

Public Class OpenFileHelper
    Implements WPFExtensions.Utilities.IOpenFileHelper

    Public Function OpenAsync(url As String) As Task Implements WPFExtensions.Utilities.IOpenFileHelper.OpenAsync

        Dim item = SPFileItem.CreateFileFromUrl(url)
        Return OpenAsync(item, False)

    End Function

    Public Function OpenReadOnlyAsync(url As String) As Task Implements WPFExtensions.Utilities.IOpenFileHelper.OpenReadOnlyAsync

        Dim item = SPFileItem.CreateFileFromUrl(url)
        Return OpenReadOnlyAsync(item)

    End Function

    Public Function OpenReadOnlyAsync(item As SPFileItem) As Task Implements WPFExtensions.Utilities.IOpenFileHelper.OpenReadOnlyAsync

        Return OpenAsync(item, True)

    End Function

    ''' <summary>
    ''' Shared items are opened by URL alone, with the third argument always False, and get no
    ''' checkout and no recent-file entry.
    ''' </summary>
    Public Function OpenSharedItemAsync(url As String) As Task Implements WPFExtensions.Utilities.IOpenFileHelper.OpenSharedItemAsync
        Return DMFXMLTaskWorker.OpenFile(url, False, False)
    End Function

    Public Function OpenSharedItemReadOnlyAsync(url As String) As Task Implements WPFExtensions.Utilities.IOpenFileHelper.OpenSharedItemReadOnlyAsync
        Return DMFXMLTaskWorker.OpenFile(url, True, False)
    End Function

    Public Async Function OpenAsync(item As SPFileItem, openAsReadonly As Boolean) As Task Implements WPFExtensions.Utilities.IOpenFileHelper.OpenAsync

        Try
            If item.IsFolder Then
                Throw New InvalidOperationException("Item is a folder, not a file and cannot be opened.")
            End If

            ' A missing path shows the "no files selected" message and returns normally instead of
            ' throwing.
            If String.IsNullOrWhiteSpace(item.FullFilePath) Then
                MsgBox(DMFUtilities.DMFLanguageCentre.P153_NoFilesSelected(), MsgBoxStyle.Information, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
                Return
            End If

            ' Automatic checkout applies only to Office documents, and only when documents open as
            ' a process, read-only is not the default and the file type is not excluded.
            Dim autoCheckOutFile = item.IsOfficeDocument AndAlso DMFUtilities.DMFSettings.Current.OpenDocsAsProcess.Value AndAlso Not DMFUtilities.DMFSettings.Current.OpenDocsAsReadOnlyByDefault.Value AndAlso Not DMFUtilities.FileHelper.IsAutoCheckOutDisabledForFileType(item.FullFilePath)
            Dim isCheckedOut = item.IsCheckedOut
            Dim isCheckedOutByOtherUser = isCheckedOut AndAlso Not item.CheckedOutToMe

            ' Checks out only when opening for editing a file that nobody has checked out; a file
            ' already checked out, even to the current user, is left as it is.
            If autoCheckOutFile AndAlso Not openAsReadonly AndAlso Not isCheckedOut Then
                Await item.CheckOutAsync
            End If

            ' Without a site path or list ID, the path-only overload is used and no recent-file
            ' entry is added.
            If String.IsNullOrWhiteSpace(item.SitePath) OrElse String.IsNullOrEmpty(item.ListID) Then
                Await DMFXMLTaskWorker.OpenFile(item.FullFilePath, openAsReadonly, isCheckedOutByOtherUser)
            Else
                Await DMFXMLTaskWorker.OpenFile(item.FullFilePath, item.SitePath, item.ListID, openAsReadonly, isCheckedOutByOtherUser)

                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) proxy.AddRecentFile(New RecentFileItem(item, AccessTypes.Opened, Nothing)))
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Throw
        End Try

    End Function

End Class
