' Opens Word, Excel and PowerPoint files from server URLs through Office automation, and saves an
' open Office document back to a server list through an uploader. Each nested class has two
' OpenFile overloads. The outer one gets the application object and brings its window forward. The
' inner one asks about templates, decides on a checkout, opens through a read-only-aware helper,
' retries read-only on some failures, marks writable documents as changed and records the file as
' recent. BounceFileAsync saves the document into temp folders, gathers metadata and queues the
' copy for upload. The uploadCompleted handler it registers closes that document and reopens
' either the local copy or the uploaded server copy. The instance fields carry the document,
' application and temp paths from BounceFileAsync to that handler.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml
Imports RallaVik.DMF
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.Types
Imports rallavik.office.utilities

''' <summary>
''' Shared helpers used by all three nested classes: template detection and prompt, the checkout
''' decision, checkout and discard calls, property parsing and recent-file recording.
''' </summary>
Public Class OfficeFileHelper

    ''' <summary>
    ''' Tests for a case-insensitive .html or .htm suffix, so "Page.HTM" gives True; a null, empty
    ''' or whitespace path gives False. The path is ByRef but never assigned, so the caller's
    ''' variable is unchanged.
    ''' </summary>
    Private Shared Function IsHTMLType(ByRef path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then
            Return False
        End If
        Return path.EndsWith(".html", StringComparison.OrdinalIgnoreCase) OrElse path.EndsWith(".htm", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns (False, False) with no dialog when the URL is not an Excel, Word or PowerPoint
    ''' template type. For a template it asks a Yes/No question built from the leaf file name and
    ''' returns verified True. isOfficeTemplate is True only when the user answers Yes. Callers use
    ''' that flag to create a new document from the template, so No makes them open the template
    ''' file itself like any other file.
    ''' </summary>
    Private Shared Function VerifyOfficeDocumentTemplateHandling(fileUrl As String) As (verified As Boolean, isOfficeTemplate As Boolean)
        Dim isOfficeTemplate = DMFUtilities.FileHelper.IsExcelTemplateType(fileUrl) OrElse DMFUtilities.FileHelper.IsWordTemplateType(fileUrl) OrElse DMFUtilities.FileHelper.IsPowerPointTemplateType(fileUrl)

        If Not isOfficeTemplate Then
            Return (False, False)
        End If

        Dim fileName As String = DMFUtilities.UrlUtility.GetLeafName(fileUrl)
        ' The message uses the lower-cased workbook wording for all three applications.
        Dim message As String = DMFUtilities.DMFLanguageCentre.P172_FileIsTemplateSoCreatedNewQuestion(fileName, DMFUtilities.DMFLanguageCentre.P277_Workbook.ToLower())
        ' The caption comes from the WPF application resources; without Application.Current or
        ' with that key missing, this line throws.
        Dim caption As String = System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString()

        Dim result As MsgBoxResult = MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, caption)
        Return (True, result = MsgBoxResult.Yes)
    End Function

    ''' <summary>
    ''' Checkout is wanted only when all four tests pass: auto-checkout is not disabled for the file
    ''' type, the open is not read-only, the application name is Word, Excel or PowerPoint in any
    ''' case, and the file is not HTML. For example ("excel", "report.htm", False) passes the first
    ''' three tests and returns False at the HTML test.
    ''' </summary>
    Private Shared Function ShouldOfficeFileBeCheckedOut(appName As String, fileUrl As String, openAsReadonly As Boolean) As Boolean
        If DMFUtilities.FileHelper.IsAutoCheckOutDisabledForFileType(fileUrl) Then Return False
        If openAsReadonly Then Return False

        ' The empty Case for the three names falls through to the HTML test. A null appName makes
        ' the expression Nothing, which matches none of the strings and reaches Case Else.
        Select Case appName?.ToUpperInvariant()
            Case "WORD", "EXCEL", "POWERPOINT"
            Case Else
                Return False
        End Select

        If IsHTMLType(fileUrl) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Attempts to checkout the given file by first creating a <see cref="DMFServiceClient"/> for the given webUrl
    ''' </summary>
    ''' <param name="webUrl"></param>
    ''' <param name="fileUrl"></param>
    ''' <returns>Boolean value indicating success.</returns>
    Public Shared Function TryCheckOut(webUrl As String, ByRef fileUrl As String) As Boolean
        ' Resolves the server entry for webUrl, builds a service client for it and asks for a
        ' checkout. Success is judged by the reply text alone: any reply containing "check" in any
        ' case counts, so "Checked out" gives True and an empty reply gives False. Any exception,
        ' including one from a null reply, is logged and gives False. fileUrl is ByRef but never
        ' reassigned.
        Try
            Dim server = DMFUtilities.ServerCollection.Current(webUrl)

            Dim webServiceClient = New ServiceProxy.DMFServiceClient(webUrl, server)
            Dim result As String = webServiceClient.CheckOut(fileUrl, String.Empty, webUrl)
            Return result.IndexOf("check", StringComparison.OrdinalIgnoreCase) >= 0
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Executes discard checkout via the WCF local service.
    ''' </summary>
    ''' <param name="webUrl"></param>
    ''' <param name="fileUrl"></param>
    ''' <param name="isCheckedOutToSomeoneElse"></param>
    Private Shared Sub DiscardAutomatedCheckout(webUrl As String,
                                            fileUrl As String,
                                            isCheckedOutToSomeoneElse As Boolean)
        ' Discards only when the Word auto-checkout setting is on and the file is not checked out
        ' to someone else. The Excel and PowerPoint open paths also call this method, so that same
        ' Word setting governs their discards.
        If DMFUtilities.DMFSettings.Current.AutoCheckOutWordDocumentsOnOpen.Value AndAlso isCheckedOutToSomeoneElse = False Then
            TryDiscardCheckOut(webUrl, fileUrl)
        End If
    End Sub

    ''' <summary>
    '''  Attempts to discard the incorrect checkout by first creating a <see cref="DMFServiceClient"/> for the given webUrl
    ''' </summary>
    ''' <param name="webUrl"></param>
    ''' <param name="fileUrl"></param>
    ''' <returns>Boolean value indicating success.</returns>
    Public Shared Function TryDiscardCheckOut(webUrl As String, fileUrl As String) As Boolean
        ' Returns False when the call throws. The value otherwise comes from the local service.
        Try
            Dim logInfo As Boolean

            ' The lambda writes the service reply into the captured logInfo. If RunOnChannel never
            ' invokes it, logInfo keeps its default of False.
            ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) logInfo = proxy.DiscardCheckout(webUrl, fileUrl))
            Return logInfo
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a case-insensitive dictionary from the given node.
    ''' </summary>
    Public Shared Function ParseProperties(standardProperties As XmlNode) As Dictionary(Of String, String)
        Dim properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The relative XPath matches only direct child elements named docprops of the given node,
        ' and each one supplies one entry. A missing name or value attribute throws
        ' NullReferenceException. Because keys ignore case, "Title" and "title" count as the same
        ' key, and the second one makes Dictionary.Add throw.
        For Each standardProperty As XmlNode In standardProperties.SelectNodes("docprops")
            Dim propertyName = standardProperty.Attributes("name").Value
            Dim propertyValue = standardProperty.Attributes("value").Value
            properties.Add(propertyName, propertyValue)
        Next
        Return properties
    End Function

    ''' <summary>
    ''' Returns whether the caller may open the file, and the read-only flag to open it with. A new
    ''' document from a template skips checkout and opens writable. If no checkout is wanted, the
    ''' caller's flag passes through unchanged. A successful checkout also passes it through; it is
    ''' always False there, because ShouldOfficeFileBeCheckedOut rejects read-only opens. A failed
    ''' checkout asks whether to open read-only: Yes gives (True, True) and No gives (False, True).
    ''' </summary>
    Private Shared Function EnsureCheckoutForOfficeApp(fileUrl As String,
                                                webUrl As String,
                                                openAsReadOnly As Boolean,
                                                createNewFromTemplate As Boolean,
                                                appName As String) As (verified As Boolean, openAsReadOnly As Boolean)
        If createNewFromTemplate Then
            Return (True, False)
        End If

        If Not ShouldOfficeFileBeCheckedOut(appName, fileUrl, openAsReadOnly) Then
            Return (True, openAsReadOnly)
        End If

        If TryCheckOut(webUrl, fileUrl) Then
            Return (True, openAsReadOnly)
        End If

        ' The lock question uses the full file URL, not the leaf name used by the template prompt.
        Dim result As MsgBoxResult = MsgBox(DMFUtilities.DMFLanguageCentre.P173_FileIsLockedSoOpenReadOnlyQuestion(fileUrl),
            MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
            System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString())
        If result = MsgBoxResult.Yes Then
            Return (True, True)
        End If

        'Prevent open
        Return (False, True)
    End Function

    ''' <summary>
    ''' Stamps a recent-file item with the local time Now and hands it to the local service. Any
    ''' failure is logged and swallowed, so recording a recent file never changes the result of an
    ''' open.
    ''' </summary>
    Public Shared Sub SaveFileToRecentFiles(webUrl As String, fileUrl As String, listId As String, accessType As Types.AccessTypes)
        Try
            Dim recentFile = New RecentFileItem(fileUrl, accessType, webUrl, listId, Now)
            ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) proxy.AddRecentFile(recentFile))
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Word object to call by DMFWebServices when checking in a Microsoft Word document from SharePoint. Communicates with the object model of
    ''' Word to save the document in order to pass it back to SharePoint library. 
    ''' </summary>
    <ProgId("clsWord_NET.clsWord")>
    Public Class Word

        ''' <summary>
        ''' Compared with each property's Type in getStandardProperties, so that only string-typed
        ''' values are read into propValue.
        ''' </summary>
        Private Const msoPropertyTypeString = 4

        ''' <summary>
        ''' These four fields are set by BounceFileAsync and read later by ReopenLocal and
        ''' uploadCompleted, so they describe the latest bounce on this instance.
        ''' </summary>
        Private _currentApp As Object
        Private _currentDoc As Object
        ''' <summary>
        ''' _localFileName is the copy in the temp root that is uploaded and reopened if the upload
        ''' fails; _tempLocalFileName is the SaveAs target inside temp\Upload.
        ''' </summary>
        Private _localFileName As String
        Private _tempLocalFileName As String

        ''' <summary>
        ''' Prefers the active document's folder. Otherwise it uses the attached template's folder,
        ''' cutting a trailing "/Forms" (six characters), so "site/Lib/Forms" becomes "site/Lib". If
        ''' both are empty, the existing setting is kept.
        ''' </summary>
        Sub SetDefaultSaveLocation(settings As RallaVikSettings, app As Object)
            If app.ActiveDocument.Path <> "" Then
                settings.sDefaultSaveLocation = app.ActiveDocument.Path
            ElseIf app.ActiveDocument.AttachedTemplate.path <> "" Then
                If app.ActiveDocument.AttachedTemplate.path.ToString.EndsWith("/Forms") Then
                    settings.sDefaultSaveLocation = app.ActiveDocument.AttachedTemplate.path.ToString.Substring(0, app.ActiveDocument.AttachedTemplate.path.ToString.Length - 6)
                Else
                    settings.sDefaultSaveLocation = app.ActiveDocument.AttachedTemplate.path
                End If
            End If
            ' Only values that start with "http" in any case survive, and they are URL-decoded, so
            ' "%20" becomes a space. Local paths such as "C:\Docs", and any value shorter than
            ' four characters, are replaced by the last list from the registry interface.
            If settings.sDefaultSaveLocation.Length >= 4 Then
                If settings.sDefaultSaveLocation.Substring(0, 4).ToLower = "http" Then
                    settings.sDefaultSaveLocation = System.Web.HttpUtility.UrlDecode(settings.sDefaultSaveLocation)
                Else
                    settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
                End If
            Else
                settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
            End If
        End Sub

        ''' <summary>
        ''' Opens the file and reconciles the requested mode with the mode Word actually used. A
        ''' read-only request for a file not checked out to someone else goes straight to
        ''' OpenWordDocumentReadOnly. Otherwise the file opens in the given app; a Nothing result is
        ''' logged and returned as Nothing.
        ''' </summary>
        Private Shared Function DocumentOpen(app As Microsoft.Office.Interop.Word.Application, webUrl As String, fileUrl As String, openAsReadOnly As Boolean, isCheckedOutToSomeoneElse As Boolean) As Microsoft.Office.Interop.Word.Document
            Try
                If openAsReadOnly = True AndAlso Not isCheckedOutToSomeoneElse Then
                    Return DMFUtilities.FileHelper.OpenWordDocumentReadOnly(fileUrl)
                End If

                Dim localDoc As Microsoft.Office.Interop.Word.Document = DMFUtilities.FileHelper.OpenWordDocumentWithApp(app, fileUrl, openAsReadOnly)
                If localDoc Is Nothing Then
                    DMFUtilities.Trace.WriteWarning("Invalid Document")
                    Return Nothing
                End If

                Dim docReadOnly As Boolean = localDoc.ReadOnly

                ' A matching ReadOnly state returns at once. Either mismatch leads to a discard of
                ' the automated checkout.
                If docReadOnly = openAsReadOnly Then
                    DMFUtilities.Trace.WriteInformation("Document opened as expected")
                    Return localDoc
                End If

                ' Read-only was requested but the document is writable: it is closed, the checkout
                ' is discarded and the file is reopened read-only. The other case (request False,
                ' ReadOnly True, for example read-only recommended) keeps the open document and
                ' only discards the checkout.
                If docReadOnly = False Then
                    DMFUtilities.Trace.WriteInformation("Document did not open in readonly mode as expected")
                    localDoc.Close()
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenWordDocumentReadOnly(fileUrl)
                Else
                    DMFUtilities.Trace.WriteInformation("Document opened as ReadOnlyRecommended or Readonly unexpectedly.")
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return localDoc
                End If
            Catch ex As Exception
                'If RPC_E_CALL_REJECTED then try open read-only
                If ex.Message.Contains("RPC_E_CALL_REJECTED") Then
                    ' Call-rejected errors are found by their message text. Answering No logs and
                    ' rethrows the original exception. Answering Yes discards the automated
                    ' checkout and reopens read-only in the same app, and any failure of that
                    ' retry propagates to the caller.
                    Dim alternative As Object = MsgBox(DMFUtilities.DMFLanguageCentre.P173_FileIsLockedSoOpenReadOnlyQuestion(fileUrl), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
                    If alternative <> MsgBoxResult.Yes Then
                        DMFUtilities.Trace.WriteError(ex)
                        Throw
                    End If
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenWordDocumentWithApp(app, fileUrl, True)
                Else
                    DMFUtilities.Trace.WriteError(ex)
                    Throw
                End If
            End Try
        End Function

        ''' <summary>
        ''' Gets or starts Word and passes it ByRef. If the inner overload switches to the
        ''' document's own Word instance, the foreground call acts on that instance. Returns the
        ''' inner result: empty on success or when the user stops the open, otherwise a message to
        ''' show.
        ''' </summary>
        Public Shared Function OpenFile(fileUrl As String, webUrl As String, listId As String, openAsReadonly As Boolean, isCheckedOutToSomeoneElse As Boolean) As String
            Dim app = DMFUtilities.FileHelper.EnsureWordApplicationObject()
            Dim result As String = OpenFile(fileUrl, webUrl, listId, openAsReadonly, isCheckedOutToSomeoneElse, app)
            'Must be done at top level to preserve activation from stacking
            If app IsNot Nothing Then
                DMFUtilities.FileHelper.SetOpenedWordWindowToForeground(app)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The order of steps matters. First the template question, then the checkout decision,
        ''' which may switch to read-only or stop the open. Then activation and the optional
        ''' AutoExec run, then the open itself with one read-only retry. After that the application
        ''' instance is reconciled, the window is maximized, prompting conditions are set for
        ''' writable opens, and the file is recorded in Word's recent list and with the local
        ''' service. Any exception not handled on the way returns the unable-to-open message instead
        ''' of throwing.
        ''' </summary>
        Public Shared Function OpenFile(fileUrl As String, webUrl As String, listId As String, openAsReadonly As Boolean, isCheckedOutToSomeoneElse As Boolean, ByRef app As Microsoft.Office.Interop.Word.Application) As String
            Try
                Dim templateResult As (Verified As Boolean, IsOfficeTemplate As Boolean) = VerifyOfficeDocumentTemplateHandling(fileUrl)

                ' NameOf(Word) yields "Word", which ShouldOfficeFileBeCheckedOut upper-cases to
                ' WORD.
                Dim verifyCheckoutResult = EnsureCheckoutForOfficeApp(fileUrl, webUrl, openAsReadonly, templateResult.IsOfficeTemplate, NameOf(Word))
                ' When the user declines the read-only question, the result is empty, the same as
                ' success, so the caller shows no error.
                If verifyCheckoutResult.verified = False Then
                    Return String.Empty
                End If

                ' After a failed checkout answered Yes, this turns a writable request into
                ' read-only, and the adjusted flag is used from here on.
                openAsReadonly = verifyCheckoutResult.openAsReadonly

                'Must be visible and active for Document.Open to be allowed (FxCop)
                TryActivateApp(app)

                ' Runs after activation and before the document opens.
                TryRunAutoExec(app)

                Dim localDoc As Microsoft.Office.Interop.Word.Document
                Try
                    If templateResult.isOfficeTemplate Then
                        ' Adds a new document based on the template instead of opening the
                        ' template file itself.
                        localDoc = app.Documents.Add(fileUrl, False, Microsoft.Office.Interop.Word.WdNewDocumentType.wdNewBlankDocument)
                    Else
                        'open it
                        localDoc = DocumentOpen(app, webUrl, fileUrl, openAsReadonly, isCheckedOutToSomeoneElse)
                    End If
                Catch ex As Exception
                    DMFUtilities.Trace.WriteError($"Exception attempting to open document {ex}")
                    ' HandleOpenFileError chooses between giving up with a message and retrying.
                    ' An empty result falls through to a forced read-only DocumentOpen, and
                    ' exceptions from that retry reach the outer Catch.
                    Dim handleError As Object = HandleOpenFileError(ex, app, fileUrl, openAsReadonly)
                    If Not String.IsNullOrEmpty(handleError) Then
                        Return handleError
                    End If

                    'might be a "Macros in this document are disabled" - try again open as read-only
                    localDoc = DocumentOpen(app, webUrl, fileUrl, True, isCheckedOutToSomeoneElse)
                End Try

                ' Some open paths return Nothing even though Word opened the file, so the active
                ' document stands in.
                localDoc = If(localDoc, app.ActiveDocument)

                If localDoc Is Nothing Then
                    DMFUtilities.Trace.WriteWarning("Document is nothing. Document may be opened but not returned. Cannot set checkout contidtions.")
                    Return String.Empty
                End If

                ' May replace app through ByRef with the document's own application, so the window
                ' calls below and the caller's foreground step act on the instance that holds the
                ' document.
                VerifyDocumentAppMatchesReferenceApp(localDoc, app)

                Try
                    ' Maximizing and activating are best-effort. A failure here is logged as a
                    ' warning and the open still succeeds.
                    app.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                    app.Activate()
                Catch ex As Exception
                    DMFUtilities.Trace.WriteWarning(ex.ToString())
                End Try

                'verify check in prompt
                If Not openAsReadonly Then
                    EnsureCheckInPromptingConditions(localDoc)
                End If

                ' Adds the document to Word's own recent list; the next line records it separately
                ' with the local service.
                EnsureRecentDocument(localDoc)

                ' accessType is passed as Nothing.
                OfficeFileHelper.SaveFileToRecentFiles(webUrl, fileUrl, listId, Nothing)

                ' send back an empty string on success
                Return String.Empty
            Catch ex As Exception
                ' send back an error message
                DMFUtilities.Trace.WriteError(ex)
                Return DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileUrl)
            End Try
        End Function

        ''' <summary>
        ''' When the document belongs to a different Word instance than app, the reference instance
        ''' is quit and released only if it holds no documents, so an empty extra instance is not
        ''' left running. app is then pointed at the document's instance. A failure is logged, and
        ''' app keeps whatever value it had at that point.
        ''' </summary>
        Private Shared Sub VerifyDocumentAppMatchesReferenceApp(document As Microsoft.Office.Interop.Word.Document, ByRef app As Microsoft.Office.Interop.Word.Application)
            Try
                If Not app.Equals(document.Application) Then
                    If app.Documents Is Nothing OrElse app.Documents.Count <= 0 Then
                        app.Quit()
                        Marshal.ReleaseComObject(app)
                    End If
                    app = document.Application
                End If
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Runs a macro named AutoExec only when the RunWordAutoExecMacrosOnOpen setting is on. A
        ''' missing macro, or any other failure, is logged at information level and ignored.
        ''' </summary>
        Private Shared Sub TryRunAutoExec(app As Microsoft.Office.Interop.Word.Application)
            If DMFUtilities.DMFSettings.Current.RunWordAutoExecMacrosOnOpen.Value Then
                Try
                    app.Run("AutoExec")
                Catch ex As Exception
                    DMFUtilities.Trace.WriteInformation($"Exception calling 'AutoExec' in file open action: {ex.Message}")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' A failure to show or activate Word is logged as an error and not rethrown, so the open
        ''' is still attempted.
        ''' </summary>
        Private Shared Sub TryActivateApp(app As Microsoft.Office.Interop.Word.Application)
            Try
                app.Visible = True
                app.Activate()
            Catch ex As System.Exception
                DMFUtilities.Trace.WriteError($"Failed to Activate Word application. {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Ensures Open File completion conditions are satisfied in specific error cases.
        ''' </summary>
        ''' <param name="ex">The exception to detect</param>
        ''' <param name="fileUrl">The file path</param>
        ''' <param name="app">The Word application object</param>
        ''' <param name="openAsReadOnly">Indicates if file is being openned as readonly</param>
        ''' <returns>An error message if file open is unhandled, string.Empty if file open completion should be permitted.</returns>
        Private Shared Function HandleOpenFileError(ex As Exception, app As Microsoft.Office.Interop.Word.Application, fileUrl As String, openAsReadOnly As Boolean) As String
            ' Maps the exception's HResult to an outcome. 9105 returns the too-long message, with
            ' 255 filled into its format. Any code other than 4198 returns the unable-to-open text
            ' for the leaf name, followed by the exception message. For 4198, a read-only open
            ' gets that same message, while a writable open gets empty so the caller retries
            ' read-only; for example 4198 with openAsReadOnly False yields empty.
            If ex.HResult = 9105 Then
                'File too long
                Return String.Format(System.Windows.Application.Current.Resources("_DMF_OfficeFileTooLong").ToString(), 255)
            End If

            If ex.HResult = 9105 AndAlso
                app.ActiveWindow IsNot Nothing Then
                'No Macros exception
                app.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                Return String.Empty
            End If

            ' The leaf name, not the full URL, is used in the messages below.
            Dim fileName As String = DMFUtilities.UrlUtility.GetLeafName(fileUrl)
            If ex.HResult <> 4198 Then
                Return $"{DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileName)}{vbCrLf}{ex.Message}"
            End If

            If openAsReadOnly = True Then
                Return $"{DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileName)}{vbCrLf}{ex.Message}"
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Adds the document to Word's RecentFiles only when no existing entry matches it.
        ''' </summary>
        Private Shared Sub EnsureRecentDocument(document As Microsoft.Office.Interop.Word.Document)

            Try
                Dim documentPath As String = document?.FullName

                ' Without a FullName there is nothing to compare, so the list is left unchanged.
                If String.IsNullOrWhiteSpace(documentPath) Then
                    'path unavailable
                    Return
                End If

                Dim recentFiles = document.Application?.RecentFiles

                If recentFiles Is Nothing Then
                    'No recent file collection - do not add/cannot eval
                    Return
                End If

                ' The collection is indexed from 1. Each entry's path loses trailing slashes and
                ' its name loses slashes at both ends before they are joined with "/". For
                ' example, path "site/Lib/" and name "a.docx" give "site/Lib/a.docx", which is
                ' then compared with FullName ignoring case.
                For i As Integer = 1 To recentFiles.Count
                    Dim recentFile = recentFiles.Item(i)

                    If recentFile Is Nothing Then
                        Continue For
                    End If

                    Dim recentFilePath = recentFile.Path?.TrimEnd("/"c)
                    Dim recentFileName = recentFile.Name?.Trim("/"c)
                    If String.IsNullOrWhiteSpace(recentFilePath) OrElse String.IsNullOrWhiteSpace(recentFileName) Then
                        'values unavailable - check next
                        Continue For
                    End If

                    'combine
                    Dim path = $"{recentFilePath}/{recentFileName}"

                    'compare
                    If documentPath.Equals(path, StringComparison.OrdinalIgnoreCase) Then
                        'path found 
                        Return
                    End If
                Next

                'path not found - add
                recentFiles.Add(document)
            Catch ex As Exception
                ' Any failure while reading or adding is logged as a warning and leaves the list
                ' as it was.
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try

        End Sub

        ''' <summary>
        ''' Acts only when the Word auto-checkout setting is on and the document exists and is
        ''' writable. It then sets Saved to False, so Word treats the document as changed and asks
        ''' about saving when it is closed.
        ''' </summary>
        Shared Sub EnsureCheckInPromptingConditions(document As Microsoft.Office.Interop.Word.Document)
            Try
                If Not DMFUtilities.DMFSettings.Current.AutoCheckOutWordDocumentsOnOpen.Value Then
                    'setting false, do not change prompting conditions
                    Return
                End If

                If document Is Nothing Then
                    'object unavailable
                    Return
                End If

                If document.ReadOnly Then
                    'read only - not valid conditions
                    Return
                End If

                document.Saved = False

            Catch ex As Exception
                ' The log entry records the setting's value next to the exception.
                DMFUtilities.Trace.WriteError($"AutoCheckOutWordDocumentsOnOpen:{DMFUtilities.DMFSettings.Current.AutoCheckOutWordDocumentsOnOpen.Value} Exception: {ex}")
            End Try
        End Sub

        ''' <summary>
        ''' Reopens the temp-root copy written by BounceFileAsync, writable and without conversion
        ''' prompts. It needs _currentApp and _localFileName from an earlier bounce on this
        ''' instance.
        ''' </summary>
        Sub ReopenLocal()
            _currentApp.Documents.Open(FileName:=_localFileName, ReadOnly:=False, ConfirmConversions:=False)
        End Sub

        ''' <summary>
        ''' Builds an XmlDocument with a props root. The root holds one element each for the
        ''' creation dates, modified date, author and filename, a currenttitle attribute, and a
        ''' docprops element. docprops gets one prop child, with name and value attributes, for each
        ''' custom property and then each built-in property of the application's active document.
        ''' All reads are late-bound, so the members are resolved at run time on whatever object is
        ''' passed.
        ''' </summary>
        Function getStandardProperties(ByVal oApplication As Object, ByVal fileName As String) As XmlNode

            Dim m_oDoc As New XmlDocument
            Dim m_oRoot As XmlElement
            m_oRoot = m_oDoc.CreateElement("props")
            m_oDoc.AppendChild(m_oRoot)

            Dim oNode As XmlNode
            Dim oNodeProp As XmlNode
            Dim oNodeAttribute As XmlNode
            Dim oNodeAttribute2 As XmlNode

            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "FIRST_X0020_CREATED", "")
            Try
                ' The creation date is tagged as local time and written as a round-trip ISO 8601
                ' string. If that conversion throws, for example for a value that is not a date,
                ' the raw value's ToString is used instead, and a failure there propagates.
                oNode.InnerText = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(DateTime.SpecifyKind(oApplication.activedocument.builtindocumentproperties("Creation Date").Value, System.DateTimeKind.Local))
            Catch ex As Exception
                oNode.InnerText = oApplication.activedocument.builtindocumentproperties("Creation Date").value.ToString
            End Try
            m_oRoot.AppendChild(oNode)

            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_CREATED", "")
            ' Both ORIGINAL date elements are derived from the document's FullName through
            ' FileUtils, so they describe the file at that path when this runs.
            oNode.InnerText = FileUtils.GetFileCreated(oApplication.activedocument.FullName)
            m_oRoot.AppendChild(oNode)

            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_MODIFIED", "")
            oNode.InnerText = FileUtils.GetFileModified(oApplication.activedocument.FullName)
            m_oRoot.AppendChild(oNode)

            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_AUTHOR", "")
            ' Author is written only when it has a value; otherwise the element stays empty but is
            ' still appended.
            If Not IsNothing(oApplication.activedocument.builtindocumentproperties("Author").value) Then
                oNode.InnerText = oApplication.activedocument.builtindocumentproperties("Author").value.ToString
            End If
            m_oRoot.AppendChild(oNode)

            'set fileName
            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_FILENAME", "")
            oNode.InnerText = fileName
            m_oRoot.AppendChild(oNode)

            ' set the Word default save for a document based on an existing document.
            Dim trimmed As String = ""
            ' The title is trimmed and cut to at most 255 characters. A missing or empty title
            ' falls back to GetOfficeFileNameFormat applied to the document name and its built-in
            ' properties.
            If Not IsNothing(oApplication.activedocument.builtindocumentproperties("Title").value) Then
                trimmed = Left(Trim(oApplication.activedocument.builtindocumentproperties("Title").value.ToString), 255)
            End If
            If trimmed = "" Then
                trimmed = OfficeBasedProcessing.GetOfficeFileNameFormat(oApplication.ActiveDocument.Name, oApplication.ActiveDocument.BuiltInDocumentProperties)
            End If
            m_oRoot.SetAttribute("currenttitle", trimmed)

            Dim license As New Aspose.Words.License()
            ' Loads an Aspose.Words license from a stream embedded in the executing assembly.
            ' Nothing in the XML built by this method depends on it.
            license.SetLicense(Assembly.GetExecutingAssembly.GetManifestResourceStream("LorneLor.Aspose.Total.lic"))

            'document level properties
            oNode = m_oDoc.CreateElement("docprops")
            m_oRoot.AppendChild(oNode)
            Dim p As Object
            Dim propName As String = ""
            Dim propValue As String = ""

            ' Custom properties are written before built-in ones, each as its own prop element
            ' under docprops.
            For Each p In oApplication.activedocument.CustomDocumentProperties
                If p.Type = msoPropertyTypeString Then
                    propValue = p.Value
                End If
                propName = p.Name
                'create propval element
                oNodeProp = m_oDoc.CreateNode(XmlNodeType.Element, "", "prop", "")
                'create name
                oNodeAttribute = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "name", "")
                'create val
                oNodeAttribute2 = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "value", "")
                'assign values
                oNodeAttribute.Value = propName
                oNodeAttribute2.Value = propValue
                'append to element
                oNodeProp.Attributes.Append(DirectCast(oNodeAttribute, XmlAttribute))
                oNodeProp.Attributes.Append(DirectCast(oNodeAttribute2, XmlAttribute))
                oNode.AppendChild(oNodeProp)
            Next

            For Each p In oApplication.activedocument.builtindocumentproperties
                If p.Type = msoPropertyTypeString Then
                    propValue = p.Value
                End If
                propName = p.Name
                oNodeProp = m_oDoc.CreateNode(XmlNodeType.Element, "", "prop", "")
                oNodeAttribute = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "name", "")
                oNodeAttribute2 = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "value", "")
                oNodeAttribute.Value = propName
                oNodeAttribute2.Value = propValue
                oNodeProp.Attributes.Append(DirectCast(oNodeAttribute, XmlAttribute))
                oNodeProp.Attributes.Append(DirectCast(oNodeAttribute2, XmlAttribute))
                oNode.AppendChild(oNodeProp)
            Next

            Return m_oDoc

        End Function

        ''' <summary>
        ''' Properties are gathered before SaveAs, because SaveAs points the open document at the
        ''' temp path, and the FullName-based dates would then describe the new file. The steps are:
        ''' cache the document and app, read the properties, make sure temp\Upload exists, clear any
        ''' stale upload copy, save with alerts off, copy to the temp root, then configure the
        ''' uploader, merge server properties and upload. Returns Cancel only when the first
        ''' cancelled entry reports Cancelled, and OK otherwise.
        ''' </summary>
        Public Async Function BounceFileAsync(document As Object, ServerProperties As ServerProperties, originalFileProperties As Dictionary(Of String, String), listfullurl As String, listname As String, site As String, filename As String, fileformat As Integer, server As ServiceTypes.Server, siteUrl As String, cultureInfo As Globalization.CultureInfo) As Task(Of DialogResult)
            _currentDoc = document
            _currentApp = _currentDoc.Application
            Dim nodeProperties As XmlNode = getStandardProperties(_currentApp, filename)
            Dim localTempLocation As String = DMFUtilities.WindowsUtils.TempLocation()
            Dim strLocalFileName As String

            If Not Directory.Exists(String.Format("{0}\Upload", localTempLocation)) Then
                Directory.CreateDirectory(String.Format("{0}\Upload", localTempLocation))
            End If
            ' Both paths use the caller's filename: with temp folder "C:\T" and "a.docx", SaveAs
            ' writes C:\T\Upload\a.docx and the upload source is C:\T\a.docx.
            Dim strTempLocalFileName As String = String.Format("{0}\Upload\{1}", localTempLocation, filename)
            strLocalFileName = String.Format("{0}\{1}", localTempLocation, filename)

            ' Deletion failures are ignored, so a file that cannot be removed is left for SaveAs
            ' to deal with.
            If File.Exists(strTempLocalFileName) Then
                Try
                    File.Delete(strTempLocalFileName)
                Catch ex As System.Exception
                End Try
            End If
            _localFileName = strLocalFileName
            _tempLocalFileName = strTempLocalFileName

            Try
                ' Alerts are suppressed during the save and copy, and the Finally turns them back
                ' on even when either step throws.
                _currentApp.DisplayAlerts = False

                ' A fileformat of 16 is saved as format 17, with every remaining optional argument
                ' passed as Type.Missing. Any other value goes straight to SaveAs.
                If fileformat = 16 Then
                    Dim oMissing As Object = Type.Missing
                    _currentDoc.SaveAs(strTempLocalFileName, 17, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing)
                    If File.Exists(strLocalFileName) Then
                        Try
                            File.Delete(strLocalFileName)
                        Catch ex As System.Exception
                        End Try
                    End If
                    ' File.Copy does not overwrite, so the delete above must have succeeded. If
                    ' that delete failed silently, Copy throws and the exception leaves this
                    ' method after alerts are restored.
                    File.Copy(strTempLocalFileName, strLocalFileName)
                Else
                    _currentDoc.SaveAs(strTempLocalFileName, fileformat)
                    If File.Exists(strLocalFileName) Then
                        Try
                            File.Delete(strLocalFileName)
                        Catch ex As System.Exception
                        End Try
                    End If
                    File.Copy(strTempLocalFileName, strLocalFileName)
                End If
            Finally
                _currentApp.DisplayAlerts = True
            End Try

            ' The dictionary built here is then topped up with server properties before the
            ' upload.
            Dim properties As Dictionary(Of String, String) = OfficeFileHelper.ParseProperties(nodeProperties)

            Dim bounceFileUploader As ListFileUploader = New OfficeBounceFileUploader(listfullurl, listname, server)
            ' With confirmation deferred, uploadCompleted calls ShowConfirmDialog itself on each
            ' path that does not throw.
            bounceFileUploader.DelayConfirm = True 'bouncer form uploads files
            bounceFileUploader.WebUrl = site 'equivalent to OnExitHelper.SaveList worksiteURL for list versus files

            Await bounceFileUploader.InitializeAsync()

            bounceFileUploader.IsBounceFile = True
            ' The handler is an instance method reading this object's fields. A second bounce on
            ' the same instance before it runs would overwrite those fields.
            AddHandler bounceFileUploader.uploadCompleted, AddressOf uploadCompleted 'this currently calls back to DMFWebServices to show dialogue prompts

            bounceFileUploader.DeleteLocalFilesOnComplete()

            ' Server properties fill only keys not already present. Because the dictionary ignores
            ' case, a server name that differs only in case does not replace the document's value.
            For Each p As ServerProperty In ServerProperties
                If Not properties.ContainsKey(p.InternalName) Then
                    properties.Add(p.InternalName, p.Value)
                End If
            Next

            'This duplicates logic that is already called within UploadFilesAsync and should be centralized and verified to avoid duplicates
            properties = bounceFileUploader.InitializeServerProperties(properties, originalFileProperties)

            Dim uploadFilesWithProperties As New List(Of ListFileUploader.FileWithProperties)
            'put onto queue
            uploadFilesWithProperties.Add(New ListFileUploader.FileWithProperties(New FileInfo(strLocalFileName), properties, server))

            ' The handler is an Async Sub, so any awaited work inside it may still be running
            ' after this method returns.
            Await bounceFileUploader.UploadFilesAsync(uploadFilesWithProperties)

            ' Only the first cancelled entry is checked, and it is cast to IFileUpload, so an
            ' entry of another type throws InvalidCastException.
            If (bounceFileUploader.CancelledFileInfos IsNot Nothing) AndAlso bounceFileUploader.CancelledFileInfos.Count > 0 AndAlso CType(bounceFileUploader.CancelledFileInfos.First(), Profiling.IFileUpload).Cancelled Then
                Return DialogResult.Cancel

            End If

            Return DialogResult.OK

        End Function

        ''' <summary>
        ''' Handles three outcomes. When nothing was uploaded or the upload was cancelled, or when
        ''' the upload entry has an error, the current document is closed, the local copy reopened
        ''' and the Upload copy deleted before the confirm dialog. On success, a PDF destination
        ''' opens through FileHelper.OpenFile. Any other file is checked out (a failure only logs a
        ''' warning), opened from the server, marked unsaved and added to the recent list, while the
        ''' bounced document is closed and both temp files are deleted. COM references are released
        ''' only on the success path; the uploader is disposed in every case.
        ''' </summary>
        Public Async Sub uploadCompleted(ByVal sender As Object, ByVal e As ListFileUploader.UploadCompleteEventArgs)
            Dim bounceFileUploader As ListFileUploader = Nothing
            Try
                bounceFileUploader = sender
                ' sender is converted to ListFileUploader implicitly, so any other sender type
                ' throws, and the Catch reports the failure.
                If bounceFileUploader.UploadFileInfos.Count = 0 OrElse e.Cancel = True Then
                    'close word
                    _currentDoc.close()
                    'reopen previewed file
                    ReopenLocal()
                    'delete tempFile
                    File.Delete(_tempLocalFileName)
                    bounceFileUploader.ShowConfirmDialog()
                    Return
                End If

                'after the files are uploaded, open the server version back in office.
                Dim uploadedFile As ListFileUploader.UploadFileInfo = bounceFileUploader.UploadFileInfos(0)
                ' Only the first upload entry is used; its destination path is the server file
                ' opened afterwards.
                Dim newFileUrl As String = bounceFileUploader.UploadFileInfos(0).destinationFilePath
                If uploadedFile.Error IsNot Nothing Then
                    'something went wrong, do not open the new version
                    'close word
                    _currentDoc.close()
                    'reopen previewed file
                    ReopenLocal()
                    'delete tempFile
                    File.Delete(_tempLocalFileName)
                    bounceFileUploader.ShowConfirmDialog()
                    Return
                Else

                    If DMFUtilities.FileHelper.IsSupportedPdfType(newFileUrl) Then
                        ' The PDF path leaves the bounced document open and the temp files in
                        ' place.
                        Await DMFUtilities.FileHelper.OpenFile(bounceFileUploader.WebUrl, newFileUrl)
                    Else
                        Dim dmfServiceObject As ServiceProxy.DMFServiceClient
                        Try
                            dmfServiceObject = New ServiceProxy.DMFServiceClient(uploadedFile.destinationFilePath, bounceFileUploader.Server)
                            ' The checkout passes an empty web URL here, whereas TryCheckOut
                            ' passes the site URL.
                            dmfServiceObject.CheckOut(uploadedFile.destinationFilePath, String.Empty, "")
                        Catch ex As Exception
                            DMFUtilities.Trace.WriteWarning("Failed to checkout file on Open. " & ex.ToString)
                        End Try
                        ' The server copy is opened before the bounced document is closed, so
                        ' ActiveDocument on the next line refers to the newly opened server copy.
                        _currentApp.Documents.Open(FileName:=newFileUrl, ReadOnly:=False, ConfirmConversions:=False)
                        _currentApp.activedocument.saved = False
                        ' The close comes before the deletes because after SaveAs the bounced
                        ' document is open on the Upload copy.
                        _currentDoc.Close()
                        File.Delete(_localFileName)
                        File.Delete(_tempLocalFileName)

                        'New file should already be in recent files list from the file system
                        EnsureRecentDocument(_currentApp.ActiveDocument)
                    End If
                End If
                bounceFileUploader.ShowConfirmDialog()
                ' Each COM reference is released once and its field cleared, so a later handler
                ' call on this instance finds Nothing.
                If Not IsNothing(_currentDoc) Then
                    Marshal.ReleaseComObject(_currentDoc)
                    _currentDoc = Nothing
                End If
                If Not IsNothing(_currentApp) Then
                    Marshal.ReleaseComObject(_currentApp)
                    _currentApp = Nothing
                End If
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
                ' Any failure, including one from a file delete, shows a generic error after
                ' logging.
                DMFUtilities.DMFMessageBox.ShowError()
            Finally
                If Not IsNothing(bounceFileUploader) Then
                    bounceFileUploader.Dispose()
                    bounceFileUploader = Nothing
                End If
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Excel object to call by DMFWebServices when checking in a Microsoft Excel spreadsheet from SharePoint. Communicates with the object model of
    ''' Excel to save the document in order to pass it back to SharePoint library. 
    ''' </summary>
    <ProgId("clsExcel_NET.clsExcel")>
    Public Class Excel

        ''' <summary>
        ''' Set by BounceFileAsync and read by ReopenLocal and uploadCompleted. _localFilePath is
        ''' the temp-root upload source, and _tempLocalFilePath is the copy in temp\Upload.
        ''' </summary>
        Private _currentApp As Object
        Private _currentDoc As Object
        Private _localFilePath As String
        Private _tempLocalFilePath As String

        ''' <summary>
        ''' Like the Word version, but the root also gets defaultfilename (from
        ''' GetOfficeFileNameFormat) and currenttype (a dot plus the workbook's extension). The
        ''' date, author and filename block sits in a Try that swallows failures. If the author
        ''' value is Nothing, its ToString throws, so the author and filename elements are dropped
        ''' while the earlier ones stay.
        ''' </summary>
        Private Function getProperties(ByVal oApplication As Object, ByVal fileName As String) As XmlNode
            Dim m_oDoc As XmlDocument
            m_oDoc = New XmlDocument
            Dim m_oRoot As XmlElement
            m_oRoot = m_oDoc.CreateElement("props")
            m_oDoc.AppendChild(m_oRoot)
            m_oRoot.SetAttribute("defaultfilename", OfficeBasedProcessing.GetOfficeFileNameFormat(oApplication.ActiveWorkbook.Name, oApplication.ActiveWorkbook.BuiltInDocumentProperties))
            m_oRoot.SetAttribute("currenttype", "." + DMFUtilities.DMFStringProcessing.GetFileExtension(oApplication.ActiveWorkbook.Name))

            Try

                Dim oNode As XmlNode
                oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "FIRST_X0020_CREATED", "")

                Try
                    oNode.InnerText = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(DateTime.SpecifyKind(oApplication.activeworkbook.builtindocumentproperties("Creation Date").value, System.DateTimeKind.Local))
                Catch ex As Exception
                    oNode.InnerText = oApplication.activeworkbook.builtindocumentproperties("Creation Date").value.ToString
                End Try
                m_oRoot.AppendChild(oNode)

                'original created
                oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_CREATED", "")
                ' When FileUtils gives an empty creation time, the workbook's Creation Date
                ' property is used, with the same ISO-or-raw conversion as FIRST_X0020_CREATED.
                oNode.InnerText = FileUtils.GetFileCreated(oApplication.activeworkbook.fullname)
                If oNode.InnerText = "" Then
                    Try
                        oNode.InnerText = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(DateTime.SpecifyKind(oApplication.activeworkbook.builtindocumentproperties("Creation Date").value, System.DateTimeKind.Local))
                    Catch ex As Exception
                        oNode.InnerText = oApplication.activeworkbook.builtindocumentproperties("Creation Date").value.ToString
                    End Try
                End If
                m_oRoot.AppendChild(oNode)

                'original modified
                oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_MODIFIED", "")
                oNode.InnerText = FileUtils.GetFileModified(oApplication.activeworkbook.fullname)
                m_oRoot.AppendChild(oNode)

                'original author
                oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_AUTHOR", "")
                oNode.InnerText = oApplication.activeworkbook.builtindocumentproperties("Author").value.ToString
                m_oRoot.AppendChild(oNode)


                'set fileName
                oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_FILENAME", "")
                oNode.InnerText = fileName
                m_oRoot.AppendChild(oNode)


            Catch ex As Exception

            End Try

            ' set the Excel default save for a document based on an existing document.
            Dim trimmed As String = Left(Trim(oApplication.ActiveWorkbook.Title), 255)
            ' An empty workbook Title falls back to the defaultfilename attribute set at the top.
            If trimmed = "" Then
                trimmed = m_oRoot.Attributes("defaultfilename").Value
            End If
            m_oRoot.SetAttribute("currenttitle", trimmed)

            'document level properties
            Dim oNode3 As XmlNode
            oNode3 = m_oDoc.CreateElement("docprops")
            m_oRoot.AppendChild(oNode3)
            Dim p As Object
            Dim propName As String = ""
            Dim propValue As String = ""

            ' Custom property values are read without a guard, so a failing read throws out of the
            ' method. Built-in reads below catch failures and use an empty value instead.
            For Each p In oApplication.activeworkbook.CustomDocumentProperties

                propValue = p.Value
                propName = p.Name

                'create propval element
                Dim oNodeAttribute2 As XmlNode
                ' Despite its name, oNodeAttribute2 is the prop element; oNodeAttribute and
                ' oNodeAttribute3 are its name and value attributes.
                oNodeAttribute2 = m_oDoc.CreateNode(XmlNodeType.Element, "", "prop", "")

                'create name
                Dim oNodeAttribute As XmlNode
                oNodeAttribute = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "name", "")

                'create val
                Dim oNodeAttribute3 As XmlNode
                oNodeAttribute3 = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "value", "")

                'assign values
                oNodeAttribute.Value = propName
                oNodeAttribute3.Value = propValue

                'append to element

                oNodeAttribute2.Attributes.Append(DirectCast(oNodeAttribute, XmlAttribute))
                oNodeAttribute2.Attributes.Append(DirectCast(oNodeAttribute3, XmlAttribute))

                oNode3.AppendChild(oNodeAttribute2)
            Next


            For Each p In oApplication.activeworkbook.builtindocumentproperties
                Try
                    propValue = p.Value
                Catch ex As Exception
                    propValue = ""
                End Try
                propName = p.Name

                'create propval element
                Dim oNodeAttribute2 As XmlNode
                oNodeAttribute2 = m_oDoc.CreateNode(XmlNodeType.Element, "", "prop", "")

                'create name
                Dim oNodeAttribute As XmlNode
                oNodeAttribute = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "name", "")

                'create val
                Dim oNodeAttribute3 As XmlNode
                oNodeAttribute3 = m_oDoc.CreateNode(XmlNodeType.Attribute, "", "value", "")

                'assign values
                oNodeAttribute.Value = propName
                oNodeAttribute3.Value = propValue

                'append to element
                oNodeAttribute2.Attributes.Append(DirectCast(oNodeAttribute, XmlAttribute))
                oNodeAttribute2.Attributes.Append(DirectCast(oNodeAttribute3, XmlAttribute))

                oNode3.AppendChild(oNodeAttribute2)

            Next

            Return m_oDoc


        End Function

        ''' <summary>
        ''' Takes the workbook's folder when it has one; otherwise the setting keeps its value. Then
        ''' the same rule as Word applies: only values starting with "http" are kept (URL-decoded),
        ''' and anything else, Nothing included, becomes the last list from the registry interface.
        ''' </summary>
        Sub SetDefaultSaveLocation(settings As RallaVikSettings, app As Object)

            If Not String.IsNullOrEmpty(app.ActiveWorkbook.Path) Then
                settings.sDefaultSaveLocation = app.ActiveWorkbook.Path
            End If

            If Not IsNothing(settings.sDefaultSaveLocation) Then
                If settings.sDefaultSaveLocation.Length >= 4 Then
                    If settings.sDefaultSaveLocation.Substring(0, 4).ToLower = "http" Then
                        settings.sDefaultSaveLocation = System.Web.HttpUtility.UrlDecode(settings.sDefaultSaveLocation)
                    Else
                        settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
                    End If
                Else
                    settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
                End If
            Else
                settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
            End If
        End Sub

        ''' <summary>
        ''' Reconciles the requested and actual modes like Word's DocumentOpen, with one extra case.
        ''' When writable was requested but the workbook opened read-only because it is
        ''' ReadOnlyRecommended, it is closed, the checkout discarded and the file reopened
        ''' read-only in the same app.
        ''' </summary>
        Private Shared Function OpenWorkbook(app As Microsoft.Office.Interop.Excel.Application, webUrl As String, fileUrl As String, openAsReadonly As Boolean, isCheckedOutToSomeoneElse As Boolean) As Microsoft.Office.Interop.Excel.Workbook

            Try
                If openAsReadonly = True AndAlso Not isCheckedOutToSomeoneElse Then
                    Return DMFUtilities.FileHelper.OpenExcelWorkbookReadOnly(fileUrl)
                End If

                Dim localWorkbook As Microsoft.Office.Interop.Excel.Workbook = DMFUtilities.FileHelper.OpenExcelWorkbookWithApp(app, fileUrl, openAsReadonly)
                If localWorkbook Is Nothing Then
                    DMFUtilities.Trace.WriteWarning("Invalid Workbook")
                    Return Nothing
                End If

                Dim workbookReadOnlyRecommended As Boolean = localWorkbook.ReadOnlyRecommended
                Dim workbookReadOnly As Boolean = localWorkbook.ReadOnly

                ' For example, request False with ReadOnly False returns the workbook at once,
                ' while request True with ReadOnly False is closed and reopened through
                ' OpenExcelWorkbookReadOnly.
                Dim docOpenedAsExpected As Boolean = workbookReadOnly = openAsReadonly

                If docOpenedAsExpected Then
                    DMFUtilities.Trace.WriteInformation("Workbook opened as expected")
                    Return localWorkbook
                End If

                ' This is reached only after a mismatch, so with openAsReadonly False the workbook
                ' must have opened read-only. A recommended read-only workbook in that state is
                ' reopened explicitly read-only instead of being kept.
                If workbookReadOnlyRecommended AndAlso Not openAsReadonly Then
                    DMFUtilities.Trace.WriteInformation("Workbook opened as ReadOnlyRecommended")
                    localWorkbook.Close()
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenExcelWorkbookWithApp(app, fileUrl, True)
                End If


                ' The remaining case, where writable was requested, the workbook is read-only and
                ' it is not ReadOnlyRecommended, keeps the workbook and only discards the
                ' checkout.
                If Not workbookReadOnly Then
                    DMFUtilities.Trace.WriteInformation("Workbook did not open in readonly mode as expected")
                    localWorkbook.Close()
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenExcelWorkbookReadOnly(fileUrl)
                Else
                    DMFUtilities.Trace.WriteInformation("Workbook opened as ReadOnlyRecommended or Readonly unexpectedly.")
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return localWorkbook
                End If

            Catch ex As Exception
                'If RPC_E_CALL_REJECTED then try open read-only
                If ex.Message.Contains("RPC_E_CALL_REJECTED") Then
                    ' Call-rejected errors are found by message text. No logs and rethrows; Yes
                    ' discards the automated checkout and reopens read-only in the same app.
                    Dim alternative As Object = MsgBox(DMFUtilities.DMFLanguageCentre.P173_FileIsLockedSoOpenReadOnlyQuestion(fileUrl), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
                    If alternative <> MsgBoxResult.Yes Then
                        DMFUtilities.Trace.WriteError(ex)
                        Throw
                    End If
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenExcelWorkbookWithApp(app, fileUrl, True)
                Else
                    DMFUtilities.Trace.WriteError(ex)
                    Throw
                End If
            End Try
        End Function

        ''' <summary>
        ''' Gets or starts Excel and passes it ByRef, so the foreground call acts on whichever
        ''' instance ends up holding the workbook.
        ''' </summary>
        Public Shared Function OpenFile(fileUrl As String, webUrl As String, listId As String, openAsReadOnly As Boolean, isCheckedOutToSomeoneElse As Boolean) As String
            Dim xlApp = DMFUtilities.FileHelper.EnsureExcelApplicationObject()

            Dim result As String = OpenFile(fileUrl, webUrl, listId, openAsReadOnly, isCheckedOutToSomeoneElse, xlApp)
            'Must be done at top level to preserve activation from stacking
            If xlApp IsNot Nothing Then
                DMFUtilities.FileHelper.SetOpenedExcelWindowToForeground(xlApp)
            End If
            Return result

        End Function

        ''' <summary>
        ''' Follows the same order as the Word version, but with no AutoExec step, no window
        ''' maximizing, and a more limited retry. The whole sequence runs under a temporary culture.
        ''' </summary>
        Public Shared Function OpenFile(fileUrl As String, webUrl As String, listId As String, openAsReadOnly As Boolean, isCheckedOutToSomeoneElse As Boolean, ByRef app As Microsoft.Office.Interop.Excel.Application) As String

            'in some locales, the file won't open because: "cannot complete command while editing a cell" is thrown by Excel. This happens when the locale is
            'something other than en-US. We'll set the thread locale to US here to prevent that from occuring.
            Dim tempculture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
            ' The culture is swapped before any Excel call and restored in the Finally below,
            ' including on early returns and failures.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

            Try
                Dim templateResult As (verified As Boolean, isOfficeTemplate As Boolean) = VerifyOfficeDocumentTemplateHandling(fileUrl)

                ' NameOf(Excel) yields "Excel", which the checkout decision upper-cases to EXCEL.
                Dim verifyCheckoutResult = EnsureCheckoutForOfficeApp(fileUrl, webUrl, openAsReadOnly, templateResult.isOfficeTemplate, NameOf(Excel))
                If verifyCheckoutResult.verified = False Then
                    Return String.Empty
                End If

                openAsReadOnly = verifyCheckoutResult.openAsReadOnly

                Dim localWorksheet As Microsoft.Office.Interop.Excel.Workbook

                Try
                    ' Excel is made visible before the open; unlike Word there is no explicit
                    ' Activate call.
                    app.Visible = True

                    If templateResult.isOfficeTemplate Then
                        ' Workbooks.Add with a path creates a new workbook based on that template.
                        localWorksheet = app.Workbooks.Add(fileUrl)
                    Else
                        'open it
                        localWorksheet = OpenWorkbook(app, webUrl, fileUrl, openAsReadOnly, isCheckedOutToSomeoneElse)
                    End If

                Catch ex As Exception
                    DMFUtilities.Trace.WriteError($"Exception attempting to open Workbook {ex}")

                    'might be a "Macros in this workbook are disabled" - try again open as read only
                    If templateResult.isOfficeTemplate OrElse openAsReadOnly Then
                        ' There is no retry when creating from a template or when the open was
                        ' already read-only, because a read-only retry would repeat the same
                        ' request. Only a failed writable open is retried read-only.
                        Return DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileUrl)
                    End If

                    localWorksheet = OpenWorkbook(app, webUrl, fileUrl, True, isCheckedOutToSomeoneElse)
                End Try

                ' When OpenWorkbook returned Nothing, the workbook is looked up in the app by URL.
                localWorksheet = If(localWorksheet, GetMatchingWorkbookFromApp(fileUrl, app))

                If localWorksheet Is Nothing Then
                    DMFUtilities.Trace.WriteWarning($"{NameOf(OpenFile)} Workbook is nothing. Workbook may be opened but not returned. Cannot set checkout contidtions.")
                    Return String.Empty
                End If

                ' May replace app through ByRef with the workbook's own application instance.
                VerifyWorkbookAppMatchesReferenceApp(localWorksheet, app)

                Try
                    ' Activating the active sheet is best-effort. When the active sheet is a chart
                    ' sheet the cast fails, and that is only logged.
                    CType(localWorksheet.ActiveSheet, Microsoft.Office.Interop.Excel._Worksheet).Activate()
                Catch ex As Exception
                    DMFUtilities.Trace.WriteWarning(ex.ToString())
                End Try

                'verify check in prompt
                If Not openAsReadOnly Then
                    ' Because a workbook is always in hand at this point, this goes straight to
                    ' EnsureCheckInPromptingConditionsForWorkbook.
                    EnsureCheckInPromptConditions(app, localWorksheet, listId)
                End If

                EnsureRecentWorkbook(localWorksheet)
                OfficeFileHelper.SaveFileToRecentFiles(webUrl, fileUrl, listId, Nothing)

                ' send back an empty string on success
                Return String.Empty
            Catch ex As Exception
                ' send back an error message
                DMFUtilities.Trace.WriteError(ex)
                Return DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileUrl)
            Finally
                System.Threading.Thread.CurrentThread.CurrentCulture = tempculture
            End Try

        End Function

        Private Shared Sub VerifyWorkbookAppMatchesReferenceApp(workbook As Microsoft.Office.Interop.Excel.Workbook, ByRef app As Microsoft.Office.Interop.Excel.Application)
            Try
                If Not app.Equals(workbook.Application) Then
                    If app.Workbooks Is Nothing OrElse app.Workbooks.Count <= 0 Then
                        app.Quit()
                        Marshal.ReleaseComObject(app)
                    End If
                    app = workbook.Application
                End If
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the active workbook when its FullName matches the URL ignoring case. Otherwise
        ''' it searches the open workbooks, and returns Nothing when there is no app, no collection,
        ''' no match or a failure.
        ''' </summary>
        Private Shared Function GetMatchingWorkbookFromApp(fileUrl As String, app As Microsoft.Office.Interop.Excel.Application) As Microsoft.Office.Interop.Excel.Workbook
            Try
                If app Is Nothing Then
                    Return Nothing
                End If

                ' String.Equals with a Nothing argument returns False, so a missing active
                ' workbook just moves on to the search.
                If fileUrl.Equals(app.ActiveWorkbook?.FullName, StringComparison.OrdinalIgnoreCase) Then
                    Return app.ActiveWorkbook
                End If

                If app.Workbooks Is Nothing Then
                    Return Nothing
                End If

                Dim count As Integer = app.Workbooks.Count
                If count <= 0 Then
                    Return Nothing
                End If

                ' Workbooks is 1-based. This loop uses ordinal, case-sensitive Equals, unlike the
                ' active-workbook check, so a FullName matches only when it is identical to the
                ' URL.
                For i As Integer = 1 To count
                    If fileUrl.Equals(app.Workbooks(i)?.FullName) Then
                        Return app.Workbooks(i)
                    End If
                Next

                Return Nothing
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' With a workbook, it hands off to the per-workbook method. Without one, it scans every
        ''' open workbook, looks up its checkout status through SPFileItem with listId parsed as a
        ''' Guid, and sets Saved False when the status is non-empty and not "None", True otherwise.
        ''' A listId that is not a Guid throws inside each iteration; that is only logged and leaves
        ''' the workbook unchanged.
        ''' </summary>
        Private Shared Sub EnsureCheckInPromptConditions(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal activeWorkBook As Microsoft.Office.Interop.Excel.Workbook, ByVal listId As String)
            If activeWorkBook IsNot Nothing Then
                EnsureCheckInPromptingConditionsForWorkbook(activeWorkBook)
                Return
            End If

            If app?.Workbooks Is Nothing Then
                Return
            End If
            If app.Workbooks.Count <= 0 Then
                Return
            End If

            For Each workbook As Microsoft.Office.Interop.Excel.Workbook In app.Workbooks

                Try
                    If String.IsNullOrEmpty(workbook.FullName) Then
                        Continue For
                    End If

                    Dim server As ServiceTypes.Server = DMFUtilities.ServerCollection.Current(workbook.FullName)

                    Dim fileItem = Types.SPFileItem.CreateFromFilePath(workbook.FullName, String.Empty, New Guid(listId))

                    If Not String.IsNullOrEmpty(fileItem?.CheckedOutStatus) AndAlso fileItem.CheckedOutStatus <> "None" Then
                        workbook.Saved = False
                    Else
                        workbook.Saved = True
                    End If

                Catch ex As Exception
                    DMFUtilities.Trace.WriteWarning($"{NameOf(EnsureCheckInPromptConditions)} {ex}")
                End Try

            Next

        End Sub

        ''' <summary>
        ''' Acts only when the Excel auto-checkout setting is on and the workbook exists and is
        ''' writable. It first widens column A by one and narrows it back, so the workbook records a
        ''' change, then restores the previous selection and returns. Only if that sequence throws
        ''' does it fall back to setting Saved False.
        ''' </summary>
        Shared Sub EnsureCheckInPromptingConditionsForWorkbook(workbook As Microsoft.Office.Interop.Excel.Workbook)
            'refactored legacy code
            Try
                If Not DMFUtilities.DMFSettings.Current.AutoCheckOutExcelWorkbooksOnOpen.Value Then
                    'setting false, do not change prompting conditions
                    Return
                End If

                If workbook Is Nothing Then
                    'object unavailable
                    Return
                End If

                If workbook.ReadOnly Then
                    'read only - not valid conditions
                    Return
                End If

                'Alternate set condition
                Try
                    ' The selection is captured before column A is selected so it can be restored
                    ' afterwards.
                    Dim oldSel = workbook.Application.Selection
                    workbook.Application.Columns("A:A").select
                    workbook.Application.Selection.ColumnWidth = workbook.Application.Selection.ColumnWidth + 1
                    workbook.Application.Selection.ColumnWidth = workbook.Application.Selection.ColumnWidth - 1
                    oldSel.select
                    Return
                Catch ex As Exception
                    DMFUtilities.Trace.WriteWarning($"AutoCheckOutExcelWorkbooksOnOpen:{DMFUtilities.DMFSettings.Current.AutoCheckOutExcelWorkbooksOnOpen.Value} Exception: {ex}")
                End Try

                workbook.Saved = False
            Catch ex As Exception
                DMFUtilities.Trace.WriteError($"AutoCheckOutExcelWorkbooksOnOpen:{DMFUtilities.DMFSettings.Current.AutoCheckOutExcelWorkbooksOnOpen.Value} Exception: {ex}")
            End Try
        End Sub

        ''' <summary>
        ''' Skips paths ending in ".html", checked case-sensitively. An ".xlt" path is opened with
        ''' Editable True, so the template file itself opens rather than a new workbook based on it.
        ''' Other paths open writable.
        ''' </summary>
        Private Sub ReopenLocal()
            If Right(_localFilePath, 5) <> ".html" Then
                If Right(_localFilePath, Len(".xlt")) = ".xlt" Then
                    _currentApp.Workbooks.Open(FileName:=_localFilePath, ReadOnly:=False, Editable:=True)
                Else
                    _currentApp.Workbooks.Open(FileName:=_localFilePath, ReadOnly:=False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Matches entries the same way as the Word version; when none matches, it adds the
        ''' FullName string rather than the workbook object.
        ''' </summary>
        Private Shared Sub EnsureRecentWorkbook(workbook As Microsoft.Office.Interop.Excel.Workbook)

            Try
                Dim workbookPath As String = workbook?.FullName

                If String.IsNullOrWhiteSpace(workbookPath) Then
                    'path unavailable
                    Return
                End If

                Dim recentFiles = workbook.Application?.RecentFiles

                If recentFiles Is Nothing Then
                    'No recent file collection - do not add/cannot eval
                    Return
                End If

                ' The collection is indexed from 1. For example, path "site/Lib/" and name
                ' "b.xlsx" combine to "site/Lib/b.xlsx" before the case-insensitive comparison.
                For i As Integer = 1 To recentFiles.Count
                    Dim recentFile = recentFiles.Item(i)

                    If recentFile Is Nothing Then
                        Continue For
                    End If

                    Dim recentFilePath = recentFile.Path?.TrimEnd("/"c)
                    Dim recentFileName = recentFile.Name?.Trim("/"c)
                    If String.IsNullOrWhiteSpace(recentFilePath) OrElse String.IsNullOrWhiteSpace(recentFileName) Then
                        'values unavailable - check next
                        Continue For
                    End If

                    'combine
                    Dim path = $"{recentFilePath}/{recentFileName}"

                    'compare
                    If workbookPath.Equals(path, StringComparison.OrdinalIgnoreCase) Then
                        'path found 
                        Return
                    End If
                Next

                'path not found - add
                recentFiles.Add(workbookPath)
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try

        End Sub

        ''' <summary>
        ''' Cancel, an empty upload list and an upload error each mark the bounced workbook saved so
        ''' it closes without a prompt, close it, reopen the local copy and delete the Upload copy
        ''' before confirming. On success, a PDF destination opens through FileHelper.OpenFile. An
        ''' .html upload only closes the bounced workbook and deletes both temp files. Any other
        ''' upload closes it, deletes the temp files, tries a checkout and opens the server copy in
        ''' a mode chosen by extension.
        ''' </summary>
        Private Async Sub uploadCompleted(ByVal sender As Object, ByVal e As ListFileUploader.UploadCompleteEventArgs)
            Dim excelBouncer As ListFileUploader = Nothing
            Try
                excelBouncer = sender
                If e.Cancel = True Then
                    _currentDoc.Saved = True
                    'close workbook
                    _currentDoc.Close()

                    'reopen previewed file
                    ReopenLocal()

                    'delete tempFile
                    File.Delete(_tempLocalFilePath)
                    excelBouncer.ShowConfirmDialog()

                    Return
                End If

                ' Checked separately from Cancel, but handled the same way.
                If excelBouncer.UploadFileInfos.Count = 0 Then
                    _currentDoc.Saved = True

                    'close workbook
                    _currentDoc.Close()
                    'reopen previewed file
                    ReopenLocal()
                    'delete tempFile
                    File.Delete(_tempLocalFilePath)
                    excelBouncer.ShowConfirmDialog()
                    Return
                End If
                'after the files are uploaded, open the server version back in office.
                Dim uploadedFile As ListFileUploader.UploadFileInfo = excelBouncer.UploadFileInfos(0)
                Dim newFileUrl As String = excelBouncer.UploadFileInfos(0).destinationFilePath
                If uploadedFile.Error IsNot Nothing Then
                    'something went wrong, do not open the new version
                    _currentDoc.Saved = True
                    'close workbook
                    _currentDoc.Close()

                    'reopen previewed file
                    ReopenLocal()

                    'delete tempFile
                    File.Delete(_tempLocalFilePath)
                    excelBouncer.ShowConfirmDialog()
                    Return
                Else

                    If DMFUtilities.FileHelper.IsSupportedPdfType(newFileUrl) Then
                        Await DMFUtilities.FileHelper.OpenFile(excelBouncer.WebUrl, newFileUrl)
                    Else

                        If uploadedFile.FileExtension <> ".html" Then
                            _currentDoc.Saved = True
                            'close workbook
                            _currentDoc.Close()
                            ' The temp files are deleted before the server copy is opened, because
                            ' the closed workbook no longer holds the Upload copy.
                            File.Delete(_tempLocalFilePath)
                            File.Delete(_localFilePath)
                            Dim dmfServiceObject As ServiceProxy.DMFServiceClient
                            Try

                                dmfServiceObject = New ServiceProxy.DMFServiceClient(uploadedFile.destinationFilePath, excelBouncer.Server)
                                dmfServiceObject.CheckOut(uploadedFile.destinationFilePath, String.Empty, "")
                            Catch ex As Exception
                                DMFUtilities.Trace.WriteWarning("Failed to checkout file on Open. " & ex.ToString)
                            End Try
                            ' This condition is True for .xlt, .xltx or .xltm, which open with
                            ' Editable True. For example ".xltx" makes the inner AndAlso False, so
                            ' Not gives True. The comparisons are case-sensitive.
                            If Not (uploadedFile.FileExtension <> ".xlt" AndAlso uploadedFile.FileExtension <> ".xltx") OrElse uploadedFile.FileExtension = ".xltm" Then
                                _currentApp.Workbooks.Open(FileName:=uploadedFile.destinationFilePath, ReadOnly:=False, Editable:=True)
                            Else
                                If uploadedFile.FileExtension = ".csv" Then
                                    'last param is Local=True - saves in the windows short date format
                                    _currentApp.Workbooks.Open(FileName:=uploadedFile.destinationFilePath, ReadOnly:=False, Editable:=True, Local:=True)
                                Else
                                    _currentApp.Workbooks.Open(FileName:=uploadedFile.destinationFilePath, ReadOnly:=False)
                                End If
                            End If
                        Else
                            _currentDoc.Close()
                            File.Delete(_tempLocalFilePath)
                            File.Delete(_localFilePath)
                        End If
                    End If
                End If
                ' Runs after every success branch, including the PDF and .html ones, so it marks
                ' whichever workbook is active at that point and adds it to the recent list.
                _currentApp.activeworkbook.saved = False
                EnsureRecentWorkbook(_currentApp.ActiveWorkbook)
                excelBouncer.ShowConfirmDialog()
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
                DMFUtilities.DMFMessageBox.ShowError()
            Finally
                If Not IsNothing(excelBouncer) Then
                    excelBouncer.Dispose()
                    excelBouncer = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Properties are read and parsed before anything is saved, and both temp copies are
        ''' cleared first. A filename ending in ".pdf" (case-sensitive) is exported, its page count
        ''' is checked, and the export is copied to the temp root. Any other name goes through
        ''' SaveAs with the caller's fileformat. Abort is returned, with no upload, when the
        ''' exported PDF has no pages; otherwise the result follows the same Cancel/OK rule as Word.
        ''' </summary>
        Public Async Function BounceFileAsync(workbook As Object, serverProperties As ServerProperties, originalFileProperties As Dictionary(Of String, String), listfullurl As String, listname As String, site As String, filename As String, fileformat As Integer, server As ServiceTypes.Server, siteUrl As String, cultureInfo As Globalization.CultureInfo) As Task(Of DialogResult)
            _currentDoc = workbook
            _currentApp = _currentDoc.Application
            Dim nodeProperties As XmlNode = getProperties(_currentApp, filename)
            Dim properties As Dictionary(Of String, String) = OfficeFileHelper.ParseProperties(nodeProperties)
            ' These paths use the platform directory separator rather than a literal backslash;
            ' with temp "C:\T" and "c.xlsx" they are C:\T\c.xlsx and C:\T\Upload\c.xlsx.
            Dim strLocalFilePath As String = String.Format("{0}{1}{2}", DMFUtilities.WindowsUtils.TempLocation(), Path.DirectorySeparatorChar, filename)

            If Not Directory.Exists(String.Format("{0}{1}Upload", DMFUtilities.WindowsUtils.TempLocation(), Path.DirectorySeparatorChar)) Then
                Directory.CreateDirectory(String.Format("{0}{1}Upload", DMFUtilities.WindowsUtils.TempLocation(), Path.DirectorySeparatorChar))
            End If

            Dim strTempLocalFilePath As String = String.Format("{0}{1}Upload{2}{3}", DMFUtilities.WindowsUtils.TempLocation(), Path.DirectorySeparatorChar, Path.DirectorySeparatorChar, filename)

            _localFilePath = strLocalFilePath
            _tempLocalFilePath = strTempLocalFilePath

            If File.Exists(strLocalFilePath) Then
                Try
                    File.Delete(strLocalFilePath)
                Catch ex As System.Exception
                End Try
            End If

            If File.Exists(strTempLocalFilePath) Then
                Try
                    File.Delete(strTempLocalFilePath)
                Catch ex As System.Exception
                End Try
            End If
            Try
                _currentApp.DisplayAlerts = False
                'Just save the xlsx file or other non specified file types based on the current extension.
                If filename.EndsWith(".pdf") Then
                    Dim fileFormat1 As Object = Type.Missing
                    ' Exports to the Upload path, passing Type.Missing for the optional arguments
                    ' left unset.
                    _currentDoc.ExportAsFixedFormat(0, strTempLocalFilePath, 0, True, False, fileFormat1, fileFormat1, False, fileFormat1)

                    'get number of pages in the pdf. If 0, the export failed and a blank workbook was saved.
                    'To handle this case, raise an error.
                    DMFUtilities.PDFHelper.SetupAsposeLicense()
                    ' The page count is read with Aspose.Pdf after its license is set up, and zero
                    ' pages stops the bounce.
                    Dim pdfInfo As New Aspose.Pdf.Facades.PdfFileInfo(strTempLocalFilePath)
                    If pdfInfo.NumberOfPages = 0 Then
                        DMFUtilities.DMFMessageBox.ShowInformation(DMFUtilities.DMFLanguageCentre._BlankWorkbookPDFWarning)
                        ' Returning here still runs the Finally, so alerts are restored. The
                        ' exported file stays in Upload until the next bounce clears it.
                        Return DialogResult.Abort
                    End If
                    pdfInfo = Nothing

                    If File.Exists(strLocalFilePath) Then
                        Try
                            File.Delete(strLocalFilePath)
                        Catch ex As System.Exception
                        End Try
                    End If
                    File.Copy(strTempLocalFilePath, strLocalFilePath)

                Else
                    ' Local:=True makes Excel write the CSV using the system's regional settings.
                    If Path.GetExtension(strTempLocalFilePath) = ".csv" Then
                        'keep csv files as csv files - don't add a "1" at the end and convert to xlsx.
                        'fileformat is only set to xlWorkbookNormal on "save a copy" where you are saving an xlsx file to a csv. Otherwise, the dropdown only shows csv as an option
                        _currentDoc.SaveAs(filename:=strTempLocalFilePath, fileformat:=fileformat, Local:=True)
                    Else
                        _currentDoc.SaveAs(filename:=strTempLocalFilePath, fileformat:=fileformat)
                    End If
                    If File.Exists(strLocalFilePath) Then
                        Try
                            File.Delete(strLocalFilePath)
                        Catch ex As System.Exception
                        End Try
                    End If
                    ' Copy does not overwrite, so it throws if the earlier delete failed.
                    File.Copy(strTempLocalFilePath, strLocalFilePath)
                End If

            Finally
                _currentApp.DisplayAlerts = True
            End Try

            Dim bounceFileUploader As ListFileUploader = New OfficeBounceFileUploader(listfullurl, listname, server)
            ' WebUrl is set before InitializeAsync, and it is the value the handler later uses to
            ' open a PDF destination.
            bounceFileUploader.WebUrl = site 'equivalent to OnExitHelper.SaveList worksiteURL for list versus files
            bounceFileUploader.DelayConfirm = True 'bouncer form uploads files

            Await bounceFileUploader.InitializeAsync()

            bounceFileUploader.IsBounceFile = True
            ' The handler runs as an Async Sub after the upload and reads this instance's fields.
            AddHandler bounceFileUploader.uploadCompleted, AddressOf uploadCompleted

            ' Server properties fill only keys not already in the case-insensitive dictionary.
            For Each p As ServerProperty In serverProperties
                If Not properties.ContainsKey(p.InternalName) Then
                    properties.Add(p.InternalName, p.Value)
                End If
            Next

            'This duplicates logic that is already called within UploadFilesAsync and should be centralized and verified to avoid duplicates
            properties = bounceFileUploader.InitializeServerProperties(properties, originalFileProperties)

            Dim uploadFilesWithProperties As New List(Of ListFileUploader.FileWithProperties)
            'put onto queue
            uploadFilesWithProperties.Add(New ListFileUploader.FileWithProperties(New FileInfo(strLocalFilePath), properties, server))

            Await bounceFileUploader.UploadFilesAsync(uploadFilesWithProperties)

            ' Only the first cancelled entry decides whether the result is Cancel.
            If (bounceFileUploader.CancelledFileInfos IsNot Nothing) AndAlso bounceFileUploader.CancelledFileInfos.Count > 0 AndAlso CType(bounceFileUploader.CancelledFileInfos.First(), Profiling.IFileUpload).Cancelled Then
                Return DialogResult.Cancel

            End If

            Return DialogResult.OK

        End Function
    End Class

    ''' <summary>
    ''' PowerPoint object to call by DMFWebServices when checking in a Microsoft PowerPoint presentation from SharePoint.
    ''' Communicates with the object model of PowerPoint to save the document in order to pass it back to SharePoint library.
    ''' </summary>
    <ProgId("clsPowerPoint_NET.clsPowerPoint")>
    Public Class PowerPoint

        ''' <summary>
        ''' Set by BounceFileAsync and read by ReopenLocal and uploadCompleted; the two paths are
        ''' the temp-root copy and the temp\Upload copy.
        ''' </summary>
        Private _currentApp As Object
        Private _currentDoc As Object
        Private _localFilePath As String
        Private _tempLocalFilePath As String

        ''' <summary>
        ''' Reopens the temp-root copy writable; it needs _currentApp and _localFilePath from an
        ''' earlier bounce.
        ''' </summary>
        Private Sub ReopenLocal()
            _currentApp.Presentations.Open(FileName:=_localFilePath, ReadOnly:=False)
        End Sub

        ''' <summary>
        ''' Returns the props root element, not the document. The root carries defaultfilename,
        ''' currenttype and currenttitle attributes and the date, author and filename elements. It
        ''' has no docprops element.
        ''' </summary>
        Private Function getProperties(ByVal oApplication As Object, ByVal fileName As String) As XmlNode
            Dim m_oDoc As XmlDocument
            m_oDoc = New XmlDocument
            Dim m_oRoot As XmlElement
            m_oRoot = m_oDoc.CreateElement("props")
            m_oDoc.AppendChild(m_oRoot)
            m_oRoot.SetAttribute("defaultfilename", OfficeBasedProcessing.GetOfficeFileNameFormat(oApplication.Activepresentation.Name, oApplication.Activepresentation.BuiltInDocumentProperties))

            m_oRoot.SetAttribute("currenttype", "." + DMFUtilities.DMFStringProcessing.GetFileExtension(oApplication.Activepresentation.Name))

            Dim oNode As XmlNode
            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "FIRST_X0020_CREATED", "")
            Try
                oNode.InnerText = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(DateTime.SpecifyKind(oApplication.activepresentation.builtindocumentproperties("Creation Date").value, System.DateTimeKind.Local))
            Catch ex As Exception
                oNode.InnerText = oApplication.activepresentation.builtindocumentproperties("Creation Date").value.ToString
            End Try
            m_oRoot.AppendChild(oNode)

            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_CREATED", "")
            ' An empty creation time from FileUtils falls back to the Creation Date property,
            ' ISO-formatted when possible.
            oNode.InnerText = FileUtils.GetFileCreated(oApplication.activepresentation.fullname)
            If oNode.InnerText = "" Then
                Try
                    oNode.InnerText = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(DateTime.SpecifyKind(oApplication.activepresentation.builtindocumentproperties("Creation Date").value, System.DateTimeKind.Local))
                Catch ex As Exception
                    oNode.InnerText = oApplication.activepresentation.builtindocumentproperties("Creation Date").value.ToString
                End Try
            End If
            m_oRoot.AppendChild(oNode)

            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_MODIFIED", "")
            ' An empty modified time falls back to the Modified Date property. If both the ISO and
            ' raw reads fail, the element stays empty.
            oNode.InnerText = FileUtils.GetFileModified(oApplication.activepresentation.fullname)
            If oNode.InnerText = "" Then
                Try
                    oNode.InnerText = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(DateTime.SpecifyKind(oApplication.activepresentation.builtindocumentproperties("Modified Date").value, System.DateTimeKind.Local))
                Catch ex As Exception
                    Try
                        oNode.InnerText = oApplication.activepresentation.builtindocumentproperties("Modified Date").value.ToString
                    Catch ex2 As Exception
                    End Try
                End Try
            End If
            m_oRoot.AppendChild(oNode)

            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_AUTHOR", "")
            ' An author that cannot be read leaves the element empty but still appended.
            Try
                oNode.InnerText = oApplication.activepresentation.builtindocumentproperties("Author").value.ToString
            Catch ex As Exception

            End Try
            m_oRoot.AppendChild(oNode)


            'set fileName
            oNode = m_oDoc.CreateNode(XmlNodeType.Element, "", "ORIGINAL_X0020_FILENAME", "")
            oNode.InnerText = fileName
            m_oRoot.AppendChild(oNode)

            ' set the PowerPoint default save for a document based on an existing document.
            Dim trimmed As String = Left(Trim(oApplication.Activepresentation.BuiltInDocumentProperties("Title").value.ToString), 255)
            ' An empty title falls back to the defaultfilename attribute set at the top of this
            ' method.
            If trimmed = "" Then

                trimmed = m_oRoot.Attributes("defaultfilename").InnerText


            End If
            m_oRoot.SetAttribute("currenttitle", trimmed)

            Return m_oRoot

        End Function

        ''' <summary>
        ''' Same rule as the Excel version, applied to the active presentation's folder.
        ''' </summary>
        Sub SetDefaultSaveLocation(settings As RallaVikSettings, app As Object)
            If Not String.IsNullOrEmpty(app.Activepresentation.Path) Then
                settings.sDefaultSaveLocation = app.Activepresentation.Path
            End If
            If Not IsNothing(settings.sDefaultSaveLocation) Then
                If settings.sDefaultSaveLocation.Length >= 4 Then
                    If settings.sDefaultSaveLocation.Substring(0, 4).ToLower = "http" Then
                        settings.sDefaultSaveLocation = System.Web.HttpUtility.UrlDecode(settings.sDefaultSaveLocation)
                    Else
                        settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
                    End If
                Else
                    settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
                End If
            Else
                settings.sDefaultSaveLocation = DMFUtilities.DMFRegistryInterface.GetLastList
            End If
        End Sub

        ''' <summary>
        ''' Takes fileUrl before webUrl, the reverse of the Word and Excel helpers. ReadOnly is an
        ''' MsoTriState, so msoTrue or msoCTrue counts as read-only. Otherwise ReadOnlyRecommended
        ''' decides, so a recommended read-only presentation counts as read-only even when it opened
        ''' writable.
        ''' </summary>
        Private Shared Function PresentationOpen(app As Microsoft.Office.Interop.PowerPoint.Application, fileUrl As String, webUrl As String, openAsReadonly As Boolean, isCheckedOutToSomeoneElse As Boolean) As Microsoft.Office.Interop.PowerPoint.Presentation
            Try
                If openAsReadonly = True AndAlso Not isCheckedOutToSomeoneElse Then
                    Return DMFUtilities.FileHelper.OpenPowerPointPresentationReadOnly(fileUrl)
                End If

                Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = DMFUtilities.FileHelper.OpenPowerPointPresentationWithApp(app, fileUrl, openAsReadonly)
                If presentation Is Nothing Then
                    DMFUtilities.Trace.WriteWarning("Invalid Presentation")
                    Return Nothing
                End If

                Dim presentationReadOnlyRecommended As Boolean = OfficeFileHelper.PowerPoint.PresentationReadOnlyRecommended(presentation)
                Dim presentationReadOnly As Boolean = If(presentation.ReadOnly = Microsoft.Office.Core.MsoTriState.msoTrue OrElse presentation.ReadOnly = Microsoft.Office.Core.MsoTriState.msoCTrue, True, presentationReadOnlyRecommended)

                ' For example, a writable request (False) on a presentation with ReadOnly msoFalse
                ' and ReadOnlyRecommended True gives presentationReadOnly True, a mismatch handled
                ' by the next block.
                Dim docOpenedAsExpected As Boolean = presentationReadOnly = openAsReadonly

                If docOpenedAsExpected Then
                    DMFUtilities.Trace.WriteInformation("Presentation opened as expected")
                    Return presentation
                End If

                ' After a writable request, a recommended read-only presentation is closed, the
                ' checkout discarded and the file reopened read-only in the same app.
                If presentationReadOnlyRecommended AndAlso Not openAsReadonly Then
                    DMFUtilities.Trace.WriteInformation("Presentation opened as ReadOnlyRecommended")
                    presentation.Close()
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenPowerPointPresentationWithApp(app, fileUrl, True)
                End If

                ' Read-only was requested but the presentation is writable, so it is closed and
                ' reopened read-only. The Else keeps an unexpectedly read-only presentation and
                ' only discards the checkout.
                If Not presentationReadOnly Then
                    DMFUtilities.Trace.WriteInformation("Presentation did not open in readonly mode as expected")
                    presentation.Close()
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenPowerPointPresentationReadOnly(fileUrl)
                Else
                    DMFUtilities.Trace.WriteWarning("Presentation unexpectedly opened in readonly mode. Discarding checkout")
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return presentation
                End If
            Catch ex As Exception
                'If RPC_E_CALL_REJECTED then try open read-only
                If ex.Message.Contains("RPC_E_CALL_REJECTED") Then
                    ' Call-rejected errors are found by message text. No rethrows without logging
                    ' here, leaving that to the caller's Catch; Yes discards the checkout and
                    ' reopens read-only in the same app.
                    Dim alternative As MsgBoxResult = MsgBox(DMFUtilities.DMFLanguageCentre.P173_FileIsLockedSoOpenReadOnlyQuestion(fileUrl), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
                    If alternative <> MsgBoxResult.Yes Then
                        Throw
                    End If
                    DiscardAutomatedCheckout(webUrl, fileUrl, isCheckedOutToSomeoneElse)
                    Return DMFUtilities.FileHelper.OpenPowerPointPresentationWithApp(app, fileUrl, True)
                Else
                    Throw
                End If
            End Try
        End Function

        ''' <summary>
        ''' Gets or starts PowerPoint and passes it ByRef, so the foreground call acts on the
        ''' instance that ends up holding the presentation.
        ''' </summary>
        Public Shared Function OpenFile(fileUrl As String, webUrl As String, listId As String, openAsReadonly As Boolean, isCheckedOutToSomeoneElse As Boolean) As String
            Dim app = DMFUtilities.FileHelper.EnsurePowerPointApplicationObject()

            Dim result As String = OpenFile(fileUrl, webUrl, listId, openAsReadonly, isCheckedOutToSomeoneElse, app)
            'Must be done at top level to preserve activation from stacking
            If app IsNot Nothing Then
                DMFUtilities.FileHelper.SetOpenedPowerPointWindowToForeground(app)
            End If
            Return result

        End Function

        ''' <summary>
        ''' Differs from Word and Excel by first looking for the file among the presentations
        ''' already open in this instance. If it is found, the presentation is activated and
        ''' recorded, and the template question, checkout and open are all skipped.
        ''' </summary>
        Public Shared Function OpenFile(fileUrl As String, webUrl As String, listId As String, openAsReadonly As Boolean, isCheckedOutToSomeoneElse As Boolean, ByRef app As Microsoft.Office.Interop.PowerPoint.Application) As String
            Try

                Dim localPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = GetExistingOpenedPresentation(app, fileUrl)

                If localPresentation IsNot Nothing Then
                    ActivateExistingOpenedPresentation(localPresentation)
                    SaveFileToRecentFiles(webUrl, fileUrl, listId, Nothing)
                    Return String.Empty
                End If

                Dim templateResult As (verified As Boolean, isOfficeTemplate As Boolean) = VerifyOfficeDocumentTemplateHandling(fileUrl)

                ' NameOf(PowerPoint) yields "PowerPoint", which the checkout decision upper-cases
                ' to POWERPOINT.
                Dim verifyCheckoutResult = EnsureCheckoutForOfficeApp(fileUrl, webUrl, openAsReadonly, templateResult.isOfficeTemplate, NameOf(PowerPoint))
                If verifyCheckoutResult.verified = False Then
                    Return String.Empty
                End If

                openAsReadonly = verifyCheckoutResult.openAsReadonly

                ' The app is shown, maximized and activated outside any inner Try, so a failure
                ' here reaches the outer Catch and returns the unable-to-open message.
                app.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                app.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
                app.Activate()

                ' For a template the user chose to use, Presentations.Open runs with ReadOnly
                ' False, Untitled True and WithWindow True, opening an untitled presentation based
                ' on the file. Otherwise PresentationOpen reconciles the modes. The If operator
                ' evaluates only the branch it picks.
                Try
                    'open it
                    localPresentation = If(templateResult.isOfficeTemplate, app.Presentations.Open(fileUrl, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoTrue), PresentationOpen(app, fileUrl, webUrl, openAsReadonly, isCheckedOutToSomeoneElse))
                Catch ex As Exception
                    DMFUtilities.Trace.WriteError($"Exception attempting to open Presentation {ex}")
                    ' An empty result from HandleOpenFileError leads to a single forced read-only
                    ' retry, whose own failure reaches the outer Catch.
                    Dim handleError As String = HandleOpenFileError(ex, fileUrl, openAsReadonly)
                    If Not String.IsNullOrEmpty(handleError) Then
                        Return handleError
                    End If

                    'might be a "Macros in this presentation are disabled or no macros are present" - try again open as read only
                    localPresentation = PresentationOpen(app, fileUrl, webUrl, True, isCheckedOutToSomeoneElse)
                End Try

                ' ActivePresentation is used when the open returned Nothing; if it throws, the
                ' outer Catch handles it.
                localPresentation = If(localPresentation, app.ActivePresentation)

                If localPresentation Is Nothing Then
                    DMFUtilities.Trace.WriteWarning($"{NameOf(OpenFile)} Presentation is nothing. Presentation may be opened but not returned. Cannot set checkout contidtions.")
                    Return String.Empty
                End If

                ' May replace app through ByRef with the presentation's own application.
                VerifyPresentationAppMatchesReferenceApp(localPresentation, app)

                'verify check in prompt
                If Not openAsReadonly Then
                    EnsureCheckInPromptingConditions(localPresentation)
                End If

                ' Unlike Word and Excel, there is no Office recent-list step; only the local
                ' service records the file.
                SaveFileToRecentFiles(webUrl, fileUrl, listId, Nothing)

                ' send back an empty string on success
                Return String.Empty
            Catch ex As Exception
                ' send back an error message
                DMFUtilities.Trace.WriteError(ex)
                Return DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileUrl)
            End Try
        End Function

        Private Shared Function PresentationReadOnlyRecommended(presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
            ' The typed overload forwards to the Object one, so ReadOnlyRecommended is read
            ' through late binding.
            Return PresentationReadOnlyRecommended(CType(presentation, Object))
        End Function

        ''' <summary>
        ''' Returns False for a null presentation or a failed read; a failed read also logs a
        ''' warning.
        ''' </summary>
        Private Shared Function PresentationReadOnlyRecommended(presentationObject As Object) As Boolean
            Try
                If presentationObject Is Nothing Then
                    Return False
                End If

                Return presentationObject.ReadOnlyRecommended
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' When the presentation lives in another instance, the reference instance is quit and
        ''' released only if it holds no presentations, and app then points at the presentation's
        ''' instance. Failures are logged as warnings.
        ''' </summary>
        Private Shared Sub VerifyPresentationAppMatchesReferenceApp(presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef app As Microsoft.Office.Interop.PowerPoint.Application)
            Try
                If Not app.Equals(presentation.Application) Then
                    If app.Presentations Is Nothing OrElse app.Presentations.Count <= 0 Then
                        app.Quit()
                        Marshal.ReleaseComObject(app)
                    End If
                    app = presentation.Application
                End If
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Matches FullName against the URL ignoring case. A null URL matches nothing, and a
        ''' failure is logged and returns Nothing.
        ''' </summary>
        Private Shared Function GetExistingOpenedPresentation(app As Microsoft.Office.Interop.PowerPoint.Application, fileUrl As String) As Microsoft.Office.Interop.PowerPoint.Presentation
            Try
                If app?.Presentations Is Nothing Then
                    Return Nothing
                End If

                For Each presentation As Microsoft.Office.Interop.PowerPoint.Presentation In app.Presentations
                    If presentation.FullName.Equals(fileUrl, StringComparison.OrdinalIgnoreCase) Then
                        Return presentation
                    End If

                Next

                Return Nothing
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Activates the presentation's first window (index 1) and then its application. A
        ''' presentation with no window throws, and that is only logged.
        ''' </summary>
        Private Shared Sub ActivateExistingOpenedPresentation(openedPresentation As Microsoft.Office.Interop.PowerPoint.Presentation)
            Try
                openedPresentation.Windows.Item(1).Activate()
                openedPresentation.Application.Activate()
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Ensures Open File completion conditions are satisfied in specific error cases.
        ''' </summary>
        ''' <param name="ex">The exception to detect</param>
        ''' <param name="fileUrl">The file path</param>
        ''' <param name="openAsReadOnly">Indicates if file is being openned as readonly</param>
        ''' <returns>An error message if file open is unhandled, string.Empty if file open completion should be permitted.</returns>
        Private Shared Function HandleOpenFileError(ex As Exception, fileUrl As String, openAsReadOnly As Boolean) As String
            ' 9105 returns the too-long message with 255 filled into its format.
            If ex.HResult = 9105 Then 'cant reproduce in PowerPoint
                'File too long
                Return String.Format(System.Windows.Application.Current.Resources("_DMF_OfficeFileTooLong").ToString(), 255)
            End If

            ' HResult 0, 4198 or -2147467259 gives empty for a writable open, so the caller
            ' retries read-only, and the unable-to-open message for a read-only one. Every other
            ' code returns unable-to-open with the exception text. For example 4198 with
            ' openAsReadOnly False returns empty.
            Dim fileName As String = DMFUtilities.UrlUtility.GetLeafName(fileUrl)
            If ex.HResult = 0 OrElse 'couldn't reproduce in 365 with file removed
                ex.HResult = 4198 OrElse 'File does not exist
                ex.HResult = -2147467259 Then 'Cannot load this file. Please refer to the list of supported file types.
                If openAsReadOnly = True Then
                    Return $"{DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileName)}{vbCrLf}{ex.Message}"
                End If
                Return String.Empty
            End If

            Return $"{DMFUtilities.DMFLanguageCentre.P230_UnableToOpenFileX(fileName)}{vbCrLf}{ex.Message}"

        End Function

        ''' <summary>
        ''' Acts only when the PowerPoint auto-checkout setting is on and the presentation exists
        ''' and is writable. The MsoTriState ReadOnly value is used as a Boolean, so any non-zero
        ''' value skips the change.
        ''' </summary>
        Shared Sub EnsureCheckInPromptingConditions(presentation As Microsoft.Office.Interop.PowerPoint.Presentation)
            Try
                If Not DMFUtilities.DMFSettings.Current.AutoCheckOutPowerPointPresentationsOnOpen.Value Then
                    'setting false, do not change prompting conditions
                    Return
                End If

                If presentation Is Nothing Then
                    'object unavailable
                    Return
                End If

                If presentation.ReadOnly Then
                    'read only - not valid conditions
                    Return
                End If

                'Alternate set condition (works but creates an object, which is undesired: https://docs.microsoft.com/en-us/office/vba/api/microsoft.office.interop.powerpoint.shape)
                'Using SlideRange.Shapes is important in this method because this uses a 'Selection' in Word that is not possible to obtain in PowerPoint
                Dim newLine = presentation.Application.ActiveWindow.Selection.SlideRange.Shapes.AddLine(0, 0, 5, 0)
                ' Select with msoTrue replaces the current selection, so the ShapeRange deleted
                ' next holds only the new line. The presentation records a change and no extra
                ' shape remains. Without a slide selection in the active window, this throws and
                ' is logged.
                newLine.Select(Microsoft.Office.Core.MsoTriState.msoTrue)
                presentation.Application.ActiveWindow.Selection.ShapeRange.Delete()

            Catch ex As Exception
                DMFUtilities.Trace.WriteError($"{ex}")
            End Try
        End Sub

        ''' <summary>
        ''' Clears the temp copies, saves the active presentation into temp\Upload with alerts off,
        ''' copies it to the temp root and uploads that copy. The properties dictionary starts from
        ''' the parsed root and is then filled from server properties. Returns Cancel or OK by the
        ''' same rule as Word.
        ''' </summary>
        Public Async Function BounceFileAsync(presentation As Object, ServerProperties As ServerProperties, originalFileProperties As Dictionary(Of String, String), listfullurl As String, listname As String, site As String, filename As String, fileformat As Integer, server As ServiceTypes.Server, siteUrl As String, cultureInfo As Globalization.CultureInfo) As Task(Of DialogResult)
            _currentDoc = presentation
            _currentApp = _currentDoc.Application
            Dim nodeProperties As XmlNode = getProperties(_currentApp, filename)
            Dim properties As Dictionary(Of String, String) = OfficeFileHelper.ParseProperties(nodeProperties)
            If Not Directory.Exists(String.Format("{0}\Upload", DMFUtilities.WindowsUtils.TempLocation())) Then
                Directory.CreateDirectory(String.Format("{0}\Upload", DMFUtilities.WindowsUtils.TempLocation()))
            End If
            Dim strLocalFileName As String = String.Format("{0}\{1}", DMFUtilities.WindowsUtils.TempLocation(), filename)
            Dim strTempLocalFileName As String = String.Format("{0}\Upload\{1}", DMFUtilities.WindowsUtils.TempLocation(), filename)
            _localFilePath = strLocalFileName
            _tempLocalFilePath = strTempLocalFileName

            ' The temp-root copy is left alone when the open presentation's FullName equals that
            ' path exactly; the comparison is case-sensitive.
            If _currentDoc.Fullname <> strLocalFileName Then
                If File.Exists(strLocalFileName) Then
                    Try
                        File.Delete(strLocalFileName)
                    Catch ex As System.Exception
                    End Try
                End If
            End If

            If File.Exists(strTempLocalFileName) Then
                Try
                    File.Delete(strTempLocalFileName)
                Catch ex As System.Exception
                End Try
            End If
            ' Alerts are turned off before the Try, and the Finally turns them back on after the
            ' save and copy, whether or not they succeed.
            _currentApp.DisplayAlerts = False

            Try
                ' Saves ActivePresentation rather than _currentDoc, so the presentation passed in
                ' must be the active one. The file format comes from ppGetFileFormat applied to
                ' the target filename.
                _currentApp.Activepresentation.SaveAs(strTempLocalFileName, rallavik.office.utilities.PowerPointPresentation.ppGetFileFormat(filename))

                If File.Exists(strLocalFileName) Then
                    Try
                        File.Delete(strLocalFileName)
                    Catch ex As System.Exception
                    End Try
                End If
                ' Copy does not overwrite, so it throws if the earlier delete failed.
                File.Copy(strTempLocalFileName, strLocalFileName)

            Finally
                _currentApp.DisplayAlerts = True
            End Try

            Dim bounceFileUploader As ListFileUploader = New OfficeBounceFileUploader(listfullurl, listname, server)

            ' DelayConfirm and IsBounceFile are set only after InitializeAsync in this class.
            Await bounceFileUploader.InitializeAsync()

            bounceFileUploader.IsBounceFile = True
            bounceFileUploader.DelayConfirm = True
            AddHandler bounceFileUploader.uploadCompleted, AddressOf uploadCompleted
            bounceFileUploader.DeleteLocalFilesOnComplete()

            ' Server properties fill only keys not already present, compared ignoring case.
            For Each p As ServerProperty In ServerProperties
                If Not properties.ContainsKey(p.InternalName) Then
                    properties.Add(p.InternalName, p.Value)
                End If
            Next

            'This duplicates logic that is already called within UploadFilesAsync and should be centralized and verified to avoid duplicates
            properties = bounceFileUploader.InitializeServerProperties(properties, originalFileProperties)

            Dim uploadFilesWithProperties As New List(Of ListFileUploader.FileWithProperties)
            'put onto queue
            uploadFilesWithProperties.Add(New ListFileUploader.FileWithProperties(New FileInfo(strLocalFileName), properties, server))

            Await bounceFileUploader.UploadFilesAsync(uploadFilesWithProperties)

            If (bounceFileUploader.CancelledFileInfos IsNot Nothing) AndAlso bounceFileUploader.CancelledFileInfos.Count > 0 AndAlso CType(bounceFileUploader.CancelledFileInfos.First(), Profiling.IFileUpload).Cancelled Then
                Return DialogResult.Cancel

            End If

            Return DialogResult.OK

        End Function

        ''' <summary>
        ''' Cancel, an empty upload list and an upload error each close the bounced presentation,
        ''' reopen the local copy and delete the Upload copy before confirming. On success, alerts
        ''' are turned off while the server copy is handled and turned back on in the inner Finally.
        ''' </summary>
        Private Async Sub uploadCompleted(ByVal sender As Object, ByVal e As ListFileUploader.UploadCompleteEventArgs)
            Dim bounceFileUploader As ListFileUploader = Nothing
            Try
                bounceFileUploader = sender
                If e.Cancel = True Then

                    'close presentation
                    _currentDoc.Close()
                    'reopen previewed file
                    ReopenLocal()
                    'delete tempFile
                    File.Delete(_tempLocalFilePath)
                    bounceFileUploader.ShowConfirmDialog()
                    Return
                End If

                ' Checked separately from Cancel, but handled the same way.
                If bounceFileUploader.UploadFileInfos.Count = 0 Then

                    'close presentation
                    _currentDoc.Close()
                    'reopen previewed file
                    ReopenLocal()
                    'delete tempFile
                    File.Delete(_tempLocalFilePath)
                    bounceFileUploader.ShowConfirmDialog()
                    Return
                End If
                'after the files are uploaded, open the server version back in office.
                Dim uploadedFile As ListFileUploader.UploadFileInfo = bounceFileUploader.UploadFileInfos(0)
                Dim newFileUrl As String = bounceFileUploader.UploadFileInfos(0).destinationFilePath
                If uploadedFile.Error IsNot Nothing Then
                    'something went wrong, do not open the new version
                    'close presentation
                    _currentDoc.Close()
                    'reopen previewed file
                    ReopenLocal()
                    'delete tempFile
                    File.Delete(_tempLocalFilePath)
                    bounceFileUploader.ShowConfirmDialog()
                    Return
                Else

                    _currentApp.displayalerts = False
                    Try
                        ' The checkout runs only when e.Lfu.IsBounceFile is False; a checkout
                        ' failure is only logged.
                        If Not e.Lfu.IsBounceFile Then
                            Dim dmfServiceObject As ServiceProxy.DMFServiceClient
                            Try
                                dmfServiceObject = New ServiceProxy.DMFServiceClient(uploadedFile.destinationFilePath, bounceFileUploader.Server)
                                dmfServiceObject.CheckOut(uploadedFile.destinationFilePath, String.Empty, String.Empty)
                            Catch ex As Exception
                                DMFUtilities.Trace.WriteWarning("Failed to checkout file on Open. " & ex.ToString)
                            End Try

                        End If
                        ' A PDF destination opens through FileHelper.OpenFile and leaves the
                        ' bounced presentation and temp files as they are.
                        If DMFUtilities.FileHelper.IsSupportedPdfType(newFileUrl) Then
                            Await DMFUtilities.FileHelper.OpenFile(bounceFileUploader.WebUrl, newFileUrl)
                        Else

                            ' The server copy opens writable before the bounced presentation is
                            ' closed, so activePresentation on the next line is the new one,
                            ' marked unsaved.
                            _currentApp.Presentations.Open(FileName:=uploadedFile.destinationFilePath, ReadOnly:=False)
                            _currentApp.activePresentation.saved = False
                            ' Closing first releases the Upload copy, which the bounced
                            ' presentation has been using since SaveAs, so the deletes that follow
                            ' can succeed.
                            _currentDoc.Close()
                            File.Delete(_tempLocalFilePath)
                            File.Delete(_localFilePath)
                        End If
                    Finally
                        _currentApp.displayalerts = True
                    End Try
                End If
                ' Reached only on the success path; every other path confirms before returning.
                ' The uploader is disposed in the Finally whatever the outcome.
                bounceFileUploader.ShowConfirmDialog()
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
                DMFUtilities.DMFMessageBox.ShowError()
            Finally
                If Not IsNothing(bounceFileUploader) Then
                    bounceFileUploader.Dispose()
                    bounceFileUploader = Nothing
                End If
            End Try
        End Sub

    End Class

End Class
