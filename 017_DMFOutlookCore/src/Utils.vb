' Shared helpers for filing Outlook items: they build item data and email properties, find a save
' location among an item's categories, group a file extension into its Office format family, and
' fetch an item by entry id with fallbacks. GetItemData and GetEmailProperties both start from
' clsOutlookExplorer.CollectEmailInfo and then add their own details.
' GetSaveLocationFromCategories relies on RetrieveEmailCategoryListSeparatorFromRegistry to split
' the categories text. One clsOutlook instance is shared through GetClsOutlook.
Imports RallaVik.DMF
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.Extensibility.Email
Imports System.Windows
Imports System.Windows.Controls
Imports System.Web
Imports Microsoft.Win32

Public Class Utils
    ''' <summary>
    ''' Lazy builds the single clsOutlook on the first GetClsOutlook call; its default mode lets
    ''' only one thread run the factory.
    ''' </summary>
    Shared s_outlook As New Lazy(Of clsOutlook)(Function() New clsOutlook())

    Public Shared Function GetClsOutlook() As clsOutlook
        Return s_outlook.Value
    End Function
    Public Shared Function GetItemData(item As Object, currentuser As String, outlookItems As IOutlookItems) As IOutlookData
        Dim pef As String = String.Empty
        Dim trackingServer As String
        Dim subject As String = String.Empty

        Dim emailProp As IEmailProperties

        If Not TypeOf item Is Microsoft.Office.Interop.Outlook._ContactItem AndAlso Not TypeOf item Is Microsoft.Office.Interop.Outlook._AppointmentItem Then
            Try
                subject = CType(item.Subject, String)
            Catch ex As Exception
                subject = String.Empty
            End Try
        End If
        ' Properties are collected with no filing tags.
        emailProp = clsOutlookExplorer.CollectEmailInfo(item, currentuser, True, Nothing)
        trackingServer = String.Empty
        ' The lambda assigns the captured local, which starts empty, so an empty URL is what gets
        ' passed on if the lambda never sets it.
        ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) trackingServer = proxy.GetPEFServerUrl())

        ' The predictive filing type setting is passed as its text name, and outlookItems decides
        ' which data object to build.
        Return (outlookItems.InstantiateType(emailProp, trackingServer, DMFUtilities.DMFSettings.Current.PredictiveEmailFilingType.Value.ToString()))
    End Function

    Public Shared Function GetEmailProperties(item As Object, currentUser As String, Optional filingTags As IList(Of String) = Nothing) As WPFExtensions.EmailProperties
        Dim emailExt As String
        Dim isMessage As Boolean = False
        Dim itemSubject As String = String.Empty

        ' The extension follows the item kind: contacts get .vcf, appointments .ics, and
        ' everything else counts as a message whose extension depends on the SaveEmailsAsEml
        ' setting.
        If TypeOf item Is Microsoft.Office.Interop.Outlook._ContactItem Then
            emailExt = ".vcf"
        ElseIf TypeOf item Is Microsoft.Office.Interop.Outlook._AppointmentItem Then
            emailExt = ".ics"
        Else
            isMessage = True
            Try
                itemSubject = CType(item.Subject, String)
            Catch ex As Exception
                itemSubject = String.Empty
            End Try
            emailExt = If(DMFUtilities.DMFSettings.Current.SaveEmailsAsEml.Value, ".eml", ".msg")
        End If
        Dim emailProps As WPFExtensions.EmailProperties = clsOutlookExplorer.CollectEmailInfo(item, currentUser, True, filingTags)
        ' When CollectEmailInfo returns Nothing, that Nothing is returned and no fields are set;
        ' the subject stays empty for contacts, appointments and messages whose Subject read
        ' throws.
        If Not IsNothing(emailProps) Then
            emailProps.EmailProp_EntryId = DirectCast(item.EntryId, String)
            ' For a mail item with SaveEmailsAsEml on, the formatted name from clsOutlook gets
            ' .eml appended.
            emailProps.EmailProp_FormattedFilename = clsOutlook.GetFormattedFilenameFromItem(item, False) & emailExt
            emailProps.IsSupportedType = SupportedEmailTypes.IsSupported(item)
            emailProps.IsMessage = isMessage
            emailProps.EmailProp_Subject = itemSubject
        End If
        Return emailProps
    End Function

    Public Shared Function RetrieveEmailCategoryListSeparatorFromRegistry() As String
        Dim listSeparatorValue As String
        Try
            ' A missing key makes OpenSubKey return Nothing, and the resulting exception lands in
            ' the Catch, giving a comma; a missing sList value also gives a comma through the
            ' GetValue default.
            Using internationalKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\International")
                listSeparatorValue = CType(internationalKey.GetValue("sList", ","), String)
            End Using
        Catch ex As Exception
            DMFUtilities.Trace.WriteError($"Exception occurred while trying to get sList value in registry under (HKEY_CURRENT_USER\Control Panel\International): {ex} Using comma as list separator.")
            listSeparatorValue = ","
        End Try
        Return listSeparatorValue
    End Function

    Public Shared Function GetSaveLocationFromCategories(mailItem As Object) As String
        ' Parse Categories list and extract the share/save location
        Try
            Dim categoryListSeparator As String = RetrieveEmailCategoryListSeparatorFromRegistry()
            ' Only the first character of the separator is used as the split character.
            Dim categories = CType(mailItem.Categories, String).Split(CType(categoryListSeparator, Char)).ToList()
            ' Matching ignores case and surrounding spaces, but the entry is returned untrimmed;
            ' when no entry matches, the result is Nothing rather than an empty string, which only
            ' the Catch returns.
            Return categories.FirstOrDefault(Function(c) c.Trim().StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse c.Trim().StartsWith("http://", StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            DMFUtilities.Trace.WriteError($"Exception occurred while trying to get save location from email categories: {ex}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Expects the extension without its dot, because one is prepended: DOC becomes .doc and
    ''' returns the six Word formats, while .docx becomes ..docx and returns Nothing. Empty or
    ''' unrecognised input also returns Nothing.
    ''' </summary>
    Public Shared Function GetFileTypes(extension As String) As List(Of String)
        Dim fileTypes As List(Of String)
        If String.IsNullOrEmpty(extension) Then
            fileTypes = Nothing
        Else
            fileTypes = New List(Of String)

            Dim excelFormats As String = ".xlsx|.xlsm|.xltx|.xltm|.xlsb|.xls|.xlt|.xlam|.xla|.csv|.dif|.slk"
            Dim wordFormats As String = ".docx|.docm|.dotx|.dotm|.doc|.dot"
            Dim powerpointFormats As String = ".pptx|.pptm|.potx|.potm|.ppsx|.ppsm|.ppt|.pot|.pps|.thmx"
            Dim outlookFormats As String = ".msg|.eml"

            If excelFormats.Split("|"c).Contains("." & extension.ToLower()) Then
                Dim formats As String() = New String() {".xlsx", ".xlsm", ".xltx", ".xltm", ".xlsb", ".xls", ".xlt", ".xlam", ".xla", ".csv", ".dif", ".slk"}
                fileTypes.AddRange(formats)
            ElseIf wordFormats.Split("|"c).Contains("." & extension.ToLower()) Then
                Dim formats As String() = New String() {".docx", ".docm", ".dotx", ".dotm", ".doc", ".dot"}
                fileTypes.AddRange(formats)
            ElseIf powerpointFormats.Split("|"c).Contains("." & extension.ToLower()) Then
                Dim formats As String() = New String() {".pptx", ".pptm", ".potx", ".potm", ".ppsx", ".ppsm", ".ppt", ".pot", ".pps", ".thmx"}
                fileTypes.AddRange(formats)
            ElseIf outlookFormats.Split("|"c).Contains("." & extension.ToLower()) Then
                Dim formats As String() = New String() {".msg", ".eml"}
                fileTypes.AddRange(formats)
            Else
                fileTypes = Nothing
            End If
        End If

        Return fileTypes

    End Function

    Public Shared Function GetItemFromId(olNamespace As Object, itemEntryId As String, folderStoreId As String) As Object
        Dim result As Object = Nothing
        Try
            ' Late-bound call using both the entry id and the store id.
            result = olNamespace.getitemfromid(itemEntryId, folderStoreId)
        Catch ex As Exception
            Try
                DMFUtilities.Trace.WriteWarning("Email retrieval using olNamespace.getitemfromid failed.  Try retrieval using selected email items - " + ex.ToString())
                Dim objOL As Microsoft.Office.Interop.Outlook.Application = WPFExtensions.DMFApplication.OutlookApp
                ' The typed For Each casts every selected item to MailItem, so a selected non-mail
                ' item throws and sends control to the inner Catch.
                For Each email As Microsoft.Office.Interop.Outlook.MailItem In objOL.ActiveExplorer.Selection
                    If CType(email, Microsoft.Office.Interop.Outlook._MailItem).EntryID = itemEntryId Then
                        result = email
                        Exit For
                    End If
                Next
                If IsNothing(result) Then
                    ' When no selected mail matches, the lookup is retried without the store id.
                    result = olNamespace.getitemfromid(itemEntryId)
                End If
            Catch exInner As Exception
                DMFUtilities.Trace.WriteError("Retrieval using selected email items failed - " + exInner.ToString())
                ' A failure in this last retry is not caught here and reaches the caller.
                result = olNamespace.getitemfromid(itemEntryId)
            End Try
        End Try
        Return result
    End Function
End Class
