' Opens a document URL in Word, Excel or PowerPoint, or in a generic handler for any other type.
' The three-argument OpenFile looks up the web URL and list id through the local service, then
' passes them to the five-argument OpenFile. That overload picks the Office helper by file type.
' Each helper either launches a separate process and records the file in recent files, or uses the
' OfficeFileHelper automation path and shows any error text that path returns.
Imports System.Threading.Tasks
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.Types


<System.Runtime.InteropServices.ProgId("DMFXMLTaskWorker_NET.DMFXMLTaskWorker")>
Public Class DMFXMLTaskWorker


    Private Shared Sub OpenWord(ByVal fileUrl As String, ByVal webUrl As String, ByVal listId As String, ByVal openAsReadonly As Boolean, ByVal isCheckedOutToSomeoneElse As Boolean)
        ' This is true only when read-only is requested and nobody else holds the checkout. For
        ' example, read-only with someone else's checkout gives False, so that case does not by
        ' itself force the process path.
        Dim openReadOnly As Object = openAsReadonly AndAlso Not isCheckedOutToSomeoneElse
        ' Either setting also forces the process path; with both off and openReadOnly False, the
        ' automation path is used.
        Dim openAsProcess As Boolean = CBool(openReadOnly OrElse DMFUtilities.DMFSettings.Current.OpenDocsAsProcess.Value OrElse DMFUtilities.DMFSettings.Current.UseOneDriveToOpenOfficeDocuments.Value)

        If openAsProcess Then
            ' The read-only flag passed here is openAsReadonly Or isCheckedOutToSomeoneElse, so a
            ' file checked out elsewhere still opens read-only in the separate process.
            DMFUtilities.FileHelper.OpenWordDocument(fileUrl, If(openAsReadonly, True, isCheckedOutToSomeoneElse))
            ' Only the process path records the file here; the automation path gets webUrl and
            ' listId and handles it itself.
            OfficeFileHelper.SaveFileToRecentFiles(webUrl, fileUrl, listId, AccessTypes.RecentlyEdited)
        Else
            Dim errorMessage = OfficeFileHelper.Word.OpenFile(fileUrl, webUrl, listId, openAsReadonly, isCheckedOutToSomeoneElse)
            ' Exceptions are not caught in this helper, so they reach OpenFile's catch, which logs
            ' them and shows a generic error.
            If Not String.IsNullOrEmpty(errorMessage) Then DMFUtilities.DMFMessageBox.ShowError(errorMessage)
        End If
    End Sub

    Private Shared Sub OpenPowerPoint(ByVal fileUrl As String, ByVal webUrl As String, ByVal listId As String, ByVal openAsReadonly As Boolean, ByVal isCheckedOutToSomeoneElse As Boolean)
        ' Same decision as in OpenWord.
        Dim openReadOnly As Object = openAsReadonly AndAlso Not isCheckedOutToSomeoneElse
        Dim openAsProcess As Boolean = CBool(openReadOnly OrElse DMFUtilities.DMFSettings.Current.OpenDocsAsProcess.Value OrElse DMFUtilities.DMFSettings.Current.UseOneDriveToOpenOfficeDocuments.Value)

        If openAsProcess Then
            DMFUtilities.FileHelper.OpenPowerPointPresentation(fileUrl, If(openAsReadonly, True, isCheckedOutToSomeoneElse))
            OfficeFileHelper.SaveFileToRecentFiles(webUrl, fileUrl, listId, AccessTypes.RecentlyEdited)
        Else
            Dim errorMessage = OfficeFileHelper.PowerPoint.OpenFile(fileUrl, webUrl, listId, openAsReadonly, isCheckedOutToSomeoneElse)
            If Not String.IsNullOrEmpty(errorMessage) Then DMFUtilities.DMFMessageBox.ShowError(errorMessage)
        End If
    End Sub

    Private Shared Sub OpenExcel(ByVal fileUrl As String, ByVal webUrl As String, ByVal listId As String, ByVal openAsReadonly As Boolean, ByVal isCheckedOutToSomeoneElse As Boolean)
        ' Unlike Word and PowerPoint, Excel failures are caught here and show the exception's own
        ' message rather than OpenFile's generic error.
        Try
            Dim openReadOnly As Object = openAsReadonly AndAlso Not isCheckedOutToSomeoneElse
            Dim openAsProcess As Boolean = CBool(openReadOnly OrElse DMFUtilities.DMFSettings.Current.OpenDocsAsProcess.Value OrElse DMFUtilities.DMFSettings.Current.UseOneDriveToOpenOfficeDocuments.Value)

            If openAsProcess Then
                DMFUtilities.FileHelper.OpenExcelWorkbook(fileUrl, If(openAsReadonly, True, isCheckedOutToSomeoneElse))
                OfficeFileHelper.SaveFileToRecentFiles(webUrl, fileUrl, listId, AccessTypes.RecentlyEdited)
            Else
                Dim errorMessage = OfficeFileHelper.Excel.OpenFile(fileUrl, webUrl, listId, openAsReadonly, isCheckedOutToSomeoneElse)
                ' Whitespace-only error text is ignored too, unlike the IsNullOrEmpty check in the
                ' other two helpers.
                If Not String.IsNullOrWhiteSpace(errorMessage) Then DMFUtilities.DMFMessageBox.ShowError(errorMessage)
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError(ex.Message)
        End Try
    End Sub

    Public Shared Async Function OpenFile(ByVal fileUrl As String, ByVal webUrl As String, ByVal listId As String, ByVal openAsReadOnly As Boolean, ByVal isCheckedOutToSomeoneElse As Boolean) As Task
        Try
            ' The type checks run in order and the first match wins.
            If DMFUtilities.FileHelper.IsSupportedWordType(fileUrl) Then
                OpenWord(fileUrl, webUrl, listId, openAsReadOnly, isCheckedOutToSomeoneElse)
            ElseIf DMFUtilities.FileHelper.IsSupportedExcelType(fileUrl) Then
                OpenExcel(fileUrl, webUrl, listId, openAsReadOnly, isCheckedOutToSomeoneElse)
            ElseIf DMFUtilities.FileHelper.IsSupportedPowerPointType(fileUrl) Then
                OpenPowerPoint(fileUrl, webUrl, listId, openAsReadOnly, isCheckedOutToSomeoneElse)
            Else
                ' Only this branch is awaited; the generic open takes webUrl before fileUrl.
                Await DMFUtilities.FileHelper.OpenFile(webUrl, fileUrl)
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError()
        End Try
    End Function

    Public Shared Async Function OpenFile(ByVal fileUrl As String, ByVal openAsReadOnly As Boolean, ByVal isCheckedOutToSomeoneElse As Boolean) As Task
        Try
            ' if we don't have a webUrl gotta generate it.... 
            Dim webUrl As String = Nothing
            Dim listId As String = Nothing
            Dim pos = fileUrl.LastIndexOf("/", StringComparison.OrdinalIgnoreCase)
            Dim docLibUrl As String = If(pos > 0, fileUrl.Substring(0, pos), fileUrl)
            ' These two calls must run in this order, because the list id lookup needs the webUrl
            ' that the first call sets.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) webUrl = proxy.GetWebUrlFromUrl(docLibUrl))
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) listId = proxy.GetListIdFromListItem(webUrl, DMFUtilities.UrlUtility.GetServerRelativeUrlFromUrl(fileUrl), False).ToString())
            Await OpenFile(fileUrl, webUrl, listId, openAsReadOnly, isCheckedOutToSomeoneElse)
        Catch ex As Exception
            ' Lookup failures are only logged as a warning; the user sees no message.
            DMFUtilities.Trace.WriteWarning($"Exception occurred while trying to open document in DoOpenWithoutList: {ex}")
        End Try
    End Function

End Class
