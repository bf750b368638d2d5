' Lets the user pick attachments from a late-bound Outlook mail item, then turns the chosen ones
' into save data. GetSaveAttachmentsFileInput builds SaveAttachmentFileVM entries that carry each
' attachment's 1-based index, and every later step uses that index to fetch the live attachment
' again. From there the code either builds an XML item list for the save action, or saves each
' attachment to a temp folder and wraps it in a FileWithProperties. For .msg files, Aspose reads
' the saved message to add attachment count and name values. SetStandardOutlookSaveOptions edits
' the shared ActionXML save options that these saves rely on.
Option Explicit On
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Aspose.Email.Mapi
Imports RallaVik.DMF.FileOperations.ListFileUploader
Imports RallaVik.DMF.WPFExtensions.Windows
Imports RallaVik.DMF.WPFExtensions.Windows.Dialogs
Imports RallaVik.DMF.ServiceTypes
Imports LorneLor
Imports Microsoft.Office.Interop
Imports RallaVik.SharePoint.Types

Partial Public Class clsOutlook
    ''' <summary>
    ''' Returns Nothing when the item has no attachments, but returns an empty or partial list when
    ''' an exception escapes. Callers must handle both cases.
    ''' </summary>
    Private Shared Function GetSaveAttachmentsFileInput(ByRef oThisEmail As Object) As IList(Of SaveAttachmentFileVM)
        Dim results =
            New List(Of SaveAttachmentFileVM)()
        Try

            Dim iAttachmentCount As Integer = CInt(oThisEmail.Attachments.Count)
            If iAttachmentCount = 0 Then
                MsgBox(DMFUtilities.DMFLanguageCentre.P189_ThereWereNoAttachmentsToSave, vbInformation,
                       System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
                Return Nothing
            End If

            Dim iAttachmentIndex As Integer

            Dim attachmentsDialog = New SaveAttachmentsDialog()
            ' Outlook attachment collections are 1-based, so the loop runs from 1 to Count. The
            ' index stored in the dialog is the one CreateFileWithProperties later passes back to
            ' Attachments.Item.
            For iAttachmentIndex = 1 To iAttachmentCount

                Try
                    With oThisEmail.Attachments.Item(iAttachmentIndex)

                        ' Attachments whose FileName has no extension are never offered to the
                        ' user.
                        If Path.HasExtension(.FileName) Then
                            Dim att As Outlook.Attachment = oThisEmail.Attachments.Item(iAttachmentIndex)
                            If att IsNot Nothing Then
                                ' A missing property becomes an empty string, so the attachment is
                                ' kept. Only the value "4" skips it, which is the same test
                                ' GetValidMapiAttachmentName applies to attachments inside saved
                                ' .msg files.
                                Dim attachFlags = If(att.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x37140003")?.ToString(), String.Empty)
                                If attachFlags = "4" Then Continue For
                                Dim originalFilename As String = att.FileName
                                attachmentsDialog.Add(iAttachmentIndex, originalFilename)
                            End If
                        End If
                    End With
                Catch ex As Exception
                    ' Only this specific Outlook message is logged. Any other failure on one
                    ' attachment is swallowed, and the loop moves on to the next index.
                    If ex.Message.StartsWith("Outlook cannot perform this action on this type of attachment.") Then _
                        DMFUtilities.Trace.WriteWarning(oThisEmail.Subject & " - " & ex.ToString)
                End Try
            Next
            ' ShowDialog blocks until the user closes the dialog. GetSelected is read afterwards,
            ' and only then is the dialog closed.
            attachmentsDialog.ShowDialog()
            For Each thing In attachmentsDialog.GetSelected()
                results.Add(thing)
            Next
            attachmentsDialog.Close()

        Catch ex As Exception
            DMFUtilities.Trace.WriteError(
                $"An exception occured selecting attachments to save. Expcetion:{ex}")
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Builds
    ''' &lt;items&gt;&lt;item&gt;&lt;title/&gt;&lt;itemindex/&gt;&lt;filename/&gt;&lt;originalfilename/&gt;&lt;props/&gt;&lt;/item&gt;...&lt;/items&gt;,
    ''' with one item per selected attachment whose cleaned name fits in 128 characters. Rejected
    ''' names go into an "errors" attribute on the root instead.
    ''' </summary>
    Private Function CollectEmailAttachmentsSaveItemInfo(ByRef oThisEmail As Object,
                                                         ByVal selectedAttachments As IList(Of SaveAttachmentFileVM),
                                                         ByRef oSettings As RallaVikSettings,
                                                         ByVal server As Server) As XmlDocument
        ' Any failing statement is skipped rather than thrown, so an item can end up with some
        ' child nodes missing. Err.Clear at the end of each pass stops an error from one
        ' attachment carrying over to the next.
        On Error Resume Next

        Dim sErrors As String = Nothing

        Dim xmlResultDoc As New XmlDocument

        Dim xmlRootNode As XmlNode = xmlResultDoc.CreateNode(XmlNodeType.Element, "", "items", "")
        xmlResultDoc.AppendChild(xmlRootNode)
        For Each attachment In selectedAttachments


            Dim strFileName As String = attachment.RenamedFilenameAndExtension

            ' Cleaning happens before the length check. For example, a 130-character name that
            ' drops to 127 characters after invalid characters and edge dots are removed is
            ' accepted.
            strFileName = DMFUtilities.DMFStringProcessing.RemoveInvalidCharacters(strFileName, server, True)
            strFileName = DMFUtilities.DMFStringProcessing.TrimDotsFromStartAndEndOfFileName(strFileName)

            ' An over-long name gets no item node at all. Its message is added to sErrors, one
            ' line per rejected file.
            If Len(strFileName) > 128 Then
                sErrors &= "*Item '" & strFileName & "' was not saved because the filename '" & strFileName &
                           "' exceeds 128 characters (current name length:" & Len(strFileName) &
                           "). Please adjust your system email filename format." & vbNewLine
            Else
                Application.DoEvents()
                ' The email's property XML is rebuilt for every accepted attachment. Its first
                ' child's inner XML is copied into that item's props node.
                Dim xmlEmailInfo = CreateFormattedOutlookXMLExtra(oThisEmail,
                                                                  "NOT NEEDED",
                                                                  DMFUtilities.DMFRegistryInterface.GetLastServer(),
                                                                  oSettings,
                                                                  False,
                                                                  Nothing)
                ' get necessary info into xml for save action

                Dim encodedSubject As String = DMFUtilities.DMFStringProcessing.ListContentEncode(strFileName)
                ' The variable holds the encoded file name. Anything longer than 255 characters is
                ' cut to 252 characters plus "...", which gives exactly 255.
                If Len(encodedSubject) > 255 Then encodedSubject = Left(encodedSubject, 252) & "..."
                Dim xmlItemNode As XmlNode = xmlResultDoc.CreateNode(XmlNodeType.Element, "", "item", "")
                xmlRootNode.AppendChild(xmlItemNode)
                Dim xmlOneNode As XmlNode = xmlResultDoc.CreateNode(XmlNodeType.Element, "", "title", "")
                xmlOneNode.InnerText = encodedSubject
                xmlItemNode.AppendChild(xmlOneNode)
                xmlOneNode = xmlResultDoc.CreateNode(XmlNodeType.Element, "", "itemindex", "")
                ' The itemindex value is the same 1-based Outlook index recorded in
                ' GetSaveAttachmentsFileInput.
                xmlOneNode.InnerText = $"{attachment.AttachmentIndex}"
                xmlItemNode.AppendChild(xmlOneNode)
                xmlOneNode = xmlResultDoc.CreateNode(XmlNodeType.Element, "", "filename", "")
                xmlOneNode.InnerText = strFileName
                xmlItemNode.AppendChild(xmlOneNode)
                xmlOneNode = xmlResultDoc.CreateNode(XmlNodeType.Element, "", "originalfilename", "")
                xmlOneNode.InnerText = attachment.OriginalFilename
                xmlItemNode.AppendChild(xmlOneNode)
                Dim xmlclone As XmlNode = xmlEmailInfo.ChildNodes.Item(0).Clone
                Application.DoEvents()
                xmlOneNode = xmlResultDoc.CreateNode(XmlNodeType.Element, "", "props", "")
                xmlOneNode.InnerXml = xmlclone.InnerXml
                xmlItemNode.AppendChild(xmlOneNode)
                Application.DoEvents()
                xmlclone = Nothing
                xmlOneNode = Nothing
                xmlItemNode = Nothing
                xmlEmailInfo = Nothing
                Application.DoEvents()


            End If
            Err.Clear()
        Next attachment

        Application.DoEvents()


        ' sErrors starts as Nothing, and VB treats Nothing as equal to "", so the attribute is
        ' only added when at least one name was rejected.
        If sErrors <> "" Then
            Dim xmlErrorsAttribute As XmlAttribute = xmlResultDoc.CreateAttribute("errors")
            xmlErrorsAttribute.InnerText = sErrors
            xmlResultDoc.ChildNodes.Item(0).Attributes.Append(xmlErrorsAttribute)
            xmlErrorsAttribute = Nothing
        End If

        Application.DoEvents()

        CollectEmailAttachmentsSaveItemInfo = xmlResultDoc

        Application.DoEvents()
    End Function

    ''' <summary>
    ''' Any exception, such as an item type without an Attachments member under late binding, is
    ''' reported as having no attachments.
    ''' </summary>
    Private Shared Function OutlookItemHasAttachments(ByVal outlookItem As Object) As Boolean
        Try
            Return outlookItem.Attachments.Count > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty list or a cancelled dialog. Otherwise it returns the accepted
    ''' dialog, and for a single attachment it may rename that attachment's view model to the name
    ''' the user chose.
    ''' </summary>
    Private Shared Function GetAttachmentsSaveDialogResult(ByVal attachments As IList(Of SaveAttachmentFileVM)) _
        As SaveDialog
        If attachments.Any() = False Then Return Nothing

        Dim attachmentToSave As SaveAttachmentFileVM = attachments.First()
        Dim dialog As SaveDialog

        ' Only a single attachment with the Outlook-naming setting off gets a dialog pre-filled
        ' with its name and a file type matching its extension. Every other case uses the overload
        ' with an empty name.
        If attachments.Count = 1 AndAlso _
           DMFUtilities.DMFSettings.Current.UseOutlookNamingConventionForMsgAttachments.Value = False Then
            Dim fileExtension As String = attachmentToSave.FileExtension
            Dim fileType = Utils.GetFileTypes(fileExtension)
            dialog = New SaveDialog(attachmentToSave.RenamedFilenameAndExtension, fileType, fileExtension, False, Nothing, Nothing)
        Else
            dialog = New SaveDialog(String.Empty, True, Nothing, String.Empty, Nothing)
        End If

        Dim result? As Boolean = dialog.ShowDialog()

        ' A Nothing result (dialog dismissed) and False are both treated as a cancel.
        If result Is Nothing OrElse result = False Then Return Nothing

        ' This check depends only on the count, not on the naming setting. Any different file name
        ' returned for a single attachment becomes its RenamedFilenameAndExtension, which
        ' SaveAttachmentToTemp then uses.
        If attachments.Count = 1 Then
            If dialog.FileName.Equals(attachmentToSave.RenamedFilenameAndExtension) = False Then _
                attachmentToSave.Rename(dialog.FileName)
        End If

        Return dialog
    End Function

    ''' <summary>
    ''' Re-fetches the live attachment by its stored index, saves it under tempRootPath, and builds
    ''' the properties object. Any failure is logged and gives Nothing. The Finally block releases
    ''' the COM attachment whether or not the save succeeded.
    ''' </summary>
    Private Shared Function CreateFileWithProperties(ByVal attachmentViewModel As SaveAttachmentFileVM,
                                                     ByVal outlookItem As Object,
                                                     ByVal tempRootPath As String,
                                                     ByVal server As Server
                                                    ) As FileWithProperties
        Dim attachment As Outlook.Attachment = Nothing
        Dim attachmentPath As String = String.Empty

        Try
            Dim attachmentIndex As Integer = attachmentViewModel.AttachmentIndex
            attachment = outlookItem.Attachments.Item(attachmentIndex)
            attachmentPath = SaveAttachmentToTemp(attachmentViewModel, attachment, tempRootPath)

            ' SaveAttachmentToTemp signals failure with an empty string, not an exception.
            If String.IsNullOrWhiteSpace(attachmentPath) Then Return Nothing

            Return CreateNewFileWithProperties(attachmentViewModel, outlookItem, attachmentPath, server)
        Catch exception As Exception
            DMFUtilities.Trace.WriteError(
                $"Unable to retrieve attachment count from attachment - {attachmentPath} Exception:{exception}")
            Return Nothing
        Finally
            If attachment IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(attachment)
        End Try
    End Function

    Private Shared Function SaveAttachmentToTemp(ByVal attachmentViewModel As SaveAttachmentFileVM,
                                                 ByVal attachment As Outlook.Attachment,
                                                 ByVal tempRootPath As String) As String
        Try
            Dim fileName As String = attachmentViewModel.RenamedFilenameAndExtension
            Dim attachmentPath As String = Path.Combine(tempRootPath, fileName)
            ' Any earlier file at the target path is deleted first, so SaveAsFile writes a fresh
            ' copy.
            DMFUtilities.FileHelper.DeleteFile(attachmentPath)

            ' Every attachment is saved once under its renamed file name. Only .msg files with the
            ' Outlook-naming setting on go on to a second save.
            attachment.SaveAsFile(attachmentPath)

            ' if this is msg file then save twice and use naminmg convewntions of outlook this :
            ' <filenamePrefix> yyyyMMdd-hhmm - <attachmentIndex> - <subject>.msg
            If (DMFUtilities.DMFSettings.Current.UseOutlookNamingConventionForMsgAttachments.Value = False OrElse
                Path.GetExtension(fileName).Trim("."c).Equals("msg", StringComparison.OrdinalIgnoreCase) = False) _
                Then
                Return attachmentPath
            End If

            ' GetFormattedFilename is given the path of the first save, which is why the
            ' attachment had to be written before the final name is known.
            Dim formattedFilename As String = GetFormattedFilename(attachmentPath)

            ' Aspose will add extension msg to msgs with invalid extension
            ' in code we want to check that we have a valid msg file before saving and adding properties
            If Path.HasExtension(formattedFilename) = False OrElse
               Path.GetExtension(formattedFilename).Trim("."c).Equals("msg", StringComparison.OrdinalIgnoreCase) _
               = False Then
                ' Any other ending gets ".msg" appended. For example, "Report." becomes
                ' "Report.msg", "Report" becomes "Report.msg", and "x.txt" becomes "x.txt.msg".
                formattedFilename = $"{formattedFilename.TrimEnd("."c)}.msg"
            End If

            'If formattedFilename is the same as fileName - the current file has already 
            'been saved with the propper filename 
            If formattedFilename.Equals(fileName, StringComparison.Ordinal) Then Return attachmentPath

            ' The first copy is removed before the second save, so the temp folder holds only the
            ' file under the formatted name.
            DMFUtilities.FileHelper.DeleteFile(attachmentPath)
            attachmentPath = Path.Combine(tempRootPath, formattedFilename)
            attachment.SaveAsFile(attachmentPath)
            Return attachmentPath
        Catch exception As Exception
            DMFUtilities.Trace.WriteError(exception)
            Return String.Empty
        End Try
    End Function

    Private Shared Function CreateNewFileWithProperties(ByVal attachmentViewModel As SaveAttachmentFileVM,
                                                        ByVal outlookItem As Object,
                                                        ByVal localFilePath As String,
                                                        ByVal server As Server) As FileWithProperties
        ' The variable is typed Object, so member access on the new FileWithProperties below is
        ' late-bound.
        Dim fileWithOriginalProperties As Object

        ' With the reuse setting off, the file carries no email values. Only the .msg attachment
        ' count and names can be added to it.
        If DMFUtilities.DMFSettings.Current.ReuseEmailPropertiesToApplyToAttachments.Value = False Then
            fileWithOriginalProperties = New FileWithProperties(New FileInfo(localFilePath))
            EnsureFileWithPropertiesAttachmentCount(localFilePath, fileWithOriginalProperties)
            Return fileWithOriginalProperties
        End If

        Dim newFileWithProperties As Object = _
            New FileWithProperties(New FileInfo(localFilePath), _
                                   clsOutlookExplorer.CollectEmailInfo(outlookItem, "", False, Nothing).Values,
                                   server
                                  )

        ' The copied email values describe the parent email's own attachments. They are removed so
        ' that only counts taken from the saved file itself are added back, and none are added if
        ' that file is not an .msg with attachments.
        If newFileWithProperties.Values.ContainsKey("ows_Attachment_X0020_Names") _
           Then newFileWithProperties.Values.Remove("ows_Attachment_X0020_Names")
        If newFileWithProperties.Values.ContainsKey("ows_ATTACH_X0020_COUNT") Then _
                newFileWithProperties.Values.Remove("ows_ATTACH_X0020_COUNT")

        ' Keys that were copied from the email and hold its original file name are overwritten
        ' with the attachment's own original name.
        EnsureOriginalFilenamePropertyValue(newFileWithProperties,
                                            attachmentViewModel.OriginalFilename
                                           )
        fileWithOriginalProperties = newFileWithProperties

        EnsureFileWithPropertiesAttachmentCount(localFilePath, fileWithOriginalProperties)

        Return fileWithOriginalProperties
    End Function

    Private Shared Sub EnsureFileWithPropertiesAttachmentCount(ByVal localFilePath As String,
                                                               ByVal fileWithProperties As FileWithProperties)
        Try
            ' The extension comparison here is case-sensitive and only exact lowercase "msg" is
            ' processed. For example, "a.MSG" returns early without any values added.
            If Path.HasExtension(localFilePath) = False OrElse _
                Path.GetExtension(localFilePath).Trim("."c).Equals("msg") = False _
                Then Return

            ' Aspose loads the saved file from disk. A load failure is only logged as a warning,
            ' and the properties are left without attachment values.
            Dim mm As Object = MapiMessage.Load(localFilePath)

            If mm.Attachments.Count <= 0 Then _
                Return
            If mm.Attachments Is Nothing OrElse mm.Attachments.Count <= 0 Then _
                Return

            EnsureFileWithPropertiesAttachmentCount(mm, fileWithProperties)
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning(ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Adds values only when at least one named attachment remains. For example, three attachments
    ''' where one returns an empty name give a count of "2" and the two names joined by
    ''' Environment.NewLine.
    ''' </summary>
    Private Shared Sub EnsureFileWithPropertiesAttachmentCount(mm As MapiMessage,
                                                               fileWithProperties As FileWithProperties)
        Try
            Dim validAttachmentNames As New List(Of String)
            For Each att As MapiAttachment In mm.Attachments
                Dim validName As Object = GetValidMapiAttachmentName(att)
                If String.IsNullOrWhiteSpace(CStr(validName)) = False Then _
                    validAttachmentNames.Add(CStr(validName))
            Next

            If validAttachmentNames.Any() Then
                fileWithProperties.Values.Add("ows_Attach_X0020_Count", validAttachmentNames.Count.ToString())
                fileWithProperties.Values.Add("ows_Attachment_X0020_Names",
                                              String.Join(Environment.NewLine, validAttachmentNames.ToArray()))
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns att.FileName, not the LongFileName used for the extension check. An empty result
    ''' means the attachment should not be counted: it has no extension, has the flag value 4, or
    ''' reading it failed.
    ''' </summary>
    Private Shared Function GetValidMapiAttachmentName(att As MapiAttachment) As String
        Try
            Dim propTag970_201 As Object = 924057603 'has SmartInline or AttachmentLink flag set
            Dim longFileName As String = att.LongFileName
            If Path.HasExtension(longFileName) = False Then Return String.Empty

            ' If the property is absent, the attachment is counted.
            If att.Properties(propTag970_201) Is Nothing Then
                Return att.FileName
            End If
            If att.Properties(propTag970_201).GetInt32 <> "4" Then
                Return att.FileName
            End If
            Return String.Empty
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning(ex.ToString)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Only overwrites keys that already exist under one of the four spellings and never adds any.
    ''' A null or empty value set leaves everything unchanged.
    ''' </summary>
    Private Shared Sub EnsureOriginalFilenamePropertyValue(ByRef fileWithProperties As FileWithProperties,
                                                           ByVal originalFilename As String)
        If fileWithProperties IsNot Nothing AndAlso fileWithProperties.Values IsNot Nothing AndAlso _
           fileWithProperties.Values.Count > 0 Then
            Dim keys() As String = New String() _
                                       {"ows_Original_x0020_FileName", "ows_OriginalFileName", _
                                        "ows_mvOriginalFileName",
                                        "ows_mvOriginal_X0020_FileName"}
            For Each key As String In keys
                If fileWithProperties.Values.ContainsKey(key) Then
                    fileWithProperties.Values(key) = originalFilename
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Modifies the save/options nodes of oSettings.ActionXML in place and returns the same object.
    ''' The path is save/options/&lt;node&gt;, so a missing node makes its statement fail, and On
    ''' Error Resume Next skips it silently.
    ''' </summary>
    Private Function SetStandardOutlookSaveOptions(ByRef oSettings As RallaVikSettings,
                                                   ByRef bSendingThisItem As Boolean) As RallaVikSettings
        On Error Resume Next

        'set save action "lock filename" setting from registry 
        oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").SelectSingleNode(
            "lockfilename").InnerText =
            $"{DMFUtilities.DMFSettings.Current.LockEmailFormat.Value}"


        ' When the item is being sent, no prompts are shown. Format variations are not offered,
        ' and the stored delete preference applies without asking.
        If bSendingThisItem Then

            ' turn off prompt for variations to standard format because not prompting user
            oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").SelectSingleNode(
                "checkvisible").InnerText =
                "False"

            ' use delete item `on save to DMS` preference from registry rather than prompting
            oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").SelectSingleNode(
                "checkoption").InnerText =
                "NOT SHOWN"

        Else

            ' turn on prompt for variations to standard format 
            oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").SelectSingleNode(
                "checkvisible").InnerText =
                $"{True}"

            ' the "IF NOT CHECKED" is a legacy option where if the checkbox on save form is CHECKED, then email is not deleted
            oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").SelectSingleNode(
                "checkoption").InnerText =
                DMFUtilities.DMFStringTerminals.OptionRetainEmailItemsInOutlookAfterSavingToSharePoint


            'pass deleteonsave option
            Dim xmlX As XmlNode = oSettings.ActionXML.CreateNode(XmlNodeType.Element, "", "deleteonsave", "")
            ' A new deleteonsave element is created and appended on each call in this branch
            ' rather than looked up, so calling twice on the same settings object adds a second
            ' one.
            xmlX.InnerText = $"{DMFUtilities.DMFSettings.Current.DeleteOnSave.Value}"
            oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").AppendChild(xmlX)
            xmlX = Nothing


        End If

        ' turn off "Save As" because this overrides checkvisible
        oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").SelectSingleNode(
            "forcemode").InnerText = ""

        ' restrict file save types to only using .msg
        oSettings.ActionXML.SelectSingleNode("save").SelectSingleNode("options").SelectSingleNode("types").
            InnerXml = "<type>.msg</type>"

        'send back oSettings
        SetStandardOutlookSaveOptions = oSettings
    End Function

End Class
