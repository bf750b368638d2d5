''' <summary>
''' Supplies fixed marker strings, each returned by a shared function so every caller compares
''' against one source, for sentinels, dialog modes, options, favourites, tree tags and content
''' types. ServerDummyTerminal, for example, is the prefix that GetMyServerDummy adds and
''' GetRootServer strips in DMFStringProcessing. All but two functions return literal constants. The
''' platform-label terminal, which wraps its label in angle brackets, and DMFTree_RootNodeName read
''' keys from the current WPF Application's resources at call time. They therefore need a running
''' Application that defines those keys, and their text follows the loaded resources.
''' </summary>
Public Class DMFStringTerminals

    Public Shared Function CancelTerminal() As String
        Return "__CANCELTERMINAL__"
    End Function

    Public Shared Function ErrorTerminal() As String
        Return "__ERROR__"
    End Function

    Public Shared Function IgnoreTitleTerminal() As String
        Return "__IGNORETITLE__"
    End Function

    Public Shared Function MultipleFileUploadTerminal() As String
        Return "[[MULTIPLE FILE UPLOAD]]"
    End Function

    Public Shared Function ServerDummyTerminal() As String
        Return "SERVERDUMMY"
    End Function

    Public Shared Function SharePointFavoritesTerminal() As String
        Return "<" & Windows.Application.Current.Resources("_DMF_PlatformLabel").ToString() & ">"
    End Function

    Public Shared Function ModeInsert() As String
        Return "__MODE_INSERT__"
    End Function

    Public Shared Function ModeInsertPicture() As String
        Return "__MODE_INSERT_PICTURE__"
    End Function

    Public Shared Function ModeInsertLink() As String
        Return "__MODE_INSERT_LINK__"
    End Function

    Public Shared Function ModeSaveUploadFiles() As String
        Return "__MODE_SAVE_UPLOADFILES__"
    End Function

    Public Shared Function ModeSaveCopy() As String
        Return "__MODE_SAVE_COPY__"
    End Function

    Public Shared Function ModeSaveMove() As String
        Return "__MODE_SAVE_MOVE__"
    End Function

    Public Shared Function OptionInsertLinkRatherThanCopyOfFile() As String
        Return "__OPTION_InsertLinkRatherThanCopyOfFile__"
    End Function

    Public Shared Function OptionOpenDocumentReadOnly() As String
        Return "__OPTION_OpenDocumentReadOnly__"
    End Function

    Public Shared Function OptionOpenPowerPointFileReadOnly() As String
        Return "__OPTION_OpenPowerPointFileReadOnly__"
    End Function

    Public Shared Function OptionOpenWorkbookReadOnly() As String
        Return "__OPTION_OpenWorkbookReadOnly__"
    End Function

    Public Shared Function OptionRetainEmailItemsInOutlookAfterSavingToSharePoint() As String
        Return "__OPTION_RetainEmailItemsInOutlookAfterSavingToSharePoint__"
    End Function

    Public Shared Function OptionReuseReservedEmailPropertiesToApplyToTheseAttachments() As String
        Return "__OPTION_ReuseReservedEmailPropertiesToApplyToTheseAttachments__"
    End Function

    Public Shared Function OptionRetainFilesInWindowsAfterSavingToSharePoint() As String
        Return "__OPTION_RetainFilesInWindowsAfterSavingToSharePoint__"
    End Function

    Public Shared Function Favourite_Root() As String
        Return "<<Favourite_Root>>"
    End Function

    Public Shared Function Favourite_Group() As String
        Return "<<Favourite_Group>>"
    End Function

    Public Shared Function Favorite_GroupSeparator() As String
        Return "}"
    End Function

    Public Shared Function Favorite_XMLDocumentName() As String
        Return "favfolder"
    End Function

    Public Shared Function SPListFilter_XMLDocumentName() As String
        Return "splistfilter"
    End Function

    Public Shared Function SearchSiteTree_PossibleView() As String
        Return "???_VIEW_???"
    End Function

    Public Shared Function DMFTree_RootNodeTag() As String
        Return "__Root__"
    End Function

    Public Shared Function DMFTree_RootNodeName() As String
        Return Windows.Application.Current.Resources("_DMF_RootNodeTitle").ToString()
    End Function

    Public Shared Function DMFTree_ServerNodeTag() As String
        Return "__Server__"
    End Function

    Public Shared Function DMFTree_DummyChildIcon() As String
        Return "loadingtreenode"
    End Function

    Public Shared Function ContentType_ForceType() As String
        Return "FORCE"
    End Function

End Class
