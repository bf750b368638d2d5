' Decides where a selection of Outlook emails will be saved and prepares the items for upload. It
' returns the uploader that carries them, or Nothing when the user cancels or every item has
' already been saved. ProcessEmailAsync first asks the local service for the client's exact file
' name. Without one, it falls back to the plain save dialog. With one, it finds items that already
' carry a tracking tag, groups them by saved location, and lets the user choose between saving in
' place and one combined save. Items are cloned and outlookItems.ItemData is cleared and refilled
' along the way, so on return it holds what the uploader's args will upload. Each item then gets a
' tracking tag when the target server assigns them, and its subject or file name is rewritten to
' carry the tag.
Imports System.Runtime.InteropServices
Imports System.Web
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.WPFExtensions.Windows
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports System.IO
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.Extensibility
Imports System.Xml
Imports RallaVik.DMF.WPFExtensions
Imports DMFUtilities

Partial Public Class clsOutlookExplorer
  Implements IDisposable

  ''' <summary>
  ''' When sourceEmailUploader is given, no save dialog or Yes/No/Cancel prompt is shown on any
  ''' path, and its location is used instead. On every non-Nothing return, args is outlookItems
  ''' itself.
  ''' </summary>
  Public Shared Async Function ProcessEmailAsync(oOutlookApp As Object, outlookItems As IOutlookItems, outlookMefExplorer As IOutlookExplorer,
                                                   itemsWithTagListRef As IList(Of IOutlookData), sourceEmailUploader As EmailListFileUploader,
                                                   sCurrentUser As String, fileTypes As List(Of String), fieldCondition As String, skipSaveDialogPrompt As Boolean, isAutomaticFiling As Boolean) As Task(Of EmailListFileUploader)

    ' An empty selection is rejected here because later steps read ItemData(0) without checking.
    If Not outlookItems.ItemData.Any() Then
      Throw New ArgumentException("No item data specified for outlook items")
    End If

    ' Set only after a Yes to the multiple-locations prompt, so the final save dialog covers the
    ' combined set of items.
    Dim isMultipleReplaceOrSave As Boolean = False
    Dim emailListUploader As EmailListFileUploader = Nothing

    Dim itemsWithTagList As IList(Of IOutlookData) = Nothing
    Dim itemDataToSave As New List(Of IOutlookData)
    Dim cls As clsOutlookExplorer
    Dim exactFileName As String = String.Empty

    ' A caller-supplied tagged list skips the PEF pre-operations call below.
    If IsNothing(itemsWithTagListRef) = False Then
      itemsWithTagList = itemsWithTagListRef
    End If

    Dim isSingleItem As Boolean = outlookItems.ItemData.Count _
      = 1

    ' One item proposes its own file name; several items propose the multiple-file terminal string
    ' instead.
    Dim fileName As String = If(
      isSingleItem,
      outlookItems.ItemData.Item(0).FileName,
      DMFUtilities.DMFStringTerminals.MultipleFileUploadTerminal())

    ' With several items the file type can always be changed; with one item only when
    ' LockEmailFormat is set.
    Dim canChangeFileType As Boolean = Not isSingleItem OrElse
      DMFUtilities.DMFSettings.Current.LockEmailFormat.Value

    CheckFileExtensionForNonEmailFileTypes(fileName, fileTypes)

    ' An empty result selects the plain dialog path below; a non-empty one is also required later
    ' for tagging each item.
    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(x) exactFileName = x.GetClientExactFileName())

    If String.IsNullOrEmpty(exactFileName) Then
      ' With no exact file name and no suggested-location providers (Nothing or an empty list),
      ' tagging is skipped entirely: the dialog or the caller's uploader decides the location and
      ' the method returns at once.
      If IsNothing(outlookItems.SupportedSuggestedLocationProviders) OrElse (Not IsNothing(outlookItems.SupportedSuggestedLocationProviders) AndAlso outlookItems.SupportedSuggestedLocationProviders.Count = 0) Then
        If IsNothing(sourceEmailUploader) Then
          emailListUploader = ShowEmailSaveDialog(fileName, canChangeFileType, fileTypes, outlookItems.ItemData(0), Nothing, outlookItems)
          If IsNothing(emailListUploader) Then
            Return Nothing
          End If
          emailListUploader.args = outlookItems
        Else
          sourceEmailUploader.args = outlookItems
          emailListUploader = sourceEmailUploader
        End If
        Return emailListUploader
      End If
    End If

    ' Loaded only when there are no suggested-location providers, which is the same condition that
    ' guards every read of its attributes below.
    Dim licenceDoc As New XmlDocument

    If IsNothing(outlookItems.SupportedSuggestedLocationProviders) Then
      LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(x) licenceDoc = x.CheckPefLicense())
    End If

    ' The skip flag also disables the tagging loop at the end, so no tags are assigned on this
    ' route.
    If skipSaveDialogPrompt Then
      GoTo skippedSaveDialog
    End If
    If IsNothing(itemsWithTagList) Then
      ' The returned items are matched to the selection by FileName and grouped by their
      ' SavedLocation below.
      itemsWithTagList = Await ProcessPEFPreOperations(outlookItems, fieldCondition, exactFileName, DMFSettings.Current.RetainExistingPEFLocation.Value.ToString(), isAutomaticFiling)
    End If

    If IsNothing(outlookItems.SupportedSuggestedLocationProviders) Then
      Try
        ' The notice appears when nothing is tagged, the level is LocationSuggestion, and either
        ' HasLicence is false or LicenceStatus equals NearExpiry. With HasLicence true and any
        ' other status, Exit Try skips it. Any failure, such as a missing attribute, is only
        ' traced as a warning.
        If itemsWithTagList.Count = 0 AndAlso DMFSettings.Current.PredictiveEmailFilingLevel.Value =
          PredictiveFilingLevel.LocationSuggestion AndAlso outlookItems.ItemData.Count > 0 Then
          If Convert.ToBoolean(licenceDoc.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) = True Then
            If Not Convert.ToBoolean(licenceDoc.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) Then
              Exit Try
            ElseIf licenceDoc.DocumentElement.Attributes.GetNamedItem("LicenceStatus").Value <> LicenceStatus.NearExpiry.ToString Then
              Exit Try
            End If
          End If
          ShowPefLicenseNotification(
            CType(licenceDoc.DocumentElement.Attributes.GetNamedItem("LicenceStatus").Value, LicenceStatus), Convert.ToDateTime(licenceDoc.DocumentElement.Attributes.GetNamedItem("LicenceExpiryDate").Value))
        End If
      Catch ex As Exception
        DMFUtilities.Trace.WriteWarning(ex.ToString)
      End Try

    Else
      ' With providers present, each tagged original gets its existing tag written to the tracking
      ' tag column before the clones are taken.
      If outlookItems.ItemData.Count > 0 Then
        For Each originalItem In outlookItems.ItemData
          If Not String.IsNullOrEmpty(originalItem.ExistingTagId) Then
            originalItem.EmailProperties.SetMvTrackingTagColumn(exactFileName, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString, originalItem.ExistingTagId)
          End If
        Next
      End If
    End If
skippedSaveDialog:

    ' Every original is cloned. The clone's OWS_SMTP_FROM and OWS_SMTP_TO are overwritten with the
    ' original's values, but only when the clone already has those keys.
    For Each originalItem In outlookItems.ItemData
      Dim newItem As IOutlookData = CType(originalItem.Clone, IOutlookData)
      If Not IsNothing(newItem.EmailProperties) Then
        If newItem.EmailProperties.Values.ContainsKey("OWS_SMTP_FROM") Then
          newItem.EmailProperties.Values("OWS_SMTP_FROM") = originalItem.EmailProperties.Values("OWS_SMTP_FROM")
        End If
        If newItem.EmailProperties.Values.ContainsKey("OWS_SMTP_TO") Then
          newItem.EmailProperties.Values("OWS_SMTP_TO") = originalItem.EmailProperties.Values("OWS_SMTP_TO")
        End If
      End If
      itemDataToSave.Add(newItem)
    Next
    ' Maps each saved location to its tagged items and their library names. The key count picks
    ' the branch below: none, one, or several locations.
    Dim itemsWithtagListByUrl As New Dictionary(Of String, Dictionary(Of IOutlookData, String))

    If IsNothing(itemsWithTagList) = False AndAlso itemsWithTagList.Count > 0 Then
      ' Tagged items are removed from the clone list by FileName, first match only, so the list
      ' keeps the untagged items. Example: with A, B and C selected and A and C tagged, only B
      ' remains.
      For Each item In itemsWithTagList
        Dim itemToRemove = (From x As IOutlookData In itemDataToSave
                            Where x.FileName = item.FileName).FirstOrDefault
        If IsNothing(itemToRemove) = False Then
          itemDataToSave.Remove(itemToRemove)
        End If
      Next

      For Each matchedItem In itemsWithTagList
        Dim itemNode As New XmlDocument
        Dim location As String = matchedItem.SavedLocation
        Dim libraryName As String = matchedItem.SavedLibraryName

        If Not itemsWithtagListByUrl.ContainsKey(location) Then
          itemsWithtagListByUrl.Add(location, New Dictionary(Of IOutlookData, String))
        End If
        itemsWithtagListByUrl(location).Add(matchedItem, libraryName)
      Next
    End If

    ' The prompt case: tagged items in more than one location, or tagged items alongside untagged
    ' ones.
    If itemsWithtagListByUrl.Count > 1 OrElse (itemsWithtagListByUrl.Count > 0 AndAlso itemDataToSave.Count > 0) Then
      If IsNothing(sourceEmailUploader) Then
        ' Yes saves everything together through one dialog. No saves each location's tagged items
        ' in place and leaves the untagged ones for the dialog. Cancel abandons the whole
        ' operation.
        Dim userInput = DMFMessageBox.ShowYesNoCancel(DMFLanguageCentre._ConfirmTrackingTagMultipleLocations())
        If userInput = System.Windows.Forms.DialogResult.Yes Then
          For Each individualItem In itemsWithTagList
            itemDataToSave.Add(individualItem)
          Next
          isMultipleReplaceOrSave = True
        ElseIf userInput = System.Windows.Forms.DialogResult.No Then
          ' Each location gets its own uploader and its own awaited SaveEmailObjectsAsync call.
          ' ItemData is refilled per location because the uploader's args is outlookItems itself.
          For Each dictionary In itemsWithtagListByUrl
            outlookItems.ItemData.Clear()
            Dim server As Object = String.Empty
            Dim libraryName As String = String.Empty
            For Each details In dictionary.Value
              outlookItems.ItemData.Add(details.Key)
              ' Server and library come from the group's last item, since the loop keeps
              ' overwriting them.
              server = details.Key.WebAppUrl
              libraryName = details.Value
            Next
            emailListUploader = New EmailListFileUploader(dictionary.Key, libraryName, libraryName, ServerCollection.Current(server))
            emailListUploader.args = outlookItems

            cls = New clsOutlookExplorer

            Await cls.SaveEmailObjectsAsync(emailListUploader, outlookMefExplorer, sCurrentUser, False, EmailRulesOptions.None, True, Nothing)
            cls.Dispose()
            cls = Nothing
          Next

          ' The per-location saves are finished; if no untagged items remain, this Nothing is what
          ' the method returns.
          emailListUploader = Nothing
        ElseIf userInput = System.Windows.Forms.DialogResult.Cancel Then
          Return Nothing
        End If
      Else

        ' Any original not already in the list (matched by EntryId) is re-added as a clone, so
        ' tagged and untagged items all go to the caller's location.
        emailListUploader = sourceEmailUploader
        For Each originalItem In outlookItems.ItemData
          Dim itemToSave = (From x As IOutlookData In itemDataToSave
                            Where x.EntryId = originalItem.EntryId).FirstOrDefault
          If IsNothing(itemToSave) Then
            itemDataToSave.Add(CType(originalItem.Clone, IOutlookData))
          End If

        Next
      End If
    ElseIf itemsWithtagListByUrl.Count = 1 Then
      ' Reached only with one tagged location and no untagged items, since otherwise the prompt
      ' branch runs. ItemData becomes that location's tagged items.
      outlookItems.ItemData.Clear()

      Dim dictionary = itemsWithtagListByUrl.FirstOrDefault
      Dim libraryName As String = String.Empty

      For Each kvp In dictionary.Value
        outlookItems.ItemData.Add(kvp.Key)
        libraryName = kvp.Value
      Next
      If IsNothing(sourceEmailUploader) Then
        ' At the LocationSuggestion level the tagged location is used directly without a dialog.
        ' Its server key is the authority part of the location URL.
        If DMFSettings.Current.PredictiveEmailFilingLevel.Value = PredictiveFilingLevel.LocationSuggestion Then
          Dim server As String = DMFStringProcessing.GetPathAuthority(dictionary.Key)
          emailListUploader = New EmailListFileUploader(dictionary.Key, libraryName, libraryName, ServerCollection.Current(server))

          If IsNothing(outlookItems.SupportedSuggestedLocationProviders) AndAlso outlookItems.ItemData.Count > 0 Then
            Dim showNotification As Boolean = True
            ' Uses the same HasLicence and NearExpiry rule as the earlier notice.
            If Convert.ToBoolean(licenceDoc.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) = True Then
              If Not Convert.ToBoolean(licenceDoc.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) Then
                showNotification = False
              ElseIf licenceDoc.DocumentElement.Attributes.GetNamedItem("LicenceStatus").Value <> LicenceStatus.NearExpiry.ToString Then
                showNotification = False
              End If
            End If
            If showNotification Then
              ShowPefLicenseNotification(
              CType(licenceDoc.DocumentElement.Attributes.GetNamedItem("LicenceStatus").Value, LicenceStatus), Convert.ToDateTime(licenceDoc.DocumentElement.Attributes.GetNamedItem("LicenceExpiryDate").Value))
            End If
          End If
          ' On this path only the first item's tracking tag column is written.
          outlookItems.ItemData(0).EmailProperties.SetMvTrackingTagColumn(exactFileName, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString, outlookItems.ItemData(0).ExistingTagId)
        Else
          Dim uri As Uri = UrlUtility.CreateUri(dictionary.Key)
          ' Otherwise the dialog opens at the tagged location, so the user can confirm it or pick
          ' another.
          emailListUploader = ShowEmailSaveDialog(fileName, canChangeFileType, fileTypes, outlookItems.ItemData.Item(0), uri, outlookItems)
          If IsNothing(emailListUploader) Then
            Return Nothing

          End If
        End If
        ' If the chosen location differs from the tagged one (ignoring case), the tagged items are
        ' queued as clones for a normal save there. The uploader is also kept as
        ' sourceEmailUploader, so the final block reuses it instead of opening another dialog. If
        ' the location is the same, the list stays empty and the final block is skipped.
        If dictionary.Key.ToLower <> emailListUploader.Location.ToLower Then
          For Each foundItem In outlookItems.ItemData
            Dim itemToSave = (From x As IOutlookData In itemDataToSave
                        Where x.EntryId = foundItem.EntryId).FirstOrDefault
            If IsNothing(itemToSave) Then
              itemDataToSave.Add(CType(foundItem.Clone(), IOutlookData))
            End If
          Next
          sourceEmailUploader = emailListUploader
        End If
      Else
        emailListUploader = sourceEmailUploader
        If dictionary.Key.ToLower <> emailListUploader.Location.ToLower Then
          For Each foundItem In outlookItems.ItemData
            Dim itemToSave = (From x As IOutlookData In itemDataToSave
                        Where x.EntryId = foundItem.EntryId).FirstOrDefault
            If IsNothing(itemToSave) Then
              itemDataToSave.Add(CType(foundItem.Clone(), IOutlookData))
            End If
          Next
        End If
        outlookItems.ItemData(0).EmailProperties.SetMvTrackingTagColumn(exactFileName, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString, outlookItems.ItemData(0).ExistingTagId)
      End If
      emailListUploader.args = outlookItems
    Else
      ' With no tagged items, ItemData becomes the clone list.
      outlookItems.ItemData.Clear()
      For Each x In itemDataToSave
        outlookItems.ItemData.Add(x)
      Next
    End If

    ' Runs only when items still need a location or tags; with an empty list, the uploader chosen
    ' above is returned unchanged.
    If itemDataToSave.Count > 0 Then
      If itemsWithtagListByUrl.Count > 0 Then
        ' Rebuilt from the list, skipping any later item whose FileName repeats an earlier one.
        outlookItems.ItemData.Clear()
        For Each x In itemDataToSave
          If IsNothing(
          (From y As IOutlookData In outlookItems.ItemData
           Where y.FileName = x.FileName).FirstOrDefault) Then
            outlookItems.ItemData.Add(x)
          End If
        Next
      End If
      Dim suggestedLocations As New Dictionary(Of String, String)
      Dim location As String = String.Empty
      Dim libraryName As String = String.Empty
      If IsNothing(itemDataToSave(0)) = False AndAlso
       IsNothing(itemDataToSave(0).SuggestedLocations) = False AndAlso
       itemDataToSave(0).SuggestedLocations.Count > 0 Then
        suggestedLocations = itemDataToSave(0).SuggestedLocations
      End If

      ' The dialog starts at the first item's saved location when it carries a tag, otherwise at
      ' the caller's uploader location; failing both it stays empty.
      If IsNothing(itemDataToSave(0)) = False AndAlso
      Not String.IsNullOrEmpty(itemDataToSave(0).ExistingTagId) Then
        Dim itemConfiguration As New XmlDocument
        location = itemDataToSave(0).SavedLocation
        libraryName = itemDataToSave(0).UrlDisplayName
      ElseIf IsNothing(sourceEmailUploader) = False Then
        location = sourceEmailUploader.Location
        libraryName = sourceEmailUploader.UrlDisplayName
      End If

      ' The dialog is skipped only when an uploader already exists (from the caller or the
      ' single-location path) and there was no Yes to the prompt.
      If isMultipleReplaceOrSave OrElse IsNothing(sourceEmailUploader) Then
        Dim locationUri As Uri = UrlUtility.CreateUri(location)
        emailListUploader = ShowEmailSaveDialog(fileName, canChangeFileType, fileTypes, itemDataToSave.Item(0), locationUri, outlookItems)

        If IsNothing(emailListUploader) Then
          Return Nothing

        End If

      Else
        emailListUploader = sourceEmailUploader
      End If

      outlookItems.IncomingFieldCondition = fieldCondition
      Dim outlookMailItem As Object = Nothing

      For Each originalItem In itemDataToSave
        ' Tagging needs an exact file name and no skip flag. Each item's Outlook object is fetched
        ' by EntryId and released at the end of its iteration.
        If (Not String.IsNullOrEmpty(exactFileName) AndAlso skipSaveDialogPrompt = False) Then
          outlookMailItem = Utils.GetItemFromId(outlookItems.OlNamespace, originalItem.EntryId, outlookItems.StoreId)

          Dim isPreviouslyTagged As Boolean = False
          Dim existingTag As Object = String.Empty

          ' A prior tag is found by matching FileName against the tagged list; when found, its tag
          ' id is copied onto the item.
          Dim originalItemToReplace = (From x As IOutlookData In itemsWithTagList
                                      Where x.FileName = originalItem.FileName).FirstOrDefault

          If IsNothing(originalItemToReplace) = False Then
            existingTag = (From x As IOutlookData In itemsWithTagList
                                    Where x.FileName = originalItem.FileName).FirstOrDefault().ExistingTagId
            isPreviouslyTagged = True
            originalItem.ExistingTagId = CType(existingTag, String)
          End If

          Dim urlToCheck As String = String.Empty

          ' The server key is the uploader's server path, or the authority of its location when it
          ' has no server. Tags are added only if that server's AssignPredictiveEmailFilingTags is
          ' set.
          If IsNothing(emailListUploader.Server) Then
            urlToCheck = DMFStringProcessing.GetPathAuthority(emailListUploader.Location)
          Else
            urlToCheck = emailListUploader.Server.path.OriginalString
          End If
          If ServerCollection.Current.Item(urlToCheck).AssignPredictiveEmailFilingTags Then
            Dim newTagId As String = AddTrackingTag(oOutlookApp, outlookMailItem, outlookItems, originalItem, sCurrentUser, emailListUploader.Location, emailListUploader.ListName, emailListUploader.UrlDisplayName, urlToCheck, Nothing, CType(existingTag, String), isPreviouslyTagged)
            originalItem.NewTagId = newTagId
            ' Without providers and with a licence, only a changed tag is swapped into the subject
            ' and tracking tag column. A first-time tag (empty existingTag) leaves the subject
            ' untouched.
            If IsNothing(outlookItems.SupportedSuggestedLocationProviders) Then
              If Convert.ToBoolean(licenceDoc.DocumentElement.Attributes.GetNamedItem("HasLicence").Value) = True Then
                Dim saveSubject As String = originalItem.Subject
                Dim saveFileName As String = originalItem.FileName
                If DMFSettings.Current.RemoveInvalidChars.Value Then
                  saveFileName = DMFStringProcessing.RemoveInvalidCharacters(saveFileName, emailListUploader.Server, True)
                End If
                If String.IsNullOrEmpty(CType(existingTag, String)) = False Then

                  If existingTag <> newTagId Then
                    originalItem.Subject = originalItem.ReplaceEmailTag(saveSubject, newTagId, CType(existingTag, String), isPreviouslyTagged)
                    originalItem.EmailProperties.EmailProp_Subject = originalItem.Subject
                    originalItem.EmailProperties.SetMvTrackingTagColumn(exactFileName, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString, newTagId)
                  End If
                End If
              End If

            Else

              Try
                'Get the filename with subject
                Dim saveFileName As String = originalItem.FileName
                If DMFSettings.Current.RemoveInvalidChars.Value Then
                  saveFileName = DMFStringProcessing.RemoveInvalidCharacters(saveFileName, emailListUploader.Server, True)
                End If

                ' With providers, the file name is rebuilt instead. The mail item is fetched
                ' through the MAPI namespace in the active explorer's current folder store, its
                ' name is formatted, and the new tag replaces the existing one.
                If String.IsNullOrEmpty(CStr(originalItem.GetNewTagForSubject)) = False Then
                  Dim newTagMailItem As Object = Utils.GetItemFromId(oOutlookApp.GetNamespace("MAPI"), originalItem.EntryId, oOutlookApp.ActiveExplorer.CurrentFolder.StoreID)
                  Try
                    Dim formattedFileName As String = Utils.GetClsOutlook().GetFormattedFilename(newTagMailItem, False, "", originalItem.GetNewTagForSubject)
                    originalItem.FileName = originalItem.ReplaceEmailTag(formattedFileName, newTagId, CType(existingTag, String), isPreviouslyTagged)
                  Finally
                    If Not IsNothing(newTagMailItem) Then Marshal.ReleaseComObject(newTagMailItem)
                  End Try
                End If

                'Get the filename with existing tagged subject
                If String.IsNullOrEmpty(originalItem.GetExistingTagForSubject) = False Then
                  ' Any existing tag is then removed from a freshly formatted name. If fetching or
                  ' formatting fails, the tag is removed from the current FileName instead.
                  Dim existingTagMailItem As Object = Nothing
                  Try
                    existingTagMailItem = Utils.GetItemFromId(oOutlookApp.GetNamespace("MAPI"), originalItem.EntryId, oOutlookApp.ActiveExplorer.CurrentFolder.StoreID)
                    Dim fn As String = Utils.GetClsOutlook().GetFormattedFilename(existingTagMailItem, False, "", originalItem.GetExistingTagForSubject())
                    originalItem.FileName = originalItem.RemoveExistingEmailTag(fn, originalItem.ExistingTagId)
                  Catch ex As Exception
                    originalItem.FileName = originalItem.RemoveExistingEmailTag(originalItem.FileName, originalItem.ExistingTagId)
                  Finally
                    If Not IsNothing(existingTagMailItem) Then Marshal.ReleaseComObject(existingTagMailItem)
                  End Try
                End If

                ' The extension is forced to match SaveEmailsAsEml. GetExtension keeps its leading
                ' dot and the compare is lower-cased, so .MSG equals .msg. Example: "Report."
                ' becomes "Report.msg" and "Report.txt" becomes "Report.txt.msg".
                Dim extension As String = If(DMFSettings.Current.SaveEmailsAsEml.Value = True, ".eml", ".msg")

                If Path.HasExtension(originalItem.FileName) = False Then
                  originalItem.FileName = String.Concat(originalItem.FileName.TrimEnd("."c), extension)
                Else
                  If Path.GetExtension(originalItem.FileName).TrimEnd("."c).ToLower <> extension Then
                    originalItem.FileName = String.Concat(originalItem.FileName.TrimEnd("."c), extension)
                  End If
                End If
                originalItem.EmailProperties.FileName = originalItem.FileName

              Catch ex As Exception
                DMFUtilities.Trace.WriteWarning("Unable to set the filename with the existing tag - " & ex.ToString)

              End Try

              ' Runs even when renaming failed, so on this path the column always receives the new
              ' tag.
              originalItem.EmailProperties.SetMvTrackingTagColumn(exactFileName, DMFSettings.Current.PredictiveEmailFilingType.Value.ToString, newTagId)
            End If
          End If

          ' Released per item because a new COM object is fetched on each iteration.
          Marshal.ReleaseComObject(outlookMailItem)
          outlookMailItem = Nothing
        End If

      Next
      ' args points at outlookItems, whose ItemData was rebuilt above.
      emailListUploader.args = outlookItems

    End If

    Return emailListUploader
  End Function

  ''' <summary>
  ''' The save dialog (018's WPF SaveDialog) for the item, starting at the location: returns the uploader for the library the user
  ''' picked, with the items' file names in the chosen format, or Nothing when the dialog is cancelled (an empty list URL). A
  ''' method of its own, so that ProcessEmailAsync's paths without the dialog load no WPF type.
  ''' </summary>
  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Shared Function ShowEmailSaveDialog(fileName As String, canChangeFileType As Boolean, fileTypes As List(Of String), outlookData As IOutlookData,
                                              location As Uri, outlookItems As IOutlookItems) As EmailListFileUploader
    Dim emailSaveDialog As New SaveDialog(fileName, canChangeFileType, fileTypes, outlookData, Nothing, location)
    emailSaveDialog.ShowDialog()
    If String.IsNullOrEmpty(emailSaveDialog.ListFullURL) Then
      Return Nothing
    End If
    ' File names take the chosen format, and the uploader reads its values from the dialog, before
    ' Close is called.
    UpdateFileExtensionInFileNames(outlookItems, emailSaveDialog)
    Dim emailListUploader As New EmailListFileUploader(emailSaveDialog.ListFullURL, emailSaveDialog.ListName, emailSaveDialog.UrlDisplayName, emailSaveDialog.Server)
    emailSaveDialog.Close()
    Return emailListUploader
  End Function

End Class
