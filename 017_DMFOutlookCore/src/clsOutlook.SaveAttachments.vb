' Moves files between Outlook items and a server-side document list. SaveAttachmentsAsync takes an
' item's attachments, asks for a destination through a dialog, records the chosen files in the
' settings' action XML, stages each attachment in a new temporary folder and uploads them.
' InsertAttachmentVersionAsync goes the other way: it downloads one list file, either current or a
' named version, and adds it to the item's Attachments collection before removing the local copy.
' Both report failures through trace output and a message box instead of rethrowing.
Imports RallaVik.DMF.WPFExtensions.Windows.Dialogs
Imports RallaVik.DMF
Imports LorneLor
Imports RallaVik.DMF.OutlookExtensions
Imports RallaVik.DMF.FileOperations
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices
Imports System.IO
Imports RallaVik.DMF.WPFExtensions
Imports System.Collections.Generic
Imports RallaVik.DMF.WPFExtensions.Windows
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.ComTypes
Imports System.Linq

Partial Public Class clsOutlook

  Public Async Function SaveAttachmentsAsync(settings As RallaVikSettings, outlookItem As Object) As Task
    Try
      If Not OutlookItemHasAttachments(outlookItem) Then
        MsgBox(DMFUtilities.DMFLanguageCentre.P189_ThereWereNoAttachmentsToSave, MsgBoxStyle.Information, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
      Else

        Dim attachmentSaveItems = GetSaveAttachmentsFileInput(outlookItem)
        Dim attachmentsSaveDialogResult = GetAttachmentsSaveDialogResult(attachmentSaveItems)

        ' A Nothing result ends the method without uploading or changing the settings XML.
        If attachmentsSaveDialogResult IsNot Nothing Then
          Dim attachments = Me.CollectEmailAttachmentsSaveItemInfo(outlookItem, attachmentSaveItems, settings, attachmentsSaveDialogResult.Server)
          ' Only the inner XML of the first child of the collected node replaces the files element
          ' under multisave, so that element must already exist in ActionXML.
          settings.ActionXML.SelectSingleNode("multisave").SelectSingleNode("files").InnerXml = attachments.ChildNodes(0).InnerXml

          Dim files As New List(Of ListFileUploader.FileWithProperties)
          ' All attachments of this save share one new temporary folder.
          Dim saveAttachmentFolder = DMFUtilities.FileHelper.CreateRandomTempDirectory()

          For Each attachment In attachmentSaveItems
            Dim itm = CreateFileWithProperties(attachment, outlookItem, saveAttachmentFolder, attachmentsSaveDialogResult.Server)

            ' An attachment for which no file object is built is skipped, and the rest of the
            ' batch is still uploaded.
            If itm IsNot Nothing Then
              files.Add(itm)
            End If
          Next

          Dim fileUploader As New ListFileUploader(attachmentsSaveDialogResult.ListFullURL, attachmentsSaveDialogResult.ListName, attachmentsSaveDialogResult.Server)
          ' Initialization is awaited before any other call on the uploader, and local-file
          ' cleanup is switched on before the upload starts so that it covers this batch.
          Await fileUploader.InitializeAsync()

          fileUploader.DeleteLocalFilesOnComplete()

          Await fileUploader.UploadFilesAsync(files)
        End If
      End If
    Catch ex As Exception
      ' Failures here are traced and shown to the user.
      DMFUtilities.Trace.WriteError(ex.ToString)
      DMFUtilities.DMFMessageBox.ShowError(ex.Message)
    End Try
  End Function

  Private Shared Async Function InsertAttachmentVersionAsync(outlookItem As Object, _
                                                             fileListItem As Types.FileListItem, _
                                                             [version] As String, _
                                                             fileName As String
                                                             ) As Task
    Try
      Using fileDownloader As New ListFileDownloader(1, True)
        Dim files As List(Of String)

        ' A blank or whitespace version means the current file; any other value downloads that
        ' specific version.
        If String.IsNullOrWhiteSpace([version]) Then
          files = Await fileDownloader.Download(New List(Of Types.FileListItem) From {fileListItem})
        Else
          files = Await fileDownloader.DownloadVersion(New List(Of FileItemAndVersion) From {New FileItemAndVersion(fileListItem, [version])})
        End If

        ' Only one item is requested, so only the first returned path is used; an empty list gives
        ' Nothing, which falls into the warning branch.
        Dim attachmentPath = files.FirstOrDefault

        If String.IsNullOrWhiteSpace(attachmentPath) OrElse Not File.Exists(attachmentPath) Then
          DMFUtilities.Trace.WriteWarning($"Download error. outlookItem:{outlookItem?.GetType} fileListItem:{fileListItem?.FullFilePath} fileName:{fileName} version:{[version]}")
          DMFUtilities.DMFMessageBox.ShowOk(String.Format(System.Windows.Application.Current.Resources("_DMF_FailedToAttachFile").ToString, fileListItem?.FileName), System.Windows.Forms.MessageBoxIcon.Exclamation)
        Else
          Dim origFileName = Path.GetFileName(attachmentPath)
          ' Example: with a blank fileName and a downloaded 'report.docx', the name stays
          ' 'report.docx' and no move happens; a fileName of 'Report.docx' differs under ordinal
          ' comparison and causes a rename even though only the case changed.
          fileName = If(String.IsNullOrWhiteSpace(fileName), origFileName, fileName)
          Dim attachmentFilePath = Path.Combine(fileDownloader.DestinationPath, fileName)

          If Not fileName.Equals(origFileName, StringComparison.Ordinal) Then
            File.Move(attachmentPath, attachmentFilePath)
          End If

          ' This is a late-bound call on the Outlook item; if it throws, the cleanup on the next
          ' two lines is skipped and the COMException handler runs.
          outlookItem.Attachments.Add(attachmentFilePath)

          DMFUtilities.FileHelper.DeleteFile(attachmentFilePath)
          DMFUtilities.FileHelper.DeleteFolder(fileDownloader.DestinationPath)
        End If
      End Using
    Catch ex As System.Runtime.InteropServices.COMException
      ' COM errors are logged as warnings and shown in an exclamation dialog, while other
      ' exceptions are logged as errors and shown through the error box.
      DMFUtilities.Trace.WriteWarning($"COM Error outlookItem:{outlookItem?.GetType} fileListItem:{fileListItem?.FullFilePath} fileName:{fileName} version:{[version]}")
      DMFUtilities.Trace.WriteWarning(ex.ToString)
      DMFUtilities.DMFMessageBox.ShowOk(String.Format("{0}{1}{2}{3}", String.Format(System.Windows.Application.Current.Resources("_DMF_FailedToAttachFile").ToString, fileListItem?.FileName), System.Environment.NewLine, System.Environment.NewLine, ex.Message), MessageBoxIcon.Exclamation)
    Catch ex As Exception
      DMFUtilities.Trace.WriteError($"outlookItem:{outlookItem?.GetType} fileListItem:{fileListItem?.FullFilePath} fileName:{fileName} version:{[version]}")
      DMFUtilities.Trace.WriteError(ex)

      ' The message is the localized failure text with the file name, a blank line, and then the
      ' exception message.
      DMFUtilities.DMFMessageBox.ShowError(String.Format("{0}{1}{2}{3}", String.Format(System.Windows.Application.Current.Resources("_DMF_FailedToAttachFile").ToString, fileListItem?.FileName), System.Environment.NewLine, System.Environment.NewLine, ex.Message))
    End Try
  End Function

End Class
