' Inserts each selected document-library file into an Outlook mail item, either as a hyperlink in
' the body or as an attachment. In link mode it builds a URL from the document ID redirect page, a
' matching version URL or the file path, optionally adding a farm ID and converting it to a
' protocol-handler URI. It then adds the link through the mail's Word editor, or splices it into
' HTMLBody when no editor document is returned. In attachment mode it builds a display name from
' the naming-format and original-file-name settings and passes it to InsertAttachmentVersionAsync.
' If that fails, it attaches a downloaded temporary copy, and any per-item failure leads to one
' error box after the loop.
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Xml
Imports Aspose.Email
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.SharePoint.Types
Imports RallaVik.DMF
Imports LorneLor
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports TaskDialogInterop
Imports DMFUtilities
Imports System.IO
Imports System.Drawing

Partial Public Class clsOutlook

#Region "All Routines"

#Region "Public Routines"

    ''' <summary>
    ''' The same settings object that was passed in is returned on every path, including a null list
    ''' and swallowed errors. insertversion is matched as an exact string against each version's
    ''' Number, so an empty value normally selects no specific version.
    ''' </summary>
    Public Async Function InsertMultiAttachmentsIntoEmailWithFullDetails(selectedListItems As List(Of FileListItem), oThisEmail As Object, isInlineResponse As Boolean, blnInsertLink As Boolean, oSettings As RallaVikSettings, Optional insertversion As String = "") As Task(Of RallaVikSettings)
        Try
            Dim blnAttachError As Boolean = False

            ' A null list returns at once without showing the error box, and an empty list simply
            ' skips the loop.
            If selectedListItems Is Nothing Then Return oSettings
            For Each listItem In selectedListItems
                ' Entries that are null, or whose actual item is not an SPFileItem, are skipped
                ' silently and do not count as errors.
                Dim item As SPFileItem = TryCast(listItem?.GetActualItem(), SPFileItem)
                If item Is Nothing Then Continue For
                Try
                    Dim htmlBodyContent As String = Nothing
                    Dim tempAttachLocation As String = String.Empty
                    Dim blnItemAttachError As Boolean = False
                    Dim tempEmailLocation As String
                    Dim strAttachFile As String
                    Dim strHyperlinkContent As String
                    ' The item is resolved a second time through its own GetActualItem. If that
                    ' result is not an SPFileItem, the cast throws and the per-item catch below
                    ' flags an attachment error.
                    item = CType(item.GetActualItem(), SPFileItem)
                    '2016/01/25
                    Dim originalDisplayname As String = CType(item, FileListItem).FileName
                    Dim filePath As String = CType(item, FileListItem).FullFilePath

                    Try
                        InStr(1, oThisEmail.HTMLBody, "<BODY>" & vbCrLf & "<DIV dir=ltr align=left>&nbsp;</DIV>", vbTextCompare)
                    Catch Ex As Exception

                    End Try

                    ' A stored document ID is preferred. Otherwise the service is queried by
                    ' container and file path, and the value may stay empty, which turns off every
                    ' ID-based branch below.
                    Dim documentId As String = String.Empty
                    If Not String.IsNullOrEmpty(item.DocumentId) Then
                        documentId = item.DocumentId
                    Else
                        documentId = UdnServiceClient.GetDocumentID(CType(item, FileListItem).ContainerPath, filePath)
                    End If

                    ' The bracketed form is used as a suffix after links and names, for example an
                    ' ID of X1 gives "[X1]". It stays empty unless the setting is on and an ID
                    ' exists.
                    Dim docIdStr As String = String.Empty
                    If DMFSettings.Current.InsertDocIDWithURL.Value AndAlso Not String.IsNullOrEmpty(documentId) Then
                        docIdStr = "[" & documentId & "]"
                    End If

                    'FB 14627 - BEGIN

                    If blnInsertLink Then
                        Dim Comperator As String

                        Dim FirstPos As Long
                        Dim LastPos As Long
                        ' This copies the opening body tag with its attributes. For example, an
                        ' HTMLBody of "<html><body lang=EN><p>" gives FirstPos at "<body", LastPos
                        ' at the next ">", and a result of "<body lang=EN>". If anything here
                        ' fails, the plain Body is used instead and htmlBodyContent stays Nothing.
                        Try
                            Comperator = oThisEmail.HTMLBody
                            FirstPos = InStr(1, UCase(Comperator), "<BODY", vbTextCompare)
                            LastPos = InStr(CInt(FirstPos), UCase(Comperator), ">", vbTextCompare)
                            htmlBodyContent = Mid(Comperator, FirstPos, LastPos - FirstPos + 1)
                        Catch
                            Comperator = oThisEmail.Body
                        End Try

                        Dim strProtocolIdentifier As String = String.Empty
                        Dim useProtocolHandler As Boolean = DMFSettings.Current.UseProtocolHandlerForLinks.Value
                        ' A farm ID is only added when both settings are on. When the stored
                        ' FarmId is empty, the local service is asked to set it and the server
                        ' collection is saved, and then FarmId is read again to build
                        ' "?farmid=<guid>".
                        If useProtocolHandler AndAlso DMFSettings.Current.EnableFarmIdForProtocolHandler.Value Then
                            If ServerCollection.Current(CType(item, FileListItem).WebAppURL).FarmId = Guid.Empty Then
                                Dim farmId As Guid = Guid.Empty
                                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(channel As ILocalDMFServiceNoCallBack) channel.SetCurrentFarmId(item, farmId))
                                ServerCollection.Current.Save()
                            End If
                            strProtocolIdentifier = "?farmid=" & ServerCollection.Current(CType(item, FileListItem).WebAppURL).FarmId.ToString()
                        End If

                        ' The retriever is bound to the item's server and site, and it is used
                        ' here only to list the file's versions.
                        Dim o365Util As DMFFileInfoRetriever = New DMFFileInfoRetriever(ServerCollection.Current(CType(item, FileListItem).WebAppURL), CType(item, FileListItem).SitePath)
                        o365Util.sitePath = CType(item, FileListItem).SitePath

                        Dim attachmentNewPath As String = String.Empty
                        ' we do not want to do this for folders
                        Dim orderedVersions As List(Of miveRenFileVersion) = Nothing
                        ' Folders and document sets skip the version lookup, so attachmentNewPath
                        ' stays empty and their link falls back to the item path.
                        If Not item.IsDocSet AndAlso Not item.IsFolder Then
                            ' retrieve the file properties to use, colUriAndVersions.volist
                            Dim uri = UrlUtility.CreateUri(CType(item, FileListItem).FullFilePath)
                            Dim collVersions As miveRenFileVersions = o365Util.getFileVersions(uri, item.ListID, CType(item, FileListItem).UniqueID)
                            orderedVersions = collVersions.ToOrderedList()
                            ' The first version whose Number equals insertversion supplies its own
                            ' URL, and later duplicates are ignored.
                            For Each version In orderedVersions
                                If version.Number = insertversion Then
                                    attachmentNewPath = version.Uri.OriginalString
                                    Exit For
                                End If
                            Next
                        End If

                        Dim strDocIdstring As String = String.Empty
                        If documentId <> "" Then
                            strDocIdstring = docIdStr
                            '2017/04/13 changed to use filename (with extension) instead of full filepath.
                            If Not IsNothing(DMFSettings.Current.UseDocIdRedir) AndAlso DMFSettings.Current.UseDocIdRedir.Value AndAlso Not String.IsNullOrEmpty(documentId) Then
                                strHyperlinkContent = String.Format("{0}/_layouts/DocIdRedir.aspx?ID={1}{2}", CType(item, FileListItem).SitePath.TrimEnd("/"c), documentId, If(String.IsNullOrEmpty(strProtocolIdentifier), String.Empty, "&" & strProtocolIdentifier.TrimStart("?"c)))
                                ' With the redirect URL, the visible anchor text is only the file
                                ' name. In the other branches it is the full version URL or file
                                ' path.
                                strAttachFile = CType(item, FileListItem).FileName
                            ElseIf Not String.IsNullOrEmpty(attachmentNewPath) Then
                                strHyperlinkContent = String.Format("{0}{1}", attachmentNewPath.CreateEncodedAbsoluteUri(), strProtocolIdentifier)
                                strAttachFile = attachmentNewPath
                            Else
                                strHyperlinkContent = String.Format("{0}{1}", filePath.CreateEncodedAbsoluteUri(), strProtocolIdentifier)
                                strAttachFile = filePath
                            End If
                        Else
                            If Not String.IsNullOrEmpty(attachmentNewPath) Then
                                strHyperlinkContent = String.Format("{0}{1}", attachmentNewPath.CreateEncodedAbsoluteUri(), strProtocolIdentifier)
                                strAttachFile = attachmentNewPath
                            Else
                                strHyperlinkContent = String.Format("{0}{1}", filePath.CreateEncodedAbsoluteUri(), strProtocolIdentifier)
                                strAttachFile = filePath
                            End If
                        End If

                        ' Protocol-handler conversion runs after the farm query is appended, so
                        ' the converted URI keeps it.
                        strHyperlinkContent = If(useProtocolHandler, UrlUtility.ConvertUrlToProtocolHandlerUri(strHyperlinkContent), strHyperlinkContent)
                        ' The result is the original body tag followed by the anchor, the
                        ' bracketed ID and a line break. It is used only in the HTMLBody fallback,
                        ' where it replaces the body tag so the link lands at the top of the body.
                        Dim fileHtmlContent As String = String.Format("{0}<a href={1}{2}{3}>{4}</a>{5}<br/>", htmlBodyContent, Chr(34), strHyperlinkContent, Chr(34), strAttachFile, strDocIdstring)

                        Dim wordApp As Microsoft.Office.Interop.Outlook._Application = oThisEmail.Application
                        ' When a Word editor document is returned, the link goes in at the user's
                        ' current selection. Otherwise the HTML string branch further down is
                        ' used.
                        Dim eDoc As Object = TryGetWordEditorDocument(wordApp, oThisEmail, isInlineResponse)

                        If eDoc IsNot Nothing Then
                            Dim outApp As Microsoft.Office.Interop.Outlook._Application = wordApp
                            Dim outookSession As Microsoft.Office.Interop.Outlook.NameSpace = outApp.Session

                            ' The Selection of the editor's first window is the insertion point,
                            ' and it is moved past each link so later items follow it.
                            Dim tempWinDoc As Object = eDoc.Windows(1)
                            Dim myRange As Object = tempWinDoc.Selection
                            Try
                                Dim HyperLink As Microsoft.Office.Interop.Word.Hyperlink
                                HyperLink = Nothing

                                ' Type.Missing fills the optional SubAddress, ScreenTip,
                                ' TextToDisplay and Target arguments of Word's Hyperlinks.Add, so
                                ' the link shows its address until TextToDisplay is set below.
                                Dim anchor = System.Type.Missing

                                Dim emailFileNameWithoutVer As String = Path.GetFileNameWithoutExtension(CType(item, FileListItem).FileName)
                                Dim emailFileExtension As String = Path.GetExtension(CType(item, FileListItem).FileName)
                                Dim hyperlinkAddress As String
                                Dim linkAddress As String

                                ' The Word path builds its own address. The redirect URL is
                                ' converted to a protocol-handler URI but is not encoded. A path
                                ' or version URL is converted first and then passed through
                                ' CreateEncodedAbsoluteUri, which is the reverse of the order used
                                ' for the HTML string.
                                If Not IsNothing(DMFSettings.Current.UseDocIdRedir) AndAlso DMFSettings.Current.UseDocIdRedir.Value AndAlso Not String.IsNullOrEmpty(documentId) Then
                                    hyperlinkAddress = String.Format("{0}/_layouts/DocIdRedir.aspx?ID={1}", CType(item, FileListItem).SitePath.TrimEnd("/"c), documentId)
                                    hyperlinkAddress &= If(Not String.IsNullOrEmpty(strProtocolIdentifier), String.Format("&{0}", strProtocolIdentifier.TrimStart("?"c)), String.Empty)
                                    hyperlinkAddress = If(useProtocolHandler, UrlUtility.ConvertUrlToProtocolHandlerUri(hyperlinkAddress), hyperlinkAddress)
                                    linkAddress = hyperlinkAddress
                                Else
                                    hyperlinkAddress = If(String.IsNullOrEmpty(attachmentNewPath), String.Format("{0}{1}", filePath, strProtocolIdentifier), String.Format("{0}{1}", attachmentNewPath, strProtocolIdentifier))
                                    hyperlinkAddress = If(useProtocolHandler, UrlUtility.ConvertUrlToProtocolHandlerUri(hyperlinkAddress), hyperlinkAddress)
                                    linkAddress = hyperlinkAddress.CreateEncodedAbsoluteUri()
                                End If
                                HyperLink = eDoc.Hyperlinks.Add(myRange.Range, linkAddress, anchor, anchor, anchor, anchor)

                                ' Without this setting, the link text stays as the raw address.
                                If DMFSettings.Current.UseDisplayTextForInsertLink.Value Then
                                    Try
                                        ' The original-name sources are tried in order: the
                                        ' Original_x0020_FileName field, then
                                        ' mvOriginal_x0020_FileName, then GetItemOriginalFileName.
                                        ' Invalid attachment characters are stripped, and the base
                                        ' name is updated to match. The extension still comes from
                                        ' the item's stored file name.
                                        If DMFSettings.Current.UseOriginalFileNameForInsertAttachment.Value Then
                                            If item.Values.ContainsKey("Original_x0020_FileName") AndAlso Not String.IsNullOrEmpty(item.Values("Original_x0020_FileName")) Then
                                                originalDisplayname = DMFStringProcessing.RemoveInvalidAttachmentCharacters(item.Values("Original_x0020_FileName"))
                                                emailFileNameWithoutVer = Path.GetFileNameWithoutExtension(originalDisplayname)
                                            ElseIf item.Values.ContainsKey("mvOriginal_x0020_FileName") AndAlso Not String.IsNullOrEmpty(item.Values("mvOriginal_x0020_FileName")) Then
                                                originalDisplayname = DMFStringProcessing.RemoveInvalidAttachmentCharacters(item.Values("mvOriginal_x0020_FileName"))
                                                emailFileNameWithoutVer = Path.GetFileNameWithoutExtension(originalDisplayname)
                                            Else
                                                originalDisplayname = DMFStringProcessing.RemoveInvalidAttachmentCharacters(clsOutlook.GetItemOriginalFileName(item))
                                                emailFileNameWithoutVer = Path.GetFileNameWithoutExtension(originalDisplayname)
                                            End If
                                        End If
                                        ' The format tokens are applied here. For example, with a
                                        ' name of Report.docx and version 2.0,
                                        ' "[filename]_v[version][msg]" gives "Report_v2.0.docx",
                                        ' while "[filename]_v[version]" gives "Report.docx_v2.0".
                                        ' A format with no tokens, such as "_final", is wrapped to
                                        ' give "Report_final.docx".
                                        Dim displayToFormat As String = DMFSettings.Current.OutlookInsertInfoToAttachmentFileName.Value
                                        If displayToFormat <> String.Empty Then 'If there is a format to use, apply it
                                            'Fix if versions haven't been loaded yet.
                                            Dim versionText As String = insertversion
                                            ' When no version was requested, the first entry of
                                            ' the ordered list fills [version]. That list only
                                            ' exists for plain files, and only when the item
                                            ' reports versions.
                                            If Not IsNothing(orderedVersions) AndAlso orderedVersions.Count > 0 AndAlso String.IsNullOrEmpty(versionText) AndAlso Not IsNothing(item) AndAlso item.HasVersions Then
                                                versionText = orderedVersions(0).Number
                                            End If

                                            displayToFormat = displayToFormat.Replace("[version]", versionText)
                                            displayToFormat = displayToFormat.Replace("[docid]", documentId)
                                            If displayToFormat.Contains("[filename]") Then
                                                If displayToFormat.Contains("[msg]") Then
                                                    displayToFormat = displayToFormat.Replace("[filename]", emailFileNameWithoutVer)
                                                    displayToFormat = displayToFormat.Replace("[msg]", emailFileExtension)
                                                Else
                                                    displayToFormat = displayToFormat.Replace("[filename]", originalDisplayname)
                                                End If
                                            ElseIf displayToFormat.Contains("[msg]") Then
                                                displayToFormat = displayToFormat.Replace("[msg]", originalDisplayname)
                                            Else
                                                displayToFormat = $"{emailFileNameWithoutVer}{displayToFormat}{emailFileExtension}"
                                            End If
                                            'Display the chosen format to preview Insert Link's appearance in e-mail.
                                            originalDisplayname = displayToFormat
                                        ElseIf Not IsNothing(DMFSettings.Current.UseDocIdRedir) AndAlso DMFSettings.Current.UseDocIdRedir.Value AndAlso Not String.IsNullOrEmpty(documentId) Then
                                            displayToFormat = docIdStr.Trim()
                                            originalDisplayname = $"{emailFileNameWithoutVer}{displayToFormat}{emailFileExtension}"
                                        End If
                                    Catch ex As Exception
                                        Trace.WriteError("Unable to format Display Text for Insert Link" & ex.ToString)
                                        ' Any failure while building the name falls back to the
                                        ' stored file name, so the link still gets text.
                                        originalDisplayname = CType(item, FileListItem).FileName
                                    End Try
                                    HyperLink.TextToDisplay = originalDisplayname
                                End If
                                ' Collapse(0) moves the selection to the end of the new link
                                ' (wdCollapseEnd), and insertbreak(6) adds a Word line break
                                ' (wdLineBreak) so the next link starts on a new line.
                                myRange.Collapse(0)
                                myRange.insertbreak(6)
                            Catch ex As Exception
                                ' Errors whose message contains "range is not" are ignored. Any
                                ' other error is rethrown with only its message and reaches the
                                ' per-item catch, which flags the attachment error.
                                If Not ex.Message.Contains("range is not") Then
                                    Throw New Exception(ex.Message)
                                End If
                            End Try
                            Try
                                ' A single selected item gets a second line break, which leaves a
                                ' blank line after the link. With several items there is one break
                                ' per link, so the links stack directly. A failure here is only
                                ' logged.
                                If selectedListItems.Count <= 1 Then
                                    myRange.insertbreak(6)
                                End If
                            Catch ex As Exception
                                Trace.WriteError("InsertMultiAttachmentsIntoEmailWithFullDetails - Could not a breaks to plain text emails.")
                            End Try
                            wordApp = Nothing
                        Else
                            Dim sTempBody As String
                            sTempBody = Comperator
                            ' Every occurrence of the body tag is replaced, with a binary
                            ' comparison. If nothing changes, which includes the plain-Body
                            ' fallback, an error is logged but the body is still written back.
                            Comperator = Replace(Comperator, htmlBodyContent, fileHtmlContent, 1, -1, CompareMethod.Binary)
                            If (Comperator = sTempBody) Then
                                Trace.WriteError("InsertMultiAttachmentsIntoEmailWithFullDetails - " & Err.Number & Err.Description & " - " & "Unable to insert the SharePoint Attach link content into this email.")
                            End If
                            oThisEmail.HTMLBody = Comperator
                        End If
                        'FB 14627 - END
                    Else
                        Try
                            ' In attachment mode this format setting controls the attachment's
                            ' display name, using the same tokens as the link text.
                            Dim displayNameInfo As String = DMFSettings.Current.OutlookInsertInfoToAttachmentFileName.Value
                            Dim emailFileNameWithoutVer As String = Path.GetFileNameWithoutExtension(CType(item, FileListItem).FileName)
                            Dim emailFileExtension As String = Path.GetExtension(CType(item, FileListItem).FileName)
                            ' Failures while reading the original name only log a warning, and the
                            ' stored file name stays in use.
                            If DMFSettings.Current.UseOriginalFileNameForInsertAttachment.Value Then
                                Try
                                    If item.Values.ContainsKey("Original_x0020_FileName") AndAlso Not String.IsNullOrEmpty(item.Values("Original_x0020_FileName")) Then
                                        originalDisplayname = DMFStringProcessing.RemoveInvalidAttachmentCharacters(item.Values("Original_x0020_FileName"))
                                        emailFileNameWithoutVer = Path.GetFileNameWithoutExtension(originalDisplayname)
                                    ElseIf item.Values.ContainsKey("mvOriginal_x0020_FileName") AndAlso Not String.IsNullOrEmpty(item.Values("mvOriginal_x0020_FileName")) Then
                                        originalDisplayname = DMFStringProcessing.RemoveInvalidAttachmentCharacters(item.Values("mvOriginal_x0020_FileName"))
                                        emailFileNameWithoutVer = Path.GetFileNameWithoutExtension(originalDisplayname)
                                    Else
                                        originalDisplayname = DMFStringProcessing.RemoveInvalidAttachmentCharacters(clsOutlook.GetItemOriginalFileName(item))
                                        emailFileNameWithoutVer = Path.GetFileNameWithoutExtension(originalDisplayname)
                                    End If
                                Catch
                                    Trace.WriteWarning("Unable to retrieve the Original_x0020_FileName field")
                                End Try
                            End If
                            'FB 2014/07/10
                            If Not String.IsNullOrEmpty(insertversion) Then
                                If Not String.IsNullOrEmpty(displayNameInfo) Then
                                    displayNameInfo = displayNameInfo.Replace("[version]", insertversion)
                                    displayNameInfo = displayNameInfo.Replace("[docid]", documentId)
                                    If displayNameInfo.Contains("[filename") Then
                                        If displayNameInfo.Contains("msg") Then
                                            displayNameInfo = displayNameInfo.Replace("[filename]", emailFileNameWithoutVer)
                                            displayNameInfo = displayNameInfo.Replace("[msg]", emailFileExtension)
                                        Else
                                            displayNameInfo = displayNameInfo.Replace("[filename]", originalDisplayname)
                                        End If
                                    ElseIf displayNameInfo.Contains("msg") Then
                                        displayNameInfo = displayNameInfo.Replace("[msg]", originalDisplayname)
                                    Else
                                        displayNameInfo = $"{emailFileNameWithoutVer}{displayNameInfo}{emailFileExtension}"
                                    End If
                                    originalDisplayname = displayNameInfo
                                End If

                                ' For SlimListItem entries, the version labels are reloaded before
                                ' Versions is read.
                                If TypeOf listItem Is SlimListItem Then
                                    item.ReloadVersionLabels()
                                End If


                                ' When only one version exists, an empty version is passed so the
                                ' current file is attached under the computed name.
                                If item.Versions.Count = 1 Then
                                    Await InsertAttachmentVersionAsync(oThisEmail, item, "", originalDisplayname)
                                Else
                                    Await InsertAttachmentVersionAsync(oThisEmail, item, insertversion, originalDisplayname)
                                End If
                            Else
                                Try
                                    If TypeOf item Is SPFileItem Then
                                        If Not String.IsNullOrEmpty(displayNameInfo) Then
                                            Dim versionText As String = String.Empty
                                            ' With no version requested, [version] takes the first
                                            ' entry of a freshly fetched ordered version list, or
                                            ' stays empty when the item has no versions.
                                            If item.HasVersions Then


                                                Dim o365Util As DMFFileInfoRetriever = New DMFFileInfoRetriever(ServerCollection.Current(CType(item, FileListItem).WebAppURL), CType(item, FileListItem).SitePath)
                                                o365Util.sitePath = CType(item, FileListItem).SitePath
                                                Dim uri = UrlUtility.CreateUri(CType(item, FileListItem).FullFilePath)
                                                Dim collVertions = o365Util.getFileVersions(uri, item.ListID, CType(item, FileListItem).UniqueID)
                                                Dim orderedVersions As List(Of miveRenFileVersion) = collVertions.ToOrderedList()
                                                If Not IsNothing(orderedVersions) AndAlso orderedVersions.Count > 0 Then
                                                    versionText = orderedVersions(0).Number
                                                End If
                                            End If

                                            displayNameInfo = displayNameInfo.Replace("[version]", versionText)
                                            displayNameInfo = displayNameInfo.Replace("[docid]", documentId)
                                            If displayNameInfo.Contains("[filename") Then
                                                If displayNameInfo.Contains("msg") Then
                                                    displayNameInfo = displayNameInfo.Replace("[filename]", emailFileNameWithoutVer)
                                                    displayNameInfo = displayNameInfo.Replace("[msg]", emailFileExtension)
                                                Else
                                                    displayNameInfo = displayNameInfo.Replace("[filename]", originalDisplayname)
                                                End If
                                            ElseIf displayNameInfo.Contains("msg") Then
                                                displayNameInfo = displayNameInfo.Replace("[msg]", originalDisplayname)
                                            Else
                                                displayNameInfo = $"{emailFileNameWithoutVer}{displayNameInfo}{emailFileExtension}"
                                            End If
                                            originalDisplayname = displayNameInfo
                                        End If
                                        ' If the name ends in an extension that differs from the
                                        ' file's own, compared without dots and case, the file
                                        ' extension is appended. For example, "Report.docx_v2.0"
                                        ' ends in ".0", so it becomes "Report.docx_v2.0.docx". A
                                        ' name with no extension at all is left unchanged.
                                        If Path.HasExtension(originalDisplayname) _
                                            AndAlso Not Path.GetExtension(originalDisplayname).Trim("."c).ToLowerInvariant().Equals(emailFileExtension.Trim("."c).ToLowerInvariant()) Then
                                            originalDisplayname = originalDisplayname & "." & emailFileExtension.Trim("."c)
                                        End If
                                        ' An empty version attaches the current file with the
                                        ' computed display name.
                                        Await InsertAttachmentVersionAsync(oThisEmail, item, "", originalDisplayname)
                                    Else
                                        Dim attachFailed As Boolean = False
                                        Try
                                            oThisEmail.Attachments.Add(filePath)
                                        Catch
                                            attachFailed = True
                                        End Try

                                        If attachFailed = True Then
                                            Dim sCloudConnector As New DMFServiceClient(CType(item, FileListItem).RootServerURL, ServerCollection.Current(CType(item, FileListItem).WebAppURL))
                                            tempEmailLocation = FileHelper.TempDownloadDirectory()
                                            Await sCloudConnector.DownloadFile(filePath, Path.Combine(tempEmailLocation, CType(item, FileListItem).FileName), Guid.Empty)
                                            oThisEmail.Attachments.Add(Path.Combine(tempEmailLocation, CType(item, FileListItem).FileName))
                                        End If
                                    End If

                                Catch ex As Exception
                                    Trace.WriteError(ex.ToString())
                                    ' A failure flags this item for the temporary-copy fallback
                                    ' below rather than stopping the loop.
                                    blnItemAttachError = True
                                End Try
                            End If
                        Catch ex As Exception
                            ' Errors outside the inner handlers also send the item to the
                            ' fallback. tempAttachLocation is still empty when this message is
                            ' written.
                            Trace.WriteError($"InsertMultiAttachmentsIntoEmailWithFullDetails{Environment.NewLine}{Err.Number}{Environment.NewLine}{Err.Description}{Environment.NewLine}Unable to attach the file directly, trying local attachment method.'{tempAttachLocation}'.")
                            blnItemAttachError = True
                        End Try

                        ' The flag is reset, and a local temporary copy is fetched using the
                        ' settings, path, display name, list ID and server. An empty result means
                        ' no copy was made and the item is counted as failed.
                        If blnItemAttachError Then
                            blnItemAttachError = False


                            tempAttachLocation = Await oOfficeHelper.GetAttachmentTempLocation(oSettings, filePath, originalDisplayname, item.ListID, ServerCollection.Current(CType(item, FileListItem).WebAppURL))

                            '' attach the local file
                            If tempAttachLocation <> "" Then
                                ' we should rename the attachment here is the display name should be the original file name if
                                ' it is stored in the settings.
                                If DMFSettings.Current.UseOriginalFileNameForInsertAttachment.Value Then
                                    ' The same three original-name sources are used here as above,
                                    ' but the raw field value is taken before any character
                                    ' cleanup.
                                    Dim originalLeafRef As String = String.Empty
                                    If item.Values.ContainsKey("Original_x0020_FileName") AndAlso Not String.IsNullOrEmpty(item.Values("Original_x0020_FileName")) Then
                                        originalLeafRef = item.Values("Original_x0020_FileName")
                                    ElseIf item.Values.ContainsKey("mvOriginal_x0020_FileName") AndAlso Not String.IsNullOrEmpty(item.Values("mvOriginal_x0020_FileName")) Then
                                        originalLeafRef = item.Values("mvOriginal_x0020_FileName")
                                    Else
                                        originalLeafRef = clsOutlook.GetItemOriginalFileName(item)
                                    End If
                                    ' A .msg file is attached from the downloaded copy with
                                    ' originalLeafRef as its display name (the fourth argument
                                    ' of Attachments.Add). It is not renamed on disk.
                                    If Path.GetExtension(filePath).Trim("."c).ToLowerInvariant() = "msg" Then
                                        Dim attachmentObject As Object = oThisEmail.Attachments
                                        attachmentObject.Add(tempAttachLocation, Outlook.OlAttachmentType.olByValue, Type.Missing, originalLeafRef)
                                    Else
                                        ' Other file types are cleaned for the target server and
                                        ' then copied into the download directory under that name,
                                        ' so the attachment appears as, for example, "Report.docx"
                                        ' instead of the temporary file name.
                                        originalLeafRef = DMFUtilities.DMFStringProcessing.RemoveInvalidCharacters(originalLeafRef, ServerCollection.Current(CType(item, FileListItem).WebAppURL), True)
                                        Dim tempEmailLocationPath As String = FileHelper.TempDownloadDirectory()
                                        Dim attachFileInfo As FileInfo = New FileInfo(Path.Combine(tempEmailLocationPath, originalLeafRef))
                                        ' if the file were being renamed to itself do not delete the source file.
                                        If attachFileInfo.FullName = filePath Then
                                            Dim attachmentObject As Object = oThisEmail.Attachments
                                            attachmentObject.Add(filePath)
                                        Else
                                            ' An existing copy with the same name has its
                                            ' read-only flag cleared and is then deleted, because
                                            ' File.Copy without overwrite would otherwise fail.
                                            If attachFileInfo.Exists() Then
                                                If attachFileInfo.IsReadOnly Then
                                                    attachFileInfo.IsReadOnly = False
                                                End If
                                                attachFileInfo.Delete()
                                            End If

                                            File.Copy(tempAttachLocation, attachFileInfo.FullName)
                                            ' The renamed copy stays in the download directory,
                                            ' and only the downloaded file is removed below.
                                            oThisEmail.Attachments.Add(attachFileInfo.FullName)
                                        End If
                                    End If
                                Else
                                    ' When original names are off, the downloaded copy is attached
                                    ' under its own name.
                                    Dim attachmentObject As Object = oThisEmail.Attachments
                                    attachmentObject.Add(tempAttachLocation)
                                End If


                                ' Once the file has been added to the mail item, the downloaded
                                ' temporary file is deleted.
                                If File.Exists(tempAttachLocation) Then
                                    File.Delete(tempAttachLocation)
                                End If
                            Else
                                ' When no temporary copy could be produced, the item is flagged so
                                ' the summary error box is shown.
                                blnAttachError = True
                                Trace.WriteError($"InsertMultiAttachmentsIntoEmailWithFullDetails{Environment.NewLine}{Err.Number}{Environment.NewLine}{Err.Description}{Environment.NewLine}Unable to attach the file '{tempAttachLocation}'.")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any per-item exception flags the error and moves on to the next file, so one
                    ' failure does not block the rest.
                    blnAttachError = True
                    Trace.WriteError($"InsertMultiAttachmentsIntoEmailWithFullDetails{Environment.NewLine}{Err.Number}{Environment.NewLine}{Err.Description}{Environment.NewLine}Unable to attach the file '{CType(item, FileListItem).FileName}'.")
                End Try
            Next
            ' At most one error box is shown, after all files have been processed.
            If blnAttachError Then
                DMFMessageBox.ShowError(DMFLanguageCentre._AttachmentError())
            End If
        Catch ex As Exception
            ' Unexpected failures outside the loop are only logged, and the caller still gets the
            ' settings back.
            Trace.WriteError($"InsertMultiAttachmentsIntoEmailWithFullDetails{Environment.NewLine}{0}{Environment.NewLine}{ex.Message}")
        End Try

        Return oSettings
    End Function

#End Region

#End Region

End Class
