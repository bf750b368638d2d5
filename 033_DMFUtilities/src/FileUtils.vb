' Gathers file helpers used around document upload: SharePoint Online name checks, content
' hashing, a bulk file-count gate, file dates and names, author and document-property lookup,
' Office executable paths, WebDAV UNC mapping, path-length checks and size and extension
' formatting. The count gate runs from IsMaximumBulkFileCountExceeded through CheckMaxFileLimit
' and GetMaxFileLimit into PromptForMaxLimitExceededBehavior, reading DMFSettings.Current on each
' call. Author lookup tries PDF metadata first, then falls back to Shell32 detail columns,
' choosing the column through GetOSVersion. Most lookups catch their own exceptions and return an
' empty string, 0 or an empty list instead of throwing.
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports RallaVik.SharePoint.Types.Utilities
Imports RallaVik.DMF.ServiceTypes

Public Class FileUtils

#Region "Declarations"

    Public Enum OfficeComponent
        Word
        Excel
        PowerPoint
        Outlook
    End Enum

    ''' <summary>
    ''' Pairs a Shell32 detail column index with the text that column held for one file, as filled
    ''' by GetDetailedFileInfo.
    ''' </summary>
    Public Class DetailedFileInfo
        Private iID As Integer = 0
        Private sValue As String = ""

        Public Property ID() As Integer
            Get
                Return iID
            End Get
            Set(ByVal value As Integer)
                iID = value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return sValue
            End Get
            Set(ByVal value As String)
                sValue = value
            End Set
        End Property

        Sub New(ByVal ID As Integer, ByVal Value As String)
            iID = ID
            sValue = Value
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' True when the text contains any of ~ # % &amp; { }, for example "a&amp;b.docx"; the regex is
    ''' rebuilt on every call, and a null input makes Regex.Match throw.
    ''' </summary>
    Public Shared Function HasSpecialCharactersForSharePointOnline(input As String) As Boolean
        Dim specialCharsRegex As Regex = New Regex("[~#%&{}]", RegexOptions.Compiled)

        Return specialCharsRegex.Match(input).Success
    End Function

    ''' <summary>
    ''' Returns the SHA-256 digest as each byte's decimal text run together with no padding or
    ''' separator, so bytes 10 and 3 give "103"; any failure to open or read the file logs a warning
    ''' and returns an empty string.
    ''' </summary>
    Public Shared Function HashFile(ByVal filepath As String) As String
        Dim sSHA256Hash As String
        Try
            Using fs As New FileStream(filepath, FileMode.Open, FileAccess.Read)

                Dim SHA256 As New Security.Cryptography.SHA256CryptoServiceProvider()
                Dim HashDataBytes As Byte() = SHA256.ComputeHash(fs)

                sSHA256Hash = String.Empty
                For Each hashb In HashDataBytes
                    sSHA256Hash += hashb.ToString()
                Next

                Return sSHA256Hash
            End Using
        Catch ex As Exception
            Trace.WriteWarning("Could not generate Hash value. Duplicate check will fail. " + ex.ToString())
            sSHA256Hash = String.Empty
            Return sSHA256Hash
        End Try
    End Function

    Public Const DMFMaxFileCount = 100

    ''' <summary>
    ''' Returns <c>true</c> if the input count is greater than the largest allowed file count as set in settings.
    ''' This is used for iterate, and it doesn't necessarily signify "too many" since it is also used in iterate where multiple attachments pieces of mail are attempted.
    ''' </summary>
    Public Shared Function IsMaximumBulkFileCountExceeded(fileCount As Integer) As Boolean
        ' Item1 says the limit was passed, Item2 whether to go on, so True comes back only for
        ' (True, False): the count is over the limit and the prompt said stop.
        Dim tuple As (Boolean, Boolean) = CheckMaxFileLimit(fileCount)
        If Not tuple.Item1 Then Return False ' file count not exceeded : false
        If tuple.Item2 Then Return False ' max count limit exceeded but to continue as usual : false
        Return True ' max count limit exceeded and stop processing : true
    End Function
    Public Shared Function GetMaxFileLimit() As Integer
        Dim limit As Integer = DMFSettings.Current.MaximumBulkFileCount.Value
        ' A setting below 1 (for example 0) falls back to DMFMaxFileCount, so the limit is always
        ' at least 1.
        Return If(limit >= 1, limit, DMFMaxFileCount)
    End Function
    ''' <summary>
    ''' Returns a Tuple of (maxLimitExceeded, processAsInstructed)
    ''' </summary>
    ''' <param name="fileCount"></param>
    ''' <returns></returns>
    Public Shared Function CheckMaxFileLimit(fileCount As Integer) As (Boolean, Boolean)
        Dim maxLimit As Integer = GetMaxFileLimit()
        Return CheckMaxFileLimit(fileCount, maxLimit)
    End Function
    Public Shared Function CheckMaxFileLimit(fileCount As Integer, maxLimit As Integer) As (Boolean, Boolean)
        ' A count equal to the limit is still allowed; with a limit of 100, 100 files return
        ' (False, True) without any prompt, while 101 goes on to the prompt.
        If fileCount <= maxLimit Then Return (False, True)

        Dim shouldProcess As Boolean = PromptForMaxLimitExceededBehavior(maxLimit)
        Return (True, shouldProcess)
    End Function
    ''' <summary>
    ''' Returning Nothing from a Boolean function yields False. So only Ok, or Warning answered Yes,
    ''' returns True. Error shows an error first, while Fail and unknown values return False
    ''' without any message.
    ''' </summary>
    Public Shared Function PromptForMaxLimitExceededBehavior(maxLimit As Integer) As Boolean
        ' The behaviour is read from settings on every call, so a changed setting takes effect on
        ' the next check.
        Select Case DMFSettings.Current.MaxFileUploadExceededBehaviour.Value
            Case MaxFileUploadExceededBehaviourType.Error
                DMFMessageBox.ShowError(DMFLanguageCentre._LargeNumberFilesError(maxLimit))
                Return Nothing ' do not initiate file child windows
            Case MaxFileUploadExceededBehaviourType.Warning
                Dim res = DMFMessageBox.ShowYesNo(DMFLanguageCentre._LargeNumberFilesWarning(maxLimit))
                If res = DialogResult.Yes Then
                    Return True
                Else
                    Return Nothing ' do not initiate file child windows
                End If
            Case MaxFileUploadExceededBehaviourType.Ok
                Return True ' initiate file child windows
            Case MaxFileUploadExceededBehaviourType.Fail
                Return Nothing ' do not initiate file child windows
            Case Else
                Return Nothing ' do not initiate file child windows
        End Select
    End Function

    ''' <summary>
    ''' Returns the creation time as local time formatted with ToRoundtripISO8601String, or an empty
    ''' string when the file is missing or cannot be read.
    ''' </summary>
    Public Shared Function GetFileCreated(ByVal sFileName As String) As String
        Try
            If File.Exists(sFileName) = True Then
                GetFileCreated = File.GetCreationTime(sFileName).ToRoundtripISO8601String()
            Else
                GetFileCreated = ""
            End If
        Catch ex As Exception
            GetFileCreated = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the last segment of the path after splitting on both back and forward slashes, so
    ''' "C:\docs/a.txt" gives "a.txt"; the name is only returned if the file exists on disk.
    ''' </summary>
    Public Shared Function GetOriginalFileName(ByVal sFileName As String) As String
        Try
            If File.Exists(sFileName) = True Then
                Dim theSeparator = New String() {"\", "/"}
                Dim pathParts = sFileName.Split(theSeparator, StringSplitOptions.RemoveEmptyEntries)
                GetOriginalFileName = pathParts(pathParts.Length - 1)
            Else
                GetOriginalFileName = ""
            End If
        Catch ex As Exception
            GetOriginalFileName = ""
        End Try
    End Function

    ''' <summary>
    ''' Same contract as GetFileCreated, but for the last write time.
    ''' </summary>
    Public Shared Function GetFileModified(ByVal sFileName As String) As String
        Try
            If File.Exists(sFileName) = True Then
                GetFileModified = File.GetLastWriteTime(sFileName).ToRoundtripISO8601String()
            Else
                GetFileModified = ""
            End If
        Catch ex As Exception
            GetFileModified = ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the PDF Author field for .pdf and .pdfx names, with a case-sensitive extension match,
    ''' and otherwise, or when that field is empty, scans the Shell32 detail columns for the column
    ''' chosen by OS version.
    ''' </summary>
    Public Shared Function GetFileAuthor(ByVal sFileName As String) As String

        Dim Info As DetailedFileInfo
        Dim sAuthor As String = ""
        Dim sOSVersion As String = ""

        Try

            '"The values of the StringProperty and the MultipleStringsProperty
            '("Author" in this case) are case sensitive."
            '"Capital letters represent a value whose type is not string 
            '(as in Category versus category for the DocumentSummaryInformation
            'key group)."
            'http://support.microsoft.com/kb/306569
            If sFileName.EndsWith(".pdf") = True OrElse sFileName.EndsWith(".pdfx") = True Then
                ' The Aspose licence is loaded from an embedded resource stream before each read.
                Dim license As New Aspose.Pdf.License()
                license.SetLicense(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMFUtilities.Aspose.Total.lic"))

                Dim pdfInfo As New Aspose.Pdf.Facades.PdfFileInfo(sFileName)
                sAuthor = pdfInfo.Author
            End If

            ' An empty PDF author, as well as any non-PDF file, falls through to the Shell32
            ' lookup.
            If sAuthor = "" Then

                Dim alDetailedFileInfo As New ArrayList
                alDetailedFileInfo = FileUtils.GetDetailedFileInfo(sFileName)
                Dim nID As Integer
                sOSVersion = GetOSVersion()

                ' Picks the detail column holding the author: 9 on XP and 2003, 10 on 2000, and 20
                ' for Vista or any version GetOSVersion does not name.
                Select Case sOSVersion

                    Case "WinXP", "Win2003"
                        nID = 9
                    Case "Vista/Win2008Server"
                        nID = 20
                    Case "Win2000"
                        nID = 10
                    Case Else
                        nID = 20
                End Select
                'ID 9 for Windows XP, ID 20 for Windows Vista
                For Each Info In alDetailedFileInfo

                    ' Detail IDs are unique from 0 to 29, so at most one entry matches; a list
                    ' left empty by GetDetailedFileInfo leaves the author empty.
                    If Info.ID = nID Then

                        sAuthor = Info.Value

                    End If

                Next Info

            End If

            Trace.WriteInformation("GetFileAuthor" & Environment.NewLine & "OSVersion: " & sOSVersion & " Author: " & sAuthor & Environment.NewLine)

            Return sAuthor

        Catch ex As Exception

            ' Errors are logged and swallowed; the caller gets an empty string.
            Trace.WriteError("GetFileAuthor" & Environment.NewLine & ex.ToString() & Environment.NewLine)
            Return ""

        End Try

    End Function

    'http://msdn.microsoft.com/en-us/library/office/aa203743(v=office.10).aspx#CustProps_SectionGroup_DocumentProperties
    Public Shared Function ExtractCustomProperties(ByVal sFileName As String, ByVal sPropertyName As String) As String

        Dim sValue As String = ""

        Try
            Select Case Path.GetExtension(sFileName).ToLower()
                Case ".pdf", ".pdfx"
                    Dim license As New Aspose.Pdf.License()
                    license.SetLicense(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMFUtilities.Aspose.Total.lic"))
                    Dim pdfInfo As New Aspose.Pdf.Facades.PdfFileInfo(sFileName)

                    Select Case sPropertyName.ToLower()
                        Case "author"
                            sValue = pdfInfo.Author
                        Case "creator"
                            sValue = pdfInfo.Creator
                        Case "creationdate"
                            sValue = pdfInfo.CreationDate
                        Case "keywords"
                            sValue = pdfInfo.Keywords
                        Case "producer"
                            sValue = pdfInfo.Producer
                        Case "subject"
                            sValue = pdfInfo.Subject
                        Case "title"
                            sValue = pdfInfo.Title
                        Case Else
                            sValue = pdfInfo.GetMetaInfo(sPropertyName)
                    End Select

                Case ".doc", ".docx", ".dot", ".docm", ".dotm"
                    Dim license As New Aspose.Words.License()
                    license.SetLicense(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMFUtilities.Aspose.Total.lic"))
                    Dim oDocProperties = New Aspose.Words.Document(sFileName)
                    ' Indexing a custom property that does not exist leads to an exception here,
                    ' which the empty Catch turns into an empty result.
                    sValue = oDocProperties.CustomDocumentProperties(sPropertyName).Value.ToString()
            End Select
        Catch
            'Do not throw here, as this isn't a critical part of the DMF workflow
        End Try


        Return sValue


    End Function

    ''' <summary>
    ''' Collects the Shell32 detail text for columns 0 to 29, giving 30 entries when the folder
    ''' resolves; an empty path, an unresolved folder or an exception yields an empty list.
    ''' </summary>
    Private Shared Function GetDetailedFileInfo(ByVal sFile As String) As ArrayList

        Dim alDetailedFileInfo As New ArrayList
        Dim Info As FileUtils.DetailedFileInfo

        If sFile.Length > 0 Then

            Try

                Dim shObj As Shell32.Folder = FileUtils.GetShell32Namespace(sFile)

                If Not IsNothing(shObj) Then

                    Dim Item As Shell32.FolderItem = shObj.ParseName(Path.GetFileName(sFile))

                    For nID As Integer = 0 To 29

                        Dim sValue As String
                        sValue = shObj.GetDetailsOf(Item, nID)
                        Info = New FileUtils.DetailedFileInfo(nID, sValue)
                        alDetailedFileInfo.Add(Info)

                    Next nID


                End If

            Catch ex As Exception

                ' Errors are logged under the GetFileAuthor label, since that method is the
                ' caller.
                Trace.WriteError("GetFileAuthor" & Environment.NewLine & ex.ToString() & Environment.NewLine)

            End Try

        End If

        Return alDetailedFileInfo

    End Function

    ''' <summary>
    ''' Opens the file's parent folder through an early-bound Shell32.Shell; if that throws, it
    ''' creates the "Shell.Application" COM object by ProgID and calls NameSpace late-bound instead.
    ''' </summary>
    Private Shared Function GetShell32Namespace(ByVal sFile As String) As Shell32.Folder

        Try
            Dim objShell As New Shell32.Shell()
            GetShell32Namespace = objShell.NameSpace(Path.GetDirectoryName(sFile))
        Catch
            Dim t As Type = Type.GetTypeFromProgID("Shell.Application")
            Dim shell As Object = Activator.CreateInstance(t)
            GetShell32Namespace = CType(t.InvokeMember("NameSpace",
                                                 BindingFlags.InvokeMethod, Nothing,
                                                 shell, New Object() {Path.GetDirectoryName(sFile)}), Shell32.Folder)
        End Try

    End Function

    ''' <summary>
    ''' Maps Environment.OSVersion to a label; every major version 6 reports "Vista/Win2008Server",
    ''' and a major 5 with a minor other than 0 to 2 leaves the inner Select and reaches the final
    ''' "Unknown".
    ''' </summary>
    Public Shared Function GetOSVersion() As String
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        Return "Win95"
                    Case 10
                        Return "Win98"
                    Case 90
                        Return "WinME"
                    Case Else
                        Return "Unknown"
                End Select

            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        Return "NT 3.51"
                    Case 4
                        Return "NT 4.0"
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                Return "Win2000"
                            Case 1
                                Return "WinXP"
                            Case 2
                                Return "Win2003"
                        End Select
                    Case 6
                        Return "Vista/Win2008Server"
                    Case Else
                        Return "Unknown"
                End Select

            Case PlatformID.Win32S
                Return "Win 3.1"

            Case PlatformID.WinCE
                Return "Win CE"

            Case Else
                Return "Unknown"
        End Select
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Returns the file's major version number, or 0 when the file is missing or its version cannot
    ''' be read.
    ''' </summary>
    Public Shared Function GetMajorVersion(ByVal _path As String) As Integer
        GetMajorVersion = 0

        If File.Exists(_path) = True Then
            Try
                GetMajorVersion = FileVersionInfo.GetVersionInfo(_path).FileMajorPart
            Catch
            End Try

        End If
    End Function

    ''' <summary>
    ''' Looks up the Office executable in the App Paths registry key, first under the current user
    ''' and then, if nothing was found, under the local machine, returning the key's default value
    ''' or an empty string.
    ''' </summary>
    Public Shared Function GetComponentPath(_component As OfficeComponent) As String
        ' Returns the path of the specified office component.
        Dim _registryKey As RegistryKey
        Dim _Path As String = String.Empty
        Dim _componentName As String = String.Empty

        Select Case _component
            Case OfficeComponent.Word
                _componentName = "winword.exe"

            Case OfficeComponent.Excel
                _componentName = "excel.exe"

            Case OfficeComponent.PowerPoint
                _componentName = "powerpnt.exe"

            Case OfficeComponent.Outlook
                _componentName = "outlook.exe"

        End Select

        _registryKey = Registry.CurrentUser

        Try

            _registryKey = _registryKey.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\" &
                                                   _componentName, False)
            If Not _registryKey Is Nothing Then

                ' A key with no default value makes ToString fail; the empty Catch then leaves the
                ' path empty so the machine-wide lookup still runs.
                _Path = _registryKey.GetValue(String.Empty).ToString()

            End If

        Catch

        End Try

        If Not _registryKey Is Nothing Then _registryKey.Close()

        _registryKey = Registry.LocalMachine

        If String.IsNullOrEmpty(_Path) = True Then

            Try

                _registryKey = _registryKey.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\" &
                                                       _componentName, False)
                If Not _registryKey Is Nothing Then

                    _Path = _registryKey.GetValue(String.Empty).ToString()

                End If

            Catch

            End Try

        End If

        If Not _registryKey Is Nothing Then

            _registryKey.Close()

        End If

        Return _Path

    End Function

    ''' <summary>
    ''' Declares the native WebDAV call; the body stays empty because the DllImport attribute
    ''' supplies the implementation.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("NetApi32.dll",
    CharSet:=System.Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Public Shared Function DavGetUNCFromHTTPPath(ByVal HttpPath As String, ByVal UncPath As StringBuilder, ByRef lpSize As UInt32) As UInt32

    End Function

    ''' <summary>
    ''' Maps an HTTP URL to its WebDAV UNC path with two native calls: the first, with size 0,
    ''' returns the required buffer length in lenBfr, and the second fills a buffer of that
    ''' capacity. A zero result means success; anything else returns Nothing.
    ''' </summary>
    Public Shared Function GetUNCFromHTTPPath(httpPath As String) As String

        Dim encodedUriString As String = DMFUtilities.UrlUtility.CreateEncodedAbsoluteUri(httpPath)

        Dim unc As New StringBuilder
        Dim lenBfr As UInt32 = 0
        DavGetUNCFromHTTPPath(encodedUriString, unc, lenBfr)

        unc = New StringBuilder(CInt(lenBfr))
        If DavGetUNCFromHTTPPath(encodedUriString, unc, lenBfr) = 0 Then
            Return unc.ToString()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Uses reflection to get the underlying defined 'MaxPath' value from the <see cref="Path"/> class, and then checks if the provided <paramref name="localFilePath"/> is greater than that,
    ''' </summary>
    ''' <returns>True if the local file would be too long for a path.</returns>
    Public Shared Function LocalFilePathTooLong(localFilePath As String) As Boolean
        ' Null, empty or whitespace-only paths count as too long, so callers treat them as
        ' unusable.
        If String.IsNullOrWhiteSpace(localFilePath) Then Return True 'Quick failure 1
        Dim maxPathField As FieldInfo = GetType(Path).GetField("MaxPath", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.GetField) 'Retrieve MaxPath value for future reflection use.
        ' When the private field is absent, 260 is used; a 260-character path passes and a
        ' 261-character path is too long.
        Dim localMaxPath As Integer = If(maxPathField Is Nothing, 260, CInt(maxPathField.GetValue(Nothing))) 'Dynamically check maxPath, with a hardcoded default fallback
        Return localFilePath.Length > localMaxPath
    End Function

    ''' <summary>
    ''' A byte count as text in the largest unit that keeps it at or above one, e.g. 1536 gives
    ''' "1.5 KB".
    ''' </summary>
    Public Shared Function FormatFileSize(bytes As Double) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim unit = 0
        ' Divides by 1024 until the value drops below 1024 or the unit reaches TB; for example
        ' 5,242,880 gives "5 MB" and 1,300 gives "1.3 KB", while 2^50 stays at "1024 TB". Math.Abs
        ' lets negative values scale too.
        While Math.Abs(bytes) >= 1024 AndAlso unit < units.Length - 1
            bytes /= 1024
            unit += 1
        End While
        Return $"{bytes:0.#} {units(unit)}"
    End Function

    ''' <summary>
    ''' True for an extension (with or without its dot) that FileHelper opens in Excel.
    ''' </summary>
    Public Shared Function IsExcelFileType(extension As String) As Boolean
        ' All leading dots are trimmed and one is put back, so "xlsx", ".xlsx" and "..xlsx" all
        ' become ".xlsx"; a null extension throws.
        Return FileHelper.IsSupportedExcelType("." & extension.TrimStart("."c))
    End Function

    ''' <summary>
    ''' True for a file name whose extension is an Office Open XML format.
    ''' </summary>
    Public Shared Function IsXmlFileFormat(fileName As String) As Boolean
        Dim xmlTypes() As String = {"docx", "docm", "dotx", "dotm", "xlsx", "xlsm", "xlsb", "xltx", "xltm", "xlam", "pptx", "pptm", "potx", "potm", "ppsx", "ppsm", "ppam"}
        ' The extension is compared without its dot and in lower case, so "Report.DOCX" matches,
        ' and a name with no extension gives an empty string that matches nothing.
        Return xmlTypes.Contains(Path.GetExtension(fileName).TrimStart("."c).ToLowerInvariant())
    End Function
End Class
