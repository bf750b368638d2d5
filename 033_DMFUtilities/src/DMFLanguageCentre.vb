''' <summary>
''' Static lookup for user-facing texts. Every member reads s_translations, so
''' SetTranslationsDictionary must run before any of them; until then the lookup throws
''' NullReferenceException. A key missing from the dictionary comes back as Nothing, and the
''' ToString that follows throws as well. Most members run the entry through String.Format and then
''' turn the literal sequence \n\r into a CR LF pair.
''' </summary>
Public Class DMFLanguageCentre
    ''' <summary>
    ''' These are language display names, not culture codes. Nothing in this class passes them to
    ''' CultureInfo.
    ''' </summary>
    Public Const Lang_Russian As String = "Russian"
    ''' <summary>
    ''' Each value is a compile-time constant, so any assembly that uses it holds its own copy of
    ''' the text; if a value changes here, those callers keep the old text until they are rebuilt. A
    ''' plain = comparison under VB's default Option Compare Binary is case-sensitive, so "english"
    ''' does not equal this value.
    ''' </summary>
    Public Const Lang_English As String = "English"
    ''' <summary>
    ''' The only value containing spaces and a hyphen. Code that compares a stored language name
    ''' against it must match the whole text, both spaces included.
    ''' </summary>
    Public Const Lang_ChineseSimplified As String = "Chinese - Simplified"
    Public Const Lang_German As String = "German"
    Public Const Lang_Italian As String = "Italian"
    Public Const Lang_French As String = "French"
    Public Const Lang_Spanish As String = "Spanish"
    Public Const Lang_Dutch As String = "Dutch"
    Public Const Lang_Portuguese As String = "Portuguese"
    ''' <summary>
    ''' The set has ten names. SetLanguageForCurrentThread works from culture names taken from
    ''' settings or the registry and never compares them with these constants, so adding a name here
    ''' changes nothing about which culture a thread gets.
    ''' </summary>
    Public Const Lang_Japanese As String = "Japanese"

    ''' <summary>
    ''' One dictionary for the whole process, shared by every thread. It is Nothing until
    ''' SetTranslationsDictionary is called, and each call replaces it.
    ''' </summary>
    Private Shared s_translations As System.Windows.ResourceDictionary
    ''' <summary>
    ''' Should pass in the translations within the app.resources as a resourcedictionary
    ''' </summary>
    ''' <param name="translations">The resource dictionary that contains all translations</param>
    Public Shared Sub SetTranslationsDictionary(translations As Windows.ResourceDictionary)
        ' Keeps a reference to the caller's dictionary. Entries later added to or changed in that
        ' same instance show up in every lookup.
        s_translations = translations
    End Sub

    ''' <summary>
    ''' The key has two underscores after DMF, like most members whose names start with an
    ''' underscore. The lookup matches the key text exactly, so the same words with a single
    ''' underscore after DMF would not be found.
    ''' </summary>
    Public Shared Function _FileOrLocationNotFoundOrNoAccess() As String
        ' Shared pattern for the members without arguments. String.Format still parses the text
        ' even with no arguments, so a translation containing {0} or a lone brace throws
        ' FormatException, and a doubled brace {{ comes back as one brace. VB strings have no
        ' escape sequences, so "\n\r" here is four characters: backslash, n, backslash, r, exactly
        ' as typed in the resource. "Line one\n\rLine two" comes back as two lines. A translation
        ' written with \r\n instead is left unchanged.
        Return String.Format(s_translations.Item("_DMF__FileOrLocationNotFoundOrNoAccess").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' This member carries the DMF prefix in its own name, and its key has a single underscore
    ''' after DMF, matching the method name letter for letter.
    ''' </summary>
    Public Shared Function _DMF_ManageOfflineFiles() As String
        Return String.Format(s_translations.Item("_DMF_ManageOfflineFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Paired with _DMF_ManageOfflineFiles. Both are plain labels with no format arguments, so a
    ''' {0} in either entry throws FormatException.
    ''' </summary>
    Public Shared Function _DMF_UploadOfflineFiles() As String
        ' The key carries an Outlook suffix that the method name lacks.
        Return String.Format(s_translations.Item("_DMF_UploadOfflineFilesOutlook").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A close neighbour of _FileOrLocationNotFoundOrNoAccess, but it reads a separate key. Editing
    ''' one entry leaves the other text as it was.
    ''' </summary>
    Public Shared Function _FileNotFoundOrNoAccess() As String
        Return String.Format(s_translations.Item("_DMF__FileNotFoundOrNoAccess").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The method name ends in Prompt but the key ends at RequireCheckout, so a search of the
    ''' resources for the method name will not find its entry.
    ''' </summary>
    Public Shared Function _RequireCheckoutPrompt() As String
        Return String.Format(s_translations.Item("_DMF__RequireCheckout").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _Sites keeps the leading underscore in the method name. Libraries, DocumentSets and Folders
    ''' below drop it, yet all four read keys with two underscores after DMF.
    ''' </summary>
    Public Shared Function _Sites() As String
        Return String.Format(s_translations.Item("_DMF__Sites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' No leading underscore on this method, but the key still has the double underscore, as for
    ''' _Sites.
    ''' </summary>
    Public Shared Function Libraries() As String
        Return String.Format(s_translations.Item("_DMF__Libraries").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function DocumentSets() As String
        Return String.Format(s_translations.Item("_DMF__DocumentSets").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function Folders() As String
        Return String.Format(s_translations.Item("_DMF__Folders").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' No leading underscore on the method, and a single underscore after DMF in the key, unlike
    ''' the neighbouring members.
    ''' </summary>
    Public Shared Function CreateNewKeyword() As String
        Return String.Format(s_translations.Item("_DMF_CreateNewKeyword").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' A plain label. With no arguments passed, any brace in this entry either throws
    ''' FormatException or, when doubled, collapses to one brace.
    ''' </summary>
    Public Shared Function _LibrariesToIgnore() As String
        Return String.Format(s_translations.Item("_DMF__LibrariesToIgnore").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _SearchViewsGroup and _SearchTab read keys that match their names. _LibraryViewsGroup and
    ''' _HomeTab further down follow the same pattern.
    ''' </summary>
    Public Shared Function _SearchViewsGroup() As String
        Return String.Format(s_translations.Item("_DMF__SearchViewsGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SearchTab() As String
        Return String.Format(s_translations.Item("_DMF__SearchTab").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Tooltip text without arguments, so the entry cannot carry a count of changes; any number
    ''' would have to be added by the caller.
    ''' </summary>
    Public Shared Function _ChangesToolTip() As String
        ' Reads _DMF__ChangesAvailable; the key name differs from the method name.
        Return String.Format(s_translations.Item("_DMF__ChangesAvailable").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _SearchThisSite matches its key, while _SearchThisHub just below does not. The two cannot
    ''' share an entry by accident, because their keys differ.
    ''' </summary>
    Public Shared Function _SearchThisSite() As String
        Return String.Format(s_translations.Item("_DMF__SearchThisSite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SearchThisHub() As String
        ' Reads _DMF_SearchHubCommand; the key name differs from the method name.
        Return String.Format(s_translations.Item("_DMF_SearchHubCommand").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' location fills {0}. A Nothing location formats as an empty slot, so the message still
    ''' builds, only without a place name. Only one argument is passed, so a {1} or higher in the
    ''' template throws FormatException.
    ''' </summary>
    Public Shared Function _SearchLocationRestriction(location As String) As String
        ' Replace runs after Format, so a \n\r typed inside location is also turned into a line
        ' break. Braces inside location are not parsed, because only the template is treated as a
        ' format string.
        Return String.Format(s_translations.Item("_DMF__SearchLocationRestricted").ToString(), location).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' An unset dictionary still throws NullReferenceException here, because s_translations.Item is
    ''' read even though ToString is not called on it. A hubTitle of Nothing gives a pair of empty
    ''' quotes after the label, so with a label of Hub the location reads Hub "".
    ''' </summary>
    Public Shared Function _SearchHubRestriction(hubTitle As String) As String
        ' The label and the quoted title are built first and then passed in as the location.
        ' Interpolation turns a Nothing from a missing _DMF_Hub key into an empty string rather
        ' than throwing. With a label of Hub and a title of Finance, the location reads Hub
        ' "Finance". The \n\r replacement in _SearchLocationRestriction also applies to this
        ' composed text.
        Return _SearchLocationRestriction(
            $"{s_translations.Item("_DMF_Hub")} ""{hubTitle}""")
    End Function

    ''' <summary>
    ''' Reads a different key from _AccessDenied further down, so the two texts can be worded
    ''' independently.
    ''' </summary>
    Public Shared Function _AccessDeniedForFileOrLocation() As String
        Return String.Format(s_translations.Item("_DMF__AccessDeniedForFileOrLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DontShowMessageAgain() As String
        Return String.Format(s_translations.Item("_DMF__DontShowMessageAgain").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' filename fills {0}. _PDFDecryptPassword has the same shape but reads its own key, so the two
    ''' prompts can differ in wording.
    ''' </summary>
    Public Shared Function _PDFPasswordPrompt(filename As String) As String
        Return String.Format(s_translations.Item("_DMF__PDFPasswordPrompt").ToString(), filename).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _NoActiveDocument, _NoActiveWorkbook and _NoActivePresentation read three separate keys.
    ''' Nothing here picks between them; the caller chooses the one that fits the current host.
    ''' </summary>
    Public Shared Function _NoActiveDocument() As String
        Return String.Format(s_translations.Item("_DMF__NoActiveDocument").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NoActiveWorkbook() As String
        Return String.Format(s_translations.Item("_DMF__NoActiveWorkbook").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NoActivePresentation() As String
        Return String.Format(s_translations.Item("_DMF__NoActivePresentation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A plain label whose key matches the method name after the _DMF__ prefix.
    ''' </summary>
    Public Shared Function _CreateDocumentSet() As String
        Return String.Format(s_translations.Item("_DMF__CreateDocumentSet").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CreateMapiFolderForFavourites() As String
        Return String.Format(s_translations.Item("_DMF__CreateMapiFolderForFavourites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SearchMaskNotFound() As String
        Return String.Format(s_translations.Item("_DMF__SearchMaskNotFound").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ShowSearchCriteria() As String
        Return String.Format(s_translations.Item("_DMF__ShowSearchCriteria").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate from P40_Clear and _ClearAll. Each reads its own key, so the same word may be
    ''' translated differently in each place.
    ''' </summary>
    Public Shared Function _ClearFilter() As String
        Return String.Format(s_translations.Item("_DMF__ClearFilter").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Single underscore after DMF in the key, unlike most underscore-named methods.
    ''' P104_NoFilesWereFoundThatMatchTheFilterText and _NoFilterMatches read other keys with
    ''' related wording.
    ''' </summary>
    Public Shared Function _NoFilesMatchFilter() As String
        Return String.Format(s_translations.Item("_DMF_NoFilesMatchFilter").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The keys keep the British spelling Favourite used in the method name, while
    ''' _DescriptionAddToFavorites and _FavoriteDeleteCheck use Favorite. Because lookups are exact,
    ''' each spelling has to appear in the dictionary as written.
    ''' </summary>
    Public Shared Function _DescriptionMoveFavourite() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionMoveFavourite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionOpenVersion() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionOpenVersion").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MoveFavourite() As String
        Return String.Format(s_translations.Item("_DMF__MoveFavourite").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' A plain message. Permission details, if any, are not passed in, so the entry must be
    ''' complete on its own.
    ''' </summary>
    Public Shared Function _NoFolderCreatePermission() As String
        Return String.Format(s_translations.Item("_DMF__NoFolderCreatePermission").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' url fills {0}. A url containing braces is not parsed, because it is an argument and not part
    ''' of the template.
    ''' </summary>
    Public Shared Function _CannotNavigateToLocation(url As String) As String
        Return String.Format(s_translations.Item("_DMF__CannotNavigateToLocation").ToString(), url).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Distinct from _FilePathOrUrlTooLong, _FilePathTooLong and _FileUrlTooLong further down. Only
    ''' the last two take the offending path or URL as {0}.
    ''' </summary>
    Public Shared Function _FileNameOrUrlTooLong() As String
        Return String.Format(s_translations.Item("_DMF__FileNameOrUrlTooLong").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' A different key from _LoadFavouritesAndRecentFilesStatus, although the wording is related.
    ''' Both are plain texts with no arguments.
    ''' </summary>
    Public Shared Function _FavouritesRecentsLoadingStatus() As String
        Return String.Format(s_translations.Item("_DMF__FavouritesRecentsLoadingStatus").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' favname fills {0}. A Nothing favname leaves the slot empty rather than throwing.
    ''' </summary>
    Public Shared Function _FavouriteExists(favname As String) As String
        Return String.Format(s_translations.Item("_DMF__FavouriteExists").ToString(), favname).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Paired with _SecondStageRecycleBinItems. Each reads its own key and takes no arguments.
    ''' </summary>
    Public Shared Function _FirstStageRecycleBinItems() As String
        Return String.Format(s_translations.Item("_DMF__FirstStageRecycleBinItems").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _DeleteSelection, _DeleteGroup and _MoveFavouritesGroup are plain labels. None takes the
    ''' name of the group or selection.
    ''' </summary>
    Public Shared Function _DeleteSelection() As String
        Return String.Format(s_translations.Item("_DMF__DeleteSelection").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DeleteGroup() As String
        Return String.Format(s_translations.Item("_DMF__DeleteGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MoveFavouritesGroup() As String
        Return String.Format(s_translations.Item("_DMF__MoveFavouritesGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _RenameFavouriteMessage is the longer prompt and _RenameFavourite the shorter caption; both
    ''' read separate keys and take no arguments.
    ''' </summary>
    Public Shared Function _RenameFavouriteMessage() As String
        Return String.Format(s_translations.Item("_DMF__RenameFavouriteMessage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RenameFavourite() As String
        Return String.Format(s_translations.Item("_DMF__RenameFavourite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RemoveFavourite() As String
        Return String.Format(s_translations.Item("_DMF__RemoveFavourite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' children is a string, so a format such as {1:N0} in the translation is ignored, because
    ''' String is not IFormattable.
    ''' </summary>
    Public Shared Function P218_SiteXHasYChildnodes(site As String, children As String) As String
        ' {0} is the site and {1} the child count. The count is already a string, so its
        ' formatting is the caller's.
        Return String.Format(s_translations.Item("_DMF_P218_SiteXHasYChildnodes").ToString(), site, children).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Either argument may be Nothing and then shows as an empty slot. If the template omits one of
    ''' the two slots, that argument is dropped without error.
    ''' </summary>
    Public Shared Function _LockedExclusively(filepath As String, user As String) As String
        ' {0} is the file path and {1} the user.
        Return String.Format(s_translations.Item("_DMF__LockedExclusively").ToString(), filepath, user).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _UnexpectedErrorOccurred, _UnexpectedError and _GenericError read three distinct keys. None
    ''' of them takes error details as an argument.
    ''' </summary>
    Public Shared Function _UnexpectedErrorOccurred() As String
        Return String.Format(s_translations.Item("_DMF__UnexpectedErrorOccurred").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ServerNotInRegistry() As String
        Return String.Format(s_translations.Item("_DMF__ServerNotInRegistry").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate from _ClearAll and _ClearAllDefaults. The three similar labels do not share a key.
    ''' </summary>
    Public Shared Function _RemoveAll() As String
        Return String.Format(s_translations.Item("_DMF__RemoveAll").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Single underscore after DMF in the key. The invalid characters are not listed by this
    ''' member; _ValueContainsInvalidChars is the one that inserts a list.
    ''' </summary>
    Public Shared Function _FilenamesContainInvalidChars() As String
        Return String.Format(s_translations.Item("_DMF_FilenamesContainInvalidChars").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AddServer() As String
        Return String.Format(s_translations.Item("_DMF__AddServer").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The argument-free form. P206_UserChoseNotToOverwrite reads another key and puts the item
    ''' into {0}.
    ''' </summary>
    Public Shared Function _UserChoseNotToOverwrite() As String
        Return String.Format(s_translations.Item("_DMF__UserChoseNotToOverwrite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _SimpleOverWriteMulti and _SimpleOverWriteSingle choose wording by count through separate
    ''' keys; no number is formatted in, so the caller picks one of the two.
    ''' </summary>
    Public Shared Function _SimpleOverWriteMulti() As String
        Return String.Format(s_translations.Item("_DMF__SimpleOverWriteMulti").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SimpleOverWriteSingle() As String
        Return String.Format(s_translations.Item("_DMF__SimpleOverWriteSingle").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A column-style label. The size figure itself is not formatted here.
    ''' </summary>
    Public Shared Function _Size() As String
        Return String.Format(s_translations.Item("_DMF__Size").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SelectTheFolderToDownloadTo() As String
        Return String.Format(s_translations.Item("_DMF__SelectTheFolderToDownloadTo").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A plain caption for delete progress or results. Counts come from elsewhere, since no
    ''' argument is taken.
    ''' </summary>
    Public Shared Function _SharePointDeleteDetails() As String
        Return String.Format(s_translations.Item("_DMF__SharePointDeleteDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _FilesDeleted() As String
        Return String.Format(s_translations.Item("_DMF__FilesDeleted").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _All() As String
        Return String.Format(s_translations.Item("_DMF__All").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _Opened and _Modified are single-word labels read from separate keys.
    ''' </summary>
    Public Shared Function _Opened() As String
        Return String.Format(s_translations.Item("_DMF__Opened").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Modified() As String
        Return String.Format(s_translations.Item("_DMF__Modified").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _TogglePreview() As String
        Return String.Format(s_translations.Item("_DMF__TogglePreview").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Confirmation text with no file name; P98_FileSavedSuccessfullyToSharePoint is the form that
    ''' takes the name.
    ''' </summary>
    Public Shared Function _SavedToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__SavedToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _Compliance, _ComplianceContentType and ComplianceContentType read the compliance keys; the
    ''' last two read the same entry.
    ''' </summary>
    Public Shared Function _Compliance() As String
        Return String.Format(s_translations.Item("_DMF__Compliance").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Start of the version labels from _VersionDeleteAll to _VersionHistory. Their keys match
    ''' their method names after _DMF__, and none takes a version number.
    ''' </summary>
    Public Shared Function _VersionDeleteAll() As String
        Return String.Format(s_translations.Item("_DMF__VersionDeleteAll").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _VersionDeleteMinor() As String
        Return String.Format(s_translations.Item("_DMF__VersionDeleteMinor").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _VersionRestore() As String
        Return String.Format(s_translations.Item("_DMF__VersionRestore").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _VersionLatest() As String
        Return String.Format(s_translations.Item("_DMF__VersionLatest").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _VersionHistory() As String
        Return String.Format(s_translations.Item("_DMF__VersionHistory").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _Retry and _LocalServiceRetry read different keys; the second is a longer message, not a
    ''' button caption.
    ''' </summary>
    Public Shared Function _Retry() As String
        Return String.Format(s_translations.Item("_DMF__Retry").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _UnexpectedError() As String
        Return String.Format(s_translations.Item("_DMF__UnexpectedError").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' codes is already one string, so several codes must be joined by the caller. It fills {0}.
    ''' </summary>
    Public Shared Function _NoProductLicenseForCodes(codes As String) As String
        Return String.Format(s_translations.Item("_DMF__NoProductLicenseForCodes").ToString(), codes).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ResetTree() As String
        ' Reads the general _DMF__Reset entry, not one named for the tree.
        Return String.Format(s_translations.Item("_DMF__Reset").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Reads exactly the same entry as ComplianceContentType. Editing the entry changes what both
    ''' members return.
    ''' </summary>
    Public Shared Function _ComplianceContentType() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceContentType").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _ColumnFilter, _KeyFilters and _FilterApplied are plain labels read from keys of the same
    ''' names.
    ''' </summary>
    Public Shared Function _ColumnFilter() As String
        Return String.Format(s_translations.Item("_DMF__ColumnFilter").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _KeyFilters() As String
        Return String.Format(s_translations.Item("_DMF__KeyFilters").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _FilterApplied() As String
        Return String.Format(s_translations.Item("_DMF__FilterApplied").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Find() As String
        Return String.Format(s_translations.Item("_DMF__Find").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _OnlyShowFolders and _OnlyShowSitesAndLibs use double-underscore keys. The three methods
    ''' after them drop the leading underscore and read single-underscore keys.
    ''' </summary>
    Public Shared Function _OnlyShowFolders() As String
        Return String.Format(s_translations.Item("_DMF__OnlyShowFolders").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OnlyShowSitesAndLibs() As String
        Return String.Format(s_translations.Item("_DMF__OnlyShowSitesAndLibs").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Single underscore in the key, which otherwise matches the method name.
    ''' </summary>
    Public Shared Function OnlyShowSiteCollections() As String
        Return String.Format(s_translations.Item("_DMF_OnlyShowSiteCollections").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function OnlyShowHubsAndSite() As String
        ' The key says HubsOrSites, while the method says HubsAndSite.
        Return String.Format(s_translations.Item("_DMF_OnlyShowHubsOrSites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The key adds Show, which the method name lacks: OnlyItems reads _DMF_OnlyShowItems.
    ''' </summary>
    Public Shared Function OnlyItems() As String
        Return String.Format(s_translations.Item("_DMF_OnlyShowItems").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Uses the Favorite spelling in the key, unlike the Favourite keys used by _RemoveFavourite
    ''' and _RenameFavourite.
    ''' </summary>
    Public Shared Function _FavoriteDeleteCheck() As String
        Return String.Format(s_translations.Item("_DMF__FavoriteDeleteCheck").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _FavoriteMoveCheck() As String
        Return String.Format(s_translations.Item("_DMF__FavoriteMoveCheck").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' AlreadyExists reads this same key directly and puts its text into the middle of another
    ''' sentence. A change to this entry therefore shows up in both places.
    ''' </summary>
    Public Shared Function _Folder() As String
        Return String.Format(s_translations.Item("_DMF__Folder").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _FolderExists carries no folder name. AlreadyExists is the member that puts a name into an
    ''' "already exists" message.
    ''' </summary>
    Public Shared Function _FolderExists() As String
        Return String.Format(s_translations.Item("_DMF__FolderExists").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _FolderCreateFailed() As String
        Return String.Format(s_translations.Item("_DMF__FolderCreateFailed").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' People-picker labels from here to _PickPerson read keys matching their names and take no
    ''' arguments.
    ''' </summary>
    Public Shared Function _SelectPeopleAndGroups() As String
        Return String.Format(s_translations.Item("_DMF__SelectPeopleAndGroups").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Home() As String
        Return String.Format(s_translations.Item("_DMF__Home").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AccountName() As String
        Return String.Format(s_translations.Item("_DMF__AccountName").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Department() As String
        Return String.Format(s_translations.Item("_DMF__Department").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PickPerson() As String
        Return String.Format(s_translations.Item("_DMF__PickPerson").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Manage() As String
        Return String.Format(s_translations.Item("_DMF__Manage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The five _EDLS members keep that prefix in their keys and take no arguments. A {0} in any of
    ''' these entries throws FormatException.
    ''' </summary>
    Public Shared Function _EDLSInherit() As String
        Return String.Format(s_translations.Item("_DMF__EDLSInherit").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EDLSMustSelect() As String
        Return String.Format(s_translations.Item("_DMF__EDLSMustSelect").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EDLSPermissions() As String
        Return String.Format(s_translations.Item("_DMF__EDLSPermissions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EDLSStopInherit() As String
        Return String.Format(s_translations.Item("_DMF__EDLSStopInherit").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EDLSWarning() As String
        Return String.Format(s_translations.Item("_DMF__EDLSWarning").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _Share and _Clipboard are short labels with keys matching their names.
    ''' </summary>
    Public Shared Function _Share() As String
        Return String.Format(s_translations.Item("_DMF__Share").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Clipboard() As String
        Return String.Format(s_translations.Item("_DMF__Clipboard").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OpenCheckOut() As String
        Return String.Format(s_translations.Item("_DMF__OpenCheckOut").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Returns translated text only; nothing here throws NotImplementedException.
    ''' </summary>
    Public Shared Function _NotImplemented() As String
        Return String.Format(s_translations.Item("_DMF__NotImplemented").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Loading status text with no count or progress value in it.
    ''' </summary>
    Public Shared Function _LoadFavouritesAndRecentFilesStatus() As String
        Return String.Format(s_translations.Item("_DMF__LoadFavouritesAndRecentFilesStatus").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _LocalServiceRetry() As String
        Return String.Format(s_translations.Item("_DMF__LocalServiceRetry").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The short access-denied text. _AccessDeniedForFileOrLocation reads its own, separate entry.
    ''' </summary>
    Public Shared Function _AccessDenied() As String
        Return String.Format(s_translations.Item("_DMF__AccessDenied").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SlowOutlookOpen() As String
        Return String.Format(s_translations.Item("_DMF__SlowOutlookOpen").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DisableOutlookPreviewPane() As String
        Return String.Format(s_translations.Item("_DMF__DisableOutlookPreviewPane").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The key spells the extension MSG in capitals while the method name uses Msg. The exact key
    ''' text must be kept.
    ''' </summary>
    Public Shared Function _UseOutlookNamingConventionForMsgAttachments() As String
        Return String.Format(s_translations.Item("_DMF__UseOutlookNamingConventionForMSGAttachments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RemoveInvalidChars() As String
        Return String.Format(s_translations.Item("_DMF__RemoveInvalidChars").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A plain validation message; the invalid rules are not named in it.
    ''' </summary>
    Public Shared Function _InvalidRules() As String
        Return String.Format(s_translations.Item("_DMF__InvalidRules").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RightClickMessageToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__RightClickMessageToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RecycleBin() As String
        Return String.Format(s_translations.Item("_DMF__RecycleBin").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RefreshFavorites() As String
        Return String.Format(s_translations.Item("_DMF__RefreshFavorites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RestoreSelection() As String
        Return String.Format(s_translations.Item("_DMF__RestoreSelection").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Property labels from _MessageBody to _Property read keys matching their names and take no
    ''' arguments.
    ''' </summary>
    Public Shared Function _MessageBody() As String
        Return String.Format(s_translations.Item("_DMF__MessageBody").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MatchCase() As String
        Return String.Format(s_translations.Item("_DMF__MatchCase").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SubjectProperty() As String
        Return String.Format(s_translations.Item("_DMF__SubjectProperty").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ToProperty() As String
        Return String.Format(s_translations.Item("_DMF__ToProperty").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Conditions() As String
        Return String.Format(s_translations.Item("_DMF__Conditions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SentEmailConditionSettings() As String
        Return String.Format(s_translations.Item("_DMF__SentEmailConditionSettings").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SentEmailRules() As String
        Return String.Format(s_translations.Item("_DMF__SentEmailRules").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SentEmailRuleSettings() As String
        Return String.Format(s_translations.Item("_DMF__SentEmailRuleSettings").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Property() As String
        Return String.Format(s_translations.Item("_DMF__Property").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _AllWords and _AnyWords use double-underscore keys. _NoneOfTheseWords, just below, uses a
    ''' single underscore.
    ''' </summary>
    Public Shared Function _AllWords() As String
        Return String.Format(s_translations.Item("_DMF__AllWords").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AnyWords() As String
        Return String.Format(s_translations.Item("_DMF__AnyWords").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Single underscore after DMF, unlike its two siblings above.
    ''' </summary>
    Public Shared Function _NoneOfTheseWords() As String
        Return String.Format(s_translations.Item("_DMF_NoneOfTheseWords").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _From() As String
        Return String.Format(s_translations.Item("_DMF__From").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AddressRuleProperty() As String
        Return String.Format(s_translations.Item("_DMF__AddressRuleProperty").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _RenameFolder and _RenameDocSet read separate keys, as do the two delete confirmations that
    ''' follow. None of the four takes the item's name.
    ''' </summary>
    Public Shared Function _RenameFolder() As String
        Return String.Format(s_translations.Item("_DMF__RenameFolder").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RenameDocSet() As String
        Return String.Format(s_translations.Item("_DMF__RenameDocSet").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AreYouSureDeleteDocSet() As String
        Return String.Format(s_translations.Item("_DMF__AreYouSureDeleteDocSet").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AreYouSureDeleteFolder() As String
        Return String.Format(s_translations.Item("_DMF__AreYouSureDeleteFolder").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A label only; the setting it describes is not read here.
    ''' </summary>
    Public Shared Function _SaveOnSendLabel() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSendLabel").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A plain warning with no count of links.
    ''' </summary>
    Public Shared Function _DragContainsLinks() As String
        Return String.Format(s_translations.Item("_DMF__DragContainsLinks").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DuplicateCheckOption() As String
        Return String.Format(s_translations.Item("_DMF__DuplicateCheckOption").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _AutoCancelDuplicate, _AutoCancelNoContentType and _Cancelled all put filename into {0},
    ''' each from its own key.
    ''' </summary>
    Public Shared Function _AutoCancelDuplicate(filename As String) As String
        Return String.Format(s_translations.Item("_DMF__AutoCancelDuplicate").ToString(), filename).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AutoCancelNoContentType(filename As String) As String
        Return String.Format(s_translations.Item("_DMF__AutoCancelNoContentType").ToString(), filename).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Cancelled(filename As String) As String
        Return String.Format(s_translations.Item("_DMF__Cancelled").ToString(), filename).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _InvalidTerms and _NotAvailableForTagging take no term names, so the entries must read on
    ''' their own.
    ''' </summary>
    Public Shared Function _InvalidTerms() As String
        Return String.Format(s_translations.Item("_DMF__InvalidTerms").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NotAvailableForTagging() As String
        Return String.Format(s_translations.Item("_DMF__NotAvailableForTagging").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _QueryThrottleMessage through _GenericQuotaError are plain error texts with no details
    ''' passed in.
    ''' </summary>
    Public Shared Function _QueryThrottleMessage() As String
        Return String.Format(s_translations.Item("_DMF__QueryThrottleMessage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _GenericError() As String
        Return String.Format(s_translations.Item("_DMF__GenericError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _GenericQuotaError() As String
        Return String.Format(s_translations.Item("_DMF__GenericQuotaError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Edit() As String
        Return String.Format(s_translations.Item("_DMF__Edit").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _DontOverwriteExistingMessages and _DontPromptToOverwriteDuplicates are option labels read
    ''' from separate keys.
    ''' </summary>
    Public Shared Function _DontOverwriteExistingMessages() As String
        Return String.Format(s_translations.Item("_DMF__DontOverwriteExistingMessages").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DontPromptToOverwriteDuplicates() As String
        Return String.Format(s_translations.Item("_DMF__DontPromptToOverwriteDuplicates").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _LookupListPermissionError() As String
        Return String.Format(s_translations.Item("_DMF__LookupListPermissionError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' idfield fills {0}. The hash variant below takes no argument, so that entry cannot name a
    ''' field.
    ''' </summary>
    Public Shared Function _DestinationIDDuplicates(idfield As String) As String
        Return String.Format(s_translations.Item("_DMF__DestinationIDDuplicates").ToString(), idfield).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DestinationHashDuplicates() As String
        Return String.Format(s_translations.Item("_DMF__DestinationHashDuplicates").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DragDropError() As String
        Return String.Format(s_translations.Item("_DMF__DragDropError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate from _DestinationHashDuplicates above; each reads its own entry.
    ''' </summary>
    Public Shared Function _HashDuplicateFiles() As String
        Return String.Format(s_translations.Item("_DMF__HashDuplicateFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AttachmentError() As String
        Return String.Format(s_translations.Item("_DMF__AttachmentError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Destination() As String
        Return String.Format(s_translations.Item("_DMF__Destination").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _EmailAttachments and _EmailLinks are paired labels with no arguments.
    ''' </summary>
    Public Shared Function _EmailAttachments() As String
        Return String.Format(s_translations.Item("_DMF__EmailAttachments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EmailLinks() As String
        Return String.Format(s_translations.Item("_DMF__EmailLinks").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PropertySetError() As String
        Return String.Format(s_translations.Item("_DMF__PropertySetError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' fileName fills {0}, as in _PDFCannotPrint. _PDFEncrypted, after them, takes no name.
    ''' </summary>
    Public Shared Function _PDFDecryptPassword(fileName As String) As String
        Return String.Format(s_translations.Item("_DMF__PDFDecryptPassword").ToString(), fileName).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PDFCannotPrint(fileName As String) As String
        Return String.Format(s_translations.Item("_DMF__PDFCannotPrint").ToString(), fileName).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PDFEncrypted() As String
        Return String.Format(s_translations.Item("_DMF__PDFEncrypted").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SecondStageRecycleBinItems() As String
        Return String.Format(s_translations.Item("_DMF__SecondStageRecycleBinItems").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A button caption read from _DMF__SelectButton.
    ''' </summary>
    Public Shared Function _SelectButton() As String
        Return String.Format(s_translations.Item("_DMF__SelectButton").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A plain error text; nothing from the failing call is passed in.
    ''' </summary>
    Public Shared Function _GenericADPProviderError() As String
        Return String.Format(s_translations.Item("_DMF__GenericADPProviderError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _InvalidLibraryOrFolder(library As String, server As String) As String
        ' {0} is the library and {1} the server.
        Return String.Format(s_translations.Item("_DMF__InvalidLibraryOrFolder").ToString(), library, server).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _InvalidLocation and _InvalidFavorite take no arguments, unlike _InvalidLibraryOrFolder,
    ''' which takes two.
    ''' </summary>
    Public Shared Function _InvalidLocation() As String
        Return String.Format(s_translations.Item("_DMF__InvalidLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _InvalidFavorite() As String
        Return String.Format(s_translations.Item("_DMF__InvalidFavorite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NoValuesTip() As String
        Return String.Format(s_translations.Item("_DMF__NoValuesTip").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The lower-case mnu prefix appears in both the method name and the key, and must stay that
    ''' way for the lookup to match.
    ''' </summary>
    Public Shared Function _mnuCopyURL() As String
        Return String.Format(s_translations.Item("_DMF__mnuCopyURL").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AddendumPermissionEx() As String
        ' The key is all lower case. Keys must match the resource exactly, including case.
        Return String.Format(s_translations.Item("_DMF__addendumpermissionex").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A plain message with no count.
    ''' </summary>
    Public Shared Function _NoBCSResults() As String
        Return String.Format(s_translations.Item("_DMF__NoBCSResults").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OverwriteFilesReuse(fileCount As String) As String
        ' The count arrives as a string, so any number formatting is done by the caller.
        Return String.Format(s_translations.Item("_DMF__OverwriteFilesReuse").ToString(), fileCount).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The argument-free counterpart of _OverwriteFilesReuse; the two read different keys.
    ''' </summary>
    Public Shared Function _OverwriteFiles() As String
        Return String.Format(s_translations.Item("_DMF__OverwriteFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CorruptMessage() As String
        Return String.Format(s_translations.Item("_DMF__CorruptMessage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Shown when no terms match; the search text is not included.
    ''' </summary>
    Public Shared Function _NoMatchingTerms() As String
        Return String.Format(s_translations.Item("_DMF__NoMatchingTerms").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' limit is an Integer, so zero and negative values are printed as given: a limit of 0 gives
    ''' "&lt;line1&gt; 0." on the first line.
    ''' </summary>
    Public Shared Function _LargeNumberFilesError(limit As Integer) As String
        ' Both parts are used verbatim: no Format and no \n\r replacement, so a \n\r typed in
        ' these entries stays visible.
        Dim line1 As String = s_translations.Item("_DMF__MaxFilesExceededError1").ToString()
        ' The second part reads _DMF__MaxFilesExceededError2 here but _DMF__MaxFilesExceeded in
        ' the warning. Swapping those keys would turn one message into the other.
        Dim line2 As String = s_translations.Item("_DMF__MaxFilesExceededError2").ToString()
        ' Layout is "<line1> <limit>.", then CR LF, then line2. A limit of 500 gives "<line1>
        ' 500." on the first line. The number uses the current culture, but with the default
        ' integer format that adds no group separators.
        Return $"{line1} {limit}.{vbCrLf}{line2}"
    End Function
    ''' <summary>
    ''' Both entries are read before anything is built. A missing second entry therefore throws
    ''' NullReferenceException even when the first was found.
    ''' </summary>
    Public Shared Function _LargeNumberFilesWarning(limit As Integer) As String
        ' Shares its first line with _LargeNumberFilesError; only the second entry differs.
        Dim line1 As String = s_translations.Item("_DMF__MaxFilesExceededError1").ToString()
        Dim line2 As String = s_translations.Item("_DMF__MaxFilesExceeded").ToString()
        ' Same layout as _LargeNumberFilesError, so a limit of 250 gives "<line1> 250." then a new
        ' line holding the _DMF__MaxFilesExceeded text. Callers cannot tell the two messages apart
        ' by their first line.
        Return $"{line1} {limit}.{vbCrLf}{line2}"
    End Function
    ''' <summary>
    ''' The four check-in members pass version as {0}. It is a string, so a rendering such as 2.0 or
    ''' 1.5 comes from the caller, and a numeric format in the template has no effect on it.
    ''' </summary>
    Public Shared Function _CheckInMajor(version As String) As String
        Return String.Format(s_translations.Item("_DMF__CheckInMajor").ToString(), version).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CheckInMajorWithApproval(version As String) As String
        Return String.Format(s_translations.Item("_DMF__CheckInMajorWithApproval").ToString(), version).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _CheckInMinor(version As String) As String
        Return String.Format(s_translations.Item("_DMF__CheckInMinor").ToString(), version).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CheckInOverwrite(version As String) As String
        Return String.Format(s_translations.Item("_DMF__CheckInOverwrite").ToString(), version).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _SaveInvalidType and _FileCouldNotBeUploaded take no file name.
    ''' </summary>
    Public Shared Function _SaveInvalidType() As String
        Return String.Format(s_translations.Item("_DMF__SaveInvalidType").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _FileCouldNotBeUploaded() As String
        Return String.Format(s_translations.Item("_DMF__FileCouldNotBeUploaded").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function CopiedOrMovedFileCouldNotBeUpdated() As String
        ' No String.Format here, so braces in this entry are kept as written and never throw. Line
        ' breaks are still converted.
        Return s_translations.Item("_DMF_CopiedOrMovedFileCouldNotBeUpdated").ToString().Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function FileNotCheckedIn() As String
        ' Same as CopiedOrMovedFileCouldNotBeUpdated: braces are kept and line breaks are
        ' converted.
        Return s_translations.Item("_DMF_FileNotCheckedIn").ToString().Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _SelectionContainsFolders, _MoveNotSupported and _MoveSamePathError are plain messages that
    ''' name no paths.
    ''' </summary>
    Public Shared Function _SelectionContainsFolders() As String
        Return String.Format(s_translations.Item("_DMF__SelectionContainsFolders").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MoveNotSupported() As String
        Return String.Format(s_translations.Item("_DMF__MoveNotSupported").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MoveSamePathError() As String
        Return String.Format(s_translations.Item("_DMF__MoveSamePathError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate key from _ComplianceCannotExempt and _ComplianceRemoveExemption; each message is
    ''' worded on its own.
    ''' </summary>
    Public Shared Function _ComplianceNotExempt() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceNotExempt").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Print() As String
        Return String.Format(s_translations.Item("_DMF__Print").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' files is one string; a list of several names has to be joined by the caller before it fills
    ''' {0}.
    ''' </summary>
    Public Shared Function _PrintingUnsupported(files As String) As String
        Return String.Format(s_translations.Item("_DMF__PrintingUnsupported").ToString(), files).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' fileName fills {0}. With Nothing the slot is empty and the message still builds.
    ''' </summary>
    Public Shared Function _FileMissing(fileName As String) As String
        Return String.Format(s_translations.Item("_DMF__FileMissing").ToString(), fileName).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRemoveExemption() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRemoveExemption").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _SearchTimeOut and _SearchOperationError take no details of the query.
    ''' </summary>
    Public Shared Function _SearchTimeOut() As String
        Return String.Format(s_translations.Item("_DMF__SearchTimeOut").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SearchOperationError() As String
        Return String.Format(s_translations.Item("_DMF__SearchOperationError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EmailFiles() As String
        Return String.Format(s_translations.Item("_DMF__EmailFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' brand and server are both strings; either may be Nothing and then formats as empty.
    ''' </summary>
    Public Shared Function _GenericTimeout(brand As String, server As String) As String
        ' {0} is the brand and {1} the server.
        Return String.Format(s_translations.Item("_DMF__GenericTimeout").ToString(), brand, server).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The argument-free counterpart of _GenericTimeout, for when no server is known.
    ''' </summary>
    Public Shared Function _GenericTimeOutNoLocation() As String
        Return String.Format(s_translations.Item("_DMF__GenericTimeOutNoLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _ReuseValues and _BDCPickerChoose are plain labels read from keys of the same names.
    ''' </summary>
    Public Shared Function _ReuseValues() As String
        Return String.Format(s_translations.Item("_DMF__ReuseValues").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _BDCPickerChoose() As String
        Return String.Format(s_translations.Item("_DMF__BDCPickerChoose").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The key is all lower case after _DMF_, unlike the method name. The lookup is exact, so the
    ''' case must match the resource.
    ''' </summary>
    Public Shared Function TermLimitReached() As String
        Return String.Format(s_translations.Item("_DMF_termlimitreached").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sBrandName fills {0}. Braces inside it are not parsed.
    ''' </summary>
    Public Shared Function DragAndDropMethodNotSupported(sBrandName As String) As String
        Return String.Format(s_translations.Item("_DMF_DragAndDropMethodNotSupported").ToString(), sBrandName).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _DisplayQuickLaunch and _IncludeDocLibs are option labels without arguments.
    ''' </summary>
    Public Shared Function _DisplayQuickLaunch() As String
        Return String.Format(s_translations.Item("_DMF__DisplayQuickLaunch").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _IncludeDocLibs() As String
        Return String.Format(s_translations.Item("_DMF__IncludeDocLibs").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Kept alongside _ComplianceContentType; the two differ only by the leading underscore in the
    ''' method name.
    ''' </summary>
    Public Shared Function ComplianceContentType() As String
        ' Reads the same key as _ComplianceContentType, so both return identical text.
        Return String.Format(s_translations.Item("_DMF__ComplianceContentType").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The compliance labels from here to _ComplianceUnRecordButton read keys matching their method
    ''' names and take no arguments.
    ''' </summary>
    Public Shared Function _ComplianceExemptButton() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceExemptButton").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceCannotExempt() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceCannotExempt").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceExemption() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceExemption").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceFolderPath() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceFolderPath").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceHoldButton() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceHoldButton").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ComplianceHoldItemAdd, Comment, Heading and Remove are four separate entries; none includes
    ''' the item's name.
    ''' </summary>
    Public Shared Function _ComplianceHoldItemAdd() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceHoldItemAdd").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceHoldItemComment() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceHoldItemComment").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceHoldItemHeading() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceHoldItemHeading").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceHoldItemRemove() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceHoldItemRemove").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceHoldStatus() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceHoldStatus").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceName() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceName").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRecordButton() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRecordButton").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRecordStatus() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRecordStatus").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRetentionAction() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRetentionAction").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRetentionEvent() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRetentionEvent").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRetentionOccurrence() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRetentionOccurrence").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRetentionRecurrence() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRetentionRecurrence").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceRetentionStages() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceRetentionStages").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The disabled-button variants read their own keys, so a disabled caption can differ from the
    ''' enabled one.
    ''' </summary>
    Public Shared Function _ComplianceDisabledHoldButton() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceDisabledHoldButton").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceDisabledRecordButton() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceDisabledRecordButton").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ComplianceUnRecordButton() As String
        Return String.Format(s_translations.Item("_DMF__ComplianceUnRecordButton").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Menu labels from _MenuCompliance to _MenuVersionsFail. _MenuLoadingVersions and
    ''' _MenuNoVersions carry no count.
    ''' </summary>
    Public Shared Function _MenuCompliance() As String
        Return String.Format(s_translations.Item("_DMF__MenuCompliance").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuOpenVersion() As String
        Return String.Format(s_translations.Item("_DMF__MenuOpenVersion").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuLoadingVersions() As String
        Return String.Format(s_translations.Item("_DMF__MenuLoadingVersions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuNoVersions() As String
        Return String.Format(s_translations.Item("_DMF__MenuNoVersions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuVersionsFail() As String
        Return String.Format(s_translations.Item("_DMF__MenuVersionsFail").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The P-numbered members put their number into the key as well, for example P1_URLPreview
    ''' reads _DMF_P1_URLPreview.
    ''' </summary>
    Public Shared Function P1_URLPreview() As String
        Return String.Format(s_translations.Item("_DMF_P1_URLPreview").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P2_FileName() As String
        Return String.Format(s_translations.Item("_DMF_P2_FileName").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P3_View() As String
        Return String.Format(s_translations.Item("_DMF_P3_View").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P4_Filter() As String
        Return String.Format(s_translations.Item("_DMF_P4_Filter").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P6_MyFavorites() As String
        Return String.Format(s_translations.Item("_DMF_P6_MyFavorites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P7_AddLocationToFavorites() As String
        Return String.Format(s_translations.Item("_DMF_P7_AddLocationToFavorites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' x fills {0}. It is a single string, so any count it carries is formatted by the caller.
    ''' </summary>
    Public Shared Function _UseOptionForRemaining(x As String) As String
        Return String.Format(s_translations.Item("_DMF__UseOptionForRemaining").ToString(), x).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _VersionComments, _VersionType and _WhatKindOfVersion read separate keys and take no version
    ''' value.
    ''' </summary>
    Public Shared Function _VersionComments() As String
        Return String.Format(s_translations.Item("_DMF__VersionComments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _VersionType() As String
        Return String.Format(s_translations.Item("_DMF__VersionType").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _WhatKindOfVersion() As String
        Return String.Format(s_translations.Item("_DMF__WhatKindOfVersion").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sText fills {0}. The wider delete prompts P155 and P156 take no argument.
    ''' </summary>
    Public Shared Function _AreYouSureDelete(sText As String) As String
        Return String.Format(s_translations.Item("_DMF__AreYouSureDelete").ToString(), sText).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P9, P11, P12 and P13 are search labels. Each reads a key carrying the same number.
    ''' </summary>
    Public Shared Function P9_Search() As String
        Return String.Format(s_translations.Item("_DMF_P9_Search").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P11_SearchCurrentPortal() As String
        Return String.Format(s_translations.Item("_DMF_P11_SearchCurrentPortal").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P12_SearchDocuments() As String
        Return String.Format(s_translations.Item("_DMF_P12_SearchDocuments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P13_SearchMyDocuments() As String
        Return String.Format(s_translations.Item("_DMF_P13_SearchMyDocuments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P15_Open and P16_OpenReadOnly are menu labels without arguments; _Open and
    ''' _DescriptionOpenReadOnly read other keys.
    ''' </summary>
    Public Shared Function P15_Open() As String
        Return String.Format(s_translations.Item("_DMF_P15_Open").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P16_OpenReadOnly() As String
        Return String.Format(s_translations.Item("_DMF_P16_OpenReadOnly").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P17_ViewHistory() As String
        Return String.Format(s_translations.Item("_DMF_P17_ViewHistory").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P18_ManagePermissions() As String
        Return String.Format(s_translations.Item("_DMF_P18_ManagePermissions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P19_TakeOffline() As String
        Return String.Format(s_translations.Item("_DMF_P19_TakeOffline").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P20_Download() As String
        Return String.Format(s_translations.Item("_DMF_P20_Download").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P21_Delete and P22_Rename are captions; the confirmation texts are separate members.
    ''' </summary>
    Public Shared Function P21_Delete() As String
        Return String.Format(s_translations.Item("_DMF_P21_Delete").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P22_Rename() As String
        Return String.Format(s_translations.Item("_DMF_P22_Rename").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P23_Properties() As String
        Return String.Format(s_translations.Item("_DMF_P23_Properties").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P26_Library() As String
        Return String.Format(s_translations.Item("_DMF_P26_Library").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P28_Site() As String
        Return String.Format(s_translations.Item("_DMF_P28_Site").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P30_Paste and P30_Copy share the number 30 but read different keys, so each can be
    ''' translated on its own.
    ''' </summary>
    Public Shared Function P30_Paste() As String
        Return String.Format(s_translations.Item("_DMF_P30_Paste").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P30_Copy() As String
        Return String.Format(s_translations.Item("_DMF_P30_Copy").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P31_Cut, P33_Tools and P34_Refresh follow the same key pattern.
    ''' </summary>
    Public Shared Function P31_Cut() As String
        Return String.Format(s_translations.Item("_DMF_P31_Cut").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P33_Tools() As String
        Return String.Format(s_translations.Item("_DMF_P33_Tools").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P34_Refresh() As String
        Return String.Format(s_translations.Item("_DMF_P34_Refresh").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The permission message takes no library name.
    ''' </summary>
    Public Shared Function P38_NoPermissionToAddFilesToThisLibrary() As String
        Return String.Format(s_translations.Item("_DMF_P38_NoPermissionToAddFilesToThisLibrary").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P39_NoFiles() As String
        Return String.Format(s_translations.Item("_DMF_P39_NoFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate from _ClearFilter and _ClearAll, so the same word can be translated differently in
    ''' each place.
    ''' </summary>
    Public Shared Function P40_Clear() As String
        Return String.Format(s_translations.Item("_DMF_P40_Clear").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A wait message with no progress value.
    ''' </summary>
    Public Shared Function P43_PleaseWait() As String
        Return String.Format(s_translations.Item("_DMF_P43_PleaseWait").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P50_Title() As String
        Return String.Format(s_translations.Item("_DMF_P50_Title").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P51_FileLocation() As String
        Return String.Format(s_translations.Item("_DMF_P51_FileLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P52_DragCopy and P53_DragMove read two keys; the caller decides which one applies.
    ''' </summary>
    Public Shared Function P52_DragCopy() As String
        Return String.Format(s_translations.Item("_DMF_P52_DragCopy").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P53_DragMove() As String
        Return String.Format(s_translations.Item("_DMF_P53_DragMove").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P54_Previous and P55_Next are navigation captions.
    ''' </summary>
    Public Shared Function P54_Previous() As String
        Return String.Format(s_translations.Item("_DMF_P54_Previous").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P55_Next() As String
        Return String.Format(s_translations.Item("_DMF_P55_Next").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P57_Description() As String
        Return String.Format(s_translations.Item("_DMF_P57_Description").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P58_RequiredField is the short marker; P60 below names the field.
    ''' </summary>
    Public Shared Function P58_RequiredField() As String
        Return String.Format(s_translations.Item("_DMF_P58_RequiredField").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sProp fills {0}. A Nothing field name leaves the slot empty.
    ''' </summary>
    Public Shared Function P60_PleaseEnterAValueForTheMandatoryField(sProp As String) As String
        Return String.Format(s_translations.Item("_DMF_P60_PleaseEnterAValueForTheMandatoryField").ToString(), sProp).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P65_RetainFilesInWindowsAfterSavingToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF_P65_RetainFilesInWindowsAfterSavingToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P80_OKAccept and P81_Cancel are button captions read from separate keys.
    ''' </summary>
    Public Shared Function P80_OKAccept() As String
        Return String.Format(s_translations.Item("_DMF_P80_OKAccept").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P81_Cancel() As String
        Return String.Format(s_translations.Item("_DMF_P81_Cancel").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P82_UploadDetails() As String
        Return String.Format(s_translations.Item("_DMF_P82_UploadDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P83_Template() As String
        Return String.Format(s_translations.Item("_DMF_P83_Template").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P84_DontHavePermissionToOpenFilesReadWrite() As String
        Return String.Format(s_translations.Item("_DMF_P84_DontHavePermissionToOpenFilesReadWrite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate from _URL further down, so the two URL labels can be translated differently.
    ''' </summary>
    Public Shared Function P85_URL() As String
        Return String.Format(s_translations.Item("_DMF_P85_URL").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P86 to P89 are four permission labels. Each has its own key, and none takes a user or group.
    ''' </summary>
    Public Shared Function P86_ViewPermission() As String
        Return String.Format(s_translations.Item("_DMF_P86_ViewPermission").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P87_EditPermission() As String
        Return String.Format(s_translations.Item("_DMF_P87_EditPermission").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P88_AddPermission() As String
        Return String.Format(s_translations.Item("_DMF_P88_AddPermission").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P89_DeletePermission() As String
        Return String.Format(s_translations.Item("_DMF_P89_DeletePermission").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Translated display text only. Boolean.Parse cannot read these values back, so they are not
    ''' suitable for round-tripping a Boolean.
    ''' </summary>
    Public Shared Function P90_True() As String
        Return String.Format(s_translations.Item("_DMF_P90_True").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P91_False() As String
        Return String.Format(s_translations.Item("_DMF_P91_False").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A plain instruction; the attachments themselves are not listed.
    ''' </summary>
    Public Shared Function P92_PleaseSelectTheAttachmentsYouWantToSave() As String
        Return String.Format(s_translations.Item("_DMF_P92_PleaseSelectTheAttachmentsYouWantToSave").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P93_Save() As String
        Return String.Format(s_translations.Item("_DMF_P93_Save").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P95_InsertPicture() As String
        Return String.Format(s_translations.Item("_DMF_P95_InsertPicture").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P96_InsertLink() As String
        Return String.Format(s_translations.Item("_DMF_P96_InsertLink").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' No number and no leading underscore in either the method name or the key.
    ''' </summary>
    Public Shared Function Link() As String
        Return String.Format(s_translations.Item("_DMF_Link").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sFileName fills {0}.
    ''' </summary>
    Public Shared Function P98_FileSavedSuccessfullyToSharePoint(sFileName As String) As String
        Return String.Format(s_translations.Item("_DMF_P98_FileSavedSuccessfullyToSharePoint").ToString(), sFileName).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' P99 and P102 read separate keys for the two create-library texts.
    ''' </summary>
    Public Shared Function P99_CreateNewDocumentLibraryAt() As String
        Return String.Format(s_translations.Item("_DMF_P99_CreateNewDocumentLibraryAt").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P100_Name() As String
        Return String.Format(s_translations.Item("_DMF_P100_Name").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P101_Apply() As String
        Return String.Format(s_translations.Item("_DMF_P101_Apply").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P102_CreateNewLibrary() As String
        Return String.Format(s_translations.Item("_DMF_P102_CreateNewLibrary").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P103_SearchSite() As String
        Return String.Format(s_translations.Item("_DMF_P103_SearchSite").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Related in wording to _NoFilesMatchFilter and _NoFilterMatches, but read from its own entry.
    ''' </summary>
    Public Shared Function P104_NoFilesWereFoundThatMatchTheFilterText() As String
        Return String.Format(s_translations.Item("_DMF_P104_NoFilesWereFoundThatMatchTheFilterText").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P105_CreateACopy() As String
        Return String.Format(s_translations.Item("_DMF_P105_CreateACopy").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P106_CopyFrom and P107_MoveFrom take no path; the caller places the source location next to
    ''' the text.
    ''' </summary>
    Public Shared Function P106_CopyFrom() As String
        Return String.Format(s_translations.Item("_DMF_P106_CopyFrom").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P107_MoveFrom() As String
        Return String.Format(s_translations.Item("_DMF_P107_MoveFrom").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Count-free text; the actual number of files selected is not formatted in.
    ''' </summary>
    Public Shared Function P108_MoreThanOneFileSelected() As String
        Return String.Format(s_translations.Item("_DMF_P108_MoreThanOneFileSelected").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P109_NewDocumentLibraryCreated() As String
        Return String.Format(s_translations.Item("_DMF_P109_NewDocumentLibraryCreated").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The 260 lives only in the key name and the translated text. This method measures no URL
    ''' length.
    ''' </summary>
    Public Shared Function P113_URLExceeds260Characters() As String
        Return String.Format(s_translations.Item("_DMF_P113_URLExceeds260Characters").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P116_Results() As String
        Return String.Format(s_translations.Item("_DMF_P116_Results").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A searchText of Nothing gives a pair of empty quotes after the label rather than throwing.
    ''' </summary>
    Public Shared Function SearchResultFor(searchText As String) As String
        ' The replacement runs before searchText is added, so a \n\r inside the search text stays
        ' as typed.
        Dim resultFor As String = String.Format(s_translations.Item("_DMF_SearchResultsFor").ToString()).Replace("\n\r", vbCrLf)

        ' Searching for report gives "<SearchResultsFor text> "report"", with the search text
        ' always wrapped in double quotes.
        Return $"{resultFor} ""{searchText}"""
    End Function

    ''' <summary>
    ''' P118_To, P118_of and P118_about share the number 118 but read three keys. The lower-case of
    ''' and about are part of their keys.
    ''' </summary>
    Public Shared Function P118_To() As String
        Return String.Format(s_translations.Item("_DMF_P118_To").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P118_of() As String
        Return String.Format(s_translations.Item("_DMF_P118_of").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P118_about() As String
        Return String.Format(s_translations.Item("_DMF_P118_about").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' onHold and notOnHold, like isRecord and isNotRecord, start with a lower-case letter in both
    ''' method name and key.
    ''' </summary>
    Public Shared Function onHold() As String
        Return String.Format(s_translations.Item("_DMF_onHold").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function notOnHold() As String
        Return String.Format(s_translations.Item("_DMF_notOnHold").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' These methods start in lower case, but their keys use _DMF__ and a capital C, so the method
    ''' names do not match their keys.
    ''' </summary>
    Public Shared Function cannotOverwriteRecord() As String
        Return String.Format(s_translations.Item("_DMF__CannotOverwriteRecord").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function cannotOverwriteHold() As String
        Return String.Format(s_translations.Item("_DMF__CannotOverwriteHold").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function isNotRecord() As String
        Return String.Format(s_translations.Item("_DMF_isNotRecord").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function isRecord() As String
        Return String.Format(s_translations.Item("_DMF_isRecord").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Lower-case key matching the method name after _DMF_.
    ''' </summary>
    Public Shared Function noSearchResults() As String
        Return String.Format(s_translations.Item("_DMF_noSearchResults").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' P119 and P120 are plain labels with no URL or permission data passed in.
    ''' </summary>
    Public Shared Function P119_NavigateToURL() As String
        Return String.Format(s_translations.Item("_DMF_P119_NavigateToURL").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P120_PermissionDetails() As String
        Return String.Format(s_translations.Item("_DMF_P120_PermissionDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The P121 to P145 detail titles read keys that keep both the number and the full name.
    ''' </summary>
    Public Shared Function P121_SharePointSaveAttachments() As String
        Return String.Format(s_translations.Item("_DMF_P121_SharePointSaveAttachments").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P124_SharePointUploadDetails() As String
        Return String.Format(s_translations.Item("_DMF_P124_SharePointUploadDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P137_SharePointDownloadDetails() As String
        Return String.Format(s_translations.Item("_DMF_P137_SharePointDownloadDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P138_DownloadDetails() As String
        Return String.Format(s_translations.Item("_DMF_P138_DownloadDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P141_SharePointCopyDetails() As String
        Return String.Format(s_translations.Item("_DMF_P141_SharePointCopyDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P144_CreateNewFolder() As String
        Return String.Format(s_translations.Item("_DMF_P144_CreateNewFolder").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Covers both cases in one text, unlike P144_CreateNewFolder just above.
    ''' </summary>
    Public Shared Function _CreateNewFolderOrDocumentSet() As String
        ' Reads _DMF_CreateFolderOrDocSet; the key name differs from the method name.
        Return String.Format(s_translations.Item("_DMF_CreateFolderOrDocSet").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P145_SharePointMoveDetails() As String
        Return String.Format(s_translations.Item("_DMF_P145_SharePointMoveDetails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Tree-search label; P103_SearchSite reads a different key.
    ''' </summary>
    Public Shared Function P148_SearchSiteTree() As String
        Return String.Format(s_translations.Item("_DMF_P148_SearchSiteTree").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P149_SharePointSiteProperties() As String
        Return String.Format(s_translations.Item("_DMF_P149_SharePointSiteProperties").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P150_SharePointLibraryProperties() As String
        Return String.Format(s_translations.Item("_DMF_P150_SharePointLibraryProperties").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P151 and the no-selection messages after it carry no arguments.
    ''' </summary>
    Public Shared Function P151_PleaseEnterAFolderName() As String
        Return String.Format(s_translations.Item("_DMF_P151_PleaseEnterAFolderName").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P152_NoSharePointSiteWasSelected() As String
        Return String.Format(s_translations.Item("_DMF_P152_NoSharePointSiteWasSelected").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P153_NoFilesSelected() As String
        Return String.Format(s_translations.Item("_DMF_P153_NoFilesSelected").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P154_NoFileIsCurrentlySelected() As String
        Return String.Format(s_translations.Item("_DMF_P154_NoFileIsCurrentlySelected").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P155 and P156 choose between one file and several through two keys; no count is passed.
    ''' </summary>
    Public Shared Function P155_AreYouSureYouWantToDeleteThisFile() As String
        Return String.Format(s_translations.Item("_DMF_P155_AreYouSureYouWantToDeleteThisFile").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P156_AreYouSureYouWantToDeleteTheseFiles() As String
        Return String.Format(s_translations.Item("_DMF_P156_AreYouSureYouWantToDeleteTheseFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P159_Email() As String
        Return String.Format(s_translations.Item("_DMF_P159_Email").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' P162 differs from P152 by also mentioning the server; both are separate entries.
    ''' </summary>
    Public Shared Function P162_NoSharePointServerOrSiteWasSelected() As String
        Return String.Format(s_translations.Item("_DMF_P162_NoSharePointServerOrSiteWasSelected").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P163_Close() As String
        Return String.Format(s_translations.Item("_DMF_P163_Close").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P166_MoreFiles() As String
        Return String.Format(s_translations.Item("_DMF_P166_MoreFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A prompt only; the current name of the favourite is not shown in it.
    ''' </summary>
    Public Shared Function P167_PleaseEnterTheNewNameOfTheFavorite() As String
        Return String.Format(s_translations.Item("_DMF_P167_PleaseEnterTheNewNameOfTheFavorite").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P170_NewSharePointLibrary() As String
        Return String.Format(s_translations.Item("_DMF_P170_NewSharePointLibrary").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Shown for any operation needing an open document; the operation is not named.
    ''' </summary>
    Public Shared Function P171_AnOpenDocumentIsRequiredForThisOperation() As String
        Return String.Format(s_translations.Item("_DMF_P171_AnOpenDocumentIsRequiredForThisOperation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P172_FileIsTemplateSoCreatedNewQuestion(sOpenAddress As String, sType As String) As String
        ' {0} is the open address and {1} the type.
        Return String.Format(s_translations.Item("_DMF_P172_FileIsTemplateSoCreatedNewQuestion").ToString(), sOpenAddress, sType).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sOpenAddress fills {0}. P196_FileCheckedOutOpeningReadOnly takes the same kind of argument
    ''' for a different key.
    ''' </summary>
    Public Shared Function P173_FileIsLockedSoOpenReadOnlyQuestion(sOpenAddress As String) As String
        Return String.Format(s_translations.Item("_DMF_P173_FileIsLockedSoOpenReadOnlyQuestion").ToString(), sOpenAddress).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The argument-free read-only question. The three P184 to P186 variants below name the file
    ''' kind through their own keys.
    ''' </summary>
    Public Shared Function P174_DoYouWantToOpenThisFileReadOnly() As String
        Return String.Format(s_translations.Item("_DMF_P174_DoYouWantToOpenThisFileReadOnly").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P175_TheFileIsCheckedOutToAnotherUser(sFilename As String, sCheckoutuser As String) As String
        ' {0} is the file name and {1} the user holding the checkout.
        Return String.Format(s_translations.Item("_DMF_P175_TheFileIsCheckedOutToAnotherUser").ToString(), sFilename, sCheckoutuser).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Two members share the number P176 but read different keys, one for a location and one for a
    ''' single file.
    ''' </summary>
    Public Shared Function P176_YouDontHavePermissionToDeleteFilesFromThisLocation() As String
        Return String.Format(s_translations.Item("_DMF_P176_YouDontHavePermissionToDeleteFilesFromThisLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P176_YouDontHavePermissionToDeleteThisFile() As String
        Return String.Format(s_translations.Item("_DMF_P176_YouDontHavePermissionToDeleteThisFile").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The prompt asks for a name without extension; no extension handling happens here.
    ''' </summary>
    Public Shared Function P180_PleaseEnterTheNewFileNameWithoutExtension() As String
        Return String.Format(s_translations.Item("_DMF_P180_PleaseEnterTheNewFileNameWithoutExtension").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P184_OpenWorkbookReadOnly() As String
        Return String.Format(s_translations.Item("_DMF_P184_OpenWorkbookReadOnly").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P185_OpenPowerPointFileReadOnly() As String
        Return String.Format(s_translations.Item("_DMF_P185_OpenPowerPointFileReadOnly").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P186_OpenDocumentReadOnly() As String
        Return String.Format(s_translations.Item("_DMF_P186_OpenDocumentReadOnly").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P187 to P189 are plain option labels and messages.
    ''' </summary>
    Public Shared Function P187_InsertLinkRatherThanCopyOfFile() As String
        Return String.Format(s_translations.Item("_DMF_P187_InsertLinkRatherThanCopyOfFile").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P188_RetainEmailItemsInOutlookAfterSavingToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF_P188_RetainEmailItemsInOutlookAfterSavingToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P189_ThereWereNoAttachmentsToSave() As String
        Return String.Format(s_translations.Item("_DMF_P189_ThereWereNoAttachmentsToSave").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A label only; the maximum itself is not formatted in.
    ''' </summary>
    Public Shared Function _MaximumFileCount() As String
        Return String.Format(s_translations.Item("_DMF__MaximumFileCount").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Single underscore after DMF in the key, although the method name starts with an underscore.
    ''' </summary>
    Public Shared Function _BlockUploadIfMaxFilesExceeded() As String
        Return String.Format(s_translations.Item("_DMF_BlockUploadIfMaxFilesExceeded").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _BulkOperations() As String
        Return String.Format(s_translations.Item("_DMF__BulkOperations").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Plain text; the reason the preview is partial is not passed in.
    ''' </summary>
    Public Shared Function _PreviewNotFullyAvailable() As String
        Return String.Format(s_translations.Item("_DMF__PreviewNotFullyAvailable").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P190_ReuseReservedEmailPropertiesToApplyToTheseAttachments() As String
        Return String.Format(s_translations.Item("_DMF_P190_ReuseReservedEmailPropertiesToApplyToTheseAttachments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' A fixed all-files label. AllxFiles is the member that adds a file type.
    ''' </summary>
    Public Shared Function P193_AllFiles() As String
        Return String.Format(s_translations.Item("_DMF_P193_AllFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function


    ''' <summary>
    ''' A fileType of spaces only takes the no-argument branch, just as Nothing or "" do. A value
    ''' such as PDF takes the other branch and appears in {0}.
    ''' </summary>
    Public Shared Function AllxFiles(fileType As String) As String
        Dim fileTypeString As String

        ' Null, empty or whitespace-only fileType switches to a different entry that takes no
        ' argument. Any other value fills {0} of _DMF_AllxFiles.
        If String.IsNullOrWhiteSpace(fileType) Then
            ' No argument is passed, so this entry must not contain a {0}.
            fileTypeString = String.Format(s_translations.Item("_DMF_AllSupportedFileTypes").ToString()).Replace("\n\r", vbCrLf)
        Else
            ' fileType fills {0}. Braces inside fileType are not parsed.
            fileTypeString = String.Format(s_translations.Item("_DMF_AllxFiles").ToString(), fileType).Replace("\n\r", vbCrLf)
        End If

        Return fileTypeString
    End Function

    ''' <summary>
    ''' No leading underscore and a single underscore after DMF in the key.
    ''' </summary>
    Public Shared Function WordDocuments() As String
        Return String.Format(s_translations.Item("_DMF_WordDocuments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate from _Type and _FileType; each of the three type labels reads its own key.
    ''' </summary>
    Public Shared Function P194_Type() As String
        Return String.Format(s_translations.Item("_DMF_P194_Type").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P195_UploadFiles() As String
        Return String.Format(s_translations.Item("_DMF_P195_UploadFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sOpenAddress fills {0}.
    ''' </summary>
    Public Shared Function P196_FileCheckedOutOpeningReadOnly(sOpenAddress As String) As String
        Return String.Format(s_translations.Item("_DMF_P196_FileCheckedOutOpeningReadOnly").ToString(), sOpenAddress).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P199_Yes and P200_No are button captions, not values to compare against user input.
    ''' </summary>
    Public Shared Function P199_Yes() As String
        Return String.Format(s_translations.Item("_DMF_P199_Yes").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P200_No() As String
        Return String.Format(s_translations.Item("_DMF_P200_No").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P204_CurrentFile() As String
        Return String.Format(s_translations.Item("_DMF_P204_CurrentFile").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' sItem fills {0}. This is the item-naming form of _UserChoseNotToOverwrite.
    ''' </summary>
    Public Shared Function P206_UserChoseNotToOverwrite(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF_P206_UserChoseNotToOverwrite").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' P207 and P208 are plain texts with no count of messages.
    ''' </summary>
    Public Shared Function P207_EmailUploadQuestion() As String
        Return String.Format(s_translations.Item("_DMF_P207_EmailUploadQuestion").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P208_OfflineMessageUpload() As String
        Return String.Format(s_translations.Item("_DMF_P208_OfflineMessageUpload").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Group management labels from _CreatedBy to _MoveGroup read keys matching their names.
    ''' </summary>
    Public Shared Function _CreatedBy() As String
        Return String.Format(s_translations.Item("_DMF__CreatedBy").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _CreateGroup() As String
        Return String.Format(s_translations.Item("_DMF__CreateGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Current() As String
        Return String.Format(s_translations.Item("_DMF__Current").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RenameGroupMessage() As String
        Return String.Format(s_translations.Item("_DMF__RenameGroupMessage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RenameGroup() As String
        Return String.Format(s_translations.Item("_DMF__RenameGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MoveGroup() As String
        Return String.Format(s_translations.Item("_DMF__MoveGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P213_RecentFilesNumberOfAnyType(iRecent As Integer) As String
        ' The integer is formatted with the thread's CurrentCulture, not the UI culture set by
        ' SetLanguageForCurrentThread. This matters only if the template gives a format such as
        ' {0:N0}.
        Return String.Format(s_translations.Item("_DMF_P213_RecentFilesNumberOfAnyType").ToString(), iRecent).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P214_RecentFilesNumberOfTypeX(iRecent As Integer, sType As String) As String
        ' {0} is the integer count, formatted with CurrentCulture, and {1} is the type.
        Return String.Format(s_translations.Item("_DMF_P214_RecentFilesNumberOfTypeX").ToString(), iRecent, sType).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P215_DoYouWantToUploadOfflineFiles(iArguments As Integer, sDocLibName As String, sPathToSave As String) As String
        ' {0} is the integer count, {1} the library name and {2} the save path.
        Return String.Format(s_translations.Item("_DMF_P215_DoYouWantToUploadOfflineFiles").ToString(), iArguments, sDocLibName, sPathToSave).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P216_OfflineUploadComplete(sBrand As String, sPathToSave As String) As String
        ' {0} is the brand and {1} the save path.
        Return String.Format(s_translations.Item("_DMF_P216_OfflineUploadComplete").ToString(), sBrand, sPathToSave).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _PleaseEnterAGroupName and _PleaseEnterANewWebPath are validation prompts without arguments.
    ''' </summary>
    Public Shared Function _PleaseEnterAGroupName() As String
        Return String.Format(s_translations.Item("_DMF__PleaseEnterAGroupName").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PleaseEnterANewWebPath() As String
        Return String.Format(s_translations.Item("_DMF__PleaseEnterANewWebPath").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' P219_FilterSitesAndLibraries, FilterHubsAndSites and FilterSites read three different keys.
    ''' </summary>
    Public Shared Function P219_FilterSitesAndLibraries() As String
        Return String.Format(s_translations.Item("_DMF_P219_FilterSitesAndLibraries").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function FilterHubsAndSites() As String
        Return String.Format(s_translations.Item("_DMF_FilterHubsAndSites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function FilterSites() As String
        ' Reads the site-collection filter entry _DMF_FilterSiteCollections.
        Return String.Format(s_translations.Item("_DMF_FilterSiteCollections").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P222 to P224 are plain labels and messages.
    ''' </summary>
    Public Shared Function P222_ShowAll() As String
        Return String.Format(s_translations.Item("_DMF_P222_ShowAll").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P223_NoteRetrievingTooMuchDataMayCauseFailures() As String
        Return String.Format(s_translations.Item("_DMF_P223_NoteRetrievingTooMuchDataMayCauseFailures").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P224_CouldntConnectClickRefreshToRetry() As String
        Return String.Format(s_translations.Item("_DMF_P224_CouldntConnectClickRefreshToRetry").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P228_UnableToFindLocationXInTreeView(sURL As String, sBrand As String) As String
        ' Arguments go in as {0} = sBrand and {1} = sURL, the reverse of the parameter order. The
        ' translated template has to follow the argument order, not the signature.
        Return String.Format(s_translations.Item("_DMF_P228_UnableToFindLocationXInTreeView").ToString(), sBrand, sURL).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Two lookups run on each call. A missing _DMF_BrandNameLong throws even when the template
    ''' exists, and braces in the brand text are never parsed because it goes in as an argument.
    ''' </summary>
    Public Shared Function P230_UnableToOpenFileX(sFullFileURL As String) As String
        ' The brand is not a parameter. It is read from the _DMF_BrandNameLong entry and goes in
        ' as {0}, with the URL as {1}.
        Return String.Format(s_translations.Item("_DMF_P230_UnableToOpenFileX").ToString(), s_translations.Item("_DMF_BrandNameLong").ToString(), sFullFileURL).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P231_UnableToSaveFileToX(sFullFileURL As String, sBrand As String) As String
        ' Same reversal as P228: {0} is the brand and {1} is the URL.
        Return String.Format(s_translations.Item("_DMF_P231_UnableToSaveFileToX").ToString(), sBrand, sFullFileURL).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' P232 and P234 are fixed messages that name no location or file.
    ''' </summary>
    Public Shared Function P232_YouCanOnlyDragNDropToLibsNFolders() As String
        Return String.Format(s_translations.Item("_DMF_P232_YouCanOnlyDragNDropToLibsNFolders").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P234_CantOpenFileAsItsNotValidForApp() As String
        Return String.Format(s_translations.Item("_DMF_P234_CantOpenFileAsItsNotValidForApp").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' A validation message about empty recipient fields; no address is passed.
    ''' </summary>
    Public Shared Function P237_NoNameInToCcOrBcc() As String
        Return String.Format(s_translations.Item("_DMF_P237_NoNameInToCcOrBcc").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P238_CantSaveBecauseOfEncryptionProblem() As String
        Return String.Format(s_translations.Item("_DMF_P238_CantSaveBecauseOfEncryptionProblem").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sBrandName fills {0}.
    ''' </summary>
    Public Shared Function P239_EmailAddendumNotAttempted(sBrandName As String) As String
        Return String.Format(s_translations.Item("_DMF_P239_EmailAddendumNotAttempted").ToString(), sBrandName).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sItem fills {0}.
    ''' </summary>
    Public Shared Function P240_ItemIsNotAnEmailFile(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF_P240_ItemIsNotAnEmailFile").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P241_FavoriteInfoIsOutOfDate(sBrandName As String, FavoriteName As String) As String
        ' The five array elements fill {0} to {4}: brand, favourite name, two empty strings, then
        ' the brand again. The translation may use any of these slots, but a {5} or higher throws
        ' FormatException.
        Return String.Format(
            s_translations.Item("_DMF_P241_FavoriteInfoIsOutOfDate").ToString(), {sBrandName, FavoriteName, "", "", sBrandName}).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P242 and P244 are plain messages; P243 between them puts the brand into {0}.
    ''' </summary>
    Public Shared Function P242_NoOutlookFavoritesFolderWasFound() As String
        Return String.Format(s_translations.Item("_DMF_P242_NoOutlookFavoritesFolderWasFound").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P243_NoOutlookFoldersHaveEmailsToUpload(sBrandName As String) As String
        Return String.Format(s_translations.Item("_DMF_P243_NoOutlookFoldersHaveEmailsToUpload").ToString(), sBrandName).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P244_OutlookIsOfflineSoUploadEmailsLater() As String
        Return String.Format(s_translations.Item("_DMF_P244_OutlookIsOfflineSoUploadEmailsLater").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P246_ThisFavoriteIsAGroup(sGroup As String) As String
        ' {1} is always passed as an empty string, so a template that refers to it still formats.
        Return String.Format(s_translations.Item("_DMF_P246_ThisFavoriteIsAGroup").ToString(), sGroup, "").Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Like P230_UnableToOpenFileX, this reads _DMF_BrandNameLong on every call, so a missing brand
    ''' entry throws here as well.
    ''' </summary>
    Public Shared Function P247_ProblemSettingCustomPropsForFileX(sFullFileSaveAddress As String) As String
        ' The brand comes from _DMF_BrandNameLong as {0}; the save address is {1}.
        Return String.Format(s_translations.Item("_DMF_P247_ProblemSettingCustomPropsForFileX").ToString(), s_translations.Item("_DMF_BrandNameLong").ToString(), sFullFileSaveAddress).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P249_ErrorCreatingDocumentLibrary() As String
        Return String.Format(s_translations.Item("_DMF_P249_ErrorCreatingDocumentLibrary").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sURL fills {0}.
    ''' </summary>
    Public Shared Function P250_URLisSourceAndTargetLocation(sURL As String) As String
        Return String.Format(s_translations.Item("_DMF_P250_URLisSourceAndTargetLocation").ToString(), sURL).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Plain message with no count.
    ''' </summary>
    Public Shared Function P252_NoOfflineFilesDetected() As String
        Return String.Format(s_translations.Item("_DMF_P252_NoOfflineFilesDetected").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P253_FilterFolders() As String
        Return String.Format(s_translations.Item("_DMF_P253_FilterFolders").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P255_Server and P256_LastUsed are column labels; _ServerName and _LastServer read other
    ''' keys.
    ''' </summary>
    Public Shared Function P255_Server() As String
        Return String.Format(s_translations.Item("_DMF_P255_Server").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P256_LastUsed() As String
        Return String.Format(s_translations.Item("_DMF_P256_LastUsed").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P258_MySearching() As String
        Return String.Format(s_translations.Item("_DMF_P258_MySearching").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P259_CouldNotFindCorrectLicenceForFarmX(sFarm As String, brandName As String) As String
        ' {1} is always empty, so the farm is {0} and the brand name is {2}.
        Return String.Format(s_translations.Item("_DMF_P259_CouldNotFindCorrectLicenceForFarmX").ToString(), sFarm, "", brandName).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P261 to P263 are check-out captions. _DiscardCheckOut further down reads a different key
    ''' from P263_DiscardCheckOut.
    ''' </summary>
    Public Shared Function P261_CheckOut() As String
        Return String.Format(s_translations.Item("_DMF_P261_CheckOut").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P262_CheckIn() As String
        Return String.Format(s_translations.Item("_DMF_P262_CheckIn").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P263_DiscardCheckOut() As String
        Return String.Format(s_translations.Item("_DMF_P263_DiscardCheckOut").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Plain message; the checked-out files are not listed.
    ''' </summary>
    Public Shared Function P264_CheckedOutFilesCantBeMoved() As String
        Return String.Format(s_translations.Item("_DMF_P264_CheckedOutFilesCantBeMoved").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P265_TakeAllContentOffline() As String
        Return String.Format(s_translations.Item("_DMF_P265_TakeAllContentOffline").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The key ends in WS exactly as the method name does.
    ''' </summary>
    Public Shared Function _ConnectSharePointWS() As String
        Return String.Format(s_translations.Item("_DMF__ConnectSharePointWS").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' OfflineEmailsExist and noValidViews use single-underscore keys; noValidViews starts in lower
    ''' case in both places.
    ''' </summary>
    Public Shared Function OfflineEmailsExist() As String
        Return String.Format(s_translations.Item("_DMF_OfflineEmailsExist").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function noValidViews() As String
        Return String.Format(s_translations.Item("_DMF_noValidViews").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function P266_FilterSiteCollectionsByFavorites() As String
        Return String.Format(s_translations.Item("_DMF_P266_FilterSiteCollectionsByFavorites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _LicenceExpired(sLicence As String, sDate As String) As String
        ' {0} is the licence and {1} the date. The date arrives as a string, so this method
        ' applies no culture date formatting. The key is spelled License, unlike the method name.
        Return String.Format(s_translations.Item("_DMF__LicenseExpired").ToString(), sLicence, sDate).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P269_LicenceWarning(sLicence As String, sDate As String) As String
        ' {0} is the licence and {1} the date. The date arrives already formatted.
        Return String.Format(s_translations.Item("_DMF_P269_LicenceWarning").ToString(), sLicence, sDate).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' P275 to P277 are plain labels.
    ''' </summary>
    Public Shared Function P275_SelectedLibraryNotAvailable() As String
        Return String.Format(s_translations.Item("_DMF_P275_SelectedLibraryNotAvailable").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P276_Document() As String
        Return String.Format(s_translations.Item("_DMF_P276_Document").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function P277_Workbook() As String
        Return String.Format(s_translations.Item("_DMF_P277_Workbook").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' sFUllPath fills {0}; the odd capitalisation exists only in the parameter name.
    ''' </summary>
    Public Shared Function P278_ProblemRenamingCheckedOutOrOpenFile(sFUllPath As String) As String
        Return String.Format(s_translations.Item("_DMF_P278_ProblemRenamingCheckedOutOrOpenFile").ToString(), sFUllPath).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The _x members keep the x in their keys after the double underscore. _xsavedSearch differs
    ''' from _xSavedSearches by the case of one letter and the plural, and each key must match
    ''' exactly.
    ''' </summary>
    Public Shared Function _xSaveThisSearch() As String
        Return String.Format(s_translations.Item("_DMF__xSaveThisSearch").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _xNewFolder() As String
        Return String.Format(s_translations.Item("_DMF__xNewFolder").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _xsavedSearch() As String
        Return String.Format(s_translations.Item("_DMF__xsavedSearch").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _xSavedSearches() As String
        Return String.Format(s_translations.Item("_DMF__xSavedSearches").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _xSearchType() As String
        Return String.Format(s_translations.Item("_DMF__xSearchType").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _xDelete() As String
        Return String.Format(s_translations.Item("_DMF__xDelete").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _xRename() As String
        Return String.Format(s_translations.Item("_DMF__xRename").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _UnCheckAll and _CheckAll read separate keys.
    ''' </summary>
    Public Shared Function _UnCheckAll() As String
        Return String.Format(s_translations.Item("_DMF__UnCheckAll").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CheckAll() As String
        Return String.Format(s_translations.Item("_DMF__CheckAll").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' A notice without a file count or duration.
    ''' </summary>
    Public Shared Function _LongRunningUpload() As String
        Return String.Format(s_translations.Item("_DMF__LongRunningUpload").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _xOpenFileLocation() As String
        Return String.Format(s_translations.Item("_DMF__xOpenFileLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Ribbon labels from _RibbonInsertURL to _RibbonInsertTextFile. The Full variants read their
    ''' own keys, so a long and a short caption can coexist.
    ''' </summary>
    Public Shared Function _RibbonInsertURL() As String
        Return String.Format(s_translations.Item("_DMF__RibbonInsertURL").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonAttachmentToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__RibbonAttachmentToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonSaveDraftMessage() As String
        Return String.Format(s_translations.Item("_DMF__RibbonSaveDraftMessage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonSaveAndSend() As String
        Return String.Format(s_translations.Item("_DMF__RibbonSaveAndSend").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonMessageToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__RibbonMessageToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonInsertAttachment() As String
        Return String.Format(s_translations.Item("_DMF__RibbonInsertAttachment").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonFullInsertAttachment() As String
        Return String.Format(s_translations.Item("_DMF__RibbonFullInsertAttachment").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonInsertPicture() As String
        Return String.Format(s_translations.Item("_DMF__RibbonInsertPicture").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonFullInsertPicture() As String
        Return String.Format(s_translations.Item("_DMF__RibbonFullInsertPicture").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RibbonInsertTextFile() As String
        Return String.Format(s_translations.Item("_DMF__RibbonInsertTextFile").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Menu labels from _MenuUploadOfflineMessages to _MenuSaveFromSharePoint take no arguments.
    ''' _MenuOpenWith is the only one whose key breaks the naming pattern.
    ''' </summary>
    Public Shared Function _MenuUploadOfflineMessages() As String
        Return String.Format(s_translations.Item("_DMF__MenuUploadOfflineMessages").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _UploadFailedGeneric() As String
        Return String.Format(s_translations.Item("_DMF__UploadFailedGeneric").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _UploadFailedGeneric and _UploadFailedDuplicate take no file name, unlike
    ''' _UploadFailedInvalidCharacters.
    ''' </summary>
    Public Shared Function _UploadFailedDuplicate() As String
        Return String.Format(s_translations.Item("_DMF__UploadFailedDuplicate").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' fileName fills {0}.
    ''' </summary>
    Public Shared Function _UploadFailedInvalidCharacters(fileName As String) As String
        Return String.Format(s_translations.Item("_DMF__UploadFailedInvalidCharacters").ToString(), fileName).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuSaveMessages() As String
        Return String.Format(s_translations.Item("_DMF__MenuSaveMessages").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuOpen() As String
        Return String.Format(s_translations.Item("_DMF__MenuOpen").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuOpenWith() As String
        ' The key has a single underscore after DMF and no Menu part.
        Return String.Format(s_translations.Item("_DMF_OpenWith").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuOpenFromSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__MenuOpenFromSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MenuSaveFromSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__MenuSaveFromSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' A label ending in a period followed by a space keeps its period, because Trim stops at the
    ''' space: "Download. " is returned unchanged.
    ''' </summary>
    Public Shared Function _xDownload() As String
        ' Trim removes periods only from the two ends of the Download label, so "Download..."
        ' becomes "Download". Periods in the middle are kept. The text has already had its line
        ' breaks converted by P20_Download.
        Return P20_Download().Trim("."c)
    End Function

    Public Shared Function selectedFileDeletedOrRenamed() As String
        ' Returned raw: no Format and no \n\r replacement, so braces and \n\r in this entry reach
        ' the caller unchanged.
        Return s_translations.Item("_DMF_selectedFileDeletedOrRenamed").ToString()
    End Function
    Public Shared Function _DeselectAll() As String
        ' Raw entry, like selectedFileDeletedOrRenamed.
        Return s_translations.Item("_DMF_DeselectAll").ToString()
    End Function
    Public Shared Function selectedFileDeletedOrRenamedOneOf() As String
        ' Raw entry, like selectedFileDeletedOrRenamed.
        Return s_translations.Item("_DMF_selectedFileDeletedOrRenamedOneOf").ToString()
    End Function
    ''' <summary>
    ''' Sets only the UI culture of the calling thread. Other threads keep their own culture, and
    ''' CurrentCulture, which number and date formatting in String.Format follows, is not changed.
    ''' This does not reload s_translations either; the dictionary stays whatever
    ''' SetTranslationsDictionary was last given.
    ''' </summary>
    Public Shared Sub SetLanguageForCurrentThread()
        ' Used only in the registry branch.
        Dim DictionaryLanguage As String

        ' A value saved in settings takes priority over the registry. It must be a culture name
        ' that CultureInfo accepts; any other name throws CultureNotFoundException here.
        If Not String.IsNullOrWhiteSpace(DMFSettings.Current.LanguageField.Value) Then
            ' DMFSettings.Current.LanguageField.Value is read twice, once for the test and once
            ' here. The two reads are separate calls on the same property.
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(DMFSettings.Current.LanguageField.Value)
        Else
            ' The registry is read only when the saved setting is empty or whitespace.
            DictionaryLanguage = DMFRegistryInterface.GetLanguageFromRegistry()

            ' The registry value is written into settings before CultureInfo parses it, so the
            ' next call takes the first branch. This happens even if the constructor below throws.
            ' An empty registry value gives the invariant culture and leaves the setting empty, so
            ' every call repeats the registry read. Nothing from the registry makes the
            ' constructor throw ArgumentNullException.
            DMFSettings.Current.LanguageField.Value = DictionaryLanguage
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(DictionaryLanguage)
        End If
    End Sub

    Public Shared Function AlreadyExists(data As String, isFolder As Boolean) As String
        ' The item noun comes from a translated entry: _DMF__Folder, which _Folder also reads,
        ' when isFolder is True, otherwise _DMF__file.
        Dim itemNameKey = If(isFolder, "_DMF__Folder", "_DMF__file")
        ' Looked up before the template, so a missing noun entry throws before the template is
        ' read. With isFolder False and data report.docx, {0} holds the _DMF__file text and {1}
        ' holds report.docx.
        Dim itemName = s_translations.Item(itemNameKey).ToString()
        ' {0} is the translated noun and {1} is data. This text gets no \n\r replacement.
        Return String.Format(
            s_translations.Item("_DMF_somethingAlreadyExists").ToString(),
            itemName,
            data)
    End Function

    Public Shared Function errorSynchingOutlookFavs() As String
        ' Fixed English that does not use s_translations. It is the same in every language and can
        ' be called before SetTranslationsDictionary.
        Return "An Error has occurred synchronizing your favorites With Outlook.  Please check the DMF log files For more information."
    End Function

    Public Shared Function doYouWishToCancelTheRemainingXFiles() As String
        ' Returns a template, not a finished message. The doubled braces in the interpolated
        ' string leave a literal {0} for the caller to fill with String.Format. With a count of
        ' 12, the result reads "<CancelSure text> 12 <Files text>?". Both translated parts go into
        ' that later Format unescaped, so any brace in them is read as a format item.
        Return $"{s_translations.Item("_DMF__CancelSure").ToString()} {{0}} {s_translations.Item("_DMF__Files").ToString()}?"
    End Function

    ''' <summary>
    ''' _Files and the seven members after it return their entries untouched. With no String.Format,
    ''' braces pass through and never throw, and a \n\r stays as four visible characters.
    ''' </summary>
    Public Shared Function _Files() As String
        Return s_translations.Item("_DMF__Files").ToString()
    End Function

    ''' <summary>
    ''' _FilesCopied, _FilesUploaded, _FilesOutOf and _FilesMoved carry no count. Any number has to
    ''' be placed by the caller.
    ''' </summary>
    Public Shared Function _FilesCopied() As String
        Return s_translations.Item("_DMF__FilesCopied").ToString()
    End Function

    Public Shared Function _FilesUploaded() As String
        Return s_translations.Item("_DMF__FilesUploaded").ToString()
    End Function

    Public Shared Function _FilesOutOf() As String
        Return s_translations.Item("_DMF__FilesOutOf").ToString()
    End Function

    Public Shared Function _FilesMoved() As String
        Return s_translations.Item("_DMF__FilesMoved").ToString()
    End Function

    ''' <summary>
    ''' _ClearDefault, _ClearAllDefaults and _SetDefault are raw entries like _Files.
    ''' </summary>
    Public Shared Function _ClearDefault() As String
        Return s_translations.Item("_DMF__ClearDefault").ToString()
    End Function

    Public Shared Function _ClearAllDefaults() As String
        Return s_translations.Item("_DMF__ClearAllDefaults").ToString()
    End Function

    Public Shared Function _SetDefault() As String
        Return s_translations.Item("_DMF__SetDefault").ToString()
    End Function

    ''' <summary>
    ''' The method name starts in lower case, while the key is _DMF__ValueNotUnique, which does not
    ''' match it.
    ''' </summary>
    Public Shared Function valueIsNotUnique(fieldName As String) As String
        ' {0} is the field name.
        Return String.Format(s_translations.Item("_DMF__ValueNotUnique").ToString(), fieldName).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ConfirmSaveAsCaption is the title; the two members after it put sItem into {0}.
    ''' </summary>
    Public Shared Function _ConfirmSaveAsCaption() As String
        Return String.Format(s_translations.Item("_DMF__ConfirmSaveAsCaption").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmSaveAsNewVersion(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmSaveAsNewVersion").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmSaveAsReplace(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmSaveAsReplace").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _DispCreateFolderButton and _DispCreateLibraryButton read keys that keep the Disp prefix.
    ''' </summary>
    Public Shared Function _DispCreateFolderButton() As String
        Return String.Format(s_translations.Item("_DMF__DispCreateFolderButton").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _DispCreateLibraryButton() As String
        Return String.Format(s_translations.Item("_DMF__DispCreateLibraryButton").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Option labels from here to _MaximumRecentFiles read keys matching their names and take no
    ''' arguments.
    ''' </summary>
    Public Shared Function _DeleteLocalFileOnSave() As String
        Return String.Format(s_translations.Item("_DMF__DeleteLocalFileOnSave").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _InformOfSave() As String
        Return String.Format(s_translations.Item("_DMF__InformOfSave").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _TitleField() As String
        Return String.Format(s_translations.Item("_DMF__TitleField").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Language() As String
        Return String.Format(s_translations.Item("_DMF__Language").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _OfflineLocation() As String
        Return String.Format(s_translations.Item("_DMF__OfflineLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _LastServer() As String
        Return String.Format(s_translations.Item("_DMF__LastServer").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _LastSite() As String
        Return String.Format(s_translations.Item("_DMF__LastSite").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _LastLibrary() As String
        Return String.Format(s_translations.Item("_DMF__LastLibrary").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _MaximumRecentFiles() As String
        Return String.Format(s_translations.Item("_DMF__MaximumRecentFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Separate from _RemoveAll and _ClearAllDefaults.
    ''' </summary>
    Public Shared Function _ClearAll() As String
        Return String.Format(s_translations.Item("_DMF__ClearAll").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The 30 and the 90 in these two names appear only in their keys and texts. Neither method
    ''' passes a number into the template.
    ''' </summary>
    Public Shared Function _SettingLeaveLast30() As String
        Return String.Format(s_translations.Item("_DMF__SettingLeaveLast30").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SettingLeaveLast90() As String
        Return String.Format(s_translations.Item("_DMF__SettingLeaveLast90").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Settings-page labels from _Options to _EnableStickyViews follow the _DMF__ plus method-name
    ''' pattern.
    ''' </summary>
    Public Shared Function _Options() As String
        Return String.Format(s_translations.Item("_DMF__Options").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _OriginalLocation() As String
        Return String.Format(s_translations.Item("_DMF__OriginalLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _History() As String
        Return String.Format(s_translations.Item("_DMF__History").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Office() As String
        Return String.Format(s_translations.Item("_DMF__Office").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _OfficeCheckoutRequired() As String
        Return String.Format(s_translations.Item("_DMF__OfficeCheckoutRequired").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _EnableEmailAddendums() As String
        Return String.Format(s_translations.Item("_DMF__EnableEmailAddendums").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Deleted() As String
        Return String.Format(s_translations.Item("_DMF__Deleted").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _DeletedBy() As String
        Return String.Format(s_translations.Item("_DMF__DeletedBy").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _DeleteEmailsOnSaveToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__DeleteEmailsOnSaveToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ReuseEmailPropertiesToApplyToAttachments() As String
        Return String.Format(s_translations.Item("_DMF__ReuseEmailPropertiesToApplyToAttachments").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveEmailsAutomaticallyOnSend() As String
        Return String.Format(s_translations.Item("_DMF__SaveEmailsAutomaticallyOnSend").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _OutlookFormat() As String
        Return String.Format(s_translations.Item("_DMF__OutlookFormat").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _DefaultContentType() As String
        Return String.Format(s_translations.Item("_DMF__DefaultContentType").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _LockEmailFilenameFormat() As String
        Return String.Format(s_translations.Item("_DMF__LockEmailFilenameFormat").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _FilenameFormat() As String
        Return String.Format(s_translations.Item("_DMF__FilenameFormat").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _LockOfficeFormat() As String
        Return String.Format(s_translations.Item("_DMF__LockOfficeFormat").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Appearance() As String
        Return String.Format(s_translations.Item("_DMF__Appearance").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ClientSideCache() As String
        Return String.Format(s_translations.Item("_DMF__ClientSideCache").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _EnableNavToLastLocation() As String
        Return String.Format(s_translations.Item("_DMF__EnableNavToLastLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _EnableAdvSearch() As String
        Return String.Format(s_translations.Item("_DMF__EnableAdvSearch").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _EnableStickyViews() As String
        Return String.Format(s_translations.Item("_DMF__EnableStickyViews").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _SiteNameStyles through _FilesInList are setting labels. None carries the setting's current
    ''' value.
    ''' </summary>
    Public Shared Function _SiteNameStyles() As String
        Return String.Format(s_translations.Item("_DMF__SiteNameStyles").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _NodesToTrigger() As String
        Return String.Format(s_translations.Item("_DMF__NodesToTrigger").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _NodesToBlock() As String
        Return String.Format(s_translations.Item("_DMF__NodesToBlock").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _MinFilterLength() As String
        Return String.Format(s_translations.Item("_DMF__MinFilterLength").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ShowFolderFileList() As String
        Return String.Format(s_translations.Item("_DMF__ShowFolderFileList").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ShowRecycleBinItems() As String
        Return String.Format(s_translations.Item("_DMF__ShowRecycleBinItems").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _FilesInList() As String
        Return String.Format(s_translations.Item("_DMF__FilesInList").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _Treeview and _FileList name the two main panes; _DoNotShowTreeview reads its own key.
    ''' </summary>
    Public Shared Function _Treeview() As String
        Return String.Format(s_translations.Item("_DMF__Treeview").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _FileList() As String
        Return String.Format(s_translations.Item("_DMF__FileList").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Server-list labels from _Servers to _ServerList. _Remove and _RemoveInRecentFiles read
    ''' different entries.
    ''' </summary>
    Public Shared Function _Servers() As String
        Return String.Format(s_translations.Item("_DMF__Servers").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Add() As String
        Return String.Format(s_translations.Item("_DMF__Add").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Remove() As String
        Return String.Format(s_translations.Item("_DMF__Remove").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _RemoveInRecentFiles() As String
        Return String.Format(s_translations.Item("_DMF__RemoveInRecentFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ServerList() As String
        Return String.Format(s_translations.Item("_DMF__ServerList").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' A confirmation text with no list of locations.
    ''' </summary>
    Public Shared Function _ConfirmTrackingTagMultipleLocations() As String
        Return String.Format(s_translations.Item("_DMF__ConfirmTrackingTagMultipleLocations").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _EnablePredictiveEmailFiling() As String
        Return String.Format(s_translations.Item("_DMF__EnablePredictiveEmailFiling").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' sServer fills {0}.
    ''' </summary>
    Public Shared Function _TrackingServerConfirmation(sServer As String) As String
        Return String.Format(s_translations.Item("_DMF__TrackingServerConfirmation").ToString(), sServer).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Support and logging labels from _Support to _ProfileSettings, all without arguments.
    ''' </summary>
    Public Shared Function _Support() As String
        Return String.Format(s_translations.Item("_DMF__Support").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _TraceLevel() As String
        Return String.Format(s_translations.Item("_DMF__TraceLevel").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _TraceFiles() As String
        Return String.Format(s_translations.Item("_DMF__TraceFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ClearTraceFiles() As String
        Return String.Format(s_translations.Item("_DMF__ClearTraceFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ImportSettings() As String
        Return String.Format(s_translations.Item("_DMF__ImportSettings").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ExportSettings() As String
        Return String.Format(s_translations.Item("_DMF__ExportSettings").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Logging() As String
        Return String.Format(s_translations.Item("_DMF__Logging").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _HelpWebsite() As String
        Return String.Format(s_translations.Item("_DMF__HelpWebsite").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ProfileSettings() As String
        Return String.Format(s_translations.Item("_DMF__ProfileSettings").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveOnSendRules() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSendRules").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _Name is separate from P100_Name, so the two can be translated differently.
    ''' </summary>
    Public Shared Function _Name() As String
        Return String.Format(s_translations.Item("_DMF__Name").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Plain message; no version number is passed.
    ''' </summary>
    Public Shared Function _RestoreVersionRequireCheckout() As String
        Return String.Format(s_translations.Item("_DMF__RestoreVersionRequireCheckout").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _OpenCsvInExcel() As String
        Return String.Format(s_translations.Item("_DMF__OpenCsvInExcel").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Type() As String
        Return String.Format(s_translations.Item("_DMF__Type").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Single underscore after DMF in the key, although the method name starts with an underscore.
    ''' </summary>
    Public Shared Function _FileType() As String
        Return String.Format(s_translations.Item("_DMF_FileType").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _TypeOfRule and _RuleType read two different keys for similar wording.
    ''' </summary>
    Public Shared Function _TypeOfRule() As String
        Return String.Format(s_translations.Item("_DMF__TypeOfRule").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Keywords() As String
        Return String.Format(s_translations.Item("_DMF__Keywords").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _RuleType() As String
        Return String.Format(s_translations.Item("_DMF__RuleType").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Rule and server labels from _SavePath to _WebServicePath take no arguments.
    ''' </summary>
    Public Shared Function _SavePath() As String
        Return String.Format(s_translations.Item("_DMF__SavePath").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _General() As String
        Return String.Format(s_translations.Item("_DMF__General").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ServerName() As String
        Return String.Format(s_translations.Item("_DMF__ServerName").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ServerType() As String
        Return String.Format(s_translations.Item("_DMF__ServerType").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _WebServicePath() As String
        Return String.Format(s_translations.Item("_DMF__WebServicePath").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ItString, _ThemString, _TheseItemsString and _ThisItemString return single words that
    ''' callers pass back into the recycle-bin confirmations as {1} to {3}. They are converted
    ''' already, so the outer Replace finds nothing further in them.
    ''' </summary>
    Public Shared Function _ItString() As String
        Return String.Format(s_translations.Item("_DMF__ItString").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ThemString() As String
        Return String.Format(s_translations.Item("_DMF__ThemString").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _TheseItemsString() As String
        Return String.Format(s_translations.Item("_DMF__TheseItemsString").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ThisItemString() As String
        Return String.Format(s_translations.Item("_DMF__ThisItemString").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The timeout label carries no unit or value.
    ''' </summary>
    Public Shared Function _TimeOut() As String
        Return String.Format(s_translations.Item("_DMF__TimeOut").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _DoNotShowTreeview() As String
        Return String.Format(s_translations.Item("_DMF__DoNotShowTreeview").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _AllowSearching() As String
        Return String.Format(s_translations.Item("_DMF__AllowSearching").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The key spells Tooltip with a lower-case t, while the method name has ToolTip. The exact key
    ''' text has to be kept.
    ''' </summary>
    Public Shared Function _EnableToolTipDisplayForFolderDescription() As String
        Return String.Format(s_translations.Item("_DMF__EnableTooltipDisplayForFolderDescription").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Validation texts from here to _ValidateSavePathFormat take no arguments.
    ''' </summary>
    Public Shared Function _NoServerSelectedToEdit() As String
        Return String.Format(s_translations.Item("_DMF__NoServerSelectedToEdit").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveOnSendMustBeEnabled() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSendMustBeEnabled").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SelectExportLocation() As String
        Return String.Format(s_translations.Item("_DMF__SelectExportLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateEnterName() As String
        Return String.Format(s_translations.Item("_DMF__ValidateEnterName").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateEnterKeyWord() As String
        Return String.Format(s_translations.Item("_DMF__ValidateEnterKeyWord").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateEnterSavePath() As String
        Return String.Format(s_translations.Item("_DMF__ValidateEnterSavePath").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateSavePathFormat() As String
        Return String.Format(s_translations.Item("_DMF__ValidateSavePathFormat").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' length is a string and fills {0}; a numeric format in the template would have no effect on
    ''' it.
    ''' </summary>
    Public Shared Function _ValidateMinFilterLength(length As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateMinFilterLength").ToString(), length).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Example texts for rules. Any braces in these entries go through String.Format and must be
    ''' doubled to appear.
    ''' </summary>
    Public Shared Function _SaveOnSendAddressRuleExample() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSendAddressRuleExample").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The key keeps the capital E in SEnd from the method name. Changing the case in either place
    ''' breaks the lookup.
    ''' </summary>
    Public Shared Function _SaveOnSEndContentRuleExample() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSEndContentRuleExample").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ValidateRulesObjectInvalid and _ValidatePleaseSelectARule take no arguments.
    ''' </summary>
    Public Shared Function _ValidateRulesObjectInvalid() As String
        Return String.Format(s_translations.Item("_DMF__ValidateRulesObjectInvalid").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidatePleaseSelectARule() As String
        Return String.Format(s_translations.Item("_DMF__ValidatePleaseSelectARule").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' sItem fills {0}.
    ''' </summary>
    Public Shared Function _ConfirmDeleteRecycleBinItemsFirstStage(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmDeleteRecycleBinItemsFirstStage").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmDeleteRecycleBinItemsNever(sItem As String, thisItem As String, itString As String) As String
        ' {0} item, {1} the "this item" wording, {2} the "it" wording.
        Return String.Format(s_translations.Item("_DMF__ConfirmDeleteRecycleBinItemsNever").ToString(), sItem, thisItem, itString).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmDeleteRecycleBinItemsSecondStage(sItem As String, days As String, thisItem As String, itString As String) As String
        ' {0} item, {1} days, {2} the "this item" wording, {3} the "it" wording. All four are
        ' strings chosen by the caller.
        Return String.Format(s_translations.Item("_DMF__ConfirmDeleteRecycleBinItemsSecondStage").ToString(), sItem, days, thisItem, itString).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ConfirmRestoreRecycleBinItems and _ConfirmDeleteRecycleBinItemsUser each put sItem into
    ''' {0}.
    ''' </summary>
    Public Shared Function _ConfirmRestoreRecycleBinItems(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmRestoreRecycleBinItems").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmDeleteRecycleBinItemsUser(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmDeleteRecycleBinItemsUser").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The argument-free confirmation; _ConfirmRemoveLocation below names the address.
    ''' </summary>
    Public Shared Function _ConfirmRemoveFile() As String
        Return String.Format(s_translations.Item("_DMF__ConfirmRemoveFile").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' sAddress fills {0}.
    ''' </summary>
    Public Shared Function _ConfirmRemoveLocation(sAddress As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmRemoveLocation").ToString(), sAddress).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ConfirmRemoveRule and _ConfirmRemoveRules choose singular or plural through separate keys;
    ''' each puts sItem into {0}.
    ''' </summary>
    Public Shared Function _ConfirmRemoveRule(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmRemoveRule").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmRemoveRules(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ConfirmRemoveRules").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Server validation messages from here to _ValidateFailedToRemoveCache. The ones taking sItem
    ''' put it into {0}, and the others take none.
    ''' </summary>
    Public Shared Function _ValidateEnterServerName() As String
        Return String.Format(s_translations.Item("_DMF__ValidateEnterServerName").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateServerNameNoSlash() As String
        Return String.Format(s_translations.Item("_DMF__ValidateServerNameNoSlash").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateEnterServerPath() As String
        Return String.Format(s_translations.Item("_DMF__ValidateEnterServerPath").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateServerPath(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateServerPath").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateEnterWebServicePath() As String
        Return String.Format(s_translations.Item("_DMF__ValidateEnterWebServicePath").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateWebServicePath(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateWebServicePath").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateEnterTimeOut() As String
        Return String.Format(s_translations.Item("_DMF__ValidateEnterTimeOut").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateTimeOut(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateTimeOut").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateServerNameExists(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateServerNameExists").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateFailedToRemoveCache() As String
        Return String.Format(s_translations.Item("_DMF__ValidateFailedToRemoveCache").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ServerQuerySuccess and _ServerQueryFail put sItem into {0}.
    ''' </summary>
    Public Shared Function _ServerQuerySuccess(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ServerQuerySuccess").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ServerQueryFail(sItem As String) As String
        Return String.Format(s_translations.Item("_DMF__ServerQueryFail").ToString(), sItem).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ConfirmSendAs, _ConfirmPrint and _ConfirmInsert are plain confirmation texts.
    ''' </summary>
    Public Shared Function _ConfirmSendAs() As String
        Return String.Format(s_translations.Item("_DMF__ConfirmSendAs").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmPrint() As String
        Return String.Format(s_translations.Item("_DMF__ConfirmPrint").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmInsert() As String
        Return String.Format(s_translations.Item("_DMF__ConfirmInsert").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Plain warning with no workbook name.
    ''' </summary>
    Public Shared Function _BlankWorkbookPDFWarning() As String
        Return String.Format(s_translations.Item("_DMF__BlankWorkbookPDFWarning").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _DMF_Application_Data() As String
        ' Reads _DMF__DMFApplicationData; the key name differs from the method name.
        Return String.Format(s_translations.Item("_DMF__DMFApplicationData").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _MyDesktop and _MyDocuments read double-underscore keys, while _Custom between them reads a
    ''' single-underscore key.
    ''' </summary>
    Public Shared Function _MyDesktop() As String
        Return String.Format(s_translations.Item("_DMF__MyDesktop").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Single underscore after DMF in the key.
    ''' </summary>
    Public Shared Function _Custom() As String
        Return String.Format(s_translations.Item("_DMF_Custom").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _MyDocuments() As String
        Return String.Format(s_translations.Item("_DMF__MyDocuments").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _URL, _Title and _Both are short column or choice labels.
    ''' </summary>
    Public Shared Function _URL() As String
        Return String.Format(s_translations.Item("_DMF__URL").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Title() As String
        Return String.Format(s_translations.Item("_DMF__Title").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Both() As String
        Return String.Format(s_translations.Item("_DMF__Both").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateOutlookFormat() As String
        Dim sTemp__Rename As String

        ' The Catch also covers an unset dictionary, so before SetTranslationsDictionary this
        ' returns an empty string where other members throw.
        Try
            ' The only member that catches its own errors. A missing key or a malformed template
            ' returns an empty string instead of throwing. The example after the translated text
            ' is fixed English in every language. Square brackets are not format syntax, so they
            ' pass through Format unchanged.
            sTemp__Rename = String.Format(s_translations.Item("_DMF__ValidateOutlookFormat").ToString() & " e.g. [SenderName]_[SentOn]_[Subject_First20]").Replace("\n\r", vbCrLf)
        Catch ex As Exception

            ' Any exception from the lookup or the formatting ends here, and the exception itself
            ' is discarded.
            sTemp__Rename = ""
        End Try
        Return sTemp__Rename

    End Function

    ''' <summary>
    ''' Save-on-send validation texts from here to _SaveOnSendRuleApplyInOrderShown take no
    ''' arguments.
    ''' </summary>
    Public Shared Function _ValidateSaveOnSendInaccessible() As String
        Return String.Format(s_translations.Item("_DMF__ValidateSaveOnSendInaccessible").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateSaveOnSendSuccessful() As String
        Return String.Format(s_translations.Item("_DMF__ValidateSaveOnSendSuccessful").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidateSaveOnSendDoesNotExist() As String
        Return String.Format(s_translations.Item("_DMF__ValidateSaveOnSendDoesNotExist").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveOnSendToolTipRuleEnabled() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSendToolTipRuleEnabled").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveOnSendToolTipMove() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSendToolTipMove").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveOnSendRuleApplyInOrderShown() As String
        Return String.Format(s_translations.Item("_DMF__SaveOnSendRuleApplyInOrderShown").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' fileName fills {0}. The OneOf variant below names no file.
    ''' </summary>
    Public Shared Function _SaveStubMessageWarning(fileName As String) As String
        Return String.Format(s_translations.Item("_DMF__SaveStubMessageWarning").ToString(), fileName).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveStubMessageWarningOneOf() As String
        Return String.Format(s_translations.Item("_DMF__SaveStubMessageWarningOneOf").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ConfirmSaveAsCurrentVersion(fileName As String) As String
        ' {0} is the file name. The extra ToString returns the same string.
        Return String.Format(s_translations.Item("_DMF__ConfirmSaveAsCurrentVersion").ToString(), fileName).ToString().Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The lower-case prefixes label, cbo and cb appear in both the method names and their keys.
    ''' </summary>
    Public Shared Function _labelOutlookSharePointTreeViewLocation() As String
        Return String.Format(s_translations.Item("_DMF__labelOutlookSharePointTreeViewLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _cboChoiceNavBar() As String
        Return String.Format(s_translations.Item("_DMF__cboChoiceNavBar").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _cbDisableOutlookNavigateToSiteLabel() As String
        Return String.Format(s_translations.Item("_DMF__cbDisableOutlookNavigateToSiteLabel").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Evaluation runs left to right: the template, then FileFullName, then the two button texts. A
    ''' missing button entry throws before formatting starts.
    ''' </summary>
    Public Shared Function _OfficeDiscardCheckOutDialogMsg(FileFullName As String) As String
        ' VB calls the parameterless _DiscardCheckOut and _KeepCheckOut here without parentheses.
        ' Their texts, already converted, fill {1} and {2}, and FileFullName fills {0}.
        Return String.Format(s_translations.Item("_DMF__OfficeDiscardCheckOutDialogMsg").ToString(),
                             FileFullName, _DiscardCheckOut, _KeepCheckOut).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Also called by _OfficeDiscardCheckOutDialogMsg to fill {1}. Changing this text changes the
    ''' dialog message too.
    ''' </summary>
    Public Shared Function _DiscardCheckOut() As String
        Return String.Format(s_translations.Item("_DMF__DiscardCheckOut").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Also supplies {2} of _OfficeDiscardCheckOutDialogMsg.
    ''' </summary>
    Public Shared Function _KeepCheckOut() As String
        Return String.Format(s_translations.Item("_DMF__KeepCheckOut").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' FileFullName fills {0}.
    ''' </summary>
    Public Shared Function _UnableToDiscardCheckOut(FileFullName As String) As String
        Return String.Format(s_translations.Item("_DMF__UnableToDiscardCheckOut").ToString(),
                             FileFullName).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' ServerUrl fills {0}.
    ''' </summary>
    Public Shared Function _CorrectEnterServerPathQuery(ServerUrl As String) As String
        Return String.Format(s_translations.Item("_DMF__CorrectEnterServerPathQuery").ToString(),
                             ServerUrl).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidationColumnMaxLength(ColumnName As String, MaxValue As String) As String
        ' {0} is the column name and {1} the maximum.
        Return String.Format(s_translations.Item("_DMF__ValidationColumnMaxLength").ToString(),
                             ColumnName, MaxValue).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidationColumnNumberRange(MinNumber As String, MaxNumber As String, ColumnName As String) As String
        ' Minimum and maximum come first as {0} and {1}; the column name is {2}.
        Return String.Format(s_translations.Item("_DMF__ValidationColumnNumberRange").ToString(),
                             MinNumber, MaxNumber, ColumnName).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidationDecimalMaxLength(FieldName As String, MaxValue As String) As String
        ' {0} is the field name and {1} the maximum.
        Return String.Format(s_translations.Item("_DMF__ValidationDecimalMaxLength").ToString(),
                             FieldName, MaxValue).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' ColumnName fills {0}.
    ''' </summary>
    Public Shared Function _ValidationPleaseEnterValue(ColumnName As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidationPleaseEnterValue").ToString(),
                             ColumnName).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ValidationValueNotValid(Value As String, DataType As String, ColumnName As String) As String
        ' {0} is the value, {1} the data type and {2} the column name.
        Return String.Format(s_translations.Item("_DMF__ValidationValueNotValid").ToString(),
                             Value, DataType, ColumnName).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Ribbon group and tab labels from _Rules to _Audit read keys matching their names.
    ''' </summary>
    Public Shared Function _Rules() As String
        Return String.Format(s_translations.Item("_DMF__Rules").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Browse() As String
        Return String.Format(s_translations.Item("_DMF__Browse").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DocumentsGroup() As String
        Return String.Format(s_translations.Item("_DMF__DocumentsGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ModeGroup() As String
        Return String.Format(s_translations.Item("_DMF__ModeGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Recent() As String
        Return String.Format(s_translations.Item("_DMF__Recent").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _FavoritesGroup() As String
        Return String.Format(s_translations.Item("_DMF__FavoritesGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Properties() As String
        Return String.Format(s_translations.Item("_DMF__Properties").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _BrowseNewGroup() As String
        Return String.Format(s_translations.Item("_DMF__BrowseNewGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _HomeTab() As String
        Return String.Format(s_translations.Item("_DMF__HomeTab").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _LibraryTab() As String
        Return String.Format(s_translations.Item("_DMF__LibraryTab").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NewFolder() As String
        Return String.Format(s_translations.Item("_DMF__NewFolder").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Audit() As String
        Return String.Format(s_translations.Item("_DMF__Audit").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The three _Properties tab labels read separate keys.
    ''' </summary>
    Public Shared Function _PropertiesDetailsTab() As String
        Return String.Format(s_translations.Item("_DMF__PropertiesDetailsTab").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PropertiesGeneralTab() As String
        Return String.Format(s_translations.Item("_DMF__PropertiesGeneralTab").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PropertiesPreviewTab() As String
        Return String.Format(s_translations.Item("_DMF__PropertiesPreviewTab").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _LibraryViewsGroup() As String
        Return String.Format(s_translations.Item("_DMF__LibraryViewsGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _NoAuditData, _NoProperties, _NoPreviewAvailable and _PreviewTimeout are empty-state texts
    ''' without arguments.
    ''' </summary>
    Public Shared Function _NoAuditData() As String
        Return String.Format(s_translations.Item("_DMF__NoAuditData").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _NoProperties() As String
        Return String.Format(s_translations.Item("_DMF__NoProperties").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NoPreviewAvailable() As String
        Return String.Format(s_translations.Item("_DMF__NoPreviewAvailable").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PreviewTimeout() As String
        Return String.Format(s_translations.Item("_DMF__PreviewTimeout").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The _Description members, through _DescriptionVersions, supply longer descriptive texts.
    ''' Each reads its own key, and none takes an argument.
    ''' </summary>
    Public Shared Function _DescriptionAddToFavorites() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionAddToFavorites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionAudit() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionAudit").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionBrowseMode() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionBrowseMode").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionCheckIn() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionCheckIn").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionCheckout() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionCheckout").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionClearFilter() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionClearFilter").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionCopy() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionCopy").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionCopyURL() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionCopyURL").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionCut() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionCut").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionDeclare() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionDeclare").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionDelete() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionDelete").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionDiscardCheckout() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionDiscardCheckout").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionDownload() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionDownload").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionFavoritesMode() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionFavoritesMode").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionFilter() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionFilter").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionHold() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionHold").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionLibraryViews() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionLibraryViews").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionNewFolder() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionNewFolder").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionOpen() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionOpen").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionOpenReadOnly() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionOpenReadOnly").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionPaste() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionPaste").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionPermissions() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionPermissions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionPrint() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionPrint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionProperties() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionProperties").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionRecentMode() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionRecentMode").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionRename() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionRename").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionSearchMode() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionSearchMode").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionSendAsAttachment() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionSendAsAttachment").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionSendAsLink() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionSendAsLink").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionUndeclare() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionUndeclare").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DescriptionVersions() As String
        Return String.Format(s_translations.Item("_DMF__DescriptionVersions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _SendAsAttachment and _SendAsLink are the short captions for _DescriptionSendAsAttachment
    ''' and _DescriptionSendAsLink.
    ''' </summary>
    Public Shared Function _SendAsAttachment() As String
        Return String.Format(s_translations.Item("_DMF__SendAsAttachment").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SendAsLink() As String
        Return String.Format(s_translations.Item("_DMF__SendAsLink").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' fileName fills {0}.
    ''' </summary>
    Public Shared Function _CheckedOutToCurrentUserNotLatestVersion(fileName As String) As String
        Return String.Format(s_translations.Item("_DMF__CheckedOutToCurrentUserNotLatestVersion").ToString(), fileName).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' {0} is fileName and {1} is userName.
    ''' </summary>
    Public Shared Function _CheckedOutToOtherUserNotLatestVersion(fileName As String, userName As String) As String
        Return String.Format(s_translations.Item("_DMF__CheckedOutToOtherUserNotLatestVersion").ToString(), fileName, userName).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _SelectionContainsCheckedOutFiles and _DoYouWantToContinue are separate texts that a caller
    ''' may show together.
    ''' </summary>
    Public Shared Function _SelectionContainsCheckedOutFiles() As String
        Return String.Format(s_translations.Item("_DMF__SelectionContainsCheckedOutFiles").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DoYouWantToContinue() As String
        Return String.Format(s_translations.Item("_DMF__DoYouWantToContinue").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Field-type labels from _LiteServer to _DateTime read keys matching their names.
    ''' </summary>
    Public Shared Function _LiteServer() As String
        Return String.Format(s_translations.Item("_DMF__LiteServer").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Choice() As String
        Return String.Format(s_translations.Item("_DMF__Choice").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Number() As String
        Return String.Format(s_translations.Item("_DMF__Number").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PersonOrGroup() As String
        Return String.Format(s_translations.Item("_DMF__PersonOrGroup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DateTime() As String
        Return String.Format(s_translations.Item("_DMF__DateTime").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Option label with the British spelling Favourites in both the method name and the key.
    ''' </summary>
    Public Shared Function _DefaultLastModeToFavourites() As String
        Return String.Format(s_translations.Item("_DMF__DefaultLastModeToFavourites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ValidateRequiredWebPath() As String
        Return String.Format(s_translations.Item("_DMF__ValidateRequiredWebPath").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The three _ValidateWebPath members put webServicePath into {0}, each from its own key.
    ''' </summary>
    Public Shared Function _ValidateWebPathExists(webServicePath As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateWebPathExists").ToString(), webServicePath).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ValidateWebPathQueryFail(webServicePath As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateWebPathQueryFail").ToString(), webServicePath).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ValidateWebPathQuerySuccess(webServicePath As String) As String
        Return String.Format(s_translations.Item("_DMF__ValidateWebPathQuerySuccess").ToString(), webServicePath).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Options-page section labels. _GeneralOptions is separate from _General, and _ServersOptions
    ''' from _Servers.
    ''' </summary>
    Public Shared Function _GeneralOptions() As String
        Return String.Format(s_translations.Item("_DMF__GeneralOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ServersOptions() As String
        Return String.Format(s_translations.Item("_DMF__ServersOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EnableFavoriteSubscriptions() As String
        Return String.Format(s_translations.Item("_DMF__EnableFavoriteSubscriptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OfficeOptions() As String
        Return String.Format(s_translations.Item("_DMF__OfficeOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DockRight() As String
        Return String.Format(s_translations.Item("_DMF__DockRight").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NavigationBar() As String
        Return String.Format(s_translations.Item("_DMF__NavigationBar").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Option label; the setting itself is not read here.
    ''' </summary>
    Public Shared Function _DisableAutoCheckOutOnOpen() As String
        Return String.Format(s_translations.Item("_DMF__DisableAutoCheckOutOnOpen").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _AppearanceOptions() As String
        Return String.Format(s_translations.Item("_DMF__AppearanceOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EnableNavigateToLastLocationOnRefresh() As String
        Return String.Format(s_translations.Item("_DMF__EnableNavigateToLastLocationOnRefresh").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ProfilingOptions() As String
        Return String.Format(s_translations.Item("_DMF__ProfilingOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _DisplayFilenameField names the setting, and _Hidden, _Show and _AlwaysShowAndPrompt name
    ''' its three choices, each from its own key.
    ''' </summary>
    Public Shared Function _DisplayFilenameField() As String
        Return String.Format(s_translations.Item("_DMF__DisplayFilenameField").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Hidden() As String
        Return String.Format(s_translations.Item("_DMF__Hidden").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Show() As String
        Return String.Format(s_translations.Item("_DMF__Show").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AlwaysShowAndPrompt() As String
        Return String.Format(s_translations.Item("_DMF__AlwaysShowAndPrompt").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SupportOptions() As String
        Return String.Format(s_translations.Item("_DMF__SupportOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Options and file-list labels from here to _FilterView take no arguments.
    ''' </summary>
    Public Shared Function _BackupAndRestoreUserOptions() As String
        Return String.Format(s_translations.Item("_DMF__BackupAndRestoreUserOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Open() As String
        Return String.Format(s_translations.Item("_DMF__Open").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SaveMessage() As String
        Return String.Format(s_translations.Item("_DMF__SaveMessage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _AddToFavorites() As String
        Return String.Format(s_translations.Item("_DMF__AddToFavorites").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CurrentView() As String
        Return String.Format(s_translations.Item("_DMF__CurrentView").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _FilterView() As String
        Return String.Format(s_translations.Item("_DMF__FilterView").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _ManageRecentItems and _RecentItems read different keys from _Recent.
    ''' </summary>
    Public Shared Function _ManageRecentItems() As String
        Return String.Format(s_translations.Item("_DMF__ManageRecentItems").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _RecentItems() As String
        Return String.Format(s_translations.Item("_DMF__RecentItems").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MoveUp() As String
        Return String.Format(s_translations.Item("_DMF__MoveUp").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _MoveDown() As String
        Return String.Format(s_translations.Item("_DMF__MoveDown").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The 2 belongs to the key name as well.
    ''' </summary>
    Public Shared Function _ServerPath2() As String
        Return String.Format(s_translations.Item("_DMF__ServerPath2").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Apply() As String
        Return String.Format(s_translations.Item("_DMF__Apply").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _PerformPeriodicCleanup, _InactivityPeriod and _Days are labels; no period or day count is
    ''' formatted in.
    ''' </summary>
    Public Shared Function _PerformPeriodicCleanup() As String
        Return String.Format(s_translations.Item("_DMF__PerformPeriodicCleanup").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _InactivityPeriod() As String
        Return String.Format(s_translations.Item("_DMF__InactivityPeriod").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Days() As String
        Return String.Format(s_translations.Item("_DMF__Days").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Action labels from _Actions to _DragFilesHere.
    ''' </summary>
    Public Shared Function _Actions() As String
        Return String.Format(s_translations.Item("_DMF__Actions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Insert() As String
        Return String.Format(s_translations.Item("_DMF__Insert").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SaveTo() As String
        Return String.Format(s_translations.Item("_DMF__SaveTo").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CompareDocuments() As String
        Return String.Format(s_translations.Item("_DMF__CompareDocuments").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _WorkingOnIt() As String
        Return String.Format(s_translations.Item("_DMF__WorkingOnIt").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DragFilesHere() As String
        Return String.Format(s_translations.Item("_DMF__DragFilesHere").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The Set form below puts location into {0}, and this form has no argument.
    ''' </summary>
    Public Shared Function _PredefinedSaveLocationNotSet() As String
        Return String.Format(s_translations.Item("_DMF__PredefinedSaveLocationNotSet").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PredefinedSaveLocationSet(location As String) As String
        Return String.Format(s_translations.Item("_DMF__PredefinedSaveLocationSet").ToString(), location).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Suggested-location labels from here to _SuggestedLocationsHelp.
    ''' </summary>
    Public Shared Function _ShowSuggestedLocations() As String
        Return String.Format(s_translations.Item("_DMF__ShowSuggestedLocations").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PredefinedSaveLocation() As String
        Return String.Format(s_translations.Item("_DMF__PredefinedSaveLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SuggestedLocations() As String
        Return String.Format(s_translations.Item("_DMF__SuggestedLocations").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SaveToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__SaveToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _None() As String
        Return String.Format(s_translations.Item("_DMF__None").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _EnableAutoEmailUploadForPredictiveFiling() As String
        Return String.Format(s_translations.Item("_DMF__EnableAutoEmailUploadForPredictiveFiling").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _ShowLocation() As String
        Return String.Format(s_translations.Item("_DMF__ShowLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SuggestedLocationsHelp() As String
        Return String.Format(s_translations.Item("_DMF__SuggestedLocationsHelp").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _EmailsRecentlyFiled() As String
        Return String.Format(s_translations.Item("_DMF__EmailsRecentlyFiled").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Help and navigation labels from _Help to _SearchInBrowser.
    ''' </summary>
    Public Shared Function _Help() As String
        Return String.Format(s_translations.Item("_DMF__Help").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _GetHelp() As String
        Return String.Format(s_translations.Item("_DMF__GetHelp").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _Info() As String
        Return String.Format(s_translations.Item("_DMF__Info").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OpenInBrowser() As String
        Return String.Format(s_translations.Item("_DMF__OpenInBrowser").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SearchInBrowser() As String
        Return String.Format(s_translations.Item("_DMF__SearchInBrowser").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' location fills {0}.
    ''' </summary>
    Public Shared Function _PathDoesNotExist(location As String) As String
        Return String.Format(s_translations.Item("_DMF__PathDoesNotExist").ToString(), location).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ShowRallaVikGroupOnHomeTab() As String
        Return String.Format(s_translations.Item("_DMF__ShowRallaVikGroupOnHomeTab").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _SearchOptions and _ShowLastSearchResults are option labels.
    ''' </summary>
    Public Shared Function _SearchOptions() As String
        Return String.Format(s_translations.Item("_DMF__SearchOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ShowLastSearchResults() As String
        Return String.Format(s_translations.Item("_DMF__ShowLastSearchResults").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Tree navigation captions from _CollapseAll to _NavigateBack.
    ''' </summary>
    Public Shared Function _CollapseAll() As String
        Return String.Format(s_translations.Item("_DMF__CollapseAll").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NavigateForward() As String
        Return String.Format(s_translations.Item("_DMF__NavigateForward").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NavigateBack() As String
        Return String.Format(s_translations.Item("_DMF__NavigateBack").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _somethingAlreadyExistsInvalidChars(name As String, data As String) As String
        ' {0} is name and {1} is data. This text gets no \n\r replacement.
        Return String.Format(s_translations.Item("_DMF__somethingAlreadyExistsInvalidChars").ToString(),
                             name, data)
    End Function

    Public Shared Function _ValueContainsInvalidChars(is365 As Boolean) As String
        Dim invalidCharacters As String

        ' Chooses which forbidden-character list goes into the message. The lists themselves
        ' belong to DMFStringProcessing.
        If is365 Then
            ' Characters are separated by single spaces, so a list of a, b and c appears as "a b
            ' c" in {0}.
            invalidCharacters = String.Join(" ", DMFStringProcessing.Office365ForbiddenFilenameCharacters)
        Else
            ' Same joining as the 365 branch; only the source list changes.
            invalidCharacters = String.Join(" ", DMFStringProcessing.OnPremForbiddenFilenameCharacters)
        End If

        ' The joined list fills {0}, then line breaks are converted as elsewhere.
        Return String.Format(s_translations.Item("_DMF__ValueContainsInvalidChars").ToString(),
                             invalidCharacters).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Plain notice without a location name.
    ''' </summary>
    Public Shared Function _LocationNewFilesRefresh() As String
        Return String.Format(s_translations.Item("_DMF__LocationNewFilesRefresh").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' mode fills {0}. _ErrorRetrievingData further down takes the same kind of argument.
    ''' </summary>
    Public Shared Function _DisplayTimeoutException(mode As String) As String
        Return String.Format(s_translations.Item("_DMF__DisplayTimeoutException").ToString(), mode).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' dateExpiry is a string, so its date format is the caller's; it fills {0}.
    ''' </summary>
    Public Shared Function _PEFLicenceNearingExpiry(dateExpiry As String) As String
        Return String.Format(s_translations.Item("_DMF__PEFLicenceNearingExpiry").ToString(), dateExpiry).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' The _PEF licence messages take no arguments. _PEFLicenceNearingExpiry above is the only one
    ''' of them that receives a date.
    ''' </summary>
    Public Shared Function _PEFLoadLicenceXmlFailed() As String
        Return String.Format(s_translations.Item("_DMF__PEFLoadLicenceXmlFailed").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _PEFLicenceNotFound() As String
        Return String.Format(s_translations.Item("_DMF__PEFLicenceNotFound").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PEFLicenceNotActivated() As String
        Return String.Format(s_translations.Item("_DMF__PEFLicenceNotActivated").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PEFLicenceExpired() As String
        Return String.Format(s_translations.Item("_DMF__PEFLicenceExpired").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PEFDMFLicenceNotFound() As String
        Return String.Format(s_translations.Item("_DMF__PEFDMFLicenceNotFound").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _Licensing is a section label, separate from the _Licencing keys used further down.
    ''' </summary>
    Public Shared Function _Licensing() As String
        Return String.Format(s_translations.Item("_DMF__Licensing").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DocumentSet() As String
        Return String.Format(s_translations.Item("_DMF__DocumentSet").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Predictive-filing labels from here to _Manual. _FullyAutomatic, _SemiAutomatic and _Manual
    ''' name three choices, each with its own key.
    ''' </summary>
    Public Shared Function _PredictiveEmailFilingOptions() As String
        Return String.Format(s_translations.Item("_DMF__PredictiveEmailFilingOptions").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PredictiveFilingLevel() As String
        Return String.Format(s_translations.Item("_DMF__PredictiveFilingLevel").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PredictiveEmailFilingLevel() As String
        Return String.Format(s_translations.Item("_DMF__PredictiveEmailFilingLevel").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _FullyAutomatic() As String
        Return String.Format(s_translations.Item("_DMF__FullyAutomatic").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SemiAutomatic() As String
        Return String.Format(s_translations.Item("_DMF__SemiAutomatic").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _Manual() As String
        Return String.Format(s_translations.Item("_DMF__Manual").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Separate from _RemoveFavourite, so delete and remove can be worded differently.
    ''' </summary>
    Public Shared Function _DeleteFavourite() As String
        Return String.Format(s_translations.Item("_DMF__DeleteFavourite").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' mode fills {0}.
    ''' </summary>
    Public Shared Function _ErrorRetrievingData(mode As String) As String
        Return String.Format(s_translations.Item("_DMF__ErrorRetrievingData").ToString(), mode).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Command labels from _InsertFromSharePoint to _SharePointUpload; the Save As label is
    ''' separate from _SaveToSharePoint.
    ''' </summary>
    Public Shared Function _InsertFromSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__InsertFromSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OpenFromSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__OpenFromSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SaveAsToSharePoint() As String
        Return String.Format(s_translations.Item("_DMF__SaveAsToSharePoint").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _SharePointUpload() As String
        Return String.Format(s_translations.Item("_DMF__SharePointUpload").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _PredictiveEmailFiling, _PredictiveEmailFilingType, _TrackingTag and _UserDefinedTag are
    ''' option labels.
    ''' </summary>
    Public Shared Function _PredictiveEmailFiling() As String
        Return String.Format(s_translations.Item("_DMF__PredictiveEmailFiling").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _PredictiveEmailFilingType() As String
        Return String.Format(s_translations.Item("_DMF__PredictiveEmailFilingType").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _TrackingTag() As String
        Return String.Format(s_translations.Item("_DMF__TrackingTag").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _UserDefinedTag() As String
        Return String.Format(s_translations.Item("_DMF__UserDefinedTag").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _DisplayFoldersAndDocumentSetsOnTop() As String
        Return String.Format(s_translations.Item("_DMF__DisplayFoldersAndDocumentSetsOnTop").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Button caption distinct from _DontSave-like options elsewhere; it reads _DMF__DontSave only.
    ''' </summary>
    Public Shared Function _DontSave() As String
        Return String.Format(s_translations.Item("_DMF__DontSave").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _FormTemplates and _StyleLibrary are library names shown as labels, not identifiers compared
    ''' by this class.
    ''' </summary>
    Public Shared Function _FormTemplates() As String
        Return String.Format(s_translations.Item("_DMF__FormTemplates").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _StyleLibrary() As String
        Return String.Format(s_translations.Item("_DMF__StyleLibrary").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _StorePreferences() As String
        Return String.Format(s_translations.Item("_DMF__StorePreferences").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _BackupLocation() As String
        Return String.Format(s_translations.Item("_DMF__BackupLocation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Single underscore after DMF in the key.
    ''' </summary>
    Public Shared Function _ExistingEmailsUploadWarning() As String
        Return String.Format(s_translations.Item("_DMF_ExistingEmailsUploadWarning").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _NoSiteMatches and _NoFilterMatches read different keys.
    ''' </summary>
    Public Shared Function _NoSiteMatches() As String
        Return String.Format(s_translations.Item("_DMF__NoSiteMatches").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ContinueUploadOperation() As String
        Return String.Format(s_translations.Item("_DMF__ContinueUploadOperation").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _NoFilterMatches() As String
        Return String.Format(s_translations.Item("_DMF__NoFilterMatches").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _CutPasteNotAllowedMessage() As String
        Return String.Format(s_translations.Item("_DMF__CutPasteNotAllowedMessage").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Argument-free. The two members after it put the path or URL into {0}.
    ''' </summary>
    Public Shared Function _FilePathOrUrlTooLong() As String
        Return String.Format(s_translations.Item("_DMF__FilePathOrUrlTooLong").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' path fills {0}.
    ''' </summary>
    Public Shared Function _FilePathTooLong(path As String) As String
        Return String.Format(s_translations.Item("_DMF__FilePathTooLong").ToString(), path).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' url fills {0}.
    ''' </summary>
    Public Shared Function _FileUrlTooLong(url As String) As String
        Return String.Format(s_translations.Item("_DMF__FileUrlTooLong").ToString(), url).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Link and column labels from here to _ResetColumnWidths.
    ''' </summary>
    Public Shared Function _InsertLinkToAFile() As String
        Return String.Format(s_translations.Item("_DMF__InsertLinkToAFile").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ResetColumns() As String
        Return String.Format(s_translations.Item("_DMF__ResetColumns").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ResetColumnWidths() As String
        Return String.Format(s_translations.Item("_DMF__ResetColumnWidths").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' Email-rule labels from _EmailFilingRules to _SentRules. The Incoming and Received variants
    ''' read separate keys.
    ''' </summary>
    Public Shared Function _EmailFilingRules() As String
        Return String.Format(s_translations.Item("_DMF__EmailFilingRules").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OutgoingRules() As String
        Return String.Format(s_translations.Item("_DMF__OutgoingRules").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _OutgoingEmails() As String
        Return String.Format(s_translations.Item("_DMF__OutgoingEmails").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _IncomingRules() As String
        Return String.Format(s_translations.Item("_DMF__IncomingRules").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _IncomingEmails() As String
        Return String.Format(s_translations.Item("_DMF__IncomingEmails").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _AutoFileIncomingEmails() As String
        Return String.Format(s_translations.Item("_DMF__AutoFileIncomingEmails").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _AutoFileReceivedEmails() As String
        Return String.Format(s_translations.Item("_DMF__AutoFileReceivedEmails").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _ReceivedRules() As String
        Return String.Format(s_translations.Item("_DMF__ReceivedRules").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _SentRules() As String
        Return String.Format(s_translations.Item("_DMF__SentRules").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' _DeclaredCheckedOutError and _HoldCheckedOutError name no file.
    ''' </summary>
    Public Shared Function _DeclaredCheckedOutError() As String
        Return String.Format(s_translations.Item("_DMF__DeclaredCheckedOutError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _HoldCheckedOutError() As String
        Return String.Format(s_translations.Item("_DMF__HoldCheckedOutError").ToString()).Replace("\n\r", vbCrLf)
    End Function
    ''' <summary>
    ''' _ShowPreviewPane and _HidePreviewPane are the two toggle captions; _TogglePreview reads a
    ''' third key.
    ''' </summary>
    Public Shared Function _ShowPreviewPane() As String
        Return String.Format(s_translations.Item("_DMF__ShowPreviewPane").ToString()).Replace("\n\r", vbCrLf)
    End Function
    Public Shared Function _HidePreviewPane() As String
        Return String.Format(s_translations.Item("_DMF__HidePreviewPane").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' Single underscore after DMF in the key. The found-in location is not passed, so the entry
    ''' must stand alone.
    ''' </summary>
    Public Shared Function _CustomFieldTitleFoundIn() As String
        Return String.Format(s_translations.Item("_DMF_CustomFieldTitleFoundIn").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The key uses the Licencing spelling and a single underscore, unlike _Licensing above.
    ''' </summary>
    Public Shared Function _LicencingSettingsHeader() As String
        Return String.Format(s_translations.Item("_DMF_LicencingSettingsHeader").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The word order in the key differs from the method name: Licencing comes before Refresh.
    ''' </summary>
    Public Shared Function _RefreshLicencesButtonText() As String
        ' Reads _DMF_LicencingRefreshButtonText; the key name differs from the method name.
        Return String.Format(s_translations.Item("_DMF_LicencingRefreshButtonText").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The Lvt prefix is kept as written in the key.
    ''' </summary>
    Public Shared Function _LvtViewModifiedPrompt() As String
        Return String.Format(s_translations.Item("_DMF_LvtViewModifiedPrompt").ToString()).Replace("\n\r", vbCrLf)
    End Function

    ''' <summary>
    ''' The three radio-button labels read single-underscore keys that match their method names.
    ''' </summary>
    Public Shared Function _FilterRadioButtonTextSitesAndLibraries() As String
        Return String.Format(s_translations.Item("_DMF_FilterRadioButtonTextSitesAndLibraries").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _FilterRadioButtonTextSites() As String
        Return String.Format(s_translations.Item("_DMF_FilterRadioButtonTextSites").ToString()).Replace("\n\r", vbCrLf)
    End Function

    Public Shared Function _FilterRadioButtonTextLists() As String
        Return String.Format(s_translations.Item("_DMF_FilterRadioButtonTextLists").ToString()).Replace("\n\r", vbCrLf)
    End Function

End Class
