' Lets the user pick folders under the Outlook SharePoint favourites folder and uploads the items
' of each chosen folder. OfflineUploadAsync finds the favourites folder beside the inbox, asks
' GetXMLShowingFoldersToUpload for an XML list of folders with pending items, and shows that list
' in frmEmailOfflineUpload. It then reads back the chosen folders and checks the bulk item limit.
' For each chosen entry id it awaits FindFavoriteFolderAProcessUploadAsync, which searches the
' folder tree depth-first and runs SaveFromOffline_DMFPipeAsync on the match. The shared
' oSettings.ActionXML is saved before the loop and restored after each folder, and a cancel result
' stops the remaining folders.
Imports TaskDialogInterop
Imports System.Xml
Imports RallaVik.DMF.OutlookExtensibility.PEF

Imports RallaVik.DMF
Imports RallaVik.DMF.OutlookExtensibility
Imports RallaVik.DMF.ItemExtensibilty.PEF
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.Office.Extensibility.PEF
Imports RallaVik.DMF.Extensibility

Partial Public Class clsOutlookExplorer
    Implements System.IDisposable

    Public Async Sub OfflineUploadAsync(ByVal oInboxFolder As Object, ByVal sCurrentUser As String, ByVal bDisplayMessages As Boolean, ByVal outlookItems As RallaVik.DMF.Extensibility.PEF.IOutlookItems, ByVal outlookMefExplorer As RallaVik.DMF.Extensibility.IOutlookExplorer)
        Try
            ' The favourites folder is looked up by name among the siblings of the inbox, under
            ' the inbox's parent.
            Dim oMailFolders As Object = oInboxFolder.Parent.Folders(DMFUtilities.DMFStringTerminals.SharePointFavoritesTerminal)
            oInboxFolder = Nothing
            If oMailFolders Is Nothing Then
                If (bDisplayMessages) Then
                    MsgBox(DMFUtilities.DMFLanguageCentre.P242_NoOutlookFavoritesFolderWasFound, MsgBoxStyle.Information, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString) 'No Outlook Favourites folder was found.
                End If
                'Write to Error Report 
                DMFUtilities.Trace.WriteError("OfflineUpload" & vbNewLine & Err.Number & vbNewLine & Err.Description & vbNewLine & DMFUtilities.DMFLanguageCentre.P242_NoOutlookFavoritesFolderWasFound)
                Exit Sub
            Else
                Dim cdoc As XmlDocument = New XmlDocument
                Dim myelement As XmlNode = cdoc.CreateNode(XmlNodeType.Element, "", "items", "")
                cdoc.AppendChild(myelement)
                cdoc = Me.GetXMLShowingFoldersToUpload(oMailFolders, cdoc)
                ' The helper adds one child under the root "items" element for each uploadable
                ' folder, so no children means nothing to offer.
                If cdoc.FirstChild.ChildNodes.Count = 0 Then
                    If (bDisplayMessages) Then
                        MsgBox(DMFUtilities.DMFLanguageCentre.P243_NoOutlookFoldersHaveEmailsToUpload(System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString), MsgBoxStyle.Information, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString) 'No Outlook folders have Items to Upload in the Outlook Favourites folder.
                    End If
                    oMailFolders = Nothing
                    Exit Sub
                End If
                Dim frm As New frmEmailOfflineUpload
                frm = New frmEmailOfflineUpload
                Dim oFold As XmlNode
                For Each oFold In cdoc.FirstChild.ChildNodes
                    ' Each entry shows the name plus the count, so a folder "Projects" with 12
                    ' items appears as "Projects (12)", and the entry id is kept as the value.
                    Dim newItemToAdd As New DMFUtilities.cComboItem((oFold.SelectSingleNode("name").InnerText & " (" & oFold.SelectSingleNode("count").InnerText & ")"), oFold.SelectSingleNode("entryid").InnerText, oFold.SelectSingleNode("count").InnerText)
                    Dim i As Int32 = frm.lstOfflineFolders.Items.Add(newItemToAdd)
                    ' Every listed folder starts out selected, so the user deselects rather than
                    ' selects.
                    frm.lstOfflineFolders.SetSelected(i, True)
                Next
                frm.ShowDialog()
                ' The selection is read before the form is closed and disposed, and a Nothing
                ' result ends the run without uploading.
                Dim objnodes As XmlDocument = frm.xmlFolderList
                frm.Close()
                frm.Dispose()
                frm = Nothing
                If objnodes Is Nothing Then
                    Exit Sub
                End If
                ' The form's "totalitems" attribute on the selectedfolders node is the combined
                ' count checked against the bulk upload limit.
                If (DMFUtilities.FileUtils.IsMaximumBulkFileCountExceeded(CInt(objnodes.SelectSingleNode("//selectedfolders").Attributes.GetNamedItem("totalitems").Value))) Then
                    Exit Sub
                End If
                If objnodes.ChildNodes.Item(0).ChildNodes.Count = 0 Then
                    Exit Sub
                End If
                Dim oRecord1 As New XmlDocument
                ' A copy of the action settings is taken so that each folder's upload starts from
                ' the same ActionXML.
                oRecord1.LoadXml(Me.oSettings.ActionXML.OuterXml)
                Dim oFavNode As XmlNode
                For Each oFavNode In objnodes.ChildNodes.Item(0).ChildNodes
                    ' Folders are awaited one after another, so only one upload runs at a time.
                    Dim res As String = Await FindFavoriteFolderAProcessUploadAsync(oFavNode.Attributes("entryid").Value, oMailFolders, sCurrentUser, outlookItems, outlookMefExplorer)
                    ' A cancel from any folder ends the whole run, and later folders and the
                    ' settings restore are skipped.
                    If res = DMFUtilities.DMFStringTerminals.CancelTerminal Then
                        Exit Sub
                    End If
                    Me.oSettings.ActionXML.LoadXml(oRecord1.OuterXml)
                Next
            End If

        Catch ex As Exception
            DMFUtilities.Trace.WriteError("OfflineUpload" & vbNewLine & ex.ToString)
            ' The caller can't see this failure, so it is shown here.
            If (bDisplayMessages) Then
                ' The sub is Async Sub, so an exception that escaped it could not be observed by
                ' the caller.
                DMFUtilities.DMFMessageBox.ShowError()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Depth-first search in which a folder matches only when its EntryId equals the id and its
    ''' Description starts with "&lt;" followed by the filter document name.
    ''' </summary>
    Private Async Function FindFavoriteFolderAProcessUploadAsync(ByVal folderid As String, ByVal oParentFolder As Object, ByVal sCurrentUser As String, ByVal outlookItems As RallaVik.DMF.Extensibility.PEF.IOutlookItems, ByVal outlookMefExplorer As RallaVik.DMF.Extensibility.IOutlookExplorer) As Task(Of String)
        Try
            Dim sSPFavFolderDocumentName As String = DMFUtilities.DMFStringTerminals.SPListFilter_XMLDocumentName
            If (oParentFolder.EntryId = folderid) AndAlso (oParentFolder.Description.ToString.StartsWith(String.Format("<{0}", sSPFavFolderDocumentName), StringComparison.OrdinalIgnoreCase) = True) Then
                ' The upload's own result is returned as is, so cancel and "Success" reach
                ' OfflineUploadAsync unchanged.
                Return Await SaveFromOffline_DMFPipeAsync(oParentFolder, sCurrentUser, outlookItems, outlookMefExplorer)
            Else
                For Each oFavFolder As Object In oParentFolder.Folders
                    Dim res As String = Await FindFavoriteFolderAProcessUploadAsync(folderid, oFavFolder, sCurrentUser, outlookItems, outlookMefExplorer)
                    ' Any other result, such as the error result from a branch that lacks the
                    ' folder, lets the search go on to the next sibling.
                    If res = DMFUtilities.DMFStringTerminals.CancelTerminal OrElse res = "Success" Then
                        Return res
                    End If
                Next
            End If
            Return DMFUtilities.DMFStringTerminals.ErrorTerminal
        Catch ex As Exception
            ' Exceptions become the error result, which the caller treats as not-cancelled and
            ' moves on to the next folder.
            Return DMFUtilities.DMFStringTerminals.ErrorTerminal
        End Try

    End Function

End Class
