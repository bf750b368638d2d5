' Builds file names for Outlook items and saved .msg files from the template held in
' DMFSettings.Current.OutlookFormat, which falls back to "[Subject]" when empty. The caller
' chooses an entry point. It passes either a late-bound Outlook item object or a path to a .msg
' file. Report items, meeting items and messages whose class starts with "report" or "note" are
' sent to GetFormattedFilenameFromReportItem. That method saves the item to a temporary .msg and
' reads MAPI properties through Aspose. Every path replaces placeholders in the same order
' (sent-on, sender, creation time, recipients/size/importance, subject). It then removes invalid
' characters and cuts the result to 124 characters.
Imports Microsoft.Office.Interop.Outlook
Imports DMFUtilities.DMFStringProcessing
Imports RallaVik.DMF.WPFExtensions.Outlook
Imports System.IO
Imports Microsoft.Office.Interop
Imports Aspose.Email.Mapi
Imports DMFUtilities
Imports RallaVik.DMF.Office
Imports RallaVik.DMF.ServiceTypes
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports RallaVik.DMF.WPFExtensions
Imports System.Security.AccessControl
Imports RallaVik.DMF.Utilities

Partial Public Class clsOutlook

#Region "File Naming"

    ''' <summary>
    '''     Returns the formatted file name for an Outlook item.
    ''' </summary>
    ''' <param name="oThisEmail">The OutlookMsgUtility structure for a given .msg file.</param>
    ''' <param name="bSendingThisItem">Boolean value to indicate if this item is sending.</param>
    ''' <returns>The formatted file name.</returns>
    Public Shared Function GetFormattedFilenameFromItem(ByVal oThisEmail As Object, _
                                                ByVal bSendingThisItem As Boolean _
                                                ) As String
        ' Declared outside the Try so the last-resort fallback can still sanitise whatever
        ' template text was built before the failure.
        Dim sFilename As String = String.Empty

        Try
            If Not IsNothing(oThisEmail) Then
                ' The item is late-bound, so these types are checked first and routed to the
                ' MAPI-based path before any mail-item members are touched.
                If TypeOf oThisEmail Is ReportItem OrElse TypeOf oThisEmail Is MeetingItem Then
                    Return GetFormattedFilenameFromReportItem(oThisEmail, bSendingThisItem)
                End If
            End If

            ' An empty template setting becomes "[Subject]", so the name is never built from
            ' nothing.
            sFilename = (DMFSettings.Current.OutlookFormat.Value)
            If sFilename = "" Then sFilename = "[Subject]"

            ' VB Trim turns a Nothing subject into an empty string, which then becomes "(no
            ' subject)".
            Dim sSubject As String = Trim(oThisEmail.Subject)
            If sSubject = "" Then sSubject = "(no subject)"

            Dim bIsDraftItem As Boolean
            ' Item types without a Sent member throw here, and they are treated as sent rather
            ' than aborting the whole name.
            Try
                If oThisEmail.Sent = True Then
                    bIsDraftItem = False
                Else
                    bIsDraftItem = True
                End If
            Catch ex As System.Exception

                bIsDraftItem = False
            End Try

            ' An unsent item that is not currently being sent gets the prefix before substitution,
            ' so template "[Subject]" with subject "Budget" ends as "DRAFT_Budget"; the prefix is
            ' skipped while the item is being sent.
            If bIsDraftItem AndAlso (Not bSendingThisItem) Then sFilename = "DRAFT_" & sFilename

            ' Subject is substituted last, so bracketed text inside a subject is not treated as a
            ' placeholder by the earlier replacements.
            sFilename = ReplaceSentOnPlaceholder(sFilename, bIsDraftItem, oThisEmail.SentOn)
            ' The sender, the session's current user and the on-behalf-of name are all passed
            ' along with the draft flag; ReplaceSenderPlaceholder chooses among them.
            sFilename = ReplaceSenderPlaceholder(sFilename, oThisEmail.SenderName, _
               oThisEmail.Session.CurrentUser.Name, bIsDraftItem, oThisEmail.SentOnBehalfOfName)
            sFilename = ReplaceCreationTimePlaceholder(sFilename, oThisEmail.CreationTime, False)
            sFilename = ReplaceVariousPlaceholder(sFilename, oThisEmail.To, oThisEmail.Size, oThisEmail.Importance)
            sFilename = ReplaceSubjectPlaceholder(sFilename, sSubject)

            ' Remove leading and trailing spaces.
            sFilename = Trim(sFilename)
            ' Remove invalid characters.
            sFilename = RemoveInvalidCharacters(sFilename)
            ' Remove dots from start and end of file name.
            sFilename = TrimDotsFromStartAndEndOfFileName(sFilename)
            ' Remove leading and trailing spaces.
            sFilename = Trim(Microsoft.VisualBasic.Left(sFilename, 124))

            ' Truncation to 124 characters comes before the final Trim, because the cut can leave
            ' a trailing space.
            Return sFilename
        Catch exc As System.Exception
            ' Any failure above, including a missing late-bound member, ends up here.
            Trace.WriteError(exc.ToString())
            Try
                Trace.WriteInformation("Trying fallback of subject and creation time in case this is an item type that does not have msg properties.")
                ' The fallback name is subject, a space, then creation time as day, abbreviated
                ' month, year and time with dots in place of colons, since colons cannot appear in
                ' file names.
                Return RemoveInvalidCharacters(oThisEmail.subject & " " & CDate(oThisEmail.CreationTime).ToString("ddMMMyyyy HH.mm.ss"))
            Catch exc2 As System.Exception
                Trace.WriteError(exc2.ToString())
                ' Last resort: the sanitised template as far as it was built, which can still hold
                ' unreplaced placeholders or be empty.
                Return RemoveInvalidCharacters(sFilename)
            End Try
        End Try
    End Function

    ''' <summary>
    '''     Returns the formatted file name for reportitem message classes.
    ''' </summary>
    ''' <param name="oThisEmail">The OutlookMsgUtility structure for a given .msg file.</param>
    ''' <param name="bSendingThisItem">Boolean value to indicate if this item is sending.</param>
    ''' <returns>The formatted file name.</returns>
    Public Shared Function GetFormattedFilenameFromReportItem(ByVal oThisEmail As Object, _
                                                ByVal bSendingThisItem As Boolean _
                                                ) As String
        ' Report and meeting items are formatted from MAPI properties of a saved copy rather than
        ' from members of the item object.
        Dim sFilename As String = String.Empty

        Try

            sFilename = (DMFSettings.Current.OutlookFormat.Value)
            If sFilename = "" Then sFilename = "[Subject]"

            Dim sSubject As String = Trim(oThisEmail.Subject)
            If sSubject = "" Then sSubject = "(no subject)"

            Dim bIsDraftItem As Boolean
            Try
                If oThisEmail.Sent = True Then
                    bIsDraftItem = False
                Else
                    bIsDraftItem = True
                End If
            Catch ex As System.Exception

                bIsDraftItem = False
            End Try

            If bIsDraftItem AndAlso (Not bSendingThisItem) Then sFilename = "DRAFT_" & sFilename

            ' Open msg as MapiMessage
            Dim msgFilePath As String = WindowsUtils.TempLocation() + "\" + _
                RemoveInvalidCharacters(oThisEmail.Subject) + ".msg"

            Dim pMapiMessage As MapiMessage = Nothing
            Try
                ' Saving as Unicode MSG produces a file that Aspose MapiMessage.Load can read.
                oThisEmail.SaveAs(msgFilePath, OlSaveAsType.olMSGUnicode)

                pMapiMessage = MapiMessage.Load(msgFilePath)

                '' get Mapi Properties of message
                Dim mapiRepresenting As MapiProperty = pMapiMessage.Properties(MapiPropertyTag.PR_SENT_REPRESENTING_NAME)
                ' If the creation-time property is absent, GetDateTime below throws and control
                ' goes to the subject-plus-creation-time fallback.
                Dim mapiCreationTime As MapiProperty = pMapiMessage.Properties(MapiPropertyTag.PR_CREATION_TIME)
                Dim mapiSize As MapiProperty = pMapiMessage.Properties(MapiPropertyTag.PR_MESSAGE_SIZE)
                ' Importance is fixed at "1" for these items instead of being read from the
                ' message.
                Dim mapiImportance As String = "1"

                ' ClientSubmitTime is converted to local time here, whereas the file-path overload
                ' passes it unconverted.
                sFilename = ReplaceSentOnPlaceholder(sFilename, bIsDraftItem, pMapiMessage.ClientSubmitTime.ToLocalTime)
                sFilename = ReplaceCreationTimePlaceholder(sFilename, mapiCreationTime.GetDateTime, True)
                sFilename = ReplaceSenderPlaceholder(sFilename, pMapiMessage.SenderName, _
                    oThisEmail.Session.CurrentUser.Name, bIsDraftItem, If(mapiRepresenting IsNot Nothing, mapiRepresenting.GetString, Nothing))

                ' CObj makes both branches of If() type Object, so a missing size is passed as
                ' Nothing rather than zero.
                sFilename = ReplaceVariousPlaceholder(sFilename, pMapiMessage.DisplayTo, If(mapiSize IsNot Nothing, CObj(mapiSize.GetInt32), Nothing), mapiImportance)

                sFilename = ReplaceSubjectPlaceholder(sFilename, sSubject)

                ' Remove leading and trailing spaces.
                sFilename = Trim(sFilename)
                ' Remove invalid characters.
                sFilename = RemoveInvalidCharacters(sFilename)
                ' Remove dots from start and end of file name.
                sFilename = TrimDotsFromStartAndEndOfFileName(sFilename)
                ' Remove leading and trailing spaces.
                sFilename = Trim(Microsoft.VisualBasic.Left(sFilename, 124))

                Return sFilename
            Finally
                ' Runs on success and on failure, so the temporary copy is disposed and deleted
                ' before the result or the fallback is returned.
                If pMapiMessage IsNot Nothing Then pMapiMessage.Dispose()
                File.Delete(msgFilePath)
            End Try
        Catch exc As System.Exception
            Trace.WriteError(exc.ToString())
            Try
                Trace.WriteInformation("Trying fallback of subject and creation time in case this is an item type that does not have msg properties.")
                Return RemoveInvalidCharacters(oThisEmail.subject & " " & CDate(oThisEmail.CreationTime).ToString("ddMMMyyyy HH.mm.ss"))
            Catch exc2 As System.Exception
                Trace.WriteError(exc2.ToString())
                Return RemoveInvalidCharacters(sFilename)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Formats a name for a .msg file on disk; on any exception it returns the input path itself,
    ''' not a bare file name.
    ''' </summary>
    Public Shared Function GetFormattedFilename(filePath As String) As String
        Dim sFilename As String = String.Empty

        Dim pMapiMessage As MapiMessage = Nothing
        Try
            sFilename = (DMFSettings.Current.OutlookFormat.Value)

            pMapiMessage =
                    MapiMessage.Load(filePath)

            ' Without a loaded message nothing can be formatted, so the original path is returned
            ' unchanged.
            If pMapiMessage Is Nothing Then Return filePath

            ' The message class prefix is compared case-insensitively, so "REPORT..." and
            ' "report..." both take the report path.
            If pMapiMessage.MessageClass.StartsWith("report", StringComparison.OrdinalIgnoreCase) OrElse
                pMapiMessage.MessageClass.StartsWith("note", StringComparison.OrdinalIgnoreCase) Then
                Return GetFormattedFilenameFromReportItem(pMapiMessage, False)
            End If

            ' Unlike the item overloads, a whitespace-only template also falls back to
            ' "[Subject]".
            If String.IsNullOrWhiteSpace(sFilename) Then sFilename = "[Subject]"

            Dim sSubject As String = Trim(pMapiMessage.Subject)
            If String.IsNullOrEmpty(sSubject) Then sSubject = "(no subject)"

            ' The draft flag is always False here, so files on disk never get the DRAFT_ prefix.
            sFilename = ReplaceSentOnPlaceholder(sFilename, False, pMapiMessage.ClientSubmitTime)
            ' Without an Outlook session, SenderName is also passed in the current-user slot.
            sFilename = ReplaceSenderPlaceholder(sFilename, pMapiMessage.SenderName, pMapiMessage.SenderName, _
                                     False, pMapiMessage.SentRepresentingName)

            Dim mapiCreationTime As MapiProperty = pMapiMessage.Properties(Aspose.Email.Mapi.MapiPropertyTag.PR_CREATION_TIME)
            ' When the creation-time property is absent, that placeholder is left in the template
            ' as it is.
            If Not IsNothing(mapiCreationTime) Then
                sFilename = ReplaceCreationTimePlaceholder(sFilename, mapiCreationTime.GetDateTime, True)
            End If

            ' Importance and size are passed as empty strings when their properties are missing,
            ' and as Int32 values otherwise.
            Dim mapiImportance As Object = String.Empty
            If Not IsNothing(pMapiMessage.Properties(MapiPropertyTag.PR_IMPORTANCE)) Then mapiImportance = pMapiMessage.Properties(MapiPropertyTag.PR_IMPORTANCE).GetInt32
            Dim mapiSize As Object = String.Empty
            If Not IsNothing(pMapiMessage.Properties(MapiPropertyTag.PR_MESSAGE_SIZE)) Then mapiSize = pMapiMessage.Properties(MapiPropertyTag.PR_MESSAGE_SIZE).GetInt32
            sFilename = ReplaceVariousPlaceholder(sFilename, pMapiMessage.DisplayTo, mapiSize, mapiImportance)
            sFilename = ReplaceSubjectPlaceholder(sFilename, sSubject)

            ' Remove leading and trailing spaces.
            sFilename = Trim(sFilename)
            ' Remove invalid characters.
            sFilename = RemoveInvalidCharacters(sFilename)
            ' Remove dots from start and end of file name.
            sFilename = TrimDotsFromStartAndEndOfFileName(sFilename)
            ' Remove leading and trailing spaces.
            sFilename = Trim(Microsoft.VisualBasic.Left(sFilename, 124))

            Return sFilename
        Catch exc As System.Exception
            Trace.WriteError(exc)
            Return filePath
        Finally
            ' Disposal runs on every exit, including the early return through the report path.
            If pMapiMessage IsNot Nothing Then pMapiMessage.Dispose()
        End Try
    End Function

    ''' <summary>
    '''     Returns the formatted file name.
    ''' </summary>
    ''' <param name="oThisEmail">The OutlookMsgUtility structure for a given .msg file.</param>
    ''' <param name="bSendingThisItem">Boolean value to indicate if this item is sending.</param>
    ''' <param name="sentOnNowValue">sent on now value for draft item.</param>
    ''' <returns>The formatted file name.</returns>
    Public Function GetFormattedFilename(ByVal oThisEmail As Object, _
                                                ByVal bSendingThisItem As Boolean, _
                                                ByRef sentOnNowValue As String, _
                                                Optional pefExistingTag As String = "" _
                                                ) As String
        ' Instance overload that also keeps an existing bracketed tag at the end of the name while
        ' holding the 124-character limit.
        Dim sFilename As String = String.Empty

        Try
            If Not IsNothing(oThisEmail) Then
                If TypeOf oThisEmail Is ReportItem OrElse TypeOf oThisEmail Is MeetingItem Then
                    Return GetFormattedFilenameFromReportItem(oThisEmail, bSendingThisItem)
                End If
            End If

            sFilename = (DMFSettings.Current.OutlookFormat.Value)
            If sFilename = "" Then sFilename = "[Subject]"

            Dim sSubject As String
            ' Subject is checked for Nothing explicitly before trimming, and blank subjects also
            ' become "(no subject)".
            If oThisEmail.Subject Is Nothing Then
                sSubject = "(no subject)"
            Else
                sSubject = Trim(oThisEmail.Subject)
                If sSubject = "" Then sSubject = "(no subject)"
            End If

            ' The tag is wrapped in brackets and its last occurrence is cut out of the subject, so
            ' it is appended only once: tag "ABC" and subject "Budget [ABC]" give subject
            ' "Budget".
            If Not String.IsNullOrEmpty(pefExistingTag) Then
                pefExistingTag = "[" & pefExistingTag & "]"
                If sSubject.LastIndexOf(pefExistingTag) <> -1 Then
                    sSubject = sSubject.Remove(sSubject.LastIndexOf(pefExistingTag), pefExistingTag.Length).Trim()
                End If
            End If
            Dim bIsDraftItem As Boolean
            Try
                If oThisEmail.Sent = True Then
                    bIsDraftItem = False
                Else
                    bIsDraftItem = True
                End If
            Catch ex As System.Exception

                bIsDraftItem = False
            End Try

            ' Same draft rule as the shared overload, applied before placeholders are replaced.
            If bIsDraftItem AndAlso (Not bSendingThisItem) Then sFilename = "DRAFT_" & sFilename

            sFilename = ReplaceSentOnPlaceholder(sFilename, bIsDraftItem, oThisEmail.SentOn)
            sFilename = ReplaceSenderPlaceholder(sFilename, oThisEmail.SenderName, _
               oThisEmail.Session.CurrentUser.Name, bIsDraftItem, oThisEmail.SentOnBehalfOfName)
            sFilename = ReplaceCreationTimePlaceholder(sFilename, oThisEmail.CreationTime, False)
            sFilename = ReplaceVariousPlaceholder(sFilename, oThisEmail?.To, oThisEmail.Size, oThisEmail.Importance)
            sFilename = ReplaceSubjectPlaceholder(sFilename, sSubject)

            ' Remove invalid characters.
            sFilename = RemoveInvalidCharacters(sFilename)

            ' Room is reserved for a space plus the tag. A 120-character name and tag "[ABC]" give
            ' 126, so 2 characters are cut and 118 + 1 + 5 = 124.
            If Not String.IsNullOrEmpty(pefExistingTag) Then
                Dim filenameWithTagLength As Integer = sFilename.Length + pefExistingTag.Length + 1
                If filenameWithTagLength > 124 Then
                    ' Math.Max keeps the start index at zero when the tag alone is longer than 123
                    ' characters; the final Left then cuts the result.
                    sFilename = sFilename.Remove(Math.Max(0, sFilename.Length - (filenameWithTagLength - 124)))
                End If
                sFilename = sFilename & " " & pefExistingTag
            End If

            ' Remove leading and trailing spaces.
            sFilename = Trim(Microsoft.VisualBasic.Left(sFilename, 124))

            Return sFilename
        Catch exc As System.Exception
            Trace.WriteError(exc.ToString())
            Try
                Trace.WriteInformation("Trying fallback of subject and creation time in case this is an item type that does not have msg properties.")
                ' This fallback also trims leading and trailing dots, which the success path of
                ' this overload does not do.
                Return DMFUtilities.DMFStringProcessing.TrimDotsFromStartAndEndOfFileName(RemoveInvalidCharacters(oThisEmail.subject & " " & CDate(oThisEmail.CreationTime).ToString("ddMMMyyyy HH.mm.ss")))
            Catch exc2 As System.Exception
                Trace.WriteError(exc2.ToString())
                Return DMFUtilities.DMFStringProcessing.TrimDotsFromStartAndEndOfFileName(RemoveInvalidCharacters(sFilename))
            End Try
        End Try
    End Function

#End Region

End Class
