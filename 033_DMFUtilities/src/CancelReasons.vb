''' <summary>
''' None is value zero, the default for any unset CancelReasons variable.
''' </summary>
Public Enum CancelReasons
    None
    [AutoDuplicate] 'Document was exact duplication of existing document - no need to file
    [UserDuplicate]
    [UserOther] 'place holder only - not used yet
    [AutoNoContentType] 'Content type required for Automatic Filing
    [IsAutomaticFiling]
    [CheckedOut]
    ' Reasons the upload code of other parts sets and reads.
    UploadCancel
    ProfilingRequired
    SaveStubEmail
    VersionControl
    RestoreCancelled
    RestoreNotAllowed
    PasteEmailNotAllowed
    RuleSetToCancel
    NoContentTypeSpecified
    AtLeastOneCheckedOutOrHold
End Enum
