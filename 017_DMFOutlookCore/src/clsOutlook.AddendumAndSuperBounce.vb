Imports System.IO
Imports LorneLor.CommonFunctions
Imports System.Xml
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.ServiceTypes
Imports DMFUtilities

Partial Public Class clsOutlook

    Public Shared Sub AddAddendum(oThisEmail As Object, sSaveAddress As String, values As IDictionary(Of String, String))
        'Adds an addendum to the end of the email
        'Addendum must match valid HTML tags, especially Anchor tags.
        'Parameters
        ' oThisEmail is the Email to be saved. Sent or received email.
        ' sSaveAddress is the URL of the saved email.
        Dim bAddAddendum As Boolean
        Dim sEmailContent As String = ""
        Try
            ' This runs first so the language strings used later in this method come from the
            ' current thread's setting.
            DMFLanguageCentre.SetLanguageForCurrentThread()

            ' When the setting is off, the email is neither changed nor saved.
            If DMFSettings.Current.EmailAddendums.Value = True Then

                ' MessageClass is compared upper-cased, so any casing of IPM.Note or IPM.Sharing
                ' qualifies. Other item classes are logged and left untouched. oThisEmail is
                ' late-bound, so a missing member raises at run time and lands in the Catch.
                If UCase(oThisEmail.MessageClass) = "IPM.NOTE" _
                OrElse UCase(oThisEmail.MessageClass) = "IPM.SHARING" Then

                    bAddAddendum = True
                Else
                    bAddAddendum = False
                    Trace.WriteError("SamForceSharepointSave_Email" + Environment.NewLine _
                        & Err.Number & Environment.NewLine _
                        + Err.Description & Environment.NewLine _
                        + DMFLanguageCentre.P239_EmailAddendumNotAttempted(getSettings().GetBrandName()) + " MessageClass:" & oThisEmail.messageclass & " Address:" & sSaveAddress)
                End If
            Else
                bAddAddendum = False
            End If

            If bAddAddendum = True Then

                Dim objAddendum
                Dim sAddendum As String

                'Determine how to Add Addendum
                If oThisEmail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then

                    'Adding to end of already existing HTML in Exchange message
                    'Process it
                    Dim sNewEmailContent As String
                    sNewEmailContent = oThisEmail.HTMLBody
                    ' DoEvents lets queued window messages run, so other UI handlers can execute
                    ' between these Outlook calls.
                    System.Windows.Forms.Application.DoEvents()
                    sEmailContent = sNewEmailContent
                    System.Windows.Forms.Application.DoEvents()

                    objAddendum = GetCustomHTMLAddendum(values, sSaveAddress)

                    ' A Nothing or empty custom addendum falls back to the built-in text. A
                    ' non-empty one is used as returned, with no time or brand added.
                    If String.IsNullOrEmpty(objAddendum) Then
                        ' The time uses "dd MMM yyyy HH:mm:ss": a two-digit day, the month
                        ' abbreviation of the current thread culture, and a 24-hour clock. The
                        ' brand comes from the WPF application resources, so
                        ' System.Windows.Application.Current must exist or the exception goes to
                        ' the Catch.
                        sAddendum = "<br>This message has been saved to:<br>" _
                                & "<a href=""" & DMFStringProcessing.HTMLEncode(sSaveAddress) & """>" & DMFStringProcessing.HTMLEncode(sSaveAddress) & "</a><br>" _
                                & " on " & Now.ToString("dd MMM yyyy HH:mm:ss") _
                                & " using " & System.Windows.Application.Current.Resources.Item("_DMF_BrandNameLong").ToString
                        sEmailContent = AddAddendumToHTMLEmailContent(sAddendum, sEmailContent)
                    Else
                        sAddendum = objAddendum
                        sEmailContent = AddAddendumToHTMLEmailContent(sAddendum, sEmailContent)
                        objAddendum = sAddendum
                    End If

                    System.Windows.Forms.Application.DoEvents()

                    oThisEmail.HTMLBody = sEmailContent

                    System.Windows.Forms.Application.DoEvents()


                ElseIf oThisEmail.BodyFormat = Outlook.OlBodyFormat.olFormatPlain Then 'Non-HTML Email

                    'Process it
                    sEmailContent = oThisEmail.Body

                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Application.DoEvents()

                    objAddendum = GetCustomTextAddendum(values, sSaveAddress)


                    If String.IsNullOrEmpty(objAddendum) Then
                        sAddendum = vbNewLine & "This message has been saved to:" & vbNewLine _
                            & DMFStringProcessing.HTMLEncode(sSaveAddress) & vbNewLine _
                            & " on " & Now.ToString("dd MMM yyyy HH:mm:ss") _
                            & " using " & System.Windows.Application.Current.Resources.Item("_DMF_BrandNameLong").ToString
                        sEmailContent = AddAddendumToNonHTMLEmailContent(sAddendum, sEmailContent)
                    Else
                        sAddendum = objAddendum
                        sEmailContent = AddAddendumToNonHTMLEmailContent(sAddendum, sEmailContent)
                        objAddendum = sAddendum
                    End If

                    System.Windows.Forms.Application.DoEvents()

                    oThisEmail.Body = sEmailContent

                    System.Windows.Forms.Application.DoEvents()

                End If

                ' Save runs for any body format once the addendum is allowed, including formats
                ' that neither branch changes.
                oThisEmail.Save()


            End If 'Adding addendum???
        Catch ex As Exception
            Trace.WriteError("Could not add addendum to item. Item type might not allow it.")
        End Try
    End Sub

    ''' <summary>
    ''' sHTML is ByRef and reassigned inside, so the caller's variable changes as well as the return
    ''' value. Because of On Error Resume Next nothing is thrown, and the Err values in the log line
    ''' may come from an earlier statement.
    ''' </summary>
    Public Shared Function AddAddendumToHTMLEmailContent(ByRef sDesiredAddendum As String, ByRef sHTML As String) As String
        'Adds an addendum to the end of an HTML email
        'Parameters
        ' sDesiredAddendum is expected to be html code indicating the message has been saved.
        ' sHTML is expected to be the body of the HTML email.

        On Error Resume Next
        'Addendum must match valid HTML tags, especially Anchor Tags
        'and BODY tags.

        'Insert HTML tags is sHTML does not have BODY tags.
        'Assumes it is HTML at this point.
        If InStr(1, UCase(Trim(Replace(Replace(sHTML, vbNewLine, ""), " ", ""))), "</BODY></HTML>", vbTextCompare) = 0 Then
            ' Both checks compare after spaces and newlines are removed and the text is
            ' upper-cased, so "</body> </html>" on separate lines still counts. Wrapping happens
            ' only when the closing pair appears nowhere. If it appears but not at the very end,
            ' the Else branch logs and the HTML comes back unchanged.
            sHTML = "<HTML><BODY>" & sHTML & "</BODY></HTML>"
        End If

        'sHTML is tested for the presence of a </BODY></HTML>
        'that appears directly at the end of the text. If that is
        'the case then it simply adds the addendum to the end of the
        'message.
        If Right(UCase(Trim(Replace(Replace(sHTML, vbNewLine, ""), " ", ""))), 14) = "</BODY></HTML>" Then
            Dim lngDividerPosition As Integer
            Dim strStandardDivider As String

            'Strip the existing closing HTML/BODY tags from the end of the message

            'First, attempt to cut at the DMF standard dividing line.
            Const sDividerPattern As String = "<br><br>-------------------------------------------------------------------------"
            'The standard divider is put at the beginning of every addendum that may have occurred in the past.
            strStandardDivider = sDividerPattern
            ' Only the first divider is searched for, so everything from it onward is dropped,
            ' including any addendum from an earlier save. Repeated saves therefore leave one
            ' addendum rather than a stack.
            lngDividerPosition = InStr(1, sHTML, strStandardDivider, vbTextCompare)

            'If this is not possible, fall back to the original method of cutting it off at the end of the document.
            If lngDividerPosition = 0 Then
                Dim lngClosingBodyTagPosition As Integer
                ' This cuts at the first closing body tag, so any markup after it is dropped along
                ' with the closing tags. InStr with vbTextCompare ignores case.
                lngClosingBodyTagPosition = InStr(1, sHTML, "</BODY>", vbTextCompare)
                If lngClosingBodyTagPosition = 0 Then
                    lngClosingBodyTagPosition = InStr(1, sHTML, "</body>", vbTextCompare)
                End If
                sHTML = Left(sHTML, lngClosingBodyTagPosition - 1)
            Else
                'Cut at the start of the divider line, where we expect the original text to have ended
                sHTML = Left(sHTML, lngDividerPosition - 1)
            End If

            'Add the new addendum.
            sHTML = sHTML & strStandardDivider & sDesiredAddendum & "</BODY></HTML>" & vbNewLine

            'End of part which adds the desired addendum to the end of the Email

        Else
            'Something has gone wrong. No addendum is added.
            Trace.WriteError("AddAddendumToHTMLEmailContent" + Environment.NewLine _
                & Err.Number & Environment.NewLine _
                + Err.Description & Environment.NewLine _
                + "Incorrectly believed file was HTML. No addendum added.")
        End If

        AddAddendumToHTMLEmailContent = sHTML
        System.Windows.Forms.Application.DoEvents()

    End Function

    ''' <summary>
    ''' On Error Resume Next means no exception leaves this function. The result is False unless the
    ''' successful branch sets True.
    ''' </summary>
    Public Function BulkAttachSuperBounce(oOutlookTemp As Object, ByRef oSettings As LorneLor.RallaVikSettings, ByRef sServer As String, ByRef sSiteURL As String, ByRef sListName As String, ByRef sSaveAddress As String, ByRef sFilename As String, xmlProperties As XmlDocument, server As Server) As Boolean
        'Does a SuperBounce of an attachment
        'Parameters
        '	oOutlookTemp an outlook message container for the attachment
        '	sServer is the name of the server to save to
        '	sSiteURL is the URL of the site to save to
        '	sListName is the name of the list to save to
        '	sSaveAddress is the address to save to
        '	sFilename is the name of the file to save as. NOT the name of the file to be super bounced.

        On Error Resume Next
        Err.Clear()

        Dim sSaveLocation As String

        sSaveLocation = WindowsUtils.TempLocation & "\" & sFilename

        System.Windows.Forms.Application.DoEvents()

        'The object creates a simple, outlook message structure, with one attachment.
        'This is done so that the properties mapping can be reused here.
        'Get the outlook object and create a dummy container for it and an attachment
        '  as an Outlook object.
        'This is a temporary fix so that the properties mapping can be reused here
        Dim oWrapper, oInterior, oExterior
        oWrapper = oOutlookTemp
        oInterior = oWrapper.Parent
        ' Type 0 is a mail item. It is created in the parent's Items collection only to hold the
        ' attachment, so the attachment can be written to disk through it.
        oExterior = oInterior.Items.Add(0)
        oExterior.Subject = "MVTempForAttachmentSave"

        'ThisAttachment would be the User Selected attachment
        oExterior.Attachments.Add(oWrapper)


        ' Outlook collections are 1-based, so index 1 is the single attachment just added.
        oExterior.Attachments(1).SaveAsFile(sSaveLocation)

        oExterior = Nothing

        If Err.Number Then
            MsgBox(oSettings.GetApplicationName & " was unable to upload '" & sSaveLocation & "' to '" & sSaveAddress & "/" & sFilename & "'." & vbNewLine & _
                   "This file may be in use, the folder may have been deleted or renamed, or this file type may be disallowed on this server's SharePoint allowed file types.", MsgBoxStyle.Exclamation, System.Windows.Application.Current.Resources.Item("_DMF_BrandNameLong").ToString)

            Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                & Err.Number & Environment.NewLine _
                + Err.Description & Environment.NewLine _
                + "BounceFile was unable to upload '" & sSaveLocation & "' to '" & sSaveAddress & "'. This file may be in use, the folder may have been deleted or renamed, or this file type may be disallowed on this server's SharePoint allowed file types.")
            BulkAttachSuperBounce = False
            Exit Function
        End If

        System.Windows.Forms.Application.DoEvents()

        Dim fSuperPut As New LorneLor.DMFSuperPut

        fSuperPut.SetSettings(oSettings)
        ' Replace removes every occurrence of sFilename from the address. For "Lib/Mail.msg" with
        ' "Mail.msg" the folder is "Lib/", and a folder name containing the file name is cut as
        ' well.
        Dim fResult As Boolean = fSuperPut.SuperPut(sServer, sSiteURL, sSaveLocation, sListName, xmlProperties, Replace(sSaveAddress, sFilename, ""), sSaveAddress, server)
        ' SuperPut may change the settings, so they are copied back and the caller's ByRef
        ' reference sees the change.
        oSettings = fSuperPut.GetSettings

        System.Windows.Forms.Application.DoEvents()

        ' Cancelled is tested before fResult, so a cancelled put counts as a failure whatever
        ' SuperPut returned.
        If fSuperPut.Cancelled Then
            Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                             & Err.Number & Environment.NewLine _
                             + Err.Description & Environment.NewLine _
                             + "BounceFile was cancelled by the user. '" & sSaveLocation & "' to '" & sSaveAddress & "'. ")
            BulkAttachSuperBounce = False
        ElseIf fResult Then
            BulkAttachSuperBounce = True
            Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                & Err.Number & Environment.NewLine _
                + Err.Description & Environment.NewLine _
                + "Bounce Successful. '" & sSaveLocation & "' to '" & sSaveAddress & "'.")

            Err.Clear()

            ' The temp copy is removed only after a successful upload; after a cancel or failure
            ' it stays in the temp location. Err is cleared around the delete so a delete error is
            ' not picked up by later code.
            If File.Exists(sSaveLocation) Then
                File.Delete(sSaveLocation)
            End If

            Err.Clear()
        Else
            If fSuperPut.ErrorMessage <> "" Then
                Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    + Err.Description & Environment.NewLine _
                    + "BounceFile was unable to upload '" & sSaveLocation & "' to '" & sSaveAddress & "'. " & fSuperPut.ErrorMessage)
            Else
                Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    + Err.Description & Environment.NewLine _
                    + "BounceFile was unable to upload '" & sSaveLocation & "' to '" & sSaveAddress & "'. This file may be in use, the folder may have been deleted or renamed, or this file type may be disallowed on this server's SharePoint allowed file types.")
            End If
            MsgBox(oSettings.GetApplicationName & " was unable to upload '" & sSaveLocation & "' to '" & sSaveAddress & "'." & vbNewLine & _
                   "This file may be in use, the folder may have been deleted or renamed, or this file type may be disallowed on this server's SharePoint allowed file types.", MsgBoxStyle.Exclamation, System.Windows.Application.Current.Resources.Item("_DMF_BrandNameLong").ToString)
            BulkAttachSuperBounce = False
        End If

        fSuperPut = Nothing
    End Function

    Public Function EmailSuperBounce(ByRef oSettings As LorneLor.RallaVikSettings, ByRef sServer As String, ByRef sSiteURL As String, ByRef sListName As String, ByRef sSaveAddress As String, ByRef sFilename As String, ByRef oThisEmail As Object, xmlProperties As XmlDocument, server As Server) As Boolean
        'Does a SuperBounce of an email
        'Parameters
        '	oThisEmail is the Email to be saved. Sent or received email.
        '	sServer is the name of the server to save to
        '	sSiteURL is the URL of the site to save to
        '	sListName is the name of the list to save to
        '	sSaveAddress is the address to save to
        '	sFilename is the name of the file to save as. NOT the name of the file to be super bounced.

        On Error Resume Next

        Dim sSaveLocation As String

        sSaveLocation = String.Concat(WindowsUtils.TempLocation, "\", sFilename)

        System.Windows.Forms.Application.DoEvents()

        ' olMSGUnicode writes a Unicode .msg file to the temp location, and that file is what
        ' SuperPut uploads.
        oThisEmail.SaveAs(sSaveLocation, Outlook.OlSaveAsType.olMSGUnicode)
        If Err.Number Then Exit Function

        System.Windows.Forms.Application.DoEvents()

        Dim fSuperPut As New LorneLor.DMFSuperPut


        fSuperPut.SetSettings(oSettings)
        Dim fResult As Boolean = fSuperPut.SuperPut(sServer, sSiteURL, sSaveLocation, sListName, xmlProperties, Replace(sSaveAddress, sFilename, ""), sSaveAddress, server)
        oSettings = fSuperPut.GetSettings

        System.Windows.Forms.Application.DoEvents()

        If fSuperPut.Cancelled Then
            EmailSuperBounce = False
            Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                & Err.Number & Environment.NewLine _
                & Err.Description & Environment.NewLine _
                & "BounceFile was cancelled by the user. '" & sSaveLocation & "' to '" & sSaveAddress & "'. ")
            ' Unlike the attachment path, the temp copy is removed on cancel as well as on
            ' success. After a failed upload it stays.
            Err.Clear()

            If File.Exists(sSaveLocation) Then
                File.Delete(sSaveLocation)
            End If

            Err.Clear()
        ElseIf fResult Then
            EmailSuperBounce = True
            Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                & Err.Number & Environment.NewLine _
                & Err.Description & Environment.NewLine _
                & "Bounce Successful. '" & sSaveLocation & "' to '" & sSaveAddress & "'.")
            Err.Clear()

            If File.Exists(sSaveLocation) Then
                File.Delete(sSaveLocation)
            End If

            Err.Clear()
        Else
            If fSuperPut.ErrorMessage <> "" Then
                Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    & Err.Description & Environment.NewLine _
                    & "BounceFile was unable to upload '" & sSaveLocation & "' to '" & sSaveAddress & "'. " & fSuperPut.ErrorMessage)
            Else
                Trace.WriteError("EmailSuperBounce" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    & Err.Description & Environment.NewLine _
                    & "BounceFile was unable to upload '" & sSaveLocation & "' to '" & sSaveAddress & "'. This file may be in use, the folder may have been deleted or renamed, or this file type may be disallowed on this server's SharePoint allowed file types.")
            End If
            EmailSuperBounce = False
        End If

        fSuperPut = Nothing

    End Function

    ''' <summary>
    ''' False is returned on any failure. Errors never propagate because of On Error Resume Next.
    ''' </summary>
    Public Function ForceSharepointSave_Email(ByRef oSettings As LorneLor.RallaVikSettings, ByRef sSaveAddress As String, ByRef oThisEmail As Object) As Boolean
        'Force saves an email using SaveAs to the requested sSaveAddress.
        'Doing a SaveAs forces SharePoint to drop any previous check-outs.
        'It also dumps the file from cache.
        'Parameters
        '	oThisEmail is the outlook email to be saved to SharePoint
        '	sSaveAddress is the address to save it to
        On Error Resume Next

        Trace.WriteInformation("ForceSharepointSave_Email" + System.Environment.NewLine _
                & Err.Number & System.Environment.NewLine _
                + Err.Description & System.Environment.NewLine _
                + "START OF FUNCTION")

        System.Windows.Forms.Application.DoEvents()

        Dim iIncrement As Short
        iIncrement = 1

        ' There are up to three attempts, with a pause of 50 after every failure that is not error
        ' 287, including the last one.
        For iIncrement = 1 To 3
            System.Windows.Forms.Application.DoEvents()
            ' Clearing first makes Err.Number reflect only this attempt's SaveAs.
            Err.Clear()
            Trace.WriteError("ForceSharepointSave_Email" + Environment.NewLine _
                & Err.Number & Environment.NewLine _
                & Err.Description & Environment.NewLine _
                & "Attempting to save email to '" & sSaveAddress & "'. Attempt number:" & iIncrement)
            System.Windows.Forms.Application.DoEvents()
            ' The email is saved straight to sSaveAddress; this method makes no temp copy.
            oThisEmail.SaveAs(sSaveAddress, Outlook.OlSaveAsType.olMSGUnicode)
            System.Windows.Forms.Application.DoEvents()
            If Err.Number = 0 Then
                ForceSharepointSave_Email = True
                System.Windows.Forms.Application.DoEvents()
                Trace.WriteInformation("ForceSharepointSave_Email" + System.Environment.NewLine _
                    & Err.Number & System.Environment.NewLine _
                    + Err.Description & System.Environment.NewLine _
                    + "END OF FUNCTION")
                Exit Function
            ElseIf Err.Number = 287 Then 'ENCRYPTION PROBLEM-NEVER RETRY
                Trace.WriteError("ForceSharepointSave_Email" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    & Err.Description)
                Err.Clear()
                Trace.WriteError("ForceSharepointSave_Email" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    & Err.Description & Environment.NewLine _
                    & "EMAIL:" & oThisEmail.Subject & "-->" & DMFLanguageCentre.P238_CantSaveBecauseOfEncryptionProblem())
                ForceSharepointSave_Email = False
                Trace.WriteInformation("ForceSharepointSave_Email" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    + Err.Description & Environment.NewLine _
                    + "END OF FUNCTION")
                Exit Function
            Else
                Trace.WriteError("ForceSharepointSave_Email" + Environment.NewLine _
                    & Err.Number & Environment.NewLine _
                    & Err.Description)
                System.Windows.Forms.Application.DoEvents()
                oWindowsUtils.SystemSleep(50)
                System.Windows.Forms.Application.DoEvents()
            End If
        Next iIncrement
        ' This is reached only when all three attempts failed with errors other than 287.
        Trace.WriteError("ForceSharepointSave_Email" + Environment.NewLine _
            & Err.Number & Environment.NewLine _
            & Err.Description & Environment.NewLine _
            & "SharePoint save unsuccessful. File checked out or permission denied. EMAIL:" & sSaveAddress)
        Err.Clear()
        ForceSharepointSave_Email = False
        System.Windows.Forms.Application.DoEvents()
        Trace.WriteInformation("ForceSharepointSave_Email" + Environment.NewLine _
            & Err.Number & Environment.NewLine _
            + Err.Description & Environment.NewLine _
            + "END OF FUNCTION")
    End Function

End Class
