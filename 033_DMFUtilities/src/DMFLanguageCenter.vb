' Exposes localized interface strings as shared functions, each looking up a fixed term key in one
' shared CustomAppTerms instance. Every accessor calls CheckLanguagePack first, so callers need no
' setup call and the pack is built on first use. GetSelectedLanguageString reads the active
' language from the pack's file list and falls back to en-US. Also declares the DMSLanguage
' enumeration.
Imports System.Resources

Public Class DMFLanguageCentre

#Region "Custom Language Pack class and utils"

    ''' <summary>
    ''' Nothing until CheckLanguagePack runs, so any code that reads this field directly must call
    ''' that method first.
    ''' </summary>
    Friend Shared LanguagePack As CustomAppTerms
    Friend Shared LanguageFolder As String = ""
    Friend Shared ExtendedErrorLogging As Boolean = False

    ''' <summary>
    ''' Creates the language pack if it has not been created yet.
    ''' </summary>

    Public Shared Sub CheckLanguagePack()

        ' Creates the pack only while the field is Nothing, so repeated calls keep the same
        ' instance and whatever it has loaded.
        If LanguagePack Is Nothing Then LanguagePack = New CustomAppTerms

    End Sub

    Public Shared Function GetSelectedLanguageString() As String

        CheckLanguagePack()

        ' The language is read from index 1, so the list needs at least two entries. A Nothing
        ' list, or one with zero or one entry, yields en-US; a two-entry list returns its second
        ' entry.
        If LanguagePack.LanguageFiles Is Nothing OrElse LanguagePack.LanguageFiles.Count < 2 Then Return "en-US"

        Return LanguagePack.LanguageFiles(1)
    End Function

#End Region

#Region "UltraFileSync"
    ''' <summary>
    ''' The string passed to GetCustomTerm is the key that is looked up, not the function name.
    ''' </summary>
    Public Shared Function _UltraSyncError() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_UltraSyncError")
    End Function

    Public Shared Function _UltraSyncOperations() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_UltraSyncOperations")
    End Function

    Public Shared Function _UltraSyncResults() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_UltraSyncResults")
    End Function

    Public Shared Function _UltraSyncStatus() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_UltraSyncStatus")
    End Function

#End Region

#Region "Outlook Add-In"
    Public Shared Function _dmsNewWithOptions() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_dmsNewWithOptions")
    End Function

    Public Shared Function _AddressBook() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_AddressBook")
    End Function

    Public Shared Function _SaveInvalidType() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_SaveInvalidType")
    End Function

#End Region

#Region "WebDAV Upload"
    Public Shared Function _TooManyAttachments() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_TooManyAttachments")
    End Function

    Public Shared Function _WebDavUpload() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_WebDavUpload")
    End Function

    Public Shared Function _ReplaceAllLocations() As String
        CheckLanguagePack()
        Return LanguagePack.GetCustomTerm("_ReplaceAllLocations")
    End Function

#End Region


#Region "QuickCapture"
    Public Shared Function _QuickCapture() As String
        CheckLanguagePack()
        ' Joins two separate terms with one space instead of reading a single key.
        Return LanguagePack.GetCustomTerm("_dms") & " " & LanguagePack.GetCustomTerm("_Fast profile update")
    End Function



#End Region

End Class


''' <summary>
''' Determines the language used for the DMS Fileset.
''' </summary>
Public Enum DMSLanguage
    French = 1036
    English = 1033
End Enum
