' Handles saving Outlook mail items and attachments to SharePoint and sending mail through
' automation, plus a few small conversion helpers. Attachments are written to a temp file,
' uploaded through DMFSuperPut, and the temp copy is removed only when the upload succeeds. A
' retrying save can instead write an attachment straight to a SharePoint address. Sends go through
' a safe mail item COM object when one is configured in the registry, falling back to a plain
' Send. Most routines run under On Error Resume Next and report problems through trace logging and
' return values rather than exceptions.
Imports System.IO
Imports System.Windows.Markup
Imports System.Xml
Imports RallaVik.DMF.Extensions
Imports RallaVik.DMF.Office
Imports RallaVik.SharePoint.Extensions
Imports RallaVik.SharePoint.Types
Imports Microsoft.Office.Core

Partial Public Class clsOutlook

  ''' <summary>
  ''' Orders version strings by their numeric value, so "1.10" compared with "1.9" gives 1.1 &lt;
  ''' 1.9 and returns -1. A string that CDbl cannot parse throws from Compare.
  ''' </summary>
  Private Class VersionComparer
    Implements IComparer(Of String)

    Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
      Return If(CDbl(x) > CDbl(y), 1, If(CDbl(x) < CDbl(y), -1, 0))
    End Function
  End Class

  ''' <summary>
  ''' Fills the save/fileinfo section of the settings XML for a message being saved and returns the
  ''' same settings object. Because errors are ignored, a missing node just skips that assignment.
  ''' Each call appends another sendingitem element, whose text is "True" or "False".
  ''' </summary>
  Private Function SetStandardOutlookSaveFileInfo(
      ByRef oSettings As LorneLor.RallaVikSettings,
      ByRef bSendingThisItem As Boolean,
      ByRef sCurrentUser As String,
      ByRef oThisEmail As Object) As LorneLor.RallaVikSettings
    '? --------------------------------------------------------------------------------------
    '? This routine sets the default file save information and current documents properties.
    '? --------------------------------------------------------------------------------------
    On Error Resume Next

    Dim sNewName As String
    sNewName = String.Empty
    'Set the default filename in the settings
    oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("fileinfo").SelectSingleNode("defaultfilename").InnerText = GetFormattedFilename(oThisEmail, bSendingThisItem, sNewName, "")
    oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("fileinfo").SelectSingleNode("currenttype").InnerText = ".msg"
    oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("fileinfo").SelectSingleNode("currentprops").InnerXml = CreateFormattedOutlookXMLExtra(oThisEmail, sCurrentUser, DMFUtilities.DMFRegistryInterface.GetLastServer, oSettings, True, Nothing).ChildNodes.Item(0).InnerXml
    ' The encoded subject is cut to 252 characters plus "...", so a title never exceeds 255; a
    ' 300-character subject is stored as 255 characters.
    Dim sCurrentTitle As String = DMFUtilities.DMFStringProcessing.ListContentEncode(oThisEmail.Subject.ToString)
    'Outlook doesn't like long titles for saved files.
    If Len(sCurrentTitle) > 255 Then
      sCurrentTitle = Left(sCurrentTitle, 252) & "..."
    End If
    oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("fileinfo").SelectSingleNode("currenttitle").InnerText = sCurrentTitle
    Dim oNode As XmlNode
    oNode = oSettings.ActionXML.CreateNode(XmlNodeType.Element, "", "sendingitem", "")
    oNode.InnerText = bSendingThisItem
    oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("fileinfo").AppendChild(oNode)
    SetStandardOutlookSaveFileInfo = oSettings
    '? --------------------------------------------------------------------------------------
    '? Exit Point
    '? --------------------------------------------------------------------------------------
  End Function

  ''' <summary>
  ''' Saves the attachment to the temp folder and uploads that copy with DMFSuperPut. Returns True
  ''' only when SuperPut succeeds and the user did not cancel. The temp file is deleted only on
  ''' success; after a cancel or failure it is left in place. The Err values written to the trace
  ''' are whatever error is still pending from the earlier steps, because errors are ignored
  ''' throughout.
  ''' </summary>
  Public Function EmailAttachSuperBounce(
      ByRef oSettings As LorneLor.RallaVikSettings,
      ByRef sServer As String,
      ByRef sSiteURL As String,
      ByRef sListName As String,
      ByRef sSaveAddress As String,
      ByRef sFilename As String,
      ByRef oThisAttachment As Object,
      ByVal xmlProperties As Xml.XmlDocument, server As RallaVik.DMF.ServiceTypes.Server) As Boolean
    '? --------------------------------------------------------------------------------------
    '? This routine saves the attachment to disk first, then uploads it to the server.
    '? Called For:
    '? All outlook attachment enabled property tasks.
    '?
    '? Requires:
    '? oSettings ...... RallaVikSettings ..... Property defined object containing all required settings
    '? sServer ........ String(Server name) ... Server to which application is pointed
    '? sSiteURL ....... String(Server name) ... SharePoint site to which attachment is saved
    '? sListName ...... String(List Name) ..... Name of the list where the item exists on the server.
    '? sSaveAddress ... String(server address) Address to which attachment will be saved
    '? sFilename ...... String() ..............
    '? oThisAttachment  Object  ................ This attachment
    '?
    '? Returns:
    '? Boolean ........ Whether the attachment was uploaded
    '? --------------------------------------------------------------------------------------
    On Error Resume Next
    Dim sNewSavePath As String
    Dim bBounceFile As Boolean
    'Save the file to disk first
    sNewSavePath = DMFUtilities.WindowsUtils.TempLocation & "\" & sFilename
    ' Pumps pending window messages around the COM save so Outlook's UI keeps responding while the
    ' file is written.
    System.Windows.Forms.Application.DoEvents()
    oThisAttachment.SaveAsFile(sNewSavePath)
    System.Windows.Forms.Application.DoEvents()
    '? Robust Uploader

    Dim oSuper As LorneLor.DMFSuperPut
    oSuper = New LorneLor.DMFSuperPut
    oSuper.SetSettings(oSettings)
    ' The folder argument is the save address with the file name removed, using a case-sensitive
    ' match; for example ".../Docs/a.pdf" with sFilename "a.pdf" gives ".../Docs/". Every
    ' occurrence of the name in the address is removed.
    bBounceFile = oSuper.SuperPut(sServer, sSiteURL, sNewSavePath, sListName, xmlProperties, Replace(sSaveAddress, sFilename, "", , , vbBinaryCompare), sSaveAddress, server)
    ' SuperPut may change the settings during the upload, so they are copied back to the ByRef
    ' caller.
    oSettings = oSuper.GetSettings
    System.Windows.Forms.Application.DoEvents()

    'Return result
    If oSuper.Cancelled = True Then
      DMFUtilities.Trace.WriteError("EmailAttachSuperBounce" & vbNewLine &
                                 Err.Number & ControlChars.NewLine & Err.Description &
                                 vbNewLine & "BounceFile was cancelled by the user. '" &
                                 sNewSavePath & "' to '" & sSaveAddress & "'. ")
      EmailAttachSuperBounce = False
    ElseIf bBounceFile = True Then
      'sucessful
      EmailAttachSuperBounce = True
      DMFUtilities.Trace.WriteError("EmailAttachSuperBounce" & vbNewLine &
                                 Err.Number & ControlChars.NewLine & Err.Description &
                                 vbNewLine & "Bounce Successful. '" &
                                 sNewSavePath & "' to '" & sSaveAddress & "'.")
      Err.Clear()
      ' Err is cleared before and after the delete so a failure here stays out of the caller's
      ' error state.
      If System.IO.File.Exists(sNewSavePath) Then
        System.IO.File.Delete(sNewSavePath)
      End If
      Err.Clear()
    Else
      'try the DMFSuperPut error reason
      If oSuper.ErrorMessage <> "" Then
        DMFUtilities.Trace.WriteError("EmailAttachSuperBounce" & vbNewLine &
                                   Err.Number & ControlChars.NewLine & Err.Description &
                                   vbNewLine & "BounceFile was unable to upload '" &
                                   sNewSavePath & "' to '" & sSaveAddress & "'. " & oSuper.ErrorMessage)
      Else
        'general failure error result
        DMFUtilities.Trace.WriteError("EmailAttachSuperBounce" & vbNewLine &
                                   Err.Number & ControlChars.NewLine & Err.Description &
                                   vbNewLine & "BounceFile was unable to upload '" &
                                   sNewSavePath & "' to '" & sSaveAddress & "'. " &
                                   "This file may be in use, the folder may have been deleted or renamed, or this file type may be disallowed on this server's SharePoint allowed file types.")
      End If
      ' The message box appears on every failure that was not a cancellation, whichever trace
      ' branch ran above.
      MsgBox(
        oSettings.GetApplicationName & " was unable to upload '" & sNewSavePath & "' to '" & sSaveAddress & "/" & sFilename & "'." & vbNewLine &
        "This file may be in use, the folder may have been deleted or renamed, or this file type may be disallowed on this server's SharePoint allowed file types.",
          MsgBoxStyle.Exclamation,
          System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
      EmailAttachSuperBounce = False
    End If
    oSuper = Nothing

    '? --------------------------------------------------------------------------------------
    '? Exit Point
    '? --------------------------------------------------------------------------------------
  End Function

  ''' <summary>
  ''' Writes the attachment directly to the SharePoint address and calls itself with attemptNumber +
  ''' 1 after each failed save. It returns False once the count passes 3. A caller starting at 1
  ''' therefore gets three tries, and one starting at 0 gets four. Each failure is traced before the
  ''' retry.
  ''' </summary>
  Private Function SamForceAttachSharepointSave(
      ByRef sSaveAddress As String,
      ByRef attemptNumber As Short,
      ByRef oThisAttachment As Object) As Boolean
    '? --------------------------------------------------------------------------------------
    '? This routine saves the attachment directly to the SharePoint address, retrying on error.
    '? --------------------------------------------------------------------------------------
    On Error GoTo Catch_Exception
    If attemptNumber > 3 Then
      'Must be some other problem, not the temp drive locked.
      On Error Resume Next
      Err.Clear()
      Err.Clear()
      Return False
    End If
    'Save the file in sharepoint
    'Try the attachment object.
    oThisAttachment.SaveAsFile(sSaveAddress)
    Return True
Catch_Exception:
    'Error on save as file
    DMFUtilities.Trace.WriteError("SamForceAttachSharepointSave" & vbNewLine &
                               Err.Number & ControlChars.NewLine & Err.Description)
    Err.Clear()
    Return SamForceAttachSharepointSave(sSaveAddress, attemptNumber + 1, oThisAttachment)
  End Function

  ''' <summary>
  ''' Returns the Word editor for an inline response or for an Inspector using Word mail. Otherwise,
  ''' or when a COM exception occurs inside the Try, it returns Nothing.
  ''' </summary>
  Private Function TryGetWordEditorDocument(ByVal application As Microsoft.Office.Interop.Outlook.Application, ByVal mailItem As Object,
      ByVal isInline As Boolean) As Object
    'So far this cannot be unit tested because a com type cannot be declared in tests.
    'But this should help throttle back on errors against exchange.
    Dim window = application.ActiveInspector()
    Try
      ' An inline response skips the inspector checks entirely and reads its editor from the
      ' active Explorer.
      If isInline OrElse
          ((Not IsNothing(window)) AndAlso (window.EditorType = Microsoft.Office.Interop.Outlook.OlEditorType.olEditorWord) AndAlso window.IsWordMail) Then
        ' Mail window in editing mode
        Return If(isInline,
            mailItem.Application.ActiveExplorer.ActiveInlineResponseWordEditor,
            mailItem.Application.ActiveInspector.WordEditor)
      End If
    Catch ex As Exception
      DMFUtilities.Trace.WriteWarning(String.Format("COM exception occurred when trying to get WordEditor using Outlook inspector: {0}", ex.Message))
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' Finds the original file name of a SharePoint file item. It checks four field keys in a fixed
  ''' order, with and without the ows_ prefix, and the first match wins. When no key matches, or the
  ''' lookup throws, it falls back to item.FileName. A Nothing list item instead returns an empty
  ''' string.
  ''' </summary>
  Private Shared Function GetItemOriginalFileName(ByVal item As RallaVik.DMF.Types.SPFileItem) As String
    Try
      ' Blank item XML is converted from the item itself; otherwise the list item is rebuilt from
      ' the stored XML.
      Dim listItem = If(String.IsNullOrWhiteSpace(item.ItemXML.OuterXml),
          item.ToMiveRenListItem,
          RallaVik.SharePoint.Types.miveRenListItem.CreateFromXML(item.ItemXML))
      If listItem Is Nothing Then
        DMFUtilities.Trace.WriteWarning("listItem is Nothing. Cannot find OriginalFileName")
        Return String.Empty
      End If
      If listItem.Values.ContainsKey("ows_Original_x0020_FileName") Then
        Return listItem.Values("ows_Original_x0020_FileName")
      End If
      If listItem.Values.ContainsKey("Original_x0020_FileName") Then
        Return listItem.Values("Original_x0020_FileName")
      End If
      If listItem.Values.ContainsKey("ows_mvOriginal_x0020_FileName") Then
        Return listItem.Values("ows_mvOriginal_x0020_FileName")
      End If
      If listItem.Values.ContainsKey("mvOriginal_x0020_FileName") Then
        Return listItem.Values("mvOriginal_x0020_FileName")
      End If
      Return item.FileName
    Catch ex As Exception
      Return item.FileName
    End Try
  End Function

  ''' <summary>
  ''' Gets the Word application behind the inline or inspector editor and asks DmfWordManager to
  ''' insert a picture. The Using block disposes the manager even if the insert fails. Any exception
  ''' is traced and not rethrown.
  ''' </summary>
  Public Sub InsertPicture2007(ByRef mailItem As Object, isInlineResponse As Boolean)
    Try
      Dim app As Object = Nothing
      If isInlineResponse Then
        app = mailItem.Application.ActiveExplorer.ActiveInlineResponseWordEditor.application
      Else
        app = mailItem.Application.ActiveInspector.WordEditor.application
      End If

      Using wordMgr As New DmfWordManager(app)
        wordMgr.InsertPicture()
      End Using
    Catch ex As Exception
      DMFUtilities.Trace.WriteError(String.Format("COM exception occurred when trying to get WordEditor application using Outlook inspector: {0}", ex.Message))
    End Try
  End Sub

  ''' <summary>
  ''' Makes up to eleven send attempts (cnt 0 to 10) and returns True on the first one that leaves
  ''' Err clear. The error code handled below shows a message and stops at once. Any other error is
  ''' traced, followed by SystemSleep(50) and another try. If every attempt fails, the result is
  ''' False.
  ''' </summary>
  Public Function RobustEmailSendItem(ByRef oEmail As Object) As Boolean
    '? --------------------------------------------------------------------------------------
    '? This is a Redemption based function that prevents the display of object model guard
    '? warning when an attempt is made to send an email via automation.
    '?
    '? Requires: An email object
    '?
    '? Returns: Success / Failure status as a boolean value
    '? --------------------------------------------------------------------------------------
    On Error Resume Next
    System.Windows.Forms.Application.DoEvents()
    System.Windows.Forms.Application.DoEvents()
    DMFUtilities.Trace.WriteInformation("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "START FUNCTION --> Email Subject:" & oEmail.Subject)
    System.Windows.Forms.Application.DoEvents()
    Dim cnt As Short
    For cnt = 0 To 10
      Dim oDMFSafeMailItem As Object
      ' An empty registry name skips object creation, leaving the variable Nothing so the plain
      ' Send path runs.
      If DMFUtilities.DMFRegistryInterface.DMFPlus_RedemptionDLLName <> "" Then
        DMFUtilities.Trace.WriteError("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "Attempting to create '" & DMFUtilities.DMFRegistryInterface.DMFPlus_RedemptionDLLName & ".SafeMailItem' object")
        oDMFSafeMailItem = CreateObject(DMFUtilities.DMFRegistryInterface.DMFPlus_RedemptionDLLName & ".SafeMailItem")
      End If
      If oDMFSafeMailItem Is Nothing Then
        DMFUtilities.Trace.WriteError("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "No redemption detected.")
        ' Clearing here discards any error raised by a failed CreateObject, so only the outcome of
        ' oEmail.Send decides whether this attempt counts as failed.
        Err.Clear()
        oEmail.Send()
        System.Windows.Forms.Application.DoEvents()
      Else
        DMFUtilities.Trace.WriteError("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "Redemption detected.")
        ' The Outlook item is handed to the safe mail item, which then performs the send itself.
        oDMFSafeMailItem.Item = oEmail
        System.Windows.Forms.Application.DoEvents()
        DMFUtilities.Trace.WriteError("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "Redemption email item set.")
        oDMFSafeMailItem.Send()
        System.Windows.Forms.Application.DoEvents()
        DMFUtilities.Trace.WriteError("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "Redemption email item sent.")
        oDMFSafeMailItem = Nothing
        System.Windows.Forms.Application.DoEvents()
        DMFUtilities.Trace.WriteError("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "Redemption item sent.")
      End If
      System.Windows.Forms.Application.DoEvents()
      ' The error test runs after both send paths, so failures from either route share the same
      ' retry and exit handling.
      If Err.Number <> 0 Then
        '-2147467259 An SMTP address is required if display
        'name and e-mail address value are unknown.
        If Err.Number = -2147467259 Then
          'Return gracefully and give a warning.
          MsgBox(
            DMFUtilities.DMFLanguageCentre.P237_NoNameInToCcOrBcc,
            MsgBoxStyle.Exclamation,
            System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
          RobustEmailSendItem = False
          DMFUtilities.Trace.WriteInformation("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "END FUNCTION")
          Exit Function
        Else
          DMFUtilities.Trace.WriteInformation("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "ATTEMPT " & CStr(cnt))
          oWindowsUtils.SystemSleep(50)
          Err.Clear()
        End If
      Else
        RobustEmailSendItem = True
        DMFUtilities.Trace.WriteInformation("RobustEmailSendItem" & vbNewLine &
             Err.Number & ControlChars.NewLine & Err.Description &
             vbNewLine & "END FUNCTION")
        Exit Function
      End If
    Next cnt
    RobustEmailSendItem = False
  End Function

  ''' <summary>
  ''' Renders the eight bytes of a Double as sixteen hex digits. The most significant byte comes
  ''' first, so 1.0 gives "3FF0000000000000".
  ''' </summary>
  Public Shared Function HexDouble(ByRef BigNumber As Double) As String
Dim b() As Byte ' Byte array to hold the double.

' Copy the bytes from the double to the array.
    ReDim b(Len(BigNumber) - 1)
    ' Copies the raw in-memory bytes of the value, which are stored least significant byte first.
    CopyMemory(b(0), BigNumber, Len(BigNumber))

' Convert each byte to hex, and add it to a string.
    Dim i1 As Integer
    HexDouble = Space(Len(BigNumber) * 2)
    For i1 = 0 To Len(BigNumber) - 1
      ' Byte i1 goes at 1-based position 15 - 2*i1. Byte 0 therefore fills the last two characters
      ' and byte 7 the first two, reversing the memory order into most-significant-first text.
      Mid(HexDouble, Len(HexDouble) - i1 * 2 - 1, 2) = _
          Right("0" & Hex(b(i1)), 2)
    Next i1

    '? --------------------------------------------------------------------------------------
  End Function

  ''' <summary>
  ''' Concatenates the character code of each character as hex, so "AB" becomes "4142". Codes below
  ''' 16 are padded to two digits, and wider codes are appended at full width. An empty input never
  ''' assigns temp, so the result is Nothing.
  ''' </summary>
  Public Shared Function StringToHex(ByRef str_Renamed As String) As String
Dim i1 As Integer
Dim strHex As String
Dim temp As String
Dim ch As String
Dim iLen As Integer

iLen = Len(str_Renamed)

For i1 = 1 To iLen
  ch = Mid(str_Renamed, i1, 1)
  strHex = Hex(Asc(ch))
  If Len(strHex) = 1 Then strHex = "0" & strHex
  temp = temp & strHex
Next

StringToHex = temp
End Function

''' <summary>
''' Reads XML that was stored as an Outlook folder's description text. It returns the parsed
''' document, or Nothing when the description is blank, unreadable or not valid XML. Load failures
''' are traced together with the folder name and the raw text.
''' </summary>
Public Function GetOutlookFavFolderXMLInfo(
    ByRef oFolder As Object) As Xml.XmlDocument
    '? --------------------------------------------------------------------------------------
    '? This routine reads the folder information XML stored in the description of an
    '? Outlook folder.
    '?
    '? Called For:
    '? Module-level function
    '?
    '? Requires:
    '? oFolder             Object           Outlook Folder Object
    '?
    '? Returns:
    '? GetOutlookFavFolderXMLInfo  ... XmlDocument  ... XML of properties, or Nothing
    '? --------------------------------------------------------------------------------------
    On Error Resume Next
    Dim szInfo As String
    szInfo = Trim(oFolder.Description)
    ' Clearing here turns a failed Description read into an empty string, which then returns
    ' Nothing instead of being reported as a load error.
    Err.Clear()
    If szInfo = "" Then
      GetOutlookFavFolderXMLInfo = Nothing
      Exit Function
    End If
    Dim oXMLDoc As Xml.XmlDocument
    Err.Clear()
    oXMLDoc = New Xml.XmlDocument
    ' With no resolver set, LoadXml does not fetch external DTDs or entities referenced by the
    ' description text.
    oXMLDoc.XmlResolver = Nothing
    oXMLDoc.LoadXml(szInfo)
    ' Errors are ignored in this routine, so a parse failure is detected only through Err.Number
    ' after LoadXml.
    If Err.Number <> 0 Then
      GetOutlookFavFolderXMLInfo = Nothing
        DMFUtilities.Trace.WriteError("GetOutlookFavFolderXMLInfo" & vbNewLine &
               Err.Number & ControlChars.NewLine & Err.Description & vbNewLine &
               "Folder information XML failed to load for '" & oFolder.Name & "'. XML:" & vbNewLine & szInfo)
      Exit Function
    Else
      GetOutlookFavFolderXMLInfo = oXMLDoc
    End If
    '? --------------------------------------------------------------------------------------
    '? Exit Point
    '? --------------------------------------------------------------------------------------
  End Function

End Class
