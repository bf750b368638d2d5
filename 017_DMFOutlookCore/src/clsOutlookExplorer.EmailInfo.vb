' Gathers metadata for Outlook email items into an XML "items" document with one "item" element
' per email, and wraps each element as an EmailProperties object. The bulk path (collectEmailInfos
' calling CollectBulkEmailSaveItemInfo) skips bad items and records them in an "errors" attribute
' on the root. The single-item path (CollectEmailInfo, used by GetEmailProperties and
' RemoveAndDeleteTrackingTag) returns Nothing on failure. RemoveAndDeleteTrackingTag restores
' subjects and addenda for items whose tag changed. AddSavedFlags picks a category flag from the
' filing rule after URL-escaping the save location.
Imports System.IO
Imports DMFUtilities
Imports System.Windows
Imports RallaVik.DMF
Imports RallaVik.DMF.Extensibility
Imports Microsoft.Office.Interop
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports System.Xml
Imports System.Xml.Linq


Partial Public Class clsOutlookExplorer
    Implements IDisposable

    ''' <summary>
    ''' Produces one EmailProperties per item element the bulk collector emitted, so skipped items
    ''' have no entry and the root "errors" text is not passed on; exceptions are logged and
    ''' rethrown with their original stack.
    ''' </summary>
    Public Shared Function collectEmailInfos(ByVal oItems As PEF.IOutlookItems, ByVal sCurrentUser As String) As List(Of PEF.IEmailProperties)

        Try
            Dim emailInfoSet As New List(Of PEF.IEmailProperties)

            Dim emailItemsXmlCollection As XmlDocument = CollectBulkEmailSaveItemInfo(oItems, sCurrentUser)
            ' Only items that passed both the class check and the filename-length check appear
            ' here.
            For Each itemNode As XmlNode In emailItemsXmlCollection.SelectNodes("//items/item")
                Dim emailProps As PEF.IEmailProperties = New EmailProperties(itemNode)
                emailInfoSet.Add(emailProps)
            Next
            Return emailInfoSet
        Catch ex As Exception
            Trace.WriteError(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Resolves each data object to its Outlook item and skips items whose class is unsupported or
    ''' whose filename is too long, appending a starred, CRLF-terminated message for each. For
    ''' accepted items it writes title, index, filename, visible attachment count and a copy of the
    ''' formatted property XML. The COM item is released on every iteration, including skipped ones.
    ''' </summary>
    Private Shared Function CollectBulkEmailSaveItemInfo(ByVal oItems As PEF.IOutlookItems, ByVal sCurrentUser As String) As XmlDocument

        Dim sErrors As String = Nothing
        ' Counts every data object, skipped ones included, so itemindex is the 1-based position in
        ' ItemData. If the second of three items is skipped, the emitted items carry indexes 1 and
        ' 3.
        Dim lOneItem As Long = 0
        Dim lItemCount As Long = oItems.ItemData.Count
        Dim oItem As Object
        Dim itemsXmlDoc As New XmlDocument
        Dim itemsRoot As XmlNode = itemsXmlDoc.CreateNode(XmlNodeType.Element, "", "items", "")
        itemsXmlDoc.AppendChild(itemsRoot)

        For Each oOutlookDataObject In oItems.ItemData

            ' Looks the item up by its entry id within the store named by StoreId.
            oItem = Utils.GetItemFromId(oItems.OlNamespace, oOutlookDataObject.EntryId, oItems.StoreId)

            lOneItem += 1

            ' GoTo jumps past all XML writing straight to the COM release, so an unsupported item
            ' leaves no item element behind.
            If Not SupportedEmailTypes.IsClassSupported(oItem.Class) Then
                sErrors &= ("*" & DMFLanguageCentre.P240_ItemIsNotAnEmailFile(oItem.Subject.ToString)) & vbCrLf
                GoTo ResetAndContinue
            End If

            Dim itemXml As XmlDocument = clsOutlook.CreateFormattedOutlookXMLExtra(oItem, sCurrentUser, DMFRegistryInterface.GetLastServer, Nothing, True, Nothing)

            Dim sTitle As String = DMFStringProcessing.ListContentEncode(oItem.Subject.ToString)

            ' Keeps titles at most 255 characters: a 300-character encoded subject becomes its
            ' first 252 characters plus "...", exactly 255.
            If Len(sTitle) > 255 Then
                sTitle = Left(sTitle, 252) & "..."
            End If

            Dim sFilename As String
            Dim sFilenameToCheck As String = String.Empty
            sFilename = Utils.GetClsOutlook.GetFormattedFilename(oItem, False, sFilenameToCheck, "")

            ' The bulk path always appends ".msg", unlike CollectEmailInfo. The length check below
            ' counts that extension, so a 125-character formatted name becomes 129 and is
            ' rejected.
            sFilename &= ".msg"

            If Len(sFilename) > 128 Then
                sErrors &= "*Item '" & oItem.Subject & "' was not saved because the filename '" & sFilename & "' it exceeds 128 characters (current name length:" & Len(sFilename) & "). Please adjust your system email filename format." & vbCrLf
                GoTo ResetAndContinue
            End If

            ' The item element is created only after both checks pass, so rejected items never
            ' produce a partial node.
            Dim itemXmlElement As XmlNode = itemsXmlDoc.CreateNode(XmlNodeType.Element, "", "item", "")
            itemsRoot.AppendChild(itemXmlElement) ' this will append the item to the items list

            ' write the xml data for this item
            Dim tempNode As XmlNode
            tempNode = itemsXmlDoc.CreateNode(XmlNodeType.Element, "", "title", "")
            tempNode.InnerText = sTitle
            itemXmlElement.AppendChild(tempNode)

            tempNode = itemsXmlDoc.CreateNode(XmlNodeType.Element, "", "itemindex", "")
            tempNode.InnerText = CStr(lOneItem) ' re-using count to pass array position
            itemXmlElement.AppendChild(tempNode)

            tempNode = itemsXmlDoc.CreateNode(XmlNodeType.Element, "", "filename", "")
            tempNode.InnerText = sFilename
            itemXmlElement.AppendChild(tempNode)

            ' count the attachments that are not hidden
            Dim iAttachCount As Integer = 0
            ' An attachment counts only if its FileName has an extension and the numerically
            ' tagged property is missing or its integer value differs from 4. A failure on one
            ' attachment is caught so counting goes on; only the specific "cannot perform this
            ' action" failure is logged, and others are dropped silently.
            For Each oAttachment As Outlook.Attachment In oItem.Attachments
                Try
                    If Path.HasExtension(oAttachment.FileName) Then
                        If IsNothing(CObj(oAttachment).Properties(924057603)) OrElse (Not IsNothing(CObj(oAttachment).Properties(924057603)) AndAlso CObj(oAttachment).Properties(924057603).GetInt32 <> "4") Then
                            iAttachCount += 1
                        End If
                    End If
                Catch ex As Exception
                    If ex.Message.StartsWith("Outlook cannot perform this action on this type of attachment.") Then
                        Trace.WriteWarning(oItem.Subject & " - " & ex.ToString)
                    End If
                End Try
            Next

            ' "_x0020_" is the XML name encoding of a space, so this element reads as "Attach
            ' Count" to consumers that decode names.
            tempNode = itemsXmlDoc.CreateNode(XmlNodeType.Element, "", "Attach_x0020_Count", "")
            tempNode.InnerText = iAttachCount.ToString
            itemXmlElement.AppendChild(tempNode)

            ' --------
            ' insert the item properties xml into the item list xml document
            Dim tempNodes As XmlNode = itemXml.ChildNodes.Item(0).Clone
            ' The formatted properties belong to another XmlDocument, so their inner XML is copied
            ' as text into a new "props" node rather than the node being appended directly.
            ' DoEvents pumps the Windows Forms message queue so the UI stays responsive during
            ' long runs.
            System.Windows.Forms.Application.DoEvents()
            tempNode = itemsXmlDoc.CreateNode(XmlNodeType.Element, "", "props", "")
            tempNode.InnerXml = tempNodes.InnerXml
            itemXmlElement.AppendChild(tempNode)
            System.Windows.Forms.Application.DoEvents()
            tempNodes = Nothing
            tempNode = Nothing
            itemXmlElement = Nothing
            itemXml = Nothing
            System.Windows.Forms.Application.DoEvents()

ResetAndContinue:

            ' Reached both normally and by GoTo; clears any VB Err state before moving to the next
            ' item.
            Err.Clear()

            If Not IsNothing(oItem) Then
                ' Releasing each COM item here keeps Outlook references from building up across a
                ' large selection.
                Runtime.InteropServices.Marshal.ReleaseComObject(oItem)
            End If

        Next

        System.Windows.Forms.Application.DoEvents()

        ' The root gets an "errors" attribute only when at least one item was skipped.
        If sErrors <> "" Then
            Dim itemsXmlAttribute As XmlAttribute = itemsXmlDoc.CreateAttribute("errors")
            itemsXmlAttribute.InnerText = sErrors
            itemsXmlDoc.ChildNodes.Item(0).Attributes.Append(itemsXmlAttribute)
        End If

        System.Windows.Forms.Application.DoEvents()

        ' Assigning to the function name sets the return value; the DoEvents that follows still
        ' runs before the function exits.
        CollectBulkEmailSaveItemInfo = itemsXmlDoc

        System.Windows.Forms.Application.DoEvents()

    End Function

    ''' <summary>
    ''' Single-item variant with different rules from the bulk path. It returns Nothing for an
    ''' unsupported class, and any exception inside also returns Nothing without logging. A too-long
    ''' filename is recorded as an error but the item is still built. It also writes the body and
    ''' chooses the extension by item class. The optional parameters pass straight through to the
    ''' property XML formatter.
    ''' </summary>
    Public Shared Function CollectEmailInfo(ByVal oItem As Object,
                                         ByVal sCurrentUser As String,
                                         Optional allowUseDefaultContentType As Boolean = True, Optional filingTags As IList(Of String) = Nothing) As EmailProperties

        Dim sErrors As String = Nothing
        Dim oSourceItem As Object = oItem

        Try

            Dim itemXmlDoc As New XmlDocument
            Dim itemXmlRoot As XmlNode = itemXmlDoc.CreateNode(XmlNodeType.Element, "", "items", "")
            itemXmlDoc.AppendChild(itemXmlRoot)

            ' Always 0 here because only one item is ever written.
            Dim itemIndex As Integer = 0
            sErrors = ""

            If Not SupportedEmailTypes.IsClassSupported(oSourceItem.Class) Then
                sErrors &= ("*" & DMFLanguageCentre.P240_ItemIsNotAnEmailFile(oSourceItem.Subject.ToString)) & vbCrLf
                Return Nothing
            End If

            Dim itemXml As XmlDocument = clsOutlook.CreateFormattedOutlookXMLExtra(oSourceItem, sCurrentUser, DMFRegistryInterface.GetLastServer, Nothing, allowUseDefaultContentType, filingTags)

            Dim sTitle As String = Nothing

            ' A Nothing subject leaves sTitle as Nothing; Len(Nothing) is 0, so no truncation
            ' happens and the title element ends up empty.
            If Not IsNothing(oSourceItem.Subject) Then sTitle = DMFStringProcessing.ListContentEncode(oSourceItem.Subject.ToString)

            If Len(sTitle) > 255 Then
                sTitle = Left(sTitle, 252) & "..."
            End If

            Dim sFilename As String

            Dim sFilenameToCheck As String = String.Empty
            sFilename = Utils.GetClsOutlook.GetFormattedFilename(oSourceItem, False, sFilenameToCheck, "")

            ' Contacts get ".vcf" and appointments ".ics"; every other class falls back to the msg
            ' handling.
            If oSourceItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olContact Then
                sFilename &= ".vcf"
            ElseIf oSourceItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
                sFilename &= ".ics"
            Else
                ' Adds ".msg" unless the name already ends in a msg extension, compared
                ' case-insensitively with the dot trimmed. "Mail.MSG" stays as is, while
                ' "Report.pdf" becomes "Report.pdf.msg".
                If Not Path.HasExtension(sFilename) OrElse (Path.HasExtension(sFilename) AndAlso Path.GetExtension(sFilename).Trim(New Char() {"."c}).ToLower <> "msg") Then
                    sFilename &= ".msg"
                End If

            End If

            ' Unlike the bulk path there is no skip: the message goes into the root "errors"
            ' attribute and the item is still returned.
            If Len(sFilename) > 128 Then
                sErrors &= "*Item '" & oSourceItem.Subject & "' was not saved because the filename '" & sFilename & "' it exceeds 128 characters (current name length:" & Len(sFilename) & "). Please adjust your system email filename format." & vbCrLf
            End If

            ' itemXmlDoc holds just this one item element under the "items" root.
            Dim itemXmlElement As XmlNode = itemXmlDoc.CreateNode(XmlNodeType.Element, "", "item", "")
            itemXmlRoot.AppendChild(itemXmlElement) ' this will append the item to the items list

            ' write the xml data for this item
            Dim tempNode As XmlNode
            tempNode = itemXmlDoc.CreateNode(XmlNodeType.Element, "", "title", "")
            tempNode.InnerText = sTitle
            itemXmlElement.AppendChild(tempNode)

            tempNode = itemXmlDoc.CreateNode(XmlNodeType.Element, "", "itemindex", "")
            tempNode.InnerText = itemIndex
            itemXmlElement.AppendChild(tempNode)

            tempNode = itemXmlDoc.CreateNode(XmlNodeType.Element, "", "body", "")
            ' The plain-text body is stored in the XML alongside title and filename.
            tempNode.InnerText = oSourceItem.Body
            itemXmlElement.AppendChild(tempNode)


            tempNode = itemXmlDoc.CreateNode(XmlNodeType.Element, "", "filename", "")
            tempNode.InnerText = sFilename
            itemXmlElement.AppendChild(tempNode)


            ' --------
            ' if the item properties have been loaded insert the xml into the item list xml document
            If Not IsNothing(itemXml) Then

                ' The property XML is copied as text across documents, as in the bulk path; it is
                ' guarded because the formatter's result may be Nothing.
                Dim tempNodes As XmlNode = itemXml.ChildNodes.Item(0).Clone
                tempNode = itemXmlDoc.CreateNode(XmlNodeType.Element, "", "props", "")
                tempNode.InnerXml = tempNodes.InnerXml
                itemXmlElement.AppendChild(tempNode)
                tempNodes = Nothing
            End If
            tempNode = Nothing
            itemXmlElement = Nothing
            itemXml = Nothing

CleanUp:
            If Not IsNothing(oSourceItem) Then
            End If

            ' The errors attribute is attached to the root, not to the item node that is wrapped
            ' below.
            If sErrors <> "" Then
                Dim itemXmlAttribute As XmlAttribute = itemXmlDoc.CreateAttribute("errors")
                itemXmlAttribute.InnerText = sErrors
                itemXmlDoc.ChildNodes.Item(0).Attributes.Append(itemXmlAttribute)
            End If

            ' Wraps the single item element; its root, with any "errors" attribute, stays as the
            ' element's parent.
            Return New EmailProperties(itemXmlDoc.SelectSingleNode("//items/item"))

        Catch ex As Exception

            ' Every failure comes out as Nothing, so callers must check for it before using the
            ' result.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the Values dictionary of CollectEmailInfo, filling an empty OWS_SMTP_FROM with the
    ''' current session user's Exchange primary SMTP address in lowercase. If collection returned
    ''' Nothing or the key is missing, the exception is logged as a warning and the result is
    ''' Nothing or the unchanged values.
    ''' </summary>
    Public Function GetEmailProperties(ByVal oOutlookApp As Object, ByVal oItem As Object, ByVal currentUser As String) As Dictionary(Of String, String)


        Dim mvItem = CollectEmailInfo(oItem, currentUser)

        Try
            Dim senderAddress As String = mvItem.Values.Item("OWS_SMTP_FROM").ToString

            If String.IsNullOrEmpty(senderAddress) Then

                ' Late-bound through the session's current user; for an account without an
                ' Exchange user, GetExchangeUser returns Nothing, and the resulting exception is
                ' logged and the sender left empty.
                senderAddress = CType(oOutlookApp.Session.CurrentUser.AddressEntry, Outlook.AddressEntry).GetExchangeUser.PrimarySmtpAddress.ToLowerInvariant
                mvItem.Values.Item("OWS_SMTP_FROM") = senderAddress

            End If

        Catch ex As Exception
            Trace.WriteWarning(ex.ToString)
        End Try

        Return If(IsNothing(mvItem), Nothing, mvItem.Values)
    End Function

    ''' <summary>
    ''' Gets the email library name through the local service, and processes nothing if it is empty.
    ''' For each container whose tag changed to a non-empty new tag, it deletes the tag using XML
    ''' built for that one item and restores the subject and saves it. When an old tag exists, it
    ''' also re-adds the addendum. The returned dictionary gets no entries here.
    ''' </summary>
    Public Shared Function RemoveAndDeleteTrackingTag(ByVal oItems As List(Of EmailTagContainer), ByVal outlookItems As PEF.IOutlookItems) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim libraryName As String = String.Empty

        ' libraryName is read after the channel call returns; if it is still empty, the whole loop
        ' is skipped.
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(channel) SharePointDriver.GetLibraryNameForEmail(channel, libraryName))

        If Not String.IsNullOrEmpty(libraryName) Then
            For Each emailItem In oItems
                Try
                    ' Equal tags, including both empty, mean nothing to undo. An item whose new
                    ' tag is empty but differs from the old one matches neither branch and is left
                    ' untouched.
                    If emailItem.OldMvTag = emailItem.NewMvTag Then

                        Continue For

                    ElseIf Not String.IsNullOrEmpty(emailItem.NewMvTag) Then

                        Dim fileName As String = emailItem.Filename
                        If Not String.IsNullOrEmpty(emailItem.NewMvTag) Then

                            Dim itemsToUpdate As IList(Of PEF.IOutlookData) = New List(Of PEF.IOutlookData)
                            itemsToUpdate.Add(emailItem.OutlookData)
                            ' Builds the tag XML from a list holding only this one item's data.
                            Dim XmlDoc = outlookItems.CreatePEFXML(itemsToUpdate)
                            Trace.WriteInformation(String.Format("RemoveAndDeleteTrackingTag XML {0}", XmlDoc))
                            'un tag job
                            emailItem.OutlookData.DeleteEmailTag(XmlDoc, libraryName)


                        End If
                        'un tag subject
                        emailItem.OutlookItem.Subject = emailItem.OutlookData.RestoreOldEmailTag(emailItem.OutlookItem.Subject, emailItem.OldMvTag, emailItem.NewMvTag)
                        ' Saving persists the restored subject on the Outlook item.
                        emailItem.OutlookItem.Save()

                        'remove tag file name
                        If Not String.IsNullOrEmpty(emailItem.Filename) Then
                            emailItem.OutlookData.RestoreOldEmailTag(emailItem.Filename, emailItem.OldMvTag, emailItem.NewMvTag)
                        End If

                        'before add tag file address ..remove address existing
                        If Not String.IsNullOrEmpty(emailItem.OldMvTag) Then
                            'remove address existing
                            '########
                            'remove the outlook item to be tagged from the cef results
                            Dim outlookItems1 As New List(Of PEF.IOutlookData)
                            Dim lExchangeUserName = Utils.GetEmailProperties(emailItem.OutlookItem, emailItem.OutlookItem.Application.ActiveExplorer.Session.CurrentUser.Name, Nothing)


                            Dim emailProps = New List(Of PEF.IEmailProperties)
                            emailProps.Add(lExchangeUserName)
                            ' Collected after the subject restore, so the addendum values reflect
                            ' the restored item. If this returns Nothing, the Values access below
                            ' throws and the per-item catch logs it.
                            Dim emailContact = CollectEmailInfo(emailItem.OutlookItem, emailItem.OutlookItem.Application.ActiveExplorer.Session.CurrentUser.Name, True)

                            Dim sSavedLocation As String = String.Empty

                            Try
                                ' Uses the ListFullUrl of the "_x00d2_Web" field when any field
                                ' references the "User Information List"; otherwise it uses
                                ' SavedLocation. A parse failure, or a Field missing the attribute
                                ' being read, also falls back to SavedLocation through the catch.
                                Dim topLevelLib = XElement.Parse(emailItem.OutlookData.TrackingTagXML)
                                If Not IsNothing(topLevelLib.Descendants("Field").FirstOrDefault(Function(p) p.Attribute("List").Value = "User Information List")) Then

                                    sSavedLocation = topLevelLib.Descendants("Field").FirstOrDefault(Function(p) p.Attribute("Name").Value = "_x00d2_Web").Attribute("ListFullUrl").Value
                                Else
                                    sSavedLocation = emailItem.OutlookData.SavedLocation
                                End If

                            Catch ex As Exception
                                sSavedLocation = emailItem.OutlookData.SavedLocation
                            End Try

                            clsOutlook.AddAddendum(emailItem.OutlookItem, sSavedLocation, emailContact.Values)
                            '########

                        End If


                    End If

                Catch ex As Exception
                    ' Per-item failures are logged so the remaining emails are still processed.
                    Trace.WriteError(ex.ToString)
                End Try




            Next


        End If

        Return result
    End Function

#Region "Outlook ribbon flag"

    ''' <summary>
    ''' Escapes the URL and then flags the item as filed by CEF or saved to SharePoint; any failure
    ''' is logged as a warning and never propagates. Commas and semicolons are replaced first, so
    ''' "a,b;c" becomes "a%2Cb%3Bc". If the registry separator is one of those characters, the third
    ''' Replace finds nothing left.
    ''' </summary>
    Public Shared Sub AddSavedFlags(outlookApplication As Object, item As Object, usedFilingRule As RulesProvider, fileSaveUrl As String)

        Trace.WriteInformation("Adding saved flags to email.")

        Try

            Dim _separator As String = Utils.RetrieveEmailCategoryListSeparatorFromRegistry()
            Dim _escapedSeparator As String = Uri.EscapeDataString(_separator)

            ' these ‘problem’ characters are being replaced with safe URL encoded characters
            fileSaveUrl = fileSaveUrl.Replace(",", "%2C").Replace(";", "%3B").Replace(_separator, _escapedSeparator)

            ' The choice depends only on whether the CEF bit is set in the filing rule.
            If IsFiledByCef(usedFilingRule) Then

                AddSavedByCEFFlag(outlookApplication, item, fileSaveUrl)

            Else

                AddSavedToSharePointFlag(outlookApplication, item, usedFilingRule, fileSaveUrl)

            End If

        Catch ex As Exception

            Trace.WriteWarning(String.Format("Failed to add saved flags to email: {0}", ex))

        End Try

    End Sub

    Public Shared Sub AddSavedByCEFFlag(outlookApplication As Object, item As Object, fileSaveUrl As String)

        ' The category text comes from the WPF application's resource dictionary under the
        ' "_DMF_SavedByCEF" key.
        Dim categoryText = Application.Current.Resources("_DMF_SavedByCEF").ToString

        ' CEF-filed items get the peach category color and the fixed CEF rule, whatever rule the
        ' caller held.
        AddSavedFlagToEmailItem(outlookApplication, item, RulesProvider.CollaborativeEmailingFramework, categoryText, Outlook.OlCategoryColor.olCategoryColorPeach, fileSaveUrl)

    End Sub

    Public Shared Sub AddSavedToSharePointFlag(outlookApplication As Object, item As Object, usedFilingRule As RulesProvider, fileSaveUrl As String)

        Dim categoryText = DMFLanguageCentre._SavedToSharePoint().ToString()

        ' SharePoint-saved items get yellow and keep the caller's filing rule.
        AddSavedFlagToEmailItem(outlookApplication, item, usedFilingRule, categoryText, Outlook.OlCategoryColor.olCategoryColorYellow, fileSaveUrl)

    End Sub

    Private Shared Function IsFiledByCef(filingRule As RulesProvider) As Boolean
        ' A bit test: a rule that combines CEF with other flags still counts as filed by CEF.
        Return (filingRule And RulesProvider.CollaborativeEmailingFramework) = RulesProvider.CollaborativeEmailingFramework
    End Function
#End Region
End Class
