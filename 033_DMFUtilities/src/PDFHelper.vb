' Opens PDF files in the user's default viewer after checking them with Aspose, and reads a
' location stored in a PDF's metadata. DownloadAndOpenPdfVersion applies the Aspose license and
' downloads a chosen file version into a new GUID-named temp folder. It then passes the local file
' to OpenPdf, which confirms the file exists and has pages before launching it through the shell.
' getDmfLocation reads the DMFLocation metadata entry on its own path, prompting for a password
' when the document requires one.
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Drawing.Imaging
Imports System.Threading.Tasks
Imports Aspose.Pdf.Facades

Public Class PDFHelper    

    ''' <summary>
    ''' Sets up the Aspose.Pdf license based on the embedded license file.
    ''' </summary>
    Public Shared Sub SetupAsposeLicense()
        Dim license As New Aspose.Pdf.License()
        ' The license comes from a manifest resource compiled into this assembly, so no license
        ' file has to sit on disk beside the DLL.
        Dim EmbeddedResource As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("DMFUtilities.Aspose.Total.lic")
        license.SetLicense(EmbeddedResource)
    End Sub

    ''' <summary>
    ''' Launches the PDF with the shell's associated application and tries to bring its window
    ''' forward. Every failure, including a missing or page-less file, is logged and swallowed, so
    ''' the caller gets no signal about whether the file opened.
    ''' </summary>
    Private Shared Sub OpenPdf(filePath As String)
        SetupAsposeLicense()

        Try
            Trace.WriteInformation($"OpenPdf - File Path: {filePath}")

            If Not File.Exists(filePath) Then
                Trace.WriteWarning($"OpenPdf - File does not exist at Path:{filePath}")
                Return
            End If

            ' The Using block ends before the launch, so the Aspose object is disposed before the
            ' viewer starts; a count of zero pages stops here without launching anything.
            Using pdfDoc As New PdfFileInfo(filePath)
                If pdfDoc.NumberOfPages <= 0 Then
                    Trace.WriteWarning($"OpenPdf - Pdf has no pages to open.")
                    Return
                End If
            End Using

            ' Process.Start with a file path goes through the shell association and can return
            ' Nothing when no new process is started, for example when a running viewer takes the
            ' file, leaving no window to activate.
            Using p = Process.Start(filePath)
                If p Is Nothing Then
                    Return
                End If

                ' The handle is read straight after the start, so a viewer whose window has not
                ' appeared yet gives IntPtr.Zero and is left wherever it opens.
                Dim handle As IntPtr = p.MainWindowHandle
                If handle = IntPtr.Zero Then
                    Return
                End If

                FileHelper.SetForegroundWindow(handle)
            End Using
        Catch ex As Exception
            Trace.WriteError($"OpenPdf - {ex}")
            'Do not show any message to user in case of any failure.
        End Try

    End Sub

    ''' <summary>
    ''' Returns the URL-decoded DMFLocation metadata value; any exception along the way, including
    ''' from the password step, makes the result String.Empty.
    ''' </summary>
    Public Shared Function getDmfLocation(localFile As String) As String
        Try
            Dim pdfDoc As PdfFileInfo = New PdfFileInfo(localFile)
            Try
                ' For protected files the first PdfFileInfo is disposed and replaced by one opened
                ' with the typed password, so the Finally below disposes only the object the
                ' variable holds at that point.
                If pdfDoc.HasOpenPassword Then
                    ' Ask for password here, and pass it to Pdf constructor
                    Dim _password = Interaction.InputBox(DMFLanguageCentre._PDFPasswordPrompt(Path.GetFileName(localFile)), System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString, "")
                    pdfDoc.Dispose()
                    pdfDoc = New PdfFileInfo(localFile, _password)
                End If

                Trace.WriteInformation("DMF Location: " & pdfDoc.GetMetaInfo("DMFLocation"))
                Trace.WriteInformation("Decoded DMF Location: " & Uri.UnescapeDataString(pdfDoc.GetMetaInfo("DMFLocation")))
                ' Uri.UnescapeDataString turns percent escapes back into characters, so a stored
                ' 'C%3A%5CDocs' is returned as 'C:\Docs'.
                Return Uri.UnescapeDataString(pdfDoc.GetMetaInfo("DMFLocation"))
            Finally
                pdfDoc.Dispose()
            End Try
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Unlike OpenPdf, exceptions here are logged and rethrown to the awaiting caller, while a
    ''' download that leaves no file shows an error box and returns normally.
    ''' </summary>
    Public Shared Async Function DownloadAndOpenPdfVersion(webUrl As String, fileUrl As String, fileVersionUrl As String, version As String) As Task
        Try
            SetupAsposeLicense()
            Dim tempDirectory = FileHelper.TempDownloadDirectory
            ' A fresh GUID subfolder on each call keeps two downloads with the same leaf name from
            ' overwriting each other.
            Dim dir As String = Path.Combine(tempDirectory, Guid.NewGuid.ToString())
            Directory.CreateDirectory(dir)
            Dim leafName = UrlUtility.GetLeafName(fileUrl)

            Dim localPath = FileHelper.EnsureValidLengthFilePath(leafName, dir)

            Await FileHelper.DownloadFileVersion(webUrl, fileUrl, fileVersionUrl, version, localPath)

            ' Success is judged by the file being present at localPath after the await; if it is
            ' absent, the user sees the unable-to-open message naming the leaf.
            If (Not File.Exists(localPath)) Then
                DMFMessageBox.ShowError(DMFLanguageCentre.P230_UnableToOpenFileX(leafName))
                Return
            End If

            PDFHelper.OpenPdf(localPath)
        Catch ex As Exception
            Trace.WriteError($"DownloadAndOpenPdfVersion - {ex}")
            Throw
        End Try
    End Function

End Class
