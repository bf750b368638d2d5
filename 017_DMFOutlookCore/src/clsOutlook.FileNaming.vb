Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml
Imports RallaVik.DMF.WPFExtensions.Outlook

Partial Public Class clsOutlook

#Region "File name placeholders"

    ''' <summary>
    ''' Replaces the [SentOn...] placeholders (EmailFileNameConstants). A draft has no send time, so it is named by the
    ''' time now.
    ''' </summary>
    Private Shared Function ReplaceSentOnPlaceholder(ByVal sFilename As String, ByVal bIsDraftItem As Boolean, ByVal sentOn As Date) As String
        If bIsDraftItem OrElse sentOn.Year >= 4501 Then sentOn = Date.Now
        Dim gmt As Date = sentOn.ToUniversalTime()
        sFilename = ReplaceFormats(sFilename, EmailFileNameConstants.GenericSentOnAsGMT, gmt)
        sFilename = ReplaceFormats(sFilename, EmailFileNameConstants.GenericSentOn, sentOn)
        For Each pair In New Dictionary(Of String, Func(Of String)) From {
            {EmailFileNameConstants.SentOnAsGMTHex, Function() HexDouble(gmt.ToOADate())},
            {EmailFileNameConstants.SentOnAsGMTDbl, Function() gmt.ToOADate().ToString(CultureInfo.InvariantCulture)},
            {EmailFileNameConstants.SentOnAsGMT, Function() gmt.ToString("yyyy-MM-dd HH-mm-ss")},
            {EmailFileNameConstants.SentOnAsHex, Function() HexDouble(sentOn.ToOADate())},
            {EmailFileNameConstants.SentOnAsDbl, Function() sentOn.ToOADate().ToString(CultureInfo.InvariantCulture)},
            {EmailFileNameConstants.SentOnToMillisecond, Function() sentOn.ToString("yyyy-MM-dd HH-mm-ss-fff")},
            {EmailFileNameConstants.SentOn, Function() sentOn.ToString("yyyy-MM-dd HH-mm-ss")}}
            If sFilename.Contains(pair.Key) Then sFilename = sFilename.Replace(pair.Key, pair.Value.Invoke())
        Next
        ' [SentOn_YY-MM-DD_NoTime], [SentOnAsGMT_YYYY MM DD_WithTime] ...
        Return Regex.Replace(sFilename, "\[SentOn(AsGMT)?_(YYYY|YY)([- ])MM\3DD_(NoTime|WithTime)\]",
            Function(m)
                Dim d As Date = If(m.Groups(1).Success, gmt, sentOn)
                Dim sep As String = m.Groups(3).Value
                Dim format As String = m.Groups(2).Value.ToLowerInvariant() & sep & "MM" & sep & "dd"
                If m.Groups(4).Value = "WithTime" Then format &= sep & "HH-mm-ss"
                Return d.ToString(format)
            End Function)
    End Function

    ''' <summary>[SentOn_[format]] and [SentOnAsGMT_[format]]: the date in a .NET date format.</summary>
    Private Shared Function ReplaceFormats(ByVal sFilename As String, ByVal token As String, ByVal value As Date) As String
        Dim start As Integer = sFilename.IndexOf(token, StringComparison.Ordinal)
        While start >= 0
            Dim finish As Integer = sFilename.IndexOf(EmailFileNameConstants.GenericSentOnTerminator, start + token.Length, StringComparison.Ordinal)
            If finish < 0 Then Exit While
            Dim format As String = sFilename.Substring(start + token.Length, finish - start - token.Length)
            sFilename = sFilename.Substring(0, start) & value.ToString(format) & sFilename.Substring(finish + EmailFileNameConstants.GenericSentOnTerminator.Length)
            start = sFilename.IndexOf(token, StringComparison.Ordinal)
        End While
        Return sFilename
    End Function

    ''' <summary>Replaces the [CreationTime...] and [Created_...] placeholders; isUtc converts a MAPI time to local time.</summary>
    Private Shared Function ReplaceCreationTimePlaceholder(ByVal sFilename As String, ByVal creationTime As Date, ByVal isUtc As Boolean) As String
        If isUtc Then creationTime = creationTime.ToLocalTime()
        For Each pair In New Dictionary(Of String, Func(Of String)) From {
            {EmailFileNameConstants.CreationTimeAsDbl, Function() creationTime.ToOADate().ToString(CultureInfo.InvariantCulture)},
            {EmailFileNameConstants.CreationTimeAsHex, Function() HexDouble(creationTime.ToOADate())},
            {EmailFileNameConstants.CreationTimeToMillisecond, Function() creationTime.ToString("yyyy-MM-dd HH-mm-ss-fff")},
            {EmailFileNameConstants.CreatedddmmmyyyNoTime, Function() creationTime.ToString("ddMMMyy", CultureInfo.InvariantCulture)},
            {EmailFileNameConstants.CreatedyyyymmddNoTime, Function() creationTime.ToString("yyyyMMdd")},
            {EmailFileNameConstants.CreationTime, Function() creationTime.ToString("yyyy-MM-dd HH-mm-ss")}}
            If sFilename.Contains(pair.Key) Then sFilename = sFilename.Replace(pair.Key, pair.Value.Invoke())
        Next
        Return sFilename
    End Function

    ''' <summary>
    ''' Replaces the sender placeholders. A draft is being written by the current user, so it is named after them.
    ''' </summary>
    Private Shared Function ReplaceSenderPlaceholder(ByVal sFilename As String, ByVal senderName As String, ByVal currentUserName As String,
                                                     ByVal bIsDraftItem As Boolean, ByVal sentOnBehalfOfName As String) As String
        Dim sender As String = If(bIsDraftItem OrElse String.IsNullOrEmpty(senderName), currentUserName, senderName)
        Dim onBehalfOf As String = If(String.IsNullOrEmpty(sentOnBehalfOfName), sender, sentOnBehalfOfName)
        For Each pair In New Dictionary(Of String, Func(Of String)) From {
            {EmailFileNameConstants.SentOnBehalfOfNameAsHex, Function() StringToHex(onBehalfOf)},
            {EmailFileNameConstants.SentOnBehalfOfName, Function() onBehalfOf},
            {EmailFileNameConstants.SenderNameAsHex, Function() StringToHex(sender)},
            {EmailFileNameConstants.SenderName, Function() sender}}
            If sFilename.Contains(pair.Key) Then sFilename = sFilename.Replace(pair.Key, pair.Value.Invoke())
        Next
        Return sFilename
    End Function

    ''' <summary>Replaces [To], [ToAsHex], [Importance] (Low / Normal / High), [Size] (kilobytes) and [Text_...] (the text itself).</summary>
    Private Shared Function ReplaceVariousPlaceholder(ByVal sFilename As String, ByVal sTo As String, ByVal size As Object, ByVal importance As Object) As String
        Dim importanceText As String = CStr(importance)
        If IsNumeric(importance) Then importanceText = {"Low", "Normal", "High"}(Math.Max(0, Math.Min(2, CInt(importance))))
        Dim kilobytes As String = If(IsNumeric(size), CStr(Math.Ceiling(CDbl(size) / 1024)), CStr(size))
        sFilename = sFilename.Replace(EmailFileNameConstants.ToAsHex, StringToHex(If(sTo, String.Empty))) _
                             .Replace(EmailFileNameConstants.To, If(sTo, String.Empty)) _
                             .Replace(EmailFileNameConstants.Importance, importanceText) _
                             .Replace(EmailFileNameConstants.Size, kilobytes)
        Return Regex.Replace(sFilename, Regex.Escape(EmailFileNameConstants.FixedText) & "([^\]]*)\]", "$1")
    End Function

    ''' <summary>Replaces [Subject], [SubjectAsHex] and [Subject_First_[n]] (the first n characters).</summary>
    Private Shared Function ReplaceSubjectPlaceholder(ByVal sFilename As String, ByVal sSubject As String) As String
        sFilename = Regex.Replace(sFilename, Regex.Escape(EmailFileNameConstants.SubjectFirst) & "_?\[?(\d+)\]?\]",
                                  Function(m) Left(sSubject, CInt(m.Groups(1).Value)))
        Return sFilename.Replace(EmailFileNameConstants.SubjectAsHex, StringToHex(sSubject)).Replace(EmailFileNameConstants.Subject, sSubject)
    End Function

#End Region

#Region "Item properties"

    ''' <summary>
    ''' The SharePoint column values of an Outlook item as &lt;props&gt;&lt;Column&gt;value&lt;/Column&gt;...&lt;/props&gt; (the
    ''' element names are the columns' internal names): subject, people and addresses, times, importance,
    ''' sensitivity, conversation (without filing tags), message ID and attachments. With allowUseDefaultContentType
    ''' the user's default content type for e-mails is added.
    ''' </summary>
    Public Shared Function CreateFormattedOutlookXMLExtra(ByVal oItem As Object, ByVal sCurrentUser As String, ByVal sServer As String,
                                                          ByVal oSettings As LorneLor.RallaVikSettings, ByVal allowUseDefaultContentType As Boolean,
                                                          ByVal filingTags As IList(Of String)) As XmlDocument
        Dim doc As New XmlDocument
        Dim root As XmlNode = doc.AppendChild(doc.CreateElement("props"))
        Dim add = Sub(name As String, value As Object)
                      If value Is Nothing OrElse root.SelectSingleNode(name) IsNot Nothing Then Return
                      root.AppendChild(doc.CreateElement(name)).InnerText = CStr(value)
                  End Sub
        Dim server As RallaVik.DMF.ServiceTypes.Server = Nothing
        Try
            server = DMFUtilities.ServerCollection.Current(sServer)
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning(ex.ToString)
        End Try
        Dim read = Function(getter As Func(Of Object)) As Object
                       Try
                           Return getter()
                       Catch ex As Exception
                           Return Nothing
                       End Try
                   End Function

        add("Title", read(Function() oItem.Subject))
        add("Subject", read(Function() oItem.Subject))
        add("From", read(Function() oItem.SenderName))
        add("To", read(Function() oItem.To))
        add("CC", read(Function() oItem.CC))
        add("BCC", read(Function() oItem.BCC))
        Dim sentOn As Object = read(Function() oItem.SentOn)
        If sentOn IsNot Nothing AndAlso CDate(sentOn).Year < 4501 Then
            add("SentOn", CDate(sentOn).ToString("s"))
            add("Sent_X0020_On", CDate(sentOn).ToString("s"))
        End If
        Dim received As Object = read(Function() oItem.ReceivedTime)
        If received IsNot Nothing Then
            add("ReceivedTime", CDate(received).ToString("s"))
            add("Received_X0020_Time", CDate(received).ToString("s"))
        End If
        Dim created As Object = read(Function() oItem.CreationTime)
        If created IsNot Nothing Then
            add("CreationDate", CDate(created).ToString("s"))
            add("Original_X0020_Created", CDate(created).ToString("s"))
        End If
        add("Original_X0020_Author", read(Function() oItem.SenderName))
        Dim importance As Object = read(Function() oItem.Importance)
        If importance IsNot Nothing Then add("Importance", {"Low", "Normal", "High"}(Math.Max(0, Math.Min(2, CInt(importance)))))
        add("Sensitivity", read(Function() oItem.Sensitivity))
        Dim topic As Object = read(Function() oItem.ConversationTopic)
        If topic IsNot Nothing Then add("ConversationTopic", RemoveFilingTagFromConversationTopic(CStr(topic), filingTags))
        add("ConversationId", read(Function() oItem.ConversationID))

        For Each kind In {"FROM", "TO", "CC", "BCC"}
            add("SMTP_" & kind, GetEmailAddressForEmail(kind, oItem, sServer, oSettings, server))
        Next

        Dim attachments As Object = read(Function() oItem.Attachments)
        If attachments IsNot Nothing AndAlso attachments.Count > 0 Then
            Dim names As New List(Of String)
            For Each attachment As Object In attachments
                names.Add(CStr(attachment.FileName))
            Next
            add("Attach_X0020_Count", names.Count)
            add("Attachment_X0020_Names", String.Join(Environment.NewLine, names))
        End If

        If allowUseDefaultContentType AndAlso Not String.IsNullOrEmpty(DMFUtilities.DMFSettings.Current.DefaultContentType.Value) Then
            add("ContentType", DMFUtilities.DMFSettings.Current.DefaultContentType.Value)
        End If
        Return doc
    End Function

#End Region

End Class
