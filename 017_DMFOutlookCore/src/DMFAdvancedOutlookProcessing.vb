' Moves the Outlook items selected in the active explorer into a SharePoint drop folder, tagging
' each one with its destination details and an offline state as user properties. Mail, post and
' sharing items are copied directly, while other items are first attached to a new wrapper mail.
' Errors are gathered per item instead of stopping the loop. Originals are deleted only after a
' successful move, and only when delete-on-save is on.
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports DMFUtilities

Public Class DMFAdvancedOutlookProcessing


#Region "Class members"
  Private Shared oDMFRegInterface As New DMFRegistryInterface
  Private Shared oSuperFolderHelper As New SuperSharePointFolder
  Private Shared oTerminals As New DMFStringTerminals
  Private Shared oDMFStrings As New DMFStringProcessing
  Private Shared oOutlook As New clsOutlook

  Private oSettings As LorneLor.RallaVikSettings

#End Region

  Public Sub SetByRefSettings(ByRef oNewSettings As LorneLor.RallaVikSettings)
    On Error Resume Next
    oSettings = oNewSettings
  End Sub


  Public Sub TransferFilesToSharePointOfflineWithDestinationProperties(ByVal sServer As String, ByVal sSite As String, ByVal sListName As String, ByVal sFolderURL As String, ByVal sTimeStamp As String, ByRef oOutlookApp As [Object])
    On Error Resume Next

    Dim oItem As [Object] = Nothing
    Dim oMailCopy As [Object] = Nothing
    Dim oProperty As [Object]

    Dim bDeleteAttachment As Boolean
    ' Read once per call, so every item in the selection gets the same delete choice.
    bDeleteAttachment = (DMFSettings.Current.DeleteOnSave.Value)

    Dim oFolderTarget As [Object]
    oFolderTarget = oSuperFolderHelper.GetSharePointFolder(oOutlookApp)
    ' With no target folder, the method returns before touching any item, and no error reaches the
    ' caller.
    If oFolderTarget Is Nothing Then Exit Sub

    Dim i As Integer
    Dim oTransferError As Exception = Nothing
    ' The selection is copied first, so deleting items does not shift it.
    Dim oSelection As New List(Of [Object])
    For Each oSelected As [Object] In oOutlookApp.activeexplorer.Selection
      oSelection.Add(oSelected)
    Next
    ' The loop counts from one but the list is zero-based, so three selected items are read at 0,
    ' 1 and 2. An empty selection skips the loop and throws nothing.
    For i = 1 To oSelection.Count
      ' Clearing here makes Err.Number further down reflect only this item's steps.
      Err.Clear()
      oItem = oSelection(i - 1)

      If (oItem.Class = Outlook.OlObjectClass.olMail) Or (oItem.Class = Outlook.OlObjectClass.olPost) Or (oItem.Class = Outlook.OlObjectClass.olSharing) Then
        oMailCopy = oItem.Copy
      Else
        Dim oTemp As [Object] = oItem
        Dim oParent As [Object]

        oParent = oTemp.Parent


        ' Type 0 creates a mail item in the original's folder. It carries the original as an
        ' attachment, and DMFFileWrapper marks it as a wrapper.
        oMailCopy = oParent.Items.Add(0)
        oMailCopy.Subject = oItem.Subject         'Make the email subject

        oMailCopy.Attachments.Add(oTemp)                                'Add the file we are saving


        oProperty = oMailCopy.UserProperties.Add("DMFFileWrapper", 1)
        oProperty.Value = "TRUE"
        oMailCopy.Save()
      End If

      Application.DoEvents()
      ' Type 1 is a text property, so each value is stored as a string.
      oProperty = oMailCopy.UserProperties.Add("RallaVik State", 1)
      oProperty.Value = "Offline"

      'Attach the SharePoint Info
      oProperty = oMailCopy.UserProperties.Add("DMFServer", 1)
      oProperty.Value = sServer

      oProperty = oMailCopy.UserProperties.Add("DMFSite", 1)
      oProperty.Value = sSite

      oProperty = oMailCopy.UserProperties.Add("DMFListName", 1)
      oProperty.Value = sListName

      oProperty = oMailCopy.UserProperties.Add("DMFFolderURL", 1)
      oProperty.Value = sFolderURL

      oProperty = oMailCopy.UserProperties.Add("DMFTransferTime", 1)
      oProperty.Value = sTimeStamp

      oMailCopy.Save()
      Application.DoEvents()

      'Move our message to the dropit folder
      oMailCopy.Move(oFolderTarget)
      If (Not IsNothing(oMailCopy)) Then Marshal.ReleaseComObject(oMailCopy)
      oMailCopy = Nothing

      Application.DoEvents()
      ' Runs only after the move, and only if no earlier step for this item
      ' failed. A failed item is kept and reported once all items were tried.
      If Err.Number <> 0 Then oTransferError = Err.GetException()
      If bDeleteAttachment And Err.Number = 0 Then
        oItem.Delete()
      End If

      If (Not IsNothing(oItem)) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oItem)
      If (Not IsNothing(oMailCopy)) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oMailCopy)
      Application.DoEvents()
    Next

    If (Not IsNothing(oFolderTarget)) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oFolderTarget)
    Application.DoEvents()
    ' Restoring normal error handling lets the Throw below reach the caller instead of being
    ' swallowed.
    On Error GoTo 0
    If oTransferError IsNot Nothing Then Throw oTransferError

  End Sub

  Private WithEvents bwProcessAttachmentUpload As BackgroundWorker
  ''' <summary>
  ''' Frees the worker and brings the tree view back. The three Parent fields must be set before the
  ''' worker completes, because nothing here checks them.
  ''' </summary>
  Private Sub bwProcessAttachmentUpload_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwProcessAttachmentUpload.RunWorkerCompleted
    bwProcessAttachmentUpload.Dispose()
    bwProcessAttachmentUpload = Nothing
    ParentTreeView.Visible = True
    ParentTreeView.Enabled = True
    ParentProgress.Visible = False
    ParentProgressLabel.Visible = False
  End Sub

  Public ParentTreeView As Object
  Public ParentProgress As System.Windows.Forms.PictureBox
  Public ParentProgressLabel As System.Windows.Forms.Label

End Class
