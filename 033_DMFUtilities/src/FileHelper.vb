Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports DMFUtilities.RunningObjectTableHelper
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes.ServiceContracts

''' <summary>
''' All members are Shared and the class keeps no mutable state of its own. Settings are read from
''' DMFSettings and registry values from DMFRegistryInterface on every call, so a change takes
''' effect on the next open.
''' </summary>
Public Class FileHelper

#Region "Declarations"

    ''' <summary>
    ''' Fixed subfolder name that TempDownloadDirectory appends to the user's temp path, so
    ''' downloads from this class share one folder. The name is used exactly as written.
    ''' </summary>
    Private Const TempFolder = "{57B8E1EB-EA68-421D-B84C-60112BCDDC06}"

    ''' <summary>
    ''' ProgIDs passed to CreateObject, GetObject and Marshal.GetActiveObject to start a new Office
    ''' application or attach to one that is already running.
    ''' </summary>
    Private Const WordAppObjectName = "Word.Application"
    Private Const ExcelAppObjectName = "Excel.Application"
    Private Const PowerPointAppObjectName = "PowerPoint.Application"

    ''' <summary>
    ''' Extensions are stored without the leading dot. IsOfType adds the dot and compares against
    ''' the end of the path, ignoring case.
    ''' </summary>
    Private Shared ReadOnly WordNonTemplateTypes() As String = {"doc", "docx", "docm"}
    Private Shared ReadOnly WordTemplateTypes() As String = {"dot", "dotx", "dotm"}

    Private Shared ReadOnly ExcelNonTemplateTypes() As String = {"xlsx", "xlsm", "xlsb", "xls", "xlam", "xla"}
    Private Shared ReadOnly ExcelTemplateTypes() As String = {"xltm", "xlt", "xltx"}

    ''' <summary>
    ''' IsPowerPointTemplateType matches against this array (potx, potm, pot).
    ''' IsSupportedPowerPointType accepts the union of both PowerPoint arrays.
    ''' </summary>
    Private Shared ReadOnly PowerPointNonTemplateTypes() As String = {"potx", "potm", "pot"}
    Private Shared ReadOnly PowerPointTemplateTypes() As String = {"pptx", "pptm", "ppsx", "ppsm", "ppt", "pps"}

    Private Shared ReadOnly SupportedPdfTypes() As String = {"pdf", "pdfx"}

    ''' <summary>
    ''' Matches the Win32 MAX_PATH limit. EnsureValidLengthFilePath and DeleteFile add the \\?\
    ''' prefix to any local path longer than this.
    ''' </summary>
    Private Const MaxPathLength As Integer = 260

    ''' <summary>
    ''' Longest URL the OpenXxxWithApp methods hand to the Office object model. A longer URL goes
    ''' straight to the registry command-line route.
    ''' </summary>
    Private Const MaxOfficeUrlLength As Integer = 255

#Region "API to Launch Default Program"
    ''' <summary>
    ''' Shell launch used by OpenWebPageInBrowser. The return value is only logged; under the Win32
    ''' contract a value greater than 32 means the shell accepted the request.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function ShellExecute(ByVal hwnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String,
                                         ByVal lpParameters As String, ByVal lpDirectory As String,
                                         ByVal nShowCmd As Integer) As Integer
    End Function
#End Region

#Region "API To Set Window To Foreground"
    ''' <summary>
    ''' Public so other code can raise a window. DownloadAndOpenFileVersion and
    ''' SetWindowToForeground call it only with a handle already checked to be non-zero.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function SetForegroundWindow(hWnd As IntPtr) _
        As Boolean
    End Function

    ''' <summary>
    ''' Finds a top-level window by class name and exact title. SetOfficeWindowToForeground polls
    ''' it, and a zero result means no such window exists yet.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function FindWindow(ByVal lpClassName As [String], ByVal lpWindowName As [String]) _
        As IntPtr
    End Function
#End Region

    ''' <summary>
    ''' TryOpenFileWithActiveXControl refuses paths longer than this before it reads any setting.
    ''' </summary>
    Private Const ShortPathCharacterLimit As Integer = 229

    ''' <summary>
    ''' ConvertShortPathToLongPath calls this twice: first with no buffer to learn the length
    ''' needed, then with a buffer of that size. A zero return means the call failed.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function GetLongPathName(lpszShortPath As String, lpszLongPath As StringBuilder,
                                            cchBuffer As Integer) _
        As Integer
    End Function

#Region "API FOR GETTING FILE EXTENSIONS"
    ''' <summary>
    ''' Shell association lookup behind GetApplicationForFileType. Both strings are passed ByRef as
    ''' VB strings. pcchOut is in/out: when the buffer is too small, the call reports the required
    ''' character count in it.
    ''' </summary>
    <DllImport("Shlwapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function AssocQueryString(ByVal flags As ASSOCF, ByVal str As ASSOCSTR,
                                            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszAssoc As String,
                                            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszExtra As String,
                                            <Out> pszOut As StringBuilder,
                                            <[In](), Out()> ByRef pcchOut As IntPtr) _
        As IntPtr
    End Function

    ''' <summary>
    ''' Flag values follow the Win32 ASSOCF constants and can be combined with Or.
    ''' ASSOCF_INIT_BYEXENAME and ASSOCF_OPEN_BYEXENAME share the value &amp;H2.
    ''' </summary>
    Public Enum ASSOCF
        ASSOCF_NONE = &H0
        ASSOCF_INIT_NOREMAPCLSID = &H1
        ASSOCF_INIT_BYEXENAME = &H2
        ASSOCF_OPEN_BYEXENAME = &H2
        ASSOCF_INIT_DEFAULTTOSTAR = &H4
        ASSOCF_INIT_DEFAULTTOFOLDER = &H8
        ASSOCF_NOUSERSETTINGS = &H10
        ASSOCF_NOTRUNCATE = &H20
        ASSOCF_VERIFY = &H40
        ASSOCF_REMAPRUNDLL = &H80
        ASSOCF_NOFIXUPS = &H100
        ASSOCF_IGNOREBASECLASS = &H200
        ASSOCF_INIT_IGNOREUNKNOWN = &H400
        ASSOCF_INIT_FIXED_PROGID = &H800
        ASSOCF_IS_PROTOCOL = &H1000
        ASSOCF_INIT_FOR_FILE = &H2000
    End Enum

    ''' <summary>
    ''' Values follow the Win32 ASSOCSTR order. GetApplicationForFileType uses ASSOCSTR_EXECUTABLE
    ''' to get the program registered for an extension.
    ''' </summary>
    Public Enum ASSOCSTR
        ASSOCSTR_COMMAND = 1
        ASSOCSTR_EXECUTABLE = 2
        ASSOCSTR_FRIENDLYDOCNAME = 3
        ASSOCSTR_FRIENDLYAPPNAME = 4
        ASSOCSTR_NOOPEN = 5
        ASSOCSTR_SHELLNEWVALUE = 6
        ASSOCSTR_DDECOMMAND = 7
        ASSOCSTR_DDEIFEXEC = 8
        ASSOCSTR_DDEAPPLICATION = 9
        ASSOCSTR_DDETOPIC = 10
        ASSOCSTR_INFOTIP = 11
        ASSOCSTR_QUICKTIP = 12
        ASSOCSTR_TILEINFO = 13
        ASSOCSTR_CONTENTTYPE = 14
        ASSOCSTR_DEFAULTICON = 15
        ASSOCSTR_SHELLEXTENSION = 16
        ASSOCSTR_DROPTARGET = 17
        ASSOCSTR_DELEGATEEXECUTE = 18
        ASSOCSTR_SUPPORTED_URI_PROTOCOLS = 19
        ASSOCSTR_PROGID = 20
        ASSOCSTR_APPID = 21
        ASSOCSTR_APPPUBLISHER = 22
        ASSOCSTR_APPICONREFERENCE = 23
        ASSOCSTR_MAX = 24
    End Enum
#End Region

#End Region

#Region "Temp Download Folder"

    ''' <summary>
    ''' Returns the folder for downloaded copies and creates it on first use. If the existence check
    ''' or the creation throws (for example, access denied), it falls back to the root of the temp
    ''' path, so callers always get a directory string.
    ''' </summary>
    Shared Function TempDownloadDirectory() As String
        Dim sTempDir As String

        sTempDir = Path.Combine(Path.GetTempPath, TempFolder)

        Try
            ' Create directory if it does not exist
            Dim newDir As New DirectoryInfo(sTempDir)
            If Not newDir.Exists Then
                FileSystem.MkDir(sTempDir)
            End If
        Catch ex As Exception
            ' Default to root of user's temp directory
            sTempDir = Path.GetTempPath()
        End Try

        Return sTempDir

    End Function

#End Region

#Region "File Type Helper Functions"
    ''' <summary>
    ''' Dispatches on the file extension only, checking Word first, then Excel (csv counts only when
    ''' OpenCsvInExcel is on), then PowerPoint. Any other extension is silently ignored, and the
    ''' object returned by each ReadOnly helper is discarded.
    ''' </summary>
    Public Shared Sub OpenOfficeDocumentReadOnly(path As String)
        If IsSupportedWordType(path) Then
            OpenWordDocumentReadOnly(path)
        ElseIf IsSupportedExcelType(path) Then
            OpenExcelWorkbookReadOnly(path)
        ElseIf IsSupportedPowerPointType(path) Then
            OpenPowerPointPresentationReadOnly(path)
        End If
    End Sub

    ''' <summary>
    ''' Attempt to open the file directly from a UNC path configured for SharePoint,
    ''' either via a named UNC path or pinned on the current computer.
    ''' </summary>
    ''' <param name="fileUrl">
    ''' A string that specifies the site-relative, web-relative or absolute URL of the file to be opened.
    ''' </param>
    Private Shared Function TryOpenDirectFromUncPath(fileUrl As String) As Boolean
        Try
            ' Returns False without contacting the local service when the setting is off or the
            ' URL is a version history link. Only the service decides whether a UNC mapping exists
            ' for the URL.
            If Not DMFSettings.Current.OpenFilesDirectFromUNCPath.Value Then
                Trace.WriteInformation($"OpenFilesDirectFromUNCPath=False")
                Return False
            End If
            If (UrlUtility.IsSharePointFileHistoryUrl(fileUrl)) Then
                Trace.WriteInformation("Url is a history link")
                Return False
            End If
            Trace.WriteInformation("Invoking OpenWithUncPath")
            Dim result = False
            ' result stays False unless the callback runs and assigns the proxy's answer. Any
            ' exception, including a service failure, is logged as a warning and reported as
            ' False, so callers move on to the next open method.
            ServiceClient.LocalServiceAsync.RunOnChannel(Sub(proxy) result = proxy.TryOpenWithUncPath(fileUrl))
            Return result
        Catch exception As Exception
            Trace.WriteWarning($"{NameOf(TryOpenDirectFromUncPath)} - {exception}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' If the fileUrl is an unc path configured for SharePoint, ensure the corresponding cookies are set, and return the UNC path.
    ''' Otherwise, return the fileUrl.
    ''' If the URL is a history URL, leave the URL as is.
    ''' </summary>
    Public Shared Function EnsureUncPathAndCookies(fileUrl As String) As String
        ' Starts as String.Empty. If the service callback never assigns a value, the caller gets
        ' an empty string rather than the original URL. The UNC mapping and cookie handling happen
        ' entirely inside the local service.
        Dim uncPath = String.Empty
        ServiceClient.LocalServiceAsync.RunOnChannel(Sub(proxy) uncPath = proxy.EnsureUncPathAndCookies(fileUrl))
        Return uncPath
    End Function

    ''' <summary>
    ''' Hands the URL to the shell's "open" verb, which starts the default handler for its scheme,
    ''' such as a browser for http links. Blank input is logged and ignored. Exceptions from the
    ''' native call are logged as warnings and never rethrown.
    ''' </summary>
    Public Shared Sub OpenWebPageInBrowser(encodedUrl As String)
        Try

            If String.IsNullOrWhiteSpace(encodedUrl) Then
                Trace.WriteInformation("Url is empty.")
                Exit Sub
            End If

            ' nShowCmd 1 is SW_SHOWNORMAL. A zero hwnd and null parameters and working directory
            ' leave those choices to the shell.
            Dim result As Integer = ShellExecute(IntPtr.Zero, "open", encodedUrl, Nothing, Nothing, 1)
            Trace.WriteInformation($"ShellExecuteA:{result}")

        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file with the SharePoint Open XML ActiveX control
    ''' </summary>
    ''' <param name="path">The full URL of the file to be opened. </param>
    ''' <param name="openAsReadOnly">When true, the file will be opened as ReadOnly.</param>
    Public Shared Function TryOpenFileWithActiveXControl(path As String, openAsReadOnly As Boolean) _
        As Boolean

        ' Checks run cheapest first, and each logs its reason; the helper process starts only when
        ' all of them pass. History links never use the control, so callers fall back to download
        ' or registry opening for them.
        If UrlUtility.IsSharePointFileHistoryUrl(path) Then
            Trace.WriteInformation("Url is a history link")
            Return False
        End If

        ' Example: a 230-character URL is rejected here, while a 229-character URL goes on to the
        ' setting checks.
        If (path?.Length > ShortPathCharacterLimit) Then
            Trace.WriteInformation($"Path '{path}' exceeds character limit for opening with ActiveX control.")
            Return False
        End If


        ' PDFs are gated only by EnableSharePointActiveXControlForOpenPDF. Every other type is
        ' gated by the read-only or read/write setting that matches openAsReadOnly.
        If Not IsSupportedPdfType(path) Then

            If Not openAsReadOnly AndAlso Not DMFSettings.Current.EnableSharePointActiveXControlForOpen.Value Then
                Trace.WriteInformation("openAsReadOnly=True EnableSharePointActiveXControlForOpen=False")
                Return False
            End If

            If openAsReadOnly AndAlso (Not DMFSettings.Current.EnableSharePointActiveXControlForOpenReadOnly.Value) Then
                Trace.WriteInformation("openAsReadOnly=True EnableSharePointActiveXControlForOpenReadOnly=False")
                Return False
            End If

            ' When OpenCsvInExcel is set, CSV files skip the control, so they reach Excel through
            ' the Office open path instead.
            If path.EndsWith(".csv", StringComparison.CurrentCultureIgnoreCase) AndAlso
                        DMFSettings.Current.OpenCsvInExcel.Value Then
                Trace.WriteInformation($"OpenCsvInExcel=true")
                Return False
            End If

        Else

            If Not DMFSettings.Current.EnableSharePointActiveXControlForOpenPDF.Value Then
                Trace.WriteInformation($"EnableSharePointActiveXControlForOpenPDF=False")
                Return False
            End If

        End If

        Try
            Trace.WriteInformation("Invoking VelriZo.exe")

            ' The helper executable must sit in the same folder as this assembly. If it is
            ' missing, the method returns False and the caller falls back.
            If Not File.Exists(IO.Path.Combine(ReflectionHelper.GetAssemblyPath(), "VelriZo.exe")) Then
                Trace.WriteInformation("Could not find VelriZo.exe")
                Return False
            End If

            Dim fileLauncherProcess As New Process()
            fileLauncherProcess.StartInfo.Arguments = If(openAsReadOnly, $"""{path}"" -openactivex -readonly", $"""{path}"" -openactivex")
            fileLauncherProcess.StartInfo.FileName = IO.Path.Combine(ReflectionHelper.GetAssemblyPath(), "VelriZo.exe")
            fileLauncherProcess.StartInfo.CreateNoWindow = True
            fileLauncherProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            fileLauncherProcess.EnableRaisingEvents = True
            ' Returns True as soon as the process starts. It neither waits for the helper nor
            ' learns whether the document actually opened. An exception from Start is logged and
            ' becomes False.
            fileLauncherProcess.Start()

            Trace.WriteInformation("VelriZo.exe invoked.")
            Return True
        Catch ex As Exception
            Trace.WriteError(ex.ToString())
        End Try
        Return False
    End Function

#End Region

#Region "Open SharePoint Files"

    Private Shared Function OpenOfficeDocumentAsProcess(url As String, appExecutableName As String) As Boolean
        Dim openAsProcess = DMFSettings.Current.OpenDocsAsProcess.Value
        Trace.WriteInformation($"{NameOf(OpenOfficeDocumentAsProcess)} - OpenDocsAsProcess:{openAsProcess}")
        If Not openAsProcess Then Return False
        Process.Start("rundll32.exe", $"shell32.dll, ShellExec_RunDLL {appExecutableName}.exe ""{url}""")
        Return True
    End Function

    ''' <summary>
    ''' Used only when UseOneDriveToOpenOfficeDocuments is on. Opens through an Office URI scheme
    ''' such as ms-word, where "ofe|u|" asks for open-for-edit of the encoded absolute URL that
    ''' follows. History links are excluded because they are opened read-only elsewhere.
    ''' Process.Start on the URI relies on the registered protocol handler.
    ''' </summary>
    Private Shared Function OpenOfficeDocumentUsingProtocolHandler(url As String, handler As String) As Boolean
        If Not DMFSettings.Current.UseOneDriveToOpenOfficeDocuments.Value Then Return False
        If UrlUtility.IsSharePointFileHistoryUrl(url) Then Return False
        Trace.WriteInformation($"Using protocol handler {handler} to open {url}")
        Dim encodedUrl = UrlUtility.CreateEncodedAbsoluteUri(url)
        Process.Start($"{handler}:ofe|u|{encodedUrl}|a|App")
        Return True
    End Function

    ''' <summary>
    ''' Opens a SharePoint document in Word.
    ''' </summary>
    ''' <param name="url">a String value.</param>
    ''' <param name="openAsReadOnly">a Boolean value.</param>
    Public Shared Sub OpenWordDocument(url As String, openAsReadOnly As Boolean)

        ' Tries the open routes in a fixed order and stops at the first that takes the request:
        ' Office URI handler, separate process, then the read-only ActiveX/registry path for
        ' read-only or history URLs. Otherwise it uses Word automation, with a registry
        ' command-line fallback when no Word instance is available. Every exception, including a
        ' Word start timeout, is logged here.
        Try
            If OpenOfficeDocumentUsingProtocolHandler(url, "ms-word") Then Return
            If OpenOfficeDocumentAsProcess(url, "winword") Then Return
            If openAsReadOnly OrElse UrlUtility.IsSharePointFileHistoryUrl(url) Then
                OpenWordDocumentReadOnly(url)
            Else
                Dim app = EnsureWordApplicationObject()
                If app Is Nothing Then
                    Trace.WriteWarning($"{NameOf(EnsureWordApplicationObject)} returned nothing. Attempting method {NameOf(GetWordDocumentUsingRegistryArgs)}")
                    OpenWordDocumentUsingRegistryArgs(url, False)
                Else
                    ' The app is made visible before the open so the document appears in a window
                    ' the user can see. The returned Document is not used here.
                    app.Visible = True
                    OpenWordDocumentWithApp(app, url, False)
                End If
            End If
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens through the supplied Word instance in stages. A history URL takes the read-only route,
    ''' and an over-long URL or leaf name takes the registry command line. Otherwise it tries
    ''' Documents.Open with the raw URL, and if that fails, with the encoded absolute URL. The
    ''' encoded retry happens only when the URL has characters SharePoint Online treats specially.
    ''' Returns Nothing when the final attempt fails.
    ''' </summary>
    Public Shared Function OpenWordDocumentWithApp(app As Word.Application, url As String,
                                                   openAsReadOnly As Boolean) _
        As Word.Document
        Trace.WriteInformation($"{NameOf(OpenWordDocumentWithApp)} - Url:{url} ReadOnly:{openAsReadOnly}")

        If UrlUtility.IsSharePointFileHistoryUrl(url) Then Return OpenWordDocumentReadOnly(url)

        Dim fileName = UrlUtility.GetLeafName(url)

        ' The leaf-name limit comes from DMFStringProcessing for each application. Example: a
        ' 300-character URL skips automation even with a short file name, because 300 > 255.
        Dim maxLength = DMFStringProcessing.GetMaxFilenameLengthForProcess("Word")
        If url.Length > MaxOfficeUrlLength OrElse fileName.Length > maxLength Then
            Trace.WriteWarning(
                $"{NameOf(OpenWordDocumentWithApp)} - FileNameLength:{fileName.Length} > {maxLength} Or Url ""{url}"" is longer than {MaxOfficeUrlLength} characters. Expect issues.")
            Return GetWordDocumentUsingRegistryArgs(url, openAsReadOnly)
        End If

        Try
            Return _
                app.Documents _
                    .Open(FileName:=url, ReadOnly:=openAsReadOnly)
        Catch ex As Exception
            Trace.WriteError($"{NameOf(OpenWordDocumentWithApp)} - {ex}")
        End Try
        ' If the raw URL failed and has no special characters, the encoded form would be the same
        ' request, so the method goes straight to the registry command line.
        If Not FileUtils.HasSpecialCharactersForSharePointOnline(url) Then
            Trace.WriteWarning(
                $"{NameOf(OpenWordDocumentWithApp)} - Failed to open document and Url does not contain special characters. Cannot open document at url {url}")
            Return GetWordDocumentUsingRegistryArgs(url, openAsReadOnly)
        End If
        'if the file has a backslash in the name it won't open correctly.
        'change the backslash to %5c so it will open
        'more details https://support.office.com/en-ie/article/File-names-containing-apostrophes-or-special-characters-aren-t-found-in-SharePoint-Server-c26ad85d-582d-4daa-ae44-246200787f6e?ui=en-US&rs=en-IE&ad=IE
        Try
            ' AbsoluteUri percent-encodes characters such as spaces and backslashes before the
            ' second Documents.Open.
            Dim absoluteUrl = UrlUtility.CreateUri(url).AbsoluteUri
            Return _
                app.Documents _
                        .Open(FileName:=absoluteUrl, ReadOnly:=openAsReadOnly)
        Catch ex As Exception
            Trace.WriteError($"{NameOf(OpenWordDocumentWithApp)} - {ex}")
        End Try
        ' A failure with the encoded URL ends here with Nothing; unlike the raw-URL failure above,
        ' no registry fallback follows.
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a SharePoint document in Excel.
    ''' </summary>
    ''' <param name="url">a String value.</param>
    ''' <param name="openAsReadOnly">a Boolean value.</param>
    Public Shared Sub OpenExcelWorkbook(url As String, openAsReadOnly As Boolean)
        ' Same route order as OpenWordDocument: Office URI handler, separate process, read-only
        ' route, then Excel automation with a registry fallback when no Excel instance is
        ' available.
        Try
            Trace.WriteInformation($"{NameOf(OpenExcelWorkbook)}")

            If OpenOfficeDocumentUsingProtocolHandler(url, "ms-excel") Then Return
            If OpenOfficeDocumentAsProcess(url, "excel") Then Return

            If openAsReadOnly OrElse UrlUtility.IsSharePointFileHistoryUrl(url) Then
                OpenExcelWorkbookReadOnly(url)
            Else
                Dim app = EnsureExcelApplicationObject()
                If app Is Nothing Then
                    Trace.WriteWarning(
                        $"{ NameOf(EnsureExcelApplicationObject)} returned nothing. Attempting method {NameOf(GetExcelWorkbookUsingRegistryArgs)}")
                    OpenExcelWorkbookUsingRegistryArgs(url, False)
                Else
                    app.Visible = True
                    OpenExcelWorkbookWithApp(app, url, False)
                End If
            End If
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Excel version of the staged open, with a longer fallback chain than Word's. The chain is raw
    ''' URL, then encoded URL when special characters are present, then registry command line, then
    ''' opening through the same app with corruption repair. Each stage runs only if the one before
    ''' it threw or returned nothing.
    ''' </summary>
    Public Shared Function OpenExcelWorkbookWithApp(app As Excel.Application, url As String,
                                                    openAsReadOnly As Boolean) _
        As Excel.Workbook
        Trace.WriteInformation($"{NameOf(OpenExcelWorkbookWithApp)} - Url:{url} ReadOnly:{openAsReadOnly}")

        If UrlUtility.IsSharePointFileHistoryUrl(url) Then Return OpenExcelWorkbookReadOnly(url)

        Dim fileName = UrlUtility.GetLeafName(url)

        Dim maxLength = DMFStringProcessing.GetMaxFilenameLengthForProcess("Excel")
        If (url.Length > MaxOfficeUrlLength OrElse fileName.Length > maxLength) Then
            Trace.WriteWarning(
                $"{NameOf(OpenExcelWorkbookWithApp)} - FileNameLength:{fileName.Length} > {maxLength} Or Url ""{url}"" is longer than {MaxOfficeUrlLength} characters. Expect issues.")
            Return GetExcelWorkbookUsingRegistryArgs(url, openAsReadOnly)
        End If
        ' CSV files open with Local:=True, so Excel parses them with the local machine's language
        ' settings, such as list separator and decimal symbol. Editable:=True opens a template
        ' file itself instead of a new workbook based on it.
        Dim isCsv = url.EndsWith(".csv", StringComparison.OrdinalIgnoreCase)
        Try
            Return If(isCsv,
                      app.Workbooks.Open(url, ReadOnly:=openAsReadOnly, Editable:=True, Local:=True),
                      app.Workbooks.Open(url, ReadOnly:=openAsReadOnly, Editable:=True))
        Catch ex As Exception
            Trace.WriteError($"{NameOf(OpenExcelWorkbookWithApp)} - {ex}")
        End Try
        If FileUtils.HasSpecialCharactersForSharePointOnline(url) Then
            Dim encodedUrl = UrlUtility.CreateUri(url).AbsoluteUri
            Trace.WriteInformation(
                $"{NameOf(OpenExcelWorkbookWithApp)}  - Url has special characters. Attempting to uses encoded Url:{encodedUrl}")
            'if the file has a backslash in the name it won't open correctly.
            'change the backslash to %5c so it will open
            'more details https://support.office.com/en-ie/article/File-names-containing-apostrophes-or-special-characters-aren-t-found-in-SharePoint-Server-c26ad85d-582d-4daa-ae44-246200787f6e
            Try
                Return If(isCsv,
                          app.Workbooks.Open(encodedUrl, ReadOnly:=openAsReadOnly, Editable:=True, Local:=True),
                          app.Workbooks.Open(encodedUrl, ReadOnly:=openAsReadOnly, Editable:=True))
            Catch openException As Exception
                Trace.WriteError(
                    $"{NameOf(OpenExcelWorkbookWithApp)} - Failed to open using encoded Url:{encodedUrl} {openException}")
            End Try
        End If


        ' The registry route starts a separate Excel process and then polls the running object
        ' table until the shell timeout. Only if that finds nothing is the workbook opened with
        ' corruption repair.
        Dim regArgsWorkbook = GetExcelWorkbookUsingRegistryArgs(url, openAsReadOnly)
        If regArgsWorkbook IsNot Nothing Then Return regArgsWorkbook

        Return OpenExcelWorkbookSafeMode(app, url, openAsReadOnly, 1)
    End Function

    '' <param name="corruptLoad">1 = XLRepairFile, 2 = XLExtractData</param>
    Private Shared Function OpenExcelWorkbookSafeMode(app As Excel.Application, url As String,
                                                      openAsReadonly As Boolean, corruptLoad As Integer) _
        As Excel.Workbook
        ' Tries xlRepairFile (1) first. A COMException in that mode triggers one recursive retry
        ' with xlExtractData (2), and a COMException in extract mode returns Nothing, so recursion
        ' goes at most two levels deep. Any other exception type returns Nothing at once.
        Try
            Trace.WriteInformation(
                $"{NameOf(OpenExcelWorkbookSafeMode)} - Opening Workbook in safe mode. FileUrl:{url} OpenAsReadonly:{openAsReadonly} CorruptLoad:{corruptLoad}")
            Return app.Workbooks.Open(url, ReadOnly:=openAsReadonly, Editable:=True, CorruptLoad:=corruptLoad)
        Catch comException As COMException
            Trace.WriteError(
                $"{NameOf(OpenExcelWorkbookSafeMode)} - Failed. FileUrl:{url} OpenAsReadonly:{openAsReadonly.ToString()} CorruptLoad:{corruptLoad.ToString()} {comException}")
            If corruptLoad = Excel.XlCorruptLoad.xlRepairFile Then Return OpenExcelWorkbookSafeMode(app, url, openAsReadonly, Excel.XlCorruptLoad.xlExtractData)
            'failed while trying both xlRepairFile and xlExtractData
            Return Nothing
        Catch ex As Exception
            Trace.WriteError(
                $"{NameOf(OpenExcelWorkbookSafeMode)} - Failed. FileUrl:{url} OpenAsReadonly:{openAsReadonly.ToString()} CorruptLoad:{corruptLoad.ToString()} {ex}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a SharePoint document in PowerPoint.
    ''' </summary>
    ''' <param name="url">a String value.</param>
    ''' <param name="openAsReadOnly">a Boolean value.</param>
    Public Shared Sub OpenPowerPointPresentation(url As String, openAsReadOnly As Boolean)
        ' Same route order as the Word and Excel openers. The automation branch also waits for the
        ' PowerPoint window to become visible and activates it after the open.
        Try
            Trace.WriteInformation($"{NameOf(OpenPowerPointPresentation)}")

            If OpenOfficeDocumentUsingProtocolHandler(url, "ms-powerpoint") Then Return
            If OpenOfficeDocumentAsProcess(url, "powerpnt") Then Return

            If openAsReadOnly OrElse UrlUtility.IsSharePointFileHistoryUrl(url) Then
                OpenPowerPointPresentationReadOnly(url)
            Else
                ' Held as Object, so Visible, Presentations and Activate are resolved at run time
                ' through late binding.
                Dim app As Object = EnsurePowerPointApplicationObject()
                If app Is Nothing Then
                    Trace.WriteWarning(
                        $"{NameOf(EnsurePowerPointApplicationObject)} returned nothing. Attempting method {NameOf(GetPowerPointPresentationUsingRegistryArgs)}")
                    OpenPowerPointPresentationUsingRegistryArgs(url, False)
                Else
                    ' Up to 20 attempts 500 ms apart, about 10 seconds in all, to make the window
                    ' visible. A failure is only logged, and the open still goes ahead.
                    If Not ExecuteVerifyActionWithBackOff(app, AddressOf VerifyVisiblePowerPointApp, 20, 500, False) Then
                        Trace.WriteWarning($"{NameOf(OpenPowerPointPresentation)} - Could not verify Visible PowerPoint App")
                    End If
                    OpenPowerPointPresentationWithApp(app, url, False)
                    ' Activate brings the PowerPoint window forward once the presentation has been
                    ' requested.
                    app.Activate()
                End If
            End If
        Catch ex As Exception
            Trace.WriteError($"{NameOf(OpenPowerPointPresentation)} - {ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Same staged fallback as the Word version, except that a failed encoded-URL attempt also ends
    ''' in the registry command line. Nothing is returned only when the registry route cannot find
    ''' the presentation in the running object table either.
    ''' </summary>
    Public Shared Function OpenPowerPointPresentationWithApp(app As Object, url As String,
                                                             openAsReadOnly As Boolean) _
        As PowerPoint.Presentation
        Trace.WriteInformation(
            $"{NameOf(OpenPowerPointPresentationWithApp)} - Url:{url} ReadOnly:{openAsReadOnly}")

        If UrlUtility.IsSharePointFileHistoryUrl(url) Then Return OpenPowerPointPresentationReadOnly(url)

        Dim fileName = UrlUtility.GetLeafName(url)

        Dim maxLength = DMFStringProcessing.GetMaxFilenameLengthForProcess("PowerPoint")
        If url.Length > MaxOfficeUrlLength OrElse fileName.Length > maxLength Then
            Trace.WriteWarning(
                $"{NameOf(OpenPowerPointPresentationWithApp)} - FileNameLength:{fileName.Length} > {maxLength} Or Url ""{url}"" is longer than {MaxOfficeUrlLength} characters. Expect issues.")
            Return GetPowerPointPresentationUsingRegistryArgs(url, openAsReadOnly)
        End If

        Try
            Return _
                app.Presentations _
                    .Open(FileName:=url, ReadOnly:=openAsReadOnly)
        Catch ex As Exception
            Trace.WriteError($"{NameOf(OpenPowerPointPresentationWithApp)} - {ex}")
        End Try
        If Not FileUtils.HasSpecialCharactersForSharePointOnline(url) Then
            Trace.WriteWarning(
                $"{NameOf(OpenPowerPointPresentationWithApp)} - Failed to open presentation and Url does not contain special characters. Cannot open presentation at url {url}")
            Return GetPowerPointPresentationUsingRegistryArgs(url, openAsReadOnly)
        End If
        'if the file has a backslash in the name it won't open correctly.
        'change the backslash to %5c so it will open
        'more details https://support.office.com/en-ie/article/File-names-containing-apostrophes-or-special-characters-aren-t-found-in-SharePoint-Server-c26ad85d-582d-4daa-ae44-246200787f6e?ui=en-US&rs=en-IE&ad=IE
        Try
            Return _
                app.Presentations _
                    .Open(FileName:=UrlUtility.CreateUri(url).AbsoluteUri, ReadOnly:=openAsReadOnly)
        Catch ex As Exception
            Trace.WriteError($"{NameOf(OpenPowerPointPresentationWithApp)} - {ex}")
        End Try
        Return GetPowerPointPresentationUsingRegistryArgs(url, openAsReadOnly)
    End Function
#End Region

#Region "Ensure Office Application objects"
    ''' <summary>
    ''' A registry switch decides how Word is started. The shell route launches winword.exe and
    ''' polls for the automation object, and a TimeoutException from it reaches the caller;
    ''' otherwise CreateObject is used. After a configurable startup delay, the window is made
    ''' visible with up to 20 checks 500 ms apart.
    ''' </summary>
    Public Shared Function EnsureWordApplicationObject() As Word.Application
        'to be consistent use the same method of opening Word for all involved processes
        Dim openWordWithShell = DMFRegistryInterface.OpenWordWithShell()
        Trace.WriteInformation($"{NameOf(EnsureWordApplicationObject)} - OpenWordWithShell:{openWordWithShell}")

        Dim app = If(openWordWithShell, CreateWordApplicationWithShell(), CreateWordApplication())

        Thread.Sleep(DMFRegistryInterface.GetWordApplicationStartupDelay())

        ' When app is Nothing, every VerifyVisibleWordApp call throws and the error is swallowed,
        ' so the full 20 × 500 ms passes before Nothing is returned.
        If Not ExecuteVerifyActionWithBackOff(app, AddressOf VerifyVisibleWordApp, 20, 500, False) Then Trace.WriteWarning($"{NameOf(EnsureWordApplicationObject)} - Could not verify if Word Application is Visible.")

        Return app
    End Function

    ''' <summary>
    ''' Setting Visible and reading it back confirms Word accepted the call. While the application
    ''' is still starting, the COM call can throw, which ExecuteVerifyActionWithBackOff counts as a
    ''' failed attempt.
    ''' </summary>
    Private Shared Function VerifyVisibleWordApp(app As Word.Application) As Boolean
        app.Visible = True
        Return app.Visible
    End Function

    Private Shared Function VerifyVisibleExcelApp(app As Excel.Application) As Boolean
        app.Visible = True
        Return app.Visible
    End Function

    ''' <summary>
    ''' PowerPoint reports Visible as an MsoTriState value, where -1 means true, and CBool maps -1
    ''' to True.
    ''' </summary>
    Private Shared Function VerifyVisiblePowerPointApp(app As Object) As Boolean
        app.Visible = True
        Return CBool(app.Visible)
    End Function

    ''' <summary>
    ''' Calls verifyAction up to maxRetries times and returns True on the first True result; an
    ''' exception counts as a failed attempt. The Finally block sleeps after every attempt,
    ''' including a successful one, so success on attempt 1 still costs one wait. With
    ''' exponentialBackOff the wait is retryWaitTime to the power of the attempt number, in
    ''' milliseconds (2 gives 2, 4, 8 ms). Every caller here passes False, giving a fixed wait.
    ''' </summary>
    Private Shared Function ExecuteVerifyActionWithBackOff(Of T)(param As T, verifyAction As Func(Of T, Boolean), maxRetries As Integer, retryWaitTime As Integer, exponentialBackOff As Boolean) As Boolean
        If verifyAction Is Nothing Then Return False
        If maxRetries < 1 Then Return False
        Dim retryCount As Integer = 1
        While retryCount <= maxRetries
            Try
                If verifyAction.Invoke(param) Then
                    Trace.WriteInformation($"{ NameOf(ExecuteVerifyActionWithBackOff)} - Succeeded (Method={verifyAction.Method.DeclaringType.FullName}.{verifyAction.Method.Name} RetryCount={retryCount})")
                    Return True
                End If
            Catch
            Finally
                Thread.Sleep(If(exponentialBackOff, TimeSpan.FromMilliseconds(retryWaitTime ^ retryCount), TimeSpan.FromMilliseconds(retryWaitTime)))
                retryCount += 1
            End Try
        End While
        Trace.WriteInformation($"{ NameOf(ExecuteVerifyActionWithBackOff)} - Failed (Method={verifyAction.Method.DeclaringType.FullName}.{verifyAction.Method.Name} RetryCount={retryCount})")
        Return False
    End Function

    ''' <summary>
    ''' Reuses a running Excel if one is registered. Only a newly created instance is made visible
    ''' and has its add-ins reloaded, so an existing user session is left as it is. Any failure,
    ''' including in CreateObject, returns Nothing.
    ''' </summary>
    Public Shared Function EnsureExcelApplicationObject() As Excel.Application
        Try
            Dim app = GetActiveExcelApplication()
            If app Is Nothing Then
                app = CType(CreateObject(ExcelAppObjectName), Excel.Application)

                If Not ExecuteVerifyActionWithBackOff(app, AddressOf VerifyVisibleExcelApp, 20, 500, False) Then Trace.WriteWarning($"{ NameOf(EnsureExcelApplicationObject)} - Could not verify Visible Excel App")

                ActivateExcelAppAddInsOnOpen(app)
            End If
            Return app
        Catch ex As Exception
            Trace.WriteError($"{ NameOf(EnsureExcelApplicationObject)} - {ex}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Excel started through automation does not load add-ins on its own. Turning each installed
    ''' add-in off and on again loads it into this instance. Add-ins that are not installed are
    ''' skipped, and one failing add-in does not stop the rest.
    ''' </summary>
    Private Shared Sub ActivateExcelAppAddInsOnOpen(app As Excel.Application)
        If app Is Nothing Then Return
        If Not DMFSettings.Current.LoadExcelAddInsOnOpen.Value Then Return

        Try
            For Each addIn As Excel.AddIn In app.AddIns
                Try
                    If Not addIn.Installed Then Continue For
                    addIn.Installed = False
                    addIn.Installed = True
                Catch ex As Exception
                    'continue forward and load the next addIn
                End Try
            Next
        Catch ex As Exception
            Trace.WriteInformation(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the Excel path, a newly created PowerPoint instance is returned without being made
    ''' visible. OpenPowerPointPresentation does that with its own retry loop.
    ''' </summary>
    Public Shared Function EnsurePowerPointApplicationObject() As PowerPoint.Application
        Try
            Dim app = GetActivePowerPointApplication()
            If app Is Nothing Then
                app = CType(CreateObject(PowerPointAppObjectName), PowerPoint.Application)
            End If
            Return app
        Catch ex As Exception
            Trace.WriteError($"{NameOf(EnsurePowerPointApplicationObject)} - {ex}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reuses a running Word instance when there is one. A new instance gets DoEvents followed by a
    ''' run of the AutoExec macro, and failures there are ignored, for example when no such macro
    ''' exists. Returns Nothing if CreateObject fails.
    ''' </summary>
    Private Shared Function CreateWordApplication() As Word.Application
        Try
            Dim app = GetActiveWordApplication()
            If app Is Nothing Then
                app = CType(CreateObject(WordAppObjectName), Word.Application)

                'To ensure that Word Application is properly loaded with user settings.
                'Otherwise there may be certain settings missing (e.g Tracked Changes Settings) when DMF uses Word to open ClientIQ files.
                'Adding Word.Run to open a template from %appdata%\microsoft\templates which triggers running any autoExec macros.
                Try
                    System.Windows.Forms.Application.DoEvents()
                    app.Run("AutoExec")
                Catch
                End Try
            End If
            Return app
        Catch ex As Exception
            Trace.WriteError($"{NameOf(CreateWordApplication)} - {ex}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a running Word instance at once. Otherwise it starts winword.exe and checks every
    ''' 500 ms until the shell timeout, which is 10 s when the registry value is zero or negative.
    ''' Throws TimeoutException if Word never registers an automation object.
    ''' </summary>
    Private Shared Function CreateWordApplicationWithShell() As Word.Application
        Dim app = GetActiveWordApplication()
        If app IsNot Nothing Then Return CType(app, Word.Application)
        Dim timeOutSecond = DMFRegistryInterface.ShellTimeOut()
        Dim timeOutDateTime As DateTime = GetTimeOutDateTime(timeOutSecond)
        Process.Start("winword.exe")
        While DateTime.Compare(Now(), timeOutDateTime) < 0
            Try
                Thread.Sleep(500)
                app = GetActiveWordApplication()
                If app IsNot Nothing Then Return CType(app, Word.Application)
            Catch ex As Exception
                ' keep attempting to get the word app ... nothing to do here
            End Try
        End While
        Throw New TimeoutException($"Unable to open Word in {timeOutSecond} seconds.") ' Didn't successfully create the Word.Application in the time given
    End Function

    Private Shared Function GetActiveWordApplication() As Word.Application
        Return CType(GetActiveObjectByName(WordAppObjectName), Word.Application)
    End Function

    Private Shared Function GetActiveExcelApplication() As Excel.Application
        Return CType(GetActiveObjectByName(ExcelAppObjectName), Excel.Application)
    End Function

    Private Shared Function GetActivePowerPointApplication() As PowerPoint.Application
        Return CType(GetActiveObjectByName(PowerPointAppObjectName), PowerPoint.Application)
    End Function

    ''' <summary>
    ''' GetObject with the path omitted returns the instance registered under the ProgID and throws
    ''' when there is none; the catch turns that into Nothing. Marshal.GetActiveObject is reached
    ''' only if GetObject returns Nothing without throwing.
    ''' </summary>
    Private Shared Function GetActiveObjectByName(name As String) As Object
        Try
            'known working method -GetObject
            Dim app As Object = GetObject(, name)
            If app IsNot Nothing Then Return app
            'this works consistently in windows 8 but failed sometime on win7 (those also failed with GetObject)
            app = Marshal.GetActiveObject(name)
            Return app
        Catch ex As Exception
            Trace.WriteInformation($"{NameOf(GetActiveObjectByName)} failed to grab active object ""{name}""")
        End Try
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Marks an existing local file read-only and then launches it with its associated program; a
    ''' missing file is ignored. Process.Start can return Nothing when the shell hands the file to
    ''' an already running process. Reading MainModule then throws, and the error is logged at
    ''' information level.
    ''' </summary>
    Public Shared Sub OpenTempFile(filePath As String)
        Dim pInfo As FileInfo = New FileInfo(filePath)

        If pInfo.Exists Then
            pInfo.IsReadOnly = True
            Dim oProcess As Process = System.Diagnostics.Process.Start(pInfo.FullName)

            Try
                If oProcess.MainModule.ModuleName.ToUpper <> "OIS.EXE" Then pInfo.IsReadOnly = True
            Catch ex As Exception
                Trace.WriteInformation($"Failed to set local file read-only. {ex}")
            End Try

            Exit Sub
        End If

    End Sub

#Region "File Type Checking"
    ''' <summary>
    ''' Returns whether or not automatic Check-Out on open is disabled for the specified file type.
    ''' </summary>
    ''' <param name="path">The full path of a file to check.</param>
    ''' <returns>True if automatic Check-Out is disabled.</returns>
    Public Shared Function IsAutoCheckOutDisabledForFileType(path As String) As Boolean
        ' The settings say whether to check files out automatically, and this returns their
        ' inverse. File types other than Word, Excel and PowerPoint report False.
        If IsSupportedWordType(path) Then Return Not DMFSettings.Current.AutoCheckOutWordDocumentsOnOpen.Value
        If IsSupportedExcelType(path) Then Return Not DMFSettings.Current.AutoCheckOutExcelWorkbooksOnOpen.Value
        If IsSupportedPowerPointType(path) Then Return Not DMFSettings.Current.AutoCheckOutPowerPointPresentationsOnOpen.Value
        Return False
    End Function

    ''' <summary>
    ''' A new list is built on every call.
    ''' </summary>
    Public Shared Function IsSupportedWordType(path As String) As Boolean
        Dim types = New List(Of String)
        types.AddRange(WordNonTemplateTypes)
        types.AddRange(WordTemplateTypes)
        Return IsOfType(path, types)
    End Function

    Public Shared Function IsWordTemplateType(path As String) As Boolean
        Return IsOfType(path, WordTemplateTypes)
    End Function

    Public Shared Function IsSupportedExcelType(path As String) As Boolean
        Dim types = New List(Of String)
        types.AddRange(ExcelNonTemplateTypes)
        types.AddRange(ExcelTemplateTypes)
        ' csv is included only while OpenCsvInExcel is on, so the same path can change
        ' classification when settings change.
        If DMFSettings.Current.OpenCsvInExcel.Value Then types.Add("csv")
        Return IsOfType(path, types)
    End Function

    Public Shared Function IsExcelTemplateType(path As String) As Boolean
        Return IsOfType(path, ExcelTemplateTypes)
    End Function

    Public Shared Function IsSupportedPowerPointType(path As String) As Boolean
        Dim types = New List(Of String)
        types.AddRange(PowerPointNonTemplateTypes)
        types.AddRange(PowerPointTemplateTypes)
        Return IsOfType(path, types)
    End Function

    Public Shared Function IsPowerPointTemplateType(path As String) As Boolean
        Return IsOfType(path, PowerPointNonTemplateTypes)
    End Function

    Public Shared Function IsSupportedPdfType(path As String) As Boolean
        Return IsOfType(path, SupportedPdfTypes)
    End Function

    ''' <summary>
    ''' Uses ".ext" as a case-insensitive suffix: "Plan.DOCX" matches "docx", but "plan.docx" does
    ''' not match "doc" because ".doc" is not its ending. A null path throws.
    ''' </summary>
    Private Shared Function IsOfType(path As String, supportedTypes As IReadOnlyList(Of String)) As Boolean
        Return supportedTypes.Any(Function(type) path.EndsWith($".{type}", StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

#Region "Read Only Open with ActiveX or Registry Args"
    ''' <summary>
    ''' True from the ActiveX route means a helper process took the file, so there is no Office
    ''' object and Nothing is returned. Otherwise the registry's OpenAsReadOnly command is run and
    ''' the document is looked up in the running object table.
    ''' </summary>
    Public Shared Function OpenWordDocumentReadOnly(path As String) As Word.Document
        Return If(OpenOfficeFileUsingSharePointActiveXControl(path), Nothing, GetWordDocumentUsingRegistryArgs(path, True))
    End Function

    Public Shared Function OpenExcelWorkbookReadOnly(path As String) As Excel.Workbook
        Return If(OpenOfficeFileUsingSharePointActiveXControl(path), Nothing, GetExcelWorkbookUsingRegistryArgs(path, True))
    End Function

    Public Shared Function OpenPowerPointPresentationReadOnly(path As String) As PowerPoint.Presentation
        Return If(OpenOfficeFileUsingSharePointActiveXControl(path), Nothing, GetPowerPointPresentationUsingRegistryArgs(path, True))
    End Function

#Region "Registry Args"

    ''' <summary>
    ''' OpenWordDocumentUsingRegistryArgs catches its own exceptions, so GetOpenedWordDocument polls
    ''' until the shell timeout even when the launch failed. Nothing is returned on exception or
    ''' timeout.
    ''' </summary>
    Private Shared Function GetWordDocumentUsingRegistryArgs(path As String,
                                                             openAsReadOnly As Boolean) As Word.Document
        Try
            OpenWordDocumentUsingRegistryArgs(path, openAsReadOnly)
            Return GetOpenedWordDocument(path)
        Catch exception As Exception
            Trace.WriteError($"{ NameOf(GetWordDocumentUsingRegistryArgs)} - {exception}")
        End Try
        Return Nothing
    End Function

    Private Shared Sub OpenWordDocumentUsingRegistryArgs(path As String, openAsReadOnly As Boolean)
        Try
            Trace.WriteInformation($"{NameOf(OpenWordDocumentUsingRegistryArgs)} - Path:{path} ReadOnly:{openAsReadOnly}")
            ' The key names the class's CurVer entry, whose default value gives the current ProgID
            ' used to find the shell command.
            OpenOfficeDocumentUsingRegistryArgs(path, openAsReadOnly, "Word.Document\\CurVer")
        Catch exception As Exception
            Trace.WriteError($"{NameOf(OpenWordDocumentUsingRegistryArgs)} - {exception}")
        End Try
    End Sub

    Private Shared Function GetExcelWorkbookUsingRegistryArgs(path As String,
                                                              openAsReadOnly As Boolean) As Excel.Workbook
        Try
            OpenExcelWorkbookUsingRegistryArgs(path, openAsReadOnly)
            Return GetOpenedExcelWorkbook(path)
        Catch exception As Exception
            Trace.WriteError($"{ NameOf(GetExcelWorkbookUsingRegistryArgs)} - {exception}")
        End Try
        Return Nothing
    End Function

    Private Shared Sub OpenExcelWorkbookUsingRegistryArgs(path As String,
                                                          openAsReadOnly As Boolean)
        Try
            Trace.WriteInformation($"{NameOf(OpenExcelWorkbookUsingRegistryArgs)} - Path:{path} ReadOnly:{openAsReadOnly}")
            OpenOfficeDocumentUsingRegistryArgs(path, openAsReadOnly, "Excel.Sheet\\CurVer")
        Catch exception As Exception
            Trace.WriteError($"{NameOf(OpenExcelWorkbookUsingRegistryArgs)} - {exception}")
        End Try
    End Sub

    Private Shared Function GetPowerPointPresentationUsingRegistryArgs(path As String,
                                                                       openAsReadOnly As Boolean) _
        As PowerPoint.Presentation

        Try
            OpenPowerPointPresentationUsingRegistryArgs(path, openAsReadOnly)
            Return GetOpenedPowerPointPresentation(path)
        Catch exception As Exception
            Trace.WriteError($"{NameOf(GetPowerPointPresentationUsingRegistryArgs)} - {exception}")
        End Try
        Return Nothing
    End Function

    Private Shared Sub OpenPowerPointPresentationUsingRegistryArgs(path As String,
                                                                   openAsReadOnly As Boolean)
        Try
            Trace.WriteInformation($"{NameOf(OpenPowerPointPresentationUsingRegistryArgs)} - Path:{path} ReadOnly:{openAsReadOnly}")
            OpenOfficeDocumentUsingRegistryArgs(path, openAsReadOnly, "PowerPoint.Slide\\CurVer")
        Catch exception As Exception
            Trace.WriteError($"{NameOf(OpenPowerPointPresentationUsingRegistryArgs)} - {exception}")
        End Try
    End Sub

#Region "Sharepoint ActiveX Control"

    ''' <summary>
    ''' Used only for read-only opens. Besides EnableSharePointActiveXControlForOpenReadOnly, it
    ''' needs the SharePoint.OpenDocuments ProgID to be registered. If it is not, False sends the
    ''' caller to the registry command-line route.
    ''' </summary>
    Private Shared Function OpenOfficeFileUsingSharePointActiveXControl(fileUrl As String) As Boolean
        Dim enableActiveX = DMFSettings.Current.EnableSharePointActiveXControlForOpenReadOnly.Value
        Trace.WriteInformation($"EnableSharePointActiveXControlForOpenReadOnly:{enableActiveX}")
        If Not enableActiveX Then Return False
        ' Attempt to create ActiveX control to open in "open as read-only in Word" mode. Fall back to ShellExecute method if
        ' ActiveX control creation is forbidden by administrator.
        If Type.GetTypeFromProgID("SharePoint.OpenDocuments") Is Nothing Then
            Trace.WriteInformation($"{NameOf(OpenOfficeFileUsingSharePointActiveXControl)} - Could not get SharePoint.OpenDocuments for ActiveX open")
            Return False
        End If

        Return TryOpenFileWithActiveXControl(fileUrl, True)
    End Function

#End Region

#Region "Registry Operations"

    ''' <summary>
    ''' Works in three steps: read the application's shell command for the Open or OpenAsReadOnly
    ''' verb, split off the executable path, then build the arguments with the file path in place of
    ''' %1. A missing registry key throws InvalidOperationException from GetRegKeyValue, which the
    ''' calling OpenXxxUsingRegistryArgs logs.
    ''' </summary>
    Private Shared Sub OpenOfficeDocumentUsingRegistryArgs(path As String, openAsReadOnly As Boolean,
                                                           regKey As String)
        Dim regCommand As String = GetRegKeyCommand(regKey, openAsReadOnly)
        Dim exePath As String = GetApplicationCommandFromRegKeyValue(regCommand)
        Dim arguments As String = GetApplicationCommandArguments(path, regCommand, exePath)
        Process.Start(exePath, arguments)
    End Sub

    ''' <summary>
    ''' Reads the default value under regKey, the CurVer entry, to get the current ProgID. Then it
    ''' reads the default value of HKEY_CLASSES_ROOT\&lt;ProgID&gt;\shell\&lt;verb&gt;\command.
    ''' </summary>
    Private Shared Function GetRegKeyCommand(regKey As String, openAsReadOnly As Boolean) As String
        ' Open the path of the Word executable.
        Dim exePath As String = GetRegKeyValue(regKey)
        ' Start Word with the file in the command line
        Dim regKeyAction As String = If(openAsReadOnly, "OpenAsReadOnly", "Open")
        Return GetRegKeyValue($"{exePath}\shell\{regKeyAction}\command")
    End Function

    ''' <summary>
    ''' Quoted form: "C:\Apps\app.exe" /ro "%1" returns the text between the first two quotes,
    ''' C:\Apps\app.exe. Unquoted form: C:\Apps\app.exe /ro "%1" returns the folder up to the last
    ''' backslash plus the following text up to its first space, again C:\Apps\app.exe. An unquoted
    ''' command with no space after its last backslash makes Substring throw.
    ''' </summary>
    Private Shared Function GetApplicationCommandFromRegKeyValue(command As String) As String
        If command.StartsWith("""", StringComparison.OrdinalIgnoreCase) Then
            Return command.Substring(1, command.IndexOf("""", 1, StringComparison.OrdinalIgnoreCase) - 1)
        End If
        'get the command to execute (only the exe not the args)
        Dim commandSlashIndex As Integer = command.LastIndexOf("\", StringComparison.OrdinalIgnoreCase)
        Dim commandPath As String = command.Substring(0, commandSlashIndex + 1)
        Dim commandExe As String = command.Substring(commandSlashIndex + 1)
        Dim commandExeWithoutArgs As String = commandExe.Substring(0,
                                                                   commandExe.IndexOf(" ",
                                                                                      StringComparison.OrdinalIgnoreCase))
        Return $"{commandPath}{commandExeWithoutArgs}"
    End Function

    ''' <summary>
    ''' Strips the executable and any leading quote left behind, then inserts the path. Example:
    ''' "C:\Apps\app.exe" /ro "%1" with path X becomes "" /ro "%1" after Replace, then /ro "%1"
    ''' after TrimStart, then /ro "X". Without %1, the quoted path is appended at the end.
    ''' </summary>
    Private Shared Function GetApplicationCommandArguments(path As String, regCommand As String,
                                                            appCommand As String) _
        As String
        Dim arguments As String = regCommand.Replace(appCommand, String.Empty).TrimStart(""""c)
        'replace argument content with the file path
        If arguments.Contains("%1") Then Return arguments.Replace("%1", path)
        Return $"{arguments} ""{path}"""
    End Function

    ''' <summary>
    ''' Returns the default value of a key under HKEY_CLASSES_ROOT. A missing key or a missing
    ''' default value throws InvalidOperationException. Finally disposes the key handle on both the
    ''' success and the failure path.
    ''' </summary>
    Private Shared Function GetRegKeyValue(key As String) As String
        Dim hKeyDestContinue As RegistryKey = Nothing
        Try
            hKeyDestContinue = Registry.ClassesRoot.OpenSubKey(key)
            Dim regValue As Object = hKeyDestContinue?.GetValue("")
            If regValue Is Nothing Then Throw New InvalidOperationException($"HKEY_CLASSES_ROOT\\{key} not found.")
            Return regValue.ToString()
        Catch
            Throw
        Finally
            hKeyDestContinue?.Dispose()
        End Try
    End Function

#End Region

#Region "Set Window As Foreground"

    ''' <summary>
    ''' Word's main window class is OpusApp, and its title is the active window caption followed by
    ''' " - Word", e.g. "Report.docx - Word". The title is rebuilt on every poll because the caption
    ''' may not exist until the document has loaded.
    ''' </summary>
    Public Shared Sub SetOpenedWordWindowToForeground(app As Word.Application)
        If app Is Nothing Then Return
        SetOfficeWindowToForeground("OpusApp",
                                    Function() If(Not String.IsNullOrEmpty(app?.ActiveWindow?.Caption), $"{app.ActiveWindow.Caption} - Word", String.Empty))
    End Sub


    ''' <summary>
    ''' Same lookup for Excel's XLMAIN window class, using the " - Excel" title suffix.
    ''' </summary>
    Public Shared Sub SetOpenedExcelWindowToForeground(app As Excel.Application)
        If app Is Nothing Then Return
        SetOfficeWindowToForeground("XLMAIN",
                                    Function() If(Not String.IsNullOrEmpty(app?.ActiveWindow?.Caption), $"{app.ActiveWindow.Caption} - Excel", String.Empty))
    End Sub

    ''' <summary>
    ''' Same lookup for PowerPoint's PPTFrameClass window, using the " - PowerPoint" title suffix.
    ''' </summary>
    Public Shared Sub SetOpenedPowerPointWindowToForeground(app As PowerPoint.Application)
        If app Is Nothing Then Return
        SetOfficeWindowToForeground("PPTFrameClass",
                                    Function() If(Not String.IsNullOrEmpty(app?.ActiveWindow?.Caption), $"{app.ActiveWindow.Caption} - PowerPoint", String.Empty))
    End Sub

    ''' <summary>
    ''' Polls every 250 ms until the shell timeout for a top-level window whose class and full title
    ''' both match, then brings it to the foreground. An empty title skips FindWindow for that
    ''' round, and exceptions from the title callback are swallowed so polling continues. If no
    ''' window is found, the method logs a warning and returns.
    ''' </summary>
    Private Shared Sub SetOfficeWindowToForeground(windowClassName As String, getWindowTitle As Func(Of String))
        Try
            Dim windowHandle = IntPtr.Zero
            Dim timeOutDateTime = GetShellTimeOutDateTime()
            While DateTime.Compare(Now(), timeOutDateTime) < 0
                Try
                    Dim windowTitle = getWindowTitle.Invoke()
                    If Not String.IsNullOrEmpty(windowTitle) Then windowHandle = FindWindow(windowClassName, windowTitle)
                    If windowHandle <> IntPtr.Zero Then Exit While
                    Thread.Sleep(250)
                Catch exception As Exception
                    ' keep attempting to get the window until timeout has occured
                End Try
            End While
            If windowHandle = IntPtr.Zero Then
                Trace.WriteWarning($"Could not set office application Window ""{windowClassName}"" to foreground.")
                Exit Sub
            End If

            SetWindowToForeground(windowHandle)
        Catch exception As Exception
            Trace.WriteWarning(
                $"Could not set office application Window ""{windowClassName}"" to foreground. Message:{exception.Message}")
            'do nothing here
        End Try
    End Sub

#End Region

#End Region

#Region "Opening Registered/ActiveX Opened Office Application Documents"

    ''' <summary>
    ''' Each of these polls the running object table until the shell timeout. A process started from
    ''' the registry command needs time to open the file and register it.
    ''' </summary>
    Private Shared Function GetOpenedWordDocument(url As String) As Word.Document
        Return GetOpenedOfficeDocumentFromActionWithTimeout(url, AddressOf GetOpenedDocumentFromRunningObjectTable)
    End Function

    Private Shared Function GetOpenedExcelWorkbook(url As String) As Excel.Workbook
        Return GetOpenedOfficeDocumentFromActionWithTimeout(url, AddressOf GetOpenedExcelWorkbookFromRunningObjectTable)
    End Function

    Private Shared Function GetOpenedPowerPointPresentation(url As String) _
        As PowerPoint.Presentation
        Return GetOpenedOfficeDocumentFromActionWithTimeout(url, AddressOf GetOpenedPowerPointPresentationFromRunningObjectTable)
    End Function

#Region "Open From ROT"

    ''' <summary>
    ''' Searches each running Word.Application in the ROT for a document whose FullName equals the
    ''' URL. The first matching application is kept, and every other one has its COM reference
    ''' released. count is Count - 1, so with no entries neither loop runs and Nothing is returned.
    ''' </summary>
    Private Shared Function GetOpenedDocumentFromRunningObjectTable(url As String) As Word.Document
        Dim apps = RunningObjectTableHelper.GetRunningTableObjects(Of Word.Application)()
        Dim count = apps.Count - 1
        If count > 0 Then
            Trace.WriteInformation($"Duplicate Office.Word.Application instances detected in ROT")
        End If
        Dim selectedApp = -1
        Dim document As Word.Document = Nothing
        For i As Integer = 0 To count
            If TryGetOpenedWordDocumentFromApp(apps(i), url, document) Then
                selectedApp = i
                Exit For
            End If
        Next
        For i As Integer = 0 To count
            If i = selectedApp Then Continue For
            ReleaseComObject(apps(i))
        Next
        If document IsNot Nothing Then Return document
        Trace.WriteWarning("Could not get opened Word Document from the ROT")
        Return Nothing
    End Function

    ''' <summary>
    ''' Any COM failure while walking the documents, such as from a busy Word instance, counts as no
    ''' match.
    ''' </summary>
    Private Shared Function TryGetOpenedWordDocumentFromApp(app As Word.Application, url As String,
                                                            ByRef document As Word.Document) _
        As Boolean
        Try
            If app Is Nothing Then
                document = Nothing
                Return False
            End If
            Dim documents = app.Documents
            If documents Is Nothing Then
                document = Nothing
                Return False
            End If
            For Each appDocument As Word.Document In documents
                If DocumentUrlMatches(url, appDocument) Then
                    document = appDocument
                    Return True
                End If
            Next
            document = Nothing
            Return False
        Catch
            document = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Comparison is exact apart from case, so an encoded URL does not match the same document
    ''' opened under its unencoded name.
    ''' </summary>
    Private Shared Function DocumentUrlMatches(url As String, document As Word.Document) As Boolean
        Dim docUrl = document?.FullName
        If String.IsNullOrEmpty(docUrl) Then Return False
        Return (docUrl.Equals(url, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Workbooks are compared directly by FullName. The first match is kept, and every other entry,
    ''' including later matches, is released. Nothing entries are skipped.
    ''' </summary>
    Private Shared Function GetOpenedExcelWorkbookFromRunningObjectTable(url As String) As Excel.Workbook
        Dim apps = RunningObjectTableHelper.GetRunningTableObjects(Of Excel.Workbook)()
        Dim count = apps.Count - 1
        Dim workBook As Excel.Workbook = Nothing
        For i As Integer = 0 To count
            Dim app = apps(i)
            If app Is Nothing Then Continue For

            If workBook Is Nothing AndAlso url.Equals(app.FullName, StringComparison.OrdinalIgnoreCase) Then
                workBook = app
            Else
                ReleaseComObject(app)
            End If
        Next
        Return workBook
    End Function

    ''' <summary>
    ''' Unlike the Word lookup, every application with a match keeps its reference. When several
    ''' applications match, the presentation from the last one is returned.
    ''' </summary>
    Private Shared Function GetOpenedPowerPointPresentationFromRunningObjectTable(url As String) _
        As PowerPoint.Presentation
        Dim apps = RunningObjectTableHelper.GetRunningTableObjects(Of PowerPoint.Application)()
        Dim count = apps.Count - 1
        Dim presentation As PowerPoint.Presentation = Nothing
        For i As Integer = 0 To count
            Dim presentationObject As PowerPoint.Presentation = Nothing
            If TryGetOpenedPowerPointPresentationFromApp(apps(i), url, presentationObject) Then
                presentation = presentationObject
            Else
                ReleaseComObject(apps(i))
            End If
        Next
        If presentation IsNot Nothing Then Return presentation
        Trace.WriteWarning("Could not get opened PowerPoint Presentation from the ROT")
        Return Nothing
    End Function

    Private Shared Function TryGetOpenedPowerPointPresentationFromApp(app As PowerPoint.Application, url As String, ByRef presentation As PowerPoint.Presentation) As Boolean
        Try
            If app Is Nothing Then
                presentation = Nothing
                Return False
            End If
            Dim presentations = app.Presentations
            If presentations Is Nothing Then
                presentation = Nothing
                Return False
            End If
            For Each appPresentation As PowerPoint.Presentation In presentations
                If PresentationUrlMatches(url, appPresentation) Then
                    presentation = appPresentation
                    Return True
                End If
            Next
            presentation = Nothing
            Return False
        Catch
            presentation = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same case-insensitive exact comparison as DocumentUrlMatches, applied to a presentation's
    ''' FullName.
    ''' </summary>
    Private Shared Function PresentationUrlMatches(url As String, document As PowerPoint.Presentation) _
        As Boolean
        Dim docUrl = document?.FullName
        If String.IsNullOrEmpty(docUrl) Then Return False
        Return (docUrl.Equals(url, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Calls getDocumentAction over and over, with no pause, until it returns a document or the
    ''' shell timeout passes (10 seconds when the configured value is zero or less). Exceptions are
    ''' logged and the loop continues. On timeout it returns Nothing, which is the only failure
    ''' signal callers receive.
    ''' </summary>
    Private Shared Function GetOpenedOfficeDocumentFromActionWithTimeout(Of T)(url As String, getDocumentAction As Func(Of String, T)) As T
        Dim timeOutSeconds = DMFRegistryInterface.ShellTimeOut()
        Dim timeOutTicks = GetTimeOutDateTime(timeOutSeconds).Ticks
        While Now.Ticks < timeOutTicks
            Try
                Dim document = getDocumentAction.Invoke(url)
                If document IsNot Nothing Then Return document
            Catch ex As Exception
                Trace.WriteWarning($"{NameOf(GetOpenedOfficeDocumentFromActionWithTimeout)} - {ex}")
                'continue to retry
            End Try
        End While
        Trace.WriteWarning($"{NameOf(GetOpenedOfficeDocumentFromActionWithTimeout)} - Timeout of {timeOutSeconds}sec reached. ")
        Return Nothing
    End Function

#End Region

#Region "TimeOut"

    Private Shared Function GetShellTimeOutDateTime() As DateTime
        Return GetTimeOutDateTime(DMFRegistryInterface.ShellTimeOut())
    End Function

    ''' <summary>
    ''' Non-positive values become 10 seconds: 0 gives now + 10 s, and 30 gives now + 30 s. The
    ''' result is in local time via Now, which the polling loops also compare against.
    ''' </summary>
    Private Shared Function GetTimeOutDateTime(seconds As Integer) As DateTime
        seconds = If(seconds <= 0, 10, seconds)
        Dim timeOutSpan = New TimeSpan(0, 0, 0, seconds)
        Return Now.Add(timeOutSpan)
    End Function

#End Region

    ''' <summary>
    ''' Releases one runtime-callable-wrapper reference. Null input and release errors are ignored,
    ''' so cleanup never interrupts a lookup.
    ''' </summary>
    Private Shared Sub ReleaseComObject(obj As Object)
        Try
            If obj Is Nothing Then Exit Sub
            Marshal.ReleaseComObject(obj)
        Catch
            'do nothing here
        End Try
    End Sub

#End Region

#Region "Handle Application Foreground Setting"
    ''' <summary>
    ''' A zero handle is ignored, and a failing native call is logged as a warning rather than
    ''' rethrown.
    ''' </summary>
    Private Shared Sub SetWindowToForeground(windowHandle As IntPtr)
        Try
            If windowHandle = IntPtr.Zero Then Return
            SetForegroundWindow(windowHandle)
        Catch exception As Exception
            Trace.WriteWarning(
                $"Could not set Window Handle ""{windowHandle}"" to foreground. Message:{exception.Message}")
        End Try
    End Sub

#End Region

#Region "UniqueNewName"

    ''' <summary>
    ''' Returns the name unchanged when no entry matches it, ignoring case. Otherwise it numbers the
    ''' base name from 1 upward until a name is free. Example: "Report.docx" with {"report.docx",
    ''' "Report (1).docx"} tries "Report (1).docx", finds it taken, and returns "Report (2).docx".
    ''' </summary>
    Public Shared Function GetUniqueFilename(preferredFileName As String,
                                             collectionOfFileNames As IList(Of String)) As String
        If Not IsInCollection(preferredFileName, collectionOfFileNames) Then Return preferredFileName
        Dim baseName = Path.GetFileNameWithoutExtension(preferredFileName)
        Dim extension = Path.GetExtension(preferredFileName)
        Dim fileCounter As Integer = 1
        Do
            preferredFileName =
                $"{baseName} ({fileCounter.ToString(CultureInfo.InvariantCulture)}){extension}"
            fileCounter += 1
        Loop While IsInCollection(preferredFileName, collectionOfFileNames)

        Return preferredFileName
    End Function

    ''' <summary>
    ''' Uses ordinal case-insensitive comparison; a null entry in the collection throws.
    ''' </summary>
    Private Shared Function IsInCollection(value As String, collection As IList(Of String))
        Return collection.Any(Function(n) n.Equals(value, StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

#Region "Delete"

    Public Shared Sub DeleteFile(fileInfo As FileInfo)
        DeleteFile(fileInfo?.FullName)
    End Sub

    ''' <summary>
    ''' Files under the temp path are deleted permanently; any other file goes to the Recycle Bin,
    ''' with only error dialogs shown. The temp check runs before the \\?\ prefix is added, because
    ''' the prefixed string no longer starts with the temp path. The read-only flag is cleared first
    ''' because this class marks downloaded copies read-only. All errors are logged and swallowed.
    ''' </summary>
    Public Shared Sub DeleteFile(filePath As String)
        Try
            If String.IsNullOrWhiteSpace(filePath) Then Exit Sub
            Dim isInTemp = filePath.StartsWith(Path.GetTempPath, StringComparison.OrdinalIgnoreCase)
            If filePath.Length > MaxPathLength Then filePath = $"\\?\{filePath}"
            If Not File.Exists(filePath) Then Exit Sub
            Dim localFile = New FileInfo(filePath)
            If localFile.IsReadOnly Then localFile.IsReadOnly = False
            If isInTemp Then
                localFile.Delete()
            Else
                FileIO.FileSystem.DeleteFile(filePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            End If
        Catch ex As Exception
            Trace.WriteInformation($"{NameOf(DeleteFile)} - Could not delete file. {ex.Message}")
        End Try
    End Sub

    Public Shared Sub DeleteFilesInFolder(path As String)
        DeleteFilesInFolder(path, True)
    End Sub

    ''' <summary>
    ''' Deletes every file in the folder. When recursive is True, each subfolder is emptied (always
    ''' recursively, since the one-argument overload passes True) and then removed. The top folder
    ''' itself stays. A subfolder that still holds files cannot be removed by DeleteFolder, which
    ''' logs and continues.
    ''' </summary>
    Public Shared Sub DeleteFilesInFolder(path As String, recursive As Boolean)
        Try
            If Not Directory.Exists(path) Then Exit Sub
            Dim files = Directory.EnumerateFiles(path)
            If files IsNot Nothing Then
                For Each file In files
                    DeleteFile(file)
                Next
            End If

            If Not recursive Then Exit Sub
            Dim folders = Directory.EnumerateDirectories(path)
            If folders Is Nothing Then Exit Sub
            For Each folder In folders
                DeleteFilesInFolder(folder)
                DeleteFolder(folder)
            Next
        Catch ex As Exception
            Trace.WriteInformation(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Non-recursive delete, so only an empty folder is removed. Any failure is logged at
    ''' information level.
    ''' </summary>
    Public Shared Sub DeleteFolder(folderPath As String)
        Try
            Directory.Delete(folderPath, False)
        Catch ex As Exception
            Trace.WriteInformation(ex.ToString())
        End Try
    End Sub

#End Region

#Region "Check if Folder or File and Handle Long File Paths"
    ''' <summary>
    ''' Checks if the path is a folder or file.
    ''' </summary>
    ''' <param name="path">The local path to check.</param>
    ''' <param name="longPath">The resulting long path.</param>
    ''' <returns>True if a folder, false if not.</returns>
    Public Shared Function IsFolder(path As String, ByRef longPath As String) As Boolean
        ' First tries the path as given, prefixed with \\?\ when over 260 characters. If reading
        ' attributes throws, the path is treated as a possible 8.3 short name, expanded with
        ' GetLongPathName, and tried once more. That second attempt is not caught, so a path that
        ' still cannot be read throws to the caller. longPath receives whichever path was tested
        ' last.
        Try
            'Return folder long path
            longPath = EnsureValidLengthPath(path)
            Return IsFolder(longPath)
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
        path = ConvertShortPathToLongPath(path)
        longPath = EnsureValidLengthPath(path)
        Return IsFolder(longPath)
    End Function

    Private Shared Function IsFolder(path As String) As Boolean
        ' File.GetAttributes works for both files and directories, and a missing path throws.
        Return (File.GetAttributes(path) And FileAttributes.Directory) = FileAttributes.Directory
    End Function

    ''' <summary>
    ''' If the first call returns 0 (for example, for a path that does not exist), the input is
    ''' returned unchanged. Otherwise the first call gives the buffer size needed, including the
    ''' terminating null, and the second call fills that buffer.
    ''' </summary>
    Private Shared Function ConvertShortPathToLongPath(path As String) As String
        Dim longPathLen = GetLongPathName(path, Nothing, 0)
        If longPathLen = 0 Then
            Trace.WriteWarning("Could not GetLongPathName")
            Return path
        End If

        Dim longPathBuffer = New StringBuilder(longPathLen)

        If GetLongPathName(path, longPathBuffer, longPathLen) = 0 Then
            Trace.WriteWarning("GetLongPathName returned 0")
        End If
        Return longPathBuffer.ToString()
    End Function

    ''' <summary>
    ''' Path.Combine with an empty second part returns filePath itself, so this applies the
    ''' 260-character rule to a full path.
    ''' </summary>
    Public Shared Function EnsureValidLengthPath(filePath As String) As String
        Return EnsureValidLengthFilePath(String.Empty, filePath)
    End Function

    ''' <summary>
    ''' Convert the local path to a local UNC long path
    ''' </summary>
    ''' <param name="fileName">File name</param>
    ''' <param name="directoryPath">Local directory path</param>
    ''' <returns>Returns a local UNC long path</returns>
    Public Shared Function EnsureValidLengthFilePath(fileName As String, directoryPath As String) As String
        ' Example: a 250-character folder plus a separator and a 20-character name makes 271
        ' characters, so the result becomes \\?\ followed by the combined path. Paths of 260
        ' characters or fewer are returned unchanged.
        Dim localPath As String = Path.Combine(directoryPath, fileName)
        Return If(localPath.Length > MaxPathLength, ConvertLocalPathToLocalUncPath(localPath), localPath)
    End Function

    ''' <summary>
    ''' Convert the local path to a local UNC long path
    ''' </summary>
    ''' <param name="path">Local path</param>
    ''' <returns>Return the local UNC long path</returns>
    Public Shared Function ConvertLocalPathToLocalUncPath(path As String) As String
        ' The prefix is never added twice, so an already converted path passes through unchanged.
        Return If(path.StartsWith("\\?\", StringComparison.OrdinalIgnoreCase), path, $"\\?\{path}")
    End Function
#End Region

#Region "Create Folders"
    ''' <summary>
    ''' Picks random names under the application temp location until one does not exist, then
    ''' creates it. The check and the creation are separate steps.
    ''' </summary>
    Public Shared Function CreateRandomTempDirectory() As String
        Dim tempFolder = WindowsUtils.TempLocation()
        Dim tempSubFolder = CreateRandomFolderName()
        Dim newFolder = Path.Combine(tempFolder, tempSubFolder)
        While Directory.Exists(newFolder)
            newFolder = Path.Combine(tempFolder, CreateRandomFolderName())
        End While
        Directory.CreateDirectory(newFolder)
        Return newFolder
    End Function

    Public Shared Function CreateRandomFolderName() As String
        ' GetRandomFileName returns an 8.3-style name such as "abcdefgh.ijk". Removing the dot
        ' gives an 11-character folder name.
        Return Path.GetRandomFileName().Replace(".", String.Empty)
    End Function
#End Region

#Region "Get File Type"
    ''' <summary>
    ''' Takes the text after the last dot of the leaf name: "Q1.final.xlsx" gives "xlsx" and
    ''' "README" gives "". A leaf ending in a dot also gives "".
    ''' </summary>
    Public Shared Function GetFileExtension(url As String) As String
        Dim split = UrlUtility.GetLeafName(url).Split(CType(".", Char()), StringSplitOptions.None)
        Return If((split.Length > 1), split.Last(), String.Empty)
    End Function

    ''' <summary>
    ''' Normalizes the extension to one leading dot, so "docx" and ".docx" both become ".docx". The
    ''' first query uses an empty buffer, and if it already returns zero that result is returned.
    ''' Otherwise pcchOut holds the needed length, and a buffer of that size is allocated for a
    ''' second query. A non-zero result on the second query gives an empty string.
    ''' </summary>
    Private Shared Function GetApplicationForFileType(extension As String, flags As ASSOCF, associationString As ASSOCSTR) As String
        If String.IsNullOrWhiteSpace(extension) Then Return String.Empty
        extension = $".{extension.TrimStart("."c)}"
        Dim buffer = New StringBuilder()
        Dim pcchOut As IntPtr

        If AssocQueryString(flags, associationString, extension, Nothing, buffer, pcchOut) = IntPtr.Zero Then Return buffer.ToString()

        Dim bufferSize = pcchOut.ToInt32()

        If (bufferSize <= 0) Then Return String.Empty

        buffer = New StringBuilder(bufferSize)
        If (AssocQueryString(flags, associationString, extension, Nothing, buffer, pcchOut) <> IntPtr.Zero) Then Return String.Empty

        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' NOTRUNCATE makes the query report the required size instead of truncating. REMAPRUNDLL
    ''' resolves rundll32-hosted handlers to their target program. ASSOCSTR_EXECUTABLE asks for the
    ''' executable path. Exceptions become an empty string.
    ''' </summary>
    Public Shared Function GetApplicationForFileType(extension As String) As String
        Try
            Return GetApplicationForFileType(extension, ASSOCF.ASSOCF_NOTRUNCATE Or ASSOCF.ASSOCF_REMAPRUNDLL, ASSOCSTR.ASSOCSTR_EXECUTABLE)
        Catch exception As Exception
            Trace.WriteWarning(exception.ToString())
            Return String.Empty
        End Try
    End Function
#End Region

#Region "Open File and Version"
    ''' <summary>
    ''' Opens the latest version, with fileUrl serving as both the file URL and the version URL.
    ''' </summary>
    Public Shared Async Function OpenFile(webUrl As String, fileUrl As String) As Task
        Await OpenFileVersion(webUrl, fileUrl, fileUrl, "Latest")
    End Function
    ''' <summary>
    ''' Opens a local copy of a file. If the file is not a Word, Excel or PowerPoint
    ''' document its associated application is used to open the file.
    ''' </summary>
    ''' <param name="webUrl">The url of the containing web.</param>
    ''' <param name="fileUrl">The url of the file.</param>
    ''' <param name="fileVersionUrl">The url of the file version or its the safe representation.</param>
    ''' <param name="version">The version.</param>
    Public Shared Async Function OpenFileVersion(webUrl As String, fileUrl As String, fileVersionUrl As String,
                                                 version As String) _
        As Task
        ' The type is decided from fileUrl, while the open uses fileVersionUrl, so a version URL
        ' is routed by its file's extension. Office types go to the automation openers on a worker
        ' task. Other types are tried in order: aspx pages in the browser, then OneDrive when
        ' enabled, then PDF handling, then UNC or ActiveX opening, and finally a temp download.
        If IsSupportedWordType(fileUrl) Then
            Await OpenWordDocumentAsync(fileVersionUrl)
            Exit Function
        End If


        If IsSupportedExcelType(fileUrl) Then
            Await OpenExcelWorkbookAsync(fileVersionUrl)
            Exit Function
        End If

        If IsSupportedPowerPointType(fileUrl) Then
            Await OpenPowerPointPresentationAsync(fileVersionUrl)
            Exit Function
        End If

        'handle aspx files - browser view (open a web page)
        If fileUrl.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase) Then
            OpenWebPageInBrowser(UrlUtility.CreateUri(fileUrl).AbsoluteUri)
            Return
        End If

        If Await OpenFileUsingOneDriveClientAsync(fileUrl) Then Return

        If IsSupportedPdfType(fileUrl) Then
            If Await OpenPdfDocumentAsync(fileUrl, fileVersionUrl, webUrl, version) Then Return
            Await DownloadAndOpenFileVersion(webUrl, fileUrl, fileVersionUrl, version, False)
            Return
        End If

        ' PDFs have already returned above, so this applies to every other type. A direct UNC open
        ' is tried before the ActiveX helper, and the download runs only when both decline.
        If TryOpenDirectFromUncPath(fileVersionUrl) OrElse TryOpenFileWithActiveXControl(fileVersionUrl, False) Then Return

        Await DownloadAndOpenFileVersion(webUrl, fileUrl, fileVersionUrl, version, False)
    End Function

#Region "Download and Open File Version"

    ''' <summary>
    ''' Convenience wrapper that downloads and opens the latest version, passing fileUrl as the
    ''' version URL.
    ''' </summary>
    Public Shared Async Function DownloadAndOpenFile(webUrl As String, fileUrl As String,
                                                      tryActiveX As Boolean) As Task
        Await DownloadAndOpenFileVersion(webUrl, fileUrl, fileUrl, "Latest", tryActiveX)
    End Function

    ''' <summary>
    ''' Execute logic to download and open a file or file version.
    ''' </summary>
    ''' <param name="webUrl">Absolute web url</param>
    ''' <param name="fileUrl">Site relative file url</param>
    ''' <param name="fileVersionUrl">Site relative file version url</param>
    ''' <param name="version">Version number or keyword (e.g. 'Latest' or 'Draft')</param>
    ''' <param name="tryActiveX">
    ''' Whether or not to try the SharePoint Active X control prior to downloading.
    ''' This should never be used during Open workflows unless 'Open As Read-Only and 'Read/Write' fails.
    ''' </param>
    Public Shared Async Function DownloadAndOpenFileVersion(webUrl As String, fileUrl As String,
                                                            fileVersionUrl As String,
                                                            version As String, tryActiveX As Boolean) As Task
        ' ActiveX is tried only when the caller asks for it and the request is for the latest
        ' version of a non-history URL. History links and specific versions are always downloaded.
        Dim isLatestVersion =
                Not UrlUtility.IsSharePointFileHistoryUrl(fileUrl) _
                AndAlso version.Equals("Latest", StringComparison.OrdinalIgnoreCase)
        If tryActiveX Then
            ' Don't use active x for History URLs
            If isLatestVersion AndAlso TryOpenFileWithActiveXControl(fileUrl, False) Then Exit Function
        End If

        ' download file
        Dim root = TempDownloadDirectory()
        ' Each download gets its own GUID-named subfolder, so the file keeps its original name
        ' without colliding with earlier copies.
        Dim fileCopyDirectory = Path.Combine(root, Guid.NewGuid().ToString())
        Directory.CreateDirectory(fileCopyDirectory)

        Dim fileName = UrlUtility.GetLeafName(fileUrl)
        ' Temp path plus GUID plus file name can exceed 260 characters, and in that case the
        ' destination gets the \\?\ prefix.
        Dim destFileName = EnsureValidLengthFilePath(fileName, fileCopyDirectory)


        ' DownloadFileVersion logs its own errors without rethrowing, so a failed download shows
        ' up below as a missing file and an error message to the user.
        Await DownloadFileVersion(webUrl, fileUrl, fileVersionUrl, version, destFileName)

        ' Make download file read only so that

        ' 1) Calls to FileInfo inside ProcessManager does not error with Access denied.
        ' 2) If the call to AutoCheckOutOnOpen packaged into action failes, and IsError is
        '    True for the action, and the action gets executed again, it will
        '    Not Then download and Open if the call to FileInfo errors.

        Try
            ' Read only copy of file in temp directory
            Dim finfo = New FileInfo(destFileName)
            If Not finfo.Exists Then
                Trace.WriteWarning($"{NameOf(DownloadAndOpenFileVersion)} - File at {destFileName} does not exist.")
                DMFMessageBox.ShowError(DMFLanguageCentre.P230_UnableToOpenFileX(fileName))
                Exit Function
            End If
            If Not finfo.IsReadOnly Then finfo.IsReadOnly = True
        Catch ex As PathTooLongException
            Trace.WriteWarning($"PathTooLongException ocurred when trying to create FileInfo for file '{destFileName}'. File might not open correctly. {ex.Message}")
        End Try

        ' open the document

        Dim openedProcess = Process.Start(destFileName)
        ' Process.Start returns Nothing when the shell hands the file to a running process.
        ' MainWindowHandle is zero until the new process has shown a window. The foreground call
        ' therefore happens only when both are available.
        If openedProcess IsNot Nothing Then
            Dim windowHandle = openedProcess.MainWindowHandle
            If windowHandle <> IntPtr.Zero Then
                FileHelper.SetForegroundWindow(windowHandle)
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves the server definition from fileVersionUrl. "Latest" downloads the current file. Any
    ''' other version tries the version-specific download, and if that service call throws, a
    ''' message is shown and the latest file is downloaded instead. All other errors are logged but
    ''' not rethrown.
    ''' </summary>
    Public Shared Async Function DownloadFileVersion(webUrl As String, fileUrl As String, fileVersionUrl As String,
                                                     version As String,
                                                     localFilePath As String) As Task
        Try
            Dim serverDefinition = ServerCollection.Current(fileVersionUrl)

            Dim proxy = New DMFServiceClient(webUrl, serverDefinition)

            'latest version
            If version.Equals("Latest", StringComparison.OrdinalIgnoreCase) Then
                Await proxy.DownloadFile(fileUrl, localFilePath, Guid.Empty)
                Exit Function
            End If

            'specific version
            Try
                Await proxy.DownloadFileVersion(webUrl, fileVersionUrl, localFilePath, version, Guid.Empty)
                Exit Function
            Catch ex As Exception
                '2012 & 2013 versions of the web service do not include a DownloadFileVersion method
                '2014+ should be fine - revert version to latest
                DMFMessageBox.ShowError("The web service version on this server does not support opening versions for this type of file. The most recent version of this file will be opened.")
            End Try
            Await proxy.DownloadFile(fileUrl, localFilePath, Guid.Empty)
        Catch ex As Exception
            Trace.WriteError($"{NameOf(DownloadFileVersion)} - {ex}")
        End Try
    End Function
#End Region

#Region "Cloud Storage OpenCreateLinks"

    ''' <summary>
    ''' Requires UseOneDriveToOpenFiles and a non-history URL. The service returns a link, which is
    ''' launched through the shell. An empty link means the service produced none, and the caller
    ''' continues with its next route.
    ''' </summary>
    Private Shared Async Function OpenFileUsingOneDriveClientAsync(url As String) As Task(Of Boolean)
        If UrlUtility.IsSharePointFileHistoryUrl(url) Then Return False
        If Not DMFSettings.Current.UseOneDriveToOpenFiles.Value Then Return False
        Dim openLink = Await DMFServiceClient.CreateOneDriveOpenLinkAsync(url)
        If String.IsNullOrWhiteSpace(openLink) Then Return False
        Process.Start(openLink)
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Runs the synchronous Word open on a thread-pool task, so the awaiting caller resumes only
    ''' after the whole open sequence finishes, without blocking its own thread. OpenWordDocument
    ''' logs its own errors, so this catch sees only task-level failures.
    ''' </summary>
    Private Shared Async Function OpenWordDocumentAsync(url As String) As Task
        Try
            Await Task.Factory.StartNew(Sub() OpenWordDocument(url, False))
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Excel counterpart of OpenWordDocumentAsync, always opening read/write.
    ''' </summary>
    Private Shared Async Function OpenExcelWorkbookAsync(url As String) As Task
        Try
            Await Task.Factory.StartNew(Sub() OpenExcelWorkbook(url, False))
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' PowerPoint counterpart of OpenWordDocumentAsync, always opening read/write.
    ''' </summary>
    Private Shared Async Function OpenPowerPointPresentationAsync(url As String) As Task
        Try
            Await Task.Factory.StartNew(Sub() OpenPowerPointPresentation(url, False))
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' History PDFs go to PDFHelper's version download and always count as handled. Other PDFs try
    ''' the ActiveX helper, then a direct UNC open when OpenFilesDirectFromUNCPath is on. False
    ''' sends the caller to a plain download, and exceptions are logged and also return False.
    ''' </summary>
    Private Shared Async Function OpenPdfDocumentAsync(fileUrl As String, fileVersionUrl As String, webUrl As String, version As String) _
        As Task(Of Boolean)
        Try
            If UrlUtility.IsSharePointFileHistoryUrl(fileVersionUrl) Then
                Await PDFHelper.DownloadAndOpenPdfVersion(webUrl, fileUrl, fileVersionUrl, version)
                Return True
            End If
            If TryOpenFileWithActiveXControl(fileUrl, False) Then Return True
            Dim opened = False
            If DMFSettings.Current.OpenFilesDirectFromUNCPath.Value Then
                ServiceClient.LocalServiceAsync.RunOnChannel(Sub(proxy) opened = proxy.TryOpenWithUncPath(fileVersionUrl))
            End If
            Return opened
        Catch exception As Exception
            Trace.WriteError($"OpenPdfDocumentAsync - {exception}")
            Return False
        End Try
    End Function
#End Region

#End Region

End Class
