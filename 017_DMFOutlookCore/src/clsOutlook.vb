Imports Microsoft
Imports RallaVik.DMF
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Runtime.CompilerServices
Imports RallaVik.DMF.FileOperations
Imports Aspose.Email.Mapi
Imports Aspose.Email
Imports System.Linq
Imports Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceProxy

Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.Utilities


<ProgId("clsOutlook_NET.clsOutlook")>
Partial Public Class clsOutlook
    ''' <summary>
    ''' The addendum code finds earlier addenda by this exact text. Changing it stops existing
    ''' bodies from having their addendum replaced.
    ''' </summary>
    Const sAddendumDivider = "-------------------------------------------------------------------------"

    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Byte, ByRef Source As Double, ByVal Length As Integer)

    Private WithEvents lfu As ListFileUploader

    Private Shared oOfficeHelper As New LorneLor.OfficeBasedProcessing
    Private Shared oWindowsUtils As New LorneLor.DMFWindowsUtils()

    ''' <summary>
    ''' Returns the name of the OL App class. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OutlookName() As String
        Dim sName As String

        sName = "Outlook"

        Return sName
    End Function

    ''' <summary>
    ''' Gets SMTP email addresses from an Outlook email object.
    ''' </summary>
    ''' <param name="oThisEmail"></param>
    ''' <param name="fillInEmailAddressFields"></param>
    ''' <returns>Dictionary of smtp addresses from an Outlook object</returns>
    ''' <remarks>
    ''' This method returns a dictionary containing SMTP addresses and information for ease of filing. Although this is currently limited to email objects, the hope is that
    ''' contacts and appointments will be added later.</remarks>
    Private Shared Function GetSmtpAddresses(ByRef oThisEmail As Object, Optional ByVal fillInEmailAddressFields As Boolean = False) As Dictionary(Of String, String)
        Dim oReturn As Dictionary(Of String, String)

        Dim sTempFolder As String = Path.Combine(DMFUtilities.WindowsUtils.TempLocation)
        Dim sMsg As String = String.Empty
        Dim sSender As String = String.Empty
        Dim sTo As String = String.Empty
        Dim htDictionary As New Dictionary(Of String, String)
        htDictionary.Add("SMTP_FROM", String.Empty)
        htDictionary.Add("SMTP_TO", String.Empty)

        Dim sSubject As String = oThisEmail.Subject
        Try

            ' The subject becomes the temp file name, so it is stripped of characters before
            ' building the path.
            sSubject = DMFUtilities.DMFStringProcessing.RemoveInvalidCharacters(oThisEmail.Subject)

            If oThisEmail.class = 45 Then
                sMsg = DMFUtilities.WindowsUtils.TempLocation & "\" & sSubject & ".vcf"
                oThisEmail.SaveAs(sMsg, 6)
            ElseIf oThisEmail.class = 26 Then
                sMsg = DMFUtilities.WindowsUtils.TempLocation & "\" & sSubject & ".ics"
                oThisEmail.SaveAs(sMsg, 8)
            Else
                ' Every class other than the two above is saved as .msg with the same SaveAs
                ' argument.
                If oThisEmail.class = 53 OrElse oThisEmail.class = 54 OrElse oThisEmail.class = 55 OrElse oThisEmail.class = 56 OrElse oThisEmail.class = 57 Then
                    sMsg = DMFUtilities.WindowsUtils.TempLocation & "\" & sSubject & ".msg"
                    oThisEmail.SaveAs(sMsg, 9)
                Else
                    sMsg = DMFUtilities.WindowsUtils.TempLocation & "\" & sSubject & ".msg"
                    oThisEmail.SaveAs(sMsg, 9)
                End If
            End If

            ' Recipients are read from the saved copy through Aspose, not from the Outlook object.
            Dim email As MapiMessage = MapiMessage.Load(sMsg)

            'ignore type, it seems always to be SMTP in this method.
            If Not IsNothing(email) AndAlso
                Not IsNothing(email.SenderEmailAddress) AndAlso
                Not String.IsNullOrEmpty(email.SenderEmailAddress) Then
                Dim PidLidGlobalObjectId As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
                Dim sender As AddressEntry = Nothing
                Dim sSenderAddress As String = String.Empty
                Try
                    ' Reading Sender can throw. It is then treated as absent, and the address
                    ' Aspose read is used instead.
                    If Not IsNothing(oThisEmail.Sender) Then
                        sender = oThisEmail.Sender
                    End If
                Catch ex As System.Exception
                    sender = Nothing
                End Try

                If Not sender Is Nothing Then
                    '0 = ExchangeUser, 5 = ExchangeRemoteUser
                    If sender.AddressEntryUserType = OlAddressEntryUserType.olExchangeUserAddressEntry OrElse
                        sender.AddressEntryUserType = OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                        Dim PAB As ExchangeUser = sender.GetExchangeUser
                        If Not PAB Is Nothing Then
                            sSenderAddress = PAB.PrimarySmtpAddress
                        Else
                            ' Returning Nothing here means the whole method yields no dictionary,
                            ' not just an empty sender, so callers must check for Nothing before
                            ' reading keys.
                            Try
                                If IO.File.Exists(sMsg) Then IO.File.Delete(sMsg)
                            Catch ex As System.Exception
                                DMFUtilities.Trace.WriteWarning(ex.ToString)
                            End Try
                            Return Nothing
                        End If
                    Else
                        'this seems necessary to accommodate GAL/outside contacts entries.
                        Try
                            ' When the property read fails, the fallback is sender.Address, then
                            ' the SMTP address Aspose read from the saved file.
                            sSenderAddress = TryCast(sender.PropertyAccessor.GetProperty(PidLidGlobalObjectId), String)
                        Catch ex As System.Exception
                            If String.IsNullOrEmpty(sender.Address) Then
                                sSenderAddress = email.SenderSmtpAddress
                            Else
                                sSenderAddress = sender.Address
                            End If
                        End Try
                        sSenderAddress = sSenderAddress.ToLower.Trim
                    End If
                Else
                    sSenderAddress = email.SenderEmailAddress
                    sSenderAddress = sSenderAddress.ToLower.Trim
                End If
                htDictionary("SMTP_FROM") = sSenderAddress
            End If

            If fillInEmailAddressFields Then
                Dim TO_COLLECTION As New List(Of String)
                Dim CC_COLLECTION As New List(Of String)
                Dim BCC_COLLECTION As New List(Of String)
                Dim s As Integer = 0

                ' SMTP_CC and SMTP_BCC exist only when fillInEmailAddressFields is True.
                ' SMTP_TO_MULTIPLE exists only when there is at least one TO recipient.
                htDictionary.Add("SMTP_CC", String.Empty)
                htDictionary.Add("SMTP_BCC", String.Empty)

                For Each miItem As MapiRecipient In email.Recipients

                    If miItem.RecipientType = MapiRecipientType.MAPI_TO Then
                        TO_COLLECTION.Add(miItem.EmailAddress)

                        ' Only the first TO recipient goes into SMTP_TO, lowercased and trimmed.
                        ' All TO recipients go into SMTP_TO_MULTIPLE as written.
                        If s = 0 Then
                            sTo = miItem.EmailAddress.ToLower.Trim
                            htDictionary("SMTP_TO") = sTo
                            s += 1
                        End If

                    ElseIf miItem.RecipientType = MapiRecipientType.MAPI_CC Then
                        CC_COLLECTION.Add(miItem.EmailAddress)
                    ElseIf miItem.RecipientType = MapiRecipientType.MAPI_BCC Then
                        BCC_COLLECTION.Add(miItem.EmailAddress)
                    End If
                Next

                'for multiple TO.
                If TO_COLLECTION.Count > 0 Then
                    htDictionary("SMTP_TO_MULTIPLE") = String.Join("; ", TO_COLLECTION.ToArray)
                End If

                If CC_COLLECTION.Count > 0 Then
                    htDictionary("SMTP_CC") = String.Join("; ", CC_COLLECTION.ToArray)
                End If

                If BCC_COLLECTION.Count > 0 Then
                    htDictionary("SMTP_BCC") = String.Join("; ", BCC_COLLECTION.ToArray)
                End If
            Else
                ' Without the full fill-in, SMTP_TO takes the first recipient of any type, not
                ' only TO.
                Dim FirstRecipient As MapiRecipient = email?.Recipients?.FirstOrDefault
                If Not IsNothing(FirstRecipient) Then
                    sTo = FirstRecipient.EmailAddress.ToLower.Trim
                    htDictionary("SMTP_TO") = sTo
                End If
            End If

            ' A failed temp file delete is only a warning, and the addresses already found are
            ' still returned.
            Try
                If IO.File.Exists(sMsg) Then
                    IO.File.Delete(sMsg)
                End If
            Catch ex As System.Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try
        Catch ex As System.Exception
            DMFUtilities.Trace.WriteError(ex.ToString)
        End Try

        oReturn = htDictionary

        Return oReturn
    End Function

    Private Shared Function RemoveFilingTagFromConversationTopic(ByVal conversationTopic As String, ByVal filingTags As IList(Of String))
        ' A null or empty tag list returns the topic unchanged.
        If filingTags Is Nothing OrElse Not filingTags.Any Then Return conversationTopic
        For Each filingTag As String In filingTags
            ' Replace is ordinal and case-sensitive and removes every occurrence. Tags are removed
            ' in list order, so with tags "[A" and "[A1]", the first removal leaves "1]" and the
            ' second no longer matches.
            conversationTopic = conversationTopic.Replace(filingTag, "")
        Next
        Return conversationTopic
    End Function

    ''' <summary>
    ''' Returns the email address for an EXCHANGE class object.
    ''' </summary>
    ''' <param name="sType"></param>
    ''' <param name="oMail"></param>
    ''' <param name="sServer"></param>
    ''' <param name="oSettings"></param>
    ''' <returns>String. E-mail address for emails in the exchange class.
    ''' Mainly used for retrieving addresses when the email is no longer in the user's mailbox.</returns>
    ''' <remarks></remarks>
    Private Shared Function GetEmailAddressForEmail(ByVal sType As String, ByVal oMail As Object, ByVal sServer As String, ByVal oSettings As LorneLor.RallaVikSettings, ByVal server As ServiceTypes.Server) As String
        ' Any failing statement is skipped, so the result can hold only the addresses gathered
        ' before a failure, or stay Nothing.
        On Error Resume Next

        GetEmailAddressForEmail = Nothing

        If sType = "FROM" Then

            If oMail.SenderEmailType = "SMTP" Then
                GetEmailAddressForEmail = oMail.SenderEmailAddress
            Else
                'trace what we know is coming out poorly in all the DMF tracing/logs so far
                DMFUtilities.Trace.WriteInformation("GetEmailAddressForEmail" & Environment.NewLine &
                                Err.Number & Environment.NewLine & Err.Description & Environment.NewLine & "FROM:" & oMail.SenderName & " SERVER:" & sServer & " TYPE:" & oMail.SenderEmailType)
                'exchange user. depending on version of exchange hosted server may use weird addressing.
                'convert using server name to correct addresses.

                GetEmailAddressForEmail = GetExchangeAddressForName(oMail.SenderName, sServer, oSettings, server)

            End If

        End If

        If Not IsNothing(oMail.Recipients) Then

            Dim oRecip As Object

            For Each oRecip In oMail.Recipients
                ' AndAlso binds tighter than OrElse, so each line pairs one sType with one
                ' recipient type. Types 1, 2 and 3 are matched to TO, CC and BCC, and an sType of
                ' FROM matches no recipient.
                If (sType = "TO") AndAlso (oRecip.Type = 1) OrElse
               (sType = "CC") AndAlso (oRecip.Type = 2) OrElse
               (sType = "BCC") AndAlso (oRecip.Type = 3) Then
                    If oRecip.AddressEntry.Type = "SMTP" Then
                        'this is the traditional method.
                        GetEmailAddressForEmail = GetEmailAddressForEmail & oRecip.Address & "; "
                    Else
                        DMFUtilities.Trace.WriteInformation("GetEmailAddressForEmail" & Environment.NewLine &
                                                            Err.Number & Environment.NewLine & Err.Description &
                                                            Environment.NewLine & "TYPE:" & sType &
                                                            " RECIP_NAME:" & oRecip.Name &
                                                            " SERVER:" & sServer & " TYPE:" & oMail.SenderEmailType)
                        'exchange user. depending on version of exchange hosted server may use weird addressing.
                        'convert using server name to correct addresses.

                        GetEmailAddressForEmail = GetEmailAddressForEmail & GetExchangeAddressForName(oRecip.Name, sServer, oSettings, server) & "; "
                    End If
                End If
            Next
        End If

        ' This drops the separator left after the last address, e.g. "a@x; b@y; " becomes "a@x;
        ' b@y".
        If Right(GetEmailAddressForEmail, 2) = "; " Then
            GetEmailAddressForEmail = Left(GetEmailAddressForEmail, Len(GetEmailAddressForEmail) - 2)
        End If

    End Function

    ''' <summary>
    ''' Gets the email address from the DMF server when Outlook fails to return an address for an Exchange user.
    ''' </summary>
    ''' <param name="sUser"></param>
    ''' <param name="sServer"></param>
    ''' <param name="oSettings"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetExchangeAddressForName(ByVal sUser As String, ByVal sServer As String,
                                                        ByVal oSettings As LorneLor.RallaVikSettings, server As Server) As String
        ' If the proxy cannot be built or the call fails, the Return is skipped and the function
        ' yields Nothing.
        On Error Resume Next

        Dim proxy As New DMFServiceClient(sServer, server)
        Return proxy.GetEmailFromExchange(sUser)

    End Function

    ''' <summary>
    ''' Places the non rtf addendum before the traditionally entered email body in a format that will be recognized as an addendum.
    ''' We determine if we have a "real" addendum by looking for ----------------------------------------------------------------------------------
    ''' A real addendum takes the form:
    ''' 
    ''' USER'S BODY TEXT
    ''' 
    '''----------------------------------------------------------------------------------
    ''' 
    ''' ADDENDUM BODY TEXT.
    ''' </summary>
    ''' <returns>Outlook email content with the addendum injected.</returns>
    ''' <remarks></remarks>
    Public Shared Function AddAddendumToNonHTMLEmailContent(ByRef sDesiredAddendum As String,
                                                    ByRef sBody As String) As String

        On Error Resume Next

        Dim iLineStart As Integer

        Const sIndicator As String = vbCrLf & vbCrLf & sAddendumDivider

        ' Only the first divider found counts, and the text comparison ignores case. Everything
        ' from it onward is dropped, so a previous addendum is replaced rather than stacked.
        iLineStart = InStr(1, sBody, sIndicator, CompareMethod.Text)

        If iLineStart = 0 Then
            'EXISTING ADDENDUM NOT PRESENT. Place at the END of the message always.
            sBody = Trim(sBody)
        Else
            sBody = Left(sBody, iLineStart - 1)
        End If

        ' The new addendum follows the divider with no line break, so any leading newline must
        ' come from sDesiredAddendum. Example: "Hi" with addendum "X" becomes "Hi" CRLF CRLF
        ' divider "X" CRLF CRLF.
        sBody = sBody & sIndicator & sDesiredAddendum & vbCrLf & vbCrLf

        Return sBody
    End Function

    ''' <summary>
    ''' Gets the custom addendum from a specified user assembly.
    ''' </summary>
    ''' <param name="values"></param>
    ''' <param name="path">path to file (used to initialize a new MIP instance).</param>
    ''' <returns></returns>
    Public Shared Function GetCustomHTMLAddendum(values As Dictionary(Of String, String), path As String) As String
        Dim sCustomAddendum As String = String.Empty

        Try
            Dim sAssemblyName As String = DMFUtilities.DMFSettings.Current.CustomAddendumAssembly.Value
            If Not String.IsNullOrEmpty(sAssemblyName) Then
                Dim asm As Reflection.Assembly = Reflection.Assembly.LoadWithPartialName(sAssemblyName)

                ' A setting given with an extension, e.g. "Foo.dll", is retried as "Foo". If
                ' neither load succeeds, GetTypes fails into the catch below.
                If IsNothing(asm) Then asm = Reflection.Assembly.LoadWithPartialName(IO.Path.GetFileNameWithoutExtension(sAssemblyName))

                'find the appropriate type inside the assembly.
                Dim addendumType As Type = Nothing
                Dim types As Type() = asm.GetTypes
                ' The type is matched by simple name, ignoring case and namespace, and the first
                ' match is used.
                addendumType = types.FirstOrDefault(Function(x) x.Name.Equals("CustomAddendum", StringComparison.OrdinalIgnoreCase))

                If Not addendumType Is Nothing Then
                    Dim MI As Reflection.MethodInfo = addendumType.GetMethod("GetHTMLAddendum")
                    ' The plug-in type needs a public parameterless constructor, and its method
                    ' must accept (values, path) and return a String.
                    Dim ClassInstance As Object = Activator.CreateInstance(addendumType)
                    sCustomAddendum = DirectCast(MI.Invoke(ClassInstance, New Object() {values, path}), String)
                End If
            End If
        Catch ex As System.Exception
            DMFUtilities.Trace.WriteError("Custom addendum not found. Custom assembly may not confirm to correct standard. " & ex.ToString)
            ' When no assembly is configured or anything fails, the result is an empty string.
            sCustomAddendum = String.Empty
        End Try

        Return sCustomAddendum
    End Function

    ''' <summary>
    ''' Gets the custom text from a specified user assembly.
    ''' </summary>
    ''' <param name="values"></param>
    ''' <param name="path">path to file (used to initialize a new MIP instance).</param>
    ''' <returns>Returns a string containing the text for non-html emails. If not found then returns nothing.</returns>
    Public Shared Function GetCustomTextAddendum(values As Dictionary(Of String, String), path As String) As String
        Dim sCustomAddendum As String = String.Empty

        Try
            Dim sAssemblyName As String = DMFUtilities.DMFSettings.Current.CustomAddendumAssembly.Value
            If Not String.IsNullOrEmpty(sAssemblyName) Then
                Dim asm As Reflection.Assembly = Reflection.Assembly.LoadWithPartialName(sAssemblyName)

                If IsNothing(asm) Then asm = Reflection.Assembly.LoadWithPartialName(IO.Path.GetFileNameWithoutExtension(sAssemblyName))

                'find the appropriate type inside the assembly.
                Dim addendumType As Type = Nothing
                Dim types As Type() = asm.GetTypes
                addendumType = types.FirstOrDefault(Function(x) x.Name.Equals("CustomAddendum", StringComparison.OrdinalIgnoreCase))

                If Not addendumType Is Nothing Then
                    ' This uses the same lookup as the HTML version, but calls GetTextAddendum.
                    Dim MI As Reflection.MethodInfo = addendumType.GetMethod("GetTextAddendum")
                    Dim ClassInstance As Object = Activator.CreateInstance(addendumType)
                    sCustomAddendum = DirectCast(MI.Invoke(ClassInstance, New Object() {values, path}), String)
                End If
            End If
        Catch ex As System.Exception
            DMFUtilities.Trace.WriteError("Custom addendum not found. Custom assembly may not confirm to correct standard. " & ex.ToString)
            sCustomAddendum = String.Empty
        End Try

        Return sCustomAddendum
    End Function
End Class
