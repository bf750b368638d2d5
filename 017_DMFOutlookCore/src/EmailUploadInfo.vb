' EmailUploadInfo extends UploadFileInfo for items that come from Outlook, identified by entry id,
' store id and namespace. ProcessFile looks up the live item and stops unless the item is
' supported. For the Email type it saves the item into a temp folder and points localFile at the
' saved file. For EmailNoAttachment it opens the matching .msg with Aspose and
' InitialiseMsgProperties copies its metadata into the values dictionary, always through
' AddOrUpdateProperty. Dispose drops the references, releases the namespace COM object and clears
' the Shared oOutlook, which ProcessFile recreates when it needs it.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Aspose.Email.Mapi
Imports DMFUtilities
Imports RallaVik.DMF
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.FileOperations.ListFileUploader
Imports RallaVik.DMF.WPFExtensions.Outlook
Imports RallaVik.SharePoint.Types.Utilities

Public Class EmailUploadInfo
    Inherits UploadFileInfo

#Region "public objects"

    ''' <summary>
    ''' Shared by every instance, so any instance's Dispose sets it to Nothing for all of them;
    ''' ProcessFile checks it and creates a new one before use.
    ''' </summary>
    Shared oOutlook As New clsOutlook

    ''' <summary>
    ''' These Object values are turned into strings with CStr for the item lookup; OutlookSession is
    ''' not set by the constructor, and Dispose only drops its reference.
    ''' </summary>
    Public Property OutlookEntryId As Object
    Public Property OutlookStoreId As Object
    Public Property OutlookNameSpace As Object
    Public Property OutlookSession As Object

#End Region

#Region "private objects"
    ''' <summary>
    ''' Holds the same FileWithProperties that is passed to the base constructor, so Dispose can
    ''' clear its duplicate-check values and its Values collection.
    ''' </summary>
    Private fileWithProperties As FileWithProperties
#End Region

#Region "new and dispose"
    Public Sub New(fi As FileWithProperties, outlookentryid As Object, outlookstoreid As Object, outlooknamespace As Object)
        MyBase.New(fi)
        fileWithProperties = fi
        Me.OutlookEntryId = outlookentryid
        Me.OutlookNameSpace = outlooknamespace
        Me.OutlookStoreId = outlookstoreid

    End Sub
    Public Overrides Sub Dispose()

        ' clear fields with class references
        Try

            ' fileWithProperties is set to Nothing here only when Values exists, and the Values
            ' collection is emptied in place rather than just dropped.
            If Not IsNothing(fileWithProperties) Then

                If Not IsNothing(fileWithProperties.DuplicateCheckValues) Then
                    fileWithProperties.DuplicateCheckValues = Nothing
                End If
                If Not IsNothing(fileWithProperties.Values) Then
                    fileWithProperties.Values.Clear()
                    fileWithProperties = Nothing
                End If

            End If

        Catch
            fileWithProperties = Nothing
        End Try

        ' Because the field is Shared, clearing it here affects every other instance; the same
        ' check is repeated before MyBase.Dispose.
        If Not IsNothing(oOutlook) Then oOutlook = Nothing
        If Not IsNothing(OutlookEntryId) Then OutlookEntryId = Nothing
        If Not IsNothing(OutlookStoreId) Then OutlookStoreId = Nothing

        Try
            ' The cast throws if the namespace is not an Interop NameSpace, and the catch still
            ' drops the reference in that case.
            If Not IsNothing(OutlookNameSpace) Then
                Marshal.ReleaseComObject(CType(OutlookNameSpace, Microsoft.Office.Interop.Outlook.NameSpace))
                OutlookNameSpace = Nothing
            End If
        Catch ex As Exception
            OutlookNameSpace = Nothing
        End Try

        Try
            If Not IsNothing(OutlookSession) Then OutlookSession = Nothing
        Catch ex As Exception
        End Try

        If Not IsNothing(oOutlook) Then oOutlook = Nothing

        ' The base class is disposed last, after this class has cleared its own references.
        MyBase.Dispose()

    End Sub

#End Region

#Region "public subs"

    Public Overrides Sub ProcessFile(tempFilePath As String)

        ' The lookup runs before the Try, so the Finally can release the item; an exception raised
        ' by the lookup itself leaves ProcessFile uncaught.
        Dim oItem As Object = Utils.GetItemFromId(OutlookNameSpace, CStr(OutlookEntryId), CStr(OutlookStoreId))
        Dim toName As String = String.Empty

        Try

            Dim NewFileName As String = localFile.Name
            ' if not email type then
            If Not SupportedEmailTypes.IsSupported(oItem) Then
                ' Exit Sub inside the Try still runs the Finally, so an unsupported item is
                ' released as well.
                Exit Sub
            End If

            ' always save emails
            If OutlookFileType = OutlookFileType.Email Then
                ' get original filename : either as tempfile or name of point outlook item
                If NewFileName = OutlookEntryId Then
                    ' When the local name equals the entry id, the temp file was named after the
                    ' id, so a readable file name is built from the item instead.
                    If IsNothing(oOutlook) Then oOutlook = New clsOutlook
                    NewFileName = oOutlook.GetFormattedFilename(oItem, False, toName, "")
                End If
                Dim newPath As String = Path.Combine(tempFilePath, NewFileName)
                ' The path returned by OutlookItemSaveAs is kept instead of the requested one, and
                ' localFile is repointed to the file that was actually written.
                newPath = EmailUtility.OutlookItemSaveAs(oItem, newPath)
                localFile = New FileInfo(newPath)
            ElseIf OutlookFileType = OutlookFileType.EmailNoAttachment Then
                ' The existence check is on localFile, but the stream opens the .msg path; if that
                ' .msg is absent, File.Open throws and the catch below handles it.
                If File.Exists(localFile.FullName) Then

                    Using msgStream As FileStream = File.Open(Path.ChangeExtension(localFile.FullName, "msg"), FileMode.Open, FileAccess.Read)

                        InitialiseMsgProperties(msgStream)

                        msgStream.Close()
                        msgStream.Dispose()

                    End Using

                End If
            End If

        Catch ex As Exception
            Trace.WriteError($"Process file failed for file '{fileName}' {ex}")
            ' On any failure fileName is replaced with the localized invalid-type text after the
            ' error has been logged.
            fileName = DMFLanguageCentre._SaveInvalidType()
        Finally

            ' Releases the COM item on every path, including the early exit and the error path.
            If Not IsNothing(oItem) Then Marshal.ReleaseComObject(oItem)

        End Try

    End Sub

    ''' <summary>
    ''' Each MAPI field is copied only when present; the whole body is in one Try, so a failure
    ''' partway leaves the keys already written and is only logged.
    ''' </summary>
    Private Sub InitialiseMsgProperties(msgStream As FileStream)

        Dim outlookLicense As Aspose.Email.License = Nothing
        Dim oMessage As MapiMessage = Nothing

        Try

            outlookLicense = New Aspose.Email.License()
            ' The license is read from an embedded resource stream before the message is loaded.
            outlookLicense.SetLicense(Assembly.GetExecutingAssembly().GetManifestResourceStream("DMFOutlookCore.Aspose.Total.lic"))

            oMessage = MapiMessage.Load(msgStream)

            ' Only the title is cleaned of invalid characters under this setting; ows_Subject and
            ' the file-name keys below get the raw subject.
            If DMFSettings.Current.RemoveInvalidChars.Value Then
                AddOrUpdateProperty("ows_Title", DMFStringProcessing.RemoveInvalidCharacters(oMessage.Subject))
            Else
                AddOrUpdateProperty("ows_Title", oMessage.Subject)
            End If

            ' save importance
            If CType(oMessage.Properties(MapiPropertyTag.PR_IMPORTANCE), MapiProperty) IsNot Nothing Then
                AddOrUpdateProperty("ows_Importance", CType(oMessage.Properties(MapiPropertyTag.PR_IMPORTANCE), MapiProperty).ToString())
            End If

            ' save dates in rount trip format
            Dim property_delivery_time As MapiProperty = CType(oMessage.Properties(MapiPropertyTag.PR_MESSAGE_DELIVERY_TIME), MapiProperty)
            If property_delivery_time IsNot Nothing Then
                ' Each date is written under two key spellings, the plain one and the _X0020_ form
                ' that stands for a space; ToLocalTime treats an Unspecified kind as UTC.
                AddOrUpdateProperty("ows_ReceivedTime", property_delivery_time.GetDateTime().ToLocalTime().ToRoundtripISO8601String())
                AddOrUpdateProperty("ows_Received_X0020_Time", property_delivery_time.GetDateTime().ToLocalTime().ToRoundtripISO8601String())
            End If
            Dim property_creation_time As MapiProperty = CType(oMessage.Properties(MapiPropertyTag.PR_CREATION_TIME), MapiProperty)
            If property_creation_time IsNot Nothing Then
                ' The creation time fills five keys, so all the created-date columns agree.
                AddOrUpdateProperty("ows_CreationDate", property_creation_time.GetDateTime().ToLocalTime().ToRoundtripISO8601String())
                AddOrUpdateProperty("ows_Creation_X0020_Date", property_creation_time.GetDateTime().ToLocalTime().ToRoundtripISO8601String())
                AddOrUpdateProperty("ows_OriginalCreated", property_creation_time.GetDateTime().ToLocalTime().ToRoundtripISO8601String())
                AddOrUpdateProperty("ows_Original_X0020_Created", property_creation_time.GetDateTime().ToLocalTime().ToRoundtripISO8601String())
                AddOrUpdateProperty("ows_First_X0020_Created", property_creation_time.GetDateTime().ToLocalTime().ToRoundtripISO8601String())
            End If
            If CType(oMessage.Properties(MapiPropertyTag.PR_SENSITIVITY), MapiProperty) IsNot Nothing Then
                AddOrUpdateProperty("ows_Sensitivity", CType(oMessage.Properties(MapiPropertyTag.PR_SENSITIVITY), MapiProperty).ToString())
            End If

            ' ReplyTo is not checked here because AddOrUpdateProperty skips Nothing.
            AddOrUpdateProperty("ows_ReplyTo", oMessage.ReplyTo)
            AddOrUpdateProperty("ows_Reply_X0020_To", oMessage.ReplyTo)
            If CType(oMessage.Properties(MapiPropertyTag.PR_PRIORITY), MapiProperty) IsNot Nothing Then
                AddOrUpdateProperty("ows_MessagePriority", CType(oMessage.Properties(MapiPropertyTag.PR_PRIORITY), MapiProperty).ToString())
                AddOrUpdateProperty("ows_Message_X0020_Priority", CType(oMessage.Properties(MapiPropertyTag.PR_PRIORITY), MapiProperty).ToString())
            End If

            ' message id and conversation topic
            Dim messageId As String = String.Empty
            messageId = oMessage.InternetMessageId
            If messageId IsNot Nothing Then
                ' With unique-ID duplicate checking switched on, the Internet message id becomes
                ' the value used for duplicate detection, in the MessageID column.
                If DMFSettings.Current.UniqueIDDuplicateCheck.Value AndAlso duplicateCheckValues IsNot Nothing Then
                    duplicateCheckValues.IdColumn = "MessageID"
                    duplicateCheckValues.Id = messageId
                End If
                AddOrUpdateProperty("ows_MessageID", messageId)
                AddOrUpdateProperty("ows_Message_X0020_ID", messageId)
            End If

            If oMessage.ConversationTopic IsNot Nothing Then
                AddOrUpdateProperty("ows_ConversationTopic", oMessage.ConversationTopic)
                AddOrUpdateProperty("ows_Conversation_X0020_Topic", oMessage.ConversationTopic)
            End If

            If oMessage.DisplayTo IsNot Nothing Then
                AddOrUpdateProperty("ows_To", oMessage.DisplayTo)
            End If

            If oMessage.SenderName IsNot Nothing Then
                AddOrUpdateProperty("ows_From", oMessage.SenderName)
                AddOrUpdateProperty("ows_OriginalAuthor", oMessage.SenderName)
                AddOrUpdateProperty("ows_Original_X0020_Author", oMessage.SenderName)
            End If

            ' A send time in year 1, such as DateTime.MinValue, leaves both SentOn keys untouched.
            If oMessage.ClientSubmitTime.Year = 1 Then
                'Do nothing otherwise it throws an exception
            Else

                If oMessage.ClientSubmitTime = DateTime.MinValue Then

                    If values IsNot Nothing AndAlso values.ContainsKey("ows_SentOn") Then values.Remove("ows_SentOn")
                    If values IsNot Nothing AndAlso values.ContainsKey("ows_Sent_X0020_On") Then values.Remove("ows_Sent_X0020_On")

                Else

                    ' The send time is written in round-trip ISO 8601 format under both key
                    ' spellings, the same way as the other dates.
                    AddOrUpdateProperty("ows_SentOn", oMessage.ClientSubmitTime.ToLocalTime().ToRoundtripISO8601String())
                    AddOrUpdateProperty("ows_Sent_X0020_On", oMessage.ClientSubmitTime.ToLocalTime().ToRoundtripISO8601String())

                End If

            End If

            If oMessage.DisplayBcc IsNot Nothing Then
                AddOrUpdateProperty("ows_BCC", oMessage.DisplayBcc)
            End If

            If oMessage.DisplayCc IsNot Nothing Then
                AddOrUpdateProperty("ows_CC", oMessage.DisplayCc)
            End If

            If oMessage.Subject IsNot Nothing Then
                AddOrUpdateProperty("ows_Subject", oMessage.Subject)
                AddOrUpdateProperty("ows_OriginalFileName", oMessage.Subject)
                AddOrUpdateProperty("ows_mvOriginalFileName", oMessage.Subject)
                AddOrUpdateProperty("ows_Original_X0020_FileName", oMessage.Subject)
                AddOrUpdateProperty("ows_mvOriginal_X0020_FileName", oMessage.Subject)
            End If

            ' attachment count and names
            If oMessage.Attachments.Count = 0 Then
            Else
                Dim attachmentCount As Int32 = 0
                Dim attachmentNames As New List(Of String)

                If Not IsNothing(oMessage.Attachments) AndAlso oMessage.Attachments.Count > 0 Then
                    Try
                        For Each attachment As MapiAttachment In oMessage.Attachments

                            ' Counts only named, non-inline attachments: report.pdf, an inline
                            ' image and an item whose long name has no extension give a count of
                            ' 1. The name stored is FileName, while the test uses LongFileName.
                            If Path.HasExtension(attachment.LongFileName) AndAlso Not attachment.IsInline Then
                                attachmentNames.Add(attachment.FileName)
                                attachmentCount += 1
                            End If

                        Next

                        ' Both keys are written only when at least one attachment qualifies; an
                        ' error in the loop is logged and the properties set earlier are kept.
                        If attachmentCount > 0 Then
                            AddOrUpdateProperty("ows_Attach_X0020_Count", attachmentCount.ToString())
                            ' The attachment names are joined with Environment.NewLine, one name
                            ' per line.
                            AddOrUpdateProperty("ows_Attachment_X0020_Names", Join(attachmentNames.ToArray, System.Environment.NewLine))
                        End If

                    Catch ex As Exception
                        Trace.WriteError(ex.ToString)
                    End Try
                End If

            End If

        Catch ex As Exception
            Trace.WriteError(ex.ToString)
        Finally

            If Not IsNothing(outlookLicense) Then outlookLicense = Nothing

            If Not IsNothing(oMessage) Then
                ' The MapiMessage is disposed in the Finally, so it is disposed on both the
                ' success and the error path.
                oMessage.Dispose()
                oMessage = Nothing
            End If
        End Try

    End Sub
#End Region

#Region "private subs"
    ''' <summary>
    ''' A value of Nothing is skipped, so a missing field never overwrites an existing entry, but an
    ''' empty string is still stored; values must already exist. Nulls are trimmed before
    ''' whitespace: " Hi " followed by a null char becomes " Hi ", then "Hi".
    ''' </summary>
    Private Overloads Sub AddOrUpdateProperty(key As String, value As String)

        If value Is Nothing Then Exit Sub

        If values.ContainsKey(key) Then
            values(key) = value.Trim(vbNullChar).Trim()

        Else
            values.Add(key, value.Trim(vbNullChar).Trim())

        End If

    End Sub

#End Region

End Class
